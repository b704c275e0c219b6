' Runs the weapon logic for the armored player on each call of gunsTick, in a fixed order: the
' super cannon round's flight or impact, the wanted-level countdown, the dart props, the minigun
' loop sound, the arm-pointing animation, cannon fire, and the repulsor beam. Its timers are
' counted down by intervalFix() on each call and reloaded when something fires. Cannon shots feed
' weaponHeat0 and repulsor blasts feed weaponHeat3 or weaponHeat4. Any weapon that fires restarts
' timeShooting, which later raises the wanted level when it runs out.
Imports System.Math
Imports System.Drawing
Imports GTA
Imports GTA.Native

Partial Public Class IronMan
    Inherits GTA.Script

    ''' <summary>
    ''' Each section below runs on every call, gated only by its own mode, aim and timer checks. The
    ''' one jump, skipAnimArmReset, bypasses only the countdown and reset of the arm-pointing
    ''' animation.
    ''' </summary>
    Private Sub gunsTick()
        '################ SUPER CANNON
        If playerArmor.superCannon AndAlso gunMode = gunMode_Bullets AndAlso superCannonHitObject.isAttachedSomewhere = False Then
            ' The round counts as in flight while it has not recorded a collision and is within
            ' 100 units of the player. If it hits something or travels past that range, the else
            ' branch treats its current position as the impact point.
            If Native.Function.Call(Of Boolean)("has_object_collided_with_anything", superCannonHitObject) = False AndAlso superCannonHitObject.Position.DistanceTo(player.Character.Position) < 100.0F Then
                ' The velocity is recomputed from the current camera direction on every call, so
                ' the round bends to follow the camera for as long as it flies.
                Dim param As Vector3 = Game.CurrentCamera.Direction * 100.0F

                ' Physics parameters are reapplied on every call, just before the new initial
                ' velocity is set.
                Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", superCannonHitObject, 50.0, -1.0, 0, 0, 0, 0)
                Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", superCannonHitObject, param.X, param.Y, param.Z)

                ' Collision recording is only turned on once the round is more than 4 units from
                ' the player. This keeps a touch near the launch point from ending the flight
                ' straight away.
                If superCannonHitObject.Position.DistanceTo(player.Character.Position) > 4 Then Native.Function.Call("set_object_records_collisions", superCannonHitObject, True)
            Else
                ' The position is read before the object is hidden, so all area effects below use
                ' the point where the round stopped.
                Dim pos As Vector3 = superCannonHitObject.Position
                ' Recording is switched off so that this impact is not picked up again. The next
                ' launch turns it back on once the round passes 4 units.
                Native.Function.Call("set_object_records_collisions", superCannonHitObject, False)
                OH.hideObject(superCannonHitObject, True)

                ' Only peds within 2 units of the impact point are affected, and the player's own
                ' character is skipped.
                For Each myObject As Ped In World.GetPeds(pos, 2.0F)
                    If Exists(myObject) AndAlso myObject <> player.Character Then

                        myObject.Velocity = Vector3.Zero

                        For Each myGuy As TSuperGuy In TSuperGuyList
                            ' The extra rocket explosion is placed 2 units back along the camera
                            ' ray from the impact, on the shooter's side. One explosion is added
                            ' for each TSuperGuyList entry whose p matches this ped.
                            If myGuy.p = myObject Then World.AddExplosion(pos - (Game.CurrentCamera.Direction * 2.0F), ExplosionType.Rocket, 10.0F, False, True, 0.0F)
                        Next

                        ' Ragdoll is allowed again before the damage call, so the hit ped can be
                        ' knocked over.
                        myObject.PreventRagdoll = False
                        Dim myPos As Vector3 = myObject.Position
                        Native.Function.Call("damage_char", myObject, 100, 1)
                        myNatives.scarePeds(myObject.Position, 15.0, 0)
                    End If
                Next

                ' Cars within a wider 7-unit radius are damaged, except the two flight vehicles,
                ' myFlyHabs and myFlyHabsNormal.
                For Each myCar As Vehicle In World.GetVehicles(pos, 7.0F)
                    If Exists(myCar) AndAlso myCar <> myFlyHabs AndAlso myCar <> myFlyHabsNormal Then Native.Function.Call("DAMAGE_CAR", myCar, pos.X, pos.Y, pos.Z, 1000.0, 100.0, 0)
                Next

                Native.Function.Call("trigger_PTFX", "break_sparks", pos.X, pos.Y, pos.Z, 0, 0, 0, 1.5)
            End If
        End If

        '################ CANNON TIMER
        If timeShooting > 0 Then
            timeShooting -= intervalFix()

            ' The wanted level is raised only when bNoWanted is off and at least one ped with
            ' PedType value 2 is within 100 units. Exit For makes sure it is raised just once,
            ' however many such peds are near.
            If timeShooting <= 0 AndAlso bNoWanted = False Then
                For Each myGuy As Ped In World.GetPeds(player.Character.Position, 100.0F)
                    If Exists(myGuy) AndAlso myGuy.PedType = CType(2, PedType) Then
                        myNatives.changeWantedLevel(2, True)
                        Exit For
                    End If
                Next
            End If
        End If

        '################ CONTROL DARTS ONPLAYER
        For Each myDart As TDarts In DartsList
            If Exists(myDart.dart) Then
                ' A dart that has not been launched rides on the player while aiming and is hidden
                ' otherwise. Launched darts are left to the dart routines further down.
                If Not myDart.launched Then
                    If bAimDown Then
                        myDart.attach(player.Character)
                    Else
                        myDart.Hide()
                    End If
                End If
            Else
                ' A dart object that no longer exists is recreated only while the armor is on. It
                ' is hidden at once and gets attached on a later call if aiming.
                If bArmorON Then
                    createObject(myDart.dart, "cj_dart_6", bestCreationPos(), Vector3.Zero, False)
                    If Exists(myDart.dart) Then myDart.Hide()
                End If
            End If
        Next

        '################ SPECIAL SOUND
        If bAimDown AndAlso gunMode = gunMode_Bullets AndAlso playerArmor.weaponSet = 1 Then
            ' The loop sound is stopped before it is played, so restarting it on every call never
            ' stacks copies on the same sound ID. Any other state simply stops it.
            Native.Function.Call("stop_sound", IDsndCannonRotate)
            Native.Function.Call("PLAY_SOUND_FROM_ped", IDsndCannonRotate, "general_weapons_minigun_loop", player.Character)
        Else
            Native.Function.Call("stop_sound", IDsndCannonRotate)
        End If

        '################ MANAGE ARM ANIMS FOR SHOOTING
        If bAimDown Then
            If gunMode = gunMode_Bullets OrElse gunMode = gunMode_Rockets OrElse gunMode = gunMode_RepHand Then
                ' The arm pose is only held while firing and while the flight vehicle is at or
                ' below speedSlow. Repulsor hand fire keeps it for 400, the other modes for 200.
                If bAttackDown AndAlso myFlyHabs.Speed <= speedSlow Then
                    If gunMode <> gunMode_RepHand Then
                        timeKeepArmAnim = 200
                    Else
                        timeKeepArmAnim = 400
                    End If

                    ' The pointing pose is only used for the hand cannon in bullet mode, the
                    ' repulsor hand, or rockets with no weapon set. Starting the pose sets a delay
                    ' of 20 before the hand cannon's first shot.
                    If (gunMode = gunMode_Bullets AndAlso playerArmor.handCannon) OrElse (gunMode = gunMode_RepHand) OrElse (gunMode = gunMode_Rockets AndAlso playerArmor.weaponSet = eWeaponSet.NONE) Then
                        If player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle") = False Then
                            player.Character.Animation.Play(animSetPointArm, "dir_traffic_idle", 3.5F, CType(32, AnimationFlags))
                            timeWaitStartCannonShoot = 20
                            myNatives.scarePeds(player.Character.Position, 10, 0)
                        End If
                    End If
                    ' Jumping here skips the hold countdown, so the pose timer stays at its full
                    ' value for as long as fire is held.
                    GoTo skipAnimArmReset
                End If
            End If
        End If

        ' When the hold time has run out, a pointing pose that is still playing is replaced. On
        ' foot the empty animation name is played, and in flight the landing-brake pose is used.
        If timeKeepArmAnim > 0 Then
            timeKeepArmAnim -= intervalFix()
        Else
            If player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle") Then
                If flying = False Then
                    player.Character.Animation.Play(animSetPointArm, "", 1)
                Else
                    player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.Unknown05)
                End If
            End If
        End If
skipAnimArmReset:

        '################ MANAGE DARTS
        If gunMode = gunMode_Darts OrElse gunMode = gunMode_Rockets Then
            If bAimDown Then
                Dim aVector As Vector3 = Game.CurrentCamera.Rotation
                aVector.Y = targetHUDRotation
                ' While aiming in darts or rockets mode, the target marker rotation advances by 10
                ' on each call and wraps to 0 once it passes 360.
                targetHUDRotation += 10

                If targetHUDRotation > 360 Then
                    targetHUDRotation = 0
                End If
            End If

            searchDartsTargets()
            DrawDartTargets()

            ' The launch delay only counts down at or below speedSlow. Above that speed it is
            ' zeroed, so launchDarts runs on the very next call.
            If timeWaitLaunchDarts > 0 Then
                If myRealSpeed <= speedSlow Then
                    timeWaitLaunchDarts -= intervalFix()
                Else
                    timeWaitLaunchDarts = 0
                End If
            Else
                launchDarts()
            End If

            ' Dart collisions are checked on every call in these two modes, whether or not the
            ' player is aiming.
            checkDartsCollision()
        End If

        '################ COUNTS
        If timeShootSuperCannon > 0 Then timeShootSuperCannon -= intervalFix()

        ' Cannon fire needs myRealSpeed to be strictly below speedSlow, while the dart and arm
        ' checks above accept a value equal to it.
        If gunMode = gunMode_Bullets AndAlso myRealSpeed < speedSlow Then
            '################ ONLY ON THE GROUND OR FLY AT LOW SPEED
            If bAimDown Then
                '################ CHECK ANIM FIRST
                If flying = False AndAlso bLandAnim = False Then
                    ' On foot, the shoulder and super cannons hold the landing-brake pose unless
                    ' the car-lift loop is playing. Other loadouts clear that pose.
                    If playerArmor.shoulderCannon OrElse playerArmor.superCannon Then
                        If player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) = False AndAlso player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") = False Then player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 8, AnimationFlags.Unknown05)
                    Else
                        If player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then player.Character.Animation.Play(animSetFlight, "", 8)
                    End If
                End If

                If bAttackDown Then
                    '################ FIRE CANNON
                    If weaponHeat0 + 8 < 100 Then
                        ' The shot interval is 20 with no weapon set and 10 otherwise. It only
                        ' counts down on calls where fire is held, heat allows it and the interval
                        ' has not yet elapsed.
                        If timeShootCannon <= 0 Then
                            '###### BESTPOINT
                            If playerArmor.weaponSet = eWeaponSet.NONE Then
                                timeShootCannon = 20
                            Else
                                timeShootCannon = 10
                            End If

                            Dim bestPoint As Vector3

                            ' In camera mode 0, the muzzle point lies on the camera ray at the
                            ' same distance as the player, which puts it level with the character.
                            ' When flying or moving faster than 1, it is pushed 2.5 further out so
                            ' bullets start ahead of the body. Other camera modes use a point 1
                            ' unit in front of the camera.
                            If camMode = 0 Then
                                If flying OrElse player.Character.Velocity.DistanceTo(Vector3.Zero) > 1 Then
                                    bestPoint = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * CSng(Game.CurrentCamera.Position.DistanceTo(player.Character.Position) + 2.5))
                                Else
                                    bestPoint = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * Game.CurrentCamera.Position.DistanceTo(player.Character.Position))
                                End If
                            Else
                                bestPoint = Game.CurrentCamera.Position + Game.CurrentCamera.Direction
                            End If

                            '###### SHOOT DIR
                            Dim sdir As Vector3
                            ' On foot, if the character's facing differs from the camera direction
                            ' by more than 1 in the horizontal plane, shots follow the character's
                            ' facing but use the camera's pitch.
                            If flying = False AndAlso player.Character.Direction.DistanceTo2D(Game.CurrentCamera.Direction) > 1 Then
                                sdir = player.Character.Direction
                                sdir.Z = Game.CurrentCamera.Direction.Z
                            Else
                                sdir = Game.CurrentCamera.Direction
                            End If

                            '###### CONTROL TARGET POSITION AND MAKE ARMOR CANNON TRIGGER LUCK A 100% HIT ON ANOTHER PED IF ARE AIMING AT HIM
                            Dim targetPos As Vector3
                            ' An auto-aimed ped comes first, then the player's targeted ped, and
                            ' each is aimed 2 units past along the camera ray so the bullet passes
                            ' through. With no target, the aim point is 300 units along the shoot
                            ' direction, jittered within 2 units.
                            If Exists(AutoAimedPed) Then
                                targetPos = AutoAimedPed.Position + (Game.CurrentCamera.Direction * 2.0F)
                            ElseIf Exists(player.GetTargetedPed()) Then
                                targetPos = player.GetTargetedPed().Position + (Game.CurrentCamera.Direction * 2.0F)
                            Else
                                targetPos = (bestPoint + (sdir * 300.0F)).Around(2.0F)
                            End If

                            '###### HAND CANNON
                            If camMode = 0 Then
                                If playerArmor.handCannon Then
                                    If player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle") Then
                                        ' The hand cannon waits for the pointing pose and then for
                                        ' timeWaitStartCannonShoot to run out. That delay is
                                        ' decremented only on calls where the shot interval has
                                        ' elapsed.
                                        If timeWaitStartCannonShoot <= 0 Then
                                            Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped_bone", "muz_machine", player.Character, playerArmor.cannonHandOffset.X, playerArmor.cannonHandOffset.Y, playerArmor.cannonHandOffset.Z, 0, 0, 45.0, CType(1219, Bone), 0.7)
                                            If flying = False Then
                                                Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", player.Character, playerArmor.cannonHandOffset.X, playerArmor.cannonHandOffset.Y + 1, playerArmor.cannonHandOffset.Z + 0.35, -90.0 + Game.CurrentCamera.Rotation.X, 0, 0, 1.0)
                                            End If

                                            Native.Function.Call("FIRE_SINGLE_BULLET", bestPoint.X, bestPoint.Y, bestPoint.Z, targetPos.X, targetPos.Y, targetPos.Z, playerArmor.handCannon_Damage)
                                            Native.Function.Call("PLAY_SOUND_FROM_position", -1, "eagle_shot_1", bestPoint.X, bestPoint.Y, bestPoint.Z)

                                            ' Each hand cannon shot adds 2 heat, while each
                                            ' shoulder or super cannon shot adds 1.
                                            weaponHeat0 += 2
                                        Else
                                            timeWaitStartCannonShoot -= intervalFix()
                                        End If
                                    Else
                                        ' If the pose is missing, it is started here, and the hand
                                        ' cannon can only fire on a later call.
                                        player.Character.Animation.Play(animSetPointArm, "dir_traffic_idle", 8, CType(32, AnimationFlags))
                                    End If
                                End If

                                '###### SHOULDER CANNON
                                If playerArmor.shoulderCannon Then
                                    Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "muz_machine", player.Character, playerArmor.cannonShoulderOffset.X, playerArmor.cannonShoulderOffset.Y, playerArmor.cannonShoulderOffset.Z, 0, 0, 90.0, 0.7)
                                    If flying = False Then Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", player.Character, playerArmor.cannonShoulderOffset.X, playerArmor.cannonShoulderOffset.Y + 1, playerArmor.cannonShoulderOffset.Z, -90.0 + Game.CurrentCamera.Rotation.X, 0, 0, 1.0)

                                    Native.Function.Call("FIRE_SINGLE_BULLET", bestPoint.X, bestPoint.Y, bestPoint.Z, targetPos.X, targetPos.Y, targetPos.Z, playerArmor.shoulderCannon_Damage)
                                    Native.Function.Call("PLAY_SOUND_FROM_position", -1, "shotgun_fire", bestPoint.X, bestPoint.Y, bestPoint.Z)

                                    weaponHeat0 += 1
                                End If

                                '###### SHOULDER SUPERCANNON
                                If playerArmor.superCannon AndAlso timeShootSuperCannon <= 0 Then
                                    ' The super cannon has its own cooldown of 100, on top of the
                                    ' shared shot interval. Only one round object exists, so a new
                                    ' shot takes it back from wherever its last impact left it.
                                    timeShootSuperCannon = 100

                                    Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped_bone", "muz_machine", player.Character, playerArmor.superCannonShoulderOffset.X, playerArmor.superCannonShoulderOffset.Y, playerArmor.superCannonShoulderOffset.Z, 15.0, 13.0, 109.0, CType(&H38A0, Bone), 1.0)
                                    Native.Function.Call("PLAY_SOUND_FROM_position", -1, "grenade_lows", bestPoint.X, bestPoint.Y, bestPoint.Z)

                                    OH.releaseObject(superCannonHitObject, True, False)
                                    ' The round is placed 0.8 units to the player's left, 1 unit
                                    ' ahead along the facing direction and 0.7 units up. Collision
                                    ' recording starts off, and the flight branch at the top turns
                                    ' it on once the round is 4 units away.
                                    superCannonHitObject.Position = player.Character.GetOffsetPosition(Vector3.RelativeLeft * 0.8F) + player.Character.Direction + Vector3.WorldUp * 0.7F
                                    Native.Function.Call("set_object_records_collisions", superCannonHitObject, False)
                                    Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", superCannonHitObject, 50.0, -1.0, 0, 0, 0, 0)
                                    ' This force is only the first push. From the next call, the
                                    ' flight branch sets the velocity itself.
                                    superCannonHitObject.ApplyForce(Game.CurrentCamera.Direction)

                                    weaponHeat0 += 1
                                End If
                            End If

                            '###### RESET WANTED TIMER
                            If timeShooting <= 0 Then
                                timeShooting = 100
                                timeSetWanted = 0
                            End If
                        Else
                            timeShootCannon -= intervalFix()
                        End If
                    End If
                End If
            Else
                ' Releasing aim on foot clears the landing-brake pose, unless a landing animation
                ' is running.
                If flying = False AndAlso bLandAnim = False AndAlso player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then player.Character.Animation.Play(animSetFlight, "", 8)
            End If
        End If

        '################ MANAGE REPULSOR / POWERSHOE
        If gunMode = gunMode_RepHand OrElse gunMode = gunMode_RepChest Then
            '###### MANAGE SHOOT BEAM
            If bAimDown Then
                ' The charge delay only counts down while it is positive. The blast fires on the
                ' call where it first drops to zero or below, and it cannot fire again until the
                ' delay is set to a positive value once more.
                If timeWaitShootRepulsor > 0 Then
                    timeWaitShootRepulsor -= intervalFix()

                    If timeWaitShootRepulsor <= 0 Then
                        'shoot
                        myNatives.scarePeds(player.Character.Position, 10, 0)
                        repulsorLight.Enabled = True
                        ' The beam then stays on for 200 and the blast sound is kept for 1000,
                        ' both counted down by intervalFix().
                        timeRepulsorBeamON = 200
                        timeKeepRepulsorSound = 1000

                        If bSoundOK Then sndRepulsorBlast.Play()

                        '###### RAISE HEAT LEVEL
                        If gunMode = gunMode_RepHand Then
                            ' A hand blast adds 20 heat to weaponHeat3, and a chest blast adds 35
                            ' to weaponHeat4.
                            weaponHeat3 += 20
                        Else
                            weaponHeat4 += 35
                        End If

                        '###### RESET WANTED TIMER
                        If timeShooting <= 0 Then
                            timeShooting = 100
                            timeSetWanted = 0
                        End If
                    End If
                End If
            End If

            '###### COUNT WAIT REPULSOR
            If timeWaitRepulsorSound > 0 Then
                timeWaitRepulsorSound -= intervalFix()

                If timeWaitRepulsorSound <= 0 Then

                End If
            End If

            '################### MANAGE BEAM
            If bAimDown = False Then
                ' Letting go of aim cancels any pending charge and an active beam in the same
                ' call, so the beam block below is skipped. The vehicle is only unfrozen while
                ' flying, but the character is always unfrozen.
                timeWaitShootRepulsor = 0
                timeRepulsorBeamON = 0
                If flying Then myFlyHabs.FreezePosition = False
                player.Character.FreezePosition = False
                repulsorLight.Enabled = False

                If flying = False AndAlso player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") AndAlso bLandAnim = False Then player.Character.Animation.Play(animSetFlight, "", 10)
            End If

            If timeRepulsorBeamON > 0 Then
                ' While the beam is on, the player and the flight vehicle are frozen again on
                ' every call.
                myFlyHabs.FreezePosition = True
                player.Character.FreezePosition = True

                '###################### BEAM LAUNCH POSITION
                Dim launchPosition As Vector3
                ' The beam starts from the hand bone for the repulsor hand, or 0.35 units above
                ' the character's position for the chest. Colors, offsets and forces below follow
                ' repulsorChest, not gunMode.
                If gunMode = gunMode_RepHand Then
                    launchPosition = player.Character.GetBonePosition(CType(1219, Bone))
                ElseIf gunMode = gunMode_RepChest Then
                    launchPosition = player.Character.Position + (Vector3.WorldUp * 0.35F)
                End If

                '###################### CURRENT BEAM POINT
                Dim PtfxPos As Vector3 = launchPosition + (Game.CurrentCamera.Direction * 0.2F)
                Dim currentPos As Vector3 = launchPosition

                '###################### BEAM DIR
                Dim inDir As Vector3
                If bAimDown Then
                    ' With an auto-aimed ped, the beam runs from the camera toward a point 0.25
                    ' units above that ped, so it converges on it.
                    If Exists(AutoAimedPed) = False Then
                        inDir = Game.CurrentCamera.Direction
                    Else
                        inDir = Vector3.Normalize(AutoAimedPed.Position + (Vector3.WorldUp * 0.25F) - Game.CurrentCamera.Position)
                    End If
                Else
                    inDir = player.Character.Direction
                    inDir.Z = Game.CurrentCamera.Direction.Z
                End If

                ' The drawn beam starts 0.5 units out for the hand, or 0.8 units out for the
                ' chest, which is lifted a further 0.15 when flying.
                If repulsorChest = False Then
                    currentPos += inDir * 0.5F
                Else
                    currentPos += inDir * 0.8F
                    If flying Then currentPos.Z += 0.15F
                End If

                '###################### CONTROL REPULSOR PITCH FOR GROUND
                If flying = False Then
                    ' On the ground, the beam's vertical part is clamped to ±0.45. This also
                    ' shortens inDir, which then scales every distance taken along it below.
                    If inDir.Z > 0.45 Then inDir.Z = 0.45F
                    If inDir.Z < -0.45 Then inDir.Z = -0.45F
                End If

                ' Coronas are drawn in steps that start at 0.2 units and grow by 0.01 per step up
                ' to about 1, until a point is 50 units from the player. At a beam length of 1,
                ' the first 81 steps add up to about 48.6 units, and the rest are roughly 1 unit
                ' each.
                Dim dif As Double = 0.2
                ' Corona size starts at a fifth of repulsorDiameter and grows by 10 per step up to
                ' the full value. With repulsorDiameter 30, the sizes run 6, 16, 26 and then 30
                ' from there on.
                Dim diameter As Double = repulsorDiameter * 0.2
                Do Until currentPos.DistanceTo(player.Character.Position) >= 50
                    ' Each corona gets a random vertical offset of up to 0.05, so the beam
                    ' flickers.
                    Dim rDif As Double = (0.05 * TRandom.NextDouble())

                    '###################### INCREASE_DIAMETER
                    If diameter < repulsorDiameter Then
                        diameter += 10
                        If diameter > repulsorDiameter Then diameter = repulsorDiameter
                    End If

                    '###################### DRAW BULLET POSITION
                    If repulsorChest = False Then
                        Native.Function.Call("draw_corona", currentPos.X, currentPos.Y, currentPos.Z + rDif, diameter, 0, 0, 255, 100, 51)
                    Else
                        Native.Function.Call("draw_corona", currentPos.X, currentPos.Y, currentPos.Z + rDif, diameter, 0, 0, 122, 215, 242)
                    End If

                    Dim toAdd As Vector3 = inDir * CSng(dif)

                    '###################### CONTROL REPULSOR PITCH FOR GROUND
                    If flying = False Then
                        If toAdd.Z > 0.45 Then toAdd.Z = 0.45F
                        If toAdd.Z < -0.45 Then toAdd.Z = -0.45F
                    End If

                    currentPos += toAdd

                    If dif < 1 Then dif += 0.01
                Loop

                ' The bullet end point is taken 50 beam lengths along inDir from PtfxPos, not from
                ' where the drawing loop stopped.
                currentPos = PtfxPos + inDir * 50.0F

                If repulsorChest = False Then
                    repulsorLight.Color = Color.FromArgb(255, 200, 180, 100)
                Else
                    repulsorLight.Color = Color.FromArgb(255, 122, 215, 242)
                End If
                repulsorLight.Position = launchPosition + inDir
                ' The light's brightness is random between 50 and 100 on each call, and it sits
                ' one beam length in front of the launch point.
                repulsorLight.Intensity = CSng(50 + (50 * TRandom.NextDouble()))

                '###################### MANAGE PED HIT

                For Each myPed As Ped In pedsRepulsorHit
                    ' A ped counts as hit when it is within 1 unit of the beam point at its own
                    ' distance from the player, or within 2 units if it is the auto-aimed ped.
                    ' Peds in vehicles are skipped. For a ped 10 units away, the test point is the
                    ' player's position plus 10 beam lengths.
                    If Exists(myPed) AndAlso myPed <> player.Character AndAlso Exists(myPed.CurrentVehicle) = False Then
                        Dim curDistance As Double = myPed.Position.DistanceTo(player.Character.Position)
                        Dim curPos As Vector3 = player.Character.Position + (inDir * CSng(curDistance))

                        If myPed.Position.DistanceTo(curPos) <= 1 OrElse (AutoAimedPed = myPed AndAlso myPed.Position.DistanceTo(curPos) < 2) Then
                            'apply force
                            If myPed.isRagdoll = False Then
                                myPed.PreventRagdoll = False
                                myPed.ForceRagdoll(1000, True)
                            End If

                            If repulsorChest = False Then
                                myPed.ApplyForce(inDir * 0.6F, Vector3.WorldNorth * 0.5F)
                            Else
                                ' The chest beam pushes twice as hard, adds lift and sets off a
                                ' small explosion on every hit call.
                                myPed.ApplyForce(inDir * 1.2F + (Vector3.WorldUp * 0.5F), Vector3.WorldNorth * 0.5F)
                                World.AddExplosion(myPed.Position, ExplosionType.Default, 0.5F, False, True, 0.0F)
                            End If


                            If myPed.isOnFire = False Then myPed.isOnFire = True
                            myNatives.scarePeds(myPed.Position, 15, 0)

                            '###################### DRAW BULLET POSITION
                            If repulsorChest = False Then
                                ' The hit corona shrinks with distance. With a diameter of 30 at 5
                                ' units it is 30 × 50 × 0.2 = 300, and past 55 units the factor
                                ' turns negative.
                                Native.Function.Call("draw_corona", curPos.X, curPos.Y, curPos.Z, diameter * (55 - curDistance) * 0.2, 0, 0, 255, 100, 51)
                            Else
                                Native.Function.Call("draw_corona", curPos.X, curPos.Y, curPos.Z, diameter * (55 - curDistance) * 0.2, 0, 0, 122, 215, 242)
                            End If
                        End If
                    End If
                Next

                For Each myCar As Vehicle In vehRepulsorHit
                    If Exists(myCar) AndAlso myCar <> myFlyHabs Then
                        Dim curDistance As Double = myCar.Position.DistanceTo(player.Character.Position)
                        Dim curPos As Vector3 = player.Character.Position + (inDir * CSng(curDistance))

                        ' Cars use a wider 2-unit hit radius around the same projected beam point.
                        If myCar.Position.DistanceTo(curPos) <= 2 Then
                            'apply force
                            If repulsorChest Then
                                myCar.ApplyForce(inDir * 0.4F + (Vector3.WorldUp * 0.05F))

                                ' The chest beam's explosion and upward kick happen only once per
                                ' car, because the Metadata flag stays set on that vehicle across
                                ' calls.
                                If Not myCar.Metadata.chestExp Then
                                    myCar.Metadata.chestExp = True
                                    World.AddExplosion(myCar.Position - (inDir * 3.0F), ExplosionType.Default, 1.0F, False, True, 0.0F)
                                    myCar.ApplyForce(Vector3.WorldUp, Vector3.WorldNorth)
                                End If
                            Else
                                myCar.ApplyForce(inDir * 0.8F + (Vector3.WorldUp * 0.05F))
                            End If

                            myNatives.scarePeds(myCar.Position, 15, 0)
                            ' On every hit call, the fuel tank health of the car is set to -1.
                            myCar.PetrolTankHealth = -1.0F

                            '###################### DRAW BULLET POSITION
                            If repulsorChest = False Then
                                ' The car's hit corona uses 75 and a factor of 0.5, so it is
                                ' larger and fades more slowly with distance than the ped's.
                                Native.Function.Call("draw_corona", curPos.X, curPos.Y, curPos.Z, diameter * (75 - curDistance) * 0.5, 0, 0, 255, 100, 51)
                            Else
                                Native.Function.Call("draw_corona", curPos.X, curPos.Y, curPos.Z, diameter * (75 - curDistance) * 0.5, 0, 0, 122, 215, 242)
                            End If
                        End If
                    End If
                Next

                ' The hand beam fires three bullets with a damage value of 1 on each call, and the
                ' chest beam fires six. Each new end point is jittered within 0.2 units of the one
                ' before, and the fourth shot reuses the third shot's end point.
                Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)
                currentPos = currentPos.Around(0.2F)
                Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)
                currentPos = currentPos.Around(0.2F)
                Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)

                If repulsorChest = True Then
                    Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)
                    currentPos = currentPos.Around(0.2F)
                    Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)
                    currentPos = currentPos.Around(0.2F)
                    Native.Function.Call("FIRE_SINGLE_BULLET", PtfxPos.X, PtfxPos.Y, PtfxPos.Z, currentPos.X, currentPos.Y, currentPos.Z, 1)
                End If

                ' The previous spark effect is stopped before a new one is started, so only one
                ' repulsor effect handle is held at a time.
                stopPTFX(PTFXRepulsor)

                If repulsorChest = False Then
                    PTFXRepulsor = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "break_sparks", player.Character, 0, 0, 0, 0.0, 45.0, 0, CType(1219, Bone), 0.2)
                Else
                    PTFXRepulsor = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "break_sparks", player.Character, 0, 0.5, 0.3, -45.0, 0, 0, 0, 0.2)
                End If

                ' The beam lasts until its timer runs out. Then the light goes off, the player and
                ' the vehicle (when flying) are unfrozen, and the landing-brake pose is cleared on
                ' foot.
                timeRepulsorBeamON -= intervalFix()

                If timeRepulsorBeamON <= 0 Then
                    timeWaitShootRepulsor = 0
                    repulsorLight.Enabled = False
                    If flying Then myFlyHabs.FreezePosition = False
                    player.Character.FreezePosition = False

                    If flying = False AndAlso player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then player.Character.Animation.Play(animSetFlight, "", 10)
                End If
            End If
        End If
    End Sub
End Class
