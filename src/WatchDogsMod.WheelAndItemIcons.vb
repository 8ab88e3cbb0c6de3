' Draws the per-frame overlay for the hacking and weapon features: the weapon wheel with its slots
' and ammo, the floating icons over hackable objects and vehicles, the link lines after a hack,
' and the witness alert with its call-progress triangle. TItem.tick runs per item and stores its
' screen positions, draw flag and size factor, which itensGE later reads to choose and place each
' icon. The drawing methods each take a GTA.Graphics and read state held in the shared partial
' class, such as the target item, the hacking progress and the selected wheel slot. They keep no
' state of their own.
Imports System
Imports System.Media
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports NAudio
Imports NAudio.Wave

Partial Public Class WatchDogsMod
    Inherits GTA.Script


#Region "Structs"

    Partial Private Class TItem

        ''' <summary>
        ''' Screen position of the icon itself; pos2DBase is the projected anchor point that link
        ''' lines are drawn to.
        ''' </summary>
        Public pos2D As Vector2
        Public pos2DBase As Vector2
        Public aBlip As Blip

        ''' <summary>
        ''' Offset in the entity's local space; iconOffsetAdd is then added in world space to the
        ''' point this offset gives, so it moves only the icon and not the base.
        ''' </summary>
        Public iconOffset As Vector3
        Public iconOffsetAdd As Vector3
        Public affectPos As Vector3

        ''' <summary>
        ''' Refreshes the icon's visibility, screen positions and size for the current frame. An
        ''' item with an object is checked first and one with only a vehicle second. Any exception
        ''' hides the icon, deletes its blip and removes the item from itensList.
        ''' </summary>
        Public Sub tick()
            Try
                ' Icons stay hidden while the weapon wheel is open and for one second after a
                ' hack, but positions are still updated so they reappear in place.
                Dim bNotShowing = bShowWeaponWheel OrElse (Now.Subtract(timerSinceLastHack).TotalMilliseconds < 1000)
                If Not obj Is Nothing Then
                    ' Object icons need every test to pass: the object is not the camera being
                    ' viewed, camera items or items in the player's room, the point is visible on
                    ' screen, and the hack cooldown has elapsed.
                    If (actualCamera Is Nothing OrElse actualCamera <> obj) AndAlso (bCamera OrElse obj.CurrentRoom = Game.LocalPlayer.Character.CurrentRoom) AndAlso myNative.isCoordVisible(obj.Position, 1, True) AndAlso Now.Subtract(timeWaitHackAgain).TotalMilliseconds > timeToWaitToHackAgain Then
                        pos2D = myNative.CoordToScreen(obj.GetOffsetPosition(iconOffset) + iconOffsetAdd)
                        ' The base point is projected from iconOffset plus iconOffsetBase without
                        ' iconOffsetAdd, so it stays on the entity while the icon floats above it.
                        pos2DBase = myNative.CoordToScreen(obj.GetOffsetPosition(iconOffset + iconOffsetBase))
                        bDrawIcon = Not bNotShowing
                    Else
                        bDrawIcon = False
                    End If
                ElseIf Not veh Is Nothing Then
                    ' Vehicle icons use the same visibility and cooldown tests, and the car driven
                    ' by remote control gets no icon.
                    If veh <> RCCar AndAlso myNative.isCoordVisible(veh.Position, 1, True) AndAlso Now.Subtract(timeWaitHackAgain).TotalMilliseconds > timeToWaitToHackAgain Then
                        pos2D = myNative.CoordToScreen(veh.GetOffsetPosition(iconOffset) + iconOffsetAdd)
                        pos2DBase = myNative.CoordToScreen(veh.GetOffsetPosition(iconOffset + iconOffsetBase))
                        bDrawIcon = Not bNotShowing
                    Else
                        bDrawIcon = False
                    End If
                Else
                    ' An item with neither an object nor a vehicle has nothing to follow, so its
                    ' blip is removed as well.
                    bDrawIcon = False
                    If Not aBlip Is Nothing Then
                        aBlip.Delete()
                    End If
                End If

                If bDrawIcon Then
                    Dim sourcePos As Vector3
                    Dim distance As Double
                    If Not obj Is Nothing Then
                        sourcePos = obj.Position
                        distance = sourcePos.DistanceTo(Game.CurrentCamera.Position)
                    ElseIf Not veh Is Nothing Then
                        sourcePos = veh.Position
                        distance = sourcePos.DistanceTo(Game.CurrentCamera.Position)
                    End If
                    ' Distance and range are both capped at 30, so the size factor is worked out
                    ' within that range.
                    If distance > 30 Then distance = 30
                    Dim maxDist As Double = maxDistance
                    If maxDist > 30 Then maxDist = 30

                    ' The factor is 2 at distance 0 and falls linearly to 1 at half the range, and
                    ' is then held at 1. With range 30 and distance 10 it is 20 / 15 ≈ 1.33, and
                    ' at distance 20 it is 0.67, raised to 1.
                    iconSizeCoef = (maxDist - distance) / (maxDist * 0.5)
                    If iconSizeCoef < 1 Then iconSizeCoef = 1
                End If

            Catch ex As Exception
                bDrawIcon = False
                If Not aBlip Is Nothing Then
                    aBlip.Delete()
                End If
                ' The item removes itself from the shared list, so a failing entity is not ticked
                ' again.
                itensList.Remove(Me)
            End Try
        End Sub
    End Class

#End Region


#Region "Constants"

#End Region


#Region "Controls"

#End Region


#Region "Variables"


#End Region

    ''' <summary>
    ''' Draws the open weapon wheel. The rings come first, then each slot's shadow, background and
    ''' border, then highlight effects for the selected and equipped slots, and last the weapon
    ''' picture with name and ammo text for the selected slot. Sizes use the screen height factor,
    ''' and widths also use wheelInFX.
    ''' </summary>
    Private Sub weaponWheelGE(ByVal g As GTA.Graphics)
        If bShowWeaponWheel Then
            If bWheelTexturesOk Then
                Dim outerPos = weaponWheelCenter + weaponWheelTempOffset
                Dim innerPos = weaponWheelCenter + weaponWheelTempOffset + weaponWheelInnerWheelOffset
                ' The inner ring is drawn at 1.1 times the outer ring's rotation, so the two rings
                ' turn at different speeds. The background sprite is not rotated.
                g.DrawSprite(texInnerWheel, innerPos.X, innerPos.Y, 480 * wheelInFX * myNative.getHeightCoef(), 500 * myNative.getHeightCoef(), weaponWheelSpin * 1.1)
                g.DrawSprite(texOuterWheel, outerPos.X, outerPos.Y, 480 * wheelInFX * myNative.getHeightCoef(), 500 * myNative.getHeightCoef(), weaponWheelSpin)
                g.DrawSprite(texWheelBackground, innerPos.X, innerPos.Y, 480 * wheelInFX * myNative.getHeightCoef(), 500 * myNative.getHeightCoef(), 0)
            End If
            For Each aSlot In slotsList
                ' Each slot sits at the wheel centre plus the shared temporary offset, its own
                ' offset and the common slot offset.
                Dim slotPos As Vector2 = weaponWheelCenter + weaponWheelTempOffset + aSlot.offset + weaponWheelSlotsOffset
                If aSlot.bTextureOk Then
                    Dim posCoef As Vector3
                    Dim posSlotCoef As Vector3
                    posCoef.X = weaponWheelCenter.X
                    posCoef.Y = weaponWheelCenter.Y
                    posSlotCoef.X = slotPos.X
                    posSlotCoef.Y = slotPos.Y
                    ' The unit vector from the slot toward the wheel centre puts the dark shadow
                    ' 15 scaled pixels inward, so it shows on the side facing the centre.
                    Dim direction As Vector3 = GTA.Vector3.Normalize(posCoef - posSlotCoef)
                    posCoef.X = slotPos.X + (direction.X * 15 * myNative.getWidthCoef())
                    posCoef.Y = slotPos.Y + (direction.Y * 15 * myNative.getHeightCoef())
                    ' The shadow is drawn first with a dark tint and slightly smaller, and then
                    ' the grey background and white border go over it.
                    g.DrawSprite(aSlot.texBackground, posCoef.X, posCoef.Y, 185 * wheelInFX * myNative.getWidthCoef(), 185 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 30, 30, 30))
                    g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 100, 100, 100))

                    g.DrawSprite(aSlot.texBorder, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 255, 255, 255))
                    If aSlot Is actualSlot Then
                        ' On the selected slot, even steps below 5 light the background white,
                        ' which makes it flash. Other steps stack the untinted background and
                        ' border four times to brighten them.
                        If wheelSelectFXStep Mod 2 = 0 AndAlso wheelSelectFXStep < 5 Then
                            g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 255, 255, 255))
                        Else
                            Dim a As Int16
                            For a = 1 To 4
                                g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 194 * wheelInFX * myNative.getHeightCoef(), 194 * myNative.getHeightCoef(), 0)
                                g.DrawSprite(aSlot.texBorder, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0)
                            Next
                        End If
                        If aSlot.equippedGuns > 1 Then
                            ' As weaponWheelArrowStep grows, more arrow layers are stacked and
                            ' they sit closer to the slot. At step 50 the loop runs 0 to 5,
                            ' drawing six pairs 5 pixels either side of the centre.
                            Dim showCoef As Double = weaponWheelArrowStep / 10
                            Dim addCoef As Double = 10 - (weaponWheelArrowStep / 10)
                            Dim a As Int16
                            For a = 0 To showCoef
                                g.DrawSprite(texSelArrowsAnim, slotPos.X + addCoef, slotPos.Y, 190 * wheelInFX * aSlot.arrowSizeMulti * myNative.getHeightCoef(), 190 * aSlot.arrowSizeMulti * myNative.getHeightCoef(), aSlot.arrowAddRotation)
                                ' The left arrow uses the same rotation plus 3.14 radians, so it
                                ' faces the other way.
                                g.DrawSprite(texSelArrowsAnim, slotPos.X - addCoef, slotPos.Y, 190 * wheelInFX * aSlot.arrowSizeMulti * myNative.getHeightCoef(), 190 * aSlot.arrowSizeMulti * myNative.getHeightCoef(), 3.14 + aSlot.arrowAddRotation)
                            Next
                            g.DrawSprite(texSelArrows, slotPos.X, slotPos.Y, 190 * wheelInFX * aSlot.arrowSizeMulti * myNative.getHeightCoef(), 190 * aSlot.arrowSizeMulti * myNative.getHeightCoef(), aSlot.arrowAddRotation)
                        End If
                        ' When the selected slot is also the equipped one, even steps stack normal
                        ' layers and odd steps below 5 stack black-tinted layers. Steps 5 and up
                        ' add nothing for odd values.
                        If aSlot Is actualWeaponSlot Then
                            If wheelSelectFXStep Mod 2 = 0 Then
                                Dim a As Int16
                                For a = 1 To 4
                                    g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 192 * wheelInFX * myNative.getHeightCoef(), 192 * myNative.getHeightCoef(), 0)
                                    g.DrawSprite(aSlot.texBorder, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0)
                                Next
                            ElseIf wheelSelectFXStep < 5 Then
                                Dim a As Int16
                                For a = 1 To 4
                                    g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 192 * wheelInFX * myNative.getHeightCoef(), 192 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 0, 0, 0))
                                    g.DrawSprite(aSlot.texBorder, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0)
                                Next
                            End If

                        End If
                    Else

                        ' A slot that is equipped but not selected is always marked with four
                        ' stacked black-tinted layers.
                        If aSlot Is actualWeaponSlot Then
                            Dim a As Int16
                            For a = 1 To 4
                                g.DrawSprite(aSlot.texBackground, slotPos.X, slotPos.Y, 192 * wheelInFX * myNative.getHeightCoef(), 192 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 0, 0, 0))
                                g.DrawSprite(aSlot.texBorder, slotPos.X, slotPos.Y, 190 * wheelInFX * myNative.getHeightCoef(), 190 * myNative.getHeightCoef(), 0)
                            Next
                        End If
                    End If
                End If
                ' A weaponIndex of -1 marks a slot with no weapon, so no picture or text is drawn.
                If aSlot.weaponIndex > -1 Then
                    If aSlot.weapons(aSlot.weaponIndex).bTextureOk Then
                        If Not aSlot Is actualSlot Then
                            g.DrawSprite(aSlot.weapons(aSlot.weaponIndex).texImage, slotPos.X, slotPos.Y, 128 * wheelInFX * myNative.getHeightCoef(), 64 * myNative.getHeightCoef(), 0)
                        Else
                            g.DrawSprite(aSlot.weapons(aSlot.weaponIndex).texImage, slotPos.X, slotPos.Y, 128 * wheelInFX * myNative.getHeightCoef(), 64 * myNative.getHeightCoef(), 0, Drawing.Color.FromArgb(255, 0, 0, 0))
                            ' The weapon name is centred in a 400-pixel box just above the wheel
                            ' centre, and the ammo line goes in a 200-pixel box just below it.
                            g.DrawText(aSlot.weapons(aSlot.weaponIndex).name, rectangleFAux(weaponWheelCenter.X + weaponWheelSlotsOffset.X - 200, weaponWheelCenter.Y + weaponWheelSlotsOffset.Y - 20, 400, 20), TextAlignment.Center, wheelFont)
                            If aSlot.weapons(aSlot.weaponIndex).ammoType = ammoType.bullets Then
                                ' Bullet weapons show clip and reserve, with the reserve being
                                ' total minus clip. A clip of 12 with 60 in total reads "12 | 48",
                                ' while unit weapons show only the total.
                                g.DrawText(aSlot.weapons(aSlot.weaponIndex).ammoClip & " | " & aSlot.weapons(aSlot.weaponIndex).ammoTotal - aSlot.weapons(aSlot.weaponIndex).ammoClip, rectangleFAux(weaponWheelCenter.X + weaponWheelSlotsOffset.X - 100, weaponWheelCenter.Y + weaponWheelSlotsOffset.Y, 200, 20), TextAlignment.Center, wheelFont)
                            ElseIf aSlot.weapons(aSlot.weaponIndex).ammoType = ammoType.units Then
                                g.DrawText(aSlot.weapons(aSlot.weaponIndex).ammoTotal, rectangleFAux(weaponWheelCenter.X + weaponWheelSlotsOffset.X - 100, weaponWheelCenter.Y + weaponWheelSlotsOffset.Y, 200, 20), TextAlignment.Center, wheelFont)
                            End If
                        End If
                    End If
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Parameters are Int16, so fractional screen values passed in are rounded to whole pixels
    ''' before the rectangle is built.
    ''' </summary>
    Private Function rectangleFAux(ByVal x As Int16, ByVal y As Int16, ByVal w As Int16, ByVal h As Int16) As RectangleF
        Return New RectangleF(x, y, w, h)
    End Function

    ''' <summary>
    ''' Draws an icon for each item whose tick set bDrawIcon. Non-target items get their small
    ''' variant sprite. The current target gets the full icon, key hints, and either the hack
    ''' progress diamond or a line to its base point.
    ''' </summary>
    Private Sub itensGE(ByVal g As GTA.Graphics)
        If Not hide3dPosHUDItens Then
            ' Half the width of the progress diamond, measured from the icon centre to each
            ' corner.
            Dim displacement As Double = 18 * myNative.getHeightCoef()
            ' The list is walked from the end toward the start.
            For i As Int16 = itensList.Count - 1 To 0 Step -1
                If itensList(i).bDrawIcon Then
                    Dim iconPos = itensList(i).pos2D
                    Dim iconDrawThis As Boolean = False
                    Dim iconToDraw As Texture
                    Dim iconToDrawCircleI As Texture
                    Try
                        ' The flags are tested in a fixed order and the first that is set picks
                        ' the textures, so an item with several flags shows the earliest one. An
                        ' item with none of these flags gets no icon.
                        iconDrawThis = True
                        If itensList(i).bCamera Then
                            iconToDraw = texCamera
                            iconToDrawCircleI = texCamera_i
                        ElseIf itensList(i).bBurst OrElse itensList(i).bBurstCellphone Then
                            iconToDraw = texBurst
                            iconToDrawCircleI = texBurst_i
                        ElseIf itensList(i).bExplode Then
                            iconToDraw = texExplode
                            iconToDrawCircleI = texExplode_i
                        ElseIf itensList(i).bElectricChock Then
                            iconToDraw = texElectrocute
                            iconToDrawCircleI = texElectrocute_i
                        ElseIf itensList(i).bAlarm Then
                            iconToDraw = texAlarm
                            iconToDrawCircleI = texAlarm_i
                        ElseIf itensList(i).bCarLock Then
                            iconToDraw = texCarLock
                            iconToDrawCircleI = texCarLock_i
                        ElseIf itensList(i).bCarUnLock Then
                            iconToDraw = texCarUnLock
                            iconToDrawCircleI = texCarUnLock_i
                        ElseIf itensList(i).bCarRC Then
                            iconToDraw = texCarRC
                            iconToDrawCircleI = texCarRC_i
                        ElseIf itensList(i).bTrafficL Then
                            iconToDraw = texTrafficl
                            iconToDrawCircleI = texTrafficl_i
                        ElseIf itensList(i).bBarrier Then
                            iconToDraw = texBlock
                            iconToDrawCircleI = texBlock_i
                        ElseIf itensList(i).bATMExplode OrElse itensList(i).bATMFreeMoney OrElse itensList(i).bATMElectrocute Then
                            If itensList(i).bATMExplode Then
                                iconToDraw = texExplode
                            ElseIf itensList(i).bATMFreeMoney Then
                                iconToDraw = texATMFreeMoney
                            ElseIf itensList(i).bATMElectrocute Then
                                iconToDraw = texElectrocute
                            End If
                            iconToDrawCircleI = texATM_i
                        ElseIf itensList(i).bTrainGo Then
                            iconToDraw = texTrain_go
                            iconToDrawCircleI = texTrain_i
                        ElseIf itensList(i).bTrainStop Then
                            iconToDraw = texTrain_stop
                            iconToDrawCircleI = texTrain_i
                        ElseIf itensList(i).bTrainReturn Then
                            iconToDraw = texTrain_return
                            iconToDrawCircleI = texTrain_i
                        ElseIf itensList(i).bPopMachine Then
                            iconToDraw = texPopMachine
                            iconToDrawCircleI = texGeneral_i
                        ElseIf itensList(i).bHelicopter Then
                            iconToDraw = texHelicopter
                            iconToDrawCircleI = texGeneral_i
                        Else
                            iconDrawThis = False
                        End If
                        If iconDrawThis Then
                            ' An item counts as the target if it shares the target's object and
                            ' barrier flag, or shares the target's vehicle. The barrier check
                            ' keeps a barrier item separate from another item on the same object.
                            If Exists(targetItem) AndAlso (Exists(targetItem.obj) AndAlso targetItem.obj = itensList(i).obj AndAlso targetItem.bBarrier = itensList(i).bBarrier OrElse (Exists(targetItem.veh) AndAlso targetItem.veh = itensList(i).veh)) Then
                                ' The icon grows with distance only while no hack is loading, and
                                ' during loading it stays at its base size.
                                If hackingLoad <= 0 Then
                                    g.DrawSprite(iconToDraw, iconPos.X, iconPos.Y, 210 * myNative.getWidthCoef() * itensList(i).iconSizeCoef, 55 * myNative.getHeightCoef() * itensList(i).iconSizeCoef, 0)
                                Else
                                    g.DrawSprite(iconToDraw, iconPos.X, iconPos.Y, 210 * myNative.getWidthCoef(), 55 * myNative.getHeightCoef(), 0)
                                End If

                                g.DrawText(hkHackItemString, iconPos.X - 5 * myNative.getHeightCoef(), iconPos.Y - 8 * myNative.getHeightCoef(), itemFont.Color, itemFont)
                                If itensList(i).multipleOptions Then
                                    g.DrawText("+" + hkSwitchHackOptionsString, iconPos.X + 5 * myNative.getWidthCoef(), iconPos.Y + 8 * myNative.getHeightCoef(), Color.White, itemSubFont)
                                End If
                                If hackingLoad > 0 Then
                                    ' Progress is drawn as four diamond edges that fill one after
                                    ' another. Each edge gets hackingLoad minus 0, 25, 50 or 75,
                                    ' clamped to 0 through 27, with factors of 1 here. At a load
                                    ' of 40 the first edge is full at 27, the second is 15 long
                                    ' and the others are empty.
                                    Dim iconCircleSize = hackingLoad * myNative.getHeightCoef()
                                    Dim iconCircleSize2 As Double = iconCircleSize
                                    Dim iconCircleSize3 = iconCircleSize - 25 * myNative.getHeightCoef()
                                    Dim iconCircleSize4 = iconCircleSize - (50 * myNative.getHeightCoef())
                                    Dim iconCircleSize5 = iconCircleSize - (75 * myNative.getHeightCoef())
                                    ' The cap is rounded to an Int16. At a height factor of 1 it
                                    ' is 27, a little over the 25.5 length of one edge, which is
                                    ' 18 times the square root of 2.
                                    Dim maxCircleSize As Int16 = 27 * myNative.getHeightCoef
                                    If iconCircleSize2 > maxCircleSize Then
                                        iconCircleSize2 = maxCircleSize
                                    End If
                                    If iconCircleSize3 > maxCircleSize Then
                                        iconCircleSize3 = maxCircleSize
                                    End If
                                    If iconCircleSize4 > maxCircleSize Then
                                        iconCircleSize4 = maxCircleSize
                                    End If
                                    If iconCircleSize5 > maxCircleSize Then
                                        iconCircleSize5 = maxCircleSize
                                    End If
                                    If iconCircleSize2 < 0 Then
                                        iconCircleSize2 = 0
                                    End If
                                    If iconCircleSize3 < 0 Then
                                        iconCircleSize3 = 0
                                    End If
                                    If iconCircleSize4 < 0 Then
                                        iconCircleSize4 = 0
                                    End If
                                    If iconCircleSize5 < 0 Then
                                        iconCircleSize5 = 0
                                    End If


                                    Dim direction As Vector3
                                    Dim CardinalPoint1 As Vector3
                                    Dim CardinalPoint2 As Vector3
                                    CardinalPoint1.X = iconPos.X
                                    CardinalPoint1.Y = iconPos.Y - displacement
                                    CardinalPoint2.X = iconPos.X + displacement
                                    CardinalPoint2.Y = iconPos.Y
                                    ' Each edge starts at one corner and runs toward the next,
                                    ' clockwise from the top: top to right, right to bottom,
                                    ' bottom to left, and left to top.
                                    direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize2
                                    g.DrawLine(iconPos.X, iconPos.Y - displacement, iconPos.X + direction.X, iconPos.Y + direction.Y - displacement, 3, Color.White)

                                    CardinalPoint1.X = iconPos.X + displacement
                                    CardinalPoint1.Y = iconPos.Y
                                    CardinalPoint2.X = iconPos.X
                                    CardinalPoint2.Y = iconPos.Y + displacement
                                    direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize3
                                    g.DrawLine(iconPos.X + displacement, iconPos.Y, iconPos.X + direction.X + displacement, iconPos.Y + direction.Y, 3, Color.White)

                                    CardinalPoint1.X = iconPos.X
                                    CardinalPoint1.Y = iconPos.Y + displacement
                                    CardinalPoint2.X = iconPos.X - displacement
                                    CardinalPoint2.Y = iconPos.Y
                                    direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize4
                                    g.DrawLine(iconPos.X, iconPos.Y + displacement, iconPos.X + direction.X, iconPos.Y + direction.Y + displacement, 3, Color.White)

                                    CardinalPoint1.X = iconPos.X - displacement
                                    CardinalPoint1.Y = iconPos.Y
                                    CardinalPoint2.X = iconPos.X
                                    CardinalPoint2.Y = iconPos.Y - displacement
                                    direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize5
                                    g.DrawLine(iconPos.X - displacement, iconPos.Y, iconPos.X + direction.X - displacement, iconPos.Y + direction.Y, 3, Color.White)
                                Else
                                    ' While no hack is loading, a line links the point just below
                                    ' the icon to the item's anchor on the entity.
                                    drawLineFX(g, New Vector2(iconPos.X, iconPos.Y + displacement), itensList(i).pos2DBase, 2)
                                End If
                            Else
                                ' Items that are not the target show the small variant, grown by
                                ' the item's distance-based size factor.
                                g.DrawSprite(iconToDrawCircleI, iconPos.X, iconPos.Y, 210 * myNative.getWidthCoef() * itensList(i).iconSizeCoef, 55 * myNative.getHeightCoef() * itensList(i).iconSizeCoef, 0)
                            End If
                        End If

                    Catch
                    End Try

                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws the link shape after a hack and a line from the player to the last hacked item. Any
    ''' drawing error is caught, so this overlay skips that frame instead of failing.
    ''' </summary>
    Private Sub hackLinkGE(ByVal g As GTA.Graphics)
        Try
            If Not hide3dPosHUDItens AndAlso bDrawHackLink Then
                'HACK LINK
                If Exists(postHackFX) Then
                    ' Two paths run from the hacker to the base, one through posMedL and one
                    ' through posMedR, and a cross line joins the two middle points. This makes a
                    ' four-sided frame crossed through the middle.
                    drawLineFX(g, New Vector2(postHackFX.hacker.X, postHackFX.hacker.Y), New Vector2(postHackFX.posMedL.X, postHackFX.posMedL.Y), postHackFX.width)
                    drawLineFX(g, New Vector2(postHackFX.posMedL.X, postHackFX.posMedL.Y), New Vector2(postHackFX.base.X, postHackFX.base.Y), postHackFX.width)
                    drawLineFX(g, New Vector2(postHackFX.hacker.X, postHackFX.hacker.Y), New Vector2(postHackFX.posMedR.X, postHackFX.posMedR.Y), postHackFX.width)
                    drawLineFX(g, New Vector2(postHackFX.posMedR.X, postHackFX.posMedR.Y), New Vector2(postHackFX.base.X, postHackFX.base.Y), postHackFX.width)
                    drawLineFX(g, New Vector2(postHackFX.posMedL.X, postHackFX.posMedL.Y), New Vector2(postHackFX.posMedR.X, postHackFX.posMedR.Y), postHackFX.width)
                End If
                ' The line goes from the player's screen position to the base anchor of the last
                ' target, not to its floating icon.
                If Exists(lastTargetItem) Then
                    drawLineFX(g, playerPos2D, lastTargetItem.pos2DBase, 2)
                End If

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Draws the witness alert: a blinking icon, an arrow when the witness is off screen, and a red
    ''' triangle that fills as the witness's call goes on.
    ''' </summary>
    Private Sub witnessGE(ByVal g As GTA.Graphics)
        If Not hide3dPosHUDItens AndAlso bDrawWitnessIcon Then
            ' Two textures are swapped depending on whether the effect step is below 50 or not,
            ' which gives the blink.
            If witnessIconEffectStep < 50 Then
                g.DrawSprite(texWitness, witness2dPos.X, witness2dPos.Y, 115 * myNative.getWidthCoef(), 30 * myNative.getHeightCoef(), 0)
            Else
                g.DrawSprite(texWitnessAux, witness2dPos.X, witness2dPos.Y, 115 * myNative.getWidthCoef(), 30 * myNative.getHeightCoef(), 0)
            End If
            If witnessNotOnScreen Then
                g.DrawSprite(texWitnessArrow, witness2dPos.X, witness2dPos.Y, 115 * myNative.getWidthCoef(), 30 * myNative.getHeightCoef(), witnessArrowRot)
            End If
            ' Call progress as a percentage. A progress of half the call time gives 50.
            Dim timeCoef As Double = witnessCallProgress * 100 / witnessCallTime
            If timeCoef > 0 Then
                ' The three triangle edges fill in turn, each getting the percentage minus 0, 33
                ' or 66, clamped to 0 through 27 before scaling. At 50 percent the first edge is
                ' full, the second gets 17 and the third gets 0.
                Dim iconCircleSize = timeCoef * myNative.getHeightCoef()
                Dim iconCircleSize2 As Double = iconCircleSize
                Dim iconCircleSize3 = iconCircleSize - 33 * myNative.getHeightCoef()
                Dim iconCircleSize4 = iconCircleSize - (66 * myNative.getHeightCoef())
                Dim maxCircleSize As Int16 = 27 * myNative.getHeightCoef
                If iconCircleSize2 > maxCircleSize Then
                    iconCircleSize2 = maxCircleSize
                End If
                If iconCircleSize3 > maxCircleSize Then
                    iconCircleSize3 = maxCircleSize
                End If
                If iconCircleSize4 > maxCircleSize Then
                    iconCircleSize4 = maxCircleSize
                End If
                If iconCircleSize2 < 0 Then
                    iconCircleSize2 = 0
                End If
                If iconCircleSize3 < 0 Then
                    iconCircleSize3 = 0
                End If
                If iconCircleSize4 < 0 Then
                    iconCircleSize4 = 0
                End If
                ' With a height factor of 1, the triangle has its top 15 pixels above the icon
                ' centre and its bottom corners 18 pixels to each side and 15 below.
                Dim displacement As Double = 15 * myNative.getHeightCoef()
                Dim direction As Vector3
                Dim CardinalPoint1 As Vector3
                Dim CardinalPoint2 As Vector3
                CardinalPoint1.X = witness2dPos.X
                CardinalPoint1.Y = witness2dPos.Y - displacement
                CardinalPoint2.X = witness2dPos.X + (displacement * 1.2)
                CardinalPoint2.Y = witness2dPos.Y + displacement
                ' A full first edge is 27 times 1.3, which is 35.1. That matches the slanted side,
                ' whose length is the square root of 18 squared plus 30 squared, about 35.
                direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize2 * 1.3
                g.DrawLine(CardinalPoint1.X, CardinalPoint1.Y, CardinalPoint1.X + direction.X, CardinalPoint1.Y + direction.Y, 4, Color.Red)

                CardinalPoint1.X = witness2dPos.X + (displacement * 1.2)
                CardinalPoint1.Y = witness2dPos.Y + displacement
                CardinalPoint2.X = witness2dPos.X + (displacement * -1.2)
                CardinalPoint2.Y = witness2dPos.Y + displacement
                ' The base runs from the right corner to the left corner, 36 pixels long. A full
                ' length is 27 times 1.4, which is 37.8.
                direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize3 * 1.4
                g.DrawLine(CardinalPoint1.X, CardinalPoint1.Y, CardinalPoint1.X + direction.X, CardinalPoint1.Y + direction.Y, 4, Color.Red)

                CardinalPoint1.X = witness2dPos.X + (displacement * -1.2)
                CardinalPoint1.Y = witness2dPos.Y + displacement
                CardinalPoint2.X = witness2dPos.X
                CardinalPoint2.Y = witness2dPos.Y - displacement
                direction = GTA.Vector3.Normalize(CardinalPoint2 - CardinalPoint1) * iconCircleSize4 * 1.3
                g.DrawLine(CardinalPoint1.X, CardinalPoint1.Y, CardinalPoint1.X + direction.X, CardinalPoint1.Y + direction.Y, 4, Color.Red)
            End If

        End If
    End Sub


End Class
