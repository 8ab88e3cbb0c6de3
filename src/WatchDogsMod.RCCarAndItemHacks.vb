' Runs the player's hacks on world items: taking remote control of a car, setting off car alarms,
' locking or unlocking car doors, bursting lights or phones, blowing up objects, raising or
' lowering road barriers and taking over traffic lights. Each hack routine reads the shared
' targetItem, acts on it and on its groupAffectedList, then usually stamps timeWaitHackAgain and
' sets targetItem to Nothing so the hack fires once. For the car hack, alarmHack only sets RCCar,
' RCDriver, RCCamMode and bStartupRCCamera. carRCTick must then run every tick to find a driver,
' attach the camera and steer until deactivateRCCar ends it. The barrier hack only places barriers
' and queues them in barrierMovingUpList or barrierMovingDownList.
Imports System.Threading
Imports System.Windows.Forms
Imports System.Media
Imports GTA
Imports GTA.Native

Partial Public Class WatchDogsMod
    Inherits Script

    '#########################################################################################################


    '#########################################################################################################
    Private Sub carRCTick()

        ' All remote-car state is built step by step over several ticks, so nothing here runs
        ' until alarmHack has set RCCar.
        If Exists(RCCar) Then
            Dim distance As Double = RCCar.Position.DistanceTo(Player.Character.Position)
            ' The range is 200 in every camera mode except mode 0, which allows only 100.
            Dim maxRCdistance As Double = 200

            If RCCamMode = 0 Then '0=from attached cam 1=driver pov 2=attached flying cam 3=fixed cam
                maxRCdistance = 100
            End If

            ' Signal falls linearly from 100 % at the player to 0 % at max range. For example, 50
            ' away in mode 0 gives 100 - 5000/100 = 50 %.
            RCSignal = "Signal strength: " & Math.Round(100 - (distance * 100) / maxRCdistance, 0) & " %"
            bDrawRCSignal = True

            ' The hack ends on player death, arrest or the cancel button, or when the car goes
            ' past max range minus one (99 in mode 0, 199 otherwise).
            If playerHealth < 0 OrElse beingArrested OrElse distance > (maxRCdistance - 1) OrElse myControl.isButtonJustPressed(xhkCancel, 0) Then
                deactivateRCCar()
                Exit Sub
            End If

            ' The controller camera button is turned into the keyboard camera hotkey through
            ' fakeKeyDown, so both inputs take the same path.
            If myControl.isButtonJustPressed(xhkUseRCCarCam, 0) Then
                fakeKeyDown(hkUseRCCarCam)
            End If

            ' camAux is only created for the non-zero camera modes; mode 0 relies on whatever
            ' camera deactivateCam left active.
            If RCCamMode > 0 AndAlso Not Exists(camAux) Then camAux = New Camera()
            If RCCamMode > 0 AndAlso Exists(camAux) Then '0=from attached cam 1=driver pov 2=attached flying cam 3=fixed cam

                ' bStartupRCCamera is a one-shot flag set by alarmHack and when RCCamOffset is
                ' first measured. It makes the camera attach to the car only once and not every
                ' tick.
                If bStartupRCCamera Then

                    bStartupRCCamera = False
                    ' The camera is detached before it is attached to RCCar, so a camera reused
                    ' from an earlier car does not keep its old attachment.
                    Native.Function.Call("unATTACH_CAM", camAux)
                    Dim dimensions As Vector3

                    Try
                        dimensions = RCCar.Model.GetDimensions
                    Catch ex As Exception
                        dimensions = New Vector3(0, 2, 2)
                    End Try

                    Native.Function.Call("ATTACH_CAM_TO_VEHICLE", camAux, RCCar)
                    Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, 1)
                    ' The offset is relative to the car body: RCCamOffset shifted 0.1 along X, 0.5
                    ' forward and 0.05 down.
                    Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, RCCamOffset.X - 0.1, RCCamOffset.Y + 0.5, RCCamOffset.Z - 0.05)

                    camAux.Direction = RCCar.Direction
                    camAux.Activate()
                    ' bDeactivateRCCam records that a car camera is live, so a later switch back
                    ' to mode 0 calls deactivateCam exactly once.
                    bDeactivateRCCam = True

                End If

                ' The camera's direction and roll are copied from the car on every tick, so the
                ' view turns and tilts with it; the roll comes from the car's Rotation.Y.
                camAux.Direction = RCCar.Direction
                camAux.Roll = RCCar.Rotation.Y

            ElseIf bDeactivateRCCam AndAlso Exists(camAux) Then

                bDeactivateRCCam = False
                deactivateCam()

            End If

            ' The hidden driver can be a living nearby ped of the driver model, or any nearby
            ' mission ped, within 50 of the player. Only non-player peds with PedType other than 2
            ' qualify. The chosen ped is flagged as required for mission so the game keeps it.
            If Not Exists(RCDriver) Then

                Dim driverModel As Model = New Model("m_y_vendor")

                For Each p As Ped In World.GetPeds(Player.Character.Position, 50)
                    Try
                        If Exists(p) AndAlso p.Health > 0 AndAlso p <> Player.Character AndAlso p.PedType <> 2 AndAlso (p.Model.Hash = driverModel.Hash OrElse p.isRequiredForMission) Then
                            p.isRequiredForMission = True
                            RCDriver = p
                            bHideRCDriver = True
                            Exit For
                        End If
                    Catch : End Try
                Next

                If Not Exists(RCDriver) Then
                    ' When no such ped is found, a driver is spawned at a creation point 15 away
                    ' and given 200 ms to appear.
                    RCDriver = World.CreatePed(driverModel, SomeNativeCalls.getCreationPos(15))
                    bHideRCDriver = True
                    SomeNativeCalls.waitEx(200)
                End If

                If Not Exists(RCDriver) Then
                    msg("Error starting hack...", 3000)
                Else
                    ' The driver's tasks are cleared before the warp, so it does not walk off
                    ' while being put into the car.
                    RCDriver.Visible = Not bHideRCDriver
                    RCDriver.Task.ClearAllImmediately()
                    SomeNativeCalls.waitEx(200)
                    SomeNativeCalls.warpCharToVeh(RCDriver, RCCar, 500)
                End If

            ElseIf RCDriver.CurrentVehicle = RCCar Then

                ' A zero RCCamOffset means it has not been measured yet. It is taken as the point
                ' 0.7 above the seated driver minus the car position, and then the camera attach
                ' is requested.
                If RCCamOffset = Vector3.Zero Then
                    RCCamOffset = RCDriver.GetOffsetPosition(Vector3.RelativeTop * 0.7F) - RCCar.Position
                    bStartupRCCamera = True
                End If

                RCDriver.Visible = Not bHideRCDriver
                ' The driver is made proof against every damage kind passed here, so the car does
                ' not lose its steering ped.
                RCDriver.MakeProofTo(True, True, True, True, True)

                Dim bCanMove As Boolean = True
                ' bCanMove compares the point 1 ahead of the car now with the car's position last
                ' tick. If the car stood still the gap is 1, which keeps true. After 0.5 forward
                ' the gap is 0.5, which gives false. After 0.5 in reverse the gap is 1.5, which
                ' keeps true. So false means the car has just moved forward.
                If lastRCCarPos <> Vector3.Zero Then
                    If RCCar.GetOffsetPosition(Vector3.RelativeFront).DistanceTo2D(lastRCCarPos) < 0.98 Then
                        bCanMove = False
                    End If
                End If

                ' The position is saved for the next tick's forward-motion test; the first tick
                ' skips the test because lastRCCarPos is still zero.
                lastRCCarPos = RCCar.Position

                ' Steering reads the numeric keypad directly each tick; holding a key renews a
                ' short temporary car action for the driver.
                Dim keyUP As Boolean = Game.isKeyPressed(Keys.NumPad8)
                Dim keyDW As Boolean = Game.isKeyPressed(Keys.NumPad2)
                Dim keyL As Boolean = Game.isKeyPressed(Keys.NumPad4)
                Dim keyR As Boolean = Game.isKeyPressed(Keys.NumPad6)
                Dim bCarOnGround As Boolean = RCCar.isOnAllWheels

                ' Forward: if the car is already moving forward above speed 1, action 6 is used;
                ' otherwise action 9. Each lasts 500 ms.
                If keyUP Then
                    If Not bCanMove AndAlso RCCar.Speed > 1 Then
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 6, 500)
                    Else
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 9, 500)
                    End If
                ElseIf keyDW Then
                    ' Reverse: if the car is not moving forward and its speed is above 1, action 6
                    ' is used; otherwise action 3. With a turn key also held, a small backward
                    ' push is added.
                    If bCanMove AndAlso RCCar.Speed > 1 Then
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 6, 500)
                    Else
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 3, 500)
                        If keyL OrElse keyR Then
                            RCCar.ApplyForceRelative(Vector3.RelativeBack * 0.1F)
                        End If
                    End If
                End If

                ' Left steering: when forward is not held, action 10 is used. A small force at the
                ' car's front toward world east is added, but only on all wheels, without reverse,
                ' and when not moving forward. With forward held, action 7 is used. Right steering
                ' mirrors this with west, 11 and 8.
                If keyL Then
                    If Not keyUP Then
                        If bCarOnGround AndAlso Not keyDW AndAlso bCanMove Then
                            RCCar.ApplyForceRelative(Vector3.RelativeFront / 10, Vector3.WorldEast)
                        End If
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 10, 200)
                    Else
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 7, 200)
                    End If
                ElseIf keyR Then
                    If Not keyUP Then
                        If bCarOnGround AndAlso Not keyDW AndAlso bCanMove Then
                            RCCar.ApplyForceRelative(Vector3.RelativeFront / 10, Vector3.WorldWest)
                        End If
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 11, 200)
                    Else
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", RCDriver, RCCar, 8, 200)
                    End If
                End If

            Else

                ' The driver is out of the car, so it is warped back in. Its visibility is applied
                ' again so a hidden driver stays hidden.
                RCDriver.Visible = Not bHideRCDriver
                SomeNativeCalls.warpCharToVeh(RCDriver, RCCar, 200)

            End If

        End If

    End Sub

    '#########################################################################################################
    Private Sub alarmHack()

        ' The flags are checked in order: alarm, lock, unlock, then remote car. Only the first
        ' true flag acts, and only the alarm branch records the cooldown time.
        If Exists(targetItem) Then

            If targetItem.bAlarm Then
                ' The alarm is armed, given a duration of 10000 and then triggered, in that order.
                Native.Function.Call("SET_VEH_ALARM", targetItem.veh, 1)
                Native.Function.Call("SET_VEH_ALARM_DURATION", targetItem.veh, 10000)
                Native.Function.Call("TRIGGER_VEH_ALARM", targetItem.veh)

                targetItem.timeWaitHackAgain = Now

            ElseIf targetItem.bCarLock Then
                ' bCarLock passes lock state 2 and bCarUnLock passes 1 to the same native.
                Native.Function.Call("LOCK_CAR_DOORS", targetItem.veh, 2)

            ElseIf targetItem.bCarUnLock Then
                Native.Function.Call("LOCK_CAR_DOORS", targetItem.veh, 1)

            ElseIf targetItem.bCarRC Then

                ' Any active hack camera is dropped, and camera mode 0 is chosen before the car is
                ' taken over. carRCTick does the rest on later ticks.
                deactivateCam()
                bStartupRCCamera = True

                RCCar = targetItem.veh
                RCCamMode = 0
                RCDriver = RCCar.GetPedOnSeat(GTA.VehicleSeat.Driver)

                ' A driver below zero health aborts the takeover and clears RCCar and RCDriver.
                ' The early exit leaves targetItem set.
                If Exists(RCDriver) AndAlso RCDriver.Health < 0 Then
                    RCDriver.Task.ClearAllImmediately()
                    RCDriver = Nothing
                    RCCar = Nothing
                    Exit Sub
                Else
                    ' A living driver already in the seat is kept visible; carRCTick hides only
                    ' the drivers it finds or spawns itself.
                    RCCar.isRequiredForMission = True
                    bHideRCDriver = False


                    ' The help text names controller buttons or keyboard hotkeys depending on the
                    ' active input device.
                    If myControl.usingController Then
                        msg("Press " + myControl.getButtonName(xhkUseRCCarCam) + " to toggle camera. " +
                            "Press " + myControl.getButtonName(xhkCancel) + " to cancel. Use right stick to control", 3000)

                    Else
                        msg("Press " + hkUseRCCarCam.ToString + " to toggle camera. " +
                            "Press " + hkCancel.ToString + " to cancel. Use Numpad 2, 4, 6 and 8 to control", 3000)

                    End If

                End If

            End If

            targetItem = Nothing

        End If
    End Sub

    '#########################################################################################################
    Private Sub burstHack()

        If Exists(targetItem) Then

            Dim affectedPeds As New List(Of Ped)
            ' The radius for hitting peds is 5 by default, 2.5 for an electric shock and 1.2 for a
            ' cellphone burst.
            Dim maxRadius As Double = 5
            If targetItem.bElectricChock Then
                maxRadius = 2.5
            ElseIf targetItem.bBurstCellphone Then
                maxRadius = 1.2
            End If

            ' Each object in the group is handled on its own inside Try, so one missing object
            ' does not stop the rest.
            For Each obj As [Object] In targetItem.groupAffectedList
                Try
                    If Exists(obj) Then

                        Native.Function.Call("SET_OBJECT_LIGHTS", obj, 0)

                        If Not targetItem.bBurstCellphone Then
                            ' Lights get a spark effect 0.5 in front of them at a random scale
                            ' from TRandom.Next(2, 5); phones get a small 0.3 effect at their own
                            ' position.
                            SomeNativeCalls.triggerPTFX("dest_lightbulb_on", obj.GetOffsetPosition(Vector3.RelativeFront * 0.5F), Vector3.Zero, TRandom.Next(2, 5))
                        Else
                            SomeNativeCalls.triggerPTFX("dest_lightbulb_on", obj.Position, Vector3.Zero, 0.3)
                        End If

                        SomeNativeCalls.playSoundFromObject("dest_lightbulb_on_mt", obj, -1)

                        ' Only plain light bursts add the small explosion; shocks and phone bursts
                        ' rely on damage alone.
                        If Not targetItem.bElectricChock AndAlso Not targetItem.bBurstCellphone Then
                            World.AddExplosion(obj.Position, GTA.ExplosionType.Default, 0.1F, False, True, 0.001F)
                        End If

                        For Each p As Ped In World.GetPeds(obj.Position.ToGround, maxRadius)

                            Try
                                ' affectedPeds makes sure a ped standing near several objects is
                                ' hit only once per hack.
                                If Exists(p) AndAlso p.Health >= 0 AndAlso Not affectedPeds.Contains(p) Then
                                    ' Every hit ped takes 25 plus TRandom.Next(0, 21). Shocks and
                                    ' phone bursts add a second hit of 55 plus another roll.
                                    SomeNativeCalls.damageChar(p, 25 + TRandom.Next(0, 21), 2)

                                    If targetItem.bElectricChock Then
                                        SomeNativeCalls.damageChar(p, 55 + TRandom.Next(0, 21), 2)
                                        Dim electro As New TElectrocutedPeds(p)

                                    ElseIf targetItem.bBurstCellphone Then
                                        SomeNativeCalls.damageChar(p, 55 + TRandom.Next(0, 21), 2)

                                        ' A phone victim who survives runs to a random point about
                                        ' 100 away and screams.
                                        If p.Health > 0 Then
                                            p.Task.RunTo(p.Position.Around(100))
                                            Native.Function.Call("HIGH_FALL_SCREAM", p)
                                        End If

                                    End If

                                    p.PreventRagdoll = False
                                    p.Euphoria.BeingShot.Start(2000)
                                    ' The ped is pushed straight away from the object with a force
                                    ' of 2 along the normalised direction.
                                    p.ApplyForce(Vector3.Normalize(p.Position - obj.Position) * 2)
                                    affectedPeds.Add(p)
                                End If
                            Catch : End Try
                        Next

                    End If
                Catch : End Try
            Next

            ' The cooldown starts only after every object and ped has been handled.
            targetItem.timeWaitHackAgain = Now
            targetItem = Nothing

        End If

    End Sub

    '#########################################################################################################
    Private Sub barrierHack()

        If Exists(targetItem) Then
            Dim bPos As Vector3 = targetItem.obj.GetOffsetPosition(Vector3.RelativeLeft * 7.0F).ToGround
            Dim rot As Vector3 = targetItem.obj.Rotation

            targetItem.timeWaitHackAgain = Now
            ' Each hack flips barrierUp, so hacks alternate between raising and lowering the same
            ' item's barriers.
            targetItem.barrierUp = Not targetItem.barrierUp

            If targetItem.barrierUp Then

                ' The barriers from the last raise are copied into a reuse pool before barrierList
                ' is emptied. The raise then recycles them before creating new ones.
                Dim IncompleteBarrierList As New List(Of [Object])
                IncompleteBarrierList.AddRange(targetItem.barrierList)
                targetItem.barrierList.Clear()
                ' The barrier line runs from affectPos along the direction from the item toward
                ' the nearest street point. Its half-length is the 2D distance between the two.
                Dim sidewalk As Vector3 = World.GetNextPositionOnStreet(targetItem.affectPos)
                Dim latDir As Vector3 = Vector3.Normalize(sidewalk - targetItem.obj.Position)
                Dim maxStep As Double = sidewalk.DistanceTo2D(targetItem.obj.Position)

                'removing not needed barriers
                Dim allBarriers As New List(Of [Object])
                ' Every bm_pipe12 in the world is collected, so that any barrier near a new slot
                ' can be cleared away first.
                For Each b As [Object] In World.GetAllObjects("bm_pipe12")
                    Try
                        If Exists(b) Then
                            allBarriers.Add(b)
                        End If
                    Catch : End Try
                Next

                ' Slots lie every 1.3 from -maxStep to +maxStep. For example, maxStep 4 gives -4,
                ' -2.7, -1.4, -0.1, 1.2, 2.5 and 3.8, so seven barriers.
                For i As Double = maxStep * -1 To maxStep Step 1.3
                    For k As Short = allBarriers.Count - 1 To 0 Step -1
                        Try
                            ' A barrier within 2 of a slot raises an exception on purpose, so the
                            ' Catch does the removal. An error while reading its position also
                            ' leads to removal.
                            If allBarriers(k).Position.DistanceTo2D(targetItem.affectPos + latDir * i) < 2 Then Throw New Exception("remove")
                        Catch ex As Exception
                            Try
                                ' The removed barrier is moved to a random point within 10 of the
                                ' world origin and then released.
                                allBarriers(k).Position = Vector3.Zero.Around(10)
                            Catch : End Try
                            myNative.NoLongerNeededSafely(allBarriers(k))
                        End Try
                    Next
                Next

                For i As Double = maxStep * -1 To maxStep Step 1.3
                    Dim newBarrier As [Object] = Nothing

                    If IncompleteBarrierList.Count > 0 Then
                        newBarrier = IncompleteBarrierList(0)
                        IncompleteBarrierList.RemoveAt(0)
                    End If

                    ' A new barrier is created at a point 15 away only when the pool is empty or
                    ' its next entry no longer exists.
                    If Not Exists(newBarrier) Then newBarrier = World.CreateObject("bm_pipe12", SomeNativeCalls.getCreationPos(15))

                    If Exists(newBarrier) Then

                        newBarrier.FreezePosition = True
                        newBarrier.Collision = True
                        bPos = targetItem.affectPos + latDir * i
                        newBarrier.Rotation = rot
                        ' Each barrier is frozen, turned to match the hacked item and placed 3
                        ' below the ground at its slot, then queued in barrierMovingUpList.
                        newBarrier.Position = bPos.ToGround + Vector3.WorldDown * 3.0F

                        targetItem.barrierList.Add(newBarrier)
                        barrierMovingUpList.Add(New TMovingBarrier(newBarrier))
                        ' idleBarriers is kept free of duplicates, because recycled barriers come
                        ' back here on every raise.
                        If Not idleBarriers.Contains(newBarrier) Then idleBarriers.Add(newBarrier)

                    End If

                Next

            Else

                ' Lowering keeps barrierList as it is, so the next raise can reuse these objects.
                For Each b As [Object] In targetItem.barrierList
                    Try
                        If Exists(b) Then
                            Dim alreadyMoving As Boolean = False
                            ' A barrier already in barrierMovingDownList is not queued again when
                            ' the hack is repeated before it finishes.
                            For Each mb As TMovingBarrier In barrierMovingDownList
                                If mb.barrier = b Then
                                    alreadyMoving = True
                                    Exit For
                                End If
                            Next
                            If Not alreadyMoving Then barrierMovingDownList.Add(New TMovingBarrier(b))
                        End If
                    Catch : End Try
                Next

            End If

            targetItem = Nothing

        End If

    End Sub

    '#########################################################################################################
    Private Sub explodeHack()

        If Exists(targetItem) Then

            Dim affectedPeds As New List(Of Ped)

            ' The first wave puts a 0.3 explosion 0.7 above each object, adds grenade and metal
            ' effects and sounds, and damages peds within 5, each ped once.
            For Each obj As [Object] In targetItem.groupAffectedList

                Try
                    If Exists(obj) Then

                        World.AddExplosion(obj.Position + Vector3.WorldUp * 0.7F, GTA.ExplosionType.Default, 0.3F, False, True, 0.001F)
                        SomeNativeCalls.triggerPTFX("exp_grenade", obj.Position, Vector3.Zero, 0.3)
                        SomeNativeCalls.triggerPTFX("imp_exp_metal", obj.Position, Vector3.Zero, 0.3)
                        SomeNativeCalls.playSoundFromPos("dest_lightbulb_on_mt", obj.Position, -1)
                        SomeNativeCalls.playSoundFromPos("fm6_undertaker_coffin_lid_break", obj.Position, -1)

                        For Each p As Ped In World.GetPeds(obj.Position.ToGround, 5)

                            Try
                                If Exists(p) AndAlso p.Health >= 0 AndAlso Not affectedPeds.Contains(p) Then

                                    SomeNativeCalls.damageChar(p, 25 + TRandom.Next(0, 21), 2)
                                    p.PreventRagdoll = False
                                    p.Euphoria.BeingShot.Start(2000)
                                    p.ApplyForce(Vector3.Normalize(p.Position - obj.Position) * 2)
                                    affectedPeds.Add(p)

                                End If
                            Catch : End Try
                        Next

                    End If
                Catch : End Try

            Next

            ' After a 100 ms pause, a second 0.3 explosion goes off 0.1 above each object that
            ' still exists.
            SomeNativeCalls.waitEx(100)

            For Each obj As [Object] In targetItem.groupAffectedList

                Try
                    If Exists(obj) Then
                        World.AddExplosion(obj.Position + Vector3.WorldUp * 0.1F, GTA.ExplosionType.Default, 0.3F, False, True, 0.001F)
                    End If
                Catch : End Try

            Next

            targetItem.timeWaitHackAgain = Now
            targetItem = Nothing

        End If

    End Sub

    '#########################################################################################################
    Private Sub trafficLHack()

        If Exists(targetItem) Then

            Dim HackedTL As New List(Of TItem)

            ' Every traffic-light item within 40 of the hacked spot joins the hack, together with
            ' the target itself.
            For Each t As TItem In itensList
                If t.bTrafficL AndAlso Exists(t.obj) AndAlso t.obj.Position.DistanceTo(targetItem.affectPos) < 40F Then
                    HackedTL.Add(t)
                End If
            Next

            HackedTL.Add(targetItem)

            For Each t As TItem In HackedTL
                ' One TTrafficHackedSpot is built per light; the reference is not kept here.
                Dim z As New TTrafficHackedSpot(t)
            Next

            targetItem.timeWaitHackAgain = Now
            targetItem = Nothing

        End If

    End Sub

End Class
