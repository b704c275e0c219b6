' Runs the armour side of the Iron Man script. It handles the armour options menu, swaps the
' player between the plain model and a chosen armour, keeps the hidden helper objects in place,
' manages the delivery helicopter, and turns flight on and off. Flight works by warping the player
' into a hidden vehicle (myFlyHabs) that is frozen, moved and then released. Leaving flight hides
' that vehicle again and picks a landing animation from the exit speed, which playLandAnim later
' finishes. switchArmor calls checkRequiredObjects before equipping and pauses flight around the
' model swap with a pair of switchFlight calls. All of these routines share class fields such as
' playerArmor, bArmorON, flying and several countdown timers.
Imports GTA
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports RustemSoft.Skater.My
Imports NAudio
Imports NAudio.Wave
Imports System.Media
Imports System.Drawing.Text

Partial Public Class IronMan
    Inherits Script

    ''' <summary>
    ''' Handles one key press in the 13-row armour options menu (rows 0 to 12). Up and Down move the
    ''' cursor. Enter toggles weapons and thrusters on rows 0 to 5, or closes the submenu on row 12.
    ''' Add and Subtract nudge the back-attachment offsets on rows 6 to 11. Each change is written
    ''' out through saveArmorCFG.
    ''' </summary>
    Private Sub checkArmorOptionMenu(ByVal key As Keys)
        If key = Keys.Up Then
            armorOptionsMenuIndex -= 1
        End If
        If key = Keys.Down Then
            armorOptionsMenuIndex += 1
        End If

        ' The cursor wraps at both ends: Up from row 0 lands on row 12, and Down from row 12 lands
        ' on row 0.
        If armorOptionsMenuIndex < 0 Then armorOptionsMenuIndex = 12
        If armorOptionsMenuIndex > 12 Then armorOptionsMenuIndex = 0

        If key = Keys.Enter Then
            ' With no armour on, Enter closes both menus and changes nothing, although the cursor
            ' has already moved for Up or Down.
            If Not bArmorON Then
                bShowArmorOptionsMenu = False
                bShowMenu = False
                Exit Sub
            End If
            If armorOptionsMenuIndex = 12 Then
                bShowArmorOptionsMenu = False
                Exit Sub
            End If
            ' Rows 0 to 2 are mutually exclusive cannon modes. Turning one on clears the other
            ' two, and turning it off leaves all three off.
            If armorOptionsMenuIndex = 0 Then
                playerArmor.handCannon = Not playerArmor.handCannon
                If playerArmor.handCannon Then
                    playerArmor.shoulderCannon = False
                    playerArmor.superCannon = False
                End If
            End If
            If armorOptionsMenuIndex = 1 Then
                playerArmor.shoulderCannon = Not playerArmor.shoulderCannon
                If playerArmor.shoulderCannon Then
                    playerArmor.handCannon = False
                    playerArmor.superCannon = False
                End If
            End If
            If armorOptionsMenuIndex = 2 Then
                playerArmor.superCannon = Not playerArmor.superCannon
                If playerArmor.superCannon Then
                    playerArmor.shoulderCannon = False
                    playerArmor.handCannon = False
                End If
            End If
            ' The three thruster options toggle on their own and do not affect each other or the
            ' cannons.
            If armorOptionsMenuIndex = 3 Then
                playerArmor.bHandThrusters = Not playerArmor.bHandThrusters
            End If
            If armorOptionsMenuIndex = 4 Then
                playerArmor.bFootThrusters = Not playerArmor.bFootThrusters
            End If
            If armorOptionsMenuIndex = 5 Then
                playerArmor.bBackThrusters = Not playerArmor.bBackThrusters
            End If
            ' This save runs after Enter on any of rows 0 to 11, including rows 6 to 11, where
            ' Enter changes nothing.
            saveArmorCFG(playerArmor)
        End If
        ' Add and Subtract only act while armour is on. Position offsets move 0.01 per press and
        ' rotation offsets move 1 per press. For example, three presses on row 6 raise
        ' back_rep_x_off by 0.03. On rows outside 6 to 11 the key only re-saves the unchanged
        ' settings.
        If key = Keys.Add AndAlso bArmorON Then
            If armorOptionsMenuIndex = 6 Then
                playerArmor.back_rep_x_off += 0.01
            End If
            If armorOptionsMenuIndex = 7 Then
                playerArmor.back_rep_y_off += 0.01
            End If
            If armorOptionsMenuIndex = 8 Then
                playerArmor.back_rep_z_off += 0.01
            End If
            If armorOptionsMenuIndex = 9 Then
                playerArmor.back_rep_x_rot_off += 1
            End If
            If armorOptionsMenuIndex = 10 Then
                playerArmor.back_rep_y_rot_off += 1
            End If
            If armorOptionsMenuIndex = 11 Then
                playerArmor.back_rep_z_rot_off += 1
            End If
            saveArmorCFG(playerArmor)
        End If
        ' Mirrors the Add branch with the same step sizes, so pressing Add and then Subtract
        ' returns a value to where it was.
        If key = Keys.Subtract AndAlso bArmorON Then
            If armorOptionsMenuIndex = 6 Then
                playerArmor.back_rep_x_off -= 0.01
            End If
            If armorOptionsMenuIndex = 7 Then
                playerArmor.back_rep_y_off -= 0.01
            End If
            If armorOptionsMenuIndex = 8 Then
                playerArmor.back_rep_z_off -= 0.01
            End If
            If armorOptionsMenuIndex = 9 Then
                playerArmor.back_rep_x_rot_off -= 1
            End If
            If armorOptionsMenuIndex = 10 Then
                playerArmor.back_rep_y_rot_off -= 1
            End If
            If armorOptionsMenuIndex = 11 Then
                playerArmor.back_rep_z_rot_off -= 1
            End If
            saveArmorCFG(playerArmor)
        End If
    End Sub

    ''' <summary>
    ''' Pieces are created in order helicopter, pilot, case, each only if the previous exists. With
    ''' bCreateItens False nothing is created and only existing pieces are re-set up; once the case
    ''' has been dropped (status 2) it is left where it falls. True only when all three exist.
    ''' </summary>
    Private Function checkHeliDeliveryExists(Optional ByVal bCreateItens As Boolean = True) As Boolean
        If Not Exists(heliDelivery) Then
            If bCreateItens Then createCar(heliDelivery, heliDeliveryModel, bestCreationPos(), Vector3.Zero)
        End If
        If Exists(heliDelivery) Then
            ' The helicopter is recoloured on every call, so a newly created helicopter and an
            ' existing one both end up black.
            heliDelivery.Color = ColorIndex.Black
            If Not Exists(pilotDelivery) Then
                If bCreateItens Then createPed(pilotDeliveryModel, bestCreationPos(), pilotDelivery, 50)
            End If
            If Exists(pilotDelivery) Then
                If Not Exists(armorCase) Then
                    If bCreateItens Then createObject(armorCase, armorCaseModel, bestCreationPos(), Vector3.Zero, False)
                End If
                ' While the case is not yet dropped, each call re-attaches it 2 units in front of
                ' the helicopter and puts the pilot back in the driver seat. This lets the
                ' function also repair a setup that has come apart.
                If Exists(armorCase) AndAlso ArmorDeliveryStatus < 2 Then
                    armorCase.AttachToVehicle(heliDelivery, Vector3.RelativeFront * 2.0F, Vector3.Zero)
                    heliDelivery.MakeProofTo(False, False, False, True, True)
                    pilotDelivery.WarpIntoVehicle(heliDelivery, VehicleSeat.Driver)
                End If
            End If
        End If
        If Exists(armorCase) AndAlso Exists(heliDelivery) AndAlso Exists(pilotDelivery) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parks the delivery helicopter, with the case attached, frozen at the world origin with its
    ''' collision off, and removes its blip. It does nothing unless armour delivery is enabled and
    ''' the case exists.
    ''' </summary>
    Private Sub resetHeliDelivery()
        If Not bUseArmorDelivery Then Exit Sub
        If Exists(armorCase) Then
            ' With no helicopter there is nothing to park the case on, so the case is left where
            ' it is.
            If Not Exists(heliDelivery) Then Exit Sub
            ' Runs with creation enabled, so a missing pilot is created again before parking.
            checkHeliDeliveryExists()
            armorCase.AttachToVehicle(heliDelivery, Vector3.RelativeFront * 2.0F, Vector3.Zero)
            Native.Function.Call("SET_CAR_COLLISION", heliDelivery, False)
            heliDelivery.FreezePosition = True
            heliDelivery.Position = Vector3.Zero
            If Exists(heliDeliveryBlip) Then heliDeliveryBlip.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Equips the armour on the selected menu row, or goes back to the plain player model when the
    ''' last row is picked, all behind a screen fade. The body sits in a Try with an empty Catch, so
    ''' any failure still reaches the fade-in at the end.
    ''' </summary>
    Private Sub switchArmor()
        Game.FadeScreenOut(500, True)
        Try 'MAXIMUM CAUTIOUS MEASURE
            Dim bTmpFlightState As Boolean
            Dim tmpCamPos As Vector3 = Game.CurrentCamera.Position
            Dim tmpCamRot As Vector3 = Game.CurrentCamera.Rotation
            Wait(100)
            bTmpFlightState = flying
            ' Flight is turned off before the model swap. switchFlight toggles the state, so the
            ' matching call below turns it back on.
            If bTmpFlightState Then switchFlight(False, False)
            If armorMenuIndex = TArmorList.Count - 1 Then 'LAST LINE "MORE OPTIONS"
                ' Restores the plain character: health of 100, all proofs cleared, default
                ' components, the clothes backup, and the ammo backup for weapon ids 1 to 44 taken
                ' when armour was first put on.
                Player.Model = playerModel
                Player.MaxHealth = 100
                Player.Character.MaxHealth = 100
                Player.Character.Health = 100
                Player.Character.MakeProofTo(False, False, False, False, False)
                Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
                Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
                playerArmor = Nothing
                clothesBack.reloadClothesInfo(Player.Character)
                Dim i As Short
                For i = 1 To 44
                    Player.Character.Weapons(CType(i, GTA.Weapon)).Ammo = gunsBack(i)
                Next
                Native.Function.Call("CLEAR_ALL_CHAR_PROPS", Player.Character)
            Else
                ' If the helper objects cannot be created, no model is changed and flight is not
                ' resumed afterwards.
                If Not checkRequiredObjects() Then
                    bArmorON = False
                    bTmpFlightState = False
                    msg("IM-IV: Error creating required objects.", 5000)
                Else
                    ' The backup is taken only when switching from the plain model. Switching from
                    ' one armour to another therefore keeps the original clothes and ammo, instead
                    ' of overwriting them with the armour loadout.
                    If Player.Model.Hash = playerModel.Hash Then 'FIRST SWITCH FROM PLAYERMODEL
                        'BACKUP GUNS AND CLOTHES
                        clothesBack.getClothesInfo(Player.Character)
                        For i As Short = 1 To 44
                            gunsBack(i) = Player.Character.Weapons(CType(i, GTA.Weapon)).Ammo
                        Next


                    End If
                    ' Remembers which armour was worn before. IndexOf gives -1 if the current
                    ' armour is not in the list.
                    If Exists(playerArmor) Then lastArmorMenuIndex = TArmorList.IndexOf(playerArmor)
                    playerArmor = TArmorList(armorMenuIndex)
                    Player.Model = playerArmor.model
                    Wait(500) 'Avoid crashes
                    Player.Character.FreezePosition = False
                    Player.MaxHealth = 1000
                    Player.Character.MaxHealth = 1000
                    Player.Character.Health = 1000
                    ' Falling and collision damage proofing is on if either the
                    ' no-collision-detection setting or the fall-damage setting is set.
                    Player.Character.MakeProofTo(False, True, False, bNoFlightCollisionDetection OrElse bPlayerFallingDamageProof, True)
                    Player.Character.CanBeDraggedOutOfVehicle = False
                    Player.Character.CanBeKnockedOffBike = False
                    Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
                    setArmorComponentVar()
                    reattachDarts()
                    Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, playerArmor.anim_group)
                    bFirstDraw = True
                End If
                'HERE WE GO, NEW ARMOR SELECTED.
            End If
            bDrawTargetOther = False
            ' Targets locked with the previous armour do not carry over to the new one.
            targetsListDarts.Clear()
            ' Armour counts as on only when the picked row's armour was put on, so a failed helper
            ' creation leaves it off.
            bArmorON = armorMenuIndex < TArmorList.Count - 1 AndAlso playerArmor Is TArmorList(armorMenuIndex)
            bShowArmorMenu = False
            If bTmpFlightState Then switchFlight(False, False)
            If Exists(Game.DefaultCamera) Then
                Native.Function.Call("SET_CAM_POS", Game.DefaultCamera, tmpCamPos.X, tmpCamPos.Y, tmpCamPos.Z)
                Native.Function.Call("SET_CAM_ROT", Game.DefaultCamera, tmpCamRot.X, tmpCamRot.Y, tmpCamRot.Z)
            End If
            ' Without armour, every enemy blip is deleted and its ped released, one entry at a
            ' time. Each call sits in its own Try, so a blip or ped that is already gone does not
            ' stop the loop. The Wait(5) yields once per entry.
            If Not bArmorON Then
                Player.Character.Animation.Play(animSetFlight, "", 5.0, AnimationFlags.Unknown05)
                While TEnemyBlipList.Count > 0
                    Try
                        TEnemyBlipList(0).blip.Delete()
                    Catch
                    End Try
                    Try
                        TEnemyBlipList(0).p.NoLongerNeeded()
                    Catch
                    End Try
                    TEnemyBlipList.RemoveAt(0)
                    Wait(5)
                End While
            End If

            ' The tower's unequip checkpoint and light are shown only while armour is on.
            If Exists(towerUnequipArmorCheckpoint) AndAlso Exists(towerUnequipArmorLight) Then
                towerUnequipArmorCheckpoint.Visible = bArmorON
                towerUnequipArmorLight.Enabled = bArmorON
            End If
        Catch
        End Try
        lastHealth = 0
        Game.FadeScreenIn(500)
    End Sub

    ''' <summary>
    ''' Creates any missing hidden helper objects. It returns False only when the flight vehicle
    ''' cannot be created: it retries every 50 ms for about 2 seconds, roughly 40 tries. A failure
    ''' to create any other object is tolerated, and the function still returns True.
    ''' </summary>
    Private Function checkRequiredObjects() As Boolean
        If Not Exists(myFlyHabsNormal) Then
            Dim lastChanceCap As Date = Now
            Do While Not Exists(myFlyHabsNormal)
                createCar(myFlyHabsNormal, "faggio", bestCreationPos(), Vector3.Zero)
                Wait(50)
                If Not Exists(myFlyHabsNormal) AndAlso Now.Subtract(lastChanceCap).TotalMilliseconds >= 2000 Then Exit Do
            Loop
            If Not Exists(myFlyHabsNormal) Then Return False
            OH.hideVehicle(myFlyHabsNormal, True)
            ' myFlyHabs is the vehicle that switchFlight warps the player into. Here it is pointed
            ' at the normal flight vehicle.
            myFlyHabs = myFlyHabsNormal
        End If
        If Not Exists(jetSoundAux) Then
            createObject(jetSoundAux, "cj_dart_1", bestCreationPos(), Vector3.Zero, False)
            If Exists(jetSoundAux) Then
                Native.Function.Call("set_object_collision", jetSoundAux, False)
                jetSoundAux.Visible = False
                jetSoundAux.FreezePosition = True
            End If
        End If

        ' Tops the dart pool up to 10 entries. For example, with 7 darts there are 3 creation
        ' attempts. Attempts that fail are not retried here, so the pool can stay below 10 until
        ' the next call.
        If DartsList.Count < 10 Then
            For i As Short = 1 To 10 - DartsList.Count
                tmpDart = New TDarts
                createObject(tmpDart.dart, "cj_dart_6", bestCreationPos(), Vector3.Zero, False)
                If Exists(tmpDart.dart) Then DartsList.Add(tmpDart)
            Next
        End If
        If Not Exists(superCannonHitObject) Then
            createObject(superCannonHitObject, "bm_new_wheel01", bestCreationPos(), Vector3.Zero, False)
            If Exists(superCannonHitObject) Then
                Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", superCannonHitObject, 50.0, -1.0, 0, 0, 0, 0)
                OH.hideObject(superCannonHitObject, True)
            End If
        End If
        If Not Exists(liftCar_AttachPoint) Then 'MIGHT NOT BE NEEDED
            createObject(liftCar_AttachPoint, "amb_apple_1", bestCreationPos(), Vector3.Zero, False)
            If Exists(liftCar_AttachPoint) Then
                OH.hideObject(liftCar_AttachPoint, True)
            End If
        End If
        If Not Exists(lampPoleAux) Then
            createObject(lampPoleAux, "cj_carp_roll_1", bestCreationPos(), Vector3.Zero, False)
            If Exists(lampPoleAux) Then OH.hideObject(lampPoleAux, True)
        End If
        If Not Exists(grabbedpoleHitObject) Then
            createObject(grabbedpoleHitObject, "cj_carp_roll_1", bestCreationPos(), Vector3.Zero, False)
            If Exists(grabbedpoleHitObject) Then
                Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", grabbedpoleHitObject, 2000.0, -1.0, 0, 0, 0, 0)
                OH.hideObject(grabbedpoleHitObject, True)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Closes the weapon selector, gives control back to the player and resets the game time scale
    ''' to normal speed.
    ''' </summary>
    Private Sub resetPlayerControl()
        bShowingWeaponSelector = False
        Native.Function.Call("SET_PLAYER_CONTROL", Player, True)
        GameTimeScale = 1.0
    End Sub

    ''' <summary>
    ''' Plays a debris sound and clears the target fields on every dart. In darts or rockets mode it
    ''' then resets each dart's bone, offset and rotation and hides it. Even and odd pool indices
    ''' alternate between two attach offsets. In any other gunMode only the targets are cleared.
    ''' </summary>
    Private Sub reattachDarts()
        Native.Function.Call("play_sound_from_ped", -1, "general_explosions_debris_1", Player.Character)
        For Each t As TDarts In DartsList
            t.target = Nothing
            t.targetVeh = Nothing
            t.targetSuperGuy = Nothing
        Next
        Dim i, j As Short

        If gunMode = gunMode_Darts Then '|_ needed at first use
            For i = 0 To DartsList.Count - 1
                If i Mod 2 = 0 Then
                    DartsList(i).attachPos = Vector3.WorldUp * 0.15F + Vector3.RelativeFront * 0.1F + Vector3.RelativeRight * 0.1F
                Else
                    DartsList(i).attachPos = Vector3.WorldUp * 0.15F + Vector3.RelativeFront * 0.1F + Vector3.RelativeRight * -0.2F
                End If
                DartsList(i).attachBone = CType(14752, Bone)
                DartsList(i).attachRotation.Z = -80
                DartsList(i).attachRotation.Y = -1.4
                DartsList(i).attachRotation.X = 0
                DartsList(i).Hide()
            Next

        ElseIf gunMode = gunMode_Rockets Then
            For j = 0 To DartsList.Count - 1
                If j Mod 2 = 0 Then
                    DartsList(j).attachPos = Vector3.RelativeTop * 0.05F
                Else
                    DartsList(j).attachPos = Vector3.RelativeTop * (-0.1F)
                End If
                DartsList(j).attachBone = CType(1219, Bone)
                DartsList(j).attachRotation.Z = 0
                DartsList(j).attachRotation.Y = -1.4
                DartsList(j).attachRotation.X = 0
                DartsList(j).Hide()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Toggles between flying and walking. Unless a water impact forced the call, the toggle is
    ''' refused in these cases: during the timeRestartFlight cooldown, when the player is dead, or
    ''' when the player sits in a vehicle whose model differs from the flight vehicle's.
    ''' </summary>
    Private Sub switchFlight(Optional ByVal bExplosionResult As Boolean = False, Optional ByVal bWaterImpact As Boolean = False, Optional ByVal forceSafeLand As Boolean = False)
        If Not Exists(myFlyHabsNormal) Then Exit Sub
        If Not bWaterImpact Then
            If timeRestartFlight > 0 Then Exit Sub
            If Player.Character.Health <= 0 Then Exit Sub
            If Exists(Player.Character.CurrentVehicle) Then
                If Player.Character.CurrentVehicle.Model <> myFlyHabs.Model Then Exit Sub
            End If
        End If
        ' The cooldown is set before the water check below, so a cancelled take-off still blocks
        ' the next toggle.
        timeRestartFlight = 200
        flying = Not flying
        stopPTFX(PTFX_SmokeLB)
        stopPTFX(PTFX_SmokeRB)
        timeFalling = 0
        bLandAnim = False
        ' A take-off started while the player is ragdolled in water is undone, and flying is set
        ' back to False.
        If flying AndAlso Player.Character.isRagdoll Then
            If Native.Function.Call(Of Boolean)("is_char_in_water", Player.Character) Then
                flying = False
                Exit Sub
            End If
        End If
        If flying Then
            Player.Character.isRagdoll = False
            If Native.Function.Call(Of Boolean)("is_char_in_water", Player.Character) Then Player.Character.Position += Vector3.WorldUp * 2
            timeHideFlyAbs = 0
            OH.releaseVehicle(myFlyHabs, True, False)
            For Each v As Vehicle In World.GetVehicles(Player.Character.Position, 10)
                If Exists(v) AndAlso v <> myFlyHabs Then v.isRequiredForMission = True
            Next
            ' The flight vehicle is moved frozen with collision off to half a unit above the
            ' player, the player is warped in, and then collision is restored and it is released
            ' at the same spot. This order places the vehicle before it can collide with the
            ' player.
            Dim tmpPos As Vector3 = Player.Character.Position + Vector3.WorldUp * 0.5F
            Native.Function.Call("set_car_collision", myFlyHabs, False)
            myFlyHabs.FreezePosition = False
            myFlyHabs.Position = tmpPos
            myFlyHabs.FreezePosition = True
            myFlyHabs.Heading = Player.Character.Heading
            Player.Character.Task.ClearAll()
            Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.Unknown05)
            myFlyHabs.MakeProofTo(True, True, True, False, True)
            myFlyHabs.CanBeDamaged = False
            myFlyHabs.CanBeVisiblyDamaged = False
            ' Speed, position, rotation and thrust inputs are reset from the flight vehicle, so no
            ' state from the previous flight carries over. myLastPos and lastZPos start 2 units
            ' above the player.
            mySpeed = myFlyHabs.Speed
            myLastPos = Player.Character.Position
            myLastPos.Z += 2
            vRotation = myFlyHabs.Rotation
            upAmount = 0
            downAmount = 0
            forwardAmount = 0
            backwardAmount = 0
            lastZPos = myLastPos.Z
            bFast = False
            jetSoundDistance = 10
            jetSoundDesiredDistance = 10
            ' Recreates any helper objects that went missing. The result is not checked, and the
            ' jet sound only plays if jetSoundAux exists.
            checkRequiredObjects()
            If Exists(jetSoundAux) Then
                jetSoundAux.FreezePosition = False
                If getGameSoundID(IDsndJets1) Then
                    Native.Function.Call("play_sound_from_object", IDsndJets1, "GENERAL_WEAPONS_ROCKET_LOOP", jetSoundAux)
                End If
            End If
            If Not bAimDown Then heightFix = 6
            Player.Character.WarpIntoVehicle(myFlyHabs, VehicleSeat.Driver)
            Native.Function.Call("set_car_collision", myFlyHabs, True)
            myFlyHabs.FreezePosition = False
            myFlyHabs.Position = tmpPos
            ' A car being carried is re-attached 1.2 units above the flight vehicle. Its stored
            ' rotation is converted from degrees to radians for the native call.
            If Exists(liftedCar) Then
                Native.Function.Call("detach_car", liftedCar)
                Native.Function.Call("ATTACH_CAR_TO_CAR", liftedCar, myFlyHabs, False, 0, 0, 1.2, GTA.Helper.DegreeToRadian(liftedCarOriginalRotation.X), GTA.Helper.DegreeToRadian(liftedCarOriginalRotation.Y), GTA.Helper.DegreeToRadian(liftedCarOriginalRotation.Z))
            End If
        Else
            ' The velocity is read before the vehicle is hidden, so the player can keep the flight
            ' momentum on foot.
            Dim tmpVel As Vector3 = myFlyHabs.Velocity
            If Exists(jetSoundAux) Then jetSoundAux.FreezePosition = True
            getGameSoundID(IDsndJets1)
            If Exists(liftedCar) Then
                Native.Function.Call("detach_car", liftedCar)
                ' A carried car is dropped with a push along the player's facing, scaled by half
                ' the player's speed, plus one unit upward. The camera offsets go back to their
                ' on-foot values.
                liftedCar.ApplyForce(Player.Character.Direction * Player.Character.Velocity.Length() * 0.5F + Vector3.WorldUp)
                liftedCar = Nothing
                camZAttach = 0.5
                camYAttach = -2.0
                OH.hideObject(liftCar_AttachPoint, True)
                Wait(250)
            End If
            OH.hideVehicle(myFlyHabs, True)
            Player.Character.Task.ClearAllImmediately()
            lastFlightZ2 = Player.Character.Position.Z
            ' Chooses how the player lands. A water impact gives half the flight velocity plus an
            ' upward push and a balance reaction. A normal exit keeps the full velocity and picks
            ' an animation by speed: at most speedSlow gives the braking animation, above
            ' speedFast gives free fall, anything between gives the decelerating fall. It also
            ' flags bLandAnim for playLandAnim. An explosion or a forced safe landing plays no
            ' landing animation.
            If bWaterImpact Then
                Player.Character.Velocity = tmpVel / 2 + Vector3.WorldUp
                Player.Character.Euphoria.BodyBalance.Start(1000)
            ElseIf Not bExplosionResult AndAlso Not forceSafeLand Then
                Player.Character.Velocity = tmpVel
                If tmpVel.Length <= speedSlow Then
                    Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.Unknown05)
                ElseIf tmpVel.Length > speedFast Then 'Fall back(until free_to_deccelerate)
                    Player.Character.Animation.Play(animSetFlight, "free_fall", 5, AnimationFlags.Unknown05)
                Else
                    Player.Character.Animation.Play(animSetFlight, "free_fall_deccelerate", 5, AnimationFlags.Unknown05)
                End If
                playerLandVel = Player.Character.Velocity
                playerLandVel.Z = 0
                bLandAnim = True
                timeLandAnim = 0
            Else
                bLandAnim = False
                timeLandAnim = 0
                Player.Character.Animation.Play(animSetFlight, "", 5, AnimationFlags.Unknown05)
            End If
            ' Starts the countdown used when hiding the flight vehicle after landing. Take-off set
            ' it to 0 instead.
            timeHideFlyAbs = 500
        End If
        ' Both directions reset the flight timers the same way.
        timeResetFlight = -666
        timeOfFlight = 0
    End Sub

    ''' <summary>
    ''' Finishes a landing, based on the fall animation chosen in switchFlight. Braking leads to a
    ''' safe landing with the player's speed set to the facing direction. The decelerating fall
    ''' halves the velocity and plays a fast landing. Anything else also plays the fast landing
    ''' through securePlayAnim.
    ''' </summary>
    Private Sub playLandAnim()
        If flying Then Exit Sub
        If Not Player.Character.isRagdoll Then
            If Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then
                Player.Character.Velocity = Player.Character.Direction
                Player.Character.Animation.Play(animSetFlight, "land_safe", 10, AnimationFlags.Unknown01)
            ElseIf Player.Character.Animation.isPlaying(animSetFlight, "free_fall_deccelerate") Then
                Player.Character.Velocity /= 2
                Player.Character.Animation.Play(animSetFlight, "land_fast", 5, AnimationFlags.Unknown01)
            Else
                securePlayAnim(Player.Character, animSetFlight, "land_fast", 20, AnimationFlags.Unknown01)
            End If
        End If
        ' Damage scales with how long the player has been falling. For example, timeFalling of 800
        ' gives Ceiling(400) = 400 damage and scares nearby peds. Above 1000 the player is also
        ' ragdolled for 2 seconds after a 200 ms pause. Falls of 500 or less cause no damage and
        ' play crashEffect instead.
        If timeFalling > 500 Then
            Dim dmg As Short = CShort(Ceiling(timeFalling * 0.5))
            Native.Function.Call("damage_char", Player.Character, CInt(dmg), 1)
            myNatives.scarePeds(Player.Character.Position, 7.0, 0)
            If timeFalling > 1000 Then
                Wait(200)
                Player.Character.PreventRagdoll = False
                Player.Character.ForceRagdoll(2000, True)
            End If
        Else
            crashEffect()
        End If
        Wait(500)
    End Sub
End Class
