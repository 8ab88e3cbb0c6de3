' Runs the phone-hacking interaction one step at a time. Holding the hack key or button while
' targetItem exists charges hackingLoad. At 100, hack() takes the battery cost and sends control
' to one effect routine, picked by the target's flags. bHackIn and bHackOut track the two phases
' of the "hack" animation: the player's ambient, gesture, head IK and viseme animations stay
' blocked while either runs, and the prop phone is attached or removed as the phases end. Once a
' hack fires, lastTargetItem, timeSinceLastHack and postHackFX drive a short link effect toward
' the hacked item, and ATMHack and heliHack clear targetItem when they finish.
Imports System.Math

Imports GTA
Imports GTA.Native

Imports System.Windows.Forms

Imports NAudio
Imports NAudio.Wave

Partial Public Class WatchDogsMod
    Inherits Script


    Private Sub hackTick()
        ' These blocks are set again on every call while either phase is active, so they hold for
        ' the whole animation.
        If bHackIn OrElse bHackOut Then
            [Function].Call("BLOCK_CHAR_AMBIENT_ANIMS", Player.Character, True)
            [Function].Call("BLOCK_CHAR_GESTURE_ANIMS", Player.Character, True)
            [Function].Call("BLOCK_CHAR_HEAD_IK", Player.Character, True)
            [Function].Call("BLOCK_CHAR_VISEME_ANIMS", Player.Character, True)
        End If

        If bHackIn Then
            ' The in phase ends when isPlayingAnim with 0.21 reports false for "hack". The phone
            ' is then shown in the hand, and the animation goes back to normal speed from the
            ' doubled rate set when it started.
            If Not myNative.isPlayingAnim(Nothing, animSetMain.Name, "hack", 0.21) Then
                bHackIn = False
                If Exists(hackPhone) Then
                    hideHackPhone = False
                    hackPhone.Visible = True
                    hackPhone.AttachToPed(Player.Character, CType(1219, Bone), New Vector3(0.09F, -0.01F, -0.04F), New Vector3(Helper.DegreeToRadian(170), Helper.DegreeToRadian(-10), Helper.DegreeToRadian(-10)))
                    ' The object is released to the game while it is still attached;
                    ' removeHackPhone takes it away later.
                    hackPhone.NoLongerNeeded()
                End If
                myNative.setAnimSpeed(Nothing, animSetMain.Name, "hack", 1)
            End If

        ElseIf bHackOut Then
            ' The out phase ends at the 0.67 check. The phone is removed, the animation blocks are
            ' lifted, and the base set is played with an empty animation name and flags 1280.
            If Not myNative.isPlayingAnim(Nothing, animSetMain.Name, "hack", 0.67) Then
                removeHackPhone()
                bHackOut = False

                [Function].Call("BLOCK_CHAR_AMBIENT_ANIMS", Player.Character, False)
                [Function].Call("BLOCK_CHAR_GESTURE_ANIMS", Player.Character, False)
                [Function].Call("BLOCK_CHAR_HEAD_IK", Player.Character, False)
                [Function].Call("BLOCK_CHAR_VISEME_ANIMS", Player.Character, False)
                Player.Character.Animation.Play(animSetMain, "", 8, CType(1280, AnimationFlags))
            End If
        End If

        ' This covers a cancelled charge: with no phase running and the load drained to zero or
        ' below, the phone is removed.
        If Not bHackIn AndAlso Not bHackOut AndAlso hackingLoad <= 0 Then
            removeHackPhone()
        End If

        If Exists(targetItem) Then
            If GTA.Game.isKeyPressed(hkHackItem) OrElse myControl.isButtonDown(xhkHackItem, 0) Then
                ' Each held call adds 5 starting from 0, so 20 held calls reach 100 and the next
                ' held call fires. hack() then resets the load to 0.
                If hackingLoad = 100 Then
                    timerSinceLastHack = Now
                    bHackIn = True
                    bHackOut = True
                    bStartHackAnim = True
                    If Exists(soundHack) Then
                        soundHack.play(True)
                    End If

                    ' The battery cost is only deducted here, when the hack fires. The earlier
                    ' check only tests it.
                    batteryAmount -= targetItem.batteryRequired
                    hack()

                Else
                    ' At the start of a charge, the cost is subtracted and added back just to test
                    ' whether it is affordable. For example, battery 10 and cost 15 gives -5, so
                    ' the value is restored and the call returns without charging. With cost 0,
                    ' the test, phone creation and task clearing are all skipped.
                    If hackingLoad <= 0 AndAlso targetItem.batteryRequired > 0 Then
                        batteryAmount -= targetItem.batteryRequired
                        If batteryAmount < 0 Then
                            batteryAmount += targetItem.batteryRequired
                            Return
                        Else
                            batteryAmount += targetItem.batteryRequired
                        End If
                        If Not Exists(hackPhone) Then
                            ' The phone is created at getCreationPos(15) and only goes onto the
                            ' hand bone when the in phase finishes.
                            hackPhone = World.CreateObject("amb_mobile_2", SomeNativeCalls.getCreationPos(15))
                        End If
                        Player.Character.Task.ClearAll()
                    End If

                    hackingLoad += 5
                    ' bStartHackAnim is true on the first held call after a release, so the
                    ' animation starts once per press. It is not played while sprinting, in a
                    ' vehicle or over a train, but the load still charges.
                    If bStartHackAnim Then
                        bStartHackAnim = False
                        bHackIn = True
                        If Not bPlayerSprinting AndAlso Not Exists(playerVehicle) AndAlso Not bPlayerOverTrain Then
                            [Function].Call("BLOCK_CHAR_AMBIENT_ANIMS", Player.Character, True)
                            [Function].Call("BLOCK_CHAR_GESTURE_ANIMS", Player.Character, True)
                            [Function].Call("BLOCK_CHAR_HEAD_IK", Player.Character, True)
                            [Function].Call("BLOCK_CHAR_VISEME_ANIMS", Player.Character, True)
                            myNative.securePlayAnim(Nothing, animSetMain, "hack", 8, CType(1280, AnimationFlags))
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "hack", 2)
                        End If
                    End If
                End If
            Else
                ' Releasing re-arms the animation start and drains 5 per call. A load of 40 takes
                ' 8 released calls to reach 0.
                bStartHackAnim = True
                If hackingLoad > 0 Then
                    hackingLoad -= 5
                End If
            End If
        Else
            ' Losing the target drops the charge at once instead of draining it.
            hackingLoad = 0
        End If

        If bDrawHackLink Then
            Dim timeAfterHack As Double
            timeAfterHack = (Now.Subtract(timeSinceLastHack)).TotalMilliseconds
            If Exists(lastTargetItem) Then
                If Exists(lastTargetItem.obj) Then
                    ' The link's screen anchor follows the object, or else the vehicle, offset by
                    ' iconOffset plus one unit of relative bottom.
                    lastTargetItem.pos2DBase = myNative.CoordToScreen(lastTargetItem.obj.GetOffsetPosition(lastTargetItem.iconOffset + Vector3.RelativeBottom))
                ElseIf Exists(lastTargetItem.veh) Then
                    lastTargetItem.pos2DBase = myNative.CoordToScreen(lastTargetItem.veh.GetOffsetPosition(lastTargetItem.iconOffset + Vector3.RelativeBottom))
                End If
            End If
            ' For the first 350 ms, a new TPostHackFX is built once the previous one is more than
            ' 50 ms old. Between 350 and 1500 ms the effect is cleared. After 1500 ms drawing
            ' stops and the last target is forgotten.
            If timeAfterHack < 350 Then
                If Not Exists(postHackFX) OrElse (Now.Subtract(postHackFX.timeFX)).TotalMilliseconds > 50 Then
                    If Exists(lastTargetItem) Then
                        postHackFX = New TPostHackFX(Player.Character, lastTargetItem, Nothing)
                    End If
                End If
            ElseIf timeAfterHack > 1500 Then
                bDrawHackLink = False
                postHackFX = Nothing
                lastTargetItem = Nothing
            Else
                postHackFX = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the charge, stamps the hack time, starts the link effect for the current target, then
    ''' runs exactly one effect routine.
    ''' </summary>
    Private Sub hack()
        hackingLoad = 0
        timeSinceLastHack = Now
        bDrawHackLink = True
        lastTargetItem = targetItem

        If Exists(targetItem) Then
            ' Camera targets take precedence over every other flag; the RC car is shut down first
            ' if one exists.
            If targetItem.bCamera Then
                If Exists(RCCar) Then
                    deactivateRCCar()
                End If
                cameraInteract()
                Return
            End If

            ' The first matching flag group wins, in this order. A target with none of these flags
            ' gets only the reset and the link effect.
            If targetItem.bBurst OrElse targetItem.bElectricChock OrElse targetItem.bBurstCellphone Then
                burstHack()
            ElseIf targetItem.bExplode Then
                explodeHack()
            ElseIf targetItem.bAlarm OrElse targetItem.bCarLock OrElse targetItem.bCarUnLock OrElse targetItem.bCarRC Then
                alarmHack()
            ElseIf targetItem.bTrafficL Then
                trafficLHack()
            ElseIf targetItem.bBarrier Then
                barrierHack()
            ElseIf targetItem.bATMExplode OrElse targetItem.bATMFreeMoney OrElse targetItem.bATMElectrocute Then
                ATMHack()
            ElseIf targetItem.bTrainGo OrElse targetItem.bTrainStop OrElse targetItem.bTrainReturn Then
                trainHack()
            ElseIf targetItem.bPopMachine Then
                popMachineHack()
            ElseIf targetItem.bHelicopter Then
                heliHack()
            End If

        Else
            ' With no target, an active auxiliary camera is switched off and the real camera
            ' object is shown again. If the hack animation is still playing, the base animation
            ' replaces it and the witness phone is detached and released.
            If Exists(camAux) AndAlso camAux.isActive Then
                camAux.Deactivate()
                If Exists(actualCamera) Then
                    actualCamera.Visible = True
                    actualCamera = Nothing
                    If Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                        Player.Character.Animation.Play(animSetMain, "", 8, CType(1280, AnimationFlags))
                        If Exists(witnessPhone) Then
                            witnessPhone.Detach()
                            witnessPhone.Position = Vector3.Zero.Around(10)
                            myNative.NoLongerNeededSafely(witnessPhone)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ATMHack()
        If Exists(targetItem) Then
            ' The time is stamped before any effect runs, whichever ATM variant applies.
            targetItem.timeWaitHackAgain = Now

            If targetItem.bATMExplode Then
                SomeNativeCalls.playSoundFromObject("fm6_undertaker_coffin_lid_break", targetItem.obj, -1)
                World.AddExplosion(targetItem.obj.Position, CType(0, ExplosionType), 0.1F, False, True, 0.001F)
                SomeNativeCalls.triggerPTFX("exp_grenade", targetItem.obj.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeLeft * 0.5F), New Vector3(90, 0, 0), 0.3)
                SomeNativeCalls.triggerPTFX("imp_exp_metal", targetItem.obj.Position, Vector3.Zero, 0.3)

                SomeNativeCalls.triggerPTFX("player_wasted_cash", targetItem.obj.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeLeft * 0.5F), New Vector3(90, 0, 0), 1.2)
                ' Each live ped within 5 m of the ATM's ground point takes 25 plus a random amount
                ' of damage, ragdolls, and is pushed with force 2 along the unit vector from the
                ' ATM to the ped. The Try lets one failing ped not stop the loop.
                Dim tmpPedArr As Ped() = World.GetPeds(targetItem.obj.Position.ToGround(), 5.0F)
                For i = 0 To tmpPedArr.Length() - 1
                    Dim tmpPed As Ped = tmpPedArr(i)
                    Try
                        If Exists(tmpPed) AndAlso tmpPed.Health >= 0 Then
                            SomeNativeCalls.damageChar(tmpPed, 25 + TRandom.Next(0, 21), 2)
                            tmpPed.PreventRagdoll = False
                            tmpPed.Euphoria.BeingShot.Start(2000)
                            tmpPed.ApplyForce(Vector3.Normalize(tmpPed.Position - targetItem.obj.Position) * 2.0F)
                        End If
                    Catch
                    End Try

                    ' One extra cash burst is fired for every ped found, on top of the first one.
                    SomeNativeCalls.triggerPTFX("player_wasted_cash", targetItem.obj.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeLeft * 0.5F), New Vector3(90, 0, 0), 1.2)
                Next

                ' The loop starts at 3, so the pickup count is the upper bound minus 2: an upper
                ' bound of 8 gives 6 pickups. Each is placed around affectPos at radius 0.2 + 2.0
                ' × NextDouble.
                For i As Short = 3 To TRandom.Next(6, 11) Step 1
                    Pickup.CreateMoneyPickup(targetItem.affectPos.ToGround().Around(CSng(0.2 + 2.0 * TRandom.NextDouble())), TRandom.Next(100, 1001))
                Next
                ' Every cj_cash_pile_1 object within 10 m of affectPos in 2D is added to
                ' moneyFromATMList.
                For Each tmpCashPile As [Object] In World.GetAllObjects(New Model("cj_cash_pile_1"))
                    Try
                        If tmpCashPile IsNot Nothing AndAlso tmpCashPile.Position.DistanceTo2D(targetItem.affectPos.ToGround()) < 10 Then
                            moneyFromATMList.Add(tmpCashPile)
                        End If
                    Catch
                    End Try
                Next

            ElseIf targetItem.bATMFreeMoney Then
                Dim tmpMoneyFromATMFX As New TFreeMoneyFX(targetItem.obj.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeLeft * 0.5F), targetItem.affectPos.ToGround())

            ElseIf targetItem.bATMElectrocute Then
                ' The spark effect's scale is drawn from TRandom.Next(2, 5).
                SomeNativeCalls.triggerPTFX("dest_lightbulb_on", targetItem.obj.GetOffsetPosition(Vector3.RelativeFront * 0.5F), Vector3.Zero, TRandom.Next(2, 5))
                SomeNativeCalls.playSoundFromObject("dest_lightbulb_on_mt", targetItem.obj, -1)
                ' Electrocution uses a smaller 2.5 m radius but a higher base damage of 50.
                For Each tmpPed As Ped In World.GetPeds(targetItem.obj.Position.ToGround(), 2.5F)
                    Try
                        If Exists(tmpPed) AndAlso tmpPed.Health >= 0 Then
                            SomeNativeCalls.damageChar(tmpPed, 50 + TRandom.Next(0, 21), 2)
                            tmpPed.PreventRagdoll = False
                            tmpPed.Euphoria.BeingShot.Start(2000)
                            tmpPed.ApplyForce(Vector3.Normalize(tmpPed.Position - targetItem.obj.Position) * 2.0F)
                        End If
                    Catch
                    End Try

                    ' This is built outside the Try, so every ped returned gets one, including
                    ' peds that failed the check or threw.
                    Dim electrocutedPed As New TElectrocutedPeds(tmpPed)
                Next

            End If

            ' Clearing the target stops the held key from firing on this item again.
            targetItem = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Each branch records the train, its current speed, and a target speed: 25 to go, 0 to stop,
    ''' -20 to return. targetItem is left set.
    ''' </summary>
    Private Sub trainHack()
        If Exists(targetItem) Then
            If targetItem.bTrainGo Then
                hackedTrain = targetItem.veh
                ' Velocity.Length is a magnitude, so it is never negative even when the train is
                ' reversing.
                Me.hackedTrainSpeed = hackedTrain.Velocity.Length()
                hackedTrainDesiredSpeed = 25
            ElseIf targetItem.bTrainStop Then
                hackedTrain = targetItem.veh
                Me.hackedTrainSpeed = hackedTrain.Velocity.Length()
                hackedTrainDesiredSpeed = 0
            ElseIf targetItem.bTrainReturn Then
                hackedTrain = targetItem.veh
                Me.hackedTrainSpeed = hackedTrain.Velocity.Length()
                hackedTrainDesiredSpeed = -20
            End If
        End If
    End Sub

    Private Sub heliHack()
        If Exists(targetItem) AndAlso Exists(targetItem.veh) Then

            For Each tmpPed As Ped In World.GetPeds(targetItem.veh.Position, 10.0F)
                Try
                    ' Only peds within 10 m whose current vehicle is the helicopter are affected:
                    ' each has its tasks cleared and is held on a 10000 ms wait.
                    If Exists(tmpPed) AndAlso tmpPed.CurrentVehicle = targetItem.veh Then
                        tmpPed.Task.ClearAll()
                        tmpPed.Task.AlwaysKeepTask = True
                        tmpPed.Task.Wait(10000)
                    End If
                Catch
                End Try
            Next

            SomeNativeCalls.triggerPTFXOnVehicle("dest_lightbulb_on", targetItem.veh, Vector3.Zero, Vector3.Zero, 4)
            ' Three spark bursts are fired; two get a random yaw or pitch between 50 and 180
            ' degrees.
            SomeNativeCalls.triggerPTFXOnVehicle("dest_lightbulb_on", targetItem.veh, Vector3.Zero, New Vector3(0, 0, Helper.DegreeToRadian(CSng(TRandom.Next(50, 180)))), 4)
            SomeNativeCalls.triggerPTFXOnVehicle("dest_lightbulb_on", targetItem.veh, Vector3.Zero, New Vector3(0, Helper.DegreeToRadian(CSng(TRandom.Next(50, 180))), 0), 4)

            ' Body, engine and petrol tank health are all set to -1 together.
            targetItem.veh.Health = -1
            targetItem.veh.EngineHealth = -1
            targetItem.veh.PetrolTankHealth = -1

            targetItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Starts a soda release from the targeted machine with a fresh timer, a zeroed counter and a
    ''' random total from TRandom.Next(3, 9).
    ''' </summary>
    Private Sub popMachineHack()
        Me.timerReleaseSoda = Now
        Me.popMachineActive = targetItem.obj
        Me.sodasReleased = 0
        Me.sodasToRelease = TRandom.Next(3, 9)
    End Sub

    ''' <summary>
    ''' The whole teardown is guarded by bDrawRCSignal, which is cleared first, so a repeated call
    ''' does nothing.
    ''' </summary>
    Private Sub deactivateRCCar()
        If bDrawRCSignal Then
            bDrawRCSignal = False

            If Exists(RCDriver) Then
                RCDriver.MakeProofTo(False, False, False, False, False)
                If bHideRCDriver Then
                    ' A hidden driver has its tasks cleared immediately, then there is a 250 ms
                    ' waitEx before it is moved near the world origin.
                    RCDriver.Task.ClearAllImmediately()
                    SomeNativeCalls.waitEx(250)
                    RCDriver.Position = Vector3.Zero.Around(10)
                End If
            End If
            myNative.NoLongerNeededSafely(RCDriver)
            If Exists(RCCar) Then
                RCCar.EngineRunning = False
            End If
            RCCamOffset = Vector3.Zero
            RCCar = Nothing
            ' The camera is only switched off when bDeactivateRCCam was set, and that flag is
            ' cleared first.
            If bDeactivateRCCam Then
                bDeactivateRCCam = False
                deactivateCam()
            End If

            targetedCar = Nothing
            ' The targeted car's item is dropped from itensList before both references are
            ' cleared.
            If Exists(targetedCarItem) Then
                If itensList.Contains(targetedCarItem) Then
                    itensList.Remove(targetedCarItem)
                End If
            End If
            targetedCarItem = Nothing

            ' bStartupRCCamera is re-armed for the next RC activation.
            bStartupRCCamera = True
        End If
    End Sub

End Class
