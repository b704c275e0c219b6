' Runs one tick of the flying "super guy" peds and their rockets, then counts down the pending
' explosions in TSuperGuyExplodeList. For each live entry the loop steers the ped toward or away
' from its target, adjusts its altitude, picks a flight animation and turns it to face the target.
' It also runs a rocket cycle: cooldown, then aiming, then launch, then homing flight, then
' explosion and reattachment. Dead or broken entries are killed and removed after a countdown.
' Every timer is decreased by intervalFix() each tick. Several class-level fields are shared with
' the rest of the script: timeWaitBeep, bMissileAlarm, explosionEffectTime, timePlayJarvisWarn and
' timePlayJarvisCongrats.
Imports GTA
Imports GTA.Native

Partial Public Class IronMan
    Inherits Script

    ' Super guys
    Private Sub superGuyTick()
        ' Set by any enemy that has aimed at the player for more than 100 ms this tick. It is
        ' checked once after the loop, so several aiming enemies still produce only one beep
        ' countdown.
        Dim hasEnemySound As Boolean = False
        ' Set once a locked rocket heading for the player has fired the beep this tick, so only
        ' one rocket can trigger the beep per tick.
        Dim hasEnemy As Boolean = False
        ' The loop walks backward from the last index, so earlier indices stay valid if an entry
        ' is taken out of the list during the pass.
        For eIndex As Short = TSuperGuyList.Count - 1 To 0 Step -1
            With TSuperGuyList(eIndex)
                ' The entry needs both its ped (.p) and its rocket object (.r). If either is gone,
                ' the final Else branch kills any remaining ped and hands the entry to
                ' removeSuperGuy.
                If Exists(.p) AndAlso Exists(.r) Then
                    ' A guy more than 300 units from the player is killed and .p is cleared. On
                    ' the next tick Exists(.p) fails, so the entry is removed through the final
                    ' Else branch.
                    If .p.Position.DistanceTo(Player.Character.Position) > 300 Then
                        .p.Die()
                        .p = Nothing
                        .heli = Nothing
                        If Exists(.blip) Then
                            .blip.Delete()
                        End If
                        Continue For
                    End If
                    ' Living guys run the full behaviour. A dead guy falls through to the
                    ' removeTime countdown below.
                    If .p.Health > 0 Then
                        ' A guy with no helicopter retriggers its jet muzzle effects every tick
                        ' after stopping the previous handles. Non-AIM_Robot armor places the
                        ' effects on two bones. AIM_Robot armor places them at ±0.5 offsets beside
                        ' the ped.
                        If Not Exists(.heli) Then
                            stopPTFX(.ptfxL)
                            stopPTFX(.ptfxR)
                            If Not .armor.AIM_Robot Then
                                GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", .p, 0.08, 0.05, 0.0, 90.0, 0, 0, 420, 0.5)
                                GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", .p, 0.08, 0.05, 0.0, 90.0, 0, 0, 425, 0.5)
                            Else
                                GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED", "muz_smg", .p, 0.5, 0, 0.5, 0, 90.0, 0, 0.5)
                                GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED", "muz_smg", .p, -0.5, 0, 0.5, 0, 90.0, 0, 0.5)
                            End If
                        ' A guy that has a helicopter assigned but is not sitting in it is killed,
                        ' and the helicopter is released to the game.
                        ElseIf .heli <> .p.CurrentVehicle Then
                            .heli.NoLongerNeeded()
                            .heli = Nothing
                            .p.Die()
                        End If
                        ' Helicopter passengers do nothing while the player's armor is off.
                        If .heliPassenger AndAlso Not bArmorON Then
                            Continue For
                        End If
                        ' 无飞行装置的飞行模式下，死亡超人直接update结束
                        If Exists(.p.CurrentVehicle) AndAlso .heliPassenger AndAlso .p.CurrentVehicle <> .heli Then
                            .p = Nothing
                            Continue For
                        ElseIf .heliPassenger AndAlso Not Exists(.p.CurrentVehicle) Then
                            .p = Nothing
                            Continue For
                        End If
                        ' 原版
                        .p.CancelAmbientSpeech()
                        ' 不是乘客，并且没有在开车时的状况
                        If Not Exists(.p.CurrentVehicle) Then
                            If Not .p.isRagdoll Then
                                ' explosionEffectTime is set to 250 when a rocket blast hits this
                                ' guy. Until it runs out, all flight control is skipped; ragdoll
                                ' protection is restored once it reaches zero.
                                If .explosionEffectTime > 0 Then
                                    .explosionEffectTime -= intervalFix()
                                    If .explosionEffectTime <= 0 Then
                                        .p.PreventRagdoll = True
                                    End If
                                    Continue For
                                End If
                                ' params
                                Dim v As Vector3 = .p.Velocity
                                ' 确定目标
                                Dim targetPed As Ped = .targetPed
                                ' lastV is the full speed, vertical part included, taken before
                                ' the flattening below. It drives stuck detection, the near-ground
                                ' push direction and the animation choice.
                                Dim lastV As Double = .p.Velocity.DistanceTo(Vector3.Zero)

                                ' Zeroing Z each tick removes vertical momentum, so altitude comes
                                ' only from the ApplyForce calls later in this tick.
                                v.Z = 0
                                Dim dist As Double
                                If Not Exists(targetPed) Then
                                    targetPed = Player.Character
                                End If
                                dist = .p.Position.DistanceTo(targetPed.Position)
                                ' A guy more than 10 units from its target that is almost
                                ' stationary horizontally (under 1) gets its facing direction as
                                ' velocity. This starts it moving, and the heading is set to face
                                ' the target at the end of each tick.
                                If dist > 10 AndAlso v.DistanceTo(Vector3.Zero) < 1 Then
                                    v = .p.Direction
                                End If
                                .p.Velocity = v

                                ' stuck
                                If dist > 30 Then
                                    If lastV < 6 Then
                                        If .stuckTime < 1500 Then
                                            .stuckTime += intervalFix()
                                        End If
                                    ElseIf .stuckTime > 0 Then
                                        .stuckTime -= intervalFix()
                                    End If
                                Else
                                    .stuckTime = 0
                                End If
                                If .stuckTime > 1000 Then
                                    ' WTF 阿凡达模式
                                    .collision(False)
                                Else
                                    ' WTF 封印模式，超人之间撞死
                                    .collision(True)
                                End If
                                ' Beyond 30 units, ground within 5 units below the guy, or below a
                                ' point 15 units ahead, counts as near ground. It then gets an
                                ' upward push of 5 plus a push of 4 backward if slower than 2, or
                                ' forward otherwise. Being near ground skips the normal altitude
                                ' and steering forces for this tick.
                                Dim nearGround As Boolean = False
                                If dist > 30 Then
                                    ' in the air pos
                                    Dim GP1 = World.GetGroundPosition(.p.Position + .p.Direction * 15, GroundType.Closest)
                                    If GP1.Z + 5 > .p.Position.Z OrElse World.GetGroundPosition(.p.Position, GroundType.Closest).Z + 5 > .p.Position.Z Then
                                        If lastV < 2 Then
                                            .p.ApplyForce((Vector3.WorldUp * 5) - (.p.Direction * 4))
                                        Else
                                            .p.ApplyForce((Vector3.WorldUp * 5) + (.p.Direction * 4))
                                        End If
                                        nearGround = True
                                    End If
                                End If
                                If Not nearGround Then
                                    '控制高度
                                    If Exists(.targetPed) AndAlso .targetPed.isSittingInVehicle() Then
                                        .p.ApplyForce(Vector3.WorldUp * (.targetPed.Position.Z - .p.Position.Z) * 0.2F)
                                    Else
                                        .p.ApplyForce(Vector3.WorldUp * (Player.Character.Position.Z - .p.Position.Z))
                                    End If
                                    ' react time
                                    If .timeToReact > 0 Then
                                        .timeToReact -= intervalFix()
                                        If .timeToReact <= 0 Then
                                            .timeReacting = 500
                                            If TRandom.Next(1, 20) Mod 2 = 0 Then
                                                .reactDir = Vector3.RelativeLeft
                                            Else
                                                .reactDir = Vector3.RelativeRight
                                            End If
                                        End If
                                        ' 目标AI，vs enemy
                                    ElseIf .enemy Then
                                        If dist > 180 Then
                                            .p.Position += (.p.Direction * (dist - 180 + 10))
                                            .moveForce = 1
                                        ElseIf (.targetPed <> Player.Character AndAlso dist > 20) OrElse (.targetPed = Player.Character AndAlso dist > 30) Then
                                            ' 接近目标
                                            .p.ApplyForce(Vector3.Normalize(targetPed.Position - .p.Position) * CSng(.moveForce))
                                            .moveForce += 0.01
                                        ElseIf (.targetPed <> Player.Character AndAlso dist < 10) OrElse (.targetPed = Player.Character AndAlso dist < 20) Then
                                            ' 离开目标
                                            .p.ApplyForce(Vector3.Normalize(.p.Position - targetPed.Position) * 3)
                                            .moveForce = 1
                                        End If
                                    Else
                                        ' 超人，import 接近用户
                                        If dist > 180 Then
                                            .p.Position += (.p.Direction * (dist - 180 + 10))
                                        End If
                                        If Exists(.targetPed) Then
                                            If dist > 20 Then
                                                .p.ApplyForce(Vector3.Normalize(targetPed.Position - .p.Position) * CSng(.moveForce))
                                                .moveForce += 0.01
                                            ElseIf dist < 10 Then
                                                .p.ApplyForce(Vector3.Normalize(.p.Position - targetPed.Position) * 3)
                                                .moveForce = 1
                                            End If
                                        Else
                                            If dist > 10 Then
                                                .p.ApplyForce(Vector3.Normalize(targetPed.Position - .p.Position) * CSng(.moveForce))
                                                .moveForce += 0.01
                                            ElseIf dist < 8 Then
                                                v = Vector3.Normalize(.p.Position - targetPed.Position)
                                                v.Z = 0
                                                .p.Velocity = v
                                                .moveForce = 1
                                            End If
                                        End If
                                    End If
                                    If .timeReacting > 0 Then
                                        .timeReacting -= intervalFix()
                                        .p.ApplyForceRelative(.reactDir * 0.5F)
                                    End If
                                    ' When lifeChanged() reports true, the damage spark effect is
                                    ' restarted. For non-robot armor one of two bones and sizes is
                                    ' chosen with equal chance.
                                    If .lifeChanged() Then
                                        stopPTFX(.ptfxDamage)
                                        If Not .armor.AIM_Robot Then
                                            If TRandom.NextDouble() < 0.5 Then
                                                .ptfxDamage = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", .p, 0, 0, 0, 0, 0, 0, 1205, 0.5)
                                            Else
                                                .ptfxDamage = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", .p, 0, 0, 0, 0, 0, 0, 1219, 0.2)
                                            End If
                                        Else
                                            .ptfxDamage = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", .p, 0, 0, 0, 0, 0, 0, 1205, 0.5)
                                        End If
                                    End If

                                    ' 免死 use jetpack
                                    If .p.Position.Z - World.GetGroundPosition(.p.Position, GroundType.Closest).Z < 10 Then
                                        .p.ApplyForce(Vector3.WorldUp)
                                    End If
                                End If

                                ' speed limit
                                If .moveForce > 10 Then
                                    .moveForce = 10
                                End If
                                ' For non-robot armor the brake animation plays when the guy is
                                ' slow (at most 1.2 × speedSlow) or when its velocity direction
                                ' differs from its facing by more than 60 degrees. Two unit
                                ' vectors are more than 1 apart exactly when the angle between
                                ' them exceeds 60°. Above 0.8 × speedFast the fast free-fall
                                ' animation plays, and in between the decelerate animation plays.
                                ' Each animation is started only if it is not already playing, so
                                ' it is not restarted every tick.
                                If Not .armor.AIM_Robot Then
                                    If lastV <= speedSlow * 1.2 OrElse (.p.Position + Vector3.Normalize(.p.Velocity)).DistanceTo(.p.Position + .p.Direction) > 1 Then
                                        If animSetFlight.isInMemory AndAlso Not .p.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then
                                            .p.Animation.Play(animSetFlight, "full_brake_for_landing", 5.0F, AnimationFlags.Unknown05)
                                        End If
                                    ElseIf lastV > (speedFast * 0.8) Then
                                        If animSetFlight.isInMemory AndAlso Not .p.Animation.isPlaying(animSetFlight, "free_fall_fast") Then
                                            .p.Animation.Play(animSetFlight, "free_fall_fast", 3.0F, AnimationFlags.Unknown05)
                                        End If
                                    ElseIf lastV > speedSlow * 1.2 Then
                                        If animSetFlight.isInMemory AndAlso Not .p.Animation.isPlaying(animSetFlight, "free_fall_deccelerate") Then
                                            .p.Animation.Play(animSetFlight, "free_fall_deccelerate", 3.0F, AnimationFlags.Unknown05)
                                        End If
                                    End If
                                Else
                                    ' AIM_Robot armor always holds the brake animation.
                                    If animSetFlight.isInMemory AndAlso Not .p.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then
                                        .p.Animation.Play(animSetFlight, "full_brake_for_landing", 5.0F, AnimationFlags.Unknown05)
                                    End If
                                End If
                                ' The guy faces its primary target if there is one, else its
                                ' secondary target, else the player.
                                If Exists(.targetPed) Then
                                    .p.Heading = Helper.DirectionToHeading(Vector3.Normalize(.targetPed.Position - .p.Position))
                                ElseIf Exists(.targetPedSecondary) Then
                                    .p.Heading = Helper.DirectionToHeading(Vector3.Normalize(.targetPedSecondary.Position - .p.Position))
                                Else
                                    .p.Heading = Helper.DirectionToHeading(Vector3.Normalize(Player.Character.Position - .p.Position))
                                End If
                            End If
                            ' The guy's entry into ragdoll is detected once. 500 ms later it is
                            ' forced out of ragdoll, its tasks are cleared and the brake animation
                            ' is replayed, so it resumes flying.
                            If .p.isRagdoll AndAlso Not .isRagDoll Then
                                .isRagDoll = True
                                .unstableTime = 500
                            End If
                            If .unstableTime > 0 Then
                                .unstableTime -= intervalFix()
                                If .unstableTime <= 0 Then
                                    .isRagDoll = False
                                    .p.isRagdoll = False
                                    .p.Task.ClearAllImmediately()
                                    .p.Animation.Play(animSetFlight, "full_brake_for_landing", 10, AnimationFlags.Unknown05)
                                End If
                            End If
                        End If
                        ' 炮台控制 takes effect only if there is a targetPed
                        ' 瞄准中
                        If Exists(.targetPed) Then
                            If Not .bLaunched AndAlso .targetPed.Health > 0 Then
                                ' 炮台发射中
                                If .AimCoolDown > 0 Then
                                    .AimCoolDown -= intervalFix()
                                    If .AimCoolDown < 200 Then
                                        .shootCannonTick()
                                    End If
                                    .AimingTime = 0
                                Else
                                    ' Aiming resets under several conditions. In a helicopter:
                                    ' stepping one unit to its left or right changes the distance
                                    ' to the target by less than 0.2. On foot: the target is
                                    ' behind the guy. Also: the target is over 200 away, or the
                                    ' guy is on foot and over 70 or under 10 away. For example,
                                    ' with 50 ms intervals, ten uninterrupted ticks reach 500 and
                                    ' launch.
                                    If .AimingTime < 500 Then
                                        ' In VB, AndAlso binds tighter than OrElse, so the flag
                                        ' becomes true only for an enemy aiming at the player with
                                        ' more than 100 ms accumulated.
                                        hasEnemySound = hasEnemySound OrElse (.enemy AndAlso .targetPed = Player.Character AndAlso .AimingTime > 100)
                                        If Exists(.heli) AndAlso .p.CurrentVehicle = .heli Then
                                            If Math.Abs(.heli.GetOffsetPosition(Vector3.RelativeLeft).DistanceTo(.targetPed.Position) - .heli.Position.DistanceTo(.targetPed.Position)) < 0.2 OrElse Math.Abs(.heli.GetOffsetPosition(Vector3.RelativeRight).DistanceTo(.targetPed.Position) - .heli.Position.DistanceTo(.targetPed.Position)) < 0.2 Then
                                                .AimingTime = 0
                                            End If
                                        ElseIf Exists(.targetPed) Then
                                            If .p.GetOffsetPosition(Vector3.RelativeFront).DistanceTo(.targetPed.Position) > .p.Position.DistanceTo(.targetPed.Position) Then
                                                .AimingTime = 0
                                            End If
                                        End If
                                        If .p.Position.DistanceTo(.targetPed.Position) > 200 Then
                                            .AimingTime = 0
                                        End If
                                        ' While the guy is getting up, entering a vehicle or
                                        ' ragdolling, AimingTime is neither increased nor reset by
                                        ' the range checks.
                                        If Not .p.isGettingUp AndAlso Not .p.isGettingIntoAVehicle AndAlso Not .p.isRagdoll Then
                                            If Not Exists(.p.CurrentVehicle) AndAlso .p.Position.DistanceTo(.targetPed.Position) > 70 OrElse Not Exists(.p.CurrentVehicle) AndAlso .p.Position.DistanceTo(.targetPed.Position) < 10 Then
                                                .AimingTime = 0
                                            Else
                                                .AimingTime += intervalFix()
                                            End If
                                        End If
                                        ' Cannon fire continues only while AimingTime is under
                                        ' 450, so the last 50 ms before launch are quiet.
                                        If .AimingTime < 450 Then
                                            .shootCannonTick()
                                        End If
                                        ' 瞄准成功
                                    Else
                                        ' Launch: the rocket is detached and unfrozen and made
                                        ' visible, then pushed along the normalized direction to
                                        ' the target with force 15. The launcher's velocity and
                                        ' the target's velocity are both zeroed.
                                        .bLocked = True
                                        .bLaunched = True
                                        .AimingTime = 0
                                        .timeOut = 0
                                        .bReadyToBlowUp = False
                                        ' 定义炮弹移动方向
                                        .r.FreezePosition = False
                                        .p.Velocity = Vector3.Zero
                                        .r.Detach()
                                        .flightDir = Vector3.Normalize(.targetPed.Position - .r.Position)
                                        .r.Velocity = .flightDir
                                        .r.ApplyForce(.flightDir * 15)
                                        .r.Visible = True
                                        .targetPed.Velocity = Vector3.Zero
                                        ' 播放一次rocket_launch的声音
                                        GTA.Native.Function.Call("play_sound_from_object", -1, "rocket_launch", .r)
                                        ' 播放背景rocket移动的声音
                                        If getGameSoundID(.IDMoveSound) Then
                                            GTA.Native.Function.Call("play_sound_from_object", .IDMoveSound, "GENERAL_WEAPONS_ROCKET_LOOP", .r)
                                        End If
                                        stopPTFX(.PTFXMove)

                                        .PTFXMove = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", .r, 0, 0, 0, 0, 0, 0, 1.0)

                                        .AimCoolDown = 500

                                        ' The matching entry is found by comparing peds, and it
                                        ' gets a random 0–500 ms reaction delay for the dodge
                                        ' above. The search stops at the first match.
                                        For Each j In TSuperGuyList
                                            If j.p = .p Then
                                                j.timeToReact = 500 * TRandom.NextDouble()
                                                Exit For
                                            End If
                                        Next

                                    End If
                                End If
                            Else
                                ' 被锁定目标
                                ' super guy
                                If Not .enemy Then
                                    For Each j In TSuperGuyList
                                        If j.p = .targetPed Then
                                            j.targetPed = .p
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' params
                                If .bLocked Then
                                    .flightDir = Vector3.Normalize(.targetPed.Position - .r.Position)
                                    If .r.Position.DistanceTo(.p.Position) > (.targetPed.Position + .targetPed.Direction).DistanceTo(.p.Position) Then
                                        .bLocked = False
                                    End If
                                End If
                                ' Velocity
                                If .r.Position.DistanceTo(.p.Position) < 10 Then
                                    .r.Velocity = (.flightDir * 40) + (Vector3.WorldUp * 0.5F)
                                Else
                                    .r.ApplyForce((.flightDir * 15) + (Vector3.WorldUp * 0.5F))
                                End If
                                ' The rocket's rotation follows flightDir only while locked, so
                                ' after the lock ends it keeps its last orientation.
                                If .bLocked Then
                                    Dim tmpR = Helper.DirectionToRotation(.flightDir, 0)
                                    tmpR.Y += 90
                                    tmpR.Z -= 90
                                    .r.Rotation = tmpR
                                End If
                                ' 逼近到目标 找到目标
                                If Not .bReadyToBlowUp Then
                                    If .r.Position.DistanceTo(.p.Position) > 10 OrElse .r.Position.DistanceTo(.targetPed.Position) < 2 Then
                                        .bReadyToBlowUp = True
                                        GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", .r, True)
                                    End If
                                End If
                                ' For a locked rocket aimed at the player, bMissileAlarm is raised
                                ' every tick. The beep is repeated whenever the shared
                                ' timeWaitBeep countdown, reset to 10, runs out.
                                If .bLocked AndAlso Not hasEnemy AndAlso .targetPed = Player.Character Then
                                    If timeWaitBeep <= 0 Then
                                        timeWaitBeep = 10
                                        hasEnemy = True
                                        If bSoundOK AndAlso bArmorON Then
                                            sndBeep.Play()
                                        End If
                                    Else
                                        timeWaitBeep -= intervalFix()
                                    End If
                                    bMissileAlarm = True
                                End If
                                ' 碰撞到目标
                                If .timeOut <= 1000 AndAlso Not GTA.Native.Function.Call(Of Boolean)("has_object_collided_with_anything", .r) Then
                                    .timeOut += intervalFix()
                                    .rocketVisible = myNatives.isCoordVisible(.r.Position, 1.0)
                                    If .rocketVisible Then
                                        .rocketPos2D = myNatives.CoordToScreen(.r.Position)
                                    End If
                                Else
                                    ' 爆炸中
                                    GTA.Native.Function.Call("stop_sound", .IDMoveSound)
                                    stopPTFX(.PTFXMove)
                                    World.AddExplosion(.r.Position)
                                    myNatives.scarePeds(.r.Position, 20, 0)
                                    ' 破坏行动起来
                                    If .targetPed.Position.DistanceTo(.r.Position) < 5 Then
                                        For Each targetPed In World.GetPeds(.r.Position, 5)
                                            If Exists(targetPed) Then
                                                targetPed.PreventRagdoll = False
                                                ' The player, unless in god mode, gets
                                                ' explosionEffectTime 500 and a balance reaction.
                                                ' The reaction lasts 2000 ms, with flight switched
                                                ' off, if the player was flying, or 1000 ms
                                                ' otherwise. A Jarvis warning is also scheduled
                                                ' 200–399 later.
                                                If targetPed = Player.Character Then
                                                    If Not bGodMode Then

                                                        explosionEffectTime = 500
                                                        If flying Then
                                                            switchFlight(True, False, False)
                                                            .targetPed.Euphoria.BodyBalance.Start(2000)
                                                        Else
                                                            .targetPed.Euphoria.BodyBalance.Start(1000)
                                                        End If

                                                        timePlayJarvisWarn = TRandom.Next(200, 400)

                                                    End If
                                                Else
                                                    ' Each super guy in the blast gets
                                                    ' explosionEffectTime 250, which pauses its flight
                                                    ' control (see above). Every non-player ped in the
                                                    ' blast ragdolls for 5000 ms.
                                                    For Each j In TSuperGuyList
                                                        If j.p = targetPed Then
                                                            j.explosionEffectTime = 250
                                                        End If
                                                    Next
                                                    targetPed.ForceRagdoll(5000, False)
                                                End If
                                                ' Each ped in range is pushed along the rocket's
                                                ' flight direction with force 3, applied at a small
                                                ' northward offset.
                                                targetPed.ApplyForce(Vector3.Normalize(.flightDir) * 3, Vector3.WorldNorth * 0.5F)
                                                If targetPed = Player.Character AndAlso Not bGodMode Then
                                                    damageTime = 0
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' Reset for the next cycle: collisions stop being recorded,
                                    ' the rocket is hidden, a fresh move sound ID is fetched, and
                                    ' the rocket is reattached to the launcher's bone. Clearing
                                    ' bLaunched lets the cooldown branch run again.
                                    GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", .r, False)

                                    .r.Visible = False

                                    getGameSoundID(.IDMoveSound)
                                    .r.AttachToPed(.p, 15857, Vector3.Zero, Vector3.Zero)
                                    .bLaunched = False

                                End If

                            End If

                            ' kick ped
                            If .targetPed.Health <= 0 Then
                                .targetPed = Nothing
                            End If
                            ' 寻找目标  only for super guy
                        ElseIf .enemy Then
                            .targetPed = Player.Character
                        Else
                            ' An ally picks the first live enemy within 100 units that no ally
                            ' already targets. If every nearby enemy is taken, targetBoss keeps
                            ' the last taken one found, and it is used as a fallback so allies can
                            ' gang up.
                            Dim minDist As TSuperGuy = Nothing
                            Dim targetBoss As Ped = Nothing
                            For Each sg In TSuperGuyList
                                If Exists(sg.p) AndAlso sg.enemy AndAlso sg.p.Health > 0 Then
                                    If sg.p.Position.DistanceTo(.p.Position) < 100 Then
                                        minDist = sg
                                        For Each t In TSuperGuyList
                                            If Not t.enemy AndAlso t.targetPed = sg.p Then
                                                minDist = Nothing
                                                targetBoss = sg.p
                                                Exit For
                                            End If
                                        Next
                                        If Exists(minDist) Then
                                            .targetPed = minDist.p
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            ' find target boss if no target boss follower found
                            If Not Exists(.targetPed) AndAlso Exists(targetBoss) Then
                                .targetPed = targetBoss
                            End If

                            ' The secondary target is the first live ped in TEnemyBlipList within
                            ' 60 of the player. It is searched for only when there is neither a
                            ' primary nor a secondary target.
                            If Not Exists(.targetPed) AndAlso Not Exists(.targetPedSecondary) Then
                                For Each sg In TEnemyBlipList
                                    If Exists(sg.p) AndAlso sg.p.Health > 0 Then
                                        If sg.p.Position.DistanceTo(Player.Character.Position) < 60 Then
                                            .targetPedSecondary = sg.p
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' A secondary target gets only cannon fire, never rockets, and is dropped
                        ' once dead.
                        If Not Exists(.targetPed) AndAlso Exists(.targetPedSecondary) Then
                            If .targetPedSecondary.Health <= 0 Then
                                .targetPedSecondary = Nothing
                            Else
                                .shootCannonTick()
                            End If
                        End If

                    ' The removeTime value -666 triggers the one-time death handling. Setting it
                    ' to 1000 both starts the removal countdown and stops this branch from running
                    ' again. An enemy that dies while targeting the player, and is not a
                    ' helicopter passenger, schedules a Jarvis congratulation 200–399 later.
                    ElseIf .removeTime = -666 Then
                        .removeTime = 1000
                        If Exists(.p) Then
                            If Not Exists(.p.CurrentVehicle) Then .p.Task.ClearAllImmediately()
                            .p.Die()
                            .p.ForceRagdoll(50000, False)
                        End If
                        If .enemy AndAlso .targetPed = Player.Character AndAlso Not .heliPassenger Then
                            timePlayJarvisCongrats = TRandom.Next(200, 400)
                        End If
                    Else
                        ' When the countdown ends, the entry is handed to removeSuperGuy.
                        If .removeTime > 0 Then
                            .removeTime -= intervalFix()
                            If .removeTime <= 0 Then
                                removeSuperGuy(TSuperGuyList(eIndex))
                            End If
                        End If
                    End If
                Else
                    ' With the ped still present it is killed and ragdolled. Tasks are cleared
                    ' first only when it is on foot. If the ped is gone, heliPassenger is cleared
                    ' before removeSuperGuy is called.
                    If Exists(.p) Then
                        If Not Exists(.p.CurrentVehicle) Then .p.Task.ClearAllImmediately()
                        .p.Die()
                        .p.ForceRagdoll(50000, False)
                    Else
                        .heliPassenger = False
                    End If
                    removeSuperGuy(TSuperGuyList(eIndex))
                End If
            End With
        Next
        ' One beep countdown covers all aiming enemies. The 100 reset gives a slower beep than the
        ' 10 used for locked rockets, and both share timeWaitBeep.
        If hasEnemySound Then
            If timeWaitBeep <= 0 Then
                timeWaitBeep = 100
                If bSoundOK AndAlso bArmorON Then
                    sndBeep.Play()
                End If
                bMissileAlarm = True
            Else
                timeWaitBeep -= intervalFix()
            End If
        End If

        ' The explode list is walked backward so that RemoveAt(i) leaves the indices still to
        ' visit unchanged.
        For i As Short = TSuperGuyExplodeList.Count - 1 To 0 Step -1
            With TSuperGuyExplodeList(i)
                If .timeToExplode > 0 Then
                    .timeToExplode -= intervalFix()
                    ' During the last 1000 ms a corona is drawn at the bone with size (1000 -
                    ' timeToExplode) × 0.2. For example, it is 100 at 500 ms left and nearly 200
                    ' just before the blast.
                    If .timeToExplode <= 1000 AndAlso Exists(.p) Then
                        Dim pos = .p.GetBonePosition(1205)
                        ' 光圈从小到大
                        GTA.Native.Function.Call("draw_corona", pos.X, pos.Y, pos.Z, (1000 - .timeToExplode) * 0.2, 0, 0, 200, 200, 255)
                    End If
                    ' At zero the stored damage effect is stopped, a rocket explosion is added at
                    ' the bone, peds within 15 are scared and a destruction effect is started. The
                    ' entry is removed even if its ped no longer exists.
                    If .timeToExplode <= 0 Then
                        If Exists(.p) Then
                            GTA.Native.Function.Call("stop_ptfx", .ptfxDamage)
                            World.AddExplosion(.p.GetBonePosition(1205), ExplosionType.Rocket, 1000, True, True, 1.5)
                            myNatives.scarePeds(.p.Position, 15, 0)
                            .ptfxDamage = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_ped", "exp_ship_destroy", .p, 0, 0, 0, 0, 0, 0, 0.2)
                        End If
                        TSuperGuyExplodeList.RemoveAt(i)
                    End If
                End If
            End With
        Next

    End Sub

End Class
