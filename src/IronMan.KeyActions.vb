' Handles key presses for an Iron Man style script in GTA IV. First it checks where the player
' stands in the tower: teleport points, the garage, the save point and the armor selector. Then it
' handles the open armor menu and the last-armor hotkey. Last come the armor-only hotkeys: mask,
' wanted level, god mode, allies, enemies, weapon wheel, melee, gun modes, camera mode and shot
' setup. Teleport branches fade the screen out, move the character, level the camera, wait and
' fade back in, then leave the sub. updateCamPosInTower and meleeAttack are the helpers, and all
' of this code shares state through class fields.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports NAudio
Imports NAudio.Wave

Partial Public Class IronMan
    Inherits Script

    ''' <summary>
    ''' Receives one key and checks it in a fixed order: G, then T, then the location branches for
    ''' E, then the open armor menu, then the last-armor hotkey, and only while bArmorON the armor
    ''' hotkeys. Every teleport branch ends with Exit Sub, so one press moves the player at most
    ''' once. The armor hotkeys below that point do not exit, so several of them can run for the
    ''' same press.
    ''' </summary>
    Private Sub fakeKeydown(ByVal key As Keys)
        If key = Keys.G Then
            ' G within 1 unit of the tower exit or of either floor point sends the player to the
            ' garage start. For example, standing on towerGoToNextFloor and pressing G lands the
            ' player at towerGarage_Initial_pos.
            If Player.Character.Position.DistanceTo(towerExit) < 1.0F OrElse Player.Character.Position.DistanceTo(towerGoToNextFloor) < 1.0F OrElse Player.Character.Position.DistanceTo(towerGoToArmorFloor) < 1.0F Then
                If flying Then
                    ' Every teleport branch calls switchFlight(False, False, True) while flying
                    ' before the screen fades, so the character is moved only after that call.
                    Call switchFlight(False, False, True)
                End If
                ' The move happens behind the faded screen, and the 1000 ms wait lets the fade
                ' finish before the position changes.
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                ' The Try keeps a failed move from skipping FadeScreenIn below. Without it, an
                ' exception would leave the screen black.
                Try

                    Player.Character.Position = towerGarage_Initial_pos
                    Player.Character.Heading = towerGarage_Initial_heading
                    ' The camera heading is given in degrees and converted by
                    ' Helper.DegreeToRadian before the native call. Pitch 0 levels the view.
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(107.0F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)

                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            End If
        End If
        If key = Keys.T Then
            ' T at the garage exit returns the player to the tower exit, facing 126 degrees.
            If Player.Character.Position.DistanceTo(towerGarage_exit) < 1.0F Then
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try
                    Player.Character.Position = towerExit
                    Player.Character.Heading = 126.0F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(126.0F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()
                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub
            End If

            ' The garage entrance uses a 3 unit radius, not 1, which leaves room for a vehicle. If
            ' the player is in a vehicle and not flying, they must get out before the teleport.
            If Player.Character.Position.DistanceTo(towerGarage_entrance) < 3.0F Then

                If Not flying AndAlso Exists(Player.Character.CurrentVehicle) Then
                    Player.Character.Task.ClearAll()
                    Player.Character.Task.LeaveVehicle()
                    ' Polls every 100 ms until the vehicle is gone or the Seconds part of the
                    ' elapsed time reaches 3.
                    Dim d As Date = Now
                    While Exists(Player.Character.CurrentVehicle) AndAlso (Now.Subtract(d).Seconds < 3)
                        Me.Wait(100)
                    End While

                    ' If a normal exit did not work, the tasks are cleared at once and the poll
                    ' runs again. If the player is still seated after that, the branch shows an
                    ' error and stops without fading or moving.
                    If Exists(Player.Character.CurrentVehicle) Then
                        Player.Character.Task.ClearAllImmediately()
                        d = Now
                        While Exists(Player.Character.CurrentVehicle) AndAlso (Now.Subtract(d).Seconds < 3)
                            Me.Wait(100)
                        End While
                        If Exists(Player.Character.CurrentVehicle) Then
                            msg("An error occurred.", 2000)
                            Exit Sub
                        End If
                    End If
                End If

                ' Once on foot, this is the same teleport to towerExit used by T at the garage
                ' exit.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try
                    Player.Character.Position = towerExit
                    Player.Character.Heading = 126.0F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(126.0F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()
                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try
                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub
            End If

        End If

        ' Each ElseIf below is a separate E action, chosen by the player's position. The first one
        ' that matches runs and ends the sub, so their order sets the priority.
        If key = Keys.E Then
            ' When a direct-select object exists, its modelName is looked up in TArmorList. The
            ' index of the match becomes armorMenuIndex and switchArmor equips it. The object is
            ' cleared whether or not a match was found, so the next E press falls through to the
            ' position checks.
            If Exists(towerArmorDirectSelect) Then ' es owner TDirectArmor object, has a littleArmor is spawned
                Dim bFound As Boolean = False
                For Each littleArmor As TArmor In TArmorList
                    If littleArmor.model = towerArmorDirectSelect.modelName Then
                        armorMenuIndex = TArmorList.IndexOf(littleArmor)
                        Call switchArmor()
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    ' On a miss, the error appears one second later and no armor is changed.
                    Call Wait(1000)
                    msg("Error: Armor not found.", 2000)
                End If
                towerArmorDirectSelect = Nothing
                Exit Sub
            ElseIf bCreateSafeHouse AndAlso Player.Character.Position.DistanceTo(towerSaveGamePos) < 1.0F Then


                ' Save point: only when bCreateSafeHouse is set and the player is within 1 unit of
                ' towerSaveGamePos. The player is moved to towerRestorePoint before the save menu
                ' native is called. Unlike the other branches, this one waits another second after
                ' the fade-in.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try
                    Player.Character.Position = towerRestorePoint
                    Call waitPlayerStops()
                    Call GTA.Native.Function.Call("ACTIVATE_SAVE_MENU")
                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Call Wait(1000)
                Exit Sub

            ElseIf Player.Character.Position.DistanceTo(towerGoToArmorFloor) < 1.0F Then 'next floor
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try

                    Player.Character.Position = towerGoToNextFloor
                    Player.Character.Heading = 81.8F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(81.8F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            ElseIf Player.Character.Position.DistanceTo(towerGoToNextFloor) < 1.0F Then 'next floor
                ' Reverse of the jump above: from towerGoToNextFloor to towerGoToArmorFloor,
                ' facing 210.77 degrees.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try

                    Player.Character.Position = towerGoToArmorFloor
                    Player.Character.Heading = 210.77F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(210.77F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            ElseIf bArmorON AndAlso Player.Character.Position.DistanceTo(towerUnequipArmorPos) < 1.0F Then
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                ' Unequip point, used only while armor is on. armorMenuIndex is set to the last
                ' entry of TArmorList, so with 5 entries it becomes 4, and switchArmor applies it.
                ' No fade or teleport happens here.
                armorMenuIndex = TArmorList.Count - 1
                Call switchArmor()
                Exit Sub


            ElseIf Player.Character.Position.DistanceTo(towerGarage_exit) < 1.0F Then
                ' E at the garage exit goes to the garage entrance facing 87 degrees. T at the
                ' same spot goes to towerExit instead.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try

                    Player.Character.Position = towerGarage_entrance
                    Player.Character.Heading = 87.0F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(87.0F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()
                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try
                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            ElseIf Player.Character.Position.DistanceTo(towerGarage_entrance) < 3.0F Then ' garage, select car
                ' usingCarOnGarage is 1 only when the player is on the ground in a vehicle. In
                ' that case canSaveCarOnTowerGarage must return True, or the press does nothing.
                Dim usingCarOnGarage As Integer = 0
                If Not flying AndAlso Exists(Player.Character.CurrentVehicle) Then usingCarOnGarage = 1

                If usingCarOnGarage <> 0 AndAlso Not canSaveCarOnTowerGarage() Then Exit Sub
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try
                    ' The vehicle is checked again inside the Try. With a vehicle, saveCarOnGarage
                    ' handles the move. On foot, the player is placed at the garage start.
                    If Exists(Player.Character.CurrentVehicle) Then
                        saveCarOnGarage()
                    Else
                        Player.Character.Position = towerGarage_Initial_pos
                        Player.Character.Heading = towerGarage_Initial_heading
                    End If

                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(107.66F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            ElseIf Player.Character.Position.DistanceTo(towerExit) < 1.0F Then
                ' From the tower exit, E goes to towerEntrance. Only the camera heading is set
                ' here, not the character heading.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try

                    Player.Character.Position = towerEntrance
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(67.92F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub

            ElseIf Player.Character.Position.DistanceTo(towerEntrance) < 1.0F Then

                ' From towerEntrance, E goes back to towerExit facing 102 degrees, a different
                ' heading from the 126 used by the T branches.
                If flying Then
                    Call switchFlight(False, False, True)
                End If
                Call GTA.Game.FadeScreenOut(1, True)
                Call Wait(1000)

                Try

                    Player.Character.Position = towerExit
                    Player.Character.Heading = 102.0F
                    Call GTA.Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(102.0F))
                    Call GTA.Native.Function.Call("SET_GAME_CAM_PITCH", 0)
                    Call waitPlayerStops()

                Catch ex As Exception
                    msg("An error occurred.", 2000)
                End Try

                Call GTA.Game.FadeScreenIn(1, True)
                Exit Sub


            ElseIf Not towerArmorMenu.bMenuON AndAlso Player.Character.Position.DistanceTo(towerArmorSelectorPos) < 1.0F Then

                ' Opens the armor selector, but only while the menu is hidden. The display starts
                ' on entry 0, and the button hints depend on whether a controller is in use. The
                ' player turns toward that armor's activator, player control is locked, and the
                ' camera flies to the armor.
                Call towerArmorMenu.updateAdditionalDescription("actualArmor", ArmorInTowerList.Item(0).displayName)
                If XControl.usingController() Then
                    Call towerArmorMenu.updateDescription("select", "A - Select armor")
                    Call towerArmorMenu.updateDescription("cancel", "B - Cancel")
                Else
                    Call towerArmorMenu.updateDescription("select", "E - Select armor")
                    Call towerArmorMenu.updateDescription("cancel", "C - Cancel")
                End If

                Call towerArmorMenu.Show()
                Player.Character.Task.TurnTo(ArmorInTowerList.Item(0).positionActivator)

                ' Control stays locked until E with a found armor, or C, closes the menu in the
                ' block below.
                Player.CanControlCharacter = False


                towerArmorIndex = 0
                Call updateCamPosInTower()
                Exit Sub

            End If
        End If

        ' Menu input is handled here. The selector branch above needs the menu closed, so a press
        ' that opens the menu exits before reaching this block. While the menu is open, E gets
        ' here unless an earlier E position branch matches first.
        If Exists(towerArmorMenu) AndAlso towerArmorMenu.bMenuON Then
            If key = Keys.E Then
                ' The name is shown before the lookup, so it appears even if no TArmorList entry
                ' matches.
                Me.msg("Armor selected: " & ArmorInTowerList.Item(towerArmorIndex).displayName, 2000)

                Dim bFound As Boolean = False
                For Each littleArmor As TArmor In TArmorList
                    If littleArmor.model = ArmorInTowerList.Item(towerArmorIndex).modelName Then
                        armorMenuIndex = TArmorList.IndexOf(littleArmor)
                        Call switchArmor()
                        bFound = True
                        Exit For
                    End If
                Next

                ' The light and camera are turned off in both cases. On a miss the menu stays
                ' visible, but player control is still given back.
                towerLight_SelectorAux.Enabled = False
                towerCamera.Deactivate()

                If Not bFound Then
                    Call Wait(1000)
                    msg("Error: Armor not found.", 2000)
                Else

                    towerArmorMenu.Hide()
                End If
                Player.CanControlCharacter = True
            ElseIf key = Keys.C Then
                towerLight_SelectorAux.Enabled = False
                towerCamera.Deactivate()
                towerArmorMenu.Hide()
                Player.CanControlCharacter = True
            ElseIf key = Keys.Left Then
                ' Left and Right clamp the index to 0 through Count-1 and do not wrap. With 3
                ' armors at index 2, Right keeps 2. At index 0, Left keeps 0. After each move the
                ' name is refreshed and the camera moves.
                towerArmorIndex -= 1
                If towerArmorIndex < 0 Then
                    towerArmorIndex = 0
                End If
                towerArmorMenu.updateAdditionalDescription("actualArmor", ArmorInTowerList.Item(towerArmorIndex).displayName)
                Call updateCamPosInTower()
            ElseIf key = Keys.Right Then
                towerArmorIndex += 1

                If towerArmorIndex > ArmorInTowerList.Count - 1 Then
                    towerArmorIndex = ArmorInTowerList.Count - 1
                End If
                towerArmorMenu.updateAdditionalDescription("actualArmor", ArmorInTowerList.Item(towerArmorIndex).displayName)
                Call updateCamPosInTower()
            End If
        End If

        ' Re-equips the previous armor, but only when one was recorded (not -1) and it differs
        ' from the current armorMenuIndex.
        If key = hkEquipLastArmor AndAlso lastArmorMenuIndex <> -1 AndAlso lastArmorMenuIndex <> armorMenuIndex Then 'equip pre Armor

            If lastArmorMenuIndex = -1 Then
                lastArmorMenuIndex = TArmorList.Count - 1
            End If
            armorMenuIndex = lastArmorMenuIndex
            Call switchArmor()
        End If

        ' Every hotkey below needs armor to be on.
        If Not bArmorON Then
            Exit Sub
        End If

        ' Flips the mask flag, then reapplies the armor component settings and the hair so the
        ' model matches the flag.
        If key = hkToggleMask Then
            playerArmor.bMaskEquipped = Not playerArmor.bMaskEquipped
            setArmorComponentVar()
            checkHair()
        End If

        ' Wanted-level and god-mode toggles are ignored while the armor options menu is showing.
        If Not bShowArmorOptionsMenu AndAlso key = hkNoWantedLevel Then
            switchNoWanted()
        End If

        If Not bShowArmorOptionsMenu AndAlso key = hkGodMode Then
            switchGodMode()
        End If

        ' Spawns an allied or enemy character. The second argument chooses the side.
        If key = hkSpawnAlly Then Call createNewTSuperGuy(Nothing, True, True)
        If key = hkSpawnEnemy Then Call createNewTSuperGuy(Nothing, False, True)

        If key = hkWeaponSelectMenu Then
            ' Works when flying or on foot. Inside a vehicle without flying, the weapon selector
            ' does not open. Player control is turned off, time is slowed to 0.3, and the selector
            ' timer starts from 0.
            If flying OrElse (Not flying AndAlso Not Exists(Player.Character.CurrentVehicle)) Then
                Call GTA.Native.Function.Call("SET_PLAYER_CONTROL", Player, False)
                GameTimeScale = 0.3
                WeaponSelectTime = 0
                bShowingWeaponSelector = True
                Player.IgnoredByEveryone = False ' fix bug ignore after do leave vehicle
            End If
        End If

        ' Melee runs only for the kick and punch keys. meleeAttack itself returns at once while
        ' flying.
        If key = hkKick OrElse key = hkPunch Then
            meleeAttack(key)
        End If


        ' Any key that is not a weapon key skips the gun-mode code and jumps to the camera toggle.
        ' With a controller, the skip does not happen while a d-pad flag is set. On a keyboard,
        ' hkSwitchCam goes straight to jumpTo.
        If key <> hkCannon AndAlso key <> hkDarts AndAlso key <> hkRockets AndAlso key <> hkHandRep AndAlso key <> hkChestRep AndAlso key <> hkSwitchGun Then
            If XControl.usingController() Then
                If Not bDPadDown AndAlso Not bDPadLeft AndAlso Not bDPadRight Then
                    GoTo jumpTo
                End If

            Else
                GoTo jumpTo
            End If
        End If

        ' Direct keys set the mode outright. The cycling below assumes the modes run in order from
        ' gunMode_Bullets to gunMode_RepChest.
        If key = hkCannon Then
            gunMode = gunMode_Bullets
        End If
        If key = hkDarts Then
            gunMode = gunMode_Darts
        End If
        If key = hkRockets Then
            gunMode = gunMode_Rockets
        End If
        If key = hkHandRep Then
            gunMode = gunMode_RepHand
        End If
        If key = hkChestRep Then
            gunMode = gunMode_RepChest
        End If
        ' Cycles forward and wraps RepChest back to Bullets. The other-target marker and dart
        ' targets are cleared so old dart targets do not carry into the new mode.
        If key = hkSwitchGun OrElse bDPadDown Then
            gunMode += 1
            If gunMode > gunMode_RepChest Then
                gunMode = gunMode_Bullets
            End If
            bDrawTargetOther = False
            targetsListDarts.Clear()
        End If
        ' D-pad left cycles backward and wraps Bullets around to RepChest.
        If bDPadLeft Then
            gunMode -= 1
            If gunMode < gunMode_Bullets Then
                gunMode = gunMode_RepChest
            End If

        End If
        If bDPadRight Then
            gunMode += 1
            If gunMode > gunMode_RepChest Then
                gunMode = gunMode_Bullets
            End If
            bDrawTargetOther = False
            targetsListDarts.Clear()
        End If
        ' Runs after every change of gun mode on this path, but not for keys that jumped to
        ' jumpTo.
        Call reattachDarts() 'reattach darts attack
jumpTo:
        ' camMode switches between 0 and 1. Mode 1 turns on camAux and hides the character, and
        ' mode 0 turns it off and shows the character again.
        If key = hkSwitchCam Then
            camMode += 1
            If camMode > 1 Then camMode = 0

            If camMode = 1 Then
                ' The speed is saved because the object is frozen while its rotation is lined up
                ' with the camera. Restoring it afterward keeps the flight momentum.
                Dim myVel As Double = myFlyHabs.Speed
                myFlyHabs.FreezePosition = True
                camAux.Rotation = (GTA.Game.DefaultCamera.Rotation)
                myFlyHabs.Rotation = camAux.Rotation
                Call Wait(10)
                ' camAux is reset and activated only if it is not already on. Its rotation is then
                ' copied again from the current camera after the 10 ms wait.
                If camAux.isActive = False Then
                    Call resetCamCfg()
                    Call camAux.Activate()
                End If
                camAux.Rotation = (GTA.Game.CurrentCamera.Rotation)
                myFlyHabs.FreezePosition = False
                myFlyHabs.Speed = myVel
                Player.Character.Visible = False
            Else
                If camAux.isActive Then
                    camAux.Deactivate()
                End If
                Player.Character.Visible = True
            End If
        End If

        ' Darts need weaponHeat1 + 20 below 100, so heat 79 allows a shot and 80 blocks it.
        ' Rockets need weaponHeat2 + 10 below 100. The shot arms when attack is held or hkShoot is
        ' pressed, and not while holding a lifted car or a pole.
        If (weaponHeat1 + 20 < 100 AndAlso gunMode = gunMode_Darts) OrElse (weaponHeat2 + 10 < 100 AndAlso gunMode = gunMode_Rockets) Then
            If Me.bAttackDown OrElse key = hkShoot Then
                If Not Exists(liftedCar) AndAlso Not Exists(grabbedPole) Then
                    indexCheckDartShoot = 0
                    If gunMode = gunMode_Rockets AndAlso playerArmor.weaponSet = eWeaponSet.NONE Then 'rockets out from hand and rotate arms for shooting
                        ' For rockets with no weapon set, the launch waits through
                        ' timeWaitLaunchDarts before firing.
                        timeWaitLaunchDarts = 100 '10 frames
                    End If

                End If
            End If
        End If

        ' Repulsors work only while aiming and moving no faster than speedSlow. The hand beam
        ' allows weaponHeat3 up to 59 (59 + 40 < 100), and the chest beam allows weaponHeat4 up to
        ' 44.
        If bAimDown AndAlso myRealSpeed <= speedSlow Then
            Dim time As Double
            If (weaponHeat3 + 40 < 100 AndAlso gunMode = gunMode_RepHand) OrElse (weaponHeat4 + 55 < 100 AndAlso gunMode = gunMode_RepChest) Then
                If Me.bAttackDown OrElse key = hkShoot Then
                    If Not Exists(liftedCar) AndAlso Not Exists(grabbedPole) Then
                        time = 0
                        If gunMode = gunMode_RepHand Then
                            ' The pointing animation starts only if it is not already playing, so
                            ' holding the button does not restart it.
                            If Not Player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle") Then
                                Player.Character.Animation.Play(animSetPointArm, "dir_traffic_idle", 3.5, 32)
                                timeWaitStartCannonShoot = 20
                            End If
                            ' Waits in 10 ms steps until the animation is playing. time grows by
                            ' intervalFix() each step, and the loop gives up once time reaches
                            ' 1000.
                            While Not Player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle") AndAlso time < 1000
                                Call Wait(10) : time += intervalFix()
                            End While

                            repulsorDiameter = 40 'reduce effect space because beams enemy go down, shoot upper. New: very low because tricky 
                            repulsorChest = False
                        ElseIf gunMode = gunMode_RepChest Then
                            ' The chest pose is skipped while the car-lifting loop plays, so the
                            ' lift animation is not replaced.
                            If Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) AndAlso Not Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then
                                Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 10, 16)
                            End If

                            time = 0
                            While Not Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") AndAlso time < 1000
                                Call Wait(10) : time += intervalFix()
                            End While
                            ' The chest beam uses a 60 hit diameter against the hand's 40 and sets
                            ' repulsorChest for the firing code.
                            repulsorDiameter = 60
                            repulsorChest = True
                        End If

                        ' The timers start the shot sequence. Targets are gathered within 55 units
                        ' of a point 50 units ahead of the camera, which reaches about 105 units
                        ' out. chestExp is cleared on each vehicle first, and the previous
                        ' repulsor effect is stopped.
                        timeWaitShootRepulsor = 200
                        timeWaitRepulsorSound = 100
                        timeRepulsorBeamON = 0
                        pedsRepulsorHit = World.GetPeds(GTA.Game.CurrentCamera.Position + GTA.Game.CurrentCamera.Direction * 50.0F, 55.0F)
                        vehRepulsorHit = World.GetVehicles(GTA.Game.CurrentCamera.Position + GTA.Game.CurrentCamera.Direction * 50.0F, 55.0F)
                        For Each veh As Vehicle In vehRepulsorHit
                            veh.Metadata.chestExp = False
                        Next
                        stopPTFX(PTFXRepulsor)
                        ' The start sound plays only when sound loaded successfully.
                        If bSoundOK Then
                            sndRepulsorStart.Play()
                        End If
                    End If
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Moves the tower camera to view the selected armor. The target is 3 units from its activator
    ''' along the line toward towerCamSelectorPosAux. An inactive camera first takes the game
    ''' camera's position and direction so the view does not jump.
    ''' </summary>
    Private Sub updateCamPosInTower()

        Dim TA As TArmorInTower = ArmorInTowerList.Item(towerArmorIndex)
        Dim posCam As Vector3 = TA.positionActivator - Vector3.Normalize(TA.positionActivator - towerCamSelectorPosAux) * 3.0F
        If towerCamera.isActive = False Then

            towerCamera.Position = myNatives.game_camera().Position
            towerCamera.Direction = myNatives.game_camera().Direction
            Call towerCamera.Activate()
        End If
        ' Each step covers half of the remaining distance, so a 4 unit gap goes 2, 1, 0.5, 0.25,
        ' 0.125, 0.0625 and stops after 6 steps. Wait(1) lets every step render.
        While towerCamera.Position.DistanceTo(posCam) > 0.1
            towerCamera.Position += (posCam - towerCamera.Position) * 0.5F
            towerCamera.Direction = Vector3.Normalize(TA.positionActivator - towerCamSelectorPosAux)
            Call Me.Wait(1)
        End While

        ' active light selector
        towerLight_SelectorAux.Position = TA.positionActivator + Vector3.WorldUp * 0.3F
        ' The highlight light is moved 0.3 units above the activator and turned on. It is turned
        ' off again when the menu closes.
        towerLight_SelectorAux.Enabled = True
    End Sub

    ''' <summary>
    ''' Starts a kick or an uppercut only on foot and only when neither one is already playing. It
    ''' turns the character to face the camera heading and plays the animation at speed 1.5. It also
    ''' refills meleeAffectedList and meleeAffectedFront with the nearby peds and vehicles.
    ''' </summary>
    Private Sub meleeAttack(ByVal key As Keys)
        If flying Then Exit Sub
        Dim anim As String = ""
        If Not Player.Character.Animation.isPlaying(animSetPunchKick, "low_kick_r_long") AndAlso Not Player.Character.Animation.isPlaying(animSetPunchKick, "uppercut_r") Then
            If key = hkKick Then
                If Not Player.Character.Animation.isPlaying(animSetPunchKick, "low_kick_r_long") Then
                    anim = "low_kick_r_long"
                    Player.Character.Animation.Play(animSetPunchKick, "low_kick_r_long", 10.0, 1)
                Else
                    Exit Sub
                End If
            End If
            If key = hkPunch Then
                If Not Player.Character.Animation.isPlaying(animSetPunchKick, "uppercut_r") Then
                    anim = "uppercut_r"
                    Player.Character.Animation.Play(animSetPunchKick, "uppercut_r", 10.0, 1)
                Else
                    Exit Sub
                End If
            End If


            Me.Wait(10)
            ' The 10 ms wait lets the animation start before the heading is set and before the
            ' native changes its speed.
            Player.Character.Heading = GTA.Game.CurrentCamera.Heading

            Call GTA.Native.Function.Call("set_char_anim_speed", Player.Character, animSetPunchKick.Name, anim, 1.5)

            Dim ped As Ped
            Dim car As Vehicle

            ' The list and the front target are reset on each attack, so targets from an earlier
            ' swing are not kept.
            meleeAffectedList.Clear()
            meleeAffectedFront.p = Nothing
            meleeAffectedFront.v = Nothing

            ' Peds are searched within 5 units of a point 1 unit ahead. The player, ragdolls and
            ' dead peds are skipped, and only peds more than 0.25 units above the ground under
            ' them are added. The front target is the first ped listed within 3 units of a point 3
            ' units ahead.
            For Each ped In World.GetPeds(Player.Character.Position + Player.Character.Direction, 5.0F)

                If Exists(ped) Then
                    If ped <> Player.Character AndAlso Not ped.isRagdoll AndAlso ped.Health > 0 Then

                        If ped.Position.DistanceTo(ped.Position.ToGround) > 0.25 Then
                            tmpmeleeAffected = New meleeAffected
                            tmpmeleeAffected.p = ped
                            meleeAffectedList.Add(tmpmeleeAffected)

                            If Not Exists(meleeAffectedFront.p) AndAlso ped.Position.DistanceTo(Player.Character.Position + Player.Character.Direction * 3.0F) < 3.0F Then
                                meleeAffectedFront.p = ped
                            End If
                        End If
                    End If
                End If
            Next

            ' Vehicles use a 7 unit radius and skip the player's own vehicle. A vehicle becomes
            ' the front target only when no front ped was found, so peds take priority.
            For Each car In World.GetVehicles(Player.Character.Position + Player.Character.Direction, 7.0F)
                If Exists(car) AndAlso car <> Player.Character.CurrentVehicle Then

                    tmpmeleeAffected = New meleeAffected
                    tmpmeleeAffected.v = car
                    meleeAffectedList.Add(tmpmeleeAffected)

                    If Not Exists(meleeAffectedFront.p) AndAlso Not Exists(meleeAffectedFront.v) AndAlso car.Position.DistanceTo(Player.Character.Position + Player.Character.Direction * 3.0F) < 3.0F Then
                        meleeAffectedFront.v = car
                    End If
                End If
            Next

        End If

    End Sub


End Class
