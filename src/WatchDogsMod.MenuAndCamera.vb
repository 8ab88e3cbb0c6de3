Imports System.Media
Imports NAudio.Wave
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class WatchDogsMod
    Inherits Script

    ''' <summary>
    ''' Handles one key press. The checks are separate If blocks rather than an ElseIf chain, so one
    ''' key can fire several of them. If hkCancel is pressed while both an RC car and a hack camera
    ''' exist, both are shut down in the same call.
    ''' </summary>
    Private Sub fakeKeyDown(key As Keys)
        ' Nothing at all reacts until bModOK is set, not even the menu.
        If Not bModOK Then Return
        If (key = hkUseRCCarCam) AndAlso Exists(RCCar) Then
            ' RCCamMode toggles between 0 and 1: from 1, adding one gives 2, which wraps to 0.
            ' bStartupRCCamera asks the RC camera code to set itself up again for the new mode.
            RCCamMode += 1S
            If RCCamMode > 1S Then RCCamMode = 0S
            bStartupRCCamera = True
        End If
        If (key = hkCancel) AndAlso Exists(RCCar) Then
            deactivateRCCar()
        End If
        ' While the targeted item offers several hack options, cancel leaves the camera hack
        ' running.
        If (key = hkCancel) AndAlso Exists(actualCamera) AndAlso Not (Exists(targetItem) AndAlso targetItem.multipleOptions) Then
            endCameraHack()
        End If
        If mMenu.bMenuON Then
            ' Item actions run only when mMenu.keydown returns True. Back closes the menu only
            ' when it returns False.
            If mMenu.keydown(key) Then
                '. "main"
                If mMenu.actualItem.name = "putScarf" Then
                    ' scarfMode cycles 0, 1, 2: from 2, adding one gives 3, which wraps to 0. The
                    ' new mode is saved to the INI file immediately.
                    scarfMode += 1S
                    If scarfMode > 2S Then scarfMode = 0S
                    mMenu.actualItem.descriptionAdd = getScarfModeString()
                    myNative.mainSettings.WriteINI("scarfMode", "general", scarfMode)
                ElseIf mMenu.actualItem.name = "internet" Then
                    startInternet()
                ElseIf mMenu.actualItem.name = "bHideHUD" Then
                    ' This toggle and the next two, along with hackEnabled and bRadarFX further
                    ' down, change only the in-memory flag. Nothing here writes them to the INI
                    ' file.
                    bHideHUD = Not bHideHUD
                    mMenu.actualItem.descriptionAdd = bHideHUD
                ElseIf mMenu.actualItem.name = "bPlayIdleAnim" Then
                    bPlayIdleAnim = Not bPlayIdleAnim
                    mMenu.actualItem.descriptionAdd = bPlayIdleAnim
                ElseIf mMenu.actualItem.name = "bPlayHideGunAnim" Then
                    bPlayHideGunAnim = Not bPlayHideGunAnim
                    mMenu.actualItem.descriptionAdd = bPlayHideGunAnim
                    'copfixes
                ElseIf mMenu.actualItem.name = "bIncreaseCopsAccuracy" Then
                    bIncreaseCopsAccuracy = Not bIncreaseCopsAccuracy
                    mMenu.actualItem.descriptionAdd = bIncreaseCopsAccuracy
                    ' Booleans are stored as the strings "1" and "0" under the "general" section.
                    ' The other persisted toggles use the same pattern.
                    If bIncreaseCopsAccuracy Then
                        myNative.mainSettings.WriteINI("bIncreaseCopsAccuracy", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bIncreaseCopsAccuracy", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "bInfiniteBattery" Then
                    bInfiniteBattery = Not bInfiniteBattery
                    mMenu.actualItem.descriptionAdd = bInfiniteBattery
                    If bInfiniteBattery Then
                        myNative.mainSettings.WriteINI("bInfiniteBattery", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bInfiniteBattery", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "bImproveCopsHandling" Then
                    bImproveCopsHandling = Not bImproveCopsHandling
                    mMenu.actualItem.descriptionAdd = bImproveCopsHandling
                    If bImproveCopsHandling Then
                        myNative.mainSettings.WriteINI("bImproveCopsHandling", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bImproveCopsHandling", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "bAvoidPlayerSpeech" Then
                    bAvoidPlayerSpeech = Not bAvoidPlayerSpeech
                    mMenu.actualItem.descriptionAdd = bAvoidPlayerSpeech
                    If bAvoidPlayerSpeech Then
                        myNative.mainSettings.WriteINI("bAvoidPlayerSpeech", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bAvoidPlayerSpeech", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "bAvoidCopSpawnOnFoot" Then
                    bAvoidCopSpawnOnFoot = Not bAvoidCopSpawnOnFoot
                    mMenu.actualItem.descriptionAdd = bAvoidCopSpawnOnFoot
                    ' The native receives the inverse of the flag, so random foot cops stop
                    ' spawning at once, not only after the setting is saved.
                    Native.Function.Call("SET_CREATE_RANDOM_COPS", Not bAvoidCopSpawnOnFoot)
                    If bAvoidCopSpawnOnFoot Then
                        myNative.mainSettings.WriteINI("bAvoidCopSpawnOnFoot", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bAvoidCopSpawnOnFoot", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "bControlWantedLevel" Then
                    bControlWantedLevel = Not bControlWantedLevel
                    mMenu.actualItem.descriptionAdd = bControlWantedLevel
                    If bControlWantedLevel Then
                        myNative.mainSettings.WriteINI("bControlWantedLevel", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bControlWantedLevel", "general", "0")
                    End If
                    'player damage
                ElseIf mMenu.actualItem.name = "playerDamageFXEnabled" Then
                    playerDamageFXEnabled = Not playerDamageFXEnabled
                    mMenu.actualItem.descriptionAdd = playerDamageFXEnabled
                    If playerDamageFXEnabled Then
                        myNative.mainSettings.WriteINI("playerDamageFXEnabled", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("playerDamageFXEnabled", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "damageIndicatorEnabled" Then
                    damageIndicatorEnabled = Not damageIndicatorEnabled
                    mMenu.actualItem.descriptionAdd = damageIndicatorEnabled
                    If damageIndicatorEnabled Then
                        myNative.mainSettings.WriteINI("damageIndicatorEnabled", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("damageIndicatorEnabled", "general", "0")
                    End If
                ElseIf mMenu.actualItem.name = "hackEnabled" Then
                    hackEnabled = Not hackEnabled
                    mMenu.actualItem.descriptionAdd = hackEnabled
                    ' Blips are deleted before the list is cleared. Otherwise the items would be
                    ' dropped with their map markers still showing.
                    For Each v As TItem In itensList
                        If Exists(v.aBlip) Then v.aBlip.Delete()
                    Next
                    itensList.Clear()
                ElseIf mMenu.actualItem.name = "bRadarFX" Then
                    bRadarFX = Not bRadarFX
                    mMenu.actualItem.descriptionAdd = bRadarFX

                    '. hidden
                ElseIf mMenu.actualItem.name = "close" Then
                    mMenu.Hide()
                ElseIf mMenu.actualItem.name = "bPlayerCamActive" Then
                    bPlayerCamActive = Not bPlayerCamActive
                    If bPlayerCamActive Then
                        myNative.mainSettings.WriteINI("bPlayerCamActive", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bPlayerCamActive", "general", "0")
                        ' Turning the custom camera off also restores the "move_player" movement
                        ' anim group.
                        Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
                    End If
                    mMenu.actualItem.descriptionAdd = bPlayerCamActive
                    ' The camera is deactivated in both directions. When it is switched on,
                    ' deactivateCam has set bStartUptCamera, so playerCamTick attaches it afresh
                    ' on its next pass.
                    deactivateCam()
                ElseIf mMenu.actualItem.name = "bModOn" Then
                    bModOn = Not bModOn

                    If bModOn Then
                        myNative.mainSettings.WriteINI("bModOn", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bModOn", "general", "0")
                    End If
                    mMenu.actualItem.descriptionAdd = bModOn

                    For Each v As TItem In itensList
                        If Exists(v.aBlip) Then v.aBlip.Delete()
                    Next

                    ' The movement anim group is reset whichever way bModOn was toggled.
                    Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")

                    itensList.Clear()

                End If

            ElseIf key = Keys.Back Then
                mMenu.Hide()
            End If
        End If
        ' Cycles the active option within one group, and the first flag found set decides the
        ' step. ATM: Explode, FreeMoney, Electrocute, back to Explode. Train: Go, Stop, Return.
        ' Car: Alarm, Lock, UnLock, RC. Explode swaps with ElectricChock. Each step clears the
        ' other flags of its group, so one stays on. If no flag is set, nothing changes.
        If (key = hkSwitchHackOptions) AndAlso Exists(targetItem) AndAlso targetItem.multipleOptions Then
            If targetItem.bATMExplode Then
                targetItem.bATMExplode = False
                targetItem.bATMFreeMoney = True
                targetItem.bATMElectrocute = False
            ElseIf targetItem.bATMFreeMoney Then
                targetItem.bATMExplode = False
                targetItem.bATMFreeMoney = False
                targetItem.bATMElectrocute = True
            ElseIf targetItem.bATMElectrocute Then
                targetItem.bATMExplode = True
                targetItem.bATMFreeMoney = False
                targetItem.bATMElectrocute = False
            ElseIf targetItem.bTrainGo Then
                targetItem.bTrainGo = False
                targetItem.bTrainStop = True
                targetItem.bTrainReturn = False
            ElseIf targetItem.bTrainStop Then
                targetItem.bTrainGo = False
                targetItem.bTrainStop = False
                targetItem.bTrainReturn = True
            ElseIf targetItem.bTrainReturn Then
                targetItem.bTrainGo = True
                targetItem.bTrainStop = False
                targetItem.bTrainReturn = False
            ElseIf targetItem.bAlarm Then
                targetItem.bAlarm = False
                targetItem.bCarLock = True
                targetItem.bCarUnLock = False
                targetItem.bCarRC = False
            ElseIf targetItem.bCarLock Then
                targetItem.bAlarm = False
                targetItem.bCarLock = False
                targetItem.bCarUnLock = True
                targetItem.bCarRC = False
            ElseIf targetItem.bCarUnLock Then
                targetItem.bAlarm = False
                targetItem.bCarLock = False
                targetItem.bCarUnLock = False
                targetItem.bCarRC = True
            ElseIf targetItem.bCarRC Then
                targetItem.bAlarm = True
                targetItem.bCarLock = False
                targetItem.bCarUnLock = False
                targetItem.bCarRC = False
            ElseIf targetItem.bExplode Then
                targetItem.bElectricChock = True
                targetItem.bExplode = False
            ElseIf targetItem.bElectricChock Then
                targetItem.bElectricChock = False
                targetItem.bExplode = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs only from playerCamTick, so the camera settings can be tuned only while the custom
    ''' camera path is live. A held arrow key changes the value on every call, and Left wins when
    ''' both arrows are down.
    ''' </summary>
    Private Sub menuSubTick()
        If mMenu.bMenuON Then
            Dim bLeft As Boolean = isKeyPressed(Keys.Left)
            Dim bRight As Boolean = Not bLeft AndAlso isKeyPressed(Keys.Right)
            If bLeft OrElse bRight Then
                If mMenu.actualItem.name = "camFOV" Then
                    If bLeft Then
                        ' camFOV is floored at 0 and has no upper bound. The other three values
                        ' below are not bounded at all.
                        camFOV -= 0.5
                        If camFOV < 0 Then camFOV = 0
                    ElseIf bRight Then
                        camFOV += 0.5
                    End If
                    mMenu.actualItem.descriptionAdd = camFOV
                    myNative.mainSettings.WriteINI("camFOV", "general", camFOV)
                    msg("New Camera FOV: " & camFOV, 2000)
                    ' The FOV is pushed to the live camera here. The other settings take effect
                    ' because playerCamTick reads them on every pass.
                    setCamFOV()
                ElseIf mMenu.actualItem.name = "camRightSideOffset" Then
                    If bLeft Then
                        camRightSideOffset -= 0.1
                    ElseIf bRight Then
                        camRightSideOffset += 0.1
                    End If
                    mMenu.actualItem.descriptionAdd = camRightSideOffset
                    myNative.mainSettings.WriteINI("camRightSideOffset", "general", camRightSideOffset)
                    msg("New Camera Right side offset: " & camRightSideOffset, 2000)
                ElseIf mMenu.actualItem.name = "camAddHeight" Then
                    If bLeft Then
                        camAddHeight -= 0.025
                    ElseIf bRight Then
                        camAddHeight += 0.025
                    End If
                    mMenu.actualItem.descriptionAdd = camAddHeight
                    myNative.mainSettings.WriteINI("camAddHeight", "general", camAddHeight)
                    msg("New Camera additional height: " & camAddHeight, 2000)
                ElseIf mMenu.actualItem.name = "camDistMultiplier" Then
                    If bLeft Then
                        camDistMultiplier -= 0.01
                    ElseIf bRight Then
                        camDistMultiplier += 0.01
                    End If
                    mMenu.actualItem.descriptionAdd = camDistMultiplier
                    myNative.mainSettings.WriteINI("camDistMultiplier", "general", camDistMultiplier)
                    msg("New Camera distance multiplier: " & camDistMultiplier, 2000)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps camAux, a camera attached to the player's ped, placed behind and beside the player.
    ''' The checks run in a fixed order: RC camera, death or sniper aim, then disabled or hack
    ''' camera. The first tick only creates the camera, later ticks attach and steer it, and it is
    ''' dropped whenever the player is not on foot and in control.
    ''' </summary>
    Private Sub playerCamTick()
        If RCCamMode > 0 AndAlso Exists(RCCar) Then Return 'there is a rc car, so don't create another camera

        ' The game's own camera takes over while dead or while aiming a sniper rifle.
        If bDead OrElse (playerWithSniper AndAlso bAiming) Then
            deactivateCam()
            Return
        End If

        ' The hack camera (actualCamera) has priority. This early return also skips menuSubTick.
        If Not bPlayerCamActive OrElse Exists(actualCamera) Then Return

        menuSubTick()

        ' Creation and activation happen on different ticks. bStartUptCamera makes the next pass
        ' run the attach block.
        If Not Exists(camAux) Then
            camAux = New Camera()
            setCamFOV()
            bStartUptCamera = True
            Return
        End If

        ' Health of exactly 0 still passes. Being in a vehicle or out of control deactivates the
        ' camera.
        If bPlayerInControl AndAlso playerHealth >= 0 AndAlso Not Exists(playerVehicle) Then
            Dim bUseCamDist As Boolean = (bAiming OrElse bShooting) AndAlso Not pedUnarmed(Player.Character)
            '. slow down camera change when jumping on foot
            Dim append As Double = Player.Character.Velocity.Length()
            ' Speed only starts to count above 2. For example, velocity 10 gives 10 × 0.2 = 2,
            ' while velocity 20 gives 4, capped to 3. speedDist then moves 5% of the way toward
            ' that value each tick.
            If append > 2 Then
                append *= 0.2
                If append > 3 Then append = 3
            Else
                append = 0
            End If
            speedDist += (append - speedDist) * 0.05
            Dim spDist = speedDist

            Dim gameCam As Camera = myNative.game_camera()

            ' (spDist × 100 / 2) × 0.02 equals spDist, so the side offset is camRightSideOffset ×
            ' (1 − spDist). With an offset of 10, spDist 0.5 gives 5. spDist 3 gives −20, which
            ' the sign check below clamps to 0.
            Dim rightSideOffsetSpeedCalc As Double = (camRightSideOffset * (1 - (((spDist * 100 / 2) * 0.02))))

            ' The game camera distance is capped at 2.2 and scaled by 0.98. For example, 3.0
            ' becomes 2.2 and then 2.156. The floor below keeps it at 0.5 or more.
            Dim distGameCam As Double = gameCam.Position.DistanceTo(Player.Character.Position)
            Dim maxDist As Double = 2.2
            If distGameCam > maxDist Then distGameCam = maxDist
            Dim newDist As Double = distGameCam * 0.98

            Dim camNewAddDirection As Vector3 = Vector3.Zero
            If newDist < 0.5 Then newDist = 0.5

            Dim addxPerc As Double
            ' When pitched down, addxPerc = −pitch / 85; for example, a pitch of −42.5 gives 0.5.
            ' It is smoothed 50% per tick, and the camera is shifted horizontally along its view
            ' by 3 × that amount, smoothed again. At zero or upward pitch the shift resets to
            ' zero.
            If camAux.Rotation.X < 0 Then
                addxPerc = camAux.Rotation.X * -100 / 85 * 0.01
                camXPercChange += (addxPerc - camXPercChange) * 0.5
                addxPerc = camXPercChange
                camNewAddDirection = Vector3.Normalize(camAux.Direction)
                camNewAddDirection.Z = 0
                camNewAddDirection *= (addxPerc * 3)
                camAddDirection += (camNewAddDirection - camAddDirection) * 0.5
                camNewAddDirection = camAddDirection
            Else
                camXPercChange = 0
                camAddDirection = Vector3.Zero
            End If

            ' Speed may shrink the side offset toward zero but never flip it to the other side.
            If camRightSideOffset < 0 Then
                If rightSideOffsetSpeedCalc > 0 Then rightSideOffsetSpeedCalc = 0
            Else
                If rightSideOffsetSpeedCalc < 0 Then rightSideOffsetSpeedCalc = 0
            End If
            ' The heading is the game camera's heading plus the side offset plus a fixed 2.5. The
            ' vertical part of the direction is taken from the game camera.
            Dim newCalcHeading As Double = (Helper.DirectionToHeading(gameCam.Direction) + rightSideOffsetSpeedCalc + 2.5)
            Dim newDir As Vector3 = Helper.HeadingToDirection(CSng(newCalcHeading))
            newDir.Z = gameCam.Direction.Z

            ' The offset points away from the view direction, with length newDist ×
            ' camDistMultiplier + spDist × 0.3. For example, 2.156 × 1 + 1 × 0.3 = 2.456. Height
            ' and the pitch shift are added after that.
            Dim newPos As Vector3 = newDir * (newDist * camDistMultiplier + spDist * 0.3) * -1
            newPos.Z += camAddHeight
            newPos += camNewAddDirection

            If bStopTrainCrawlAnim Then newPos.Z -= 1
            ' While aiming or shooting an armed weapon, the offset above is replaced. It becomes
            ' the direction from the player toward the game camera at camDist, which moves 10% per
            ' tick. The result is smoothed 25%, and camDirAux follows the game camera direction
            ' 90% per tick. Height, side offset and pitch shift are ignored in this mode.
            If bUseCamDist Then
                camDist += (newDist - camDist) * 0.1
                newDist = camDist
                newPos = (Vector3.Normalize(gameCam.Position - Player.Character.Position) * newDist)
                camDir += (newPos - camDir) * 0.25
                newPos = camDir
                camDirAux += (gameCam.Direction - camDirAux) * 0.9
            End If
            ' The attach block runs when it is flagged or when something else has deactivated
            ' camAux. It also seeds speedDist and the aim smoothing state, so the camera does not
            ' glide in from stale values.
            If bStartUptCamera OrElse Not camAux.isActive Then
                bStartUptCamera = False

                speedDist = Player.Character.Velocity.Length() * 0.15

                ' The camera is detached before it is attached to the ped again.
                [Function].Call("unATTACH_CAM", camAux)
                Dim newRot As Vector3 = gameCam.Rotation

                ' Pitch is clamped to ±76 only on this start path. The per-tick path below clamps
                ' only the downward side.
                If newRot.X < -76 Then
                    newRot.X = -76
                ElseIf newRot.X > 76 Then
                    newRot.X = 76
                End If

                camAux.Rotation = newRot
                If bUseCamDist Then
                    camDist = distGameCam
                    newPos = (Vector3.Normalize(gameCam.Position - Player.Character.Position) * camDist)
                    camDir = newPos
                    camDirAux = gameCam.Direction
                End If
                [Function].Call("ATTACH_CAM_TO_ped", camAux, Player.Character)
                [Function].Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, 0) 'false -> offset is in the world   1-> it is relative to the ped
                [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, newPos.X, newPos.Y, newPos.Z)
                camAux.Activate()
            End If


            ' The offset is written on every tick, so it follows newPos continuously.
            [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, newPos.X, newPos.Y, newPos.Z)
            If bUseCamDist Then
                camAux.Direction = camDirAux
            Else

                Dim newRot As Vector3 = gameCam.Rotation
                If newRot.X < -76 Then newRot.X = -76
                If Not (bAiming OrElse bShooting OrElse Not Exists(RCCar)) Then newRot = Helper.DirectionToRotation(Vector3.Normalize(RCCar.Position + (Vector3.WorldUp * 0.2) - camAux.Position), 0)
                camAux.Rotation = newRot
            End If

        Else
            deactivateCam()
        End If

    End Sub

    Private Sub setCamFOV()
        ' Does nothing before camAux has been created. Creation calls this itself, so the stored
        ' FOV still applies.
        If Exists(camAux) Then camAux.FOV = camFOV
    End Sub

    Private Sub deactivateCam()
        If Exists(camAux) AndAlso camAux.isActive Then
            camAux.Deactivate()
        End If
        ' The flag is set even if the camera was already inactive. That guarantees a fresh attach
        ' and re-seeding the next time playerCamTick gets past its checks.
        bStartUptCamera = True
    End Sub

    Private Sub showMenu()
        mMenu.Show()
    End Sub


End Class
