' Runs a game mod's hacking features: a timed blackout that forces night and weather, bursts
' street lamps and hides an unseen player, a view taken over through a hacked camera, and a
' periodic search for the hackable item nearest the screen crosshair. toggleBlackout starts and
' stops the blackout and saves the weather it overwrites. blackOutTick keeps the forced state each
' tick, ramps darkness, and calls toggleBlackout again to stop after 60 seconds or outside the
' allowed hours. findTargetTick picks targetItem from itensList, which addItemToList fills without
' duplicates, and cameraInteract and endCameraHack use that target through the shared actualCamera
' and camAux.
Imports System.Drawing
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native
Imports NAudio
Imports System.Collections.Generic
Imports System.Media

Partial Public Class WatchDogsMod
    Inherits Script


    ''' <summary>
    ''' Scans the whole of itensList before adding, so each call costs one pass over the list and
    ''' the first matching entry stops the scan.
    ''' </summary>
    Private Sub addItemToList(item As TItem)
        Dim bFound As Boolean = False
        For Each existing In itensList
            Dim isDuplicate As Boolean
            isDuplicate = existing.id = item.id
            ' An item is a duplicate when the id matches, or it is the same object with the same
            ' traffic-light and barrier flags, or it is the same vehicle. bFound marks a match
            ' found, and only unmatched items are added.
            isDuplicate = isDuplicate OrElse (Exists(item.obj) AndAlso existing.obj = item.obj AndAlso existing.bTrafficL = item.bTrafficL AndAlso existing.bBarrier = item.bBarrier)
            isDuplicate = isDuplicate OrElse (Exists(item.veh) AndAlso existing.veh = item.veh)
            If isDuplicate Then
                bFound = True
                Exit For
            End If
        Next
        If Not bFound Then
            itensList.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Shared wrapper over DisplayMessage.Display; callers here pass durations such as 2000, 3000
    ''' and 5000.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    ''' <summary>
    ''' Shows text at once through the game's literal-string print native, passing smsg as the
    ''' literal and time as the duration.
    ''' </summary>
    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

#Region "START_className"

    ''' <summary>
    ''' Requests the game's computermain script and polls it every 10 ms for up to about one second;
    ''' Wait yields to the game between polls so the load can progress.
    ''' </summary>
    Private Sub startInternet()
        Native.Function.Call("REQUEST_SCRIPT", "computermain")
        Dim startWait As DateTime = Now
        While Now.Subtract(startWait).TotalMilliseconds < 1000
            Wait(10)
            If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "computermain") Then
                Exit While
            End If
        End While
        ' Checked again because the loop also ends on timeout, so leaving the loop does not mean
        ' the script loaded.
        If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "computermain") Then
            mMenu.Hide()
            ' The menu is hidden before the script starts, and the script is marked no longer
            ' needed once started so the request is released; on failure only an error message is
            ' shown.
            Native.Function.Call("START_NEW_SCRIPT", "computermain", 512)
            Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "computermain")
        Else
            msg("Error accessing internet...", 3000)
        End If

    End Sub

#End Region

#Region "KEY_DOWN"

    ''' <summary>
    ''' Key presses are dropped until bModOK is set; after that every key goes to fakeKeyDown.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then
            Return
        End If
        fakeKeyDown(e.Key)
    End Sub

#End Region

#Region "toggleBlackout"
    ''' <summary>
    ''' Turns the blackout on when it is off and off when it is on, so blackOutTick can end a
    ''' running blackout by calling it.
    ''' </summary>
    Private Sub toggleBlackout()
        ' The lamp pole model list is filled only on the first call; blackOutTick walks it every
        ' 500 ms while a blackout runs.
        If lampPoles.Count = 0 Then
            lampPoles.Add("bm_nylamp1")
            lampPoles.Add("bm_nylamp1a")
            lampPoles.Add("bm_nylamp1c")
            lampPoles.Add("bm_nylamp2a")
            lampPoles.Add("bm_nylamp2b")
            lampPoles.Add("bm_nylamp3")
            lampPoles.Add("bm_nylamp4")
            lampPoles.Add("bm_nylamp5")
            lampPoles.Add("bm_nylamp6")
            lampPoles.Add("bm_nylamp6a")
            lampPoles.Add("bm_nylamp6c")
            lampPoles.Add("bm_nylamp7")
            lampPoles.Add("bm_nylamp7_b")
            lampPoles.Add("bm_nylamp7_c")
            lampPoles.Add("bm_nylamp8a")
            lampPoles.Add("bm_nylamp9")
            lampPoles.Add("bm_nylamp10")
            lampPoles.Add("bm_nylamp110b")
            lampPoles.Add("bm_nylamp12")
            lampPoles.Add("bm_nylamp1_italy")
            lampPoles.Add("cj_nylamp1")
            lampPoles.Add("cj_nylamp2")
            lampPoles.Add("cj_nylamp2b")
        End If
        If Not bBlackoutRunning Then
            Dim h As Integer = World.CurrentDayTime.Hours
            ' Allowed only from 22:00 to 01:59: hour 23 or 1 passes, hour 2 or 21 is refused with
            ' a message.
            If h >= 22 OrElse h < 2 Then
                bHackIn = True
                bHackOut = True
                myNative.securePlayAnim(Nothing, animSetMain, "hack", 8.0, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                myNative.setAnimSpeed(Nothing, animSetMain.Name, "hack", 2.0)
                If Exists(soundHack) Then
                    soundHack.play(True)
                End If
                ' The weather, hour and minute are saved before being overridden; the off branch
                ' puts the saved weather back.
                BOprevWeather = World.Weather
                BOprevHour = CShort(World.CurrentDayTime.Hours)
                BOprevMin = CShort(World.CurrentDayTime.Minutes)
                Native.Function.Call("FORCE_WEATHER_NOW", 8)
                Native.Function.Call("SET_TIME_OF_DAY", 0, 0)
                ' BOtimeInBlackOut starts the 60 second limit checked in blackOutTick, and
                ' blackOutTimer starts its 500 ms scan throttle.
                BOtimeInBlackOut = Now()
                blackOutTimer = Now()
                bBlackoutRunning = True
                timeSinceLastHack = Now()
                bDrawHackLink = True
                If Exists(BOSoundStart) Then
                    BOSoundStart.play(True)
                End If
                ' Darkness restarts at zero so blackOutTick ramps it up step by step.
                blackOutDarkness = 0
            Else
                msg("You can't use the Blackout now, only between 22pm and 1am...", 5000)
            End If
        Else
            ' Off branch: restores the saved weather and resets lights on every vehicle that was
            ' brightened; each vehicle has its own Try so one failure does not skip the rest.
            Native.Function.Call("FORCE_WEATHER_NOW", CInt(BOprevWeather))
            For Each v In BOvehWithBrightLightsList
                Try
                    If Exists(v) Then
                        Native.Function.Call("SET_CAR_LIGHT_MULTIPLIER", v, 1.0)
                        Native.Function.Call("SET_VEH_INDICATORLIGHTS", v, 0)
                        Native.Function.Call("SET_VEH_HAZARDLIGHTS", v, 0)
                    End If
                Catch
                End Try
            Next
            ' Clearing the list lets the next blackout brighten the same vehicles again.
            BOvehWithBrightLightsList.Clear()
            Player.IgnoredByEveryone = False
            bBlackoutRunning = False
        End If
    End Sub
    ''' <summary>
    ''' Called every tick; while a blackout runs it holds the forced state and does the costly scans
    ''' only every 500 ms; otherwise it lets darkness fade out.
    ''' </summary>
    Private Sub blackOutTick()
        If bBlackoutRunning Then
            ' Darkness rises by one per tick toward blackOutDarknessDesired, capped at 240: a
            ' desired value of 100 is reached after 100 ticks, and a desired value of 300 stops at
            ' 240.
            If blackOutDarknessDesired > 0 Then
                If blackOutDarkness < blackOutDarknessDesired Then
                    blackOutDarkness += 1
                    If blackOutDarkness > 240 Then
                        blackOutDarkness = 240
                    End If
                End If
            End If
            Dim t As Integer = World.CurrentDayTime.Hours
            ' Ends the blackout after 60 seconds or as soon as the hour leaves the 22:00 to 01:59
            ' window; toggleBlackout takes its off branch because bBlackoutRunning is still true.
            If Now.Subtract(BOtimeInBlackOut).TotalSeconds > 60 OrElse Not (t >= 22 OrElse t < 2) Then
                toggleBlackout()
                Exit Sub
            End If
            ' Weather and midnight are forced again on every tick so they hold for the whole
            ' blackout.
            Native.Function.Call("FORCE_WEATHER_NOW", 8)
            Native.Function.Call("SET_TIME_OF_DAY", 0, 0)
            ' Shooting with a weapon in hand counts as being seen, which resets the three second
            ' hiding timer below.
            If bShooting AndAlso Not pedUnarmed(Player.Character) Then
                BOTimePlayerVisible = Now()
            End If

            If Now.Subtract(blackOutTimer).TotalMilliseconds > 500 Then
                blackOutTimer = Now()
                For Each vei In World.GetVehicles(Player.Character.Position, 50.0F)

                    Try
                        If Exists(vei) Then
                            ' Each vehicle within 50 m gets its light multiplier raised once and
                            ' is recorded so the off branch can restore it; hazard lights are set
                            ' on every scan.
                            If Not BOvehWithBrightLightsList.Contains(vei) Then
                                Native.Function.Call("SET_CAR_LIGHT_MULTIPLIER", vei, 10.0)
                                BOvehWithBrightLightsList.Add(vei)
                            End If

                            Native.Function.Call("SET_VEH_HAZARDLIGHTS", vei, 1)
                            Native.Function.Call("SET_VEH_INDICATORLIGHTS", vei, 0)
                            ' On foot only, a vehicle closer than 10 m sees the player when its
                            ' heading points at him within EFOV degrees, which is 2.5 times the
                            ' distance with a floor of 10: at 3 m EFOV is 10, at 8 m it is 20.
                            If Not Exists(playerVehicle) Then
                                Dim distanciaVeiTo As Double = vei.Position.DistanceTo(Player.Character.Position)
                                If distanciaVeiTo < 10 Then
                                    Dim EFOV As Double = distanciaVeiTo * 2.5
                                    If EFOV < 10 Then
                                        EFOV = 10
                                    End If
                                    Dim veiHeadingToPlayer As Double = Helper.DirectionToHeading(Vector3.Normalize(Player.Character.Position - vei.Position))
                                    If Math.Abs(SomeNativeCalls.headingDiff(vei.Heading, veiHeadingToPlayer)) < EFOV Then
                                        BOTimePlayerVisible = Now
                                    End If
                                End If
                            End If
                        End If
                    Catch
                    End Try

                Next
                ' Peds within 5 m of type 2 that spot the player in front of them also count as
                ' seeing him.
                For Each pedNear As Ped In World.GetPeds(Player.Character.Position, 5.0F)
                    Try
                        If Exists(pedNear) AndAlso pedNear.PedType = CType(2, PedType) AndAlso Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR_IN_FRONT", pedNear, Player.Character) Then
                            BOTimePlayerVisible = Now
                        End If
                    Catch
                    End Try
                Next
                ' The player is ignored by everyone only after going unseen for more than 3
                ' seconds; seen at time t, he is ignored from just after t plus 3 s.
                Player.IgnoredByEveryone = (Now.Subtract(BOTimePlayerVisible).TotalMilliseconds > 3000)
                ' Every object of the burst models anywhere in the world is removed with a bulb
                ' effect and sound, with no distance limit.
                For Each m As String In burstModels
                    For Each obj In World.GetAllObjects(m)
                        Try
                            SomeNativeCalls.triggerPTFX("dest_lightbulb_on", obj.GetOffsetPosition(Vector3.RelativeFront * 0.5F), Vector3.Zero, TRandom.Next(2, 5))
                            SomeNativeCalls.playSoundFromObject("dest_lightbulb_on_mt", obj, -1)
                            obj.Delete()
                        Catch
                        End Try
                    Next
                Next
                For Each m As String In lampPoles
                    For Each obj In World.GetAllObjects(m)
                        Try

                            ' Only lamp poles whose fragment damage health reads exactly 1.0 are
                            ' handled; any other value skips the lamp.
                            If Exists(obj) AndAlso Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1.0F Then

                                Dim dist As Double = obj.Position.DistanceTo2D(Player.Character.Position)
                                ' Lamps more than 30 m away in 2D, or not visible, are deleted
                                ' with the effect 4 m above their base; near visible lamps are
                                ' left standing and get a small explosion at the lamp head.
                                If dist > 30.0F OrElse Not myNative.isCoordVisible(obj.Position, 1.0, True) Then
                                    SomeNativeCalls.triggerPTFX("dest_lightbulb_on", obj.Position + (Vector3.WorldUp * 4.0F), New Vector3(0, 0, 0), TRandom.Next(2, 5))
                                    SomeNativeCalls.playSoundFromPos("dest_lightbulb_on_mt", obj.Position + Vector3.WorldUp, -1)
                                    obj.Delete()
                                Else
                                    ' The lamp head is taken from the model dimensions with X and
                                    ' Y set to zero and Z lowered by 0.3, but never below 4: a
                                    ' height of 6.0 gives 5.7, a height of 3.0 gives 4; this is
                                    ' then turned into a world position relative to the object.
                                    Dim lampCenter As Vector3 = obj.Model.GetDimensions()
                                    lampCenter.X = 0
                                    lampCenter.Y = 0
                                    lampCenter.Z -= 0.3
                                    If lampCenter.Z < 4 Then
                                        lampCenter.Z = 4
                                    End If
                                    lampCenter = obj.GetOffsetPosition(lampCenter)
                                    World.AddExplosion(lampCenter, CType(0, ExplosionType), 0.5F, False, True, 0.0F)
                                End If
                            End If
                        Catch

                        End Try
                    Next
                Next
            End If

        Else
            ' Outside a blackout, darkness falls by one per tick until it reaches zero.
            If blackOutDarkness > 0 Then
                blackOutDarkness -= 1
            End If
        End If
    End Sub

#End Region

#Region "CAMERA_INTERACT_OBJECT"


    ''' <summary>
    ''' Toggles the view through targetItem's camera object: leaves the view when that same camera
    ''' is active, otherwise switches to it and activates camAux.
    ''' </summary>
    Private Sub cameraInteract()
        If Not Exists(camAux) Then
            msg("Error creating camera object...", 3000)
        Else
            If Not Exists(playerVehicle) Then
                Player.Character.Task.ClearAllImmediately()
            End If
            ' Exit path: deactivates camAux, makes the camera object visible again, ends the hack
            ' animation, and moves the attached phone near the world origin before releasing it.
            If camAux.isActive AndAlso targetItem.obj = actualCamera Then
                camAux.Deactivate()
                If Exists(actualCamera) Then
                    actualCamera.Visible = True
                    actualCamera = Nothing
                    If Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                        Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                        If Exists(witnessPhone) Then
                            witnessPhone.Detach()
                            witnessPhone.Position = Vector3.Zero.Around(10.0F)
                            myNative.NoLongerNeededSafely(witnessPhone)
                        End If
                    End If
                End If
                Return
            End If

            ' When switching from another camera, that camera is shown again; on a first entry a
            ' cancel hint names the keyboard key or the controller button.
            If Exists(actualCamera) Then
                actualCamera.Visible = True
                actualCamera = Nothing
            Else
                If Not myControl.usingController() Then
                    msg("Press " & hkCancel.ToString & " to cancel.", 2000)
                Else
                    msg("Press " & myControl.getButtonName(xhkCancel) & " to cancel.", 2000)
                End If
            End If
            If Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                If Exists(witnessPhone) Then
                    witnessPhone.Detach()
                    witnessPhone.Position = Vector3.Zero.Around(10.0F)
                    myNative.NoLongerNeededSafely(witnessPhone)
                End If
            End If
            ' camAux is detached before being placed, so it no longer follows what it was attached
            ' to.
            Native.Function.Call("unATTACH_CAM", camAux)
            actualCamera = targetItem.obj
            fakeCamera = targetItem.fakeCamera
            ' The real camera object stays visible only when the target is a fake camera;
            ' otherwise it is hidden while viewed through.
            actualCamera.Visible = targetItem.fakeCamera
            camAux.Direction = actualCamera.Direction
            camRotation = Vector3.Zero
            ' The starting rotation faces opposite the camera object's direction with the pitch
            ' fixed at -20; camRotation restarts at zero.
            inititalCamRotation = Helper.DirectionToRotation(camAux.Direction * -1.0F, 0)
            inititalCamRotation.X = -20
            ' camAux sits 0.1 units along that starting direction and 0.05 units down from the
            ' camera object, shifted by the item's iconOffsetAdd.
            camAux.Position = actualCamera.Position + (Helper.RotationToDirection(inititalCamRotation) * 0.1F) + (Vector3.WorldDown * 0.05F) + targetItem.iconOffsetAdd
            camAux.Activate()
        End If
    End Sub


#End Region

#Region "KEY_UP"

    ''' <summary>
    ''' Returns early until bModOK is set; no key-up handling follows.
    ''' </summary>
    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

        If Not bModOK Then
            Return
        End If

    End Sub

#End Region

#Region "findTargetTick"

    ''' <summary>
    ''' Picks as targetItem the hackable item whose icon lies closest to the centre of the game
    ''' camera's view, rerun only every timeFindTarget milliseconds.
    ''' </summary>
    Private Sub findTargetTick()
        ' No target is offered while a blackout runs.
        If bBlackoutRunning Then
            targetItem = Nothing
            Exit Sub
        End If
        If Now.Subtract(timeSearchTarget).TotalMilliseconds > timeFindTarget Then
            timeSearchTarget = Now
            ' The current target is kept while hackingLoad is above zero.
            If Exists(targetItem) AndAlso hackingLoad > 0 Then
                Exit Sub
            Else
                Dim targetRet As TItem = Nothing
                Dim backTarDist As Double = 1000
                For Each iA As TItem In itensList
                    ' Items with no icon drawn, or still inside their wait time since the last
                    ' hack, are skipped.
                    If Not (iA.bDrawIcon AndAlso Now().Subtract(iA.timeWaitHackAgain).TotalMilliseconds > iA.timeToWaitToHackAgain) Then
                        Continue For
                    End If
                    Try
                        If Exists(targetRet) Then
                            ' AndAlso binds tighter than OrElse here: an item is skipped when it
                            ' has the same object as the current best and is not a barrier, or the
                            ' same vehicle.
                            If Exists(iA.obj) AndAlso iA.obj = targetRet.obj AndAlso Not iA.bBarrier OrElse Exists(iA.veh) AndAlso iA.veh = targetRet.veh Then
                                Continue For
                            End If
                        End If
                        Dim iconPosition As Vector3
                        ' When neither object nor vehicle exists, iconPosition stays at the zero
                        ' vector.
                        If Exists(iA.obj) Then
                            iconPosition = iA.obj.GetOffsetPosition(iA.iconOffset) + iA.iconOffsetAdd
                        ElseIf Exists(iA.veh) Then
                            iconPosition = iA.veh.GetOffsetPosition(iA.iconOffset) + iA.iconOffsetAdd
                        End If

                        Dim camPos As Vector3 = Game.CurrentCamera.Position
                        Dim camDir As Vector3 = Game.CurrentCamera.Direction

                        ' In a vehicle the view direction is pitched by 6 degrees before the test.
                        If Exists(playerVehicle) Then
                            Dim camRot As Vector3 = Helper.DirectionToRotation(camDir, 0)
                            camRot.X += 6
                            camDir = Helper.RotationToDirection(camRot)
                        End If

                        ' An icon nearer the camera than a point 2 units ahead along the view lies
                        ' roughly behind the camera and is skipped.
                        If (iconPosition.DistanceTo(camPos) < iconPosition.DistanceTo(camPos + (camDir * 2))) _
                            Then
                            Continue For
                        End If
                        Dim tarDist As Double = iconPosition.DistanceTo(camPos)

                        ' Projects a point along the view at the icon's distance and measures its
                        ' gap to the icon: an icon 40 units away that sits 3 units off the view
                        ' line scores 3; the smallest gap under 20 wins.
                        Dim tarPos As Vector3 = camPos + (camDir * CSng(tarDist))
                        Dim distFromCross As Double = tarPos.DistanceTo(iconPosition)
                        If distFromCross < 20 AndAlso distFromCross < backTarDist Then
                            backTarDist = distFromCross
                            targetRet = iA
                        End If

                    Catch
                    End Try

                Next
                ' Becomes Nothing when no item passed the tests.
                targetItem = targetRet
            End If
        End If
    End Sub

#End Region

#Region "endCameraHack"

    ''' <summary>
    ''' Acts only while a camera is taken over: shows the camera again, ends the hack animation,
    ''' releases the phone and deactivates camAux.
    ''' </summary>
    Private Sub endCameraHack()
        If Exists(actualCamera) Then
            actualCamera.Visible = True
            actualCamera = Nothing

            If Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                If Exists(witnessPhone) Then
                    witnessPhone.Detach()
                    witnessPhone.Position = Vector3.Zero.Around(10.0F)
                    myNative.NoLongerNeededSafely(witnessPhone)
                End If
            End If
            If Exists(camAux) Then
                camAux.Deactivate()
            End If
        End If
    End Sub

#End Region

#Region "Menu: scarf mode"

    ''' <summary>
    ''' Maps scarfMode to its menu label: 0, 1 and 2 have names, and any other value gives "none".
    ''' </summary>
    Private Function getScarfModeString()
        If scarfMode = 0 Then
            Return "Automatic"
        ElseIf scarfMode = 1 Then
            Return "Always visible"
        ElseIf scarfMode = 2 Then
            Return "Always hidden"
        Else
            Return "none"
        End If
    End Function

#End Region
End Class
