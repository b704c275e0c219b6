' Runs once per script tick and drives the armor mod's frame logic in a fixed order. Each tick
' first handles pad input and prompts inside the tower, then the menus, death and arrest recovery,
' and healing. If the armor is on, it continues with melee hits, flight physics, auto aim, the aim
' camera and weapon selection. Each tick shares class fields with the methods it calls, and most
' timers are fields counted down by intervalFix() on each pass. Several early Exit Sub points skip
' all later steps for that tick, so the order of the blocks decides what can run.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing
Imports NAudio
Imports NAudio.Wave

Partial Public Class IronMan
    Inherits Script

    'general tick of the mod
    ' XControl input in the tower and the tower messages are checked first,
    ' then the menus, the melee, the health, the flight and the camera.
    ' Every XControl action is sent as the matching key so the player
    ' gets the same behaviour with the pad or with the keyboard.
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Locals for the arrest warp; policeHeading stays 0 when no station is found and the
        ' pavement fallback is used.
        Dim policeHeading As Double
        Dim hospitalDistTemp As Double
        Dim warpToPoliceStationPos As Vector3

        ' Nothing runs until bScriptOk is set, so every field below can assume the setup that sets
        ' it has already run.
        If (Not bScriptOk) Then
            Exit Sub
        End If

        ' Load delay: the tick only counts timeWaitLoad down, calls loadAux() once when it reaches
        ' zero or below, and skips the rest of that tick.
        If (timeWaitLoad > 0) Then
            timeWaitLoad -= intervalFix()
            If (timeWaitLoad <= 0) Then
                loadAux()
            End If
            Exit Sub
        End If

        'handle the check of the tower enitites or request to load them if needed
        checkTowerObjectsTick()

        'handle the XControl action in the tower
        If timeWaitXControlCheck <= 0 Then
            ' The D-pad is read in priority order (right, left, A, B), so only one button acts per
            ' tick. Each accepted press arms a 50 cooldown and is replayed through fakeKeydown as
            ' the matching keyboard key, so the keyboard handlers do the real work.
            If XControl.isButtonDown(XControl.BUTTON_DPAD_RIGHT, 0) Then
                If towerArmorMenu.bMenuON Then
                    timeWaitXControlCheck = 50
                    ' When the armor menu is open, D-pad right takes priority and steps the menu;
                    ' otherwise it becomes E only when the player stands within 1 unit of a tower
                    ' activator (3 for the garage entrance).
                    fakeKeydown(Keys.Right)
                ElseIf Player.Character.Position.DistanceTo(towerArmorSelectorPos) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerEntrance) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerExit) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGoToArmorFloor) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGoToNextFloor) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGarage_exit) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGarage_entrance) < 3 _
                OrElse Player.Character.Position.DistanceTo(towerUnequipArmorPos) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerSaveGamePos) < 1 Then
                    ' Any press also sets the cooldown, so a held button repeats at most once per
                    ' cooldown period instead of every tick.
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.E)
                End If
            ElseIf XControl.isButtonDown(XControl.BUTTON_DPAD_LEFT, 0) Then
                If towerArmorMenu.bMenuON Then
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.Left)
                ElseIf Player.Character.Position.DistanceTo(towerExit) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGoToNextFloor) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGoToArmorFloor) < 1 Then
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.G)
                ElseIf Player.Character.Position.DistanceTo(towerGarage_exit) < 1 _
                OrElse Player.Character.Position.DistanceTo(towerGarage_entrance) < 3 Then
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.T)
                End If
            ElseIf XControl.isButtonDown(XControl.BUTTON_A, 0) Then
                If towerArmorMenu.bMenuON Then
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.E)
                End If
            ElseIf XControl.isButtonDown(XControl.BUTTON_B, 0) Then
                If towerArmorMenu.bMenuON Then
                    timeWaitXControlCheck = 50
                    fakeKeydown(Keys.C)
                End If
            End If
        ElseIf timeWaitXControlCheck > 0 Then
            ' While the pad cooldown is running, the whole rest of the tick is skipped, not just
            ' the pad handling; flight, camera and healing pause for those ticks too.
            timeWaitXControlCheck -= intervalFix()
            Exit Sub
        End If

        ' The armor menu gets its own tick only after the pad input above, so a faked key from
        ' this tick is already queued when it runs.
        towerArmorMenu.main_tick()

        'every 200 ms check the tower messages and the blips of the tower vehicles
        If Now.Subtract(timeWaitCheckTower).TotalMilliseconds > 200 Then
            ' Throttled block: it runs only when more than 200 ms of wall-clock time have passed
            ' since the last run, measured with Now rather than a countdown.
            timeWaitCheckTower = Now

            ' A change of gunMode since the last check drops the other-target drawing and the dart
            ' target list, so old locks never carry over to a new weapon.
            If lastGunMode <> gunMode Then
                lastGunMode = gunMode
                bDrawTargetOther = False
                targetsListDarts.Clear()
            End If

            checkGarageExit()

            ' Each prompt is picked by XControl.usingController(), so the text names pad buttons
            ' or keyboard keys to match the D-pad mapping above. Each message lasts 250, a little
            ' longer than the 200 ms refresh, so it stays on screen while the player stands still.
            If Player.Character.Position.DistanceTo(towerGarage_entrance) < 3 Then
                If XControl.usingController() Then
                    msg("Press Right to enter the garage or Left to enter the Tower.", 250)
                Else
                    msg("Press E to enter the garage or T to enter the Tower.", 250)
                End If
            End If

            If Player.Character.Position.DistanceTo(towerGarage_exit) < 1 Then
                If XControl.usingController() Then
                    msg("Press Right to exit the garage or Left to go to armors lobby.", 250)
                Else
                    msg("Press E to exit the garage or T to go to armors lobby.", 250)
                End If
            End If

            If Player.Character.Position.DistanceTo(towerGoToArmorFloor) < 1 Then
                If XControl.usingController() Then
                    msg("Press Right to go to Main Floor or Left to go to garage.", 250)
                Else
                    msg("Press E to go to Main Floor or G to go to garage.", 250)
                End If
            End If

            If Player.Character.Position.DistanceTo(towerGoToNextFloor) < 1 Then
                If XControl.usingController() Then
                    msg("Press Right to go to next Floor or Left to go to garage.", 250)
                Else
                    msg("Press E to go to next Floor or G to go to garage.", 250)
                End If
            End If

            If bArmorON Then
                If Player.Character.Position.DistanceTo(towerUnequipArmorPos) < 1 Then
                    If XControl.usingController() Then
                        msg("Press Right to unequip the armor.", 250)
                    Else
                        msg("Press E to unequip the armor.", 250)
                    End If
                End If
            End If

            ' The blip of the vehicle the player is driving is hidden and the other is shown on
            ' the map only; any exception here is swallowed so a missing vehicle or blip does not
            ' stop the tick.
            Try
                If Player.Character.CurrentVehicle = towerCar Then
                    towerCarBlip.Display = BlipDisplay.Hidden
                Else
                    towerCarBlip.Display = BlipDisplay.MapOnly
                End If

                If Player.Character.CurrentVehicle = towerHelicopter Then
                    towerHelicopterBlip.Display = BlipDisplay.Hidden
                Else
                    towerHelicopterBlip.Display = BlipDisplay.MapOnly
                End If
            Catch
            End Try

            If Player.Character.Position.DistanceTo(towerEntrance) < 1 Then
                If XControl.usingController() Then
                    msg("Press Right to enter the Stark Tower.", 250)
                Else
                    msg("Press E to enter the Stark Tower.", 250)
                End If
            End If

            If Player.Character.Position.DistanceTo(towerExit) < 1 Then
                If XControl.usingController() Then
                    msg("Press Right to exit the Stark Tower or Left to enter the garage.", 250)
                Else
                    msg("Press E to exit the Stark Tower or G to enter the garage.", 250)
                End If
            End If

            If (Not towerArmorMenu.bMenuON) Then
                If Player.Character.Position.DistanceTo(towerArmorSelectorPos) < 1 Then
                    If XControl.usingController() Then
                        msg("Press Right to select your armor.", 250)
                    Else
                        msg("Press E to select your armor.", 250)
                    End If
                End If
            End If

            If bCreateSafeHouse Then
                If Player.Character.Position.DistanceTo(towerSaveGamePos) < 1 Then
                    If XControl.usingController() Then
                        msg("Press Right to save your game.", 250)
                    Else
                        msg("Press E to save your game.", 250)
                    End If
                End If
            End If

            ' Reset each pass, then set to the first tower armor location within 1 unit; the loop
            ' stops at the first match, so overlapping activators resolve by list order.
            towerArmorDirectSelect = Nothing
            For Each thislocation As TArmorInTower In ArmorInTowerList
                If thislocation.positionActivator.DistanceTo(Player.Character.Position) < 1 Then
                    towerArmorDirectSelect = thislocation
                    If XControl.usingController() Then
                        msg("Press Right to change to armor " & thislocation.displayName, 250)
                    Else
                        msg("Press E to change to armor " & thislocation.displayName, 250)
                    End If
                    Exit For
                End If
            Next
        End If

        'while a menu is moved with the arrows the player can not control the character
        If bShowMenu OrElse bShowArmorMenu OrElse bShowArmorOptionsMenu Then
            ' Holding Up or Down in any menu refills a 100 countdown that keeps character control
            ' disabled, so arrow presses move the menu and not the player.
            If GTA.Game.isKeyPressed(Keys.Up) OrElse GTA.Game.isKeyPressed(Keys.Down) _
            OrElse XControl.isButtonDown(XControl.BUTTON_DPAD_UP, 0) OrElse XControl.isButtonDown(XControl.BUTTON_DPAD_DOWN, 0) Then
                timeRemoveCellPhone = 100
            End If
        End If

        ' The countdown only runs while no up or down input is held, and control comes back once
        ' it reaches zero. After that this block is skipped until a menu press refills the
        ' countdown.
        If timeRemoveCellPhone > 0 Then

            If (Not GTA.Game.isKeyPressed(Keys.Up)) AndAlso (Not GTA.Game.isKeyPressed(Keys.Down)) _
            AndAlso (Not XControl.isButtonDown(XControl.BUTTON_DPAD_DOWN, 0)) AndAlso (Not XControl.isButtonDown(XControl.BUTTON_DPAD_UP, 0)) Then
                timeRemoveCellPhone -= intervalFix()
            End If

            If timeRemoveCellPhone <= 0 Then
                Player.CanControlCharacter = True
            Else
                Player.CanControlCharacter = False
            End If

        End If

        ' Stick data is refreshed before the auto aim and camera code below read rightStick_x,
        ' rightStick_y and leftStick_x.
        XControl.UpdateAnalogueSticksData(0)

        'the melee stance anims of the game are cleared when the armor is on
        If bArmorON AndAlso timeWaitAntiMeleeAnim <= 0 AndAlso (Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", Player.Character, "move_melee", "walk") OrElse Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", Player.Character, "move_melee", "idle") OrElse Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", Player.Character, "move_melee", "idle_outro")) Then
            ' Clearing tasks removes the melee stance animations at once; the 50 cooldown stops
            ' this from firing on every tick while the game restarts them.
            Player.Character.Task.ClearAllImmediately()
            timeWaitAntiMeleeAnim = 50
        End If

        If timeWaitAntiMeleeAnim > 0 Then
            timeWaitAntiMeleeAnim -= intervalFix()
        End If

        'in XControl the menu is shown or hidden by holding both bumpers for at least 100 ms
        If XControl.usingController() Then
            ' Holding both bumpers adds intervalFix() each tick and toggles bShowMenu once the
            ' total passes 100. With 40 per tick, the third tick reaches 120, toggles and resets
            ' to 0, so a long hold toggles again after every further 100. Releasing bleeds the
            ' count back down instead of zeroing it.
            If XControl.isButtonDown(XControl.BUTTON_BUMPER_LEFT, 0) AndAlso XControl.isButtonDown(XControl.BUTTON_BUMPER_RIGHT, 0) Then
                timeShowMenuDown += intervalFix()
                If timeShowMenuDown > 100 Then
                    timeShowMenuDown = 0
                    bShowMenu = Not bShowMenu
                End If
            Else
                If timeShowMenuDown > 0 Then
                    timeShowMenuDown -= intervalFix()
                End If
            End If

            'if we are using the menu we catch the XControl input to handle as keys and use checkMenu
            'as the menu has been handled witht he keyboard
            If (Not bShowArmorMenu) AndAlso (bShowMenu OrElse bShowArmorOptionsMenu) Then
                ' Pad menu input is turned into the same Keys values the keyboard path sends to
                ' checkMenu, so menu logic stays in one place. B and Back both map to Back.
                If timeWaitXControlCheck <= 0 Then
                    If XControl.isButtonDown(XControl.BUTTON_DPAD_DOWN, 0) Then
                        timeWaitXControlCheck = 50
                        checkMenu(Keys.Down)
                    ElseIf XControl.isButtonDown(XControl.BUTTON_DPAD_UP, 0) Then
                        timeWaitXControlCheck = 50
                        checkMenu(Keys.Up)
                    ElseIf XControl.isButtonDown(XControl.BUTTON_A, 0) Then
                        timeWaitXControlCheck = 50
                        checkMenu(Keys.Enter)
                    ElseIf XControl.isButtonDown(XControl.BUTTON_B, 0) OrElse XControl.isButtonDown(XControl.BUTTON_BACK, 0) Then
                        timeWaitXControlCheck = 50
                        checkMenu(Keys.Back)
                    End If
                ElseIf timeWaitXControlCheck > 0 Then
                    ' As in the tower block, the menu cooldown ends the whole tick early while it
                    ' is running.
                    timeWaitXControlCheck -= intervalFix()
                    Exit Sub
                End If
            End If
        End If

        'check if is time already to hide the flight vehicle
        If timeHideFlyAbs > 0 Then
            ' When the countdown crosses zero, the flight vehicle is hidden through OH.hideVehicle
            ' exactly once.
            timeHideFlyAbs -= intervalFix()
            If timeHideFlyAbs <= 0 Then
                OH.hideVehicle(myFlyHabs, True)
            End If
        End If

        'every 300 ms check the hair, the distance to the ground and the wanted level
        If timeCheckHair <= 0 Then
            ' Every 300 this refreshes the hair check and GroundZDist. GroundZDist is then reused
            ' each tick by the lifted-car pull, so it can be up to one period out of date.
            timeCheckHair = 300
            checkHair()
            ' GroundZDist is the straight-line distance from the player to the ground point below,
            ' so it acts as the height above ground.
            GroundZDist = Player.Character.Position.DistanceTo(World.GetGroundPosition(Player.Character.Position))

            If bNoWanted AndAlso myNatives.getWantedLevel() > 0 Then
                myNatives.changeWantedLevel(0, False)
            End If
        Else
            timeCheckHair -= intervalFix()
        End If

        If bArmorON Then
            'while aiming, the peds around the player are set as never targetted
            If bAimDown Then
                ' While aiming, the peds within 25 units are marked never-targeted every 100; the
                ' countdown is zeroed when aiming stops, so the next aim refreshes at once.
                If timeCheckAimlockAvoidList <= 0 Then
                    timeCheckAimlockAvoidList = 100
                    For Each thisPed As Ped In World.GetPeds(Player.Character.Position, 25)
                        If Exists(thisPed) AndAlso thisPed <> Player.Character Then
                            Native.Function.Call("SET_CHAR_NEVER_TARGETTED", thisPed, True)
                        End If
                    Next
                Else
                    timeCheckAimlockAvoidList -= intervalFix()
                End If
            Else
                timeCheckAimlockAvoidList = 0
            End If

            'every 100 ms check if any dart has a target locked
            If timeCheckTargetLocked <= 0 Then
                ' bAnTargetLocked ends up True as soon as any dart reports targetReady, and the
                ' loop stops there; with an empty DartsList it stays False.
                timeCheckTargetLocked = 100
                bAnTargetLocked = False
                Dim thisDart As TDarts
                For Each thisDart In DartsList
                    bAnTargetLocked = thisDart.targetReady
                    If bAnTargetLocked Then
                        Exit For
                    End If
                Next

                ' lastXFlight stores the flight vehicle pitch only every 100, and the landing
                ' check further down reads this value.
                If flying Then
                    lastXFlight = myFlyHabs.Rotation.X
                End If

                Native.Function.Call("RESET_VISIBLE_PED_DAMAGE", Player.Character)

                ' Unless bNoWanted is set, a wanted level of exactly 1 is raised to 2.
                If (Not bNoWanted) AndAlso myNatives.getWantedLevel() = 1 Then
                    myNatives.changeWantedLevel(2, True)
                End If
            Else
                timeCheckTargetLocked -= intervalFix()
            End If

            ' GrabTick() runs only with the armor on, before the flight and melee code uses
            ' liftedCar.
            GrabTick()
        End If

        'a lifted car pulls the flight down when we are high over the ground
        If flying AndAlso Exists(liftedCar) AndAlso GroundZDist > 2 Then
            ' While a car is lifted and the player is more than 2 units above ground, a small
            ' downward force is added each tick.
            myFlyHabs.ApplyForce(Vector3.WorldDown * 0.5)
        End If


        If flying AndAlso (Not bGodMode) AndAlso (Not bNoFlightCollisionDetection) Then
            If speedChange > 0 Then
                Dim damageProofTemp As Boolean = bPlayerFallingDamageProof
                ' Fall proofing depends on the speed drop since the last tick. From 40 to 35 (drop
                ' 5) keeps the player proof, but 40 to 25 (drop 15) removes it, so a hard stop can
                ' hurt. MakeProofTo is only called when the flag flips.
                bPlayerFallingDamageProof = (speedChange - myFlyHabs.Speed < 10)
                If damageProofTemp <> bPlayerFallingDamageProof Then
                    Player.Character.MakeProofTo(False, True, False, bPlayerFallingDamageProof, True)
                End If
            End If
            speedChange = myFlyHabs.Speed
        End If

        If timeWaitCheckHighSpeed > 0 Then
            timeWaitCheckHighSpeed -= intervalFix()
        End If

        keepArmorConfig()

        If bArmorON Then
            searchEnemies()
        End If

        Try
            superGuyTick()
        Catch
        End Try

        ' check if there is an armor delivery in scene
        armorDeliveryTick()


        'when the player dies the super guys are cleared and the closest hospital
        'is searched so the player respawns there
        If bWasAlive AndAlso Player.Character.Health <= 0 Then

            ' On the alive-to-dead transition the camera, gun mode and dart targets go back to
            ' their defaults so the respawn starts clean.
            camMode = 0
            gunMode = gunMode_Bullets
            bDrawTargetOther = False
            targetsListDarts.Clear()

            ' Each super guy's object is detached, frozen, hidden and made non-colliding, then put
            ' into freeRocketList for reuse. Its effects and sound are stopped, and its ped and
            ' helicopter are released. Errors per entry are swallowed so one bad entry does not
            ' stop the cleanup.
            For Each thissg As TSuperGuy In TSuperGuyList
                Try
                    If Exists(thissg.r) Then
                        thissg.r.Detach()
                        thissg.r.FreezePosition = True
                        thissg.r.Visible = False
                        Native.Function.Call("set_object_collision", thissg.r, False)

                        freeRocketList.Add(thissg.r)

                    End If
                    stopPTFX(thissg.PTFXMove)
                    Native.Function.Call("stop_sound", thissg.IDMoveSound)
                    If Exists(thissg.p) Then
                        thissg.p.NoLongerNeeded()
                    End If
                    If Exists(thissg.heli) Then
                        thissg.heli.NoLongerNeeded()
                    End If

                    thissg.p = Nothing
                    thissg.heli = Nothing
                Catch
                End Try

            Next

            TSuperGuyList.Clear()
            Player.Character.FreezePosition = False

            ' Nearest-hospital search: 50000 is a starting bound, so any hospital closer than that
            ' wins. If none is closer, warpToHospitalPos stays Zero and no warp happens.
            warpToHospitalPos = Vector3.Zero
            hospitalDistTemp = 50000 'random high value used to compare

            For Each Thishospital As THospital In hospitalList
                If Thishospital.pos.DistanceTo(Player.Character.Position) < hospitalDistTemp Then
                    hospitalDistTemp = Thishospital.pos.DistanceTo(Player.Character.Position)
                    warpToHospitalPos = Thishospital.pos
                    HospitalHeading = Thishospital.heading
                End If
            Next

        End If

        ' bWasAlive holds this tick's state for the next tick's death check, so it must be set
        ' after that check.
        bWasAlive = Player.Character.Health > 0

        ' The hospital warp waits until the player is alive again and is either below Z 0 or on
        ' screen. The target is cleared afterwards so the warp happens only once.
        If bWasAlive AndAlso warpToHospitalPos <> Vector3.Zero AndAlso (Player.Character.Position.Z < 0 OrElse Player.Character.isOnScreen) Then
            Player.Character.Position = warpToHospitalPos
            Player.Character.Heading = HospitalHeading
            warpToHospitalPos = Vector3.Zero
        End If

        'after an arrest the player is sent to the closest police station, after an arrest
        'or a respawn the armor health is restored
        If (bArrested AndAlso Not Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")) OrElse (bWasDead AndAlso Player.Character.Health > 0) Then
            ' Runs when an arrest recorded earlier has ended, or when a dead player has health
            ' again. Only the arrest case moves the player.
            If bArrested Then
                If Player.Character.Position.Z < 0 OrElse Player.Character.isOnScreen Then
                    Dim policeDistTemp As Double = 50000 'random high value
                    For Each ThisPoliceStation As TPoliceStation In policeStationList
                        If ThisPoliceStation.pos.DistanceTo(Player.Character.Position) < policeDistTemp Then
                            policeDistTemp = ThisPoliceStation.pos.DistanceTo(Player.Character.Position)
                            warpToPoliceStationPos = ThisPoliceStation.pos
                            policeHeading = ThisPoliceStation.heading
                        End If
                    Next

                    ' If no station is closer than the 50000 bound, the player goes to the nearest
                    ' pavement instead of the zero vector.
                    If warpToPoliceStationPos = Vector3.Zero Then
                        warpToPoliceStationPos = World.GetNextPositionOnPavement(Player.Character.Position)
                    End If

                    Player.Character.Position = warpToPoliceStationPos
                    Player.Character.Heading = policeHeading

                End If
                bArrested = False

            End If
            ' The next 15000 of countdown block arrest detection, so the state right after release
            ' is not read as a new arrest.
            TimeDontCheckArrest = 15000
            stopPTFX(PTFXDamage)

            ' Wait(2000) pauses this script for two seconds inside the tick, so nothing else in
            ' this method runs during that time.
            Wait(2000)
            Player.Character.FreezePosition = False
            If bArmorON Then
                Player.MaxHealth = 1000
                Player.Character.MaxHealth = 1000
                Player.Character.Health = 1000
                setArmorComponentVar()
            End If
        End If

        ' Kept for the respawn branch above on the next tick.
        bWasDead = Player.Character.Health <= 0

        If TimeDontCheckArrest > 0 Then
            TimeDontCheckArrest -= intervalFix()
        End If

        ' bArrested is only sampled when no block is active, and it keeps its last value while the
        ' block runs.
        If TimeDontCheckArrest <= 0 Then
            bArrested = Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")
        End If

        ' Everything below needs the armor on; without it the tick ends here.
        If (Not bArmorON) Then
            Exit Sub
        End If

        ' When the countdown crosses zero, ragdoll is allowed again exactly once.
        If timeRestorePreventRagdoll > 0 Then
            timeRestorePreventRagdoll -= intervalFix()
            If timeRestorePreventRagdoll <= 0 Then
                Player.Character.PreventRagdoll = False
            End If
        End If

        lastFlightZ = Player.Character.Position.Z

        'XControl action capturing to simulate key based action
        If XControl.usingController() Then
            If XControl.isButtonDown(XControl.BUTTON_BUMPER_LEFT, 0) Then
                meleeAttack(hkKick)
            End If

            If XControl.isButtonDown(XControl.BUTTON_BUMPER_RIGHT, 0) Then
                meleeAttack(hkPunch)
            End If
        End If

        'the flight stops in the water or when the player is not in the flight vehicle
        If flying AndAlso (Native.Function.Call(Of Boolean)("IS_CHAR_IN_WATER", Player.Character) OrElse Player.Character.CurrentVehicle <> myFlyHabs) Then
            ' Leaving flight because of water or a vehicle other than the flight vehicle also
            ' schedules a warning sound 200 to 399 later.
            timePlayJarvisWarn = TRandom.Next(200, 400)
            switchFlight(False, True, False)
        End If

        Dim random As Int16

        If timePlayJarvisWarn > 0 Then
            timePlayJarvisWarn -= intervalFix()

            If timePlayJarvisWarn <= 0 AndAlso bArmorON Then
                ' Next(0, 20) gives 0 to 19: values 0-6 play the first warning (7 of 20), 7-12 the
                ' second (6 of 20) and 13-19 the third (7 of 20). The sound is skipped if the
                ' armor was removed while waiting.
                random = TRandom.Next(0, 20)
                If random < 7 Then
                    jarvis_warning.play(True)
                ElseIf random < 13 Then
                    jarvis_warning_2.play(True)
                Else
                    jarvis_warning_3.play(True)
                End If
            End If
        End If

        If timePlayJarvisCongrats > 0 Then
            timePlayJarvisCongrats -= intervalFix()

            If timePlayJarvisCongrats <= 0 AndAlso bArmorON Then
                ' Next(0, 30) splits into 7, 6, 7 and 10 chances out of 30 for the four congrats
                ' sounds, so the fourth is the most likely.
                random = TRandom.Next(0, 30)
                If random < 7 Then
                    jarvis_congrats_1.play(True)
                ElseIf random < 13 Then
                    jarvis_congrats_2.play(True)
                ElseIf random < 20 Then
                    jarvis_congrats_3.play(True)
                Else
                    jarvis_congrats_4.play(True)
                End If
            End If
        End If
        Native.Function.Call("CANCEL_CURRENTLY_PLAYING_AMBIENT_SPEECH", Player.Character)

        If timeKeepRepulsorSound > 0 Then
            timeKeepRepulsorSound -= intervalFix()
        End If

        'every time you get hitted a elecreic damage PTFX will be start in your body from a random point
        If lastHealth <> -999 AndAlso lastHealth - Player.Character.Health > 10 Then
            ' A health drop of more than 10 since the last tick (with -999 meaning no reading yet)
            ' replaces the damage effect with a new one. The random draw picks among four bone
            ' setups with chances of 30, 30, 15 and 25 percent.
            stopPTFX(PTFXDamage)
            Dim PTFXChance As Double = TRandom.NextDouble()

            If PTFXChance < 0.3 Then
                PTFXDamage = Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", Player.Character, 0, 0, 0, 0, 0, 0, 1205, 0.5)
            ElseIf PTFXChance < 0.6 Then
                PTFXDamage = Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", Player.Character, 0, 0, 0.2, 0, 0, 0, 417, 0.7)
            ElseIf PTFXChance < 0.75 Then
                PTFXDamage = Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", Player.Character, 0, 0, 0, 0, 0, 0, 1219, 0.5)
            Else
                PTFXDamage = Native.Function.Call(Of Integer)("START_PTFX_ON_ped_bone", "break_electrical", Player.Character, 0, 0, 0, 0, 0, 0, 1232, 0.5)
            End If

            damageTime = 100
        End If

        lastHealth = Player.Character.Health

        'the player is healed by a little cuantity every 200 ms until we get at 1000 again
        healthAux = lastHealth

        ' Every 200, health below 1000 is raised by 10 from this tick's value, for example 950 to
        ' 960. MaxHealth is set to 1000 first each time.
        If timeHeal <= 0 Then
            timeHeal = 200
            If Player.Character.Health < 1000 Then
                healthAux += 10


                Player.MaxHealth = 1000
                Player.Character.MaxHealth = 1000

                Player.Character.Health = healthAux
            End If
        Else
            timeHeal -= intervalFix()
        End If

        ' Game.TimeScale is set on every tick, so GameTimeScale overrides any other change to it.
        Game.TimeScale = GameTimeScale

        ' The weapon selector counts time up to 500; once it reaches that, resetPlayerControl()
        ' runs on each later tick while bShowingWeaponSelector is still set.
        If bShowingWeaponSelector Then
            If WeaponSelectTime < 500 Then
                WeaponSelectTime += intervalFix()
            Else
                resetPlayerControl()
            End If
        End If


        ' Each pending game sound counts down by itself, and getGameSoundID is called with its id
        ' when its wait crosses zero.
        For Each TGameSound As TGameSounds In TGameSoundsList
            If TGameSound.timeWait > 0 Then
                TGameSound.timeWait -= intervalFix()
                If TGameSound.timeWait <= 0 Then
                    getGameSoundID(TGameSound.id)
                End If
            End If
        Next

        '--delay in key down
        If Game.isGameKeyPressed(GameKey.Jump) Then
            ' Jump must be held for more than 100 of accumulated time before switchFlight is
            ' called. With a lifted car the counter jumps to 101, so the switch happens on the
            ' very next tick. Releasing Jump resets the count.
            If timeActivateDown > 100 Then
                switchFlight(False, False, False)
                bAdaptToFlightHeading = True
                timeActivateDown = 0
            Else
                timeActivateDown += intervalFix()

                If Exists(liftedCar) Then
                    timeActivateDown = 101
                End If

            End If
        Else
            timeActivateDown = 0
        End If

        'nothing else is done while the player is in a vehicle that is not the flight vehicle
        If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle <> myFlyHabs Then
            ' In any vehicle other than the flight vehicle the tick ends here, so melee, flight,
            ' camera, weapon and heat logic do not run.
            Exit Sub
        End If


        '---melee attacks
        If (Not Player.Character.isRagdoll) Then
            ' Animation times are read as fractions of the clips. A clip that is not playing is
            ' taken to give zero or less, which keeps the hit logic off.
            Dim punchTime As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetPunchKick, "low_kick_r_long")
            Dim uppercutTime As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetPunchKick, "uppercut_r")

            Dim forceKick As Boolean
            Dim forcePunch As Boolean

            If (uppercutTime > 0 OrElse (punchTime > 0 AndAlso punchTime < 0.5)) Then

                ' forceKick is taken from the uppercut_r window 0.3-0.5 and forcePunch from the
                ' low_kick_r_long window 0.3-0.7. The outer check only allows low_kick_r_long
                ' before 0.5, so forcePunch really spans 0.3-0.5.
                forceKick = uppercutTime >= 0.3 AndAlso uppercutTime <= 0.5
                forcePunch = punchTime >= 0.3 AndAlso punchTime <= 0.7

                If Exists(meleeAffectedFront.p) Then
                    Player.Character.Heading = Helper.DirectionToHeading(meleeAffectedFront.p.Position - Player.Character.Position)
                End If

                If Exists(meleeAffectedFront.v) Then
                    Player.Character.Heading = Helper.DirectionToHeading(meleeAffectedFront.v.Position - Player.Character.Position)
                End If

                ' Thruster effects play during the early part of each move, from 0.2 to 0.55 of
                ' the kick clip or 0.2 to 0.7 of the uppercut clip. Only one branch fires per
                ' tick.
                If playerArmor.bFootThrusters AndAlso punchTime > 0.2 AndAlso punchTime < 0.55 Then

                    Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0.08, 0.05, 0.0, 90.0, 0, 0, 425, 0.5)

                ElseIf playerArmor.bHandThrusters AndAlso uppercutTime > 0.2 AndAlso uppercutTime < 0.7 Then

                    Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0.08, 0.05, 0.0, 90.0, 0, 0, 420, 0.5)
                    Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0.08, 0.05, 0.0, 90.0, 0, 0, 425, 0.5)

                End If

                ' During a hit window the player lunges forward at speed 4 with a small upward
                ' part.
                If forceKick OrElse forcePunch Then

                    If forceKick Then
                        Player.Character.Velocity = Player.Character.Direction * 4 + Vector3.WorldUp * 0.5
                    Else
                        Player.Character.Velocity = Player.Character.Direction * 4 + Vector3.WorldUp * 0.5
                    End If


                    ' Touching peds are ragdolled for 3000 and marked for a push in the next loop.
                    ' A touched vehicle is damaged and pushed right away, and its reference is
                    ' cleared so each vehicle is hit only once.
                    For Each ThisMAM As meleeAffected In meleeAffectedList

                        If Exists(ThisMAM.p) AndAlso ThisMAM.p.isTouching(Player.Character) Then
                            ThisMAM.p.PreventRagdoll = False
                            ThisMAM.p.ForceRagdoll(3000, True)
                            ThisMAM.bApplyforce = True
                            timeShooting = 50

                        ElseIf Exists(ThisMAM.v) AndAlso Player.Character.isTouching(ThisMAM.v) Then

                            Dim hitPosTemp As Vector3 = Player.Character.Position + Player.Character.Direction * 0.1

                            ' Health values are saved before DAMAGE_CAR; any that fall below zero
                            ' are restored, so the hit dents the car without destroying it.
                            Dim veHealth As Double = ThisMAM.v.Health
                            Dim veGasHealth As Double = ThisMAM.v.PetrolTankHealth
                            Dim engineHealth As Double = ThisMAM.v.EngineHealth

                            Native.Function.Call("DAMAGE_CAR", ThisMAM.v, hitPosTemp.X, hitPosTemp.Y, hitPosTemp.Z, 1000.0, 200.0, 0)

                            If ThisMAM.v.Health < 0 Then
                                ThisMAM.v.Health = veHealth
                            End If
                            If ThisMAM.v.PetrolTankHealth < 0 Then
                                ThisMAM.v.PetrolTankHealth = veGasHealth
                            End If
                            If ThisMAM.v.EngineHealth < 0 Then
                                ThisMAM.v.EngineHealth = engineHealth
                            End If

                            ThisMAM.v.ApplyForce(Player.Character.Direction * 10 + Vector3.WorldUp * 2, Vector3.WorldUp + Vector3.WorldNorth)

                            ThisMAM.v = Nothing

                            Native.Function.Call("play_sound_from_ped", -1, "collisions_collisions_bullet_hit_car_7", Player.Character)
                            timeShooting = 50
                        End If
                    Next

                    ' Peds marked in the loop above get the push here, stronger upward for the
                    ' uppercut path. Their reference is then cleared, so each ped is pushed once
                    ' per hit.
                    For Each ThisMAM As meleeAffected In meleeAffectedList
                        If Exists(ThisMAM.p) AndAlso ThisMAM.bApplyforce Then
                            If forcePunch Then
                                ThisMAM.p.ApplyForce(Player.Character.Direction * 7 + Vector3.WorldUp * 3, Vector3.WorldNorth * 2)
                            Else
                                ThisMAM.p.ApplyForce(Player.Character.Direction * 5 + Vector3.WorldUp * 7, Vector3.WorldNorth * 2)
                            End If
                            timeShooting = 50

                            ThisMAM.p = Nothing

                            Native.Function.Call("play_sound_from_ped", -1, "baseballbat_uppercut", Player.Character)

                        End If
                    Next

                End If

            End If

        End If


        If bLandAnim Then
            ' The landing animation ends once the player is within 1.5 units of the highest
            ' ground, or after 100 of falling time if the player starts moving upward.
            If World.GetGroundPosition(Player.Character.Position, GroundType.Highest).DistanceTo(Player.Character.Position) <= 1.5 OrElse (timeLandAnim > 100 AndAlso Player.Character.Velocity.Z > 0.1) Then
                bLandAnim = False
                playLandAnim()
            Else
                'negative inertia
                If (Not Player.Character.isRagdoll) Then
                    ' Until landing, a share of playerLandVel plus a steady downward push is
                    ' applied, speeding up the fall.
                    Player.Character.ApplyForce(playerLandVel * 0.1 + Vector3.WorldDown * 2.5)
                End If

                timeLandAnim += intervalFix()

                If timeFalling < 5000 Then
                    timeFalling += intervalFix()
                End If

                ' Once the fall lasts more than 500 and damageTime is 255, damageTime is zeroed
                ' and an extra downward force is applied once.
                If timeFalling > 500 AndAlso damageTime = 255 Then
                    damageTime = 0
                    If (Not Player.Character.isRagdoll) Then
                        Player.Character.ApplyForce(Vector3.WorldDown * 1.5)
                    End If
                End If
            End If

        End If


        If timeRestartFlight > 0 Then
            timeRestartFlight -= intervalFix()
        End If

        ' The armor always keeps the player unarmed and hides the weapon model; any other weapon
        ' is swapped out on the next tick.
        If (Player.Character.Weapons.Current.Type <> Weapon.Unarmed) Then
            Player.Character.Weapons.Unarmed.Select()
            Native.Function.Call("HIDE_CHAR_WEAPON_FOR_SCRIPTED_CUTSCENE", Player.Character, 1)
        End If

        'key handling
        checkKeys()

        'when the aim starts the aim camera is set up
        If bAimDown Then
            ' On the first aiming tick, camAux copies the direction and FOV of the default camera
            ' (or the current one if there is none) so the switch to the aim camera does not jump.
            If bResetCamAim Then
                bResetCamAim = False
                camAimMoveEase = 0.1
                'we setup the camAIm values to reach the aim target with movement
                If camMode = 0 Then
                    If Exists(Game.DefaultCamera) Then
                        camAux.Direction = Game.DefaultCamera.Direction
                        camAux.FOV = Game.CurrentCamera.FOV
                    Else
                        camAux.Direction = Game.CurrentCamera.Direction
                        camAux.FOV = Game.CurrentCamera.FOV
                    End If
                    ' Starting aim position: one unit up from the player, 4 units back along the
                    ' view, plus a 2-unit offset from the view direction turned by -45 through
                    ' rotateVec.
                    camAimPosition = Player.Character.Position + Vector3.WorldUp - (camAux.Direction * 4) + CType(rotateVec(camAux.Direction, -45) * 2, Vector3)

                    If (Not camAux.isActive) Then
                        resetCamCfg()
                        camAux.Activate()
                    End If

                End If
            End If
        Else
            bResetCamAim = True
        End If

        If bAimDown Then
            ' Aiming keeps timeClearTask at 500, so tasks keep being cleared for that long after
            ' aiming stops, unless the lift-car loop is playing.
            timeClearTask = 500
        End If

        If timeClearTask > 0 Then
            timeClearTask -= intervalFix()
            If (Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop)) Then
                Player.Character.Task.ClearAll()
            End If
        End If

        If flying AndAlso explosionEffectTime <= 0 Then

            If (Player.Character.CurrentVehicle = myFlyHabs) Then

                Dim groundDist As Double
                ' groundDist is measured from the vehicle to the highest ground below it, so roofs
                ' count as ground.
                groundDist = World.GetGroundPosition(myFlyHabs.Position, GroundType.Highest).DistanceTo(myFlyHabs.Position)

                'turns off the flight when the vehicle lands or hits something near the ground
                If timeOfFlight >= 200 AndAlso (Not bMoveFDown) Then
                    ' After the first 200 of flight, and while not moving down, a velocity change
                    ' of more than 10 or a pitch of -40 or less counts as an impact. If that
                    ' happens within 1.2 of the ground, flight stops and the tick ends.
                    If (FlightSpeedChange - myFlyHabs.Velocity).Length() > 10 OrElse lastXFlight <= -40 Then
                        If groundDist <= 1.2 Then
                            switchFlight(False, False, False)
                            Exit Sub
                        End If
                    End If
                End If

                ' Below 1.1 of ground clearance, a small upward force keeps the vehicle from
                ' scraping.
                If groundDist < 1.1 Then
                    myFlyHabs.ApplyForce(Vector3.WorldUp)
                End If

                ' Stored after the impact check, so the next tick compares against this tick's
                ' velocity.
                FlightSpeedChange = myFlyHabs.Velocity

                ' *****************************************
                ' **Active flight related tick functions**
                If timeOfFlight < 200 Then
                    timeOfFlight += intervalFix()
                End If

                If camMode = 0 Then 'normal cam
                    If playerArmor.bFootThrusters Then
                        Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0.08, 0.05, 0.0, 90.0, 0, 0, 420, 0.5 * ptfxBootSize)
                        Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0.08, 0.05, 0.0, 90.0, 0, 0, 425, 0.5 * ptfxBootSize)

                        ' Boot smoke is restarted every 100: the old effects are stopped and new
                        ' ones started, larger above speedSlow (0.5) and smaller at or below it
                        ' (0.1), both scaled by ptfxBootSize.
                        If smokeTime <= 0 Then
                            smokeTime = 100
                            stopPTFX(PTFX_SmokeLB)
                            stopPTFX(PTFX_SmokeRB)


                            ' Both branches use the same bones and offsets; only the size changes
                            ' with speed.
                            If myFlyHabs.Speed > speedSlow Then

                                PTFX_SmokeLB = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "shot_directed_steam", Player.Character, 0.08, 0.05, 0.0, 1.0, 90.0, 50.0, 420, 0.5 * ptfxBootSize)
                                PTFX_SmokeRB = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "shot_directed_steam", Player.Character, 0.08, 0.05, 0.0, 1.0, 90.0, 50.0, 425, 0.5 * ptfxBootSize)

                            Else

                                PTFX_SmokeLB = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "shot_directed_steam", Player.Character, 0.08, 0.05, 0.0, 1.0, 90.0, 50.0, 420, 0.1 * ptfxBootSize)
                                PTFX_SmokeRB = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "shot_directed_steam", Player.Character, 0.08, 0.05, 0.0, 1.0, 90.0, 50.0, 425, 0.1 * ptfxBootSize)

                            End If


                        Else
                            smokeTime -= intervalFix()
                        End If

                    End If

                    If playerArmor.bHandThrusters Then
                        If (Not Player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle")) AndAlso (Not Exists(liftedCar)) Then
                            Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0, 0, 0.0, 0.0, 0.0, 90.0, 1219, 0.2 * ptfxLeftHandSize)
                            Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, 0, 0, 0.0, 0.0, 0.0, 90.0, 1232, 0.2 * ptfxRightHandSize)
                        End If

                    End If

                    If playerArmor.bBackThrusters Then
                        Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, playerArmor.back_rep_x_off, playerArmor.back_rep_y_off, playerArmor.back_rep_z_off, playerArmor.back_rep_x_rot_off, playerArmor.back_rep_y_rot_off, playerArmor.back_rep_z_rot_off, 1202, 0.7 * ptfxBootSize)
                        Native.Function.Call(Of Integer)("trigger_PTFX_ON_PED_BONE", "muz_smg", Player.Character, playerArmor.back_rep_x_off, playerArmor.back_rep_y_off, playerArmor.back_rep_z_off * -1, playerArmor.back_rep_x_rot_off, playerArmor.back_rep_y_rot_off, playerArmor.back_rep_z_rot_off, 1202, 0.7 * ptfxBootSize)

                    End If

                End If

                'the engine is turned off to have a good control over the parameters of the car
                myFlyHabs.EngineRunning = False
                KeyboardControlTick()

                ' mySpeed is rounded to 2 decimals and kept between 0 and 300 before it is sent to
                ' SET_CAR_FORWARD_SPEED.
                mySpeed = Math.Round(mySpeed, 2)
                If mySpeed < 0 Then
                    mySpeed = 0
                End If

                If mySpeed > 300 Then
                    mySpeed = 300
                End If

                myFlyHabs.isOnFire = False

                ' -666 marks the active state; it is set each tick of active flight so the
                ' warp-back countdown below never fires while the player is in the vehicle.
                timeResetFlight = -666 'refresh state value


                If (Not bAimDown) OrElse timeKeepHighSpeed > 0 Then
                    If bAimDown Then
                        timeKeepHighSpeed -= myInterval
                    End If
                    Native.Function.Call("SET_CAR_FORWARD_SPEED", myFlyHabs, mySpeed)
                    lastZPos = myFlyHabs.Position.Z
                Else
                    Native.Function.Call("SET_CAR_FORWARD_SPEED", myFlyHabs, mySpeed)
                End If

                'flight anims and jet sound distance by speed and turn
                If (Not Player.Character.Animation.isPlaying(animSetPointArm, "dir_traffic_idle")) AndAlso (Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop)) Then
                    ' Animations are chosen in priority order: brake at slow speed, then left
                    ' turn, right turn, fast and moderate. The jet sound distance target is 35, 15
                    ' and 25 for the slow, fast and moderate cases and is left as it is for turns.
                    If myFlyHabs.Speed <= speedSlow Then
                        If animSetFlight.isInMemory AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing")) Then
                            Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.Unknown05)
                        End If
                        jetSoundDesiredDistance = 35
                    ElseIf FlightTurningLeft > 0 Then
                        If animSetFlight.isInMemory AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, "free_fall_veer_left")) Then
                            Player.Character.Animation.Play(animSetFlight, "free_fall_veer_left", 8, AnimationFlags.Unknown05)
                        End If
                    ElseIf FlightTurningRight > 0 Then
                        If animSetFlight.isInMemory AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, "free_fall_veer_right")) Then
                            Player.Character.Animation.Play(animSetFlight, "free_fall_veer_right", 8, AnimationFlags.Unknown05)
                        End If
                    ElseIf myFlyHabs.Speed > speedFast Then
                        If animSetFlight.isInMemory AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, "free_fall_fast")) Then
                            Player.Character.Animation.Play(animSetFlight, "free_fall_fast", 3, AnimationFlags.Unknown05)
                        End If

                        jetSoundDesiredDistance = 15
                    ElseIf myFlyHabs.Speed > speedSlow Then
                        If animSetFlight.isInMemory AndAlso (Not Player.Character.Animation.isPlaying(animSetFlight, "free_fall_deccelerate")) Then
                            Player.Character.Animation.Play(animSetFlight, "free_fall_deccelerate", 3, AnimationFlags.Unknown05)
                        End If

                        jetSoundDesiredDistance = 25
                    End If
                End If

                If FlightTurningRight > 0 Then
                    FlightTurningRight -= intervalFix()
                End If

                If FlightTurningLeft > 0 Then
                    FlightTurningLeft -= intervalFix()
                End If

                ' The jet sound distance moves 0.5 per tick toward its target without
                ' overshooting; going from 35 to 15 takes 40 ticks.
                If jetSoundDistance > jetSoundDesiredDistance Then
                    jetSoundDistance -= 0.5

                    If jetSoundDistance < jetSoundDesiredDistance Then
                        jetSoundDistance = jetSoundDesiredDistance
                    End If
                ElseIf jetSoundDistance < jetSoundDesiredDistance Then
                    jetSoundDistance += 0.5

                    If jetSoundDistance > jetSoundDesiredDistance Then
                        jetSoundDistance = jetSoundDesiredDistance
                    End If
                End If

                ' The jet sound is placed behind the player along the camera view, at the current
                ' distance.
                If Exists(jetSoundAux) Then
                    jetSoundAux.Position = Player.Character.Position - Game.CurrentCamera.Direction * jetSoundDistance
                End If

            Else

                ' ***************************************
                ' **Inactive flight related tick functions
                '
                If timeResetFlight <= 0 Then

                    ' With the player out of the flight vehicle, the camera looks at the player
                    ' and a 100 countdown starts before the warp back. If the player is dead,
                    ' flying is cleared instead.
                    If Player.Character.isAlive Then
                        camAux.LookAt(Player.Character)
                        timeResetFlight = 100

                    Else
                        flying = False
                    End If

                End If

            End If

            'the player is warped back into the flight vehicle
            If timeResetFlight > 0 Then
                ' Counted with myInterval. The -666 test keeps the warp to one time per countdown.
                timeResetFlight -= myInterval

                ' The vehicle is moved to the player's position and heading, and the player's
                ' current speed is used as the new flight speed before the warp into the driver
                ' seat.
                If timeResetFlight <= 0 AndAlso timeResetFlight <> -666 Then
                    timeResetFlight = -666
                    myFlyHabs.Position = Player.Character.Position
                    myFlyHabs.Heading = Player.Character.Heading

                    mySpeed = Player.Character.Velocity.DistanceTo(Vector3.Zero)

                    Player.Character.WarpIntoVehicle(myFlyHabs, VehicleSeat.Driver)

                    camAux.Deactivate()
                End If

            End If

            ' If the player moved less than 0.3 units since the last tick and that game key is not
            ' held, mySpeed drops to a quarter, for example 80 to 20.
            If Player.Character.Position.DistanceTo(myLastPos) < 0.3 AndAlso (Not Game.isGameKeyPressed(CType(1090, GameKey))) Then
                mySpeed /= 4
            End If

            myLastPos = Player.Character.Position

        End If 'flying

        ' The explosion timer ends early once the player is out of ragdoll; if it has run out with
        ' the player more than 5 above ground and not flying, flight is switched on.
        If explosionEffectTime > 0 Then
            explosionEffectTime -= intervalFix()

            If (Not Player.Character.isRagdoll) Then
                explosionEffectTime = 0
            End If

            If explosionEffectTime <= 0 AndAlso Not flying AndAlso World.GetGroundPosition(Player.Character.Position, GroundType.Highest).DistanceTo(Player.Character.Position) > 5 Then
                switchFlight(False, False, False)
            End If

        End If ' time>0

        'auto aim with the XControl right stick, the ped closest to the stick direction
        'on the screen is chosen
        If bAimDown AndAlso Player.Character.Health > 0 AndAlso XControl.usingController() Then

            Dim stickAmount As Double
            ' Stick input is taken as |x| + |y|, so any deflection starts the search, but picking
            ' a new ped needs more than 0.1.
            stickAmount = Math.Abs(XControl.rightStick_x.Value) + Math.Abs(XControl.rightStick_y.Value)
            If stickAmount > 0 Then
                If timeCheckAutoAimPed <= 0 Then
                    timeCheckAutoAimPed = 100
                    ' Every 100, candidates are taken from a 50-unit sphere centred 50 units ahead
                    ' of the camera, so peds behind the camera are left out.
                    autoAimPedList = World.GetPeds(Player.Character.Position + Game.CurrentCamera.Direction * 50, 50)
                Else
                    timeCheckAutoAimPed -= intervalFix()
                End If


                If timeWaitSearchAutoAimPed <= 0 AndAlso stickAmount > 0.1 Then
                    'smart lock npc aim
                    AutoAimedPed = Nothing
                    Dim direction As Vector3
                    Dim pedDistance As Double
                    Dim aimPoint As Vector3

                    ' The search ray is the camera rotation with yaw reduced by the right stick x
                    ' value and pitch raised by half the stick y value. Pushing the stick turns
                    ' the ray toward peds in that direction.
                    direction = Game.CurrentCamera.Rotation

                    direction.Z -= XControl.rightStick_x.Value

                    direction.X += XControl.rightStick_y.Value * 0.5
                    direction = Helper.RotationToDirection(direction)

                    ' A ped is picked if it lies within 2 units of the ray at its own distance.
                    ' The last picked ped is skipped, so repeated flicks move on to other peds.
                    For Each candidatePed As Ped In autoAimPedList
                        If Exists(candidatePed) AndAlso candidatePed.Health > 0 AndAlso candidatePed <> Player.Character AndAlso candidatePed <> lastAutoAimedPed AndAlso candidatePed.isOnScreen Then
                            pedDistance = candidatePed.Position.DistanceTo(Game.CurrentCamera.Position)
                            aimPoint = Game.CurrentCamera.Position + direction * pedDistance
                            If candidatePed.Position.DistanceTo(aimPoint) < 2 Then
                                lastAutoAimedPed = candidatePed
                                AutoAimedPed = candidatePed
                                timeWaitSearchAutoAimPed = 100
                                Exit For
                            End If
                        End If
                    Next

                    ' timeWaitSearchAutoAimPed is set to exactly 100 only when a ped was just
                    ' found, so this check depends on that value. The second pass widens the
                    ' tolerance from 2 m to 3 m.
                    If timeWaitSearchAutoAimPed <> 100 Then
                        For Each candidatePed As Ped In autoAimPedList
                            If Exists(candidatePed) AndAlso candidatePed.Health > 0 AndAlso candidatePed <> Player.Character AndAlso candidatePed <> lastAutoAimedPed AndAlso candidatePed.isOnScreen Then
                                pedDistance = candidatePed.Position.DistanceTo(Game.CurrentCamera.Position)
                                aimPoint = Game.CurrentCamera.Position + direction * pedDistance
                                If candidatePed.Position.DistanceTo(aimPoint) < 3 Then
                                    lastAutoAimedPed = candidatePed
                                    AutoAimedPed = candidatePed
                                    timeWaitSearchAutoAimPed = 100
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    If timeWaitSearchAutoAimPed <> 100 Then
                        lastAutoAimedPed = Nothing
                    End If

                End If
            End If

            ' A dead auto-aim target is dropped, and the player or flight vehicle is turned to the
            ' camera while a target exists.
            If Exists(AutoAimedPed) Then
                If AutoAimedPed.Health <= 0 Then
                    AutoAimedPed = Nothing
                End If

                If (Not flying) Then
                    Player.Character.Heading = Game.CurrentCamera.Heading
                Else
                    myFlyHabs.Rotation = Game.CurrentCamera.Rotation
                End If
            End If
        Else
            AutoAimedPed = Nothing
        End If

        If timeWaitSearchAutoAimPed > 0 Then
            timeWaitSearchAutoAimPed -= intervalFix()
        End If

        'handles the camera movement and position
        'applies the camera attach cfg and the camera looking coordinates
        If (camMode = 0 AndAlso bAimDown OrElse camMode = 1) AndAlso Exists(Game.DefaultCamera) Then

            ' camAimPosition is the point the camera moves toward. When not strafing or backing,
            ' it sits over the left shoulder, pulled in closer for the two rep gun modes.
            If camMode = 0 Then 'normal cam
                If (Not bMoveBDown) AndAlso (Not bMoveLDown) AndAlso (Not bMoveRDown) Then
                    'camAim position is the point that the camera is aiming at
                    If gunMode <> gunMode_RepHand AndAlso gunMode <> gunMode_RepChest Then
                        camAimPosition = Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 0.6 + Vector3.RelativeTop) - Game.DefaultCamera.Direction * 2
                    Else
                        camAimPosition = Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 0.5 + Vector3.RelativeTop) - Game.DefaultCamera.Direction
                    End If
                Else
                    camAimPosition = Player.Character.Position + Vector3.WorldUp - CType(rotateVec(camAux.Direction, -25) * 3, Vector3)
                End If

            ElseIf camMode = 1 Then 'vehicle active cam
                Dim speed As Double
                speed = Player.Character.Velocity.DistanceTo(Vector3.Zero)
                ' Speed is kept at 0.1 or more, so the flying head offset never collapses to the
                ' head itself.
                If speed < 0.1 Then speed = 0.1

                If (Not flying) Then
                    camAimPosition = Player.Character.Position + Vector3.WorldUp * 0.7
                Else
                    camAimPosition = Player.Character.GetBonePosition(Bone.Head) + Player.Character.Direction * speed

                End If

            End If

            'the camera moves to the side while the player moves only to the side
            If (Not flying) AndAlso (Not bMoveFDown) AndAlso (Not bMoveBDown) AndAlso (bMoveLDown OrElse bMoveRDown) Then
                ' Strafing on foot slides the camera sideways by 0.5 per tick up to 3 units each
                ' way, and raises camYAttach by 0.3 per tick until it reaches 1 or more.
                If bMoveRDown Then
                    If camXAttach < 3 Then
                        camXAttach += 0.5
                    End If

                    If camYAttach < 1 Then
                        camYAttach += 0.3
                    End If
                ElseIf bMoveLDown Then
                    If camXAttach > -3 Then
                        camXAttach -= 0.5
                    End If

                    If camYAttach < 1 Then
                        camYAttach += 0.3
                    End If
                End If

            Else

                Dim desCamX As Double
                Dim desCamy As Double
                Dim desCamY2 As Double

                ' Otherwise X eases by 0.1 per tick toward -0.7, or -0.6 in the rep modes, where
                ' the Y target is -3.5 instead of -2.
                desCamX = -0.7
                desCamy = -2

                If gunMode = gunMode_RepHand OrElse gunMode = gunMode_RepChest Then
                    desCamX = -0.6
                    desCamy = -3.5
                End If

                If camXAttach > desCamX Then
                    camXAttach -= 0.1
                    If camXAttach < desCamX Then
                        camXAttach = desCamX
                    End If
                End If


                If camXAttach < desCamX Then
                    camXAttach += 0.1
                    If camXAttach > desCamX Then
                        camXAttach = desCamX
                    End If
                End If


                If gunMode = gunMode_RepChest Then
                    ' For the chest rep, camera pitch moves the Y target. With desCamy -3.5 and
                    ' pitch -20, desCamY2 is -3.5 + 0.5 = -3.0, reached in steps of 0.1.
                    desCamY2 = desCamy + Math.Abs(Game.CurrentCamera.Rotation.X / 40)
                    If camYAttach > desCamY2 Then
                        camYAttach -= 0.1
                        If camYAttach < desCamY2 Then
                            camYAttach = desCamY2
                        End If
                    End If

                    If camYAttach < desCamY2 Then
                        camYAttach += 0.1
                        If camYAttach > desCamY2 Then
                            camYAttach = desCamY2
                        End If
                    End If
                Else
                    camYAttach = desCamy
                End If
            End If

            If gunMode = gunMode_RepChest Then
                ' Chest rep height follows pitch: a pitch of -30 gives 0.5 + 0.5 = 1.0.
                camZAttach = 0.5 - Game.CurrentCamera.Rotation.X / 60
            End If

            ' The vehicle camera and the lifted-car offsets are applied last, so they override the
            ' values eased above; with a lifted car, Z and Y always end at 3.5 and -5.
            If camMode = 1 Then
                camXAttach = 0
                camYAttach = 0
                camZAttach = 0.7
            End If

            If Exists(liftedCar) Then
                camZAttach = 3.5
                camYAttach = -5
            End If

            Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, camXAttach, camYAttach, camZAttach)

            Dim camAuxVec3 As Vector3
            Dim camAuxVec3_2 As Vector3

            camAuxVec3 = camAux.Position
            camAuxVec3.X += (camAimPosition.X - camAuxVec3.X) * 0.5
            camAuxVec3.Y += (camAimPosition.Y - camAuxVec3.Y) * 0.5
            camAuxVec3.Z += (camAimPosition.Z - camAuxVec3.Z) * 0.5

            If camAimMoveEase < 1 Then
                camAimMoveEase += 0.02
                If camAimMoveEase > 1 Then
                    camAimMoveEase = 1
                End If
            End If

            ' Rotation moves halfway toward the target each tick: toward the auto-aimed ped if
            ' there is one, otherwise toward the default camera.
            camAuxVec3 = camAux.Rotation

            If Exists(AutoAimedPed) Then
                camAuxVec3_2 = Helper.DirectionToRotation(Vector3.Normalize(AutoAimedPed.Position - Game.CurrentCamera.Position), 0)
            Else
                camAuxVec3_2 = Game.DefaultCamera.Rotation
            End If

            camAuxVec3.X += (camAuxVec3_2.X - camAuxVec3.X) * 0.5
            camAuxVec3.Y += (camAuxVec3_2.Y - camAuxVec3.Y) * 0.5

            ' Large yaw gaps are snapped instead of halved. From 10 toward 350 the gap is 340, so
            ' yaw jumps to 350 and does not swing the long way round through 180.
            If Math.Abs(camAuxVec3_2.Z - camAuxVec3.Z) < 50 Then
                camAuxVec3.Z += (camAuxVec3_2.Z - camAuxVec3.Z) * 0.5
            Else
                camAuxVec3.Z = camAuxVec3_2.Z
            End If

            'camLastXMove controls the ammount of time that the player has been moving the X axies
            'we use the mouse and the xcontrol stick
            If Game.Mouse.Movement.X <> 0 OrElse XControl.leftStick_x.Value <> 0 Then
                ' Horizontal mouse or left-stick movement keeps camLastXMove at 300, and it counts
                ' down after the movement stops.
                camLastXMove = 300
            ElseIf camLastXMove > 0 Then
                camLastXMove -= intervalFix()
            End If

            ' The vehicle camera pitch is limited to -40.
            If camMode = 1 AndAlso (camAuxVec3.X < -40) Then
                camAuxVec3.X = -40
            End If

            '--cam follows player movement
            camAux.Rotation = camAuxVec3

            ' When not strafing or backing, the player (or the flight vehicle, when not aiming in
            ' camera mode 0) turns to the camera heading.
            If (Not bMoveBDown) AndAlso (Not bMoveLDown) AndAlso (Not bMoveRDown) Then
                If (Not flying) Then
                    Player.Character.Heading = camAux.Heading
                ElseIf (Not bAimDown) AndAlso camMode = 0 Then
                    myFlyHabs.Heading = camAux.Heading
                End If
            End If

            '--activate cam
            If (Not camAux.isActive) Then
                ' resetCamCfg() runs before activation each time the camera was inactive, so it
                ' starts from a known setup.
                resetCamCfg()

                camAux.Activate()
            End If

        Else
            If camAux.isActive Then
                camAux.Deactivate()
            End If
        End If

        ' gunsTick() runs after the camera is updated, so it uses this tick's camera direction.
        gunsTick()

        'in the weapon selector the mouse movement changes the selected weapon
        If bShowingWeaponSelector Then
            If timeCheckWSelect <= 0 Then
                Dim oldSelectedWepX As Int16
                oldSelectedWepX = gunMode
                ' Mouse movement adds up in WeapXSelection and WeapYSelection, so slow movement
                ' still builds up to the 0.05 step limit.
                WeapXSelection += Game.Mouse.Movement.X

                WeapYSelection += Game.Mouse.Movement.Y

                ' The modes form a small grid. Right goes RepChest to Bullets to Darts, and
                ' RepHand to Rockets. Left goes the other way, with RepHand also going to
                ' RepChest. Up (negative Y) goes to Darts or Bullets, and down goes Darts to
                ' Rockets and RepChest to RepHand. X and Y are checked in the same tick, so one
                ' diagonal move can apply both.
                If WeapXSelection > 0.05 Then
                    If gunMode = gunMode_RepChest Then
                        gunMode = gunMode_Bullets
                    ElseIf gunMode = gunMode_Bullets Then
                        gunMode = gunMode_Darts
                    ElseIf gunMode = gunMode_RepHand Then
                        gunMode = gunMode_Rockets
                    End If

                    bDrawTargetOther = False
                    targetsListDarts.Clear()

                ElseIf WeapXSelection < -0.05 Then
                    If gunMode = gunMode_Bullets Then
                        gunMode = gunMode_RepChest
                    ElseIf gunMode = gunMode_Darts Then
                        gunMode = gunMode_Bullets
                    ElseIf gunMode = gunMode_Rockets Then
                        gunMode = gunMode_RepHand
                    ElseIf gunMode = gunMode_RepHand Then
                        gunMode = gunMode_RepChest
                    End If
                    bDrawTargetOther = False
                    targetsListDarts.Clear()
                End If

                If WeapYSelection < -0.05 Then
                    If gunMode = gunMode_Rockets Then
                        gunMode = gunMode_Darts
                    ElseIf gunMode = gunMode_RepHand Then
                        gunMode = gunMode_RepChest
                    ElseIf gunMode = gunMode_Darts Then
                        gunMode = gunMode_Bullets
                    ElseIf gunMode = gunMode_RepChest Then
                        gunMode = gunMode_Bullets
                    End If
                    bDrawTargetOther = False
                    targetsListDarts.Clear()
                ElseIf WeapYSelection > 0.05 Then
                    If gunMode = gunMode_Darts Then
                        gunMode = gunMode_Rockets
                    ElseIf gunMode = gunMode_RepChest Then
                        gunMode = gunMode_RepHand
                    End If
                    bDrawTargetOther = False
                    targetsListDarts.Clear()
                End If

                ' Only a total that crossed the limit is reset; smaller movement keeps adding up.
                If Math.Abs(WeapXSelection) > 0.05 Then WeapXSelection = 0
                If Math.Abs(WeapYSelection) > 0.05 Then WeapYSelection = 0

                ' After a real change, 20 must pass before the next step and the darts are
                ' reattached for the new mode.
                If oldSelectedWepX <> gunMode Then
                    timeCheckWSelect = 20
                    reattachDarts()
                End If
            Else
                timeCheckWSelect -= intervalFix()
            End If
        Else
            WeapXSelection = 0
            WeapYSelection = 0
        End If

        ' the weapon heat cools down every tick
        weaponHeat0 -= 0.2
        ' All five heat values cool by 0.2 per tick and stop at 0; a heat of 1.0 is gone after 5
        ' ticks.
        weaponHeat1 -= 0.2
        weaponHeat2 -= 0.2
        weaponHeat3 -= 0.2
        weaponHeat4 -= 0.2
        If weaponHeat0 < 0 Then
            weaponHeat0 = 0
        End If

        If weaponHeat1 < 0 Then
            weaponHeat1 = 0
        End If

        If weaponHeat2 < 0 Then
            weaponHeat2 = 0
        End If

        If weaponHeat3 < 0 Then
            weaponHeat3 = 0
        End If

        If weaponHeat4 < 0 Then
            weaponHeat4 = 0
        End If

        ' myRealSpeed uses the vehicle speed while flying and the character velocity length
        ' otherwise.
        If flying Then
            myRealSpeed = myFlyHabs.Speed
        Else
            myRealSpeed = Player.Character.Velocity.DistanceTo(Vector3.Zero)
        End If

        'a player without health that is still alive is killed
        If Player.Character.Health <= 0 AndAlso Player.Character.isAlive Then
            ' A character with no health that the game still shows as alive is killed, so the
            ' death check above sees the death on the next tick.
            Player.Character.Die()
        End If

        ' controlKeyCheck() runs last, after all the state above is set for this tick.
        controlKeyCheck()

    End Sub


End Class
