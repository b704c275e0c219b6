' Steers launched darts toward their targets each tick, arms them once they are clear of the
' player, and resolves each impact as either direct ped damage or an explosion before hiding the
' dart and removing it from LaunchedDartsList. Per-frame helpers sit alongside it: key polling
' into shared b*Down flags, a frame-rate scale for timers, sound and particle-effect handle
' housekeeping, and drawing wrappers that multiply reference-layout coordinates by width_Coef and
' height_Coef. Dart timeouts advance by intervalFix. Hit effects release particle handles through
' stopPTFX, which zeroes them so later calls do nothing.
Imports GTA
Imports System.Drawing

Partial Public Class IronMan
    Inherits Script

    ''' <summary>
    ''' Walks the list from the end so that RemoveAt(i) on a detonated dart never shifts an entry
    ''' still to be visited. Each launched dart passes through three phases per tick: steering,
    ''' arming once it is more than 2 units from the player, and detonation on a recorded collision
    ''' or once timeOut reaches 2000.
    ''' </summary>
    Private Sub checkDartsCollision()
        For i As Int16 = LaunchedDartsList.Count - 1 To 0 Step -1
            Dim TTempDataDart As TDarts = LaunchedDartsList(i)

            If TTempDataDart.launched Then
                ' With no living target of any kind, the dart just keeps being pushed along its
                ' launch direction with force 15.
                If Not Exists(TTempDataDart.target) AndAlso Not Exists(TTempDataDart.targetVeh) AndAlso Not Exists(TTempDataDart.targetSuperGuy) Then
                    TTempDataDart.dart.ApplyForce(TTempDataDart.initial_direction * 15)

                    Dim rot As Vector3 = GTA.Helper.DirectionToRotation(TTempDataDart.initial_direction, 0)
                    ' The +90 on Y and -90 on Z turn the rotation from DirectionToRotation so the
                    ' dart model points along its flight path. The same correction is repeated
                    ' after steering below.
                    rot.Y = rot.Y + 90
                    rot.Z = rot.Z - 90
                    TTempDataDart.dart.Rotation = rot

                Else
                    ' Re-aims every tick. A ped target is tracked at its head bone. Vehicles and
                    ' SuperGuy targets are tracked only while the dart is still closer to the
                    ' player than the target is, so once the dart has passed them it keeps its
                    ' last heading.
                    If Exists(TTempDataDart.target) Then
                        TTempDataDart.initial_direction = Vector3.Normalize(TTempDataDart.target.GetBonePosition(Bone.Head) - TTempDataDart.dart.Position)
                    ElseIf Exists(TTempDataDart.targetVeh) AndAlso TTempDataDart.dart.Position.DistanceTo(Player.Character.Position) < TTempDataDart.targetVeh.Position.DistanceTo(Player.Character.Position) Then
                        TTempDataDart.initial_direction = Vector3.Normalize(TTempDataDart.targetVeh.Position - TTempDataDart.dart.Position)
                    ElseIf Exists(TTempDataDart.targetSuperGuy) AndAlso TTempDataDart.dart.Position.DistanceTo(Player.Character.Position) < TTempDataDart.targetSuperGuy.Position.DistanceTo(Player.Character.Position) Then
                        TTempDataDart.initial_direction = Vector3.Normalize(TTempDataDart.targetSuperGuy.Position - TTempDataDart.dart.Position)
                    End If


                    ' Beyond 5 units, each target type gets a thrust and jumps to goodDirection.
                    ' Within 5 units, all three checks fall through to the direct velocity
                    ' assignment below.
                    If Exists(TTempDataDart.target) Then
                        If TTempDataDart.dart.Position.DistanceTo(TTempDataDart.target.Position) > 5 Then
                            ' Peds get the weakest thrust, 15 plus a 0.5 lift. Vehicles and
                            ' SuperGuy targets get 25 plus a full WorldUp.
                            TTempDataDart.dart.ApplyForce((TTempDataDart.initial_direction * 15) + (Vector3.WorldUp * 0.5F))
                            GoTo goodDirection
                        End If
                    End If

                    If Exists(TTempDataDart.targetVeh) Then
                        If TTempDataDart.dart.Position.DistanceTo(TTempDataDart.targetVeh.Position) > 5 Then

                            ' Helicopters always get full thrust with lift. Ground vehicles get
                            ' lift only while farther than 20 units, plus a second identical push
                            ' when myRealSpeed exceeds speedSlow. Between 5 and 20 units the push
                            ' has no upward part.
                            If TTempDataDart.targetVeh.Model.isHelicopter Then
                                TTempDataDart.dart.ApplyForce((TTempDataDart.initial_direction * 25) + Vector3.WorldUp)
                            Else
                                If TTempDataDart.dart.Position.DistanceTo(TTempDataDart.targetVeh.Position) > 20 Then
                                    TTempDataDart.dart.ApplyForce((TTempDataDart.initial_direction * 25) + Vector3.WorldUp)
                                    If myRealSpeed > speedSlow Then
                                        TTempDataDart.dart.ApplyForce((TTempDataDart.initial_direction * 25) + Vector3.WorldUp)
                                    End If
                                Else
                                    TTempDataDart.dart.ApplyForce(TTempDataDart.initial_direction * 25)
                                End If
                            End If

                            GoTo goodDirection
                        End If
                    End If

                    If Exists(TTempDataDart.targetSuperGuy) Then
                        If TTempDataDart.dart.Position.DistanceTo(TTempDataDart.targetSuperGuy.Position) > 5 Then
                            TTempDataDart.dart.ApplyForce((TTempDataDart.initial_direction * 25) + Vector3.WorldUp)
                            GoTo goodDirection
                        End If
                    End If

                    ' At close range the velocity is set outright to 25 along the heading instead
                    ' of adding force, so any momentum built up earlier is replaced.
                    TTempDataDart.dart.Velocity = New Vector3(TTempDataDart.initial_direction.X * 25, TTempDataDart.initial_direction.Y * 25, TTempDataDart.initial_direction.Z * 25)

goodDirection:
                    Dim rot As Vector3 = GTA.Helper.DirectionToRotation(TTempDataDart.initial_direction, 0)
                    rot.Y = rot.Y + 90
                    rot.Z = rot.Z - 90
                    TTempDataDart.dart.Rotation = rot
                End If

                ' Collision recording is enabled only once the dart is more than 2 units from the
                ' player, so touching the player right after launch cannot detonate it. Continue
                ' For skips the collision test on the tick the dart arms.
                If Not TTempDataDart.readyToBlowUp Then
                    If TTempDataDart.dart.Position.DistanceTo(Player.Character.Position) > 2 Then
                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", TTempDataDart.dart, True)
                        TTempDataDart.readyToBlowUp = True
                        Continue For
                    End If
                End If

                If TTempDataDart.readyToBlowUp Then
                    ' timeOut grows by intervalFix on each tick without a collision, so a dart
                    ' that touches nothing still resolves once 2000 accumulated units are reached.
                    If Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", TTempDataDart.dart) OrElse TTempDataDart.timeOut >= 2000 Then
                        ' Stops recording and freezes the dart so it stays at the impact point
                        ' while the effects and damage below use its position.
                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", TTempDataDart.dart, False)
                        TTempDataDart.dart.FreezePosition = True

                        stopPTFX(TTempDataDart.PTFXFlight)

                        ' A ped target resolves as a direct hit without an explosion; vehicle and
                        ' SuperGuy targets explode instead.
                        If Exists(TTempDataDart.target) Then
                            stopPTFX(TTempDataDart.PTFXHit)
                            Native.Function.Call("trigger_PTFX", "muz_pistol_large", TTempDataDart.dart.Position.X, TTempDataDart.dart.Position.Y, TTempDataDart.dart.Position.Z, 0, 0, 90.0, 0.5)

                            'Daño al enemigo
                            For Each nearPed As Ped In World.GetPeds(TTempDataDart.dart.Position, 1.5)
                                If Exists(nearPed) Then
                                    If Not nearPed.isDead Then
                                        Dim pedIsSuperGuy As Boolean = False

                                        ' A ped matching an entry's p in TSuperGuyList loses only
                                        ' 50 health per matching entry and skips the regular
                                        ' damage. The Exit For below then ends the search over
                                        ' nearby peds.
                                        For Each SuperGuy As TSuperGuy In TSuperGuyList
                                            If SuperGuy.p = nearPed Then
                                                pedIsSuperGuy = True
                                                SuperGuy.p.Health -= 50

                                            End If
                                        Next

                                        If pedIsSuperGuy Then
                                            Exit For
                                        End If

                                        ' Both points lie on the camera's view line through the
                                        ' ped, 0.2 behind it and 0.5 past it, so the bullet fired
                                        ' between them passes through the ped along the view
                                        ' direction.
                                        Dim damagePoint As Vector3 = nearPed.Position - (GTA.Game.CurrentCamera.Direction * 0.2)
                                        Dim forcePoint As Vector3 = nearPed.Position + GTA.Game.CurrentCamera.Direction * 0.5

                                        nearPed.PreventRagdoll = False
                                        Native.Function.Call("damage_char", nearPed, 150, 1)

                                        If Not Exists(nearPed.CurrentVehicle) Then
                                            Native.Function.Call("FIRE_SINGLE_BULLET", damagePoint.X, damagePoint.Y, damagePoint.Z, forcePoint.X, forcePoint.Y, forcePoint.Z, 75)
                                        End If

                                        If Exists(nearPed.CurrentVehicle) Then
                                            ' In either case, a ped left at 200 health or less
                                            ' after the damage is killed outright.
                                            If nearPed.Health <= 200 Then
                                                nearPed.Die()
                                            End If
                                        Else
                                            If nearPed.Health <= 200 Then
                                                nearPed.Die()
                                            End If
                                        End If

                                        ' Hitting a ped whose PedType is 2 raises the wanted level
                                        ' through changeWantedLevel, unless bNoWanted is set.
                                        If Not bNoWanted Then
                                            If nearPed.PedType = CType(2, PedType) Then
                                                myNatives.changeWantedLevel(2, True)
                                            End If
                                        End If

                                        myNatives.scarePeds(nearPed.Position, 5, 0)
                                        ' Only the first living ped within 1.5 units is damaged.
                                        Exit For
                                    End If
                                End If
                            Next
                        ElseIf Exists(TTempDataDart.targetVeh) OrElse Exists(TTempDataDart.targetSuperGuy) Then
                            'Wanted Level
                            If Not bNoWanted Then
                                ' Any ped with PedType 2 within 6 units of the blast raises the
                                ' wanted level, once per detonation.
                                For Each nearPed As Ped In World.GetPeds(TTempDataDart.dart.Position, 6)
                                    If nearPed.PedType = CType(2, PedType) Then
                                        myNatives.changeWantedLevel(2, True)
                                        Exit For
                                    End If
                                Next
                            End If

                            World.AddExplosion(TTempDataDart.dart.Position, ExplosionType.Rocket, 100)
                            myNatives.scarePeds(TTempDataDart.dart.Position, 25, 0)

                            If Exists(TTempDataDart.targetSuperGuy) Then
                                Dim pedIsSuperGuy As Boolean = False

                                ' The blast affects the SuperGuy only if it is still within 5
                                ' units of the dart; a target that has moved away takes no damage.
                                ' The matching entry gets explosionEffectTime 250.
                                For Each SuperGuy As TSuperGuy In TSuperGuyList
                                    If SuperGuy.p = TTempDataDart.targetSuperGuy Then
                                        If SuperGuy.p.Position.DistanceTo(TTempDataDart.dart.Position) <= 5 Then
                                            pedIsSuperGuy = True
                                        End If
                                    End If
                                    If pedIsSuperGuy Then
                                        SuperGuy.explosionEffectTime = 250
                                        Exit For
                                    End If
                                Next

                                If pedIsSuperGuy Then
                                    TTempDataDart.targetSuperGuy.PreventRagdoll = False
                                    TTempDataDart.targetSuperGuy.ForceRagdoll(5000, False)
                                    TTempDataDart.targetSuperGuy.ApplyForce(TTempDataDart.initial_direction * 3, Vector3.WorldNorth)
                                    ' NextDouble lies in [0, 1), so the loss is 20 plus up to 5,
                                    ' roughly 20 to 25 after conversion to the health value.
                                    TTempDataDart.targetSuperGuy.Health -= 20 + (5 * TRandom.NextDouble)
                                End If
                            End If
                        End If

                        ' Clears the targets and returns the dart's collision recording and
                        ' movement to their normal state before Hide and removal from the launched
                        ' list.
                        TTempDataDart.target = Nothing
                        TTempDataDart.targetVeh = Nothing
                        TTempDataDart.targetSuperGuy = Nothing

                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", TTempDataDart.dart, True)
                        TTempDataDart.dart.FreezePosition = False
                        TTempDataDart.Hide()
                        LaunchedDartsList.RemoveAt(i)
                    Else
                        ' No hit yet, so the timeout advances by the frame-scaled interval. For
                        ' example, if intervalFix returns 20, the dart resolves after 100 such
                        ' ticks.
                        TTempDataDart.timeOut += intervalFix()
                    End If
                End If
            Else
                ' A dart in the list that is not launched is only kept invisible; it is neither
                ' steered nor removed here.
                TTempDataDart.dart.Visible = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Polls each game key once per call into the b*Down fields, so logic reading them within a
    ''' tick sees a single input snapshot.
    ''' </summary>
    Private Sub checkKeys()
        bMoveFDown = Game.isGameKeyPressed(GameKey.MoveForward)
        bMoveBDown = Game.isGameKeyPressed(GameKey.MoveBackward)
        bMoveLDown = Game.isGameKeyPressed(GameKey.MoveLeft)
        bMoveRDown = Game.isGameKeyPressed(GameKey.MoveRight)

        bJumpDown = Game.isGameKeyPressed(GameKey.Jump)
        ' Aim also accepts the left trigger of controller 0, and it is forced off while the player
        ' character is ragdolled.
        bAimDown = (Not Player.Character.isRagdoll) AndAlso (Game.isGameKeyPressed(GameKey.Aim) OrElse XControl.isButtonDown(XControl.BUTTON_TRIGGER_LEFT, 0))
        bSprintDown = Game.isGameKeyPressed(GameKey.Sprint)

        bActionDown = Game.isGameKeyPressed(GameKey.Action)
        bAttackDown = Game.isGameKeyPressed(GameKey.Attack) OrElse XControl.isButtonDown(XControl.BUTTON_TRIGGER_RIGHT, 0)
        ' bAttackDown2 keeps the raw attack state. bAttackDown is then masked off while a car is
        ' lifted or a pole is grabbed.
        bAttackDown2 = bAttackDown
        bAttackDown = bAttackDown AndAlso (Not Exists(liftedCar)) AndAlso (Not Exists(grabbedPole))

        bSeekCoverDown = Game.isGameKeyPressed(GameKey.SeekCover)

        bCrouchDown = Game.isGameKeyPressed(GameKey.Crouch)
        bEnterCarDown = Game.isGameKeyPressed(GameKey.EnterCar)
        bEscDown = Game.isGameKeyPressed(GameKey.Esc)
        bPhoneDown = Game.isGameKeyPressed(GameKey.Phone)
        bRadarZoomDown = Game.isGameKeyPressed(GameKey.RadarZoom)
        bReloadDown = Game.isGameKeyPressed(GameKey.Reload)
        bSoundHornDown = Game.isGameKeyPressed(GameKey.SoundHorn)

        ' timeNotAimDown is refreshed on every call without aim, so Now minus it measures how long
        ' aim has been held continuously.
        If bAimDown = False Then
            timeNotAimDown = Now
        End If
    End Sub

    ''' <summary>
    ''' Scales myInterval by 25/FPS. At 25 FPS it returns myInterval unchanged, and at 50 FPS it
    ''' returns half, so per-tick increments shrink as the frame rate rises.
    ''' </summary>
    Public Shared Function intervalFix()
        Return myInterval * (25 / Game.FPS)
    End Function

    ''' <summary>
    ''' The console command ironman opens the menu; any other command is ignored.
    ''' </summary>
    Private Sub console_CMD(ByVal [sender] As System.Object, ByVal e As ConsoleEventArgs)
        If e.Command = "ironman" Then
            showMenu()
        End If
    End Sub

    ''' <summary>
    ''' Rotates the vector about the vertical axis by angle degrees and leaves Z unchanged. For
    ''' example, (1, 0, z) at 90 gives about (0, 1, z).
    ''' </summary>
    Private Function rotateVec(ByVal vec As Vector3, ByVal angle As Double)
        angle *= 3.1415 / 180
        Dim newX, newY As Double

        Dim sin, cos As Double

        sin = Math.Sin(angle)
        cos = Math.Cos(angle)

        newX = vec.X * cos - vec.Y * sin
        newY = vec.X * sin + vec.Y * cos

        vec.X = newX
        vec.Y = newY

        Return vec
    End Function

    ''' <summary>
    ''' Stops whatever sound the caller's id holds, even when it is 0, and releases it only when
    ''' nonzero. It then stores a fresh id through ByRef and returns False when the game hands back
    ''' 0 or a negative id.
    ''' </summary>
    Public Shared Function getGameSoundID(ByRef id As Int32) As Boolean
        Native.Function.Call("stop_sound", id)
        If id <> 0 Then
            Native.Function.Call("release_sound_id", id)
        End If

        id = Native.Function.Call(Of Int32)("get_sound_id")

        Return id > 0
    End Function

    ''' <summary>
    ''' Sets timeWait to 5000 on the first TGameSoundsList entry with this id; an id not in the list
    ''' is ignored.
    ''' </summary>
    Private Sub taskResetSoundID(ByVal id As Int32)
        For Each tSound As TGameSounds In Me.TGameSoundsList
            If tSound.id = id Then
                tSound.timeWait = 5000
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Zeroing the caller's handle through ByRef makes repeated calls do nothing, with 0 marking a
    ''' slot that has no effect running.
    ''' </summary>
    Public Shared Sub stopPTFX(ByRef PTFX As Int32)
        If PTFX <> 0 Then
            Native.Function.Call("stop_ptfx", PTFX)
            PTFX = 0
        End If
    End Sub

    ''' <summary>
    ''' x, y, w and h are in the reference layout and are scaled by width_Coef and height_Coef. With
    ''' square, h is also scaled by width_Coef, so equal w and h stay square at any screen aspect
    ''' ratio.
    ''' </summary>
    Private Sub drawSpriteAux(ByVal e As GTA.GraphicsEventArgs, ByVal tex As Texture, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal rot As Double, ByVal col As Drawing.Color, Optional ByVal square As Boolean = False)
        If square Then
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * width_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * height_Coef, rot, col)
        End If
    End Sub

    ''' <summary>
    ''' Scales everything, including x, by height_Coef only, so sizes and spacing follow screen
    ''' height. With square, the h argument is ignored and w is used for both sides.
    ''' </summary>
    Private Sub drawSpriteAux2(ByVal e As GTA.GraphicsEventArgs, ByVal tex As Texture, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal rot As Double, ByVal col As Drawing.Color, Optional ByVal square As Boolean = False)
        If square Then
            e.Graphics.DrawSprite(tex, x * height_Coef, y * height_Coef, w * height_Coef, w * height_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * height_Coef, y * height_Coef, w * height_Coef, h * height_Coef, rot, col)
        End If
    End Sub

    Private Sub drawLineAux(ByVal e As GTA.GraphicsEventArgs, ByVal xIni As Double, ByVal yIni As Double, ByVal xFin As Double, ByVal yFin As Double, ByVal w As Double, ByVal col As Drawing.Color)
        ' Line width is scaled by width_Coef along with the horizontal coordinates.
        e.Graphics.DrawLine(xIni * width_Coef, yIni * height_Coef, xFin * width_Coef, yFin * height_Coef, w * width_Coef, col)
    End Sub

    Private Sub drawTextAux(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal col As Drawing.Color)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, col)
    End Sub

    ''' <summary>
    ''' Draws a translucent black band (alpha 100) behind the text, then a blue copy shifted 2 units
    ''' right and down as a shadow, then the text in col on top. The order matters because later
    ''' draws cover earlier ones.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal col As Drawing.Color)
        e.Graphics.DrawRectangle((x + 148) * width_Coef, (y + 11) * height_Coef, 400 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Blue)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, col)
    End Sub

    ''' <summary>
    ''' Uses the same layering as drawTextAuxEffect, but the band's horizontal position and width
    ''' are fixed and do not depend on x.
    ''' </summary>
    Public Shared Sub drawTextAuxEffect2(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal col As Drawing.Color)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Drawing.Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Drawing.Color.Blue)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, col)
    End Sub

    ''' <summary>
    ''' Splits the integer part into thousands, hundreds, tens and units and draws up to four digit
    ''' sprites from texNumbers; leading zero slots get disabledColor and are skipped. For example,
    ''' 1234.7 gives mm=1, m=2, c=3, d=4, while 45 gives c=4, d=5 and skips the two leading slots.
    ''' </summary>
    Private Sub drawSpriteNumber(ByVal e As GraphicsEventArgs, ByVal number As Double, ByVal x As Double, ByVal y As Double, ByVal rot As Double, ByVal scale As Double, ByVal col As Color, ByVal disabledColor As Color)
        Dim d1 As Color = col
        Dim d10 As Color = col
        Dim d100 As Color = col
        Dim d1000 As Color = col

        ' Fix truncates toward zero, dropping the fraction.
        Dim ent As Int64 = Fix(number)
        Dim d As Int64 = 0
        Dim c As Int64 = 0
        Dim m As Int64 = 0
        Dim mm As Int64 = 0
        Dim desp As Double

        If ent > 999 Then
            mm = Fix(ent / 1000)
            ent = ent - (mm * 1000)
        Else
            d1000 = disabledColor
        End If
        If ent > 99 Then
            m = Fix(ent / 100)
            ent = ent - (m * 100)
        ElseIf mm = 0 Then
            d100 = disabledColor
        End If
        If ent > 9 Then
            c = Fix(ent / 10)
            ent = ent - (c * 10)
        ElseIf (m + mm) = 0 Then
            d10 = disabledColor
        End If

        If ent > 0 Then
            d = ent
        End If

        ' Each following digit moves 12 units right and desp units down, tilting the row with the
        ' sprite rotation. rot 45 gives desp 12, and rot 0 keeps the row flat.
        desp = (rot * 12) / 45

        ' Skipping works by comparing colours, so if col equals disabledColor the leading digits
        ' are not drawn either.
        If d1000 <> disabledColor Then
            drawSpriteAux2(e, texNumbers(mm).tex, x, y, 20 * scale, 20 * scale, GTA.Helper.DegreeToRadian(rot), d1000, False)
        End If
        If d100 <> disabledColor Then
            drawSpriteAux2(e, texNumbers(m).tex, x + 12, y + desp, 20 * scale, 20 * scale, GTA.Helper.DegreeToRadian(rot), d100, False)
        End If
        If d10 <> disabledColor Then
            drawSpriteAux2(e, texNumbers(c).tex, x + 12 + 12, y + (desp * 2), 20 * scale, 20 * scale, GTA.Helper.DegreeToRadian(rot), d10, False)
        End If
        ' The units digit is always drawn, so a value of 0 shows a single zero.
        drawSpriteAux2(e, texNumbers(d).tex, x + 12 + 12 + 12, y + (desp * 3), 20 * scale, 20 * scale, GTA.Helper.DegreeToRadian(rot), d1, False)

    End Sub

    ''' <summary>
    ''' x and y are the frame's centre; each side is a line of width lw that goes through
    ''' drawLineAux's scaling.
    ''' </summary>
    Private Sub drawFrameAux(ByVal e As GTA.GraphicsEventArgs, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal lw As Double, ByVal col As Drawing.Color)
        'Upper side
        drawLineAux(e, x - (w / 2), y - (h / 2), x + (w / 2), y - (h / 2), lw, col)
        'Lower side
        drawLineAux(e, x - (w / 2), y + (h / 2), x + (w / 2), y + (h / 2), lw, col)
        'Left side
        drawLineAux(e, x - (w / 2), y - (h / 2), x - (w / 2), y + (h / 2), lw, col)
        'Right side
        drawLineAux(e, x + (w / 2), y - (h / 2), x + (w / 2), y + (h / 2), lw, col)

    End Sub

    ''' <summary>
    ''' Draws tex as a 2 by 2 sprite at the top-left corner and discards any exception the draw
    ''' raises.
    ''' </summary>
    Private Sub firstDraw(ByVal e As GTA.GraphicsEventArgs, ByVal tex As Texture)
        Try
            e.Graphics.DrawSprite(tex, 0, 0, 2, 2, 0)
        Catch

        End Try
    End Sub

End Class
