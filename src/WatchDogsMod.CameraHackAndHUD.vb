' Draws the camera-hack view and the mod's on-screen HUD, and handles the mod's console commands.
' cameraHackTick runs per tick while a camera is being viewed. It hides the game HUD, draws a
' frame, holds the player in a frozen hack pose and turns mouse movement into clamped camera
' rotation. It also sets bDrawCameraCrosshair, which radarGE and GraphicsEventHandler read to hide
' the radar effect and the weapon, health and wanted HUD. GraphicsEventHandler is the single draw
' entry point: it calls the smaller *GE painters in a fixed order, so each later layer lands on
' top of the earlier ones.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.Runtime

Partial Public Class WatchDogsMod
    Inherits Script

    'VARIABLES------------------------------------------------------------------------------------------------------------------------------------------
    'CAMERAHACK
    'HACKLINK
    'CAMERA

    'MODOK
    '------------------------------------------------------------------------------------------------------------------------------------------
    'GLOBAL:

    'MODON

    'VARIAVEIS PLAYERHEALTHOVERRIDE
    'ANY.SCREEN BLOOD

    'VARIAVEIS GE
    'ANY.BOTH G/MENU
    'ANY.WANTED
    'ANY.HACKLINK
    'CAMERAHACK


    'ANY.WEAPONMENU

    'ANY.WANTED

    'ANY.WANTED

    'ANY.WEAPONMENU

    'SHARED

    'DELEGATES

    'HISTORY

    'ANY.WEAPONMENU

    Private Sub cameraHackTick()
        ' The auxiliary camera is created lazily, only when the current target is a camera, and is
        ' reused on later ticks; FOV 50 is set only at creation.
        If Exists(targetItem) Then
            If targetItem.bCamera Then
                If Not Exists(camAux) Then
                    camAux = New GTA.Camera()
                    If Exists(camAux) Then camAux.FOV = 50.0
                End If
            End If
        End If

        ' Everything below needs a live actualCamera; without one, the crosshair flag is cleared
        ' at the end so the normal HUD comes back.
        If Exists(actualCamera) Then
            ' These natives only act on the current frame, so they must be called on every tick
            ' the camera view is up.
            [Function].Call("HIDE_HELP_TEXT_THIS_FRAME")
            [Function].Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
            ' drawRect takes centre x, y, width and height as screen fractions. The lines at y 0.1
            ' and 0.9 are 0.87 wide, so they run from 0.065 to 0.935 and meet the side lines at x
            ' 0.065 and 0.935, which are 0.8 tall (0.1 to 0.9).
            SomeNativeCalls.drawRect(0.5, 0.1, 0.87, 0.002, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.5, 0.9, 0.87, 0.002, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.065, 0.5, 0.002, 0.8, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.935, 0.5, 0.002, 0.8, Color.FromArgb(100, 255, 255, 255))

            ' Short ticks at the middle of each edge reach from the frame out to the screen
            ' border, e.g. centre 0.05 with height 0.1 spans 0 to 0.1.
            SomeNativeCalls.drawRect(0.5, 0.05, 0.002, 0.1, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.5, 0.95, 0.002, 0.1, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.026, 0.5, 0.08, 0.002, Color.FromArgb(100, 255, 255, 255))
            SomeNativeCalls.drawRect(0.974, 0.5, 0.08, 0.002, Color.FromArgb(100, 255, 255, 255))

            ' Forces the weapon back to lastPlayerWeapon each tick, so the player cannot switch
            ' weapons while looking through the camera.
            If Not Player.Character.Weapons.Current = lastPlayerWeapon Then
                Player.Character.Weapons(lastPlayerWeapon).Select()
            End If

            If Not texBackgroundCam = Nothing Then

                ' Forty copies at alpha 10, each 0.01 larger than the last (width 1.01 to 1.40,
                ' height 1.21 to 1.60), are stacked to build up the overlay's opacity.
                For index As Short = 1 To 40
                    [Function].Call("DRAW_SPRITE", texBackgroundCam, 0.5, 0.5, 1.0 + index * 0.01, 1.2 + index * 0.01, 0.0, 255, 255, 255, 10)
                Next
            End If

            ' The hack pose is only held while the player is not sprinting, aiming or shooting;
            ' any of those interrupts it.
            If bPlayerSprinting = False AndAlso bAiming = False AndAlso bShooting = False Then
                If Not Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                    bHackIn = True
                    myNative.securePlayAnim(Nothing, animSetMain, "hack", 8.0, AnimationFlags.Unknown05 Or AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                Else
                    ' Past 40% of the clip, the speed is set near zero and the time pinned at 0.4,
                    ' freezing the pose mid-animation for as long as the view lasts.
                    If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "hack") > 0.4 Then
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "hack", 0.0001)
                        myNative.setAnimPercent(Nothing, animSetMain.Name, "hack", 0.4)
                    End If
                End If
            Else
                If Player.Character.Animation.isPlaying(animSetMain, "hack") Then
                    ' Playing an empty clip name from the set with blend 8.0 breaks out of the
                    ' hack pose. The prop phone is then detached, moved within 10 units of the
                    ' world origin and released.
                    Player.Character.Animation.Play(animSetMain, String.Empty, 8.0, AnimationFlags.Unknown09 Or AnimationFlags.Unknown11)
                    If Exists(witnessPhone) Then
                        witnessPhone.Detach()
                        witnessPhone.Position = Vector3.Zero.Around(10.0F)
                        myNative.NoLongerNeededSafely(witnessPhone)
                    End If
                End If
            End If

            ' Mouse look applies only while camAux is the active camera.
            If Exists(camAux) AndAlso camAux.isActive Then
                ' Mouse pixel deltas are scaled by -0.1 degrees. For example, 20 pixels to the
                ' right gives yaw -2 and 10 pixels down gives pitch -1.
                camRotation.Z += SomeNativeCalls.getMouseMovementPixel(True).X * -0.1
                camRotation.X += SomeNativeCalls.getMouseMovementPixel(True).Y * -0.1

                ' Pitch is held between -42 and 75 degrees.
                If camRotation.X > 75 Then
                    camRotation.X = 75
                ElseIf camRotation.X < -42 Then
                    camRotation.X = -42
                End If

                ' Yaw is limited to ±80 degrees unless fakeCamera is set, in which case it turns
                ' freely.
                If fakeCamera = False Then
                    If camRotation.Z > 80 Then
                        camRotation.Z = 80
                    ElseIf camRotation.Z < -80 Then
                        camRotation.Z = -80
                    End If
                End If

                ' camRotation is an accumulated offset, so the camera always turns relative to the
                ' rotation it started with.
                camAux.Rotation = inititalCamRotation + camRotation

                ' The other HUD painters read this flag to know the camera view is on screen.
                bDrawCameraCrosshair = True
            Else
                bDrawCameraCrosshair = False
            End If
        Else
            bDrawCameraCrosshair = False
        End If
    End Sub

    ''' <summary>
    ''' Console commands are ignored until bModOK is set.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        If Not bModOK Then Exit Sub

        If e.Command = "?" Then
            Game.Console.Print("wd - Show Watch Dogs menu")
        End If

        If e.Command = "wd" Then
            showMenu()
        End If

        ' All nine pickups spawn at the same spot 3 units in front of the player, each with 100
        ' ammo.
        If e.Command = "gunz" Then
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.Rifle_AK47, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.Rifle_M4, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.Handgun_Glock, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.Handgun_DesertEagle, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.SMG_Uzi, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.SMG_MP5, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.Heavy_RocketLauncher, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.SniperRifle_Basic, 100)
            Pickup.CreateWeaponPickup(Player.Character.Position + Player.Character.Direction * 3.0F, Weapon.SniperRifle_M40A1, 100)
        End If


    End Sub

    ''' <summary>
    ''' Draws a broken, flickering line between two screen points by walking it in random steps.
    ''' </summary>
    Private Sub drawLineFX(ByVal g As GTA.Graphics, ByVal pos As Vector2, ByVal posFin As Vector2, Optional ByVal width As Short = 2)
        ' Points are copied into Vector3 with Z left at 0, so Normalize and DistanceTo act as 2D
        ' operations.
        Dim p0 As Vector3
        Dim p1 As Vector3
        p0.X = pos.X
        p0.Y = pos.Y
        p1.X = posFin.X
        p1.Y = posFin.Y
        Dim dir = Vector3.Normalize(p1 - p0)
        Dim distance As Double = p0.DistanceTo(p1)
        ' Lines are capped at 500 pixels, e.g. a 700-pixel request ends 500 pixels along the same
        ' direction.
        If distance > 500 Then
            distance = 500
            p1 = p0 + dir * CSng(distance)
        End If
        ' Each step is a random 0–10 pixels and is drawn with 25% chance, so about a quarter of
        ' the length shows and the pattern changes each frame. Equal end points give distance 0,
        ' so nothing is drawn.
        Dim size = 10.0
        While distance > 0
            Dim randSize = TRandom.NextDouble * size
            If TRandom.NextDouble() < 0.25 Then
                g.DrawLine(p0.X, p0.Y, p0.X + dir.X * randSize, p0.Y + dir.Y * randSize, width, Color.FromArgb(150, 255, 255, 255))
            End If
            p0 += dir * CSng(randSize)
            distance -= randSize
        End While
    End Sub

    Private Sub waypointGE(ByVal g As GTA.Graphics)
        ' The marker and distance text use 2D positions computed elsewhere; this only draws them.
        If hide3dPosHUDItens OrElse Not wayPointVisible Then Exit Sub

        g.DrawSprite(texWaypoint, wayPoint2dPos.X, wayPoint2dPos.Y, 132, 20, 0.0)
        g.DrawText(wayPointDist, wayPointText2dPos.X, wayPointText2dPos.Y, wayPointFont)

    End Sub

    Private Sub radarGE(ByVal g As GTA.Graphics)
        ' Skipped while the weapon wheel or camera view is up, so it does not darken over them.
        If Not bRadarFX OrElse bShowWeaponWheel OrElse bDrawCameraCrosshair Then Exit Sub
        g.DrawRectangle(myNative.radarPos.X, myNative.radarPos.Y, myNative.radarSize.X, myNative.radarSize.Y, Color.FromArgb(75, 0, 0, 0))
        ' Ten rectangles of thickness 1 to 10 at alpha 25 overlap at each of four edge positions,
        ' so the shade builds up across each band. RadarFXtmp* values come from elsewhere.
        For index As Short = 1 To 10 Step 1
            g.DrawRectangle(myNative.radarPos.X, RadarFXtmpY, myNative.radarSize.X, index, Color.FromArgb(25, 0, 0, 0))
            g.DrawRectangle(myNative.radarPos.X, RadarFXtmpY2, myNative.radarSize.X, index, Color.FromArgb(25, 0, 0, 0))
            g.DrawRectangle(RadarFXtmpX, myNative.radarPos.Y, index, myNative.radarSize.Y + RadarFXtmpExtraSize, Color.FromArgb(25, 0, 0, 0))
            g.DrawRectangle(RadarFXtmpX2, myNative.radarPos.Y, index, myNative.radarSize.Y + RadarFXtmpExtraSize, Color.FromArgb(25, 0, 0, 0))
        Next
    End Sub

    Private Sub playerDamageGE(ByVal g As GTA.Graphics)
        ' Each blood sprite is stretched over the whole screen. Any exception silently ends this
        ' frame's drawing of them.
        Try
            For Each it As TBloodFX In bloodFX
                g.DrawSprite(it.t, screenCenter.X, screenCenter.Y, screenSize.X, screenSize.Y, 0.0)
            Next
        Catch

        End Try
    End Sub

    Private Sub damageIndicatorGE(ByVal g As GTA.Graphics)
        If damageIndicatorCount > 0 Then
            ' Intensity comes from redrawing the same sprite, capped at 10 copies; e.g. a count of
            ' 25 draws 10. Both sizes use the height coefficient, so the aspect ratio holds at any
            ' resolution.
            Dim copies As Short = damageIndicatorCount
            If copies > 10 Then copies = 10
            For index As Short = 1 To copies
                g.DrawSprite(texDamageIndicator, damageIndicatorPos.X, damageIndicatorPos.Y, 300 * myNative.getHeightCoef, 150 * myNative.getHeightCoef, damageIndicatorRot)
            Next
        End If
    End Sub

    Private Sub wantedStarsGE(ByVal g As GTA.Graphics)
        ' A step of exactly -10.0 marks the wanted display as hidden.
        If Not wantedStarsEffectStep = -10.0 Then

            g.DrawSprite(texWantedBackground, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0, Color.Black)

            Dim colorStars As Color = Color.White
            Dim colorLine As Color = Color.FromArgb(200, 255, 255, 255)
            Dim tex As Texture = texPreWantedStar

            ' During a scan, the pre-wanted stars and line switch to a yellow-green tint and the
            ' scan star texture.
            If scanInProgress Then
                colorStars = Color.FromArgb(255, 194, 204, 53)
                colorLine = Color.FromArgb(200, 194, 204, 53)
                tex = texScanWantedStar
            End If

            ' With a real wanted level, the points are red and the wanted icon shows. Otherwise
            ' the icon is chosen in priority order: scan, then a witness call in progress, then
            ' the default.
            If wantedLevel > 0 Then

                g.DrawSprite(texWantedPoints, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0, Color.Red)
                g.DrawSprite(texWantedIconWanted, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0)

            Else

                g.DrawSprite(texWantedPoints, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0, colorStars)
                If scanInProgress Then
                    g.DrawSprite(texWantedIconScan, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0)
                ElseIf witnessCallProgress > 0.0 Then
                    g.DrawSprite(texWantedIconWitness, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0)
                Else
                    g.DrawSprite(texWantedIconCtOS, wantedStarsPos2d.X, wantedStarsPos2d.Y, wantedStarsBackGSize.X, wantedStarsBackGSize.Y, 0.0)
                End If
            End If

            ' tmpLvl is only used in the wanted branch below. There it is the wanted level capped
            ' at 5.
            Dim tmpLvl As Short = wantedLevel
            If wantedLevel <= 0 Then
                tmpLvl = Math.Floor(preWantedLevel)
                If tmpLvl < 1 Then tmpLvl = 1
            End If
            If tmpLvl > 5 Then tmpLvl = 5

            'StarBack
            If wantedLevel > 0 Then

                ' Stars sit 1.1 icon widths apart at i = -1 to level-2. For level 3, that is i =
                ' -1, 0 and 1, and the red line runs from -1 icon width to the last star.
                g.DrawLine(wantedStarsPos2d.X + wantedStarsIconSize.X * -1.0F, wantedStarsPos2d.Y, wantedStarsPos2d.X + wantedStarsIconSize.X * (tmpLvl - 2) * 1.1, wantedStarsPos2d.Y, 6, Color.FromArgb(200, 209, 54, 52))

                For i As Short = -1 To tmpLvl - 2
                    g.DrawSprite(texWantedStarBack, wantedStarsPos2d.X + wantedStarsIconSize.X * i * 1.1, wantedStarsPos2d.Y, wantedStarsIconSize.X, wantedStarsIconSize.Y, 0.0)
                    If wantedStarsEffectStep > 0 Then
                        ' Star brightness comes from repeated draws: step 10 gives a limit of 3,
                        ' so three copies.
                        For k As Short = 1 To wantedStarsEffectStep * 0.3
                            g.DrawSprite(texWantedStar, wantedStarsPos2d.X + wantedStarsIconSize.X * i * 1.1, wantedStarsPos2d.Y, wantedStarsIconSize.X, wantedStarsIconSize.Y, 0.0)
                        Next
                    End If
                Next

            Else

                ' The pre-wanted level is kept fractional and clamped to 1..5, so the line's end
                ' point grows smoothly between stars.
                Dim actualWanted As Double = preWantedLevel
                If actualWanted < 1 Then
                    actualWanted = 1
                ElseIf actualWanted > 5 Then
                    actualWanted = 5
                End If
                g.DrawLine(wantedStarsPos2d.X + wantedStarsIconSize.X * -1.2, wantedStarsPos2d.Y, wantedStarsPos2d.X + wantedStarsIconSize.X * (actualWanted - 2) * 1.1, wantedStarsPos2d.Y, 6, colorLine)

                ' The Double limit is rounded to Short, e.g. 2.7 gives 0.7, rounded to 1, so stars
                ' at i = -1, 0 and 1.
                For i As Short = -1 To actualWanted - 2
                    If wantedStarsEffectStep > 0 Then
                        For k As Short = 1 To wantedStarsEffectStep * 0.4
                            g.DrawSprite(tex, wantedStarsPos2d.X + wantedStarsIconSize.X * i * 1.1, wantedStarsPos2d.Y, wantedStarsIconSize.X, wantedStarsIconSize.Y, 0.0)
                        Next
                    End If
                Next

                If scanInProgress Then
                    ' The scan percentage sits to the left of the stars, in a 100×20 box.
                    g.DrawText(searchAreaPercent & "%", New RectangleF(wantedStarsPos2d.X - wantedStarsIconSize.X * 2.8, wantedStarsPos2d.Y - wantedStarsIconSize.Y * 0.2, 100, 20), TextAlignment.Left, Color.Black, scanFont)
                End If
            End If
        End If
    End Sub

    Private Sub playerHealthGE(ByVal g As GTA.Graphics)
        ' playerHealth is read as a percentage and capped at 1.0, e.g. 50 fills half the radar
        ' width.
        Dim healthFraction As Double = playerHealth * 0.01
        If healthFraction > 1.0 Then healthFraction = 1.0

        Dim pos As Vector2
        ' The bar starts half a radar width left of radarPos and sits just below the radar, at
        ' 0.535 of its height.
        pos.X = myNative.radarPos.X - myNative.radarSize.X * 0.5
        pos.Y = myNative.radarPos.Y + myNative.radarSize.Y * 0.535

        ' Five lines of widths 1, 3, 5, 7 and 9 at alpha 100 overlap, so the bar is darkest along
        ' its centre.
        For index As Short = 1 To 10 Step 2
            g.DrawLine(pos.X, pos.Y, pos.X + myNative.radarSize.X * healthFraction, pos.Y, index, Color.FromArgb(100, 150, 25, 25))
        Next

    End Sub

    Private Sub weaponHUDGE(ByVal g As GTA.Graphics)
        g.DrawSprite(texWeaponBackG, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0)
        ' Battery bars are floored, e.g. 2.9 shows two bars. At zero or below, the backing turns
        ' red.
        Dim batteryVisibleAmount As Short = Math.Floor(batteryAmount)

        'red if 0 battery
        If batteryVisibleAmount <= 0 Then
            g.DrawSprite(texBatteryBack, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0, Color.Red)
        Else
            g.DrawSprite(texBatteryBack, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0)
        End If
        'bars
        If batteryVisibleAmount >= 1 Then
            g.DrawSprite(texBatteryC1, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0)
        End If
        If batteryVisibleAmount >= 2 Then
            g.DrawSprite(texBatteryC2, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0)
        End If
        If batteryVisibleAmount >= 3 Then
            g.DrawSprite(texBatteryC3, weaponHUDPos.X, weaponHUDPos.Y, weaponHUDSize.X, weaponHUDSize.Y, 0.0)
        End If
        'weapon image
        If Exists(actualWeaponSlot) AndAlso actualWeaponSlot.weaponIndex > -1 Then
            ' Weapons with no ammo get a narrower black backing. Others get a wider one, shifted
            ' right, to make room for the count text.
            If actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoType = WatchDogsMod.ammoType.none Then
                g.DrawRectangle(weaponHUDGunPos.X, weaponHUDGunPos.Y, weaponHUDGunSize.X * 1.15, weaponHUDGunSize.Y, Color.Black)
            Else
                g.DrawRectangle(weaponHUDGunPos.X + weaponHUDGunSize.X * 0.4, weaponHUDGunPos.Y, weaponHUDGunSize.X * 2.0F, weaponHUDGunSize.Y, Color.Black)
            End If
            g.DrawSprite(actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).texImage, weaponHUDGunPos.X, weaponHUDGunPos.Y, weaponHUDGunSize.X, weaponHUDGunSize.Y, 0.0)

            ' Bullet weapons show clip and reserve, where reserve is total minus clip, e.g. 90 and
            ' 30 gives "30 | 60". Unit weapons show only the total, and none shows no text.
            If actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoType = WatchDogsMod.ammoType.bullets Then
                g.DrawText(
                    actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoClip & " | " & (actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoTotal - actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoClip), weaponHUDGunPos.X + weaponHUDGunSize.X * 0.55, weaponHUDGunPos.Y - weaponHUDGunSize.Y * 0.15, weaponHUDFont)
            ElseIf actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoType = WatchDogsMod.ammoType.units Then
                g.DrawText(CStr(actualWeaponSlot.weapons(actualWeaponSlot.weaponIndex).ammoTotal), weaponHUDGunPos.X + weaponHUDGunSize.X * 0.55, weaponHUDGunPos.Y - weaponHUDGunSize.Y * 0.15, weaponHUDFont)
            End If

        End If


    End Sub

    Private Sub enemyGE(ByVal g As GTA.Graphics)
        ' Only entries flagged drawIcon are drawn, each at its precomputed screen position, scaled
        ' separately by width and height.
        For index = enemyList.Count - 1 To 0 Step -1
            If enemyList(index).drawIcon Then
                g.DrawSprite(texEnemy, enemyList(index).pos2d.X, enemyList(index).pos2d.Y, 115.0 * myNative.getWidthCoef, 30.0 * myNative.getHeightCoef, 0.0)
            End If
        Next
    End Sub

    Private Sub RCGE(ByVal g As GTA.Graphics)
        If bDrawRCSignal = False Then Exit Sub
        ' Drawn at fixed pixel coordinates, with no resolution scaling.
        g.DrawRectangle(170.0F, 85.0F, 250.0F, 50.0F, Color.FromArgb(100, 0, 0, 0))
        g.DrawText(RCSignal, 65.0F, 70.0F, scanFont)
    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        ' The blackout shade is drawn first and whatever the mod state. It is 2.1 times the
        ' resolution so it covers the screen, with alpha taken directly from blackOutDarkness.
        If blackOutDarkness > 0 Then
            e.Graphics.DrawRectangle(0.0F, 0.0F, Game.Resolution.Width * 2.1, Game.Resolution.Height * 2.1, Color.FromArgb(blackOutDarkness, 0, 0, 0))
        End If

        ' The mod HUD is drawn only when the mod is on, the HUD is not hidden, the player is valid
        ' and alive, and the phone is not on screen.
        If bModOn AndAlso Not bHideHUD AndAlso bPlayerOk AndAlso Not bDead AndAlso Not bGamePhoneOnScreen Then
            ' An exception in any layer drops the remaining layers for this frame; the crosshairs
            ' after this block still draw.
            Try
                If bBlackoutRunning AndAlso bTexturesOK Then
                    e.Graphics.DrawSprite(texBlackOut, screenCenter.X, 50.0 * myNative.getHeightCoef, 217.0 * myNative.getHeightCoef, 90.0 * myNative.getHeightCoef, 0.0)
                End If

                If bDrawWanted Then
                    e.Graphics.DrawSprite(wantedTexture, screenCenter.X - 20.0 * myNative.getWidthCoef, screenCenter.Y + 50.0 * myNative.getHeightCoef, 300 * myNative.getHeightCoef, 125 * myNative.getHeightCoef, 0.0)
                End If

                If playerDamageFXEnabled Then
                    playerDamageGE(e.Graphics)
                End If

                damageIndicatorGE(e.Graphics)
                waypointGE(e.Graphics)
                radarGE(e.Graphics)

                weaponWheelGE(e.Graphics)

                ' These layers depend on loaded textures, so they wait for bTexturesOK.
                If bTexturesOK Then
                    witnessGE(e.Graphics)
                    hackLinkGE(e.Graphics)
                    itensGE(e.Graphics)
                    enemyGE(e.Graphics)
                End If

                ' The weapon, health and wanted HUD stay hidden behind the weapon wheel and the
                ' camera view.
                If Not bShowWeaponWheel AndAlso Not bDrawCameraCrosshair Then
                    weaponHUDGE(e.Graphics)
                    playerHealthGE(e.Graphics)
                    wantedStarsGE(e.Graphics)
                End If
            Catch

            End Try

            If crosshairGunFade > 0 Then
                ' At full fade the fixed sprite is drawn once. Below that, the faded sprite is
                ' drawn fade×0.03 rounded plus one times, e.g. 50 gives limit 2, so three draws.
                If crosshairGunFade >= 100 Then
                    e.Graphics.DrawSprite(texCrosshairGunFixed, crossHairPos2D.X, crossHairPos2D.Y, crossHairSize.X, crossHairSize.Y, 0.0)
                Else
                    For i As Short = 0 To crosshairGunFade * 0.03
                        e.Graphics.DrawSprite(texCrosshairGun, crossHairPos2D.X, crossHairPos2D.Y, crossHairSize.X, crossHairSize.Y, 0.0)
                    Next
                End If
            End If

            If crosshairDamageFade > 0 Then
                ' The same repetition scheme at 0.02 per unit, e.g. 100 gives three draws.
                For i As Short = 0 To crosshairDamageFade * 0.02
                    e.Graphics.DrawSprite(texCrosshairDamage, crossHairPos2D.X, crossHairPos2D.Y, crossHairAuxSize.X, crossHairAuxSize.Y, 0.0)
                Next
            End If

            If bDrawCameraCrosshair Then
                e.Graphics.DrawSprite(texCrosshairCam, crossHairPos2D.X, crossHairPos2D.Y, crossHairCamSize.X, crossHairCamSize.Y, 0.0)
            End If

            RCGE(e.Graphics)

        End If

        ' Messages and the menu are drawn last on every frame, outside the HUD conditions, so they
        ' stay on top and visible even when the HUD is off.
        DisplayMessage.Tick(e)
        mMenu.Tick(e.Graphics)
    End Sub

End Class
