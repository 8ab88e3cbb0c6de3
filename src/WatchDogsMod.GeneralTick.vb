' Runs the mod's per-frame logic. general_tick is the entry point: it stops unless bModOK is set,
' drives the 200 ms and 1 s timers, and while bModOn is set runs the scarf animation, the
' search-area scan, the controller mapping and the other subsystem ticks. It also recomputes
' shared flags such as bDead, bPlayerOk, playerVehicle and the wanted fields, which the other
' ticks read. createSearchArea starts a scan that searchAreaTick advances each frame; when the
' scan ends inside the radius, preWantedLevel becomes the real wanted level. Death and arrest
' reset wanted and damage state, and loss of control tears down the camera hack, waypoint and RC
' car.
Imports System.Drawing.Imaging
Imports System.Math
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports NAudio

Partial Public Class WatchDogsMod
    Inherits Script

    'SlimDX keys

    'Menu

    'Scarf

    'Wanted

    'Scarf

    'General

    'PlayerDamage

    'peds killed/ragdoll

    'Find



    Private Sub createSearchArea()
        ' The flag is cleared before the early exit, so calling this while already wanted leaves
        ' no scan running.
        scanInProgress = False
        If wantedLevel > 0 Then
            Exit Sub
        End If
        ' Old blips are deleted first, so a restarted scan never leaves a second pair on the map.
        If Exists(searchAreaBlip) Then searchAreaBlip.Delete()
        If Exists(searchAreaScanBlip) Then searchAreaScanBlip.Delete()
        searchAreaScanProgress = 0
        searchAreaCenter = Player.Character.Position
        ' The radius is 110 in a vehicle and 85 on foot. searchAreaTick fails the scan once the
        ' player's 2D distance from the center is greater than this.
        If Exists(Player.Character.CurrentVehicle) Then
            searchAreaSize = 110
        Else
            searchAreaSize = 85
        End If
        ' The scan blip starts at scale 0 and searchAreaTick grows it. The area blip is fixed at
        ' scale 15, the same divisor used for the percentage, so the scan blip reaches the area's
        ' size at 100%.
        searchAreaScanBlip = myNative.attachBlipToCoord(searchAreaCenter)
        If Exists(searchAreaScanBlip) Then
            searchAreaScanBlip.Scale = 0
            searchAreaScanBlip.Icon = BlipIcon.Misc_Destination
            searchAreaScanBlip.Color = BlipColor.White
            searchAreaScanBlip.Name = ""
            searchAreaScanBlip.Display = BlipDisplay.MapOnly
            Native.Function.Call("CHANGE_BLIP_ALPHA", searchAreaScanBlip, 75)
        End If
        searchAreaBlip = myNative.attachBlipToCoord(searchAreaCenter)
        If Exists(searchAreaBlip) Then
            searchAreaBlip.Icon = BlipIcon.Misc_Destination
            searchAreaBlip.Scale = 15
            searchAreaBlip.Color = BlipColor.Blue
            searchAreaBlip.Name = ""
            searchAreaBlip.Display = BlipDisplay.MapOnly
            Native.Function.Call("CHANGE_BLIP_ALPHA", searchAreaBlip, 75)
        End If
        searchAreaPercent = 0
        ' Set only after both blips are configured, so searchAreaTick never runs against a
        ' half-built area.
        scanInProgress = True
        ' The list is guarded against being empty, and Next(0, Count) picks an index from 0 to
        ' Count-1.
        If witnessScanStar.Count > 0 Then
            witnessScanStar(TRandom.Next(0, witnessScanStar.Count)).play(True)
        End If
    End Sub

    Private Sub searchAreaTick()
        If scanInProgress Then
            ' Both blips keep their X/Y but follow the player's current height every frame.
            Dim groundZ As Double = Player.Character.Position.Z
            If Exists(searchAreaBlip) Then Native.Function.Call("SET_BLIP_COORDINATES", searchAreaBlip, searchAreaBlip.Position.X, searchAreaBlip.Position.Y, groundZ)
            If Exists(searchAreaScanBlip) Then Native.Function.Call("SET_BLIP_COORDINATES", searchAreaScanBlip, searchAreaScanBlip.Position.X, searchAreaScanBlip.Position.Y, groundZ)
            ' The base step is 0.035 per frame, with 0.01 more at preWantedLevel 2 and again at 3.
            ' Reaching 15 takes about 429 frames at 0.035 and about 273 frames at 0.055.
            searchAreaScanProgress += 0.035
            If preWantedLevel >= 2 Then searchAreaScanProgress += 0.01
            If preWantedLevel >= 3 Then searchAreaScanProgress += 0.01
            If Exists(searchAreaScanBlip) Then searchAreaScanBlip.Scale = searchAreaScanProgress
            ' Scale is mapped onto a percentage of 15. For example, progress 7.5 gives 50.
            searchAreaPercent = Round(searchAreaScanProgress * 100 / 15, 0)
            ' The scan ends on a full scan or when the player strays too far. A player exactly on
            ' the edge when the scan completes fails the test below, because that test is strict.
            If searchAreaPercent >= 100 OrElse Player.Character.Position.DistanceTo2D(searchAreaCenter) > searchAreaSize Then
                scanInProgress = False
                If Exists(searchAreaBlip) Then searchAreaBlip.Delete()
                If Exists(searchAreaScanBlip) Then searchAreaScanBlip.Delete()
                ' Inside the radius the pending level becomes real. The field, the game's wanted
                ' level and wantedLevelDesired are all set to the same value, so the other ticks
                ' see a consistent state.
                If Player.Character.Position.DistanceTo2D(searchAreaCenter) < searchAreaSize Then
                    'Botar wanted
                    wantedLevel = CShort(preWantedLevel)
                    myNative.changeWantedLevel(CShort(preWantedLevel), True)
                    wantedLevelDesired = CShort(preWantedLevel)
                    bClearWantedLevel = True
                    bDrawWanted = True
                    ' Stamping the timer and texture starts the "wanted in" overlay. The failure
                    ' branch does the same with texWantedOut.
                    drawWantedTimer = Now
                    wantedTexture = texWantedIn
                    If witnessScanFound.Count > 0 Then
                        witnessScanFound(TRandom.Next(0, witnessScanFound.Count)).play(True)
                    End If
                Else
                    If witnessScanFailed.Count > 0 Then
                        witnessScanFailed(TRandom.Next(0, witnessScanFailed.Count)).play(True)
                    End If
                    bDrawWanted = True
                    drawWantedTimer = Now
                    wantedTexture = texWantedOut
                End If
            End If
        End If
    End Sub

    Private Sub xboxControlTick()
        ' The ElseIf chain handles at most one button per frame, in this priority order. Cancel
        ' and option switching reuse the keyboard path through fakeKeyDown.
        If myControl.isButtonJustPressed(xhkCancel, 0) Then
            Call fakeKeyDown(hkCancel)
        ElseIf myControl.isButtonJustPressed(xhkSwitchHackOptions, 0) Then
            Call fakeKeyDown(hkSwitchHackOptions)
        ElseIf bShowWeaponWheel AndAlso myControl.isButtonJustPressed(xhkNextGun, 0) Then
            Call nextGun()
        ElseIf bShowWeaponWheel AndAlso myControl.isButtonJustPressed(xhkPreGun, 0) Then
            Call prevGun()
        End If
    End Sub

    ''' <summary>
    ''' Steps forward with wrap-around, skipping weapons with no ammo. It stops on the first weapon
    ''' with ammo, or when it comes back to the starting index. For example, with 4 weapons, index 2
    ''' and ammo only in 0, it tries 3 and then settles on 0. It expects weapons to be non-empty.
    ''' </summary>
    Private Sub nextGun()
        Dim newSel As Short = actualSlot.weaponIndex
        Dim oldSel As Short = newSel
        Do
            newSel += 1
            If newSel > actualSlot.weapons.Count - 1 Then
                newSel = 0
            End If
        Loop Until actualSlot.weapons(newSel).ammoTotal > 0 OrElse newSel = actualSlot.weaponIndex
        actualSlot.weaponIndex = newSel
        ' When no other weapon has ammo, the loop returns to the start index, so no sound plays.
        If newSel <> oldSel Then
            Call playWheelScrollSound()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of nextGun, stepping backward and wrapping from 0 to Count-1. For example, with 4
    ''' weapons, index 1 and ammo only in 2, it tries 0, then 3, then stops at 2.
    ''' </summary>
    Private Sub prevGun()
        Dim newSel As Short = actualSlot.weaponIndex
        Dim oldSel As Short = newSel
        Do
            newSel -= 1
            If newSel < 0 Then
                newSel = actualSlot.weapons.Count - 1
            End If
        Loop Until actualSlot.weapons(newSel).ammoTotal > 0 OrElse newSel = actualSlot.weaponIndex
        actualSlot.weaponIndex = newSel
        If newSel <> oldSel Then
            Call playWheelScrollSound()
        End If
    End Sub

    Private Sub putRemScarfTick()
        ' Runs while the scarf animation plays. bWasHandlingScarf is set below, so it keeps
        ' running on later frames until the animation time passes scarfAnimTime.
        If bPutScarInProgress OrElse bWasHandlingScarf Then
            Dim keepAnimChar As Boolean = myNative.isPlayingAnim(Nothing, animSetMain.Name, scarfAnim, 0.9)
            bPutScarInProgress = Player.Character.Animation.isPlaying(animSetMain, scarfAnim)
            bWasHandlingScarf = True
            If keepAnimChar OrElse bWasHandlingScarf Then
                Dim cAT As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, scarfAnim)
                ' When the animation is no longer playing, its time is taken as 1 instead of being
                ' read.
                If Not keepAnimChar Then
                    cAT = 1
                End If
                ' Past the fraction scarfObjectAttachTimeCoef of the animation, the scarf is
                ' shown. Each axis of its offset moves 5% of the remaining gap per frame toward
                ' the visible or hidden offset, so a gap of 0.2 shrinks to 0.19.
                If cAT > scarfAnimTime * scarfObjectAttachTimeCoef Then
                    scarfObject.Visible = True
                    If bScarfOn Then
                        If Not scarfAttach.X = scarfAttachVisible.X Then
                            scarfAttach.X += (scarfAttachVisible.X - scarfAttach.X) * 0.05
                        End If
                        If Not scarfAttach.Y = scarfAttachVisible.Y Then
                            scarfAttach.Y += (scarfAttachVisible.Y - scarfAttach.Y) * 0.05
                        End If
                        If Not scarfAttach.Z = scarfAttachVisible.Z Then
                            scarfAttach.Z += (scarfAttachVisible.Z - scarfAttach.Z) * 0.05
                        End If
                    Else
                        If Not scarfAttach.X = scarfAttachHidden.X Then
                            scarfAttach.X += (scarfAttachHidden.X - scarfAttach.X) * 0.05
                        End If
                        If Not scarfAttach.Y = scarfAttachHidden.Y Then
                            scarfAttach.Y += (scarfAttachHidden.Y - scarfAttach.Y) * 0.05
                        End If
                        If Not scarfAttach.Z = scarfAttachHidden.Z Then
                            scarfAttach.Z += (scarfAttachHidden.Z - scarfAttach.Z) * 0.05
                        End If
                    End If
                    scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttach, scarfAttachRotation)
                End If
                ' At the end, the offset snaps to its exact target, because the easing above only
                ' approaches it. Both flags are then cleared, and bPutScarf is set to the opposite
                ' of bScarfOn.
                If cAT > scarfAnimTime Then
                    bPutScarInProgress = False
                    bWasHandlingScarf = False
                    bPutScarf = Not bScarfOn

                    If Exists(scarfObject) Then
                        If bScarfOn Then
                            scarfObjectOnFace = True
                            scarfObject.Visible = True
                            scarfAttach = scarfAttachVisible
                            scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttachVisible, scarfAttachRotation)
                        Else
                            scarfObjectOnFace = False
                            scarfObject.Visible = False
                            scarfAttach = scarfAttachHidden
                            scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttachHidden, scarfAttachRotation)
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not bModOK Then
            Exit Sub
        End If
        ' When the menu's tick returns True, a synthesized Enter press is sent.
        If mMenu.main_tick Then
            Call fakeKeyDown(Keys.Enter)
        End If
        ' Runs t200msTick at most once every 200 ms, whatever the frame rate. playerCamTick below
        ' runs even when bModOn is off.
        If Now.Subtract(timer200Ms).TotalMilliseconds > 200 Then
            timer200Ms = Now
            t200msTick()
        End If

        playerCamTick()
        If bModOn Then
            putRemScarfTick()
            If bHideHUD Then
                Native.Function.Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
            End If
            ' playerVehicle still holds the previous frame's value here, because it is refreshed
            ' further down. Phone use counts only while in a vehicle.
            If Exists(playerVehicle) AndAlso (Game.isGameKeyPressed(GameKey.Phone) OrElse Game.isGameKeyPressed(GameKey.CellphoneLeft)) Then
                timeUsingGamePhone = Now
            End If
            ' The HUD stays hidden for 1500 ms after the last phone key press.
            If Now.Subtract(timeUsingGamePhone).TotalMilliseconds < 1500 Then
                Native.Function.Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
                bGamePhoneOnScreen = True
            Else
                bGamePhoneOnScreen = False
            End If

            ' bDead here is the previous frame's value, because the death check comes later in
            ' this tick.
            If Not bDead Then
                'Tratamento via slimDX (xbox controller)
                xboxControlTick()

                searchAreaTick()

                ' The star effect counts down 1.8 per frame when a pre-wanted level exists,
                ' otherwise 2.5, and wraps to 30 when it drops below 0. At 2.5 a cycle takes 13
                ' frames, since 30 minus 12 steps is exactly 0 and the next step wraps. With
                ' nothing pending, it parks at -10.
                If wantedLevelDesired > 0 OrElse preWantedLevel > 0 OrElse scanInProgress Then
                    If preWantedLevel > 0 Then
                        wantedStarsEffectStep -= 1.8
                    Else
                        wantedStarsEffectStep -= 2.5
                    End If
                    If wantedStarsEffectStep < 0 Then
                        wantedStarsEffectStep = 30
                    End If
                Else
                    wantedStarsEffectStep = -10
                End If
                scarePedsTick()
                damageIndicatorTick()
                playerDamageTick()
                blackOutTick()
                wayPointTick()
                takeDownTick()
                barrierTick()

                Select Case Player.Character.Weapons.Current
                    Case Weapon.Handgun_DesertEagle, Weapon.Handgun_Glock, Weapon.Episodic_9, Weapon.Episodic_13, Weapon.Episodic_12, Weapon.Episodic_7, Weapon.Episodic_6, Weapon.Episodic_8, Weapon.Episodic_16, Weapon.Thrown_Grenade, Weapon.Thrown_Molotov, Weapon.SMG_Uzi, Weapon.SMG_MP5
                        bPlayerWithSmallGun = True
                    Case Else
                        bPlayerWithSmallGun = False
                End Select
            End If

            playerHealth = Player.Character.Health
            ' Death means health below 0, or a death within the last 3000 ms. Zero is excluded, so
            ' a timer with no recorded death does not count.
            Dim tempLastDeath As Integer = GTA.Native.Function.Call(Of Integer)("GET_TIME_SINCE_LAST_DEATH")
            If playerHealth < 0 OrElse (tempLastDeath < 3000 AndAlso tempLastDeath > 0) Then
                bDead = True
                timeDead = Now
                bDrawWanted = False
                wantedLevelDesired = 0
                preWantedLevel = 0
                damageIndicatorCount = 0
                bloodFX.Clear()
                bClearWantedLevel = False
                If bBlackoutRunning Then
                    toggleBlackout()
                End If
            ElseIf bDead AndAlso Now.Subtract(timeDead).TotalMilliseconds > 3000 Then
                bDead = False
            End If

            If bDead Then
                Exit Sub
            End If

            beingArrested = GTA.Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")
            Dim tempLastArrest As Integer = GTA.Native.Function.Call(Of Integer)("GET_TIME_SINCE_LAST_ARREST")
            ' An arrest in the last 2 s clears the same wanted and damage state as death, but does
            ' not set bDead.
            If tempLastArrest < 2000 AndAlso tempLastArrest > 0 Then
                bDrawWanted = False
                wantedLevelDesired = 0
                bClearWantedLevel = False
                preWantedLevel = 0
                damageIndicatorCount = 0
                bloodFX.Clear()
            End If

            If bPlayerOverTrain AndAlso playerHealth >= 0 AndAlso Not beingArrested Then
                Player.Character.PreventRagdoll = True
            End If
            ' isRagdoll stays True for 3 s after the game stops reporting ragdoll.
            If Player.Character.isRagdoll Then
                isRagdoll = True
                timeInRagdoll = Now
            ElseIf isRagdoll AndAlso Now.Subtract(timeInRagdoll).TotalMilliseconds > 3000 Then
                isRagdoll = False
            End If

            bPlayerInControl = Player.CanControlCharacter
            playerVehicle = Player.Character.CurrentVehicle
            ' bPlayerOk gates the whole block below. Any failure falls into the teardown branch.
            bPlayerOk = playerHealth >= 0 AndAlso bPlayerInControl AndAlso Not beingArrested

            bAiming = myNative.isGameKeyDown(GameKey.Aim)
            bShooting = myNative.isGameKeyDown(GameKey.Attack)
            bPlayerCrouching = myNative.isGameKeyDown(GameKey.Crouch)
            bPlayerSprinting = myNative.isGameKeyDown(GameKey.Sprint)
            bMoveForward = myNative.isGameKeyDown(GameKey.MoveForward)

            If bPlayerOk Then
                carRCTick()

                weaponWheelTick()

                ' The 1 s timer only advances while the player is OK, so it pauses during
                ' cutscenes, arrest and loss of control.
                If Now.Subtract(timer1Sec).TotalMilliseconds > 1000 Then
                    timer1Sec = Now
                    timer1SecTick()
                End If

                witnessMainTick()
                findItensTick()
                ' Iterating from the end keeps indexes valid if an entry is removed during its
                ' tick. Each item's exceptions are swallowed so one item cannot stop the others.
                For i As Short = itensList.Count - 1 To 0 Step -1
                    Try
                        itensList.Item(i).tick()
                    Catch
                    End Try
                Next
                ' Unlike the items loop, this one has no Try, so an exception here leaves
                ' general_tick.
                For i As Short = crazyDriversList.Count - 1 To 0 Step -1
                    crazyDriversList.Item(i).tick()
                Next
                ' Enemy markers follow their peds on screen, so they are placed every frame.
                For i As Short = enemyList.Count - 1 To 0 Step -1
                    enemyList.Item(i).tick()
                Next
                findTargetTick()
                cameraHackTick()
                hackTick()
                ' The crosshair fades in or out by 5 per frame within 0 to 100, which is 20 frames
                ' for a full fade. It shows only when armed, on foot, with no active camera, and
                ' not sprinting unless aiming or shooting.
                If (Not bPlayerSprinting OrElse bShooting OrElse bAiming) AndAlso Not pedUnarmed(Player.Character) AndAlso Not Exists(actualCamera) AndAlso Not Exists(playerVehicle) Then
                    If crosshairGunFade < 100 Then
                        crosshairGunFade += 5
                    End If
                ElseIf crosshairGunFade > 0 Then
                    crosshairGunFade -= 5
                End If
                victimsDamageTick()
                If bDrawHackLink Then
                    ' Screen position of the right hand, used when the hack link is drawn.
                    playerPos2D = myNative.CoordToScreen(Player.Character.GetBonePosition(Bone.RightHand))
                End If
            Else
                ' Witness state is dropped only on death or arrest. Any other loss of control
                ' still resets the crosshair, scarf flags, camera hack, waypoint and RC car.
                If playerHealth < 0 OrElse beingArrested Then
                    clearWitness()
                End If
                crosshairGunFade = 0
                crosshairDamageFade = 0
                bPutScarInProgress = False
                bWasHandlingScarf = False
                endCameraHack()
                waypoint = Nothing
                wayPointVisible = False
                deactivateRCCar()
            End If
        End If
    End Sub

    Private Sub clearWitness()
        If Exists(witnessBlip) Then
            witnessBlip.Delete()
        End If
        ' The pending witness call sound is stopped before the witness reference is released.
        If Exists(lastWitnessCall) Then
            lastWitnessCall.stopSound()
        End If
        myNative.NoLongerNeededSafely(aWitness)
        witnessCallProgress = 0
        ' The flee order is wrapped so a failure on the ped does not interrupt cleanup. aWitness
        ' is cleared only after it has been used for the flee.
        Try
            If Exists(aWitness) AndAlso aWitness.Health > 0 Then
                aWitness.Task.FleeFromChar(Player.Character)
            End If
        Catch
        End Try
        aWitness = Nothing
    End Sub

    Private Sub removeHackPhone()
        ' The flag is set even when the phone object does not exist, so the hidden state still
        ' applies.
        hideHackPhone = True
        If Exists(hackPhone) Then
            hackPhone.Visible = False
        End If
    End Sub

End Class
