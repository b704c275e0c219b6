' Steers a flying character each tick from keyboard and gamepad input, and tracks and spawns
' hostile peds around the player. KeyboardControlTick updates shared accumulators (mySpeed,
' forwardAmount, backwardAmount, upAmount, downAmount, heightFix, lastZPos), turns them into
' forces on myFlyHabs, and sets the particle sizes for hands and boots. searchEnemies runs on a
' countdown and scans peds within 200 units, gives hostile ones blips in TEnemyBlipList, and drops
' entries once the wanted level clears or the ped dies. Kills counted there feed checkCopKill,
' which raises the wanted level and can call createNewTSuperGuy, the routine that builds armored
' enemies or allies into TSuperGuyList.
Imports GTA
Imports GTA.Native
Imports System.Runtime.InteropServices
Imports System.Media
Imports NAudio


Partial Public Class IronMan
    Inherits Script


#Region "variaveis AI"

    'controles

#End Region

#Region "AI"

    Private Sub KeyboardControlTick()
        Dim vRot As Vector3 : vRot = myFlyHabs.Rotation

        ' While a car is lifted, speed is clamped to 30 before this tick's acceleration is added.
        If mySpeed > 30 AndAlso Exists(liftedCar) Then
            mySpeed = 30
        End If

        If bMoveFDown Then
            mySpeed += 0.5

            ' Above 100 a second 0.5 is added, so speed then rises by 1 per tick instead of 0.5.
            If mySpeed > 100 Then
                mySpeed += 0.5
            End If
        ElseIf forwardAmount > 0 Then
            ' With forward released, forwardAmount eases back to 0 by 0.5 per tick; the leftover
            ' push is applied only while aiming.
            forwardAmount -= 0.5
            If forwardAmount < 0 Then forwardAmount = 0
            If bAimDown Then
                myFlyHabs.ApplyForce(myFlyHabs.Direction * CSng(forwardAmount))
            End If
        End If

        ' Aiming bleeds speed by 1 per tick but not below 60, e.g. 62 becomes 61, then 60, then
        ' stays.
        If bAimDown AndAlso (mySpeed > 60) Then
            mySpeed -= 1
            If mySpeed < 60 Then mySpeed = 60
        End If

        If bMoveBDown Then
            'função frear
            If (mySpeed > 50) Then
                ' Braking is proportional above 50 and linear below, e.g. 80 becomes 76, while 40
                ' becomes 38.
                mySpeed *= 0.95
            Else
                mySpeed -= 2
            End If



            ' Once braking drives speed negative, backwardAmount, which only goes down to -10 in
            ' 0.5 steps, pushes against the facing direction.
            If mySpeed < 0 Then
                myFlyHabs.ApplyForce(myFlyHabs.Direction * CSng(backwardAmount))
                lastZPos = myFlyHabs.Position.Z
                If (backwardAmount > -10) Then backwardAmount -= 0.5
            End If
        ElseIf backwardAmount < 0 Then
            ' After brake release the reverse push decays toward 0 by 0.5 per tick, applied along
            ' the camera direction rather than the body direction.
            backwardAmount += 0.5

            If backwardAmount > 0 Then backwardAmount = 0
            myFlyHabs.ApplyForce(Game.CurrentCamera.Direction * CSng(backwardAmount))
        End If

        ' Up thrust ramps by 0.5 per tick to a cap of 15; lastZPos follows the new height so the
        ' hover correction further down does not pull back toward the old altitude.
        If bSprintDown OrElse XControl.isButtonDown(XControl.BUTTON_BUMPER_RIGHT, 0) Then
            myFlyHabs.ApplyForce(Vector3.WorldUp * upAmount)
            lastZPos = myFlyHabs.Position.Z

            If upAmount < 15 Then
                upAmount += 0.5
            End If
        ElseIf upAmount > 0 Then
            ' On release the up thrust decays twice as fast as it built, 1 per tick, e.g. 15 fades
            ' out in 15 ticks.
            upAmount -= 1

            If upAmount < 0 Then upAmount = 0
            myFlyHabs.ApplyForce(Vector3.WorldUp * upAmount)
            lastZPos = myFlyHabs.Position.Z
        End If

        ' Mirrors the up thrust: ramps to 15 while held, decays by 1 per tick after, and keeps
        ' lastZPos current.
        If bCrouchDown OrElse XControl.isButtonDown(XControl.BUTTON_BUMPER_LEFT, 0) Then
            myFlyHabs.ApplyForce(Vector3.WorldDown * downAmount)
            lastZPos = myFlyHabs.Position.Z
            If downAmount < 15 Then
                downAmount += 0.5
            End If
        ElseIf downAmount > 0 Then
            downAmount -= 1
            If downAmount < 0 Then downAmount = 0
            myFlyHabs.ApplyForce(Vector3.WorldDown * downAmount)
            lastZPos = myFlyHabs.Position.Z
        End If

        ' Below speedSlow the body hovers: it holds the height stored in lastZPos and gains ground
        ' clearance when aiming close to the ground.
        If myRealSpeed <= speedSlow Then
            If bAimDown Then
                ' Within 1.5 of the ground, heightFix grows by 0.8 while under 4 minus the gap,
                ' e.g. at a gap of 1.0 it grows until it reaches at least 3.0.
                If World.GetGroundPosition(Player.Character.Position).DistanceTo(Player.Character.Position) < 1.5 Then
                    If heightFix < 4.0F - World.GetGroundPosition(Player.Character.Position).DistanceTo(Player.Character.Position) Then
                        heightFix += 0.8
                    End If
                    lastZPos = myFlyHabs.Position.Z
                Else
                    ' A drop below lastZPos gives a negative difference, so WorldDown times it is
                    ' an upward force equal to the drop, e.g. 2 units low gives a push of 2 up.
                    If (myFlyHabs.Position.Z - lastZPos) < 0 Then
                        myFlyHabs.ApplyForce(Vector3.WorldDown * CSng(myFlyHabs.Position.Z - lastZPos))
                    End If
                End If
            Else
                If (myFlyHabs.Position.Z - lastZPos) < 0 Then
                    myFlyHabs.ApplyForce(Vector3.WorldDown * CSng(myFlyHabs.Position.Z - lastZPos))
                End If
            End If


            'Left
            If bMoveLDown AndAlso myFlyHabs.Speed <= speedSlow Then
                ' Slow strafing also adds a small upward component so the sideways push does not
                ' sink the body.
                myFlyHabs.ApplyForceRelative(Vector3.RelativeLeft * 4.0F + Vector3.RelativeTop * 2.0F)
            End If

            'RIGHT
            If bMoveRDown AndAlso myFlyHabs.Speed <= speedSlow Then
                myFlyHabs.ApplyForceRelative(Vector3.RelativeRight * 4.0F + Vector3.RelativeTop * 2.0F)
            End If


            ' The clearance boost fades by 0.2 per tick once it is no longer being topped up.
            If heightFix > 0 Then
                myFlyHabs.ApplyForce(Vector3.WorldUp * heightFix)
                heightFix -= 0.2
            End If
        End If


        'walk length

        If bMoveLDown Then
            ' Strafing enlarges the hand effect on the side opposite the move direction.
            ptfxRightHandSize = 1.5
            ptfxLeftHandSize = 1.0
        Else
            If bMoveRDown Then
                ptfxLeftHandSize = 1.5
                ptfxRightHandSize = 1.0
            Else
                ptfxLeftHandSize = 1.0
                ptfxRightHandSize = 1.0
            End If
        End If

        ' Holding forward grows the boot effect by 0.01 per tick up to 1.5, about 50 ticks from
        ' 1.0.
        If bMoveFDown Then
            If ptfxBootSize < 1.5 Then
                ptfxBootSize += 0.01
                If ptfxBootSize > 1.5 Then ptfxBootSize = 1.5
            End If
        Else
            ' When not moving forward, both hand sizes are reset to 1.5 here, replacing whatever
            ' the strafe branch above set.
            ptfxLeftHandSize = 1.5
            ptfxRightHandSize = 1.5
            ptfxBootSize = 1.0
        End If


        'end lenght
        If Not Exists(AutoAimedPed) Then
            ' Without an auto-aim target, vRotation is passed through tryFixRotation and written
            ' back to the body each tick; the local vRot read at the start is not used for this.
            tryFixRotation(vRotation, 0, 0.5)
            myFlyHabs.Rotation = vRotation

        End If
    End Sub

    Private Sub searchEnemies()
        Try

            ' The full scan runs at most once per 1000 ms of accumulated intervalFix time; other
            ' ticks only count down.
            If timeWaitSearchEnemy <= 0 Then


                timeWaitSearchEnemy = 1000

                Dim wantedLevel As Short : wantedLevel = myNatives.getWantedLevel()
                Dim exist As Boolean
                Dim p As Ped
                Dim tkp As TEnemyBlip
                Dim sg As TSuperGuy

                Dim i As Short


                ' With no wanted level and no enemy peds within 200 units, the scan is skipped and
                ' only the cleanup loop runs.
                If (wantedLevel <= 0) Then
                    If Not Native.Function.Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", Player.Character, Player.Character.Position.X, Player.Character.Position.Y, Player.Character.Position.Z, 200.0) Then
                        GoTo lblListaBlips
                    End If
                End If

                Dim hasVehicle As Boolean

                For Each p In GTA.World.GetPeds(Player.Character.Position, 200)
                    ' Only living peds of ped type 2 are tagged, and only while a wanted level is
                    ' active.
                    If Exists(p) AndAlso (p.Health > 0) AndAlso (wantedLevel > 0) AndAlso (p.PedType = CType(2, PedType)) Then
                        exist = False
                        ' Linear search keeps a ped from getting a second blip on later scans.
                        For Each tkp In TEnemyBlipList
                            If tkp.p = p Then
                                exist = True
                                Exit For
                            End If
                        Next

                        If exist Then
                            Continue For
                        End If


                        ' A ped sitting in seat 1 of a helicopter is also promoted to a TSuperGuy
                        ' below.
                        hasVehicle = (Exists(p.CurrentVehicle) AndAlso p.CurrentVehicle.Model.isHelicopter AndAlso (p.CurrentVehicle.GetPedOnSeat(CType(1, VehicleSeat)) = p))

                        tmpTEnemyBlip = New TEnemyBlip
                        tmpTEnemyBlip.p = p

                        tmpTEnemyBlip.blip = p.AttachBlip
                        tmpTEnemyBlip.blip.Color = CType(6, BlipColor)
                        tmpTEnemyBlip.blip.Friendly = False
                        tmpTEnemyBlip.blip.Scale = 0.7F
                        tmpTEnemyBlip.blip.Display = CType(2, BlipDisplay)
                        TEnemyBlipList.Add(tmpTEnemyBlip)

                        If (hasVehicle) Then

                            'create T Superguy
                            exist = False
                            ' Same duplicate guard for TSuperGuyList, so a ped seen on several
                            ' scans is promoted at most once.
                            For Each sg In TSuperGuyList
                                If (sg.p = p) Then
                                    exist = True
                                    Exit For
                                End If
                            Next
                            If (Not exist) Then
                                createNewTSuperGuy(p)
                            End If


                        End If

                    End If
                Next


' Reached either after the scan or directly by the GoTo above.
lblListaBlips:
                'lista blips

                For i = CShort(TEnemyBlipList.Count - 1) To 0 Step -1
                    ' When the wanted level is gone, tracked peds and vehicles are released, their
                    ' blips deleted and the entries dropped.
                    If (wantedLevel <= 0) AndAlso Exists(TEnemyBlipList.Item(i).p) AndAlso TEnemyBlipList.Item(i).p.PedType = CType(2, PedType) Then
                        TEnemyBlipList.Item(i).p.NoLongerNeeded()
                        If Exists(TEnemyBlipList.Item(i).v) Then
                            TEnemyBlipList.Item(i).v.NoLongerNeeded()
                        End If
                        If Exists(TEnemyBlipList.Item(i).blip) Then
                            TEnemyBlipList.Item(i).blip.Delete()
                        End If

                        TEnemyBlipList.RemoveAt(i)
                    ElseIf Not Exists(TEnemyBlipList.Item(i).p) OrElse (TEnemyBlipList.Item(i).p.Health <= 0) Then

                        ' Only health strictly below zero counts as a kill, so a ped removed at
                        ' exactly 0 is not counted.
                        If Exists(TEnemyBlipList.Item(i).p) AndAlso (TEnemyBlipList.Item(i).p.Health < 0) Then
                            copKillCont += 1
                            checkCopKill()
                        End If

                        If Exists(TEnemyBlipList.Item(i).p) Then
                            TEnemyBlipList.Item(i).p.NoLongerNeeded()
                        End If

                        If Exists(TEnemyBlipList.Item(i).v) Then
                            TEnemyBlipList.Item(i).v.NoLongerNeeded()
                        End If

                        If Exists(TEnemyBlipList.Item(i).blip) Then
                            TEnemyBlipList.Item(i).blip.Delete()
                        End If

                        TEnemyBlipList.RemoveAt(i)

                    End If
                Next
            Else
                ' Countdown step between scans.
                timeWaitSearchEnemy -= intervalFix()
            End If
        Catch
        End Try
    End Sub

    Private Function checkCopKill() As Boolean
        ' The 21st counted kill escalates: the counter resets, the wanted level goes up by one
        ' and, if no super guy exists, a new one is spawned. Returns whether this happened.
        If copKillCont > 20 Then
            copKillCont = 0

            Dim wantlevel As Short : wantlevel = myNatives.getWantedLevel + 1
            myNatives.changeWantedLevel(wantlevel, True)

            If TSuperGuyList.Count = 0 Then
                createNewTSuperGuy(Nothing)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub createNewTSuperGuy(ByVal p As Ped, Optional ByVal ally As Boolean = False, Optional ByVal bShowMsg As Boolean = False)
        ' When flying slowly the body is frozen in place for the duration, since the model-load
        ' wait below yields the script.
        Dim bIsHelicopter As Boolean : bIsHelicopter = (flying AndAlso (myRealSpeed <= speedSlow))
        Dim bExistsP As Boolean = False
        Dim vGroundPos As Vector3

        If bShowMsg Then
            bShowMenu = False
            If ally Then
                msg("Creating new ally", 3000)
            Else
                msg("Creating new enemy", 3000)
            End If
        End If

        Try
            If bIsHelicopter Then
                myFlyHabs.FreezePosition = True
            End If
            Dim tr As Boolean
            Dim exist, aim As Boolean
            Dim model As GTA.Model
            Dim armor As TArmor
            Dim tArmorList As List(Of TArmor)

            Dim cont As Short = 0
            Dim contHeli As Short = 0
            Dim st As TSuperGuy


            ' Counts existing super guys on the requested side only, keeping helicopter passengers
            ' in a separate count for their own limit.
            For Each st In TSuperGuyList
                If ally Then
                    If Not st.enemy Then

                    Else
                        Continue For
                    End If
                Else
                    If st.enemy Then
                    Else
                        Continue For
                    End If
                End If


                If st.heliPassenger Then
                    contHeli += 1
                Else
                    cont += 1
                End If

            Next

            ' Each limit check throws to jump straight to the Catch, so nothing is created and the
            ' freeze is still undone afterwards.
            If (ally AndAlso (cont >= maxAlly)) Then
                If bShowMsg Then
                    msg("Maximum number of Allies reached...", 2000)
                End If
                Throw New GTA.NonExistingObjectException
            End If

            ' The enemy cap applies only when a new ped must be spawned; converting an existing
            ' ped is limited by the helicopter cap instead.
            If ((Not ally) AndAlso (cont >= maxEnemy)) AndAlso Not Exists(p) Then
                If bShowMsg Then
                    msg("Maximum number of Enemies reached...", 2000)
                End If
                Throw New GTA.NonExistingObjectException
            End If

            If ((Not ally) AndAlso (contHeli >= maxEnemyHeli)) AndAlso Exists(p) Then
                If bShowMsg Then
                    msg("Maximum number of Enemies reached...", 2000)
                End If
                Throw New GTA.NonExistingObjectException
            End If

            ' tr records that the ped is spawned here rather than passed in; it decides where the
            ' blip is attached.
            tr = Not Exists(p)

            exist = False
            aim = False
            tArmorList = New List(Of TArmor)

            ' Collects armors marked for the requested side; with none, creation stops with a
            ' message.
            For i As Short = 0 To CShort(TEnemyAllyArmorList.Count - 1)
                If Not ally AndAlso TEnemyAllyArmorList.Item(i).enemy Then

                ElseIf ally AndAlso TEnemyAllyArmorList.Item(i).ally Then

                Else
                    Continue For
                End If

                tArmorList.Add(TEnemyAllyArmorList.Item(i))
                exist = True
            Next

            If Not exist Then
                If bShowMsg Then
                    If ally Then
                        msg("There is no armors to be used as ally", 3000)
                    Else
                        msg("There is no armors to be used as enemy", 3000)
                    End If
                End If
                Throw New GTA.NonExistingObjectException
            End If

            TRandom.Next()
            TRandom.Next()
            ' Next(0, Count) excludes the upper bound, so with 3 armors the index is 0, 1 or 2.
            armor = tArmorList.Item(TRandom.Next(0, tArmorList.Count))
            model = armor.model
            aim = armor.AIM_Robot


            tmpEnemy = New TSuperGuy
            tmpEnemy.armor = armor

            If Not Exists(p) Then


                ' Spawn point is the nearest pavement to a spot about 180 units away, falling back
                ' to the raw spot if the pavement lies farther than 180.
                vGroundPos = World.GetNextPositionOnPavement(Player.Character.Position.Around(180))

                If vGroundPos.DistanceTo(Player.Character.Position) > 180 Then
                    vGroundPos = Player.Character.Position.Around(180)
                End If

                bExistsP = True

                ' Waits for the model in 25 ms steps until it loads or about 500 ms of intervalFix
                ' time has passed; creation then proceeds either way.
                Native.Function.Call("REQUEST_MODEL", model.Hash)
                Dim ti As Double = 0
                While (ti < 500) AndAlso (Native.Function.Call(Of Boolean)("HAS_MODEL_LOADED", model.Hash) = False)
                    ti += intervalFix()
                    Script.Wait(25)
                End While
                If Not ally Then
                    ' The ped is created 100 units above a point near the player, then moved onto
                    ' the ground spawn point once it exists.
                    p = World.CreatePed(model, Player.Character.Position.Around(10) + Vector3.WorldUp * 100)
                Else
                    p = World.CreatePed(model, Player.Character.Position.Around(10) + Vector3.WorldUp * 100)
                End If
            End If


            If Not Exists(p) Then
                If bShowMsg Then
                    If ally Then
                        msg("Error creating new ally :(", 3000)
                    Else
                        msg("Error creating new enemy :(", 3000)
                    End If
                End If
                Throw New GTA.NonExistingObjectException
            Else
                If bExistsP Then
                    p.Position = vGroundPos
                End If

                tmpEnemy.p = p

                tmpEnemy.r = Nothing

                If Not ally Then
                    tmpEnemy.targetPed = Player.Character
                End If

                tmpEnemy.enemy = Not ally

                ' A dart object from freeRocketList is reused when available, otherwise a new one
                ' is created.
                If freeRocketList.Count > 0 Then
                    tmpEnemy.r = freeRocketList.Item(0)
                    freeRocketList.RemoveAt(0)
                End If

                If Not Exists(tmpEnemy.r) Then
                    createObject(tmpEnemy.r, "cj_dart_1", bestCreationPos(), Vector3.Zero, False)
                End If


                If Exists(tmpEnemy.r) Then
                    Native.Function.Call("set_object_collision", tmpEnemy.r, True)

                    tmpEnemy.r.Visible = False
                    tmpEnemy.r.FreezePosition = False
                    ' The dart is attached hidden to the ped at bone 15857; the super guy is added
                    ' to TSuperGuyList only if this object exists.
                    tmpEnemy.r.AttachToPed(tmpEnemy.p, 15857, Vector3.Zero, Vector3.Zero)

                    Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", tmpEnemy.r, False)

                    ' For a ped that was passed in, the blip goes on tmpEnemy.heli; for a spawned
                    ' ped it goes on the ped itself.
                    If (Not tr) Then
                        tmpEnemy.heliPassenger = (Exists(p.CurrentVehicle) AndAlso p.CurrentVehicle.Model.isHelicopter)
                        If (tmpEnemy.heliPassenger) Then
                            tmpEnemy.heli = p.CurrentVehicle
                        End If
                        tmpEnemy.blip = tmpEnemy.heli.AttachBlip
                    Else
                        tmpEnemy.blip = tmpEnemy.p.AttachBlip
                    End If

                    tmpEnemy.blip.Friendly = ally
                    tmpEnemy.blip.Display = CType(2, BlipDisplay)

                    If Not ally Then
                        ' Enemies get blip color 9 and allies color 0; the voice cue plays only
                        ' for enemies while the armor is on.
                        tmpEnemy.blip.Color = CType(9, BlipColor)

                        If bArmorON Then

                            jarvis_enemy.play(True)
                        End If
                    Else

                        tmpEnemy.blip.Color = CType(0, BlipColor)

                    End If

                    ' Super guys get 1000 health, mission-character status, no ragdoll and the
                    ' proofs set by MakeProofTo.
                    tmpEnemy.p.MaxHealth = 1000
                    tmpEnemy.p.Health = 1000
                    tmpEnemy.p.BecomeMissionCharacter()
                    tmpEnemy.p.PreventRagdoll = True
                    tmpEnemy.p.MakeProofTo(False, True, False, True, True)

                    TSuperGuyList.Add(tmpEnemy)
                End If
            End If


        Catch
        End Try

        ' Undoes the freeze set at the start, also after any exception caught above.
        If bIsHelicopter Then
            myFlyHabs.FreezePosition = False
        End If
    End Sub


#End Region


End Class
