' Draws the armor's on-screen overlay each time the graphics event fires: target and missile
' markers, the textured HUD or a line crosshair, the option menus and a pop-up message. It reads
' many fields of the partial class that are set elsewhere, such as the armor flags, gun mode,
' speeds, heat values and menu indexes. It also changes shared state as it draws: several blink
' flags are flipped on each pass, damageTime and hudRotation are advanced, and bMissileAlarm and
' bFirstDraw are cleared. Draw order is fixed: the tower sub-menu first, then targets, HUD, menus,
' and the message last.
Imports GTA
Imports System.Drawing
Imports System.Drawing.Imaging


Partial Public Class IronMan
    Inherits Script


    ''' <summary>
    ''' Handles one graphics event; every draw call goes through e.Graphics or through helpers that
    ''' are passed e. Nothing is returned. The armor-menu branch can leave early with Return, which
    ''' also skips the message tick at the end of the method for that pass.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs)

        '"A.I.M." (towerArmorMenu) Has to be out of all the ArmorOn{} section, or it won't work!
        If (Exists(towerArmorMenu)) Then
            ' The sub-menu gets the raw graphics object and draws itself; it runs whether or not
            ' the armor is on.
            towerArmorMenu.Tick(e.Graphics)
        End If

        ' Target and missile markers are drawn only while the armor is on.
        If bArmorON Then
#Region "Draw Targets"
            Try
                ' A single external target takes priority; the dart target list is drawn only when
                ' that flag is off.
                If bDrawTargetOther Then
                    ' A black sprite one unit larger goes down first and the tinted one is drawn
                    ' over it, which leaves a thin dark outline; the dart markers use the same
                    ' 76/75 pair.
                    e.Graphics.DrawSprite(textureTarget, targetOther.X, targetOther.Y, 76, 76, 0, Color.Black)
                    e.Graphics.DrawSprite(textureTarget, targetOther.X, targetOther.Y, 75, 75, 0, Color.FromArgb(255, 236, 39, 81))
                Else
                    'Draw Darts Targets
                    Try
                        ' Walks the list from the end with an Int16 index; an empty list gives a
                        ' range of -1 down to 0, so the loop body never runs.
                        For i As Int16 = targetsListDarts.Count - 1 To 0 Step -1
                            ' Status 0 draws the outlined marker plus a faint vertical and
                            ' horizontal guide line through its centre, each running from 0 to
                            ' 3000 on its axis.
                            If targetsListDarts(i).status = 0 Then 'normal
                                e.Graphics.DrawSprite(textureTarget, targetsListDarts(i).pos.X, targetsListDarts(i).pos.Y, 76, 76, 0, Color.Black)
                                e.Graphics.DrawLine(targetsListDarts(i).pos.X, 0, targetsListDarts(i).pos.X, 3000, 2, Color.FromArgb(100, 255, 255, 255))
                                e.Graphics.DrawLine(0, targetsListDarts(i).pos.Y, 3000, targetsListDarts(i).pos.Y, 2, Color.FromArgb(100, 255, 255, 255))
                                e.Graphics.DrawSprite(textureTarget, targetsListDarts(i).pos.X, targetsListDarts(i).pos.Y, 75, 75, 0)
                            Else
                                ' Any other status draws the smaller second texture and the
                                ' target's health as text instead of guide lines.
                                e.Graphics.DrawSprite(textureTarget2, targetsListDarts(i).pos.X, targetsListDarts(i).pos.Y, 55, 55, 0, Color.FromArgb(255, 236, 39, 81))
                                ' The text box is moved left by 75 and up by 40, both scaled by
                                ' the screen coefficients, and is 105 by 55 in size with centred
                                ' text.
                                e.Graphics.DrawText(targetsListDarts(i).health, New RectangleF(targetsListDarts(i).pos.X - 75 * myNatives.getWidthCoef(), targetsListDarts(i).pos.Y - 40 * myNatives.getHeightCoef(), 105, 55), TextAlignment.Center, Color.FromArgb(255, 236, 39, 81), targetFont)
                            End If
                        Next
                    Catch
                        'no Exception message
                        'changing resolutions while running the script may cause an exception
                    End Try
                End If

            Catch
                'no Exception message
                'changing resolutions while running the script may cause an exception
            End Try
#End Region
#Region "Draw Missile Targets"
            Try
                ' Half the width of the rocket marker, scaled to the screen; for example, a width
                ' coefficient of 1.5 gives 45.
                Dim halfRocketSize As Double = 30 * myNatives.getWidthCoef()
                ' Only rockets that have been launched and are flagged visible get a marker.
                For Each transformer As TSuperGuy In TSuperGuyList
                    If transformer.bLaunched Then
                        If transformer.rocketVisible Then
                            ' The four lines join left to top, top to right, right to bottom and
                            ' bottom to left, so together they form a red diamond around
                            ' rocketPos2D.
                            e.Graphics.DrawLine(transformer.rocketPos2D.X - halfRocketSize, transformer.rocketPos2D.Y, transformer.rocketPos2D.X, transformer.rocketPos2D.Y - halfRocketSize, 4, Color.FromArgb(150, 255, 0, 0))
                            e.Graphics.DrawLine(transformer.rocketPos2D.X, transformer.rocketPos2D.Y - halfRocketSize, transformer.rocketPos2D.X + halfRocketSize, transformer.rocketPos2D.Y, 4, Color.FromArgb(150, 255, 0, 0))

                            e.Graphics.DrawLine(transformer.rocketPos2D.X + halfRocketSize, transformer.rocketPos2D.Y, transformer.rocketPos2D.X, transformer.rocketPos2D.Y + halfRocketSize, 4, Color.FromArgb(150, 255, 0, 0))
                            e.Graphics.DrawLine(transformer.rocketPos2D.X, transformer.rocketPos2D.Y + halfRocketSize, transformer.rocketPos2D.X - halfRocketSize, transformer.rocketPos2D.Y, 4, Color.FromArgb(150, 255, 0, 0))
                        End If
                    End If
                Next
            Catch
                'no Exception message
                'changing resolutions while running the script may cause an exception
            End Try
#End Region
        End If

#Region "Draw HUD"

        'first time draw sprites
        If bArmorON AndAlso bFirstDraw Then
            ' The flag is cleared before the calls, so this block runs once for each time the flag
            ' is set true.
            bFirstDraw = False
            ' Every HUD texture is passed to firstDraw once, in this fixed order.
            firstDraw(e, texCannon)
            firstDraw(e, texChestRep)
            firstDraw(e, texCrossHair)
            firstDraw(e, texDarts)
            firstDraw(e, texHandRep)
            firstDraw(e, texHUD)
            firstDraw(e, texHUD_ThrusterBar)
            firstDraw(e, texHUDBottom)
            firstDraw(e, texHUDBottonIcon1)
            firstDraw(e, texHUDBottonIcon1_2)
            firstDraw(e, texHUDBottonIcon2)
            firstDraw(e, texHUDBottonIcon2_2)
            firstDraw(e, texHUDBottonIcon3)
            firstDraw(e, texHUDBottonIcon3_2)
            firstDraw(e, texHUDBottonIcon3_3)
            firstDraw(e, texHUDBottonIcon3_4)
            firstDraw(e, texHUDBottonIcon4)
            firstDraw(e, texHUDBottonIcon4_2)
            firstDraw(e, texHUDBottonIcon5)
            firstDraw(e, texHUDBottonIcon5_2)
            firstDraw(e, texHUDHeartIndicator)
            firstDraw(e, texHUDLeft)
            firstDraw(e, texHUDLEFT_FlightMode)
            firstDraw(e, texHUDLEFT_MissileAlarm)
            firstDraw(e, texHUDRight)
            firstDraw(e, texHUDRIGHT_Damage)
            firstDraw(e, texHUDRight_FlightMode)
            firstDraw(e, texHudRing)
            firstDraw(e, texHUDTop)
            firstDraw(e, texRockets)

            ' The digit textures used later by drawSpriteNumber go through the same one-time call.
            For Each texNumberJarvis As TTexNumber In texNumbers
                firstDraw(e, texNumberJarvis.tex)
            Next

            ' Only armors with drawTexture set get their menu picture drawn, at the top-left
            ' corner and just 2 by 2 in size.
            For Each armor As TArmor In TArmorList
                If armor.drawTexture Then
                    drawSpriteAux2(e, armor.texMenu, 0, 0, 2, 2, 0, Color.White, True)
                End If
            Next
        End If

        ' With textures turned off, a line crosshair replaces the textured HUD, but only while
        ' aiming and alive.
        If bArmorON AndAlso Not bDrawTextures AndAlso bAimDown AndAlso Player.Character.Health > 0 Then
            ' Each arm is drawn twice, one unit apart, in a light blue and a dark blue; a short
            ' red dash from 837 to 843 then marks the centre.
            drawLineAux(e, 825, 524, 855, 524, 2, Color.FromArgb(100, 150, 200, 255))
            drawLineAux(e, 825, 525, 855, 525, 2, Color.FromArgb(100, 0, 0, 200))
            drawLineAux(e, 839, 517, 839, 533, 2, Color.FromArgb(100, 150, 200, 255))
            drawLineAux(e, 840, 517, 840, 533, 2, Color.FromArgb(100, 0, 0, 200))

            drawLineAux(e, 837, 525, 843, 525, 2, Color.FromArgb(100, 255, 0, 0))
        End If

        ' The textured HUD needs the armor on, textures enabled and health above zero.
        If bArmorON AndAlso bDrawTextures AndAlso Player.Character.Health > 0 Then
            ' HUD index 4 skips everything in this block; only the aiming crosshair further down
            ' is still drawn.
            If HUDIndex <> 4 Then
                Dim color1 As Color = Color.White
                Dim color2 As Color = Color.White
                ' After damageTime is reset elsewhere, it climbs 10 on each pass and is capped at
                ' 255, which fades the tint from red back to white. For example, from 0 it takes
                ' 26 passes (250 then 260, capped to 255). A value of 100 gives the colour (255,
                ' 255, 100, 100).
                If damageTime < 255 Then 'Draws Damage marker
                    damageTime = damageTime + 10
                    If damageTime > 255 Then
                        damageTime = 255
                    End If
                    color1 = Color.FromArgb(255, 255, damageTime, damageTime)
                    color2 = Color.FromArgb(255, 255, damageTime, damageTime)
                End If

                'draw HUD
                e.Graphics.DrawSprite(texHUDLeft, 120 * width_Coef, 520 * height_Coef, 300 * height_Coef, 1060 * height_Coef, 0, color1)
                ' The flight-mode and missile-alarm overlays on the left panel exist only in HUD 2
                ' and 3.
                If HUDIndex = 2 OrElse HUDIndex = 3 Then
                    If flying Then
                        e.Graphics.DrawSprite(texHUDLEFT_FlightMode, 150 * width_Coef, 520 * height_Coef, 400 * height_Coef, 1060 * height_Coef, 0, color1)
                    End If
                    If bMissileAlarm Then
                        e.Graphics.DrawSprite(texHUDLEFT_MissileAlarm, 150 * width_Coef, 520 * height_Coef, 500 * height_Coef, 1060 * height_Coef, 0, color1)
                    End If
                    ' The alarm is cleared after each pass, so the overlay stays visible only
                    ' while other code keeps setting bMissileAlarm again.
                    bMissileAlarm = False
                End If

                ' The right panel sits at y 520 in HUD 1, at y 570 in HUD 2, and is larger at
                ' (1300, 800) in HUD 3.
                If HUDIndex = 1 Then
                    e.Graphics.DrawSprite(texHUDRight, 1550 * width_Coef, 520 * height_Coef, 400 * height_Coef, 1060 * height_Coef, 0, color1)
                ElseIf HUDIndex = 2 Then
                    e.Graphics.DrawSprite(texHUDRight, 1550 * width_Coef, 570 * height_Coef, 400 * height_Coef, 1060 * height_Coef, 0, color1)
                    ' Below 500 health, the flag flips on every pass, so the damage overlay shows
                    ' on every other pass; the same flag also picks bottom icon 5 further down.
                    If Player.Character.Health < 500 Then
                        If bDrawDamageIndicator Then
                            e.Graphics.DrawSprite(texHUDRIGHT_Damage, 1550 * width_Coef, 570 * height_Coef, 400 * height_Coef, 1060 * height_Coef, 0, color1)
                        End If
                        bDrawDamageIndicator = Not bDrawDamageIndicator
                    End If
                ElseIf HUDIndex = 3 Then
                    e.Graphics.DrawSprite(texHUDRight, 1300 * width_Coef, 800 * height_Coef, 800 * height_Coef, 1000 * height_Coef, 0, color1)
                    If Player.Character.Health < 500 Then
                        If bDrawDamageIndicator Then
                            e.Graphics.DrawSprite(texHUDRIGHT_Damage, 1301 * width_Coef, 800 * height_Coef, 810 * height_Coef, 1010 * height_Coef, 0, color1)
                        End If
                        bDrawDamageIndicator = Not bDrawDamageIndicator
                    End If
                End If

                ' Sprite sizes use height_Coef for both width and height, so sprites keep their
                ' proportions when the aspect ratio changes; X positions still use width_Coef.
                e.Graphics.DrawSprite(texHUDTop, 840 * width_Coef, 70 * height_Coef, 1680 * height_Coef, 100 * height_Coef, 0, color1)

                ' HUD 1 draws one plain bottom bar. The other HUDs stack several icon layers, all
                ' centred at (960, 970), and each layer picks its variant from the current state.
                If HUDIndex = 1 Then
                    e.Graphics.DrawSprite(texHUDBottom, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 100 * height_Coef, 0, color1)
                Else
                    ' The first icon layer switches to its second variant while aiming.
                    If Not bAimDown Then
                        e.Graphics.DrawSprite(texHUDBottonIcon1, 960 * width_Coef, 970 * height_Coef, 1300 * height_Coef, 130 * height_Coef, 0, color1)
                    Else
                        e.Graphics.DrawSprite(texHUDBottonIcon1_2, 960 * width_Coef, 970 * height_Coef, 1300 * height_Coef, 130 * height_Coef, 0, color1)
                    End If

                    ' The second layer shows a lock variant while bAnTargetLocked is set.
                    If bAnTargetLocked Then
                        e.Graphics.DrawSprite(texHUDBottonIcon2_2, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    Else
                        e.Graphics.DrawSprite(texHUDBottonIcon2, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    End If

                    ' The third layer shows flight speed bands. Not flying gives the base icon.
                    ' When flying, speed at or below speedSlow gives variant 2, mySpeed below
                    ' speedFast gives variant 3, and anything else gives variant 4.
                    If Not flying Then
                        e.Graphics.DrawSprite(texHUDBottonIcon3, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    Else
                        If myRealSpeed <= speedSlow Then
                            e.Graphics.DrawSprite(texHUDBottonIcon3_2, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                        ElseIf mySpeed < speedFast Then
                            e.Graphics.DrawSprite(texHUDBottonIcon3_3, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                        Else
                            e.Graphics.DrawSprite(texHUDBottonIcon3_4, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                        End If

                        ' In HUD 3 the thruster bars grow as columns at x 115 to 175, each column
                        ' made of four stacked sprites. Column 115 is always drawn. Column 130
                        ' needs sprint or speed above speedSlow, 145 needs speed above 0.8 ×
                        ' speedFast, 160 needs speed of at least speedFast, and 175 needs speed
                        ' above twice speedFast.
                        If HUDIndex = 3 Then
                            e.Graphics.DrawSprite(texHUDRight_FlightMode, 1300 * width_Coef, 800 * height_Coef, 800 * height_Coef, 1000 * height_Coef, 0, color1)
                            e.Graphics.DrawSprite(texHUD_ThrusterBar, 115 * width_Coef, 485 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                            e.Graphics.DrawSprite(texHUD_ThrusterBar, 115 * width_Coef, 545 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                            e.Graphics.DrawSprite(texHUD_ThrusterBar, 115 * width_Coef, 605 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                            e.Graphics.DrawSprite(texHUD_ThrusterBar, 115 * width_Coef, 665 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)

                            ' For example, with speedFast 100 and speedSlow below 90, a speed of
                            ' 90 lights columns 115, 130 and 145 only.
                            If bSprintDown OrElse myRealSpeed > speedSlow Then
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 130 * width_Coef, 485 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 130 * width_Coef, 545 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 130 * width_Coef, 605 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 130 * width_Coef, 665 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                            End If
                            If myRealSpeed > speedFast * 0.8 Then
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 145 * width_Coef, 485 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 145 * width_Coef, 545 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 145 * width_Coef, 605 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 145 * width_Coef, 665 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                            End If
                            If myRealSpeed >= speedFast Then
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 160 * width_Coef, 485 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 160 * width_Coef, 545 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 160 * width_Coef, 605 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                e.Graphics.DrawSprite(texHUD_ThrusterBar, 160 * width_Coef, 665 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)

                                If myRealSpeed > speedFast * 2 Then
                                    e.Graphics.DrawSprite(texHUD_ThrusterBar, 175 * width_Coef, 485 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                    e.Graphics.DrawSprite(texHUD_ThrusterBar, 175 * width_Coef, 545 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                    e.Graphics.DrawSprite(texHUD_ThrusterBar, 175 * width_Coef, 605 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                    e.Graphics.DrawSprite(texHUD_ThrusterBar, 175 * width_Coef, 665 * height_Coef, 25 * height_Coef, 50 * height_Coef, 0, color1)
                                End If
                            End If
                        End If
                    End If

                    ' The fourth layer uses its lit variant while any of the three menus is open.
                    If bShowMenu OrElse bShowArmorMenu OrElse bShowArmorOptionsMenu Then
                        e.Graphics.DrawSprite(texHUDBottonIcon4_2, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    Else
                        e.Graphics.DrawSprite(texHUDBottonIcon4, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    End If

                    ' The fifth layer follows the same blink flag as the damage overlay, and only
                    ' below 500 health.
                    If bDrawDamageIndicator AndAlso Player.Character.Health < 500 Then
                        e.Graphics.DrawSprite(texHUDBottonIcon5_2, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    Else
                        e.Graphics.DrawSprite(texHUDBottonIcon5, 960 * width_Coef, 970 * height_Coef, 1400 * height_Coef, 130 * height_Coef, 0, color1)
                    End If
                End If

                ' The weapon selector places five icons around (840, 525). The icon for the
                ' current gunMode is larger and uses the HUD colour; the others are smaller and
                ' grey.
                If bShowingWeaponSelector Then
                    drawSpriteAux2(e, texWSelect, 840, 525, 300, 300, 0, color1, False)

                    If gunMode = gunMode_Bullets Then
                        drawSpriteAux2(e, texCannon, 840, 410, 80, 80, 0, color1, False)
                    Else
                        drawSpriteAux2(e, texCannon, 840, 410, 60, 60, 0, Color.FromArgb(255, 100, 100, 100), False)
                    End If

                    If gunMode = gunMode_Darts Then
                        drawSpriteAux2(e, texDarts, 950, 490, 80, 80, 0, color1, False)
                    Else
                        drawSpriteAux2(e, texDarts, 950, 490, 50, 50, 0, Color.FromArgb(255, 100, 100, 100), False)
                    End If

                    If gunMode = gunMode_Rockets Then
                        drawSpriteAux2(e, texRockets, 910, 612, 70, 70, 0, color1, True)
                    Else
                        drawSpriteAux2(e, texRockets, 910, 612, 50, 50, 0, Color.FromArgb(255, 100, 100, 100), False)
                    End If

                    If gunMode = gunMode_RepHand Then
                        drawSpriteAux2(e, texHandRep, 775, 612, 80, 80, 0, color1, False)
                    Else
                        drawSpriteAux2(e, texHandRep, 775, 612, 50, 50, 0, Color.FromArgb(255, 100, 100, 100), False)
                    End If

                    If gunMode = gunMode_RepChest Then
                        drawSpriteAux2(e, texChestRep, 730, 495, 80, 80, 0, color1, False)
                    Else
                        drawSpriteAux2(e, texChestRep, 730, 495, 50, 50, 0, Color.FromArgb(255, 100, 100, 100), False)
                    End If

                End If

                'rings
                drawSpriteAux2(e, texHudRing, 200, 880, 334, 334, hudRotation, color1, False)
                ' The ring turns by 0.01 plus speed/500 on each pass; for example, a speed of 100
                ' adds 0.21. Once the value passes 360 it goes back to 0.
                hudRotation += 0.01 + 1 * myRealSpeed / 500
                If hudRotation > 360 Then
                    hudRotation = 0
                End If

                'Speed indicator
                If Player.Character.Health < 35 * Player.Character.MaxHealth / 100 Then
                    ' Below 35% of MaxHealth the gauge turns red, and color2 turns red too, which
                    ' also colours the energy bars and the health number. For example, a MaxHealth
                    ' of 1000 turns red below 350.
                    drawSpriteAux2(e, texHUD, 200, 864, 367, 325, 0, Color.Red, False)
                    color2 = Color.Red
                Else
                    drawSpriteAux2(e, texHUD, 200, 864, 367, 325, 0, color1, False)
                End If
                ' Health is scaled as parts of 1000 to a 0–100 figure, and the division result is
                ' rounded when stored in the Int16. For example, health 437 gives 43.7, stored as
                ' 44.
                Dim my_EnergyCore As Int16 = Player.Character.Health * 100 / 1000

                ' Each bar needs the energy value to beat its threshold, from 1 up to 95 in steps
                ' of 5, and each bar is rotated and placed along an arc. A value of 44 passes
                ' thresholds 1 through 40, which draws 9 bars.
                If my_EnergyCore > 1 Then
                    drawSpriteAux2(e, texBar, 139, 767, 10, 59, Helper.DegreeToRadian(-29), color2, False)
                End If
                If my_EnergyCore > 5 Then
                    drawSpriteAux2(e, texBar, 149, 762, 10, 58, Helper.DegreeToRadian(-23), color2, False)
                End If
                If my_EnergyCore > 10 Then
                    drawSpriteAux2(e, texBar, 161, 758, 10, 57, Helper.DegreeToRadian(-15), color2, False)
                End If
                If my_EnergyCore > 15 Then
                    drawSpriteAux2(e, texBar, 173, 756, 10, 56, Helper.DegreeToRadian(-10), color2, False)
                End If
                If my_EnergyCore > 20 Then
                    drawSpriteAux2(e, texBar, 185, 755, 10, 55, Helper.DegreeToRadian(-3), color2, False)
                End If
                If my_EnergyCore > 25 Then
                    drawSpriteAux2(e, texBar, 195, 755, 10, 54, Helper.DegreeToRadian(-1), color2, False)
                End If
                If my_EnergyCore > 30 Then
                    drawSpriteAux2(e, texBar, 206, 756, 10, 53, Helper.DegreeToRadian(3), color2, False)
                End If
                If my_EnergyCore > 35 Then
                    drawSpriteAux2(e, texBar, 217, 758, 10, 52, Helper.DegreeToRadian(7), color2, False)
                End If
                If my_EnergyCore > 40 Then
                    drawSpriteAux2(e, texBar, 228, 760, 10, 51, Helper.DegreeToRadian(13), color2, False)
                End If
                If my_EnergyCore > 45 Then
                    drawSpriteAux2(e, texBar, 238, 764, 10, 50, Helper.DegreeToRadian(16), color2, False)
                End If
                If my_EnergyCore > 50 Then
                    drawSpriteAux2(e, texBar, 248, 768, 10, 49, Helper.DegreeToRadian(21), color2, False)
                End If
                If my_EnergyCore > 55 Then
                    drawSpriteAux2(e, texBar, 258, 773, 10, 48, Helper.DegreeToRadian(27), color2, False)
                End If
                If my_EnergyCore > 60 Then
                    drawSpriteAux2(e, texBar, 268, 779, 10, 47, Helper.DegreeToRadian(33), color2, False)
                End If
                If my_EnergyCore > 65 Then
                    drawSpriteAux2(e, texBar, 277, 786, 10, 46, Helper.DegreeToRadian(39), color2, False)
                End If
                If my_EnergyCore > 70 Then
                    drawSpriteAux2(e, texBar, 285, 793, 10, 45, Helper.DegreeToRadian(42), color2, False)
                End If
                If my_EnergyCore > 75 Then
                    drawSpriteAux2(e, texBar, 293, 801, 10, 44, Helper.DegreeToRadian(47), color2, False)
                End If
                If my_EnergyCore > 80 Then
                    drawSpriteAux2(e, texBar, 300, 810, 10, 43, Helper.DegreeToRadian(53), color2, False)
                End If
                If my_EnergyCore > 85 Then
                    drawSpriteAux2(e, texBar, 305, 820, 10, 42, Helper.DegreeToRadian(58), color2, False)
                End If
                If my_EnergyCore > 90 Then
                    drawSpriteAux2(e, texBar, 310, 829, 10, 41, Helper.DegreeToRadian(62), color2, False)
                End If
                If my_EnergyCore > 95 Then
                    drawSpriteAux2(e, texBar, 315, 839, 10, 40, Helper.DegreeToRadian(66), color2, False)
                End If

                'life percent
                drawSpriteNumber(e, Player.Character.Health, 205, 715, 8, 1, color2, Color.LightGray)

                'weapon heat indicator
                Dim myColor As Color = color1
                ' Stays 0 if gunMode matches none of the five modes, and then all seven heat bars
                ' are drawn.
                Dim actualWeaponHeat As Int16

                ' Each mode turns the heat colour red once its heat plus a fixed amount would go
                ' over 100. For bullets that means heat above 84; the amounts for the other modes
                ' are 20, 10, 40 and 55.
                If gunMode = gunMode_Bullets Then
                    actualWeaponHeat = weaponHeat0
                    If weaponHeat0 + 16 > 100 Then
                        myColor = Color.Red
                    End If
                End If
                If gunMode = gunMode_Darts Then
                    actualWeaponHeat = weaponHeat1
                    If weaponHeat1 + 20 > 100 Then
                        myColor = Color.Red
                    End If
                End If
                If gunMode = gunMode_Rockets Then
                    actualWeaponHeat = weaponHeat2
                    If weaponHeat2 + 10 > 100 Then
                        myColor = Color.Red
                    End If
                End If
                If gunMode = gunMode_RepHand Then
                    actualWeaponHeat = weaponHeat3
                    If weaponHeat3 + 40 > 100 Then
                        myColor = Color.Red
                    End If
                End If
                If gunMode = gunMode_RepChest Then
                    actualWeaponHeat = weaponHeat4
                    If weaponHeat4 + 55 > 100 Then
                        myColor = Color.Red
                    End If
                End If

                ' On passes where bBlinkWeaponHeat is set, the bars use myColor; on the other
                ' passes they are white. When overheated, the bars therefore flash between red and
                ' white.
                If bBlinkWeaponHeat Then
                    ' The number of bars drawn is how many of the thresholds the remaining
                    ' capacity (100 minus heat) beats. For example, heat 50 leaves 50, which beats
                    ' 15, 28, 32 and 46, so 4 bars are drawn.
                    If 100 - actualWeaponHeat > 15 Then
                        drawSpriteAux2(e, texBar, 60, 880, 10, 71, Helper.DegreeToRadian(-87), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 28 Then
                        drawSpriteAux2(e, texBar, 60, 891, 10, 72, Helper.DegreeToRadian(-92), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 32 Then
                        drawSpriteAux2(e, texBar, 60, 902, 10, 73, Helper.DegreeToRadian(-96), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 46 Then
                        drawSpriteAux2(e, texBar, 61, 912, 10, 73, Helper.DegreeToRadian(-100), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 60 Then
                        drawSpriteAux2(e, texBar, 63, 921, 10, 73, Helper.DegreeToRadian(-104), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 74 Then
                        drawSpriteAux2(e, texBar, 65, 930, 10, 73, Helper.DegreeToRadian(-109), myColor, False)
                    End If
                    If 100 - actualWeaponHeat > 88 Then
                        drawSpriteAux2(e, texBar, 68, 938, 10, 73, Helper.DegreeToRadian(-112), myColor, False)
                    End If
                Else
                    If 100 - actualWeaponHeat > 15 Then
                        drawSpriteAux2(e, texBar, 60, 880, 10, 71, Helper.DegreeToRadian(-87), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 28 Then
                        drawSpriteAux2(e, texBar, 60, 891, 10, 72, Helper.DegreeToRadian(-92), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 32 Then
                        drawSpriteAux2(e, texBar, 60, 902, 10, 73, Helper.DegreeToRadian(-96), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 46 Then
                        drawSpriteAux2(e, texBar, 61, 912, 10, 73, Helper.DegreeToRadian(-100), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 60 Then
                        drawSpriteAux2(e, texBar, 63, 921, 10, 73, Helper.DegreeToRadian(-104), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 74 Then
                        drawSpriteAux2(e, texBar, 65, 930, 10, 73, Helper.DegreeToRadian(-109), Color.White, False)
                    End If
                    If 100 - actualWeaponHeat > 88 Then
                        drawSpriteAux2(e, texBar, 68, 938, 10, 73, Helper.DegreeToRadian(-112), Color.White, False)
                    End If
                End If
                ' Flipped once per pass, so the blink follows the redraw rate.
                bBlinkWeaponHeat = Not bBlinkWeaponHeat

                'draw weapon
                If gunMode = gunMode_Bullets Then
                    ' The icon for the current gun mode is drawn at (65, 837); each mode has its
                    ' own size.
                    drawSpriteAux2(e, texCannon, 65, 837, 70, 70, 0, color1, False)
                ElseIf gunMode = gunMode_Darts Then
                    drawSpriteAux2(e, texDarts, 65, 837, 60, 60, 0, color1, False)
                ElseIf gunMode = gunMode_Rockets Then
                    drawSpriteAux2(e, texRockets, 65, 837, 60, 60, 0, color1, False)
                ElseIf gunMode = gunMode_RepHand Then
                    drawSpriteAux2(e, texHandRep, 65, 837, 90, 90, 0, color1, False)
                ElseIf gunMode = gunMode_RepChest Then
                    drawSpriteAux2(e, texChestRep, 65, 837, 80, 80, 0, color1, True)
                End If

                'draw altitude
                Try
                    ' The altitude text moves further right as the number of digits before the
                    ' decimal point grows: 295, 300, 305 and then 310 at 1000 and above. The full
                    ' ToString form of Z is passed through.
                    If Player.Character.Position.Z < 10 Then
                        drawSpriteNumber(e, Player.Character.Position.Z.ToString(), 295, 930, 10, 1, color1, Color.LightGray)
                    ElseIf Player.Character.Position.Z < 100 Then
                        drawSpriteNumber(e, Player.Character.Position.Z.ToString(), 300, 932, 10, 1, color1, Color.LightGray)
                    ElseIf Player.Character.Position.Z < 1000 Then
                        drawSpriteNumber(e, Player.Character.Position.Z.ToString(), 305, 935, 10, 1, color1, Color.LightGray)
                    Else
                        drawSpriteNumber(e, Player.Character.Position.Z.ToString(), 310, 937, 10, 1, color1, Color.LightGray)
                    End If
                Catch
                    'no Exception message
                    'changing resolutions while running the script may cause an exception
                End Try

                'draw speed
                If myRealSpeed < 10 Then
                    ' Speed uses the same digit-based shift: x is 277 below 10, 285 below 100, and
                    ' 289 otherwise.
                    drawSpriteNumber(e, myRealSpeed, 277, 962, 25, 1, color1, Color.LightGray)
                ElseIf myRealSpeed < 100 Then 'Draws speedometer
                    drawSpriteNumber(e, myRealSpeed, 285, 965, 25, 1, color1, Color.LightGray)
                Else
                    drawSpriteNumber(e, myRealSpeed, 289, 968, 25, 1, color1, Color.LightGray)
                End If

            End If
            ' The aiming crosshair sprite is drawn even in HUD 4, because this check sits outside
            ' the HUDIndex test.
            If bAimDown Then
                drawSpriteAux(e, texCrossHair, 840, 525, 75, 75, 0, Color.White, True)
            End If
        End If
#End Region

#Region "Draw Menu"
        ' A running Y offset for menu rows, which also places the controls legend below whichever
        ' menu is shown.
        Dim myMenuJump As Int16 = 0

        If bShowMenu Then
            ' The highlight box moves 30 units for each step of menuIndex, the same spacing as the
            ' text rows below.
            e.Graphics.DrawRectangle(178 * width_Coef, (61 + 30 * menuIndex) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(200, 0, 200, 255))
            drawTextAuxEffect(e, "Armors", 30, 50, Color.LightBlue)
            If Not bGodMode Then
                drawTextAuxEffect(e, "Invincible Iron Man: Off", 30, 80, Color.LightBlue)
            Else
                drawTextAuxEffect(e, "Invincible Iron Man: On", 30, 80, Color.LightBlue)
            End If
            If Not bNoWanted Then
                drawTextAuxEffect(e, "Never wanted mode: Off", 30, 110, Color.LightBlue)
            Else
                drawTextAuxEffect(e, "Never wanted mode: On", 30, 110, Color.LightBlue)
            End If
            drawTextAuxEffect(e, "Spawn ally", 30, 140, Color.LightBlue)
            drawTextAuxEffect(e, "Spawn enemy", 30, 170, Color.LightBlue)
            drawTextAuxEffect(e, "Actual HUD: " & HUDName, 30, 200, Color.LightBlue)
            ' Shows the inverse of bNoFlightCollisionDetection, so True means collision is on.
            drawTextAuxEffect(e, "Flight collision: " & (Not bNoFlightCollisionDetection).ToString(), 30, 230, Color.LightBlue)
            drawTextAuxEffect(e, "J.A.R.V.I.S. volume: " & Math.Round(jarvisVolume, 1).ToString(), 30, 260, Color.LightBlue)
            drawTextAuxEffect(e, "Current armor config", 30, 290, Color.LightBlue)
            If bUseCustomAnims Then
                drawTextAuxEffect(e, "Use custom animations by Qorvex92: Yes", 30, 320, Color.LightBlue)
            Else
                drawTextAuxEffect(e, "Use custom animations by Qorvex92: No", 30, 320, Color.LightBlue)
            End If
            ' When bCreateSafeHouse is false, an extra warp row takes y 350 and Close moves down
            ' to 410; otherwise Close takes y 350.
            If Not bCreateSafeHouse Then
                drawTextAuxEffect(e, "Warp to Stark Tower", 30, 350, Color.LightBlue)
                drawTextAuxEffect(e, "Close", 30, 380 + 30, Color.LightBlue)
            Else
                drawTextAuxEffect(e, "Close", 30, 350, Color.LightBlue)
            End If
            ' Sets the offset so the controls legend starts at 40 + 320 + 50 = 410.
            myMenuJump = 320
        ElseIf bShowArmorMenu Then
            ' A dead player closes the armor menu, and the Return skips the rest of this pass,
            ' including the message tick.
            If Player.Character.Health <= 0 Then
                bShowArmorMenu = False
                Return
            End If
            ' Shows a window of 16 rows that ends at the selected armor once the selection passes
            ' 15. For example, index 20 shows armors 5 to 20, with the selection in the last row.
            Dim myArmorIndex As Int16
            myArmorIndex = armorMenuIndex - 15
            If myArmorIndex < 0 Then
                myArmorIndex = 0
            End If
            ' myMenuJump goes up by 30 for every slot, including slots past the end of the list,
            ' so the space below the window stays the same size.
            For i As Int16 = myArmorIndex To myArmorIndex + 15
                If i < TArmorList.Count Then
                    If i = armorMenuIndex Then
                        e.Graphics.DrawRectangle(178 * width_Coef, (51 + myMenuJump) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(200, 0, 200, 255))
                        If TArmorList(i).drawTexture Then
                            drawSpriteAux2(e, TArmorList(i).texMenu, 600, 262 + myMenuJump, 400, 400, 0, Color.White, True)
                        End If
                    End If
                    drawTextAuxEffect(e, TArmorList(i).name, 30, 40 + myMenuJump, Color.LightBlue)
                End If
                myMenuJump += 30
            Next
            ' An index equal to Count means the one-past-the-end entry, which is marked by a
            ' double underline below the last slot instead of a box.
            If armorMenuIndex = TArmorList.Count Then
                drawLineAux(e, 30, 62 + myMenuJump, 270, 64 + myMenuJump, 3, Color.Blue)
                drawLineAux(e, 30, 62 + myMenuJump, 270, 62 + myMenuJump, 3, Color.LightBlue)
            End If
        ElseIf bShowArmorOptionsMenu AndAlso bArmorON AndAlso Exists(playerArmor) Then
            'draw selection box
            If armorOptionsMenuIndex < 12 Then
                ' Rows 0–5 sit right under one another. Rows 6–11 are shifted one row down,
                ' because the "Back thrusters config" header takes a row that cannot be selected.
                ' For example, index 6 puts the box at 81 + 180 = 261, which matches the "X
                ' offset" text row.
                If armorOptionsMenuIndex < 6 Then
                    e.Graphics.DrawRectangle(178 * width_Coef, (51 + 30 * armorOptionsMenuIndex) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(200, 0, 200, 255))
                Else
                    e.Graphics.DrawRectangle(178 * width_Coef, (81 + 30 * armorOptionsMenuIndex) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(200, 0, 200, 255))
                End If
            End If
            drawTextAuxEffect(e, "Hand cannon: " & playerArmor.handCannon.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "Shoulder cannon: " & playerArmor.shoulderCannon.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "Super cannon: " & playerArmor.superCannon.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "Hand thrusters: " & playerArmor.bHandThrusters.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "Foot thrusters: " & playerArmor.bFootThrusters.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "Back thrusters: " & playerArmor.bBackThrusters.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "  Back thrusters config:", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   X offset: " & playerArmor.back_rep_x_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Y offset: " & playerArmor.back_rep_y_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Z offset: " & playerArmor.back_rep_z_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   X rot.: " & playerArmor.back_rep_x_rot_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Y rot.: " & playerArmor.back_rep_y_rot_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Z rot.: " & playerArmor.back_rep_z_rot_off.ToString(), 30, 40 + myMenuJump, Color.LightBlue)
            ' Adds a 40-unit gap before "Done!". After twelve 30-unit steps the offset is 400, so
            ' the text sits at 440 and, at index 12, the box at 451.
            myMenuJump += 40
            If armorOptionsMenuIndex = 12 Then
                e.Graphics.DrawRectangle(178 * width_Coef, (51 + myMenuJump) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(200, 0, 200, 255))
            End If
            drawTextAuxEffect(e, "Done!", 30, 40 + myMenuJump, Color.LightBlue)
        ElseIf bShowArmorOptionsMenu Then
            ' Shown when the options menu is open but the armor is off or playerArmor does not
            ' exist.
            drawTextAuxEffect(e, "Error reading player armor data", 30, 40 + myMenuJump, Color.LightBlue)
        End If

        ' The controls legend is added under whichever menu is open, starting 50 units below the
        ' last offset.
        If bShowMenu OrElse bShowArmorMenu OrElse bShowArmorOptionsMenu Then
            myMenuJump += 50
            drawTextAuxEffect(e, "Controls:", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Up/Down: Select armor", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   Enter: Switch to selected item  -  Backspace: Previous menu", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "XBox 360 Controls:", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   D-Pad Up/Down - Select armor", 30, 40 + myMenuJump, Color.LightBlue)
            myMenuJump += 30
            drawTextAuxEffect(e, "   A: Switch to selected item  -  B: Previous menu", 30, 40 + myMenuJump, Color.LightBlue)
        End If
#End Region

        ' The message is ticked last, so it is drawn over everything else from this pass.
        If Exists(DisplayMessage) Then
            DisplayMessage.Tick(e)
        End If

    End Sub

End Class
