' Runs the mod's per-tick behaviour for witnesses, the player's scarf, the player's custom
' animations and damage to nearby peds, all sharing fields of the partial WatchDogsMod class.
' reloadVictims rebuilds pedsAroundList and victimsList. victimsDamageTick checks only the peds
' that were on screen at that rebuild. witnessTick promotes one entry of witnessList to the single
' active witness aWitness. witnessMainTick then drives that witness until the call completes, the
' witness dies or is cleared. animsTick times how long the player has been armed or unarmed and
' uses those times to put on or remove the scarf through setScarf and to pick idle and gun-hiding
' animations.
Imports GTA
Imports System.Math
Imports GTA.Native

Partial Public Class WatchDogsMod
    Inherits GTA.Script

#Region "Subs & Functions"

    ''' <summary>
    ''' Drives the active witness each tick. It measures elapsed call time, keeps the phone
    ''' animation and prop attached, and either completes the call or updates the on-screen marker
    ''' and the witness's movement.
    ''' </summary>
    Private Sub witnessMainTick()
        'Witness calls cops and disappears after that

        If Not Exists(aWitness) Then
            ' With no witness, the call timer is restarted every tick, so a newly promoted witness
            ' always starts from zero progress.
            timerWitnessCallingCops = Now
            witnessCallProgress = 0
            bDrawWitnessIcon = False
            bResetWitnessPhone = True
        Else
            ' Progress is elapsed milliseconds since the last tick in which no witness existed.
            witnessCallProgress = Now.Subtract(timerWitnessCallingCops).TotalMilliseconds
            If Not aWitness.Animation.isPlaying(animsetWitness, "cellphone_talk") Then
                ' Restarting the phone animation also sends the witness running 100 units directly
                ' away from the player and flags the phone to be re-attached.
                aWitness.Animation.Play(animsetWitness, "cellphone_talk", 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                aWitness.Task.RunTo(aWitness.Position + Vector3.Normalize(aWitness.Position - Player.Character.Position) * 100)
                bResetWitnessPhone = True
            End If
            If Not Exists(witnessPhone) Then
                ' The phone is created on one tick and attached on a later tick, because attaching
                ' happens only in the Else branch once the object exists.
                witnessPhone = World.CreateObject(New Model("amb_mobile_2"), SomeNativeCalls.getCreationPos(15))
            Else
                If bResetWitnessPhone Then
                    bResetWitnessPhone = False
                    witnessPhone.AttachToPed(aWitness, Bone.RightHand, New Vector3(0.09, -0.01, -0.04), New Vector3(Helper.DegreeToRadian(170), Helper.DegreeToRadian(-10), Helper.DegreeToRadian(-10)))
                    witnessPhone.NoLongerNeeded()
                End If
            End If

            ' Higher pre-wanted levels shorten the call by 500 ms per level. For example,
            ' preWantedLevel 4 gives 10000 - 2000 = 8000 ms.
            witnessCallTime = 10 * 1000 - preWantedLevel * 500

            If witnessCallProgress > witnessCallTime Then
                ' When already wanted, the level is changed to 0 and then back to the current
                ' level. Otherwise a search area is created.
                If wantedLevel > 0 Then
                    myNative.changeWantedLevel(0, False)
                    myNative.changeWantedLevel(wantedLevel, True)
                    bClearWantedLevel = True
                Else
                    createSearchArea()
                End If
                ' Both the candidate list and the active witness are cleared, so the next witness
                ' must be spotted from scratch.
                witnessList.Clear()
                clearWitness()
            Else
                If Not myNative.isCoordVisible(aWitness.Position, 1, True) Then
                    ' For an off-screen witness, a point 3.5 units in front of the camera, pushed
                    ' 2 units toward the witness, is projected so the icon sits near the screen
                    ' centre and leans toward the witness's side.
                    Dim newPos As Vector3 = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 3.5 + Vector3.Normalize(aWitness.Position - Game.CurrentCamera.Position) * 2
                    witness2dPos = myNative.CoordToScreen(newPos)

                    Dim newPos1 As New Vector3(witness2dPos.X, witness2dPos.Y, 0)
                    Dim newPos2 As New Vector3(screenCenter.X, screenCenter.Y, 0)

                    Dim _vDir As Vector3 = Vector3.Normalize(newPos2 - newPos1)
                    witnessNotOnScreen = True
                    ' The arrow angle comes from the screen direction between the projected point
                    ' and screen centre, turned by -90 degrees and converted to radians.
                    witnessArrowRot = Helper.DegreeToRadian(Helper.DirectionToHeading(_vDir) - 90)
                Else
                    ' For a visible witness, the icon is placed 0.5 units above the head bone.
                    witness2dPos = myNative.CoordToScreen(aWitness.GetBonePosition(Bone.Head) + Vector3.WorldUp * 0.5)
                    witnessNotOnScreen = False
                End If

                ' The effect counter steps by 3 and wraps once it passes 100. For example, 99
                ' becomes 102, which resets to 0, so the stored value stays between 0 and 99.
                witnessIconEffectStep += 3

                If witnessIconEffectStep > 100 Then
                    witnessIconEffectStep = 0
                End If

                bDrawWitnessIcon = True

                ' A dead witness ends the call through witnessDied, and nothing else in this tick
                ' runs for it.
                If aWitness.Health < 0 Then
                    witnessDied()
                    Exit Sub
                End If

                Dim _witnessDistToPlayer As Double = aWitness.Position.DistanceTo2D(Player.Character.Position)

                ' Within 20 units, or when the player aims or shoots while the witness is on
                ' screen, the witness flees. The flee task is issued again only when requested or
                ' when the ped is no longer fleeing.
                If _witnessDistToPlayer < 20.0 OrElse ((bAiming OrElse bShooting) AndAlso aWitness.isOnScreen) Then
                    If witnessShouldFlee OrElse Not GTA.Native.Function.Call(Of Boolean)("IS_PED_FLEEING", aWitness) Then
                        witnessShouldFlee = False
                        witnessShouldGoToPl = True
                        aWitness.Task.FleeFromChar(Player.Character)
                    End If
                ElseIf _witnessDistToPlayer > 30.0 Then
                    If witnessShouldGoToPl Then
                        witnessShouldFlee = True
                        witnessShouldGoToPl = False
                        aWitness.Task.RunTo(Player.Character.Position, False)
                    End If
                Else
                    ' Between 20 and 30 units inclusive, all tasks are cleared on every tick.
                    aWitness.Task.ClearAll()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Plays a random call-avoided sound, if any are loaded, and then clears the active witness.
    ''' </summary>
    Private Sub witnessDied()
        If witnessAvoidedCalls.Count > 0 Then
            witnessAvoidedCalls(TRandom.Next(0, witnessAvoidedCalls.Count)).play(True)
        End If
        clearWitness()
    End Sub

    ''' <summary>
    ''' Walks the candidate list backwards so RemoveAt inside the loop does not shift entries still
    ''' to be visited. Any exception, including the deliberate "gone" one, drops that candidate.
    ''' </summary>
    Private Sub witnessTick()
        For idx As Short = witnessList.Count - 1 To 0 Step -1
            Try
                ' Missing, dead or more than 50 units away candidates are removed through the
                ' Catch block.
                If Not Exists(witnessList(idx).witness) OrElse _
                    witnessList(idx).witness.Health < 0 OrElse _
                    witnessList(idx).witness.Position.DistanceTo(Player.Character.Position) > 50 Then
                    Throw New Exception("gone")
                End If

                ' New witnesses are promoted only while none is active and no scan is running.
                If Not Exists(aWitness) AndAlso Not scanInProgress Then
                    'add witness

                    If Not witnessList(idx).spotted AndAlso Not GTA.Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR_IN_FRONT", witnessList(idx).witness, Player.Character) Then
                        ' Until a candidate has been marked spotted, its timer keeps resetting
                        ' while it cannot see the player in front of it.
                        witnessList(idx).timer = Now
                    ElseIf Now.Subtract(witnessList(idx).timer).TotalMilliseconds > 10 * 1000 Then
                        aWitness = witnessList(idx).witness

                        ' Promotion raises the pre-wanted level to at least 1.
                        If preWantedLevel < 1 Then
                            preWantedLevel = 1
                        End If

                        ' Marks the witness as required for a mission and replaces any earlier
                        ' witness blip with a small red map-only blip.
                        aWitness.isRequiredForMission = True

                        If Exists(witnessBlip) Then
                            witnessBlip.Delete()
                        End If

                        witnessBlip = aWitness.AttachBlip()

                        If Exists(witnessBlip) Then
                            With witnessBlip
                                .Name = "Witness"
                                .Color = BlipColor.Red
                                .Scale = 0.75
                                .Display = BlipDisplay.MapOnly
                            End With
                        End If
                        aWitness.Task.ClearAllImmediately()
                        bResetWitnessPhone = True

                        ' The whole candidate list is cleared once one ped becomes the witness.
                        witnessList.Clear()

                        If aWitness.Gender = Gender.Female Then
                            If witnessFemaleCalls.Count > 0 Then
                                ' Picks the call sound by gender and keeps it in lastWitnessCall.
                                ' Empty sound lists are skipped.
                                lastWitnessCall = witnessFemaleCalls(TRandom.Next(0, witnessFemaleCalls.Count))
                                lastWitnessCall.play(True)
                            End If
                        Else
                            If witnessMaleCalls.Count > 0 Then
                                lastWitnessCall = witnessMaleCalls(TRandom.Next(0, witnessMaleCalls.Count))
                                lastWitnessCall.play(True)
                            End If
                        End If
                        ' Leaving here is required, because continuing the loop would index into
                        ' the now-empty list.
                        Exit Sub
                    Else
                        If witnessList(idx).witness.Position.DistanceTo(Player.Character.Position) > 50 Then
                            witnessList(idx).spotted = False
                            witnessList(idx).timer = Now
                        End If
                        ' Each remaining case marks the candidate as spotted.
                        witnessList(idx).spotted = True
                        ' A cop who spots the player raises the wanted level to 1 straight away
                        ' and starts the wanted overlay with texWantedIn.
                        If witnessList(idx).witness.PedType = PedType.Cop Then
                            myNative.changeWantedLevel(1, True)
                            wantedLevelDesired = 1
                            bClearWantedLevel = True
                            bDrawWanted = True
                            drawWantedTimer = Now
                            wantedTexture = texWantedIn
                        End If
                    End If
                End If
            Catch ex As Exception
                witnessList.RemoveAt(idx)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Scans weapon slots 0 to 44 and, for each slot with ammo whose id is not in playerWeapons,
    ''' builds a TPlayerWeapon from its ammo and clip counts and calls saveAmmo.
    ''' </summary>
    Private Sub playerWeaponsTick()
        'Find player's guns

        Dim _isNewGun As Boolean
        For idx As Short = 0 To 44
            If Player.Character.Weapons.Item(idx).Ammo > 0 Then
                _isNewGun = True
                For Each plWeapon As TPlayerWeapon In playerWeapons
                    If plWeapon.id = idx Then
                        _isNewGun = False
                        Exit For
                    End If
                Next

                If _isNewGun Then
                    Dim tempPlayerWeapon As New TPlayerWeapon(idx, CShort(Player.Character.Weapons.Item(idx).Ammo), CShort(Player.Character.Weapons.Item(idx).AmmoInClip))
                    saveAmmo()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear search of playerWeapons by id. It returns the first match, or Nothing when no entry
    ''' has that id.
    ''' </summary>
    Private Function findWeapon(id As Short) As TPlayerWeapon
        For Each plWeapon As TPlayerWeapon In playerWeapons
            If plWeapon.id = id Then
                Return plWeapon
            End If
        Next

        Return Nothing
    End Function

    Private Sub playWheelScrollSound()
        'Weapon wheel is limited to prevent too funny sounds
        If bWheelSoundsOk Then
            ' The sound plays only while bWheelSoundsOk is set.
            weaponWheelTickSound.play(True)
        End If
    End Sub

    ''' <summary>
    ''' Creates the scarf prop if it does not exist, resetting its attach offset to the hidden one.
    ''' It returns whether the prop exists after the attempt, which is False if creation failed.
    ''' </summary>
    Private Function checkScarf() As Boolean
        If Not Exists(scarfObject) Then
            scarfAttach = scarfAttachHidden
            scarfObject = World.CreateObject(New Model(sScarfModel), SomeNativeCalls.getCreationPos(15))
        End If

        Return Exists(scarfObject)
    End Function

    ''' <summary>
    ''' Starts putting the scarf on or taking it off. It does nothing if the prop is missing or a
    ''' scarf animation is already in progress, and each direction acts only from the matching
    ''' opposite state, so repeated calls are harmless.
    ''' </summary>
    Private Sub setScarf(bON As Boolean)
        If Not Exists(scarfObject) Then
            Exit Sub
        End If

        If Not bPutScarInProgress Then
            If bON Then
                If Not bScarfOn AndAlso Not scarfObjectOnFace Then
                    ' The prop is attached hidden at the head first. scarfAnimTime and
                    ' scarfObjectAttachTimeCoef are kept for use while the animation is in
                    ' progress.
                    scarfObject.Visible = False
                    scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttachHidden, scarfAttachRotation)
                    scarfAnim = "put_scarf"
                    scarfAnimTime = 0.44
                    scarfObjectAttachTimeCoef = 0.7

                    If bPlayerCrouching Then
                        ' Crouching selects the "_c" variant of the animation name.
                        scarfAnim += "_c"
                    End If
                    If Not bAiming AndAlso Not bShooting Then
                        myNative.securePlayAnim(Nothing, animSetMain, scarfAnim, 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)

                        SomeNativeCalls.waitEx(100)
                        bPutScarInProgress = True
                    Else
                        ' While aiming or shooting, the animation is skipped and the scarf is
                        ' attached visibly on the face at once.
                        scarfAttach = scarfAttachVisible

                        scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttachVisible, scarfAttachRotation)
                        scarfObject.Visible = True
                        bPutScarf = False
                        scarfObjectOnFace = True
                        SomeNativeCalls.waitEx(100)
                    End If
                    bWasHandlingScarf = False
                    bScarfOn = True
                End If
            Else
                If bScarfOn AndAlso scarfObjectOnFace Then
                    ' Removal starts from the visible position and then plays "rem_scarf". State
                    ' flags flip immediately, so bPutScarf is already True while the animation
                    ' runs.
                    scarfObject.AttachToPed(Player.Character, Bone.Head, scarfAttachVisible, scarfAttachRotation)

                    scarfAnim = "rem_scarf"
                    scarfAnimTime = 0.42
                    scarfObjectAttachTimeCoef = 0.88

                    If bPlayerCrouching Then
                        scarfAnim += "_c"
                    End If
                    myNative.securePlayAnim(Nothing, animSetMain, scarfAnim, 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)

                    SomeNativeCalls.waitEx(100)
                    bPutScarInProgress = True
                    bWasHandlingScarf = False
                    scarfObjectOnFace = False
                    bPutScarf = True
                    bScarfOn = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates armed and unarmed timers, applies automatic scarf changes, and chooses the idle,
    ''' crouch-gun and gun-hiding animations, along with the blocking of ambient upper-body
    ''' animation.
    ''' </summary>
    Private Sub animsTick()
        If Game.isGameKeyPressed(GameKey.Reload) Then
            timerReloading = Now
        End If

        ' All custom animation is skipped in water, over a train, in ragdoll, within 2 seconds of
        ' a reload, or during hacking.
        If Player.Character.isInWater OrElse bPlayerOverTrain Then
            Exit Sub
        ElseIf isRagdoll Then
            Exit Sub
        ElseIf Now.Subtract(timerReloading).TotalMilliseconds < 2000 Then
            Exit Sub
        ElseIf (bHackIn OrElse bHackOut OrElse _
        (bStartHackAnim AndAlso Player.Character.isInMeleeCombat)) Then
            Exit Sub
        End If

        ' Jumping, being airborne or swimming defers everything below for 3 seconds.
        If myNative.isGameKeyDown(GameKey.Jump) OrElse Player.Character.isInAir OrElse Player.Character.isInWater Then
            timerJumping = Now
        End If
        If Now.Subtract(timerJumping).TotalMilliseconds < 3000 Then
            Exit Sub
        End If

        'Timers
        If lastPlayerWeapon <> Player.Character.Weapons.Current Then
            timerWithGun = Now
            timerWithoutGun = Now
        End If
        lastPlayerWeapon = Player.Character.Weapons.Current
        ' Unarmed, camera and object count as holding no gun. timerWithGun keeps resetting while
        ' unarmed, so timerWithGunMs measures time spent holding a gun and timerWithoutGunMs
        ' measures time spent without one.
        If lastPlayerWeapon = Weapon.Unarmed OrElse _
            lastPlayerWeapon = Weapon.Misc_Camera OrElse _
            lastPlayerWeapon = Weapon.Misc_Object Then
            timerWithGun = Now
        Else
            timerWithoutGun = Now
        End If

        Dim timerWithGunMs As Double = Now.Subtract(timerWithGun).TotalMilliseconds
        Dim timerWithoutGunMs As Double = Now.Subtract(timerWithoutGun).TotalMilliseconds

        If timerWithGunMs > 10 * 1000 Then
            ' After 10 seconds with a gun, a witness whose call has not begun (progress at most 0)
            ' is cleared.
            If witnessCallProgress <= 0 Then
                clearWitness()
            End If
        End If
        'End Timers

        Dim _scarfMode As Short = scarfMode
        ' Only mode 0 is automatic. Any other scarfMode value passes through unchanged, so 1 or 2
        ' forces setScarf each tick, which is harmless because setScarf ignores repeats.
        Select Case _scarfMode
            Case 0
                ' The scarf goes on after 3 seconds holding a gun or when wanted, but not in a
                ' vehicle while unwanted. It comes off after 3 seconds unarmed while unwanted.
                If bPutScarf AndAlso (timerWithGunMs > 3 * 1000 OrElse wantedLevel > 0) Then
                    If Not (wantedLevel <= 0 AndAlso Exists(Player.Character.CurrentVehicle)) Then
                        _scarfMode = 1
                    End If
                ElseIf (Not bPutScarf AndAlso timerWithoutGunMs > 3 * 1000) AndAlso wantedLevel <= 0 Then
                    _scarfMode = 2
                End If
        End Select

        Select Case _scarfMode
            Case 1
                setScarf(True)
            Case 2
                setScarf(False)
        End Select

        Dim isPlayingScarfAnim As Boolean = myNative.isPlayingAnim(Nothing, animSetMain.Name, scarfAnim, 0.9)
        ' Everything after this point applies only on foot.
        If Exists(playerVehicle) Then
            Exit Sub
        End If

        Dim bIsMoving As Boolean
        ' Sprinting or a speed above 3 counts as moving.
        If bPlayerSprinting OrElse Player.Character.Velocity.Length > 3.0 Then
            bIsMoving = True
        Else
            bIsMoving = False
        End If

        If bIsMoving AndAlso bHackOut AndAlso Player.Character.Animation.isPlaying(animSetMain, "hack") Then
            ' The hack animation is ended by playing an empty animation name in animSetMain, which
            ' is the same way this method ends its other custom animations.
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
        End If

        ' Any wanted level, weapon, recent gun use, movement, crouching, or a base animation other
        ' than idle or walk restarts the idle timer and cancels the idle_idle loop.
        If wantedLevel > 0 OrElse Not pedUnarmed(Player.Character) OrElse _
        timerWithoutGunMs < 2 * 1000 OrElse bIsMoving OrElse _
        bPlayerCrouching OrElse _
        Not (bMoveForward OrElse Player.Character.Animation.isPlaying(animsetMove, "idle") OrElse Player.Character.Animation.isPlaying(animsetMove, "walk")) Then
            timerIdle = Now
            If Not isPlayingScarfAnim AndAlso Player.Character.Animation.isPlaying(animSetMain, "idle_idle") Then
                Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
            End If
            bStartIdleIdleAnim = True
        Else
            ' After 4 seconds of qualifying stillness, "idle_idle_in" plays once, since
            ' bStartIdleIdleAnim is cleared. The looping "idle_idle" then starts once the helper
            ' no longer reports the intro as playing at 0.68.
            If Now.Subtract(timerIdle).TotalMilliseconds > 4 * 1000 Then
                If bPlayIdleAnim AndAlso Not isPlayingScarfAnim AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "idle_idle") Then
                    If bStartIdleIdleAnim Then
                        bStartIdleIdleAnim = False
                        bCancelUpperBodyAnim = True
                        myNative.securePlayAnim(Nothing, animSetMain, "idle_idle_in", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                    End If

                    If Not myNative.isPlayingAnim(Nothing, animSetMain.Name, "idle_idle_in", 0.68) Then
                        bCancelUpperBodyAnim = True
                        Player.Character.Animation.Play(animSetMain, "idle_idle", 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                    End If
                End If
            End If
        End If

        ' Crouching with a small gun for over 2 seconds, without aiming or shooting, holds the
        ' "tst" animation. bResetTstAnim makes sure it is ended exactly once afterwards.
        If bPlayerWithSmallGun AndAlso Not bAiming AndAlso Not bShooting AndAlso Not isPlayingScarfAnim AndAlso bPlayerCrouching AndAlso timerWithGunMs > 2 * 1000 Then
            If Not Player.Character.Animation.isPlaying(animSetMain, "tst") Then
                Player.Character.Animation.Play(animSetMain, "tst", 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                bResetTstAnim = True
            End If
        ElseIf bResetTstAnim AndAlso Not isPlayingScarfAnim Then
            bResetTstAnim = False
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
        End If

        ' Standing still, unwanted and holding a small gun for over 2 seconds plays "armed_walk".
        ' Otherwise that animation is ended if it is playing.
        If bPlayHideGunAnim AndAlso wantedLevel <= 0 AndAlso Not isPlayingScarfAnim AndAlso Not bPlayerCrouching AndAlso Not bIsMoving AndAlso Not bAiming AndAlso Not bShooting AndAlso timerWithGunMs > 2 * 1000 AndAlso bPlayerWithSmallGun Then
            Dim tmpStrAnim As String = "armed_walk"
            If Not Player.Character.Animation.isPlaying(animSetMain, tmpStrAnim) Then
                bResetHidingGunAnim = True
                bCancelUpperBodyAnim = True
                Player.Character.Animation.Play(animSetMain, tmpStrAnim, 8, AnimationFlags.Unknown05 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
            End If
        ElseIf Not isPlayingScarfAnim AndAlso Player.Character.Animation.isPlaying(animSetMain, "armed_walk") Then
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
        End If

        ' The ambient, gesture, head-IK and viseme blocks are re-applied every tick while
        ' bCancelUpperBodyAnim is set, and they are lifted only once the player moves.
        If (bCancelUpperBodyAnim) Then
            GTA.Native.Function.Call("BLOCK_CHAR_AMBIENT_ANIMS", Player.Character, 1)
            GTA.Native.Function.Call("BLOCK_CHAR_GESTURE_ANIMS", Player.Character, 1)
            GTA.Native.Function.Call("BLOCK_CHAR_HEAD_IK", Player.Character, 1)
            GTA.Native.Function.Call("BLOCK_CHAR_VISEME_ANIMS", Player.Character, 1)
        End If
        If (bIsMoving AndAlso bCancelUpperBodyAnim) Then
            bCancelUpperBodyAnim = False
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
            GTA.Native.Function.Call("BLOCK_CHAR_AMBIENT_ANIMS", Player.Character, 0)
            GTA.Native.Function.Call("BLOCK_CHAR_GESTURE_ANIMS", Player.Character, 0)
            GTA.Native.Function.Call("BLOCK_CHAR_HEAD_IK", Player.Character, 0)
            GTA.Native.Function.Call("BLOCK_CHAR_VISEME_ANIMS", Player.Character, 0)
        End If
    End Sub

    ''' <summary>
    ''' Handles at most one damaged victim per tick because of Exit For. Errors for a single ped are
    ''' swallowed so the rest of the tick still runs.
    ''' </summary>
    Private Sub victimsDamageTick()
        For Each victim As Ped In victimsList
            Try
                If Exists(victim) AndAlso victim.Health >= 0 AndAlso GTA.Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_DAMAGED_BY_CHAR", victim, Player.Character) Then
                    ' Clearing the last damage entity means the next check reports only new damage
                    ' by the player.
                    GTA.Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", victim)
                    SomeNativeCalls.damageChar(victim, 10, 2)

                    If victim = aWitness Then
                        witnessDied()
                    End If

                    ' The crosshair flash is triggered on foot, or in a vehicle only while
                    ' shooting.
                    If Not Exists(playerVehicle) OrElse bShooting Then
                        crosshairDamageFade = 100
                    End If

                    ' A hit adds 0.1 to the pre-wanted level, and a kill adds 0.1 more, for 0.2 in
                    ' total.
                    increasePreWantedeLevel(0.1)
                    If victim.Health < 0 Then
                        increasePreWantedeLevel(0.1)
                    End If

                    timeSinceLastKill = Now

                    ' Hurting a cop while unwanted sets the wanted level to 1 directly.
                    If wantedLevel < 1 AndAlso victim.PedType = PedType.Cop Then
                        wantedLevelDesired = 1
                        wantedLevel = 1
                        myNative.changeWantedLevel(1, True)
                    End If
                    Exit For
                End If
            Catch
            End Try
        Next

        ' The flash fades by 2 per tick, so a full flash of 100 lasts 50 ticks.
        If crosshairDamageFade > 0 Then
            crosshairDamageFade -= 2
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the ped lists from living peds within 100 units, excluding the player. It also
    ''' tunes cop accuracy and blackout panic along the way, and swallows errors for individual
    ''' peds.
    ''' </summary>
    Private Sub reloadVictims()
        'remove all save targets from target list
        victimsList.Clear()
        pedsAroundList.Clear()

        For Each curPed As Ped In World.GetPeds(Player.Character.Position, 100)
            Try
                If Exists(curPed) AndAlso curPed <> Player.Character AndAlso curPed.Health >= 0 Then
                    pedsAroundList.Add(curPed)
                    If curPed.PedType = PedType.Cop Then
                        'increase cops accuracy
                        If bIncreaseCopsAccuracy Then
                            ' When enabled, each cop found gets a random accuracy from TRandom
                            ' between 80 and 100.
                            GTA.Native.Function.Call("SET_CHAR_ACCURACY", curPed, TRandom.Next(80, 100))
                        End If
                    Else
                        If bBlackoutRunning Then
                            If Exists(curPed.CurrentVehicle) Then
                                ' During a blackout, near-stationary civilian drivers (speed under
                                ' 2) are set to cruise at 15. Near-stationary walkers run to a
                                ' random point around them, with a 20 percent chance of screaming.
                                If curPed.CurrentVehicle.Speed < 2.0F Then
                                    curPed.Task.AlwaysKeepTask = True
                                    curPed.Task.CruiseWithVehicle(curPed.CurrentVehicle, 15, False)
                                End If
                            Else
                                If curPed.Velocity.Length < 2.0F Then
                                    curPed.Task.RunTo(curPed.Position.Around(100))
                                    If TRandom.NextDouble < 0.2 Then
                                        GTA.Native.Function.Call("HIGH_FALL_SCREAM", curPed)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' A TEnemy is constructed for every armed ped, and for every cop while the
                    ' player is wanted.
                    If Not pedUnarmed(curPed) OrElse (wantedLevel > 0 AndAlso curPed.PedType = PedType.Cop) Then
                        Dim newEnemy As New TEnemy(curPed)
                    End If

                    ' Only peds on screen at this rebuild are added to victimsList, so
                    ' victimsDamageTick ignores off-screen peds until the next rebuild.
                    If curPed.isOnScreen Then
                        victimsList.Add(curPed)
                    End If
                End If
            Catch
            End Try
        Next
    End Sub

#End Region

End Class
