' Per-tick world upkeep for the script: each routine reads the current game state (player health,
' peds and cars nearby, trains, camera) and updates fields shared across the partial class, such
' as lists, timers, flags and wanted-level values. timer1SecTick coordinates much of this: it
' calls idleBarriersTick, moneyPickupTick, reloadWitnessList and other helpers, and refreshes
' wantedLevel before the witness logic reads it. Most loops wrap each entity access in an empty
' Try/Catch, so an entity that vanishes mid-loop only skips that item. Lists are pruned by walking
' backwards, so RemoveAt never shifts an index not yet visited.
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Native

Partial Public Class WatchDogsMod
    Inherits Script


    ''' <summary>
    ''' Acts once per request: bDetachFromTrain is cleared after the detach, so later calls do
    ''' nothing until the flag is set again.
    ''' </summary>
    Private Sub detachPlayerFromTrain()
        If bDetachFromTrain AndAlso Native.Function.Call(Of Boolean)("IS_PED_ATTACHED_TO_ANY_CAR", Player.Character) Then
            Dim objectPos As Vector3 = Player.Character.GetBonePosition(Bone.Root)
            ' Warping to the character's own root bone position takes the player out of the train
            ' attachment without moving them.
            Native.Function.Call("WARP_CHAR_FROM_CAR_TO_COORD", Player.Character, objectPos.X, objectPos.Y, objectPos.Z)
            Player.Character.Detach()
            If Exists(trainBelowPlayer) Then
                ' Copying the train's velocity lets the player keep the train's motion instead of
                ' stopping dead.
                Player.Character.Velocity = trainBelowPlayer.Velocity
            End If
            bDetachFromTrain = False
        End If
    End Sub

    ''' <summary>
    ''' Drops money objects that no longer exist, then gives every other ped within 25 units of the
    ''' first remaining money object a TCrazy4MoneyPeople aimed at a random entry. The instance is
    ''' not stored here, so its constructor is the only effect.
    ''' </summary>
    Private Sub moneyPickupTick()
        Dim i As Integer

        ' On an empty list the range Count - 1 To 0 is -1 To 0, so the loop body never runs.
        For i = moneyFromATMList.Count - 1 To 0 Step -1
            Try
                If Not Exists(moneyFromATMList(i)) Then
                    moneyFromATMList.RemoveAt(i)
                End If
            Catch
                'do nothing
            End Try
        Next

        Try
            If moneyFromATMList.Count > 0 Then

                For Each b As Ped In World.GetPeds(moneyFromATMList(0).Position, 25)
                    Try
                        If b IsNot Nothing AndAlso b <> Game.LocalPlayer.Character Then
                            ' TRandom.Next excludes its upper bound, so with 3 entries the index
                            ' is 0, 1 or 2.
                            Dim peds As New TCrazy4MoneyPeople(b, moneyFromATMList(TRandom.Next(0, moneyFromATMList.Count)))
                        End If
                    Catch
                        'do nothing
                    End Try
                Next
            End If
        Catch
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Moves hackedTrain one unit per call toward hackedTrainDesiredSpeed and clears hackedTrain
    ''' once a step passes the target and is clamped. Example: 10.5 toward 8 gives 9.5, 8.5, 7.5,
    ''' which is clamped to 8 and the train is released. The release happens only in the clamp
    ''' branches.
    ''' </summary>
    Private Sub trainHackTick()
        If Exists(hackedTrain) Then
            If hackedTrain.Speed > hackedTrainDesiredSpeed Then
                hackedTrain.Speed -= 1
                If hackedTrain.Speed < hackedTrainDesiredSpeed Then
                    hackedTrain.Speed = hackedTrainDesiredSpeed
                    hackedTrain = Nothing
                End If
            ElseIf hackedTrain.Speed < hackedTrainDesiredSpeed Then
                hackedTrain.Speed += 1
                If hackedTrain.Speed > hackedTrainDesiredSpeed Then
                    hackedTrain.Speed = hackedTrainDesiredSpeed
                    hackedTrain = Nothing
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses exceptions as flow control: a barrier over 100 units from the camera, a missing
    ''' barrier, or any error while reading it all end up in the Catch, which moves it near the
    ''' world origin, releases it and drops it from the list.
    ''' </summary>
    Private Sub idleBarriersTick()
        For i As Integer = idleBarriers.Count - 1 To 0 Step -1
            Try
                If Exists(idleBarriers(i)) Then
                    If idleBarriers(i).Position.DistanceTo(Game.CurrentCamera.Position) > 100 Then
                        Throw New Exception("done")
                    End If
                Else
                    Throw New Exception("gone")
                End If
            Catch
                ' Nested Try, because setting Position on a barrier that no longer exists can
                ' throw too.
                Try
                    idleBarriers(i).Position = Vector3.Zero.Around(10)
                Catch
                    'goit
                End Try
                myNative.NoLongerNeededSafely(idleBarriers(i))
                idleBarriers.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True only when the current weapon ID is 0, 45 or 46. Every other ID counts as armed.
    ''' </summary>
    Private Function pedUnarmed(p As Ped)
        Return p.Weapons.Current = 0 OrElse p.Weapons.Current = 46 OrElse p.Weapons.Current = 45
    End Function

    ''' <summary>
    ''' While popMachineActive exists, releases one can each time more than 500 ms have passed. The
    ''' can is spawned hidden, attached at the dispenser offset on the machine, shown after a 50 ms
    ''' wait, detached and pushed away.
    ''' </summary>
    Private Sub sodaHackTick()

        If Exists(popMachineActive) Then
            If Now.Subtract(timerReleaseSoda).TotalMilliseconds > 500 Then
                timerReleaseSoda = Now
                ' Counts attempts, not cans that were actually created.
                sodasReleased += 1
                Dim o As GTA.Object = World.CreateObject(sodaCanList(TRandom.Next(0, sodaCanList.Count)), SomeNativeCalls.getCreationPos(15))
                If Exists(o) Then
                    o.Visible = False
                    SomeNativeCalls.playSoundFromObject("anim_can_machine_push_button_and_vend", popMachineActive, -1)
                    Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", o, popMachineActive, False, -0.1, -0.39, -0.45, 0, Helper.DegreeToRadian(90), 0)
                    SomeNativeCalls.waitEx(50)
                    o.Visible = True
                    o.Detach()
                    ' The push points from the machine to the can, with a strength of 3, 4 or 5,
                    ' since Next excludes 6.
                    o.ApplyForce(Vector3.Normalize(o.Position - popMachineActive.Position) * TRandom.Next(3, 6))
                    o.NoLongerNeeded()
                End If

                ' The machine stops once sodasToRelease cans are out.
                If sodasReleased >= sodasToRelease Then
                    popMachineActive = Nothing
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Expires at most one blood overlay per call. When health has dropped since the last call, it
    ''' adds overlays, all using one random texture, and ends the camera hack and the RC car.
    ''' </summary>
    Private Sub playerDamageTick()
        'menage bloodFX
        For i As Short = bloodFX.Count - 1 To 0 Step -1
            If Now.Subtract(bloodFX(i).timer).TotalMilliseconds > bloodFX(i).timeRemove Then
                bloodFX.RemoveAt(i)
                ' Exit For limits removal to one expired overlay per call, even when several have
                ' timed out.
                Exit For
            End If
        Next


        If playerDamageFXEnabled AndAlso bTexturesOK Then
            If lastPlayerHealth > playerHealth Then
                Dim amountDamage As Integer = lastPlayerHealth - playerHealth
                Dim i As Short = TRandom.Next(0, texBloodFXList.Count)
                ' The Double bound is narrowed to Short with rounding: 12 damage gives 2.4,
                ' rounded to 2, so k runs 0 to 2 and adds 3 overlays; 2 damage gives 0.4, rounded
                ' to 0, so it still adds 1.
                For k As Short = 0 To amountDamage * 0.2
                    ' Caps the list at 10 overlays in total.
                    If bloodFX.Count < 10 Then
                        bloodFX.Add(New TBloodFX(texBloodFXList(i)))
                    Else
                        Exit For
                    End If
                Next
                endCameraHack()
                deactivateRCCar()
            End If
            ' Updated only while the feature is enabled and the textures loaded, so the first call
            ' after enabling compares against an older value.
            lastPlayerHealth = playerHealth
        End If
    End Sub

    ''' <summary>
    ''' Finds the first armed ped that damaged the player, remembers it for 30 calls, and computes a
    ''' screen position and rotation for an arrow pointing toward it.
    ''' </summary>
    Private Sub damageIndicatorTick()
        If Not damageIndicatorEnabled Then
            Return
        End If
        If damageIndicatorCount > 0 Then
            ' The arrow disappears 30 calls after the last hit unless a new hit resets the
            ' counter.
            damageIndicatorCount -= 1
            If damageIndicatorCount <= 0 Then
                lastPedAttackedPlayer = Nothing
            End If
        End If


        For Each p As Ped In pedsAroundList
            Try
                If Exists(p) AndAlso p.Weapons.Current <> 0 Then
                    If Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_DAMAGED_BY_CHAR", Player.Character, p) Then
                        Dim bkpPlayerHealth = Player.Character.Health
                        ' Clearing the last damage entity means HAS_CHAR_BEEN_DAMAGED_BY_CHAR will
                        ' next report only new hits.
                        Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", Player.Character)
                        ' Below 10 health, damageChar is called with 10 and 2.
                        If Player.Character.Health < 10 Then
                            SomeNativeCalls.damageChar(Player.Character, 10, 2)
                        End If
                        lastPedAttackedPlayer = p
                        damageIndicatorCount = 30

                        Exit For
                    End If
                End If
            Catch
                'do nothing
            End Try
        Next

        If Exists(lastPedAttackedPlayer) Then
            Dim posPed As Vector3 = lastPedAttackedPlayer.Position
            ' Reference point 2 units ahead of the camera and 0.5 below it, used as the origin of
            ' the arrow's direction on screen.
            Dim posCam As Vector3 = Game.CurrentCamera.Position + (Vector3.WorldDown * 0.5) + (Game.CurrentCamera.Direction * 2)

            Dim scp As Vector2 = myNative.CoordToScreen(posPed)
            posPed.X = scp.X
            posPed.Y = scp.Y
            ' Z is zeroed on both projected points so the normalized difference is a pure
            ' screen-plane direction.
            posPed.Z = 0
            scp = myNative.CoordToScreen(posCam)
            posCam.X = scp.X
            posCam.Y = scp.Y
            posCam.Z = 0

            Dim screenDir As Vector3 = Vector3.Normalize(posPed - posCam)
            Dim radius As Double = 175
            Dim drawPos As Vector2
            ' The arrow sits 175 units from the screen centre, scaled by getHeightCoef.
            drawPos.X = screenDir.X * radius * myNative.getHeightCoef
            drawPos.Y = screenDir.Y * radius * myNative.getHeightCoef

            Dim aux As Vector3 = Game.CurrentCamera.Direction
            aux.Z = 0

            ' If the camera is closer to the attacker than a point one horizontal step ahead of
            ' it, the attacker is behind: the offset is mirrored and doubled, and the rotation is
            ' not turned by 180.
            If lastPedAttackedPlayer.Position.DistanceTo2D(Game.CurrentCamera.Position) < lastPedAttackedPlayer.Position.DistanceTo2D(Game.CurrentCamera.Position + aux) Then
                damageIndicatorPos = screenCenter - (drawPos * 2)
                damageIndicatorRot = Helper.DegreeToRadian(Helper.DirectionToHeading(screenDir))
            Else
                damageIndicatorPos = screenCenter + drawPos
                damageIndicatorRot = Helper.DegreeToRadian(Helper.DirectionToHeading(screenDir) + 180)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the car whose centre lies nearest to the camera's view ray, within 1.35 units. Each
    ''' car is measured against the point on the ray at that car's own distance from the camera.
    ''' Example: a car 20 units away is compared to the point 20 units along the ray.
    ''' </summary>
    Private Sub targetedCarTick()
        Dim nearest As Double = 1000
        ' If the player has entered the car targeted on the last call, its marker item is removed.
        ' targetedCar is then reset on every call.
        If Exists(targetedCar) AndAlso targetedCar = Player.Character.CurrentVehicle Then
            If Exists(targetedCarItem) AndAlso itensList.Contains(targetedCarItem) Then
                itensList.Remove(targetedCarItem)
                targetedCarItem = Nothing
            End If
        End If
        targetedCar = Nothing
        Dim distance As Double
        Dim raycastPoint As Vector3
        Try
            For Each v As Vehicle In carsAroundPlayer
                Try
                    If Exists(v) AndAlso v <> Player.Character.CurrentVehicle Then
                        Dim dr As Ped = v.GetPedOnSeat(VehicleSeat.Driver)
                        If Exists(dr) AndAlso dr.Health < 0 Then
                            ' The loop ends right after the removal, so no enumeration continues
                            ' over the changed collection. Cars not yet checked are skipped this
                            ' call.
                            carsAroundPlayer.Remove(v)
                            Exit For
                        End If
                        distance = v.Position.DistanceTo(Game.CurrentCamera.Position)
                        raycastPoint = (Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * distance))
                        distance = v.Position.DistanceTo(raycastPoint)
                        If distance < 1.35 AndAlso distance < nearest Then
                            nearest = distance
                            targetedCar = v

                        End If
                    End If
                Catch
                    'do nothing
                End Try
            Next
        Catch
            'outch!
        End Try
        If Exists(targetedCar) Then
            If Not Exists(targetedCarItem) Then
                ' One TItem is reused while a car stays targeted; only its veh is updated on each
                ' call.
                targetedCarItem = New TItem(Nothing, targetedCar)
                targetedCarItem.bAlarm = True
                targetedCarItem.maxDistance = 26
                targetedCarItem.multipleOptions = True
                targetedCarItem.iconOffset = Vector3.RelativeTop * 1.5
            End If
            targetedCarItem.veh = targetedCar
            If Not itensList.Contains(targetedCarItem) Then
                itensList.Add(targetedCarItem)
            End If
        Else
            If Exists(targetedCarItem) AndAlso itensList.Contains(targetedCarItem) Then
                itensList.Remove(targetedCarItem)
                targetedCarItem = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' While any "computermain" script instance runs, hides the HUD, keeps the player controllable
    ''' and not ignored, and turns off the camera controls. Dying or being arrested ends that
    ''' script.
    ''' </summary>
    Private Sub webTick()
        If Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "computermain") > 0 Then
            ' bRestoreHideHud makes the HUD setting save once on entry and restore once on exit,
            ' so forcing it hidden does not overwrite the stored choice.
            If bRestoreHideHud Then
                bRestoreHideHud = False
                tmpHideHUD = bHideHUD
            End If

            bHideHUD = True
            Player.CanControlCharacter = True
            Player.IgnoredByEveryone = False
            Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)

            If playerHealth < 0 OrElse beingArrested Then
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "computermain")
            End If
        Else
            If Not bRestoreHideHud Then
                bRestoreHideHud = True
                bHideHUD = tmpHideHUD
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Death forces the desired level to 0, and a nonzero actual level is cleared only while the
    ''' desired level is 0.
    ''' </summary>
    Private Sub wantedLevelControlTick()
        If bControlWantedLevel Then
            If playerHealth < 0 Then
                wantedLevelDesired = 0
            End If
            If wantedLevelDesired = 0 AndAlso wantedLevel > 0 Then
                myNative.changeWantedLevel(0, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the amount and clamps the result to between 1 and 6. Example: 0 + 0.1 gives 0.1, which
    ''' is raised to 1, and 5.95 + 0.1 is capped at 6.
    ''' </summary>
    Private Sub increasePreWantedeLevel(amount As Double)
        If preWantedLevel + amount > 6 Then
            preWantedLevel = 6
        Else
            preWantedLevel += amount
        End If
        If preWantedLevel < 1 Then
            preWantedLevel = 1
        End If
    End Sub

    ''' <summary>
    ''' Only for an armed player, and at most once per second through the shared timeScarePeds.
    ''' While aiming, living non-cop peds that are not already fleeing, are within 5 units of a
    ''' point 5 units ahead along the camera direction, and have spotted the player each raise
    ''' preWantedLevel and then drive off at 25 or flee on foot.
    ''' </summary>
    Private Sub scarePedsTick()
        If Not pedUnarmed(Player.Character) Then
            If bAiming Then
                If Now.Subtract(timeScarePeds).TotalMilliseconds > 1000 Then
                    timeScarePeds = Now
                    For Each scaredPed As Ped In World.GetPeds(Player.Character.Position + Game.CurrentCamera.Direction * 5, 5)
                        Try
                            If Exists(scaredPed) AndAlso scaredPed <> Player.Character AndAlso scaredPed.Health > 0 AndAlso scaredPed.PedType <> PedType.Cop AndAlso Not Native.Function.Call(Of Boolean)("IS_PED_FLEEING", scaredPed) AndAlso (Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR_IN_FRONT", scaredPed, Player.Character)) Then
                                increasePreWantedeLevel(0.1)
                                If Exists(scaredPed.CurrentVehicle) Then
                                    scaredPed.Task.CruiseWithVehicle(scaredPed.CurrentVehicle, 25, False)
                                Else
                                    scaredPed.Task.FleeFromChar(Player.Character)
                                End If
                            End If
                        Catch
                            'nothing
                        End Try
                    Next
                    ' Shooting while aiming adds one more step, but only when no wanted level is
                    ' desired.
                    If bShooting Then
                        If wantedLevelDesired <= 0 Then
                            increasePreWantedeLevel(0.1)
                        End If
                    End If
                End If
            ElseIf bShooting Then
                If Now.Subtract(timeScarePeds).TotalMilliseconds > 1000 Then
                    timeScarePeds = Now
                    If wantedLevelDesired <= 0 Then
                        increasePreWantedeLevel(0.1)
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Housekeeping that runs each time this is called: scarf visibility, the police scanner,
    ''' battery recharge of 0.15 per call, health regeneration, preWantedLevel decay, cop-driver
    ''' handling, the train walk object, the waypoint, and syncing the weapon slots.
    ''' </summary>
    Private Sub timer1SecTick()
        checkScarf()
        If Not bScarfOn AndAlso Exists(scarfObject) AndAlso Not bPutScarInProgress Then
            scarfObject.Visible = False
        End If


        If wantedLevelDesired < 1 Then
            Native.Function.Call("DISABLE_POLICE_SCANNER")
        Else
            Native.Function.Call("ENABLE_POLICE_SCANNER")
        End If
        If bInfiniteBattery Then
            batteryAmount = 3
        ElseIf batteryAmount < 3 Then
            batteryAmount += 0.15
        End If

        Dim playerMoving As Boolean = bPlayerSprinting OrElse Player.Character.Velocity.Length > 3

        'chaca animacao de sorrir e etc
        If playerMoving Then
            Player.Character.Animation.Play(animSetMain, "", 8, 1280)
        End If

        If Player.Character.Animation.isPlaying(animsetWitness, "cellphone_text") Then
            timeUsingGamePhone = Now
        End If

#Region "improve cops"

        ' For each cop driving a car that is not a helicopter, a TCopDriver is created. Within 100
        ' units (2D), the wanted level is set to 0 and then back to its current value.
        If wantedLevel > 0 AndAlso bImproveCopsHandling AndAlso Exists(playerVehicle) AndAlso playerVehicle.Speed > 5 Then
            For Each p As Ped In pedsAroundList
                Try
                    If Exists(p) AndAlso p.PedType = PedType.Cop AndAlso Exists(p.CurrentVehicle) AndAlso p.CurrentVehicle.Model.isHelicopter = False Then
                        Dim d As Ped = p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver)

                        If Exists(d) AndAlso d = p Then
                            Dim copDriver As New TCopDriver(p)
                            If d.Position.DistanceTo2D(Player.Character.Position) < 100 Then
                                myNative.changeWantedLevel(0, False)
                                myNative.changeWantedLevel(wantedLevel, True)
                            End If
                        End If
                    End If
                Catch
                    'do nothing
                End Try
            Next
        End If

#End Region

        If preWantedLevel > 0 AndAlso Not scanInProgress AndAlso Not Exists(aWitness) Then
            ' Decays by 0.025 per call, so going from 1 to 0 takes 40 calls, and this is paused
            ' during a scan or while a witness exists.
            preWantedLevel -= 0.025
            If preWantedLevel < 0 Then
                preWantedLevel = 0
            End If
        End If
        ' The threshold reads the cached playerHealth, while the alive check reads the live
        ' character Health.
        If playerHealth < 50 AndAlso Player.Character.Health > 0 Then
            Player.Character.Health += 1
        End If


        If bAvoidCopSpawnOnFoot Then
            ' Runs only when the option is on, so it always passes False.
            Native.Function.Call("SET_CREATE_RANDOM_COPS", Not bAvoidCopSpawnOnFoot)
        End If
        If bPlayerOverTrain Then
            If Not Exists(walkTrainObjectColision) Then
                walkTrainObjectColision = World.CreateObject("cj_cash_pile_1", Player.Character.Position)
                startupWalkOnTrainObjectCol = True
            End If
            checkWalkOverTrainObject()

        End If

        'reload barriers
        idleBarriersTick()

        moneyPickupTick()

        waypoint = Game.GetWaypoint
        If Exists(waypoint) Then
            ' The ground is probed from 30 units above the waypoint, and the result is lifted 1
            ' unit.
            wayPointLastPos = myNative.getGroundPos(waypoint.Position + (Vector3.WorldUp * 30), False) + Vector3.WorldUp
        End If

        reloadVictims()
        playerWeaponsTick()

        ' Refreshed here so reloadWitnessList reads the current level. Earlier checks in this
        ' method used the previous value.
        wantedLevel = myNative.getWantedLevel
        reloadWitnessList()

        If Not bShowWeaponWheel Then
            For Each s As TSlot In slotsList
                For Each w As TWeapon In s.weapons
                    ' Exit For leaves only the inner loop, so a later slot holding the same weapon
                    ' ID overwrites actualWeaponSlot.
                    If w.weaponID = Player.Character.Weapons.Current Then
                        actualWeaponSlot = s
                        actualWeaponSlot.weaponIndex = s.weapons.IndexOf(w)
                        actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoTotal = Player.Character.Weapons.Current.Ammo
                        actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoClip = Player.Character.Weapons.Current.AmmoInClip
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub


    ''' <summary>
    ''' Only while witnesses are enabled and none is active. It starts witnesses when there is no
    ''' blackout, no wanted level and no scan, and either a kill happened in the last 20 s with
    ''' preWantedLevel above 0, or the player is armed and on foot. Otherwise the list is cleared.
    ''' </summary>
    Private Sub reloadWitnessList()
        If bWitnessEnabled AndAlso Not Exists(aWitness) Then
            If Not bBlackoutRunning AndAlso wantedLevel <= 0 AndAlso Not scanInProgress AndAlso ((preWantedLevel > 0 AndAlso Now.Subtract(timeSinceLastKill).TotalMilliseconds < 20000) OrElse (Not pedUnarmed(Player.Character) AndAlso Not Exists(playerVehicle))) Then
                For Each p As Ped In pedsAroundList
                    Try
                        ' Candidates must be within 30 units, alive, not needed for a mission, on
                        ' foot and in the player's room.
                        If Exists(p) AndAlso p <> Player.Character AndAlso p.Position.DistanceTo(Player.Character.Position) < 30 AndAlso p.Health >= 0 AndAlso Not p.isRequiredForMission AndAlso Not Exists(p.CurrentVehicle) AndAlso p.CurrentRoom = Player.Character.CurrentRoom Then
                            If wantedLevel > 0 AndAlso p.PedType = PedType.Cop Then
                                witnessList.Clear()
                            Else
                                Dim wit As New TWitness(p)
                            End If
                        End If
                    Catch
                        'not loaded properly
                    End Try
                Next
            Else
                witnessList.Clear()
            End If
            ' Runs whether the list was filled or cleared.
            witnessTick()
        End If
    End Sub

End Class
