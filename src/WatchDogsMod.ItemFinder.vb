' Scans the game world near the camera on a timer for props and vehicles the player can act on,
' and keeps itensList in step with it. Each new find becomes a TItem that is passed to
' addItemToList, and entries whose object or vehicle is gone, damaged or out of range are pruned.
' A single method does everything in a fixed order: throttle, fill the model-name lists on first
' use, prune, then one pass per category. Most passes skip objects already held by an item of
' their own kind, stop adding past 50 items, and release a model with
' MARK_MODEL_AS_NO_LONGER_NEEDED when none of its visible instances were new. camerasPos and
' roadBlocksPosList are shared between passes to keep fake cameras and barriers apart, and
' carsAroundPlayer is rebuilt on every scan.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports System.Media
Imports NAudio.Wave


Partial Public Class WatchDogsMod
    Inherits Script


#Region "Item finder"

    ''' <summary>
    ''' Each object or vehicle is handled inside its own Try, so an error on a stale handle skips
    ''' only that entry; the outer Try ends the rest of the scan quietly instead.
    ''' </summary>
    Private Sub findItensTick()
        ' The interval starts at timeReloadTargets, is halved while the player's vehicle goes
        ' faster than 20, and never drops below timeFindTarget; e.g. 3000 with a floor of 2000
        ' halves to 1500 and is raised back to 2000.
        Dim reloadTargTime As Double = timeReloadTargets

        If Exists(Me.Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 20 Then
            'Call faster searches while driving fast
            reloadTargTime *= 0.5
            'But don't do too many too fast searches
            If reloadTargTime < Me.timeFindTarget Then reloadTargTime = Me.timeFindTarget
        End If

        ' While hackingLoad is above zero no scan runs at all, so itensList is neither pruned nor
        ' extended during that time.
        If Not (Me.hackEnabled AndAlso Me.hackingLoad <= 0 AndAlso Now.Subtract(Me.timeFindItens).TotalMilliseconds > reloadTargTime) Then Exit Sub
        ' The timestamp is set before the scan rather than after it, so a scan that throws
        ' part-way still waits the full interval before the next attempt.
        timeFindItens = Now

        Try

            ' The model-name lists are filled on the first scan only, because each block runs only
            ' while its list is empty.
            If Me.cameraModels.Count = 0 Then
                cameraModels.Add("bm_securitycam_01a")
                cameraModels.Add("bm_securitycam_01b")
                cameraModels.Add("bm_securitycam_02")
                cameraModels.Add("bm_securitycam_03")
                cameraModels.Add("bm_securitycam_04")
                cameraModels.Add("bm_securitycam_05")
                cameraModels.Add("gb_pol_securcam01")
            End If

            If Me.trafficLModels.Count = 0 Then
                trafficLModels.Add("bm_nytrafflite_11")
                trafficLModels.Add("bm_nytraflite2b")
                trafficLModels.Add("bm_nytraflite3a")
                trafficLModels.Add("bm_nytraflite3b")
                trafficLModels.Add("bm_nytraflite3c")
                trafficLModels.Add("bm_nytraflite6c")
                trafficLModels.Add("bm_nytraflite6c2")
                trafficLModels.Add("bm_nytraflite6d")
                trafficLModels.Add("bm_nytraflite6d2")
                trafficLModels.Add("bm_nytraflite8")
                trafficLModels.Add("bm_nytraflite10")
            End If


            If Me.burstModels.Count = 0 Then
                burstModels.Add("bm_wall_light_01")
                burstModels.Add("bm_wall_light_02")
                burstModels.Add("bm_wall_light_02_n")
                burstModels.Add("bm_wall_light_03")
                burstModels.Add("bm_wall_light_04")
                burstModels.Add("bm_wall_light_04_n")
                burstModels.Add("bm_wall_light_05")
                burstModels.Add("bm_wall_light_06")
                burstModels.Add("bm_wall_light_sm")
            End If

            If Me.cellphoneModels.Count = 0 Then
                cellphoneModels.Add("amb_mobile_1")
                cellphoneModels.Add("amb_mobile_2")
                cellphoneModels.Add("cj_mobile_1")
                cellphoneModels.Add("cj_mobile_3")
                cellphoneModels.Add("cj_mobile_hand_1")
            End If

            If Me.explodeModels.Count = 0 Then
                explodeModels.Add("cj_ny_phone_wall")
                explodeModels.Add("cj_ny_phone_1")
                explodeModels.Add("cj_ny_phone_2")
                explodeModels.Add("cj_ny_phone_3")
                explodeModels.Add("cj_ny_phone_4")
                explodeModels.Add("nj03_misphone")
                explodeModels.Add("cj_car_wash_ticket")
                explodeModels.Add("bm_ticketpoint")


            End If

            If Me.ATMModels.Count = 0 Then
                ATMModels.Add("cj_new_atm")
                ATMModels.Add("gb_cashmachine01")
                ATMModels.Add("gb_cashmachine01_hi")
                ATMModels.Add("gb_cashmachine02")
                ATMModels.Add("gb_cashmachine_hi")
                ATMModels.Add("cj_new_atm")
            End If

            ' Trains are kept as Model values rather than names because their pass calls
            ' World.GetVehicles with a Model.
            If Me.trainModels.Count = 0 Then
                Me.trainModels.Add(New GTA.Model("subway_hi"))
                Me.trainModels.Add(New GTA.Model("subway_lo"))
            End If


            If Me.popMachines.Count = 0 Then
                popMachines.Add("bm_lev_vending")
                popMachines.Add("bm_vend_soda1")
                popMachines.Add("bm_vend_soda2")
            End If

            If Me.sodaCanList.Count = 0 Then
                sodaCanList.Add("cj_j_can2")
                sodaCanList.Add("cj_j_can3")
                sodaCanList.Add("cj_j_can6")
                sodaCanList.Add("cj_j_can7")
                sodaCanList.Add("cj_j_can1")
            End If

            If Me.helicopters.Count = 0 Then
                helicopters.Add("polmav")
                helicopters.Add("annihilator")
                helicopters.Add("tourmav")
                helicopters.Add("maverick")
            End If


            ' The loop walks backward so that RemoveAt(i) only shifts entries that have already
            ' been visited.
            For i As Short = Me.itensList.Count - 1 To 0 Step -1
                Try
                    ' An item survives if its object exists, reports fragment health of exactly 1
                    ' and is within maxDistance of the camera. If any of that fails, its vehicle
                    ' is checked below.
                    If Not Exists(itensList(i).obj) OrElse Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", itensList(i).obj, 0) <> 1 _
                      OrElse (itensList(i).obj.Position.DistanceTo(Game.CurrentCamera.Position) > itensList(i).maxDistance) Then
                        ' The item is dropped when its vehicle is missing, out of range or has
                        ' negative engine health. Alarm items are also dropped when the vehicle is
                        ' wrecked or its engine is running.
                        If Not Exists(itensList(i).veh) OrElse itensList(i).veh.EngineHealth < 0 _
                          OrElse (itensList(i).bAlarm AndAlso (itensList(i).veh.Health < 0 OrElse itensList(i).veh.EngineRunning)) _
                          OrElse itensList(i).veh.Position.DistanceTo(Game.CurrentCamera.Position) > itensList(i).maxDistance Then
                            ' Throwing sends the removal through the Catch, which also removes the
                            ' entry whenever reading a property above fails on a stale handle.
                            Throw New Exception("gone")
                        End If
                    End If
                Catch ex As Exception
                    itensList.RemoveAt(i)
                End Try

            Next

            'ATMS----------------------------
            For Each mName As String In Me.ATMModels
                Dim m As New GTA.Model(mName)
                ' This flag stays True unless a visible, untracked instance is found. Tracked
                ' instances jump to SkipAtmObj before the assignment, so a model whose visible
                ' copies are all tracked is still released at the end.
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(m)
                    Try
                        If Exists(obj) AndAlso Me.myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In Me.itensList
                                ' Only ATM items (free money, explode or electrocute) count as
                                ' duplicates here, so an object held by another kind of item can
                                ' still get an ATM item.
                                If listItem.bATMFreeMoney OrElse listItem.bATMExplode OrElse _
                                    listItem.bATMElectrocute Then
                                Else : Continue For
                                End If

                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipAtmObj
                                End If

                            Next


                            removeModel = False


                            ' Above 50 items the GoTo leaves this model's object loop. removeModel
                            ' is already False at that point, so the model stays loaded.
                            If Me.itensList.Count > 50 Then GoTo CheckAtmModelRemove

                            ' Items are created within 20 but pruned only beyond 21, so a new item
                            ' near the edge is not dropped on the next scan.
                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 20 Then

                                Dim ti As New TItem(obj, Nothing)
                                ti.bATMFreeMoney = True
                                ti.multipleOptions = True
                                ti.iconOffset = GTA.Vector3.RelativeTop
                                ' The target point is 2 units to the machine's own left, taken in
                                ' its local frame so that it follows the machine's facing.
                                ti.affectPos = obj.GetOffsetPosition(GTA.Vector3.RelativeLeft * 2)
                                ' This cooldown field is also set by the explode, vending-machine
                                ' and helicopter passes, with 120000, 5000 and 15000.
                                ti.timeToWaitToHackAgain = 35000
                                ti.maxDistance = 21
                                addItemToList(ti)
                            End If

                        End If
' The label sits inside the Try, so jumping to it from the nested loop skips only the current
' object.
SkipAtmObj:
                    Catch ex As Exception


                    End Try

                Next
CheckAtmModelRemove:
                ' Release happens at most once per model name per scan, after all of that model's
                ' objects have been seen.
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next
            'CAM --------------------------------------------
            For Each mName As String In Me.cameraModels
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(m)
                    Try
                        If Exists(obj) AndAlso Me.myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In Me.itensList
                                ' Only camera items, fake ones included, count as duplicates for a
                                ' security camera object.
                                If Not listItem.bCamera Then Continue For
                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipCameraObj
                                End If
                            Next

                            removeModel = False

                            If Me.itensList.Count > 50 Then GoTo CheckCameraModelRemove

                            ' Security cameras are picked up within 28 of the camera and pruned
                            ' beyond 29.
                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 28 Then
                                Dim ti As New TItem(obj, Nothing)
                                ti.bCamera = True
                                ti.iconOffset = (GTA.Vector3.RelativeBack * 0.25) + (GTA.Vector3.RelativeTop * 0.2)
                                ti.maxDistance = 29
                                addItemToList(ti)
                                ' camerasPos records this camera so the lamp-post and roof passes
                                ' keep fake cameras away from it. Nothing in this method clears
                                ' that list.
                                camerasPos.Add(obj.Position)
                            End If

                        End If
SkipCameraObj:
                    Catch ex As Exception

                    End Try
                Next
CheckCameraModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

            ' OUT OF MAP CAMERAS ######################################################
            Dim outMap As New List(Of String)
            ' These lamp-post models become fake cameras, with iconOffsetAdd set 10 units
            ' world-up.
            outMap.Add("bm_nylamp1")
            outMap.Add("bm_nylamp6")

            For Each mName As String In outMap
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        If Exists(obj) AndAlso Me.myNative.isCoordVisible(obj.Position, 1, True) Then

                            ' A fragment damage health of exactly 1 is the unbroken condition used
                            ' throughout. A broken lamp is neither added nor counted toward
                            ' keeping its model loaded.
                            If Exists(obj) AndAlso Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1 Then
                                Dim available As Boolean = True
                                removeModel = False

                                ' A lamp is rejected if any recorded camera lies between 2 and 85
                                ' units away. E.g. a camera 40 away blocks it, but an entry 1.5
                                ' away, such as this lamp's own earlier position, does not.
                                For Each pos As Vector3 In camerasPos
                                    Dim dist As Double = pos.DistanceTo(obj.Position)
                                    If dist < 85 AndAlso dist > 2 Then
                                        available = False
                                        Exit For
                                    End If
                                Next


                                If available Then
                                    Dim ti As New TItem(obj, Nothing)
                                    ti.bCamera = True
                                    ti.fakeCamera = True
                                    ti.iconOffsetAdd = GTA.Vector3.WorldUp * 10
                                    ti.maxDistance = 29
                                    addItemToList(ti)
                                    camerasPos.Add(obj.Position)
                                End If

                            End If

                        End If
                    Catch ex As Exception

                    End Try
                Next
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next
            ' TRAFFIC LIGHTS --------------------------------------------
            For Each mName As String In Me.trafficLModels
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        If Exists(obj) AndAlso Me.myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In Me.itensList
                                ' Both traffic-light and barrier items mark an object as taken,
                                ' because one light can carry one item of each kind.
                                If Not listItem.bTrafficL AndAlso Not listItem.bBarrier Then Continue For
                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipTrafficObj
                                End If
                            Next

                            removeModel = False

                            If Me.itensList.Count > 50 Then GoTo CheckTrafficModelRemove

                            ' The search radius is 40 on foot and 150 when playerVehicle exists,
                            ' and the same value becomes the item's maxDistance.
                            Dim maxDistanceCalc As Double = 40

                            If Exists(Me.playerVehicle) Then maxDistanceCalc = 150

                            ' Broken lights are skipped, although they still keep the model loaded
                            ' because removeModel was already cleared.
                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < maxDistanceCalc AndAlso Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1 Then

                                Dim ti As New TItem(obj, Nothing)
                                ti.bTrafficL = True
                                ti.batteryRequired = 1

                                Dim dimentions As GTA.Vector3
                                ' If GetDimensions throws, dimentions keeps its default zero
                                ' value, so the size-based parts of both icon offsets become zero.
                                Try
                                    dimentions = obj.Model.GetDimensions()
                                Catch : End Try


                                ' The icon sits at 80% of the model's height and 83% of its width
                                ' to the left; e.g. X 1.0 and Z 5.0 give 4 up and 0.83 left.
                                ti.iconOffset = (GTA.Vector3.RelativeTop * dimentions.Z * 0.8) + _
                                                (GTA.Vector3.RelativeLeft * dimentions.X * 0.83)

                                ' The affected point is the street position nearest a spot 10
                                ' ahead and 6 to the left, in the light's own frame.
                                ti.affectPos = World.GetNextPositionOnStreet( _
                                                obj.GetOffsetPosition( _
                                                (GTA.Vector3.RelativeFront * 10) + (GTA.Vector3.RelativeLeft * 6)))


                                ti.maxDistance = maxDistanceCalc

                                Dim barrierTi As TItem = Nothing
                                Dim nearby As Boolean = False
                                Dim m2 As GTA.Vector3 = obj.Position
                                Dim d2 As Double


                                ' A barrier is built only when no recorded roadblock lies between
                                ' 3 and 200 units away. The lower bound stops this light's own
                                ' earlier entry from blocking it; e.g. a roadblock 150 away
                                ' suppresses the barrier, one 250 away does not.
                                For Each rbp As Vector3 In Me.roadBlocksPosList
                                    d2 = rbp.DistanceTo(m2)
                                    If d2 > 3 AndAlso d2 < 200 Then
                                        nearby = True
                                        Exit For
                                    End If
                                Next

                                barrierTi = Nothing
                                If Not nearby Then
                                    'Insert Barrier
                                    barrierTi = New TItem(obj, Nothing)
                                    barrierTi.bBarrier = True
                                    barrierTi.batteryRequired = 1
                                    barrierTi.iconOffset = GTA.Vector3.RelativeTop + _
                                                    (GTA.Vector3.RelativeLeft * dimentions.X * 1.2)
                                    barrierTi.affectPos = World.GetNextPositionOnStreet( _
                                        obj.GetOffsetPosition( _
                                        GTA.Vector3.RelativeTop + (GTA.Vector3.RelativeLeft * 6)))
                                    ' Recording this light lets it suppress barriers on any light
                                    ' between 3 and 200 units away in later scans.
                                    roadBlocksPosList.Add(m2)
                                End If

                                ' Any existing item on the same object passes on its cooldown. An
                                ' old barrier also hands its raised state and its barrier list to
                                ' the new barrier.
                                For Each old As TItem In itensList
                                    If old.obj = obj Then
                                        ti.timeWaitHackAgain = old.timeWaitHackAgain
                                        If old.bBarrier AndAlso Exists(barrierTi) Then
                                            barrierTi.timeWaitHackAgain = old.timeWaitHackAgain
                                            barrierTi.barrierUp = old.barrierUp
                                            barrierTi.barrierList.Clear()
                                            barrierTi.barrierList.AddRange(old.barrierList)
                                        End If

                                    End If
                                Next


                                ' The light item is added before its barrier, and the barrier is
                                ' added only when one was built above.
                                addItemToList(ti)
                                If Exists(barrierTi) Then addItemToList(barrierTi)


                            End If
                        End If
SkipTrafficObj:
                    Catch ex As Exception

                    End Try
                Next


CheckTrafficModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

            ' CELLPHONES --------------------------------------------
            For Each mName As String In Me.cellphoneModels
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        ' The phone held in hackPhone is excluded, along with missing or invisible
                        ' ones, before the duplicate check.
                        If Not Exists(obj) OrElse obj = hackPhone OrElse Not Me.myNative.isCoordVisible(obj.Position, 1, True) Then
                            GoTo SkipPhoneObj
                        End If

                        For Each listItem As TItem In Me.itensList
                            If Not listItem.bBurstCellphone Then Continue For


                            If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                GoTo SkipPhoneObj
                            End If
                        Next

                        removeModel = False

                        If Me.itensList.Count > 50 Then GoTo CheckPhoneModelRemove

                        ' Only phones within 10 of the camera that are attached to something
                        ' qualify, and maxDistance 11 keeps the one-unit margin.
                        If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 10 AndAlso obj.isAttachedSomewhere Then

                            Dim ti As New TItem(obj, Nothing)
                            ti.bBurstCellphone = True
                            ti.iconOffset = GTA.Vector3.Zero
                            ti.iconOffsetBase = GTA.Vector3.Zero
                            ti.iconOffsetAdd = GTA.Vector3.WorldUp * 0.5

                            ti.maxDistance = 11

                            ' groupAffectedList starts with the phone itself.
                            ti.groupAffectedList.Add(obj)
                            ' The cooldown carries over from the first existing item found on the
                            ' same object.
                            For Each old As TItem In itensList
                                If old.obj = obj Then
                                    ti.timeWaitHackAgain = old.timeWaitHackAgain
                                    Exit For
                                End If
                            Next
                            addItemToList(ti)
                        End If

SkipPhoneObj:
                    Catch ex As Exception

                    End Try


                Next


CheckPhoneModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

            '###########################################################################
            ' BURST MODELS 
            For Each mName As String In burstModels
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        If Exists(obj) AndAlso myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In itensList
                                If Not listItem.bBurst Then Continue For


                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipBurstObj
                                End If
                            Next

                            removeModel = False

                            If Me.itensList.Count > 50 Then GoTo CheckBurstModelRemove

                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 28 _
                            AndAlso Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1 Then

                                Dim groupCreate As Boolean = True
                                ' Height above the pavement chooses the branch below. It is the
                                ' object's Z minus the Z of the next pavement position from it.
                                Dim distanceToGround As Double = obj.Position.Z - World.GetNextPositionOnPavement(obj.Position).Z
                                For Each old As TItem In itensList
                                    ' A light within 25 of an existing burst item's affectPos
                                    ' joins that item's group instead of starting its own. Only
                                    ' the first such item is joined, and Contains keeps the light
                                    ' from being listed twice.
                                    If old.bBurst AndAlso obj <> old.obj AndAlso old.affectPos.DistanceTo(obj.Position) < 25 Then
                                        groupCreate = False
                                        If Not old.groupAffectedList.Contains(obj) Then old.groupAffectedList.Add(obj)
                                        Exit For
                                    End If
                                Next

                                ' A new group starts only when the light is at most 6 above the
                                ' pavement. Any light higher than 6 goes to the roof branch
                                ' whether or not it was grouped, and a low light that was grouped
                                ' adds nothing more.
                                If groupCreate AndAlso distanceToGround <= 6.0 Then
                                    Dim ti As New TItem(obj, Nothing)
                                    ti.bBurst = True

                                    Dim dimentions As GTA.Vector3
                                    Try
                                        dimentions = obj.Model.GetDimensions()
                                    Catch : End Try

                                    ' For burst lights the icon is placed at 90% of the model's
                                    ' height.
                                    ti.iconOffset = (GTA.Vector3.RelativeTop * dimentions.Z * 0.9)
                                    ' This grounded position is what later lights are measured
                                    ' against for the 25-unit grouping.
                                    ti.affectPos = obj.Position.ToGround()
                                    ti.maxDistance = 29
                                    ti.groupAffectedList.Add(obj)
                                    For Each old As TItem In itensList
                                        If old.obj = obj Then
                                            ti.timeWaitHackAgain = old.timeWaitHackAgain
                                            Exit For
                                        End If
                                    Next
                                    addItemToList(ti)
                                ElseIf distanceToGround > 6.0 Then
                                    'Maybe its a roof !
                                    Dim createCam As Boolean = True
                                    ' A high light becomes a fake camera unless a recorded camera
                                    ' lies between 1 and 30 units away. E.g. a light 8 above the
                                    ' pavement with a camera 20 away adds nothing, but with the
                                    ' nearest camera 40 away it adds a fake camera.
                                    For Each old As Vector3 In camerasPos
                                        Dim dist As Double = old.DistanceTo(obj.Position)
                                        If dist < 30 AndAlso dist > 1 Then


                                            createCam = False
                                            Exit For

                                        End If
                                    Next

                                    If createCam Then
                                        Dim ti As New TItem(obj, Nothing)
                                        ti.bCamera = True
                                        ti.fakeCamera = True
                                        ti.iconOffsetAdd = GTA.Vector3.WorldUp * 1.5
                                        ti.maxDistance = 29
                                        addItemToList(ti)
                                        camerasPos.Add(obj.Position)
                                    End If
                                End If
                            End If
                        End If
SkipBurstObj:
                    Catch ex As Exception

                    End Try
                Next
CheckBurstModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

            ' EXPLODE MODELS --------------------------------------------
            For Each mName As String In Me.explodeModels
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        If Exists(obj) AndAlso myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In Me.itensList
                                ' Both explode and electric-shock items count as duplicates,
                                ' matching the kinds checked when grouping below.
                                If Not listItem.bExplode AndAlso Not listItem.bElectricChock Then Continue For

                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipExplodeObj
                                End If
                            Next

                            removeModel = False

                            If Me.itensList.Count > 50 Then GoTo CheckExplodeModelRemove

                            ' Phones and ticket points are taken within 22 of the camera, intact
                            ' only, and pruned beyond 23.
                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 22 AndAlso Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1 Then
                                Dim groupCreate As Boolean = True
                                ' An object within 3 of an existing explode or shock item's
                                ' affectPos joins that item's group, so neighbouring booths are
                                ' represented by one item.
                                For Each old As TItem In itensList

                                    If Not old.bExplode AndAlso Not old.bElectricChock Then Continue For
                                    If obj <> old.obj AndAlso old.affectPos.DistanceTo(obj.Position) < 3 Then
                                        groupCreate = False
                                        If Not old.groupAffectedList.Contains(obj) Then old.groupAffectedList.Add(obj)

                                        Exit For

                                    End If
                                Next

                                For Each old As TItem In itensList

                                    If Not old.bExplode AndAlso Not old.bElectricChock Then Continue For
                                    If obj <> old.obj AndAlso old.affectPos.DistanceTo(obj.Position) < 3 Then

                                        groupCreate = False
                                        If Not old.groupAffectedList.Contains(obj) Then old.groupAffectedList.Add(obj)

                                        Exit For

                                    End If
                                Next

                                If groupCreate Then
                                    Dim ti As New TItem(obj, Nothing)
                                    ti.bExplode = True
                                    Dim dimentions As GTA.Vector3
                                    Try
                                        dimentions = obj.Model.GetDimensions()
                                    Catch : End Try

                                    ti.iconOffset = (GTA.Vector3.RelativeTop * dimentions.Z * 0.9)
                                    ' The affected point sits 0.3 above the group's first object,
                                    ' and later objects are grouped by their distance to it.
                                    ti.affectPos = obj.Position + (GTA.Vector3.WorldUp * 0.3)
                                    ti.maxDistance = 23
                                    ti.groupAffectedList.Add(obj)
                                    ti.multipleOptions = True
                                    For Each old As TItem In itensList
                                        If old.obj = obj Then
                                            ti.timeWaitHackAgain = old.timeWaitHackAgain
                                            Exit For
                                        End If
                                    Next
                                    ' This sets timeToWaitToHackAgain, a different field from the
                                    ' timeWaitHackAgain copied above, so it does not undo the
                                    ' carry-over.
                                    ti.timeToWaitToHackAgain = 120000

                                    addItemToList(ti)
                                End If

                            End If
                        End If
SkipExplodeObj:
                    Catch ex As Exception
                    End Try
                Next
CheckExplodeModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

            '###########################################################################
            ' NEARBY VEHICLES
            carsAroundPlayer.Clear()
            ' carsAroundPlayer holds cars within 22 of the player, excluding the player's own
            ' vehicle, helicopters, trains, boats and bikes. They must also have more than 100
            ' health and be in the player's current room.
            For Each veh As GTA.Vehicle In World.GetVehicles(Player.Character.Position, 22)
                Try
                    If Exists(veh) AndAlso veh <> Player.Character.CurrentVehicle Then
                        If veh.Model.isHelicopter OrElse veh.Model.isTrain OrElse veh.Model.isBoat OrElse veh.Model.isBike Then Continue For
                        If veh.Health > 100 AndAlso veh.CurrentRoom = Player.Character.CurrentRoom Then
                            carsAroundPlayer.Add(veh)
                        End If
                    End If
                Catch ex As Exception
                End Try

            Next

            ' CARS #####################################################################
            Dim carsAddedToItemList As New List(Of GTA.Vehicle)
            ' TRAINS CHECK
            For Each tModel As GTA.Model In Me.trainModels
                ' Each carriage is a separate vehicle, so this loop keeps roughly one
                ' representative per train in carsAddedToItemList.
                For Each car As GTA.Vehicle In World.GetVehicles(Player.Character.Position, 50, tModel)
                    Try
                        If Exists(car) Then

                            Dim alreadyAdded As Boolean = False
                            For Each carTrain As GTA.Vehicle In carsAddedToItemList
                                ' A car is folded into a kept car when their heights differ by
                                ' less than 2 and headingDiff's result is under 10 in absolute
                                ' value. E.g. a matching carriage 1.5 lower collapses, while one 3
                                ' lower is kept separately.
                                If Exists(carTrain) AndAlso Math.Abs(carTrain.Position.Z - car.Position.Z) < 2 AndAlso _
                                  Math.Abs(SomeNativeCalls.headingDiff(carTrain.Heading, car.Heading)) < 10 Then
                                    alreadyAdded = True
                                    Exit For
                                End If
                            Next

                            If alreadyAdded Then
                            Else
                                carsAddedToItemList.Add(car)
                            End If
                            ' During a blackout every train car in range is stopped, including
                            ' carriages that were folded into another.
                            If Me.bBlackoutRunning Then car.Speed = 0
                        End If

                    Catch ex As Exception
                    End Try
                Next
            Next

            For Each car As GTA.Vehicle In carsAddedToItemList
                Try
                    If Exists(car) Then

                        For Each listItem As TItem In itensList
                            ' Any of the three train kinds marks the car as taken, though new
                            ' items are only ever created as bTrainGo with multiple options.
                            If Not listItem.bTrainGo AndAlso Not listItem.bTrainStop AndAlso Not listItem.bTrainReturn Then Continue For

                            If Exists(listItem.veh) AndAlso listItem.veh = car Then
                                GoTo SkipTrainVeh
                            End If
                        Next

                        ' Once past 50 items, the remaining trains are skipped for this scan.
                        If (Me.itensList.Count > 50) Then Exit For


                        ' A train in another room from the player gets no item, the same room rule
                        ' used for carsAroundPlayer.
                        If Exists(car) AndAlso car.CurrentRoom = Player.Character.CurrentRoom Then
                            Dim ti1 As New TItem(Nothing, car)
                            ti1.iconOffset = (GTA.Vector3.RelativeTop * 3.5)
                            ti1.maxDistance = 50
                            ti1.bTrainGo = True
                            ti1.multipleOptions = True
                            addItemToList(ti1)
                        End If

                    End If
SkipTrainVeh:
                Catch ex As Exception
                End Try

            Next
            '-----------------------------------------------
            'POP MACHINES
            For Each mName As String In Me.popMachines
                Dim m As New GTA.Model(mName)
                Dim removeModel As Boolean = True

                For Each obj As GTA.Object In World.GetAllObjects(mName)
                    Try
                        If Exists(obj) AndAlso myNative.isCoordVisible(obj.Position, 1, True) Then

                            For Each listItem As TItem In Me.itensList
                                If Not listItem.bPopMachine Then Continue For


                                If Exists(listItem.obj) AndAlso listItem.obj = obj Then
                                    GoTo SkipPopObj
                                End If
                            Next

                            removeModel = False

                            If Me.itensList.Count > 50 Then GoTo CheckPopModelRemove

                            ' Vending machines are taken within 22 of the camera, intact only, and
                            ' pruned beyond 23.
                            If Exists(obj) AndAlso obj.Position.DistanceTo(Game.CurrentCamera.Position) < 22 _
                            AndAlso (GTA.Native.Function.Call(Of Single)("GET_OBJECT_FRAGMENT_DAMAGE_HEALTH", obj, 0) = 1) Then

                                Dim electricOn As Boolean = True

                                If electricOn Then
                                    Dim ti As New TItem(obj, Nothing)
                                    ti.bPopMachine = True
                                    ti.iconOffset = (GTA.Vector3.RelativeTop * 1.5)
                                    ' The affected point is 2 units ahead along the machine's
                                    ' Direction vector.
                                    ti.affectPos = obj.Position + (obj.Direction * 2)
                                    ti.maxDistance = 23
                                    For Each old As TItem In itensList
                                        If old.obj = obj Then
                                            ti.timeWaitHackAgain = old.timeWaitHackAgain
                                            Exit For
                                        End If
                                    Next
                                    ' A 5000 cooldown, the shortest any pass sets on this field.
                                    ti.timeToWaitToHackAgain = 5000
                                    addItemToList(ti)
                                End If
                            End If
                        End If
SkipPopObj:
                    Catch ex As Exception
                    End Try
                Next
CheckPopModelRemove:
                If removeModel Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next


            '###########################################################################
            ' HELICOPTERS
            For Each carName As String In helicopters

                ' The cap is checked once per helicopter model before its vehicles are scanned, so
                ' one model's loop can add several helicopters after the count passes 50.
                If itensList.Count > 50 Then Exit For

                Dim remHeli As Boolean = True
                Dim m As New GTA.Model(carName)


                For Each veh As GTA.Vehicle In World.GetVehicles(Player.Character.Position, 75.0F, carName)

                    Try
                        ' Unlike the object passes, any helicopter with an intact petrol tank that
                        ' the player is not in keeps its model loaded, even when it is already
                        ' tracked.
                        If Exists(veh) AndAlso veh.PetrolTankHealth > 0 AndAlso veh <> Player.Character.CurrentVehicle Then
                            remHeli = False

                            For Each listItem As TItem In Me.itensList
                                If Not listItem.bHelicopter Then Continue For

                                If Exists(listItem.veh) AndAlso listItem.veh = veh Then
                                    GoTo SkipHeliVeh
                                End If
                            Next

                            Dim heliItem As New TItem(Nothing, veh)
                            heliItem.bHelicopter = True
                            heliItem.batteryRequired = 2
                            heliItem.iconOffset = GTA.Vector3.RelativeTop
                            ' The search radius is 75 while maxDistance is 77, giving the same
                            ' small margin against immediate pruning.
                            heliItem.maxDistance = 77
                            heliItem.timeToWaitToHackAgain = 15000
                            addItemToList(heliItem)
                        End If
SkipHeliVeh:
                    Catch : End Try
                Next
                If remHeli Then Native.Function.Call("MARK_MODEL_AS_NO_LONGER_NEEDED", m.Hash)
            Next

        Catch ex As Exception

        End Try


    End Sub



#End Region


End Class
