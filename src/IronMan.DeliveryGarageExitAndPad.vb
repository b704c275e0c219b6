' Per-tick helpers for the IronMan script: a helicopter armor-delivery state machine, moving a
' stored garage car to the exit, hiding head and hair components while the mask is worn, and
' reading controller D-pad input with a short debounce. armorDeliveryTick moves
' ArmorDeliveryStatus from 1 (inbound) to 2 (leaving) and back to 0, clearing through
' resetHeliDelivery. checkGarageExit reads the towerGarage arrays and writes the freed slot back
' to Settings so it persists. controlKeyCheck fills the bDPad flags and then passes control to
' fakeKeydown.
Imports GTA
Imports System.Math
Imports GTA.Native

Partial Public Class IronMan
    Inherits Script

    'global car related
    'Garage


    'global vars

    '---ARMOR RELATED STUFF---

    ' Global Function to drop the Heli
    Private Sub armorDeliveryTick()
        If bUseArmorDelivery = False Then Return
        If checkHeliDeliveryExists(False) = False Then Return

        ' Status 1 means the heli is inbound with the case; within 10 units horizontally of the
        ' player it detaches the case, flies toward a random point around a spot 300 units above,
        ' and both heli and pilot are released.
        If ArmorDeliveryStatus = 1 Then
            If heliDelivery.Position.DistanceTo2D(Player.Character.Position) < 10.0F Then
                ArmorDeliveryStatus = 2
                armorCase.Detach()
                pilotDelivery.Task.DriveTo((heliDelivery.Position + (Vector3.WorldUp * 300)).Around(300), 80.0F, True)
                heliDelivery.NoLongerNeeded()
                pilotDelivery.NoLongerNeeded()
                Return
            Else
                ' Held at full health with the engine running while inbound, so the delivery
                ' cannot be destroyed or stall before the drop.
                heliDelivery.Health = 1000
                heliDelivery.EngineRunning = True
                heliDelivery.PetrolTankHealth = 1000
                ' Skipping with Enter is accepted only once DeliveryTime passes 200; the counter
                ' stops growing after that.
                If DeliveryTime > 200 Then
                    If Game.isKeyPressed(Windows.Forms.Keys.Enter) Then
                        switchArmor()
                        resetHeliDelivery()
                        ArmorDeliveryStatus = 0
                    End If
                Else
                    DeliveryTime += intervalFix()
                End If
                msg("Press enter to skip delivery...", 100)
            End If
        ElseIf ArmorDeliveryStatus = 2 Then
            ' Status 2 clears the heli once it is beyond 220 units, or beyond 100 units while off
            ' screen.
            If heliDelivery.Position.DistanceTo(Player.Character.Position) > 220 Then
                ArmorDeliveryStatus = 0
                resetHeliDelivery()
            ElseIf heliDelivery.Position.DistanceTo(Player.Character.Position) > 100 AndAlso (heliDelivery.isOnScreen = False) Then
                ArmorDeliveryStatus = 0
                resetHeliDelivery()
            End If
            If armorCase.isAttachedSomewhere = False Then
                msg("Press enter to skip delivery...", 100)
            End If
        End If
        ' Runs in either status: walking within 2 units of a detached case equips the armor and
        ' ends the delivery.
        If Exists(armorCase) Then
            If armorCase.isAttachedSomewhere = False Then
                If Player.Character.Position.DistanceTo(armorCase.Position) < 2.0 Then
                    switchArmor()
                    resetHeliDelivery()
                    ArmorDeliveryStatus = 0
                    Return
                End If
            End If
        End If
    End Sub

    Private Sub checkGarageExit()
        If Exists(Player.Character.CurrentVehicle) = False Then Return
        If Player.Character.isSittingInVehicle() = False Then Return

        Dim i As Int16
        For i = 0 To 5
            ' A slot matches if its saved position is within 1 unit of the player's car or it
            ' holds that exact car.
            If (towerGarage_Car_pos(i).DistanceTo(Player.Character.CurrentVehicle.Position) < 1) OrElse _
            (towerGarage_Car(i) = Player.Character.CurrentVehicle) Then

                'remove player control
                Player.CanControlCharacter = False

                'fade Screen
                Game.FadeScreenOut(1, True)
                ' Pause with the screen dark so the car move is not seen.
                Wait(1000)
                Try
                    Dim SpawnPos As Vector3 = towerGarage_car_exit_pos

                    'Move every car near the exit out of the way
                    Dim vehicleList As Vehicle()
                    Dim r As Vehicle

                    vehicleList = World.GetVehicles(SpawnPos, 5)
                    For Each r In vehicleList
                        If Exists(r) Then
                            ' Pushes each car within 5 units of the exit 5 units along its own
                            ' facing, snapped to the street, to clear the spawn spot.
                            r.Position = World.GetNextPositionOnStreet(r.Position + (r.Direction * 5))
                        End If
                    Next

                    'Spawn the car
                    If Exists(towerGarage_Car(i)) = False Then
                        ' If the slot's stored car no longer exists, the car the player is sitting
                        ' in is used instead.
                        towerGarage_Car(i) = Player.Character.CurrentVehicle
                    End If
                    towerGarage_Car(i).Position = SpawnPos
                    towerGarage_Car(i).Heading = towerGarage_car_exit_heading
                    ' The tower car's new position and heading are saved under the tower section.
                    If towerGarage_Car(i) = towerCar Then
                        Settings.SetValue("towerCarPos_x", "tower", towerGarage_Car(i).Position.X)
                        Settings.SetValue("towerCarPos_y", "tower", towerGarage_Car(i).Position.Y)
                        Settings.SetValue("towerCarPos_z", "tower", towerGarage_Car(i).Position.Z)
                        Settings.SetValue("towerCarHeading", "tower", towerGarage_Car(i).Heading)
                        Settings.Save()
                    End If
                    ' The slot is emptied and marked "none" in the tower_garage section; for
                    ' example, slot 3 writes key towerGarage_Car_model_3.
                    towerGarage_Car(i) = Nothing
                    towerGarage_Car_model(i) = "none"
                    Settings.SetValue("towerGarage_Car_model_" & i, "tower_garage", towerGarage_Car_model(i))
                    Settings.Save()
                    Wait(500)
                Catch
                    ' On any failure the player is pulled out of the vehicle; the fade-in and
                    ' control restore below still run.
                    msg("An error occurred.", 2000)
                    Player.Character.Task.ClearAll()
                    Player.Character.Task.LeaveVehicle()
                    Wait(500)
                End Try
                'fade Screen
                Game.FadeScreenIn(1, False)

                'give player control back
                Player.CanControlCharacter = True
                ' Only the first matching slot is handled per call.
                Exit For
            End If
        Next
    End Sub

    'Reset the armor every tick and set the hair cut style
    Private Sub checkHair()
        If bArmorON Then
            ' Component 0 is hidden when the mask is on and either removeHead is set or camMode is
            ' 1; component 7 follows the same rule with removeHair.
            Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 0, Not (playerArmor.bMaskEquipped AndAlso (playerArmor.removeHead OrElse camMode = 1)))
            Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 7, Not (playerArmor.bMaskEquipped AndAlso (playerArmor.removeHair OrElse camMode = 1)))
        Else
            ' Without armor both components are drawn, undoing any earlier hiding.
            Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 0, True)
            Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 7, True)
        End If
    End Sub

    'Keys enhancement for Joysticks just in case
    Private Sub controlKeyCheck()
        If XControl.usingController() = False Then Return
        ' Buttons are read only when a new controller packet has arrived and no debounce wait is
        ' pending.
        If Not lastPacketNumber = XControl.PacketNumber Then
            lastPacketNumber = XControl.PacketNumber
            If timeWaitCheckXKeys <= 0 Then
                bDPadDown = XControl.isButtonDown(XControl.BUTTON_DPAD_DOWN, 0)
                bDPadLeft = XControl.isButtonDown(XControl.BUTTON_DPAD_LEFT, 0)
                bDPadRight = XControl.isButtonDown(XControl.BUTTON_DPAD_RIGHT, 0)
                If bDPadDown OrElse bDPadLeft OrElse bDPadRight Then
                    ' Any D-pad press starts a 50-unit wait, counted down by intervalFix, before
                    ' the D-pad is read again.
                    timeWaitCheckXKeys = 50
                End If
                fakeKeydown(Windows.Forms.Keys.None)
            End If
        End If
        If timeWaitCheckXKeys > 0 Then
            timeWaitCheckXKeys -= intervalFix()
        End If
    End Sub

    Private Sub waitPlayerStops()
        Dim nowis As DateTime = Now()
        Wait(200)
        ' Returns once the player is motionless or the elapsed time's Seconds part reaches 2,
        ' after an initial 200 ms pause.
        Do While Player.Character.Velocity.Length > 0 AndAlso Now.Subtract(nowis).Seconds < 2
            Wait(100)
        Loop
    End Sub
End Class
