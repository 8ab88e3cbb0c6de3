' Runs the mod's per-call handlers for three features: moving road barriers up or down, a held-key
' melee takedown of a nearby ped, and riding on top of a train. barrierTick steps every entry in
' barrierMovingUpList and barrierMovingDownList and drops entries once they reach their travel
' limit. takeDownFindTick stores the closest eligible ped in takeDownPed, and takeDownTick only
' acts on that stored ped, so the finder has to run before the takedown can start. walkOnTrainTick
' uses trainBelowPlayer, bPlayerOverTrain, bDetachFromTrain and bStopTrainCrawlAnim to detect,
' attach and release the player, and checkWalkOverTrainObject keeps a hidden collision object on
' the player to notice impacts.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms


Partial Public Class WatchDogsMod
    Inherits Script


    ''' <summary>
    ''' Each call moves every listed barrier one small step, so a barrier's full motion is spread
    ''' over many calls. Raising 2 units takes about 19 calls at 0.11 per step or about 134 at
    ''' 0.015, and lowering 3 units takes 60 calls at 0.05.
    ''' </summary>
    Private Sub barrierTick()
        ' The loop walks backwards so that RemoveAt in the Catch does not shift the entries that
        ' are still to be visited.
        For b As Short = CShort(barrierMovingUpList.Count - 1) To 0 Step -1
            Try
                ' A barrier keeps rising only while it is less than 2 units above its initialPos;
                ' any other case, including a barrier that no longer exists, goes to the removal
                ' path.
                If Exists(barrierMovingUpList(b).barrier) AndAlso barrierMovingUpList(b).barrier.Position.Z - barrierMovingUpList(b).initialPos.Z < 2 Then

                    ' The player is nearer to a point in front of them than they are to the
                    ' barrier itself, which means the barrier is ahead. When that holds and the
                    ' player has a vehicle, the barrier rises at the slow rate; otherwise it rises
                    ' at the fast rate.
                    If Exists(playerVehicle) AndAlso barrierMovingUpList(b).barrier.Position.DistanceTo2D(Player.Character.Position) > barrierMovingUpList(b).barrier.Position.DistanceTo2D(Player.Character.GetOffsetPosition(Vector3.RelativeFront)) Then
                        barrierMovingUpList(b).barrier.Position += Vector3.WorldUp * 0.015F
                    Else
                        barrierMovingUpList(b).barrier.Position += Vector3.WorldUp * 0.11F
                    End If

                    ' Vehicles within 3 units that are nearly stopped (speed below 1) get a small
                    ' push in the barrier's direction of travel on every step.
                    For Each c In World.GetVehicles(barrierMovingUpList(b).barrier.Position, 3)
                        Try
                            ' The per-vehicle Try keeps one bad vehicle handle from ending the
                            ' barrier's own update.
                            If Exists(c) AndAlso c.Speed < 1 Then c.ApplyForce(Vector3.WorldUp * 0.01F)
                        Catch
                        End Try
                    Next

                Else
                    ' Throwing here sends finished barriers into the same Catch that handles
                    ' failures. Up-list entries are only removed from the list, so the barrier
                    ' object stays where it ended.
                    Throw New Exception("done")
                End If
            Catch
                barrierMovingUpList.RemoveAt(b)
            End Try
        Next

        For d As Short = CShort(barrierMovingDownList.Count - 1) To 0 Step -1
            Try
                ' A lowering barrier keeps moving until it is 3 units below its initialPos.
                If Exists(barrierMovingDownList(d).barrier) AndAlso barrierMovingDownList(d).barrier.Position.Z - barrierMovingDownList(d).initialPos.Z > -3 Then

                    barrierMovingDownList(d).barrier.Position += Vector3.WorldDown * 0.05F

                    For Each e In World.GetVehicles(barrierMovingDownList(d).barrier.Position, 3)
                        Try
                            If Exists(e) AndAlso e.Speed < 1 Then e.ApplyForce(Vector3.WorldDown * 0.01F)
                        Catch
                        End Try
                    Next

                Else
                    Throw New Exception("done")
                End If
            Catch
                Try
                    ' A finished lowered barrier is moved to a point around the world origin
                    ' before it is released and dropped from the list.
                    If Exists(barrierMovingDownList(d)) Then barrierMovingDownList(d).barrier.Position = Vector3.Zero.Around(50)
                Catch
                End Try

                myNative.NoLongerNeededSafely(barrierMovingDownList(d).barrier)
                barrierMovingDownList.RemoveAt(d)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Each call first clears takeDownPed, then stores the first ped within 2 units that is not the
    ''' player, has health of at least 0, is not ragdolled and is not sitting in a vehicle. When
    ''' bModOn is false, takeDownPed keeps its previous value.
    ''' </summary>
    Private Sub takeDownFindTick()
        If bModOn Then
            takeDownPed = Nothing

            ' The 10-unit search radius only gathers candidates; the closer 2-unit check decides
            ' which ped is taken.
            For Each p In World.GetPeds(Player.Character.Position, 10)

                If Exists(p) AndAlso (p <> Player.Character) AndAlso p.Health >= 0 AndAlso Not p.isRagdoll AndAlso Not p.isSittingInVehicle() Then

                    If p.Position.DistanceTo(Player.Character.Position) < 2 Then

                        takeDownPed = p

                        Exit For

                    End If


                End If


            Next


        End If


    End Sub
    ''' <summary>
    ''' Performs a scripted takedown of takeDownPed. The method blocks in Wait loops until the
    ''' animations reach set progress points, then cleans up the hammer prop, handles a witness
    ''' target and applies the penalties of an aggressive takedown.
    ''' </summary>
    Private Sub takeDownTick()
        If isRagdoll OrElse Not bPlayerInControl Then Return

        ' timerTakeDown is reset on every call while the key or button is up. The elapsed time
        ' therefore only passes 200 ms after the input has been held without a break; for example,
        ' a press held through calls 50 ms apart triggers on the fifth call.
        If Not (Game.isKeyPressed(hkTakeDown) OrElse myControl.isButtonDown(xhkTakeDown, 0)) Then
            timerTakeDown = Now
        End If


        If Exists(takeDownPed) Then

            If Now.Subtract(timerTakeDown).TotalMilliseconds > 200 Then


                ' The 3D HUD items stay hidden for the whole takedown, and the flag is reset on
                ' the early vehicle exit and after the Try.
                hide3dPosHUDItens = True


                Try
                    ' The takedown is cancelled while the player sits in a vehicle. This Return
                    ' happens before the inner Try, so the Finally animation reset does not run on
                    ' this path.
                    If Exists(playerVehicle) AndAlso Player.Character.isSittingInVehicle() Then
                        hide3dPosHUDItens = False
                        takeDownPed = Nothing
                        Return
                    End If
                    Try

                        ' The takedown counts as aggressive for peds of PedType 2, which scare 2
                        ' peds. It also counts as aggressive, scaring 1 ped, when no enemy peds
                        ' are within 2 units, the ped's group is not 19 and pedUnarmed returns
                        ' True.
                        Dim bIsAgressiveTakeDown As Boolean = False
                        Dim iNumPedsToScare As Short = 1

                        If takeDownPed.PedType = CType(2, PedType) Then

                            bIsAgressiveTakeDown = True
                            iNumPedsToScare = 2

                        ElseIf Not Native.Function.Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", Player.Character, takeDownPed.Position.X, takeDownPed.Position.Y, takeDownPed.Position.Z, 2) Then

                            If Not takeDownPed.RelationshipGroup = CType(19, RelationshipGroup) AndAlso pedUnarmed(takeDownPed) Then
                                bIsAgressiveTakeDown = True
                            End If


                        End If


                        ' The left variant uses these defaults. The duration values are progress
                        ' thresholds passed to isPlayingAnim, which end each wait loop in turn.
                        Dim backName As String = "takedown_left"
                        Dim factorStun As Double = 1.0
                        Dim durationStop As Double = 0.21
                        Dim durationStart = 0.45
                        Dim durationEndAnim = 0.95

                        Dim prePos As Vector3 = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position) * 2.0F
                        ' foce is the knockback vector, 2 units toward the player's right for the
                        ' left variant. The right variant replaces it with the player's facing.
                        Dim foce As Vector3 = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position) * 2.0F
                        Dim forceDir As Vector3 = Vector3.WorldNorth
                        Dim hitFactor As Double = 0.73

                        ' There is an even chance of the right variant, which uses a later hit
                        ' point, a stronger hitFactor and plays 1.4 times faster through
                        ' factorStun.
                        If TRandom.NextDouble() < 0.5 Then

                            backName = "takedown_right"
                            durationStop = 0.23
                            durationStart = 0.64
                            durationEndAnim = 0.85

                            prePos = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft) - Player.Character.Position) * 2.0F
                            foce = Player.Character.Direction * 2.0F
                            forceDir = Vector3.WorldEast
                            hitFactor = 0.9
                            factorStun = 1.4

                        End If


                        ' Ragdoll must be allowed so that the Euphoria reaction and ApplyForce
                        ' below can affect the ped.
                        takeDownPed.PreventRagdoll = False

                        ' The hammer prop is created once and reused; after each takedown it is
                        ' hidden below ground instead of being deleted.
                        If Not Exists(takeDownBat) Then
                            takeDownBat = World.CreateObject("amb_clawhammer", myNative.getCreationPos(15))
                        End If

                        If Exists(takeDownBat) Then
                            takeDownBat.AttachToPed(Player.Character, CType(1232, Bone), Vector3.Zero, Vector3.Zero)
                            takeDownBat.Visible = True
                        End If

                        ' Clearing the player's tasks lets the takedown animation start at once
                        ' instead of waiting for the current task.
                        Player.Character.Task.ClearAllImmediately()

                        Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                        myNative.securePlayAnim(Nothing, animSetMain, backName, 4, CType(1, AnimationFlags))


                        ' Setting velocity to the offset toward the player pulls the ped in as the
                        ' swing begins.
                        takeDownPed.Velocity = Player.Character.Position - takeDownPed.Position


                        ' During each 10 ms wait, the player is steered toward the ped and kept
                        ' facing it, the animation speed is reapplied and the camera is updated,
                        ' until the first hit point is reached.
                        While myNative.isPlayingAnim(Nothing, animSetMain.Name, backName, durationStop)
                            Wait(10)
                            Player.Character.Velocity = takeDownPed.Position - Player.Character.Position
                            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, backName, factorStun)
                            playerCamTick()

                        End While


                        SomeNativeCalls.triggerPTFXOnPedBone("blood_shotgun_exit", takeDownPed, CType(1205, Bone), Vector3.Zero, Vector3.Zero, 1.0F)
                        SomeNativeCalls.playSoundFromPed("ped_collisions_body_collision", takeDownPed, -1)
                        takeDownPed.Task.ClearAllImmediately()


                        ' A heading difference under 130 degrees plays the upper-back hit
                        ' reaction; anything wider plays the lower one.
                        If Math.Abs(SomeNativeCalls.headingDiff(takeDownPed.Heading, Player.Character.Heading)) < 130 Then
                            myNative.securePlayAnim(takeDownPed, animsetMeleeHit, "back_upper", 8.0, CType(1, AnimationFlags))
                        Else
                            myNative.securePlayAnim(takeDownPed, animsetMeleeHit, "back_lower", 8.0, CType(1, AnimationFlags))
                        End If

                        takeDownPed.Velocity = Player.Character.Position - takeDownPed.Position

                        While myNative.isPlayingAnim(Nothing, animSetMain.Name, backName, durationStart)
                            Wait(10)
                            Player.Character.Velocity = takeDownPed.Position - Player.Character.Position
                            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, backName, factorStun)
                            playerCamTick()
                        End While

                        SomeNativeCalls.triggerPTFXOnPedBone("blood_shotgun_exit", takeDownPed, CType(1205, Bone), Vector3.Zero, Vector3.Zero, 1.0F)
                        SomeNativeCalls.playSoundFromPed("ped_collisions_body_collision", takeDownPed, -1)
                        takeDownPed.Euphoria.BeingShot.Start(1000)

                        takeDownPed.ApplyForce(foce, forceDir)
                        ' Random.Next excludes the upper bound, so the second hit deals 50 to 109
                        ' damage.
                        SomeNativeCalls.damageChar(takeDownPed, TRandom.Next(50, 110), 2)
                        SomeNativeCalls.waitEx(25)
                        ' A follow-up ground attack only happens when the ped survived and is
                        ' still within 1.5 units. Otherwise the main animation is simply played to
                        ' durationEndAnim.
                        If takeDownPed.Health > 0 AndAlso takeDownPed.Position.DistanceTo(Player.Character.Position) < 1.5 Then

                            ' The offset toward the ped is scaled by 5 to lunge the player onto
                            ' the ped before the ground attack.
                            Player.Character.Velocity = (takeDownPed.Position - Player.Character.Position) * 5.0F


                            While myNative.isPlayingAnim(Nothing, animSetMain.Name, backName, hitFactor)
                                Wait(10)
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                                playerCamTick()
                            End While

                            ' The ground attack strikes at 52% of its animation, dealing a fixed
                            ' 100 damage with a downward push, and then waits until 94%.
                            myNative.securePlayAnim(Nothing, animSetMain, "takedown_ground_attack", 4, CType(1, AnimationFlags))

                            While myNative.isPlayingAnim(Nothing, animSetMain.Name, "takedown_ground_attack", 0.52)
                                Wait(10)
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                                playerCamTick()
                            End While

                            SomeNativeCalls.triggerPTFXOnPedBone("blood_shotgun_exit", takeDownPed, CType(1205, Bone), Vector3.Zero, Vector3.Zero, 1.0F)
                            SomeNativeCalls.playSoundFromPed("ped_collisions_body_collision", takeDownPed, -1)
                            takeDownPed.ApplyForce(Vector3.WorldDown * 2.0F)
                            SomeNativeCalls.damageChar(takeDownPed, 100, 2)

                            While myNative.isPlayingAnim(Nothing, animSetMain.Name, "takedown_ground_attack", 0.94)
                                Wait(10)
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(takeDownPed.Position - Player.Character.Position))
                                playerCamTick()
                            End While



                        Else


                            While myNative.isPlayingAnim(Nothing, animSetMain.Name, backName, durationEndAnim)
                                Wait(10)
                                myNative.setAnimSpeed(Nothing, animSetMain.Name, backName, factorStun)
                                playerCamTick()
                            End While

                        End If

                        ' The hammer is detached, dropped 10 units below ground level, frozen and
                        ' made invisible, ready for reuse.
                        If Exists(takeDownBat) Then
                            takeDownBat.Detach()
                            takeDownBat.Position = takeDownBat.Position.ToGround + Vector3.WorldDown * 10
                            takeDownBat.FreezePosition = True
                            takeDownBat.Visible = False
                        End If

                        ' Taking down the current witness clears it through clearWitness.
                        If takeDownPed = aWitness Then
                            clearWitness()
                        End If
                        takeDownPed = Nothing

                        ' An aggressive takedown scares nearby peds, stamps timeSinceLastKill and
                        ' raises the pre-wanted level by 0.3.
                        If bIsAgressiveTakeDown Then
                            myNative.scarePeds(Player.Character.Position, 10, iNumPedsToScare, Nothing)
                            timeSinceLastKill = Now
                            increasePreWantedeLevel(0.3)


                        End If


                    Finally
                        ' The Finally plays animSetMain with an empty animation name whether the
                        ' takedown finished or threw, before any exception reaches the outer
                        ' Catch.
                        Player.Character.Animation.Play(animSetMain, "", 8.0, CType(1, AnimationFlags))
                    End Try

                Catch
                    ' On any failure, the target is cleared and the hammer is hidden in the same
                    ' way, with its own Try so that cleanup cannot throw again.
                    takeDownPed = Nothing
                    Try
                        If Exists(takeDownBat) Then
                            takeDownBat.Detach()
                            takeDownBat.Position = takeDownBat.Position.ToGround + Vector3.WorldDown * 10
                            takeDownBat.FreezePosition = True
                            takeDownBat.Visible = False
                        End If
                    Catch

                    End Try
                End Try

                hide3dPosHUDItens = False
            End If


        End If


    End Sub

    ''' <summary>
    ''' Each call decides whether the player counts as being on a train and then attaches, moves or
    ''' releases the player. bDetachFromTrain is set True once the player has been attached, and it
    ''' is read back here as the attached state.
    ''' </summary>
    Private Sub walkOnTrainTick()
        ' Being in any vehicle other than the tracked train ends the train state at once.
        If Exists(playerVehicle) AndAlso playerVehicle <> trainBelowPlayer Then


            bPlayerOverTrain = False
            detachPlayerFromTrain()
            Return
        Else
            ' Being attached refreshes timeWalkingOnTrain, so bPlayerOverTrain stays True for 2000
            ' ms after the player was last attached. This covers brief detaches such as the crouch
            ' switch.
            bPlayerOverTrain = bDetachFromTrain

            If bPlayerOverTrain Then
                timeWalkingOnTrain = Now
            End If


            Dim time As Double = Now.Subtract(timeWalkingOnTrain).TotalMilliseconds
            Dim cond As Boolean = Not bPlayerOverTrain AndAlso time < 2000

            bPlayerOverTrain = time < 2000

            If Not bPlayerOverTrain Then


                trainBelowPlayer = Nothing

                ' The train search only runs once that grace period has run out.
                For Each v In World.GetVehicles(Player.Character.Position, 10)

                    Try
                        If Exists(v) AndAlso v.Model.isTrain AndAlso v.Position.DistanceTo2D(Player.Character.Position) < 7 Then


                        Else
                            Continue For
                        End If
                        ' backDirection becomes a local offset (0, ±horizontal distance, 0) along
                        ' the train's length. It is negative when the player is nearer the train's
                        ' back point than its center, so it marks the train point level with the
                        ' player.
                        Dim backDirection As Vector3 = Player.Character.Position - v.Position
                        backDirection.X = 0
                        backDirection.Y = Player.Character.Position.DistanceTo2D(v.Position)
                        backDirection.Z = 0
                        If Player.Character.Position.DistanceTo2D(v.Position) > Player.Character.Position.DistanceTo2D(v.GetOffsetPosition(Vector3.RelativeBack)) Then
                            backDirection.Y *= -1
                        End If

                        Dim zDiff As Double = Player.Character.Position.Z - v.GetOffsetPosition(backDirection).Z

                        ' The player counts as standing on the roof when they are 2.5 to 4 units
                        ' above that train point; for example, 104.0 over 101.0 gives 3.0 and is
                        ' accepted.
                        If zDiff > 2.5 AndAlso zDiff < 4 Then
                            bPlayerOverTrain = True
                            trainBelowPlayer = v
                            Exit For
                        End If
                    Catch
                    End Try

                Next

            End If

            If bPlayerOverTrain Then


                If Exists(walkTrainObjectColision) Then


                    walkTrainObjectColision.Visible = False

                    ' A recorded collision on the hidden object knocks the player off the train:
                    ' recording is stopped, the player is detached and ragdolled for 5 s with a
                    ' push against the train's motion, and the method then waits 3 s before
                    ' returning.
                    If Native.Function.Call(Of Boolean)("has_object_collided_with_anything", walkTrainObjectColision) Then

                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", walkTrainObjectColision, False)
                        detachPlayerFromTrain()

                        Player.Character.PreventRagdoll = False
                        Player.Character.Euphoria.BeingShot.Start(5000)
                        If Exists(trainBelowPlayer) Then
                            Player.Character.ApplyForce(trainBelowPlayer.Velocity * -0.1)

                        End If
                        SomeNativeCalls.waitEx(3000)
                        Return
                    End If

                End If


                If Exists(trainBelowPlayer) Then


                    ' When the player moves forward, they are detached. On a train faster than 10,
                    ' they keep the train's velocity plus their facing scaled by speed/10; for
                    ' example, speed 20 adds 2 units along the facing.
                    If bMoveForward Then
                        detachPlayerFromTrain()

                        If trainBelowPlayer.Speed > 10 Then
                            Dim f As Double = trainBelowPlayer.Speed / 10.0
                            Player.Character.Velocity = trainBelowPlayer.Velocity + (Player.Character.Direction * f)

                        End If


                    Else
                        ' The player is attached only when not already attached, by this flag or
                        ' by the native check. Here the sign is set by comparing the distances to
                        ' the train's back and front points.
                        If Not bDetachFromTrain AndAlso Not Native.Function.Call(Of Boolean)("IS_PED_ATTACHED_TO_ANY_CAR", Player.Character) Then
                            Dim backDirection As Vector3 = Player.Character.Position - trainBelowPlayer.Position
                            backDirection.X = 0
                            backDirection.Y = Player.Character.Position.DistanceTo2D(trainBelowPlayer.Position)
                            If Player.Character.Position.DistanceTo2D(trainBelowPlayer.GetOffsetPosition(Vector3.RelativeBack)) < Player.Character.Position.DistanceTo2D(trainBelowPlayer.GetOffsetPosition(Vector3.RelativeFront)) Then
                                backDirection.Y *= -1
                            End If


                            checkWalkOverTrainObject()

                            ' The short wait comes after the collision object is repositioned and
                            ' before the attach, which uses height 3.7 in crawl mode and 3.5 when
                            ' standing. The heading is given relative to the train.
                            SomeNativeCalls.waitEx(100)
                            If bStopTrainCrawlAnim Then
                                Native.Function.Call("ATTACH_PED_TO_CAR", Player.Character, trainBelowPlayer, False, backDirection.X, backDirection.Y, 3.7, Player.Character.Heading - trainBelowPlayer.Heading, 0, 0, 0)

                            Else
                                Native.Function.Call("ATTACH_PED_TO_CAR", Player.Character, trainBelowPlayer, False, backDirection.X, backDirection.Y, 3.5, Player.Character.Heading - trainBelowPlayer.Heading, 0, 0, 0)



                            End If


                            bDetachFromTrain = True
                        End If

                    End If

                    If bDetachFromTrain Then


                        ' On first crouch the player is detached and crawl mode is marked, which
                        ' selects the crawl attach height and the crawl offset for the collision
                        ' object; crawl_idle is then kept playing.
                        If bPlayerCrouching Then

                            If Not bStopTrainCrawlAnim Then
                                detachPlayerFromTrain()
                                bStopTrainCrawlAnim = True

                            End If

                            If Not Player.Character.Animation.isPlaying(Me.animSetTrainCrawl, "crawl_idle") Then
                                Player.Character.Animation.Play(Me.animSetTrainCrawl, "crawl_idle", 4.0, CType(16, AnimationFlags))

                            End If

                        Else
                            ' Standing up leaves crawl mode with a detach and the empty-name
                            ' replay of the crawl set, the same call used wherever crawl mode
                            ' ends.
                            If bStopTrainCrawlAnim Then
                                bStopTrainCrawlAnim = False
                                detachPlayerFromTrain()

                                Player.Character.Animation.Play(Me.animSetTrainCrawl, "", 8.0)

                            End If

                        End If


                    Else
                        If bStopTrainCrawlAnim Then
                            bStopTrainCrawlAnim = False

                            Player.Character.Animation.Play(Me.animSetTrainCrawl, "", 8.0)
                        End If

                    End If


                    ' restoreRagdoll records that the player was on a train, so leaving restores
                    ' ragdoll and the move_player animation group only once.
                    restoreRagdoll = True

                End If

                checkWalkOverTrainObject()

            Else
                ' Leaving the train detaches the player, deletes the collision object and re-arms
                ' startupWalkOnTrainObjectCol for the next object.
                detachPlayerFromTrain()

                If restoreRagdoll Then

                    restoreRagdoll = False

                    Player.Character.PreventRagdoll = False

                    Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
                End If

                If Exists(walkTrainObjectColision) Then

                    startupWalkOnTrainObjectCol = True

                    walkTrainObjectColision.Detach()
                    walkTrainObjectColision.NoLongerNeeded()
                    walkTrainObjectColision.Delete()
                    walkTrainObjectColision = Nothing


                End If

                If bStopTrainCrawlAnim Then
                    bStopTrainCrawlAnim = False

                    Player.Character.Animation.Play(animSetTrainCrawl, "", 8.0)

                End If


            End If

        End If

    End Sub

    ''' <summary>
    ''' While the player is on a train, the collision object is physically reattached to the player
    ''' on every call, using one offset in crawl mode and another when standing, and nudged along
    ''' the player's facing. Otherwise the object is deleted.
    ''' </summary>
    Private Sub checkWalkOverTrainObject()
        If Me.bPlayerOverTrain AndAlso Exists(walkTrainObjectColision) Then


            walkTrainObjectColision.Detach()

            If Me.bStopTrainCrawlAnim Then

                Native.Function.Call("ATTACH_OBJECT_TO_PED_PHYSICALLY", walkTrainObjectColision, Player.Character, False, 0, 0, 0, -0.7, 0, 0.05, 0, 0, 0)

            Else

                Native.Function.Call("ATTACH_OBJECT_TO_PED_PHYSICALLY", walkTrainObjectColision, Player.Character, False, 0, 0, 0.2, 0.2, 0, 0.05, 0, 0, 0)

            End If

            walkTrainObjectColision.ApplyForce(Player.Character.Direction)

            ' Only the first call after an object appears turns collision recording off and then
            ' on, so the collided check starts from a fresh state.
            If startupWalkOnTrainObjectCol Then
                startupWalkOnTrainObjectCol = False


                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", walkTrainObjectColision, False)
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", walkTrainObjectColision, True)

            End If

            walkTrainObjectColision.Visible = False

        Else

            If Exists(walkTrainObjectColision) Then

                ' The startup flag is set before deletion so that the next object gets its
                ' collision recording reset again.
                startupWalkOnTrainObjectCol = True


                walkTrainObjectColision.Detach()
                walkTrainObjectColision.NoLongerNeeded()
                walkTrainObjectColision.Delete()
                walkTrainObjectColision = Nothing


            End If

        End If


    End Sub

End Class
