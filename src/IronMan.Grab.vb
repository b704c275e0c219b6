' Lets the player pick up a touching car or lamp post with the grab control, carry it, and throw
' or swing it. GrabTick runs each tick: it keeps a carried car turned with the player, picks a ped
' or vehicle along the camera line as its target, drops held items when the player ragdolls or
' dies, and on a fresh grab press either lifts, throws or lets go. Lifting plays a pick animation
' inside a Wait loop and attaches the item to liftCar_AttachPoint only once the animation passes
' 60%. Attack while carrying calls liftedCarAttack for a car or grabbedPoleAttack for a pole.
' State lives in shared fields such as liftedCar, grabbedPole and bGrabButtonUp.
Imports System.Windows.Forms
Imports GTA

Partial Public Class IronMan
    Inherits Script

#Region "XBox"

#End Region

#Region "Lift Car"

    Private Sub GrabTick()
        bDrawTargetOther = False

        ' A carried car is dropped at once if the player is ragdolled or dead, and the camera
        ' offsets go back to 0.5 and -2, the values used on every release path.
        If Exists(liftedCar) Then
            If Player.Character.isRagdoll OrElse Player.Character.Health <= 0 Then
                Native.Function.Call("detach_car", liftedCar)
                liftedCar = Nothing
                camZAttach = 0.5
                camYAttach = -2
                OH.hideObject(liftCar_AttachPoint, True)
                Exit Sub
            End If

            drawTargetHUD(liftedCarPedTargetSet, liftedCarVehTargetSet)

            ' The stored rotation is applied first and its Z is then recomputed from the player's
            ' heading minus the yaw gap captured at pickup, so the car turns with the player one
            ' tick behind. X and Y were zeroed at pickup, so the car stays level.
            liftedCar.Rotation = liftedCarOriginalRotation
            liftedCarOriginalRotation.Z = Helper.DirectionToRotation(Player.Character.Direction, 0).Z - liftedCarZRotDif

            ' The loop animation is restarted whenever it stops, with different flags in flight
            ' than on foot.
            If Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) Then
                If flying Then
                    securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown05)
                Else
                    securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, CType(1296, AnimationFlags))
                End If
            End If

            ' Targets are rebuilt from nothing each tick while aiming. When aim is released, both
            ' targets are cleared and the countdown is set to 0, so the next aim refreshes the
            ' candidate lists at once.
            If bAimDown Then
                Dim dist As Double = 0
                Dim aimPoint As Vector3
                liftedCarPedTargetSet = Nothing
                liftedCarVehTargetSet = Nothing

                ' A candidate counts as aimed at when it lies within 2 units (peds) or 3 units
                ' (vehicles) of the point the camera ray reaches at the candidate's own distance.
                ' E.g. a ped 40 units from the camera is tested against camera position +
                ' direction * 40. The first match wins, and peds take priority over vehicles.
                For Each pedTarget As Ped In liftedCarPedTargets
                    If Exists(pedTarget) AndAlso pedTarget <> Player.Character AndAlso Not Exists(pedTarget.CurrentVehicle) Then
                        dist = pedTarget.Position.DistanceTo(Game.CurrentCamera.Position)
                        aimPoint = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * dist
                        If pedTarget.Position.DistanceTo(aimPoint) < 2 Then
                            liftedCarPedTargetSet = pedTarget
                            Exit For
                        End If
                    End If
                Next

                If Not Exists(liftedCarPedTargetSet) Then
                    For Each vehTarget As Vehicle In liftedCarVehTargets
                        ' The carried car and myFlyHabs are never chosen as targets.
                        If Exists(vehTarget) AndAlso vehTarget <> liftedCar AndAlso vehTarget <> myFlyHabs Then
                            dist = vehTarget.Position.DistanceTo(Game.CurrentCamera.Position)
                            aimPoint = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * dist
                            If vehTarget.Position.DistanceTo(aimPoint) < 3 Then
                                liftedCarVehTargetSet = vehTarget
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Candidates within 100 units are reloaded only when the countdown reaches 0, and
                ' then again after 100 more counted down by the value returned each tick. The
                ' reload runs after matching, so fresh candidates are only used from the next
                ' tick.
                If timeWaitSearchLiftCarTargets <= 0 Then
                    timeWaitSearchLiftCarTargets = 100
                    liftedCarPedTargets.Clear()
                    liftedCarVehTargets.Clear()
                    For Each nearPed As Ped In World.GetPeds(Player.Character.Position, 100)
                        If Exists(nearPed) Then
                            liftedCarPedTargets.Add(nearPed)
                        End If
                    Next
                    For Each nearVeh As Vehicle In World.GetVehicles(Player.Character.Position, 100)
                        If Exists(nearVeh) Then
                            liftedCarVehTargets.Add(nearVeh)
                        End If
                    Next
                Else
                    timeWaitSearchLiftCarTargets -= intervalFix()
                End If
            Else
                liftedCarPedTargetSet = Nothing
                liftedCarVehTargetSet = Nothing
                timeWaitSearchLiftCarTargets = 0
            End If

            ' Attack hands off to liftedCarAttack, which releases the car and clears liftedCar.
            If bAttackDown2 Then
                liftedCarAttack()
            End If
        Else
            liftedCarPedTargetSet = Nothing
            liftedCarVehTargetSet = Nothing
            ' Without a car, a held pole is dropped when the player flies, ragdolls or dies, with
            ' a push toward the player's right side.
            If Exists(grabbedPole) Then
                If flying OrElse Player.Character.isRagdoll OrElse Player.Character.Health <= 0 Then
                    grabbedPole.Detach()
                    grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)
                    grabbedPole = Nothing
                End If
            End If
        End If

        ' A pole and a car are never both held, because a pickup is only tried when neither
        ' exists.
        If bAttackDown2 AndAlso Exists(grabbedPole) Then
            grabbedPoleAttack(Player.Character)
        End If

        ' Grabbing is unavailable while flying; either the keyboard hotkey or the controller B
        ' button counts.
        Dim grabPressed As Boolean = Not flying AndAlso (Game.isKeyPressed(hkGrab) OrElse XControl.isButtonDown(XControl.BUTTON_B, 0))

        ' bGrabButtonUp is set at the end of every tick, so grab actions fire only on the tick the
        ' button goes from up to down, not while it is held.
        If bGrabButtonUp Then
            If grabPressed Then
                ' Pickup is only tried with both hands free; otherwise the same press throws the
                ' car or drops the pole.
                If Not Exists(liftedCar) AndAlso Not Exists(grabbedPole) Then
                    Player.Character.FreezePosition = False
                    OH.hideObject(liftCar_AttachPoint, True)
                    liftedCar = Nothing
                    grabbedPole = Nothing
                    camZAttach = 0.5
                    camYAttach = -2

                    If Not Player.Character.isRagdoll AndAlso Player.Character.Health > 0 Then
                        ' Vehicles are searched within 5 units of a point 2 units in front of the
                        ' player, and only one the player is actually touching, other than
                        ' myFlyHabs, is taken; the first match ends the loop.
                        For Each veh As Vehicle In World.GetVehicles(Player.Character.Position + Player.Character.Direction * 2, 5)
                            If Exists(veh) AndAlso veh <> myFlyHabs AndAlso Player.Character.isTouching(veh) Then
                                bShouldExistsLiftedCar = True
                                liftedCar = veh
                                liftedCarOriginalRotation = veh.Rotation
                                veh.Speed = 0
                                OH.releaseObject(liftCar_AttachPoint, True, False)
                                liftCar_AttachPoint.AttachToPed(Player.Character, CType(1202, Bone), New Vector3(1.5F, 0.0F, 0.0F), Vector3.Zero)
                                ' The yaw gap between car and camera at pickup is stored and later
                                ' subtracted from the player's heading in the carry step.
                                liftedCarZRotDif = veh.Rotation.Z - Game.CurrentCamera.Rotation.Z
                                securePlayAnim(Player.Character, animSetLiftCars_lift, animLiftCar_Pick, 20, CType(0, AnimationFlags))
                                Wait(100)
                                ' The player stays frozen for the rest of the lift and is unfrozen
                                ' after the loop, whether or not the car was taken.
                                Player.Character.FreezePosition = True

                                Dim animTime As Double = 0
                                Dim firstStep As Boolean = True
                                ' Tilt steps are 2% of the starting tilt per loop pass, so a car
                                ' pitched 30 degrees levels by 0.6 per pass. Tilt within 10
                                ' degrees on X or 5 on Y is left alone and zeroed after the loop.
                                Dim rotStepX As Double = Math.Abs(liftedCarOriginalRotation.X) * 0.02
                                Dim rotStepY As Double = Math.Abs(liftedCarOriginalRotation.Y) * 0.02

                                ' The loop yields with Wait(10) on each pass, so this tick stays
                                ' here until the pick animation ends or passes 85%. The animation
                                ' is forced to 2.5x speed and the car is held still throughout.
                                While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                    Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)
                                    animTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)
                                    liftedCar.Speed = 0
                                    If animTime > 0.85 Then
                                        Exit While
                                    End If
                                    If animTime > 0.6 Then
                                        ' On the first pass beyond 60%, car collision is turned
                                        ' off and a landing sound plays, once only.
                                        If firstStep Then
                                            firstStep = False
                                            Native.Function.Call("set_car_collision", liftedCar, False)
                                            Native.Function.Call("play_sound_from_ped", -1, "vehicle_jump_land", Player.Character)
                                        End If

                                        If liftedCarOriginalRotation.X > 10 Then
                                            liftedCarOriginalRotation.X = liftedCarOriginalRotation.X - rotStepX
                                            ' Each clamp stops the step from overshooting past
                                            ' zero.
                                            If liftedCarOriginalRotation.X < 0 Then
                                                liftedCarOriginalRotation.X = 0
                                            End If
                                        End If
                                        If liftedCarOriginalRotation.X < -10 Then
                                            liftedCarOriginalRotation.X = liftedCarOriginalRotation.X + rotStepX
                                            If liftedCarOriginalRotation.X > 0 Then
                                                liftedCarOriginalRotation.X = 0
                                            End If
                                        End If
                                        If liftedCarOriginalRotation.Y > 5 Then
                                            liftedCarOriginalRotation.Y = liftedCarOriginalRotation.Y - rotStepY
                                            If liftedCarOriginalRotation.Y < 0 Then
                                                liftedCarOriginalRotation.Y = 0
                                            End If
                                        End If
                                        If liftedCarOriginalRotation.Y < -5 Then
                                            liftedCarOriginalRotation.Y = liftedCarOriginalRotation.Y + rotStepY
                                            If liftedCarOriginalRotation.Y > 0 Then
                                                liftedCarOriginalRotation.Y = 0
                                            End If
                                        End If

                                        liftedCar.Rotation = liftedCarOriginalRotation
                                        ' The car is pulled with a force of 4 along the normalised
                                        ' direction toward a point 3 units above the player.
                                        liftedCar.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - liftedCar.Position) * 4)
                                    End If
                                    Wait(10)
                                End While

                                liftedCarOriginalRotation.X = 0
                                liftedCarOriginalRotation.Y = 0

                                ' The car is attached only if the animation got past 60%;
                                ' otherwise it is let go.
                                If animTime > 0.6 Then
                                    securePlayAnim(Player.Character, animSetLiftCars_loop, animLiftCar_Loop, 8, CType(1296, AnimationFlags))
                                    ' Collision is turned off again, and the car is attached
                                    ' physically to liftCar_AttachPoint with one offset of -0.28
                                    ' times the model's Z dimension, so taller models sit at a
                                    ' different height.
                                    Native.Function.Call("set_car_collision", liftedCar, False)
                                    liftedCarDimensions = liftedCar.Model.GetDimensions()
                                    Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCar, liftCar_AttachPoint, False, 0, liftedCarDimensions.Z * -0.28, 0.5, 0, 0, 0, 0, 0, 0)
                                    Wait(50)
                                Else
                                    liftedCar = Nothing
                                End If
                                Player.Character.FreezePosition = False
                                Exit For
                            End If
                        Next

                        ' Lamp posts are only tried when no car was taken on this press. The pole
                        ' list is rebuilt first, which also drops lampPoleAux from it until a pole
                        ' is grabbed.
                        If Not Exists(liftedCar) Then
                            SearchForObjectsAsWeapons()
                            For Each pole As GTA.Object In lampPoles
                                ' Damaged poles are skipped. A pole also counts when lampPoleAux
                                ' lies within 1.75 units of it and the player touches lampPoleAux,
                                ' so a pole still hung 1.7 units below the helper qualifies.
                                If Exists(pole) AndAlso Not Native.Function.Call(Of Boolean)("HAS_OBJECT_BEEN_DAMAGED", pole) Then
                                    If Player.Character.isTouching(pole) OrElse (pole.Position.DistanceTo(lampPoleAux.Position) < 1.75 AndAlso Player.Character.isTouching(lampPoleAux)) Then
                                        ' Only one real pole is held at a time: the previous one
                                        ' is detached before the new one is recorded in
                                        ' grabbedPoleOld.
                                        If Exists(grabbedPoleOld) Then
                                            grabbedPoleOld.Detach()
                                            grabbedPoleOld = Nothing
                                        End If
                                        If Not lampPoles.Contains(lampPoleAux) Then
                                            lampPoles.Add(lampPoleAux)
                                        End If
                                        ' grabbedPole is the helper lampPoleAux, which goes in the
                                        ' hand and carries the real pole; grabbedPoleOld keeps the
                                        ' real pole.
                                        grabbedPoleOld = pole
                                        grabbedPole = lampPoleAux

                                        OH.releaseObject(liftCar_AttachPoint, True, False)
                                        ' The attach point uses a different bone and no offset
                                        ' here, unlike the car pickup.
                                        liftCar_AttachPoint.AttachToPed(Player.Character, CType(1232, Bone), Vector3.Zero, Vector3.Zero)
                                        securePlayAnim(Player.Character, animSetLiftCars_lift, animLiftCar_Pick, 20, CType(0, AnimationFlags))
                                        Wait(100)

                                        Dim poleAnimTime As Double = 0
                                        Dim poleFirstStep As Boolean = True
                                        Player.Character.FreezePosition = True

                                        While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)
                                            poleAnimTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)
                                            grabbedPole.Velocity = Vector3.Zero
                                            If poleAnimTime > 0.85 Then
                                                Exit While
                                            End If
                                            If poleAnimTime > 0.6 Then
                                                If poleFirstStep Then
                                                    poleFirstStep = False
                                                    ' At 60%, the real pole gets health 999 and its
                                                    ' lights off, the helper is attached to
                                                    ' liftCar_AttachPoint, and the pole is detached from
                                                    ' where it stood and hung from the helper at Z
                                                    ' offset -1.7.
                                                    Native.Function.Call("SET_OBJECT_HEALTH", pole, 999.0)
                                                    Native.Function.Call("play_sound_from_ped", -1, "jump_landing_metal_multi_rand_03", Player.Character)
                                                    OH.releaseObject(lampPoleAux, True, False)
                                                    Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", lampPoleAux, liftCar_AttachPoint, False, 0.1, 0.15, 0.8, 0, 0, 0)
                                                    Native.Function.Call("SET_OBJECT_LIGHTS", pole, 0)
                                                    pole.Detach()
                                                    Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", pole, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)
                                                End If
                                                grabbedPole.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - grabbedPole.Position) * 4)
                                            End If
                                            Wait(10)
                                        End While
                                        ' A pick that never got past 60% attached nothing, so the
                                        ' pole is let go.
                                        If poleFirstStep Then grabbedPole = Nothing

                                        Player.Character.FreezePosition = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' A press while carrying throws the car with two impulses: a small one before
                    ' the throw animation and one with six times the forward part after 200 ms. A
                    ' held pole is instead dropped with a push to the player's right.
                    If Exists(liftedCar) Then
                        Native.Function.Call("detach_car", liftedCar)
                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction)
                        securePlayAnim(Player.Character, animSetLiftCars_throw, animLiftCar_throw, 8, AnimationFlags.Unknown01)
                        Wait(200)
                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction * 6)
                        liftedCar = Nothing
                        camZAttach = 0.5
                        camYAttach = -2
                    ElseIf Exists(grabbedPole) Then
                        grabbedPole.Detach()
                        grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)
                        grabbedPole = Nothing
                    End If
                    ' The attach point is hidden in both cases.
                    OH.hideObject(liftCar_AttachPoint, True)
                End If
            End If
        End If

        bGrabButtonUp = Not grabPressed
    End Sub

    ''' <summary>
    ''' Throws the carried car at the aimed ped or vehicle, or along the camera when nothing is
    ''' aimed at. The car is released on the throw animation's swing.
    ''' </summary>
    Private Sub liftedCarAttack()
        ' Aim priority is ped, then vehicle, then a point 100 units along the camera.
        Dim targetPos As Vector3
        If Exists(liftedCarPedTargetSet) Then
            targetPos = liftedCarPedTargetSet.Position
        ElseIf Exists(liftedCarVehTargetSet) Then
            targetPos = liftedCarVehTargetSet.Position
        Else
            targetPos = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 100.0F
        End If
        securePlayAnim(Player.Character, animSetThrow, animThrowLong, 8, AnimationFlags.Unknown01)
        Wait(200)
        Native.Function.Call("detach_car", liftedCar)
        ' Collision is restored because lifting turned it off.
        Native.Function.Call("set_car_collision", liftedCar, True)
        ' Velocity is 30 along the normalised direction to the target, plus 1 upward; a target
        ' straight ahead on flat ground gives a forward speed of 30 with a slight rise.
        liftedCar.Velocity = Vector3.Normalize(targetPos - liftedCar.Position) * 30.0F + Vector3.WorldUp
        ' Carry state, targets and camera offsets are reset just as in GrabTick's drop paths.
        liftedCar = Nothing
        liftedCarPedTargetSet = Nothing
        liftedCarVehTargetSet = Nothing
        camZAttach = 0.5
        camYAttach = -2
        OH.hideObject(liftCar_AttachPoint, True)
    End Sub

#End Region

#Region "Lift lamp posts"

    ''' <summary>
    ''' Clears lampPoles and refills it through searchForObjects with every object of each listed
    ''' model within 50 units of the player.
    ''' </summary>
    Private Sub SearchForObjectsAsWeapons()
        lampPoles.Clear()
        searchForObjects("bm_nylamp1", lampPoles)
        searchForObjects("bm_nylamp1a", lampPoles)
        searchForObjects("bm_nylamp1c", lampPoles)
        searchForObjects("bm_nylamp2a", lampPoles)
        searchForObjects("bm_nylamp2b", lampPoles)
        searchForObjects("bm_nylamp3", lampPoles)
        searchForObjects("bm_nylamp4", lampPoles)
        searchForObjects("bm_nylamp5", lampPoles)
        searchForObjects("bm_nylamp6", lampPoles)
        searchForObjects("bm_nylamp6a", lampPoles)
        searchForObjects("bm_nylamp6c", lampPoles)
        searchForObjects("bm_nylamp7", lampPoles)
        searchForObjects("bm_nylamp7_b", lampPoles)
        searchForObjects("bm_nylamp7_c", lampPoles)
        searchForObjects("bm_nylamp8a", lampPoles)
        searchForObjects("bm_nylamp9", lampPoles)
        searchForObjects("bm_nylamp10", lampPoles)
        searchForObjects("bm_nylamp110b", lampPoles)
        searchForObjects("bm_nylamp12", lampPoles)
        searchForObjects("bm_nylamp1_italy", lampPoles)
        searchForObjects("cj_nylamp1", lampPoles)
        searchForObjects("cj_nylamp2", lampPoles)
        searchForObjects("cj_nylamp2b", lampPoles)
        searchForObjects("bm_nytraflite2b", lampPoles)
        searchForObjects("bm_nytraflite3a", lampPoles)
        searchForObjects("bm_nytraflite3b", lampPoles)
        searchForObjects("bm_nytraflite3c", lampPoles)
        searchForObjects("bm_nytraflite6c", lampPoles)
        searchForObjects("bm_nytraflite6c2", lampPoles)
        searchForObjects("bm_nytraflite6d", lampPoles)
        searchForObjects("bm_nytraflite6d2", lampPoles)
        searchForObjects("bm_nytraflite8", lampPoles)
        searchForObjects("bm_nypedcross1", lampPoles)
        searchForObjects("bm_nypedcross2", lampPoles)
    End Sub

    ''' <summary>
    ''' Swings the held pole: left, right, then at the ground, in turn through
    ''' lampPoleAttackCounter. No new swing starts while one is playing. grabbedpoleHitObject is
    ''' swept through the swing 2 units ahead of the ped, and what it meets is knocked away.
    ''' </summary>
    Private Sub grabbedPoleAttack(ByVal ped As Ped)
        If ped.Animation.isPlaying(animSetBaseball, animBaseballHitLeft) OrElse ped.Animation.isPlaying(animSetBaseball, animBaseballHitRight) OrElse ped.Animation.isPlaying(animSetBaseball, animBaseballHitGround) Then Exit Sub
        Dim anim As String
        If lampPoleAttackCounter = 0 Then
            anim = animBaseballHitLeft
        ElseIf lampPoleAttackCounter = 1 Then
            anim = animBaseballHitRight
        Else
            anim = animBaseballHitGround
        End If
        ' The counter runs 0, 1, 2 and wraps to 0, so a fourth attack is a left swing again.
        lampPoleAttackCounter += 1
        If lampPoleAttackCounter > 2 Then lampPoleAttackCounter = 0
        securePlayAnim(ped, animSetBaseball, anim, 8, AnimationFlags.Unknown01)
        ' Hits are resolved 250 ms into the swing.
        Wait(250)

        Dim hitPos As Vector3 = ped.Position + ped.Direction * 2.0F
        OH.releaseObject(grabbedpoleHitObject, True, False)
        grabbedpoleHitObject.Position = hitPos
        grabbedpoleHitObject.Velocity = ped.Direction * 10.0F
        ' Peds within 2 units of the hit point, other than the swinger, are ragdolled for 3000 ms,
        ' pushed forward by 8 and up by 3, and damaged by 50; a hit sound plays for each one.
        For Each hitPed As Ped In World.GetPeds(hitPos, 2.0F)
            If Exists(hitPed) AndAlso hitPed <> ped Then
                hitPed.PreventRagdoll = False
                hitPed.ForceRagdoll(3000, True)
                hitPed.ApplyForce(ped.Direction * 8.0F + Vector3.WorldUp * 3.0F)
                Native.Function.Call("damage_char", hitPed, 50, 1)
                Native.Function.Call("play_sound_from_ped", -1, "baseballbat_uppercut", ped)
            End If
        Next
        ' Vehicles within 3 units are damaged and pushed, except the swinger's own vehicle and a
        ' carried car.
        For Each hitCar As Vehicle In World.GetVehicles(hitPos, 3.0F)
            If Exists(hitCar) AndAlso hitCar <> ped.CurrentVehicle AndAlso hitCar <> liftedCar Then
                Native.Function.Call("DAMAGE_CAR", hitCar, hitPos.X, hitPos.Y, hitPos.Z, 500.0, 100.0, 0)
                hitCar.ApplyForce(ped.Direction * 6.0F + Vector3.WorldUp)
            End If
        Next
        ' The hit object stays out for 100 ms and is then hidden again.
        Wait(100)
        OH.hideObject(grabbedpoleHitObject, True)
    End Sub

    ''' <summary>
    ''' Adds, without clearing, every existing object of the named model within 50 units of the
    ''' player; the caller clears the list first.
    ''' </summary>
    Private Sub searchForObjects(ByVal name As String, ByRef anList As List(Of GTA.Object))
        For Each obj As GTA.Object In World.GetAllObjects(name)
            If Exists(obj) Then
                If obj.Position.DistanceTo(Player.Character.Position) < 50 Then
                    anList.Add(obj)
                End If
            End If
        Next
    End Sub

#End Region


#Region "Ped Targets"

#End Region

End Class
