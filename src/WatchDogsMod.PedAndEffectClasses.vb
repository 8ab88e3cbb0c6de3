' Small helper classes each wrap one ped, vehicle, object, texture or effect. Every class except
' TMovingBarrier adds itself to a shared list on the enclosing WatchDogsMod when constructed,
' often after a duplicate check against that same list. Each tick method measures elapsed time
' from DateTime.Now stamps taken at construction and moves its entity through timed phases. Most
' ticks finish by throwing inside their own Try, so the local Catch removes the instance from its
' list; a finished timer, a vanished entity or any unexpected error all end the same way.
' TTrafficHackedSpot feeds TCrazyDrivers by creating one for each qualifying nearby vehicle.
Imports GTA
Imports System.Windows.Forms

Partial Public Class WatchDogsMod
    Inherits Script

    Private Class TWitness
        Public witness As Ped = Nothing
        Public timer As DateTime
        Public spotted As Boolean = False

        ''' <summary>
        ''' A ped is registered only if it is not already in witnessList and is in the same
        ''' CurrentRoom as the player. Otherwise the instance is still created, but witness stays
        ''' Nothing and it is not added to the list.
        ''' </summary>
        Public Sub New(ByVal p As Ped)
            Dim duplicate As Boolean = False
            'avoid duplicate
            For Each w As TWitness In witnessList
                If w.witness = p Then
                    duplicate = True
                    Exit For
                End If
            Next
            If duplicate = False AndAlso p.CurrentRoom = Game.LocalPlayer.Character.CurrentRoom Then
                ' timer is stamped only on successful registration, so it holds the time the ped
                ' joined witnessList.
                timer = Now
                witness = p
                witnessList.Add(Me)
            End If
        End Sub
    End Class
    Private Class TPlayerWeapon
        Public id As Weapon
        Public ammo As Short
        Public ammoClip As Short

        ''' <summary>
        ''' Casts the Short id to the Weapon enum and appends unconditionally. There is no duplicate
        ''' check, so the same weapon id can appear more than once in playerWeapons.
        ''' </summary>
        Public Sub New(ByVal weapon_iD As Short, ByVal w_ammo As Short, ByVal w_ammoClip As Short)
            id = CType(weapon_iD, Weapon)
            ammo = w_ammo
            ammoClip = w_ammoClip
            playerWeapons.Add(Me)
        End Sub
    End Class
    Private Class TBloodFX
        Public t As Texture
        Public timer As DateTime
        Public timeRemove As Integer = 3000

        ''' <summary>
        ''' timer is stamped at construction and timeRemove keeps its per-instance default of 3000.
        ''' The same texture can be added more than once.
        ''' </summary>
        Public Sub New(ByVal tex As Texture)
            t = tex
            timer = Now
            bloodFX.Add(Me)
        End Sub
    End Class
    Private Class TCopDriver
        Public p As Ped = Nothing
        Public veh As Vehicle = Nothing
        ''' <summary>
        ''' Initialised to construction time, so the first reposition in tick can happen no earlier
        ''' than 2000 ms after the driver is registered.
        ''' </summary>
        Private timeLastPosReset As DateTime = Now

        ''' <summary>
        ''' A ped counts as a duplicate only when it is already registered with the same current
        ''' vehicle, so the same ped in a different vehicle gets a second entry. Errors from stale
        ''' entries are swallowed so the scan continues.
        ''' </summary>
        Public Sub New(ByVal driver As Ped)
            'avoid duplicate
            For Each c As TCopDriver In copDrivers
                Try
                    If c.p = driver AndAlso c.p.CurrentVehicle = driver.CurrentVehicle Then
                        Exit Sub
                    End If
                Catch
                End Try
            Next
            p = driver
            copDrivers.Add(Me)
        End Sub

        Public Sub tick()
            Try
                veh = p.CurrentVehicle
                p.WillFlyThroughWindscreen = True
                ' A driver with no vehicle throws into the Catch, which removes this entry from
                ' copDrivers.
                If veh Is Nothing Then Throw New Exception("no car")
                Dim playerPos As Vector3 = Game.LocalPlayer.Character.Position
                Dim dist As Double = p.Position.DistanceTo2D(playerPos)
                ' Beyond 200 units (2D), or within 20 units, the tick leaves the car alone.
                If dist < 200 Then
                    Dim speed As Double = veh.Speed
                    If dist > 20 Then
                        Dim heading As Double = Helper.DirectionToHeading(Vector3.Normalize(playerPos - p.Position))
                        ' headingDelta is the absolute difference between the car's heading and
                        ' the heading from the driver toward the player.
                        Dim headingDelta As Double = Math.Abs(SomeNativeCalls.headingDiff(veh.Heading, heading))
                        ' Facing the player within 10 degrees, the speed grows by 1 on every tick.
                        If headingDelta < 10 Then
                            veh.Speed += 1
                        ElseIf veh.isOnAllWheels AndAlso speed > 5 Then
                            veh.Speed = veh.Speed
                            If Not veh.isOnScreen Then veh.ApplyForce(veh.Direction + Vector3.WorldDown * 0.5)
                        End If
                        ' Example: car 150 units away, heading 40 degrees off, last reset 3 s ago
                        ' and off screen, so it is moved to the next street position and turned
                        ' toward the player. Any of dist <= 30, delta <= 35, a reset under 2000 ms
                        ' ago or being on screen blocks the teleport.
                        If dist > 30 AndAlso headingDelta > 35 AndAlso (Now - timeLastPosReset).TotalMilliseconds > 2000 AndAlso Not veh.isOnScreen Then
                            timeLastPosReset = Now
                            veh.Position = World.GetNextPositionOnStreet(veh.Position)
                            veh.Heading = Helper.DirectionToHeading(Vector3.Normalize(playerPos - p.Position))
                        End If
                    End If
                End If
            Catch ex As Exception
                copDrivers.Remove(Me)
            End Try
        End Sub
    End Class
    Private Class TEnemy
        Public enemyPed As Ped = Nothing
        Public pos2d As Vector2
        Public drawIcon As Boolean = False

        ''' <summary>
        ''' Duplicates are matched by ped, so each ped has at most one TEnemy.
        ''' </summary>
        Public Sub New(ByVal p As Ped)
            'avoid duplicate
            For Each e As TEnemy In enemyList
                If e.enemyPed = p Then
                    Exit Sub
                End If
            Next
            enemyPed = p
            enemyList.Add(Me)
        End Sub

        Public Sub tick()
            Try
                ' A Nothing ped or Health below 0 ends tracking through the Catch; Health of
                ' exactly 0 is still tracked.
                If enemyPed Is Nothing OrElse enemyPed.Health < 0 Then Throw New Exception("gone")
                ' pos2d is updated only while the ped is visible, so when drawIcon is False it
                ' keeps the last visible screen position.
                If myNative.isCoordVisible(enemyPed.Position, 1, True) Then
                    pos2d = myNative.CoordToScreen(enemyPed.GetBonePosition(CType(13985, Bone)))
                    drawIcon = True
                Else
                    drawIcon = False
                End If
            Catch ex As Exception
                enemyList.Remove(Me)
            End Try
        End Sub
    End Class
    Private Class TTrafficHackedSpot
        Private item As TItem
        Private round As Double
        Private timer, timeWait As DateTime

        ''' <summary>
        ''' item is assigned before the duplicate scan. An instance for an already registered item
        ''' (same reference) returns without being added.
        ''' </summary>
        Public Sub New(ByVal pItem As TItem)
            item = pItem
            'avoid duplicate
            For Each j As TTrafficHackedSpot In hackedTraffickList
                If j.item Is item Then
                    Exit Sub
                End If
            Next
            Try
                ' The search radius is four times the length of the model's dimension vector, e.g.
                ' length 5 gives 20. Any failure, such as obj being Nothing, falls back to 30.
                round = item.obj.Model.GetDimensions.Length * 4
            Catch
                round = 30
            End Try

            timer = Now
            ' Backdated by 1 h 1 min 1 s so the 1000 ms gate in tick opens on the first call.
            timeWait = Now - New TimeSpan(1, 1, 1)
            hackedTraffickList.Add(Me)
        End Sub

        Public Sub tick()
            Try
                ' The spot lives 10000 ms from construction; the throw removes it from
                ' hackedTraffickList.
                If (Now - timer).TotalMilliseconds > 10000 Then Throw New Exception("done")
                If (Now - timeWait).TotalMilliseconds > 1000 Then
                    timeWait = Now
                    Dim driver As Ped
                    ' Two searches run once per second. One is around the street point nearest a
                    ' spot above and 6 units to the left of item.obj, the other around the street
                    ' point nearest affectPos.
                    For Each veh As Vehicle In World.GetVehicles(World.GetNextPositionOnStreet(item.obj.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeLeft * 6)), CSng(round))
                        ' Per-vehicle errors are swallowed, so one bad vehicle does not stop the
                        ' loop.
                        Try
                            ' Skips the player's current vehicle and vehicles already within 3
                            ' units of affectPos.
                            If veh IsNot Nothing AndAlso veh <> Game.LocalPlayer.Character.CurrentVehicle AndAlso veh.Position.DistanceTo(item.affectPos) > 3 Then
                                Dim heading As Double = Helper.DirectionToHeading(Vector3.Normalize(item.affectPos - veh.Position))
                                ' Keeps only vehicles whose heading is within 60 degrees of the
                                ' direction to affectPos, i.e. roughly driving toward it.
                                If Math.Abs(SomeNativeCalls.headingDiff(heading, veh.Heading)) <= 60 Then
                                    driver = veh.GetPedOnSeat(VehicleSeat.Driver)
                                    ' Drivers with PedType 2 are left alone. All others get a
                                    ' TCrazyDrivers toward affectPos, including an empty driver
                                    ' seat where driver is Nothing. TCrazyDrivers itself drops
                                    ' cars already registered or with the engine off.
                                    If driver IsNot Nothing AndAlso driver.PedType = CType(2, PedType) Then
                                    Else
                                        Dim i As New TCrazyDrivers(driver, veh, item.affectPos)
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    Next
                    ' Same filter as the first loop. A vehicle found by both searches is dropped
                    ' the second time by the TCrazyDrivers duplicate check.
                    For Each veh As Vehicle In World.GetVehicles(World.GetNextPositionOnStreet(item.affectPos), CSng(round))
                        Try
                            If veh IsNot Nothing AndAlso veh <> Game.LocalPlayer.Character.CurrentVehicle AndAlso veh.Position.DistanceTo(item.affectPos) > 3 Then
                                Dim heading As Double = Helper.DirectionToHeading(Vector3.Normalize(item.affectPos - veh.Position))
                                If Math.Abs(SomeNativeCalls.headingDiff(heading, veh.Heading)) <= 60 Then
                                    driver = veh.GetPedOnSeat(VehicleSeat.Driver)
                                    If driver IsNot Nothing AndAlso driver.PedType = CType(2, PedType) Then
                                    Else
                                        Dim i As New TCrazyDrivers(driver, veh, item.affectPos)
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    Next
                End If
            Catch ex As Exception
                hackedTraffickList.Remove(Me)
            End Try
        End Sub
    End Class
    Private Class TFreeMoneyFX
        Public base, dest As Vector3
        Public timer As DateTime = Now
        Public timerAux As DateTime = Now
        ''' <summary>
        ''' dest is snapped to the ground once, while base is kept exactly as given.
        ''' </summary>
        Public Sub New(ByVal pBase As Vector3, ByVal pDest As Vector3)
            base = pBase
            dest = pDest.ToGround
            freeMoneyList.Add(Me)
        End Sub
        Public Sub tick()
            ' Emits for 10000 ms, then removes itself directly rather than by throwing.
            If (Now - timer).TotalMilliseconds < 10000 Then
                ' The burst interval is redrawn on every tick as 400 to 599 ms, since Next
                ' excludes its upper bound.
                If (Now - timerAux).TotalMilliseconds > TRandom.Next(400, 600) Then
                    timerAux = Now
                    Dim i As Short
                    ' Runs 1 to 3 iterations, with the upper bound evaluated once. Each drops a
                    ' pickup worth 50 to 200 at a random radius of 0.2 to 2.2 around dest.
                    For i = 1 To TRandom.Next(1, 4)
                        SomeNativeCalls.triggerPTFX("player_wasted_cash", base, New Vector3(90, 0, 0), 1.2)
                        SomeNativeCalls.playSoundFromPos("break_electrical_env", base, -1)
                        Pickup.CreateMoneyPickup(dest.Around(0.2 + 2 * TRandom.NextDouble), TRandom.Next(50, 201))
                    Next
                    ' Cash pile objects within 10 units (2D) of dest are added to moneyFromATMList
                    ' on each burst. Errors from stale objects are swallowed.
                    For Each o As [Object] In World.GetAllObjects("cj_cash_pile_1")
                        Try
                            If o IsNot Nothing AndAlso o.Position.DistanceTo2D(dest) < 10 Then
                                moneyFromATMList.Add(o)
                            End If
                        Catch
                        End Try
                    Next
                End If
            Else
                freeMoneyList.Remove(Me)
            End If
        End Sub
    End Class
    Private Class TCrazy4MoneyPeople
        Private p As Ped = Nothing
        Private pickupMoneyObj As [Object] = Nothing
        Private bStartTask As Boolean = True
        Private timeWaitAfterPickup As DateTime
        Private bPickingUp As Boolean = False
        Private bFight As Boolean = False
        ''' <summary>
        ''' Duplicates are matched by ped, and a Nothing ped is not registered.
        ''' </summary>
        Public Sub New(ByVal pPed As Ped, ByVal oMoney As [Object])
            For Each j As TCrazy4MoneyPeople In crazy4MoneyPeds
                If j.p = pPed Then
                    'duplicate
                    Exit Sub
                End If
            Next
            p = pPed
            If p Is Nothing = False Then
                pickupMoneyObj = oMoney
                ' Fighting is possible only when more than 3 entries already exist, with a 25%
                ' chance. Example: 4 entries and NextDouble 0.1 gives a fighter.
                bFight = (crazy4MoneyPeds.Count > 3 AndAlso TRandom.NextDouble < 0.25)
                crazy4MoneyPeds.Add(Me)
            End If
        End Sub
        Public Sub tick()
            Try
                If p Is Nothing OrElse pickupMoneyObj Is Nothing Then Throw New Exception("gone")
                ' If the money is attached to anything at the start of a tick, it is detached,
                ' moved within 5 units of the world origin and released, and the entry ends.
                If pickupMoneyObj.isAttachedSomewhere Then
                    pickupMoneyObj.Detach()
                    pickupMoneyObj.Position = Vector3.Zero.Around(5)
                    myNative.NoLongerNeededSafely(pickupMoneyObj)
                    Throw New Exception("money gone")
                End If
                ' Phase one waits until the ped is not ragdolling. It then clears tasks
                ' (immediately on foot, normally in a vehicle) and sends the ped running to the
                ' ground point under 1 unit above the money.
                If bStartTask Then
                    If p.isRagdoll = False Then
                        bStartTask = False
                        p.PreventRagdoll = False
                        If p.CurrentVehicle Is Nothing Then
                            p.Task.ClearAllImmediately()
                        Else
                            p.Task.ClearAll()
                        End If
                        p.Task.RunTo((pickupMoneyObj.Position + Vector3.WorldUp).ToGround)
                    End If
                Else
                    ' Phase two starts the pickup once the ped is within 1 unit (2D) and not
                    ' ragdolling; bPickingUp keeps it from being reissued.
                    If bPickingUp = False AndAlso p.Position.DistanceTo2D(pickupMoneyObj.Position) < 1 Then
                        If p.isRagdoll = False Then
                            If bFight Then
                                ' Fighters are set to Hate six relationship groups before they
                                ' pick up.
                                p.ChangeRelationship(CType(2, RelationshipGroup), Relationship.Hate)
                                p.ChangeRelationship(CType(1, RelationshipGroup), Relationship.Hate)
                                p.ChangeRelationship(CType(3, RelationshipGroup), Relationship.Hate)
                                p.ChangeRelationship(CType(19, RelationshipGroup), Relationship.Hate)
                                p.ChangeRelationship(CType(16, RelationshipGroup), Relationship.Hate)
                                p.ChangeRelationship(CType(20, RelationshipGroup), Relationship.Hate)
                            End If
                            Dim pos As Vector3 = pickupMoneyObj.Position
                            Native.Function.Call("TASK_PICKUP_AND_CARRY_OBJECT", p, pickupMoneyObj, pos.X, pos.Y, pos.Z, 0)
                            timeWaitAfterPickup = Now
                            bPickingUp = True
                        End If
                    End If
                    ' 3000 ms after the pickup starts, the money is detached, moved and released
                    ' as above, and the entry ends.
                    If bPickingUp AndAlso (Now - timeWaitAfterPickup).TotalMilliseconds > 3000 Then
                        If pickupMoneyObj Is Nothing = False Then
                            pickupMoneyObj.Detach()
                            pickupMoneyObj.Position = Vector3.Zero.Around(5)
                            myNative.NoLongerNeededSafely(pickupMoneyObj)
                        End If
                        Throw New Exception("done")
                    End If
                End If
            Catch ex As Exception
                crazy4MoneyPeds.Remove(Me)
            End Try
        End Sub

    End Class
    Private Class TElectrocutedPeds
        Public victim As Ped = Nothing
        Public id As Integer = -1
        Public id2 As Integer = -1
        Public id3 As Integer = -1
        Public timer As DateTime
        ''' <summary>
        ''' Starts three particle effects on two bones and keeps their ids so tick can stop them. A
        ''' Nothing ped is not registered.
        ''' </summary>
        Public Sub New(ByVal p As Ped)
            victim = p
            If victim Is Nothing = False Then
                id = SomeNativeCalls.startPTFXOnPedBone("ambient_steam_cooking", victim, CType(1205, Bone), Vector3.Zero, Vector3.Zero, 1)
                id2 = SomeNativeCalls.startPTFXOnPedBone("dest_electrical", victim, CType(1204, Bone), Vector3.Zero, Vector3.Zero, 0.25)
                id3 = SomeNativeCalls.startPTFXOnPedBone("dest_electrical", victim, CType(1205, Bone), Vector3.Zero, Vector3.Zero, 0.25)
                timer = Now

                electrocutedPeds.Add(Me)
            End If
        End Sub
        Public Sub tick()
            Try
                If victim Is Nothing = False Then
                    ' Up to 7000 ms, the Else branch pushes the ped on every tick. The first tick
                    ' after 7000 ms stops the effects and sets id to -1, so this branch runs once.
                    ' Between 7000 and 10000 ms the Else branch runs again, and after 10000 ms the
                    ' ped recovers and the entry ends.
                    If id > -1 AndAlso (Now - timer).TotalMilliseconds > 7000 Then
                        SomeNativeCalls.stopPTFX(id)
                        SomeNativeCalls.stopPTFX(id2)
                        SomeNativeCalls.stopPTFX(id3)
                        id = -1
                    ElseIf (Now - timer).TotalMilliseconds > 10000 Then
                        victim.isRagdoll = False
                        If victim.Health >= 0 Then
                            ' The player character gets no run task but still gets the scream
                            ' call.
                            If victim <> Game.LocalPlayer.Character Then
                                victim.Task.RunTo(victim.Position.Around(100), False)
                            End If
                            Native.Function.Call("HIGH_FALL_SCREAM", victim)
                        End If
                        Throw New Exception("done")
                    Else
                        victim.PreventRagdoll = False
                        victim.Euphoria.PedalLegs.Start()
                        ' A force built from WorldUp scaled by up to 0.5 and WorldEast scaled by
                        ' up to 1 is applied on every tick while the leg-pedal Euphoria runs.
                        victim.ApplyForce(Vector3.WorldUp * TRandom.NextDouble * 0.5, Vector3.WorldEast * TRandom.NextDouble)
                    End If
                Else
                    Throw New Exception("gone")
                End If

            Catch ex As Exception
                ' Every exit stops the effects before removal, covering exits that skip the 7000
                ' ms stop.
                SomeNativeCalls.stopPTFX(id)
                SomeNativeCalls.stopPTFX(id2)
                SomeNativeCalls.stopPTFX(id3)
                electrocutedPeds.Remove(Me)
            End Try
        End Sub

    End Class
    Private Class TMovingBarrier
        Public barrier As [Object] = Nothing
        Public initialPos As Vector3
        ''' <summary>
        ''' Stores the barrier and its position at construction; this constructor adds it to no
        ''' list.
        ''' </summary>
        Public Sub New(ByVal o As [Object])
            barrier = o
            initialPos = o.Position
        End Sub

    End Class
    Private Class TCrazyDrivers
        Private driver As Ped = Nothing
        Private car As Vehicle = Nothing
        Private timerTask As DateTime
        Private targetPos As Vector3
        ''' <summary>
        ''' Registration requires a car with its engine running and no existing entry for that car.
        ''' The driver may be Nothing, in which case no drive task is given but the car is still
        ''' tracked.
        ''' </summary>
        Public Sub New(ByVal p As Ped, ByVal veh As Vehicle, ByVal pTargetPos As Vector3)
            driver = p
            car = veh
            targetPos = pTargetPos

            If car Is Nothing = False AndAlso car.EngineRunning Then
                'avoid duplicate
                For Each i As TCrazyDrivers In crazyDriversList
                    If i.car = car Then
                        'duplicate
                        Exit Sub
                    End If
                Next
                timerTask = Now
                If driver Is Nothing = False Then

                    driver.Task.DriveTo(targetPos, 80, False)

                End If
                crazyDriversList.Add(Me)
            End If
        End Sub

        Public Sub tick()
            Try
                Dim timeTaskDelta As Double = (Now - timerTask).TotalMilliseconds
                ' Ends after 10000 ms, or when the car is within 2 units (2D) of targetPos. It
                ' clears the driver's tasks, issues a 5000 ms temporary car action and halves the
                ' car's speed.
                If timeTaskDelta > 10000 OrElse car.Position.DistanceTo2D(targetPos) < 2 Then
                    If driver Is Nothing = False Then
                        driver.Task.ClearAll()
                        Native.Function.Call("TASK_CAR_TEMP_ACTION", driver, driver.CurrentVehicle, 6, 5000)
                    End If
                    If car Is Nothing = False Then
                        car.Speed *= 0.5
                    End If
                    Throw New Exception("done")
                Else
                    If car Is Nothing = False Then
                        ' Below speed 10, the car gets a small push of 0.1 along its direction on
                        ' every tick.
                        If car.Speed < 10 Then
                            car.ApplyForce(car.Direction * 0.1)
                        End If
                    End If
                End If
            Catch ex As Exception
                crazyDriversList.Remove(Me)
            End Try
        End Sub
    End Class

End Class
