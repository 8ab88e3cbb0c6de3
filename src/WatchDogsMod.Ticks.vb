Imports GTA
Imports GTA.Native

Partial Public Class WatchDogsMod
    Inherits Script

    ''' <summary>
    ''' Work that does not need every frame, called about every 200 ms by general_tick.
    ''' </summary>
    Private Sub t200msTick()
        ' With the mod off, nothing below runs, including the radar effect and the wanted-level
        ' control.
        If Not bModOn Then Exit Sub
        webTick()
        wantedLevelControlTick()
        trainHackTick()
        sodaHackTick()
        ' Each tracked list goes through tickEntries. An entry that throws or removes itself
        ' during its tick therefore does not stop the others.
        tickEntries(copDrivers, Sub(c) c.tick())
        tickEntries(hackedTraffickList, Sub(t) t.tick())
        tickEntries(freeMoneyList, Sub(f) f.tick())
        tickEntries(crazy4MoneyPeds, Sub(c) c.tick())
        tickEntries(electrocutedPeds, Sub(e) e.tick())

        ' The wanted display stays on for 4000 ms after drawWantedTimer. It is only checked on
        ' this roughly 200 ms tick, so it can stay up to one tick longer.
        If bDrawWanted AndAlso Now.Subtract(drawWantedTimer).TotalMilliseconds > 4000 Then
            bDrawWanted = False
        End If

        ' Once a pad button has been seen, the target is labelled with the pad's buttons.
        If myControl.usingController Then
            hkHackItemString = myControl.getButtonName(xhkHackItem)
            hkSwitchHackOptionsString = myControl.getButtonName(xhkSwitchHackOptions)
        End If
        ' Ambient speech is stopped on every tick, so a line the player starts is cut within about
        ' one tick.
        If bAvoidPlayerSpeech Then [Function].Call("STOP_CURRENT_PLAYING_AMBIENT_SPEECH", Player.Character)

        If bRadarFX Then
            Dim rp As Vector2 = myNative.radarPos
            Dim rs As Vector2 = myNative.radarSize
            ' Four bands move at different rates per tick: the Y bands by 5% and -8% of the radar
            ' height, the X bands by 6% and -4% of its width. For example, with a radar 100 px
            ' tall centred at 500, a band at 549 moves to 554, which is past 550, so it wraps to
            ' 450.
            RadarFXtmpY = radarBandStep(RadarFXtmpY, rs.Y * 0.05, rp.Y, rs.Y)
            RadarFXtmpY2 = radarBandStep(RadarFXtmpY2, rs.Y * -0.08, rp.Y, rs.Y)
            RadarFXtmpX = radarBandStep(RadarFXtmpX, rs.X * 0.06, rp.X, rs.X)
            RadarFXtmpX2 = radarBandStep(RadarFXtmpX2, rs.X * -0.04, rp.X, rs.X)
            ' The extra size is re-rolled every tick to a value between -0.3 × height and 0, which
            ' makes the effect flicker.
            RadarFXtmpExtraSize = -TRandom.NextDouble() * rs.Y * 0.3
        End If

        ' After death, the weapon check, the train walk and the player-only ticks are skipped. The
        ' lists and the radar above still update.
        If bDead Then Exit Sub
        Select Case Player.Character.Weapons.Current
            ' Only these three weapons set playerWithSniper; any other current weapon clears it.
            Case Weapon.SniperRifle_Basic, Weapon.SniperRifle_M40A1, Weapon.Episodic_15
                playerWithSniper = True
            Case Else
                playerWithSniper = False
        End Select
        walkOnTrainTick()
        ' walkOnTrainTick runs whenever the player is alive. Takedowns, car targeting and
        ' animations also need bPlayerOk.
        If bPlayerOk Then
            takeDownFindTick()
            targetedCarTick()
            animsTick()
        End If
    End Sub

    ''' <summary>Walks backwards, as entries remove themselves; one failing entry does not stop the rest.</summary>
    Private Shared Sub tickEntries(Of T)(ByVal list As List(Of T), ByVal tick As Action(Of T))
        ' The list is walked from the end so that an entry removing itself does not shift entries
        ' not yet visited.
        For i As Integer = list.Count - 1 To 0 Step -1
            Try
                ' If one tick removes more than its own entry, i can point past the end. This
                ' check then skips that index instead of throwing.
                If i < list.Count Then tick(list(i))
            Catch
            End Try
        Next
    End Sub

    ''' <summary>Moves a band by stepSize, wrapping it to the other edge of the radar.</summary>
    Private Function radarBandStep(ByVal pos As Double, ByVal stepSize As Double, ByVal centre As Double, ByVal size As Double) As Double
        ' The band wraps only once per call, so a step larger than size can return a value that is
        ' still outside the band.
        pos += stepSize
        If pos > centre + size * 0.5 Then
            pos = centre - size * 0.5
        ElseIf pos < centre - size * 0.5 Then
            pos = centre + size * 0.5
        End If
        Return pos
    End Function

    ''' <summary>
    ''' Every frame while the player is in control: holding the wheel key shows the weapon wheel,
    ''' releasing it equips the selected weapon (or starts the blackout).
    ''' </summary>
    Private Sub weaponWheelTick()
        ' Either the key or the pad button keeps the wheel open. The first call while one is held
        ' opens it through openWeaponWheel.
        If Game.isKeyPressed(hkWeaponWheel) OrElse myControl.isButtonDown(xhkWeaponWheel, 0) Then
            If Not bShowWeaponWheel Then openWeaponWheel()

            ' Each call closes a quarter of the remaining gap to 1, so wheelInFX goes 0, 0.25,
            ' 0.4375, 0.578…. The offsets shrink by 25% and the spin by 15% per call.
            wheelInFX += (1 - wheelInFX) * 0.25
            weaponWheelTempOffset = weaponWheelTempOffset * 0.75F
            weaponWheelSlotsOffset = weaponWheelSlotsOffset * 0.75F
            weaponWheelSpin *= 0.85
            ' The select effect counts up to 10 and holds there. The arrow step cycles 0, 5, … 50,
            ' then the next step gives 55 and resets to 0.
            If wheelSelectFXStep < 10 Then wheelSelectFXStep += 1S
            weaponWheelArrowStep += 5S
            If weaponWheelArrowStep > 50 Then weaponWheelArrowStep = 0

            'selection by direction from the wheel's centre
            Dim mv As Vector2 = SomeNativeCalls.getMouseMovementPixel(True)
            ' Mouse movement accumulates into a virtual cursor around the wheel centre.
            ' openWeaponWheel starts that cursor at (0,0).
            mouseFakePos = mouseFakePos + mv
            If myControl.usingController Then
                Dim lx As New Pointer(GetType(Integer)), ly As New Pointer(GetType(Integer))
                Dim rx As New Pointer(GetType(Integer)), ry As New Pointer(GetType(Integer))
                [Function].Call("GET_POSITION_OF_ANALOGUE_STICKS", 0, lx, ly, rx, ry)
                ' Outside a deadzone of 40 on either axis, the right stick's position replaces the
                ' cursor rather than adding to it.
                If Math.Abs(CInt(rx.Value)) > 40 OrElse Math.Abs(CInt(ry.Value)) > 40 Then
                    mouseFakePos = New Vector2(CInt(rx.Value), CInt(ry.Value))
                End If
            End If
            ' The cursor is clamped to radius 100 while keeping its direction. For example,
            ' (120,160) has length 200 and becomes (60,80).
            Dim dist As Double = Math.Sqrt(mouseFakePos.X * mouseFakePos.X + mouseFakePos.Y * mouseFakePos.Y)
            If dist > 100 Then
                mouseFakePos = mouseFakePos * CSng(100 / dist)
            End If
            ' Within 30 of the centre the selection does not change, so small movements keep the
            ' current slot.
            If dist > 30 Then
                ' Y is negated because screen Y grows downward, so 0° points right and 90° points
                ' up. A slot's heading is computed the same way from its offset, once; -666 marks
                ' a heading not yet computed.
                Dim angle As Double = Math.Atan2(-mouseFakePos.Y, mouseFakePos.X) * 180 / Math.PI
                Dim best As TSlot = actualSlot
                Dim bestDiff As Double = 360
                For Each aSlot As TSlot In slotsList
                    If aSlot.heading = -666 Then aSlot.heading = Math.Atan2(-aSlot.offset.Y, aSlot.offset.X) * 180 / Math.PI
                    Dim diff As Double = Math.Abs(SomeNativeCalls.headingDiff(aSlot.heading, angle))
                    ' Only slots with at least one usable weapon compete, and the smallest angular
                    ' difference wins. On a tie the earlier slot stays; with no candidate,
                    ' actualSlot stays as it was.
                    If aSlot.equippedGuns > 0 AndAlso diff < bestDiff Then
                        bestDiff = diff
                        best = aSlot
                    End If
                Next
                ' The select effect and the scroll sound restart only when the chosen slot
                ' actually changes.
                If best IsNot actualSlot Then
                    actualSlot = best
                    wheelSelectFXStep = 0
                    playWheelScrollSound()
                End If
            End If

            Dim wheel As New Pointer(GetType(Integer))
            [Function].Call("GET_MOUSE_WHEEL", wheel)
            ' A positive wheel reading calls nextGun and a negative one calls prevGun. Zero does
            ' nothing.
            If CInt(wheel.Value) > 0 Then
                nextGun()
            ElseIf CInt(wheel.Value) < 0 Then
                prevGun()
            End If

        ElseIf bShowWeaponWheel Then
            ' This branch runs once, on the first call after both the key and the button are up
            ' while the wheel was showing.
            bShowWeaponWheel = False
            Dim w As TWeapon = actualSlot.weapons(actualSlot.weaponIndex)
            ' The blackout entry toggles the effect instead of equipping anything, and
            ' actualWeaponSlot is left unchanged.
            If w.ammoType = ammoType.blackout Then
                toggleBlackout()
            Else
                Player.Character.Weapons(w.weaponID).Select()
                actualWeaponSlot = actualSlot
            End If
            If bWheelSoundsOk Then weaponWheelTickAuxSound.play(True)
        End If
    End Sub

    ''' <summary>
    ''' Fills each slot from the player's weapons (fists and the blackout are always there) and
    ''' starts the wheel's ease-in on the slot of the weapon in hand.
    ''' </summary>
    Private Sub openWeaponWheel()
        ' The flag is set first so the next weaponWheelTick call does not reopen the wheel.
        bShowWeaponWheel = True
        If bWheelSoundsOk Then weaponWheelInSound.play(True)
        Dim current As Weapon = Player.Character.Weapons.Current
        actualSlot = Nothing
        For Each aSlot As TSlot In slotsList
            ' equippedGuns is recounted from scratch on every open.
            aSlot.equippedGuns = 0
            For Each w As TWeapon In aSlot.weapons
                ' Fists and blackout always get ammoTotal 1 with an empty clip, so any slot
                ' holding one of them is always selectable.
                If w.ammoType = ammoType.blackout OrElse w.weaponID = Weapon.Unarmed Then
                    w.ammoTotal = 1
                    w.ammoClip = 0
                Else
                    ' Ammo is clamped before CShort so large counts cannot overflow. For example,
                    ' 40000 rounds are stored as 32767.
                    w.ammoTotal = CShort(Math.Min(Player.Character.Weapons(w.weaponID).Ammo, Short.MaxValue))
                    w.ammoClip = CShort(Math.Min(Player.Character.Weapons(w.weaponID).AmmoInClip, Short.MaxValue))
                End If
                If w.ammoTotal > 0 Then aSlot.equippedGuns += 1S
            Next
            ' If the remembered index is unset or now empty, the first weapon with ammo is used
            ' instead. If no weapon in the slot has ammo, the index stays -1.
            If aSlot.weaponIndex < 0 OrElse aSlot.weapons(aSlot.weaponIndex).ammoTotal <= 0 Then
                aSlot.weaponIndex = -1
                For i As Short = 0 To aSlot.weapons.Count - 1
                    If aSlot.weapons(i).ammoTotal > 0 Then
                        aSlot.weaponIndex = i
                        Exit For
                    End If
                Next
            End If
            If actualSlot Is Nothing Then
                For i As Short = 0 To aSlot.weapons.Count - 1
                    ' Only the first slot holding the weapon in hand becomes actualSlot and
                    ' actualWeaponSlot. Blackout entries are excluded from this match.
                    If aSlot.weapons(i).weaponID = current AndAlso aSlot.weapons(i).ammoType <> ammoType.blackout AndAlso aSlot.weapons(i).ammoTotal > 0 Then
                        aSlot.weaponIndex = i
                        actualSlot = aSlot
                        actualWeaponSlot = aSlot
                        Exit For
                    End If
                Next
            End If
        Next
        ' As a fallback the loop keeps overwriting, so the last slot with a usable weapon is
        ' chosen. actualWeaponSlot is not updated here.
        If actualSlot Is Nothing Then
            For Each aSlot As TSlot In slotsList
                If aSlot.equippedGuns > 0 Then actualSlot = aSlot
            Next
        End If

        ' The wheel starts 100·wc to the left with its slots 40·hc down and spin -1.
        ' weaponWheelTick then eases each of these toward zero.
        wheelInFX = 0
        wheelSelectFXStep = 0
        weaponWheelArrowStep = 0
        weaponWheelTempOffset = New Vector2(-100 * myNative.getWidthCoef(), 0)
        weaponWheelSlotsOffset = New Vector2(0, 40 * myNative.getHeightCoef())
        weaponWheelSpin = -1
        mouseFakePos = New Vector2(0, 0)
    End Sub

    ''' <summary>
    ''' While the map has a waypoint in view, places its marker and distance text on screen.
    ''' </summary>
    Private Sub wayPointTick()
        ' Both conditions must hold for the marker to show; if either fails, wayPointVisible is
        ' cleared and nothing is positioned.
        If Exists(waypoint) AndAlso myNative.isCoordVisible(wayPointLastPos, 1, True) Then
            wayPoint2dPos = myNative.CoordToScreen(wayPointLastPos)
            ' The distance text sits 20·wc left of and 12·hc below the marker.
            wayPointText2dPos = New Vector2(wayPoint2dPos.X - 20 * myNative.getWidthCoef(), wayPoint2dPos.Y + 12 * myNative.getHeightCoef())
            ' CInt rounds half to even, so 12.5 m shows as "12 m" and 13.5 m as "14 m".
            wayPointDist = CInt(Player.Character.Position.DistanceTo(wayPointLastPos)) & " m"
            wayPointVisible = True
        Else
            wayPointVisible = False
        End If
    End Sub

End Class
