' Handles the tower garage, HUD texture loading and the in-game option menus for the script.
' Garage slots live in parallel arrays indexed 0 to 5: saveCarOnGarage fills the first free slot
' and writes it to the settings file, and createGarageCar rebuilds one slot's vehicle at its
' stored position and colors. Key presses enter through keyDown, which toggles the main menu and,
' while any of the three menu flags is set, passes the key to checkMenu. checkMenu then hands it
' to the armor list or armor options handler, or runs a main-menu entry itself. Menu entries flip
' toggles, cycle the HUD style through loadHUD and persist most choices with Settings.Save.
Imports GTA
Imports System.IO
Imports System.Windows.Forms

Partial Public Class IronMan
    Inherits Script

#Region "Taxi"
    ''' <summary>
    ''' When True, main menu entry 10 only closes the menu instead of teleporting the player to
    ''' towerRestorePoint.
    ''' </summary>
    Private bCreateSafeHouse As Boolean
    Private towerCarHeading As Double
    Private towerCar As Vehicle
    ''' <summary>
    ''' Destination of the teleport run by main menu entry 10.
    ''' </summary>
    Private towerRestorePoint As Vector3

    'Garage:
    Private towerGarage_Car_pos As Vector3()
    ''' <summary>
    ''' The garage arrays are parallel: index i of each describes slot i, and the loops below read
    ''' indices 0 to 5, so each array needs at least six elements.
    ''' </summary>
    Private towerGarage_Car_heading As Double()
    Private towerGarage_Car_color As ColorIndex()
    Private towerGarage_Car_colorf1 As ColorIndex()
    Private towerGarage_Car_colorf2 As ColorIndex()
    Private towerGarage_Car_colorspec As ColorIndex()
    ''' <summary>
    ''' An empty string or "none" marks a free slot; the save, capacity and creation code all test
    ''' for both values.
    ''' </summary>
    Private towerGarage_Car_model As String()
    Private towerGarage_Car As Vehicle()
#End Region

    ''' <summary>
    ''' Gate for both key handlers; until it is True, every key event is ignored.
    ''' </summary>
    Private bScriptOk As Boolean

    Private jarvis_congrats_1 As NAudioPlayer
    ''' <summary>
    ''' Cycled by main menu entry 7 in steps of 0.1; a value above 1.0 wraps back to 0.1, so 1.0
    ''' plus 0.1 gives 1.1 and becomes 0.1.
    ''' </summary>
    Private jarvisVolume As Double

    Private bUseCustomAnims As Boolean

    Private camAux As Camera
    ''' <summary>
    ''' Active flight animation set, pointed at the new or old set by setAnimSet according to
    ''' bUseCustomAnims.
    ''' </summary>
    Private animSetFlight As AnimationSet
    Private animSetFlight_Old As AnimationSet
    Private animSetFlight_New As AnimationSet

    ''' <summary>
    ''' Set from loadHUD's result, so a failed texture load turns HUD drawing off; it is cleared
    ''' while a new HUD style loads.
    ''' </summary>
    Private bDrawTextures As Boolean
    Private bFirstDraw As Boolean
    Private bArmorON As Boolean
    ''' <summary>
    ''' The three menu flags; checkMenu moves between them and keyDown routes keys to it while any
    ''' one is set.
    ''' </summary>
    Private bShowMenu As Boolean
    Private bShowArmorMenu As Boolean
    Private bShowArmorOptionsMenu As Boolean
    ''' <summary>
    ''' Position in the armor list, kept between 0 and TArmorList.Count - 1 by checkArmorIndex.
    ''' </summary>
    Private armorMenuIndex As Short
    ''' <summary>
    ''' Main menu cursor, wrapped into the range 0 to 10 by checkMenu.
    ''' </summary>
    Private menuIndex As Short

    ''' <summary>
    ''' HUD style number cycled 1, 2, 3, 4; style 4 loads only a crosshair texture.
    ''' </summary>
    Private HUDIndex As Double
    Private HUDName As String

    Private bPlayerFallingDamageProof As Boolean
    Private bNoFlightCollisionDetection As Boolean

    Private bUseArmorDelivery As Boolean
    Private heliDelivery As Vehicle
    Private pilotDelivery As Ped
    Private armorCase As GTA.Object
    ''' <summary>
    ''' Armor delivery state; checkArmorIndex starts a delivery only when this is 0 and sets it to
    ''' 1.
    ''' </summary>
    Private ArmorDeliveryStatus As Short
    Private heliDeliveryBlip As Blip
    ''' <summary>
    ''' Both timers are reset to 2000 and 0 when a delivery starts.
    ''' </summary>
    Private HeliDeliveryTimeCheckRoute As Double
    Private DeliveryTime As Double

    ''' <summary>
    ''' Key codes compared directly against e.Key in keyDown and keyUp.
    ''' </summary>
    Private hkShowMenu As Integer
    Private hkWeaponSelectMenu As Integer

    Private bNoWanted As Boolean
    Private bGodMode As Boolean

#Region "textures"
    Private texHUD As Texture
    Private texBar As Texture
    Private texCannon As Texture
    Private texDarts As Texture
    Private texRockets As Texture
    Private texHandRep As Texture
    Private texChestRep As Texture
    Private texWSelect As Texture
    Private texCrossHair As Texture
    Private texHudRing As Texture
    Private textureTarget As Texture
    Private textureTarget2 As Texture
    'HUD
    Private texHUDBottom As Texture
    Private texHUDLeft As Texture
    Private texHUDRight As Texture
    Private texHUDRight_FlightMode As Texture
    Private texHUDTop As Texture
    Private texHUDBottonIcon1 As Texture
    Private texHUDBottonIcon1_2 As Texture
    Private texHUDBottonIcon2 As Texture
    Private texHUDBottonIcon2_2 As Texture
    Private texHUDBottonIcon3 As Texture
    Private texHUDBottonIcon3_2 As Texture
    Private texHUDBottonIcon3_3 As Texture
    Private texHUDBottonIcon3_4 As Texture
    Private texHUDBottonIcon4 As Texture
    Private texHUDBottonIcon4_2 As Texture
    Private texHUDBottonIcon5 As Texture
    Private texHUDBottonIcon5_2 As Texture
    Private texHUDRIGHT_Damage As Texture
    Private texHUDLEFT_FlightMode As Texture
    Private texHUDLEFT_MissileAlarm As Texture
    Private texHUD_ThrusterBar As Texture
#End Region

    ''' <summary>
    ''' Tracked enemies with blips; switchNoWanted removes entries from it by ped type.
    ''' </summary>
    Private TEnemyBlipList As List(Of TEnemyBlip)

    Private TArmorList As List(Of TArmor)
    ''' <summary>
    ''' Shared, so every instance of the class reads and writes the same armor; setArmorComponentVar
    ''' applies it to the player.
    ''' </summary>
    Private Shared playerArmor As TArmor

    ''' <summary>
    ''' The temporary fields are reused by the add methods, but each call makes a new object, so
    ''' list entries are distinct.
    ''' </summary>
    Dim hospitalList As List(Of THospital)
    Dim tmpHospital As THospital
    Dim policeStationList As List(Of TPoliceStation)
    Dim tmpPoliceStation As TPoliceStation

    ''' <summary>
    ''' Builds a new hospital entry from the coordinates and heading and appends it to hospitalList.
    ''' </summary>
    Private Sub addHospital(ByVal id As Short, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal heading As Double)
        tmpHospital = New THospital
        tmpHospital.pos.X = x
        tmpHospital.pos.Y = y
        tmpHospital.pos.Z = z
        tmpHospital.heading = heading
        hospitalList.Add(tmpHospital)
    End Sub

    ''' <summary>
    ''' Builds a new police station entry from the coordinates and heading and appends it to
    ''' policeStationList.
    ''' </summary>
    Private Sub addPoliceStation(ByVal id As Short, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal heading As Double)
        tmpPoliceStation = New TPoliceStation
        tmpPoliceStation.pos.X = x
        tmpPoliceStation.pos.Y = y
        tmpPoliceStation.pos.Z = z
        tmpPoliceStation.heading = heading
        policeStationList.Add(tmpPoliceStation)
    End Sub

    ''' <summary>
    ''' Converts a stored color string to a ColorIndex: an empty string gives cDefault, otherwise
    ''' the text is parsed as an integer, so "12" gives color index 12 and non-numeric text throws
    ''' from Integer.Parse.
    ''' </summary>
    Private Function stringToCarColor(sColor As String, cDefault As ColorIndex) As ColorIndex
        If sColor = "" Then
            Return cDefault
        Else
            Return Integer.Parse(sColor)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the vehicle for one garage slot and returns it through veh; an empty slot does
    ''' nothing, and if creation fails veh is left unchanged and an error message is shown.
    ''' </summary>
    Private Sub createGarageCar(ByVal index As Short, ByRef veh As Vehicle)
        If towerGarage_Car_model(index) <> "" AndAlso towerGarage_Car_model(index) <> "none" Then
            Dim carAux As Vehicle = Nothing
            ' Vehicles within 2 units of the slot are either reused, when the model matches, or
            ' released and moved to a random point around the world origin so they don't block the
            ' slot.
            For Each v In World.GetVehicles(towerGarage_Car_pos(index), 2.0!)
                If Exists(v) Then
                    If v.Model.Hash = Helper.StringToModel(towerGarage_Car_model(index)).Hash Then
                        carAux = v
                        Exit For
                    Else
                        v.NoLongerNeeded()
                        v.Position = Vector3.Zero.Around(500.0!)
                    End If
                End If
            Next
            ' The model is requested before createCar is called with carAux, which may already
            ' hold the reused vehicle from the scan above.
            Native.Function.Call("request_model", towerGarage_Car_model(index))
            createCar(carAux, towerGarage_Car_model(index), bestCreationPos, Vector3.Zero)
            If Exists(carAux) Then
                carAux.isRequiredForMission = True
                ' Position is frozen while heading and position are assigned, then released so the
                ' car behaves normally afterwards.
                carAux.FreezePosition = True
                carAux.Heading = CType(towerGarage_Car_heading(index), Single)
                carAux.Position = towerGarage_Car_pos(index)
                carAux.FreezePosition = False
                ' The four stored colors are reapplied because a newly created vehicle does not
                ' carry them.
                carAux.Color = towerGarage_Car_color(index)
                carAux.FeatureColor1 = towerGarage_Car_colorf1(index)
                carAux.FeatureColor2 = towerGarage_Car_colorf2(index)
                carAux.SpecularColor = towerGarage_Car_colorspec(index)
                veh = carAux
            Else
                msg("IM IV: Error creating garage vehicles, reload the game.", 5000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the player is not in a vehicle, when the vehicle is a boat or helicopter,
    ''' when its Y dimension is 6.0 or more (a 6.2-long car is refused), or when all six slots are
    ''' taken.
    ''' </summary>
    Private Function canSaveCarOnTowerGarage()
        Dim v As Vehicle = Player.Character.CurrentVehicle
        If Exists(v) Then
            If v.Model.isBoat OrElse v.Model.isHelicopter OrElse v.Model.GetDimensions.Y >= 6.0! Then
                msg("You can't save this car on garage.", 2000)
                ' Each refusal blocks the script for two seconds so the message stays readable;
                ' the no-vehicle case returns at once without a message.
                Wait(2000)
                Return False
            Else
                Dim canSave As Boolean = False
                For i As Short = 0 To 5
                    If towerGarage_Car_model(i) = "" OrElse towerGarage_Car_model(i) = "none" Then
                        canSave = True
                        Exit For
                    End If
                Next
                If Not canSave Then
                    msg("The garage is full.", 2000)
                    Wait(2000)
                    Return False
                End If
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stores the player's current vehicle in the first free slot; it relies on
    ''' canSaveCarOnTowerGarage having confirmed a free slot, and without one nothing happens.
    ''' </summary>
    Private Sub saveCarOnGarage()
        Dim v As Vehicle = Player.Character.CurrentVehicle
        If Exists(v) Then
            For i As Short = 0 To 5
                If towerGarage_Car_model(i) = "" OrElse towerGarage_Car_model(i) = "none" Then
                    ' Player control is suspended while the car is moved into the slot and
                    ' restored before the player is made to leave it.
                    Player.CanControlCharacter = False
                    towerGarage_Car_model(i) = v.Model.ToString
                    towerGarage_Car_color(i) = v.Color
                    towerGarage_Car_colorf1(i) = v.FeatureColor1
                    towerGarage_Car_colorf2(i) = v.FeatureColor2
                    towerGarage_Car_colorspec(i) = v.SpecularColor
                    towerGarage_Car(i) = v

                    ' Settings keys end in the slot number, so slot 2 is stored as
                    ' "towerGarage_Car_model_2" and so on in the "tower_garage" section.
                    Settings.SetValue("towerGarage_Car_model_" & i, "tower_garage", towerGarage_Car_model(i))
                    Settings.SetValue("towerGarage_Car_color_" & i, "tower_garage", towerGarage_Car_color(i).ToString)
                    Settings.SetValue("towerGarage_Car_colorf1_" & i, "tower_garage", towerGarage_Car_colorf1(i).ToString)
                    Settings.SetValue("towerGarage_Car_colorf2_" & i, "tower_garage", towerGarage_Car_colorf2(i).ToString)
                    Settings.SetValue("towerGarage_Car_colorspec_" & i, "tower_garage", towerGarage_Car_colorspec(i).ToString)
                    Settings.Save()
                    ' Any vehicle already standing within 2 units of the slot is released and
                    ' moved away before the saved car is placed there.
                    For Each _veh In World.GetVehicles(towerGarage_Car_pos(i), 2.0!)
                        _veh.NoLongerNeeded()
                        _veh.Position = Vector3.Zero.Around(500.0!)
                    Next
                    v.Position = towerGarage_Car_pos(i)
                    v.Heading = CType(towerGarage_Car_heading(i), Single)
                    ' When the saved car is the tower car, its new position and heading are also
                    ' written to the "tower" section so both records agree.
                    If v = towerCar Then
                        Settings.SetValue("towerCarPos_x", "tower", v.Position.X)
                        Settings.SetValue("towerCarPos_y", "tower", v.Position.Y)
                        Settings.SetValue("towerCarPos_z", "tower", v.Position.Z)
                        Settings.SetValue("towerCarHeading", "tower", v.Heading)
                        Settings.Save()
                    End If
                    Player.CanControlCharacter = True
                    ' The player is still inside the vehicle here, so CurrentVehicle is the car
                    ' just stored.
                    Player.Character.CurrentVehicle.EngineRunning = False
                    Player.Character.Task.LeaveVehicle()
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads a string setting and writes sDefault first when it is missing, detected by the
    ''' sentinel "-666.666.666"; for example a missing key with default "5" returns "5". The default
    ''' is only set in memory here, since Settings.Save is not called.
    ''' </summary>
    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    ''' <summary>
    ''' Chooses the active flight animation set from the bUseCustomAnims toggle.
    ''' </summary>
    Private Sub setAnimSet()
        If bUseCustomAnims Then
            animSetFlight = animSetFlight_New
        Else
            animSetFlight = animSetFlight_Old
        End If
    End Sub

    ''' <summary>
    ''' Loads the HUD textures for the current HUDIndex and returns False if any file read or
    ''' texture creation throws. Textures assigned before the failure keep their new values and the
    ''' rest keep their old ones.
    ''' </summary>
    Private Function loadHUD()
        ' Style 4 loads only the crosshair from the shared folder and leaves every other texture
        ' as it was.
        If HUDIndex = 4 Then
            texCrossHair = New Texture(File.ReadAllBytes(".\scripts\Iron Man files\CrossHair.png"))
            Return True
        End If
        ' For HUDIndex 2 the folder becomes "Iron Man files\HUD 2", since a whole-number Double
        ' prints without decimals.
        Dim sHUDIndex = "Iron Man files\HUD " & HUDIndex.ToString
        Try
            texCannon = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\Bullets.png"))
            texDarts = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\darts.png"))
            texRockets = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\rockets.png"))
            texHandRep = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\rep_hand.png"))
            texChestRep = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\rep_chest.png"))
            texWSelect = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\wselect.png"))
            texHUD = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUD.png"))
            texBar = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\bar.png"))
            texCrossHair = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\CrossHair.png"))
            texHudRing = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDRING.png"))

            texHUDLeft = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDLeft.png"))
            ' Beyond the common set, style 1 adds the bottom bar; styles 2 and 3 add the
            ' flight-mode, missile and damage side panels and the bottom icons; only style 3 adds
            ' the right flight-mode panel and the thruster bar.
            If HUDIndex = 1 Then
                texHUDBottom = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDBottom.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDLEFT_FlightMode = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDLEFT FlightMode.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDLEFT_MissileAlarm = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDLEFT MissileAlarm.png"))
            End If
            texHUDRight = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDRight.png"))
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDRIGHT_Damage = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDRIGHT_Damage.png"))
            End If
            If HUDIndex = 3 Then
                texHUDRight_FlightMode = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDRIGHT_flight_mode.png"))
            End If
            If HUDIndex = 3 Then
                texHUD_ThrusterBar = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\Thruster Bar.png"))
            End If
            texHUDTop = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HUDTop.png"))
            ' The two target textures come from the shared folder, whatever the style.
            textureTarget = New Texture(File.ReadAllBytes(".\scripts\Iron Man files\TargetHUD_step_1.png"))
            textureTarget2 = New Texture(File.ReadAllBytes(".\scripts\Iron Man files\TargetHUD_step_2.png"))

            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon1 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI1.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon1_2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI12.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI2.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon2_2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI22.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon3 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI3.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon3_2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI32.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon3_3 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI33.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon3_4 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI34.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon4 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI4.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon4_2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI42.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon5 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI5.png"))
            End If
            If HUDIndex = 2 OrElse HUDIndex = 3 Then
                texHUDBottonIcon5_2 = New Texture(File.ReadAllBytes(".\scripts\" & sHUDIndex & "\HBI52.png"))
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps HUDIndex 1 to 3 to a display name; 4 or any other value gives "None".
    ''' </summary>
    Private Sub switchHUDname()
        If HUDIndex = 1 Then
            HUDName = "v1.0"
        ElseIf HUDIndex = 2 Then
            HUDName = "v2.0"
        ElseIf HUDIndex = 3 Then
            HUDName = "v3.0"
        Else
            HUDName = "None"
        End If
    End Sub

    ''' <summary>
    ''' Detaches camAux and reattaches it to the player at a relative offset of -1, -2, 0.5.
    ''' </summary>
    Private Sub resetCamCfg()
        Native.Function.Call("UNATTACH_CAM", camAux)
        Native.Function.Call("ATTACH_CAM_TO_PED", camAux, Player.Character)
        Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, -1.0, -2.0, 0.5)
        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
        Native.Function.Call("SET_CAM_PROPAGATE", camAux, True)
    End Sub

    ''' <summary>
    ''' Creates a ped of the named model, or of a model the game chooses when the name is empty,
    ''' waits timeOut milliseconds and reports whether it exists; returnPed is assigned even when
    ''' that is False.
    ''' </summary>
    Private Function createPed(ByVal sModelName As String, ByVal position As Vector3, ByRef returnPed As Ped, ByVal timeOut As Short) As Boolean
        If sModelName <> "" Then
            returnPed = GTA.World.CreatePed(sModelName, position)
        Else
            returnPed = GTA.World.CreatePed(position)
        End If
        Wait(timeOut)
        Return Exists(returnPed)
    End Function

    Public Shared Sub msg(ByVal sMsg As String, ByVal time As Integer)
        DisplayMessage.Display(sMsg, time)
    End Sub

    ''' <summary>
    ''' Prints the literal text straight away through the native call for time milliseconds.
    ''' </summary>
    Public Shared Sub msgEx(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

    ''' <summary>
    ''' Applies the armor's variations to components 0 to 9; without a mask equipped, the single
    ''' component mask_component_var_id takes mask_component_var_value instead of its usual entry.
    ''' </summary>
    Private Sub setArmorComponentVar()
        If playerArmor.bMaskEquipped Then
            For i As Short = 0 To 9
                Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, i, CType(playerArmor.component_Var(i), Integer), 0)
            Next
        Else
            For i As Short = 0 To 9
                If playerArmor.mask_component_var_id = i Then
                    Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, i, playerArmor.mask_component_var_value, 0)
                Else
                    Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, i, playerArmor.component_Var(i), 0)
                End If
            Next
        End If
    End Sub

    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bScriptOk Then Exit Sub
        ' The menu key is handled first, so if showMenu sets a menu flag the same press also
        ' reaches checkMenu; fakeKeydown then receives every key.
        If e.Key = hkShowMenu Then
            showMenu()
        End If
        If bShowMenu OrElse bShowArmorMenu OrElse bShowArmorOptionsMenu Then
            checkMenu(e.Key)
        End If
        fakeKeydown(e.Key)
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bScriptOk Then Exit Sub
        ' Releasing the weapon-select key restores player control.
        If e.Key = hkWeaponSelectMenu Then
            resetPlayerControl()
        End If
    End Sub

    ''' <summary>
    ''' Toggles god mode. Turning it on makes the player proof to all five damage kinds; turning it
    ''' off keeps the second and fifth proofs and sets the fourth from the collision and
    ''' falling-damage options. Messages are suppressed while the main menu is open.
    ''' </summary>
    Private Sub switchGodMode()
        bGodMode = Not bGodMode
        If bGodMode Then
            Player.Character.MakeProofTo(True, True, True, True, True)
            If Not bShowMenu Then
                msg("Invincible Iron Man...", 2000)
            End If
        Else
            Player.Character.MakeProofTo(False, True, False, If(bNoFlightCollisionDetection OrElse bPlayerFallingDamageProof, 1, 0), True)
            If Not bShowMenu Then
                msg("Normal Iron Man...", 2000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles never-wanted mode. Switching it on clears the wanted level at once and drops tracked
    ''' enemies of ped type 2 together with their blips; switching it off only shows a message.
    ''' </summary>
    Private Sub switchNoWanted()
        bNoWanted = Not bNoWanted
        If bNoWanted Then
            Player.WantedLevel = 0
            Native.Function.Call("SET_MAX_WANTED_LEVEL", 6)
            Native.Function.Call("ALTER_WANTED_LEVEL", Player, 0)
            Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
            ' The loop runs backwards so RemoveAt does not shift entries that have not been
            ' checked yet.
            For i As Short = TEnemyBlipList.Count - 1 To 0 Step -1
                If Exists(TEnemyBlipList(i).p) AndAlso TEnemyBlipList(i).p.PedType = CType(2, PedType) Then
                    If Exists(TEnemyBlipList(i).blip) Then
                        TEnemyBlipList(i).blip.Delete()
                    End If
                    TEnemyBlipList(i).p.NoLongerNeeded()
                    TEnemyBlipList.RemoveAt(i)
                End If
            Next
            If Not bShowMenu Then
                msg("Never Wanted mode ON...", 2000)
            End If
        Else
            If Not bShowMenu Then
                msg("Never Wanted mode OFF...", 2000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Back steps from either submenu to the main menu, or closes the main menu; the key is then
    ''' handled by whichever menu is now active.
    ''' </summary>
    Private Sub checkMenu(ByVal key As Keys)
        If key = Keys.Back Then
            If bShowArmorOptionsMenu Then
                bShowArmorOptionsMenu = False
                bShowMenu = True
            ElseIf bShowArmorMenu Then
                bShowArmorMenu = False
                bShowMenu = True
            Else
                bShowMenu = False
            End If
        End If
        If bShowArmorOptionsMenu Then
            checkArmorOptionMenu(key)
        ElseIf bShowArmorMenu Then
            checkArmorIndex(key)
        Else
            ' Up from entry 0 gives -1, which wraps to 10; Down from 10 gives 11, which wraps to
            ' 0.
            If key = Keys.Up Then
                menuIndex -= 1
            End If
            If key = Keys.Down Then
                menuIndex += 1
            End If
            If menuIndex > 10 Then
                menuIndex = 0
            End If
            If menuIndex < 0 Then
                menuIndex = 10
            End If
            If key = Keys.Enter Then
                ' Entry 9 toggles custom animations, saves the choice and applies it at once,
                ' returning before the other entries are checked.
                If menuIndex = 9 Then
                    bUseCustomAnims = Not bUseCustomAnims
                    If bUseCustomAnims Then
                        msg("Use custom animations...", 2000)
                        Settings.SetValue("bUseCustomAnims", "general", 1)
                    Else
                        msg("Use old animations...", 2000)
                        Settings.SetValue("bUseCustomAnims", "general", 0)
                    End If
                    Settings.Save()
                    setAnimSet()
                    Exit Sub
                End If
                ' Entry 8 needs an equipped armor; without one the menu stays open and nothing
                ' else runs.
                If menuIndex = 8 AndAlso Not bArmorON Then
                    msg("You need to equip an armor first", 3000)
                    Exit Sub
                End If
                If menuIndex = 0 Then
                    bShowArmorMenu = True
                    bShowMenu = False
                ElseIf menuIndex = 1 Then
                    switchGodMode()
                ElseIf menuIndex = 2 Then
                    switchNoWanted()
                ElseIf menuIndex = 3 Then
                    createNewTSuperGuy(Nothing, True, True)
                ElseIf menuIndex = 4 Then
                    createNewTSuperGuy(Nothing, False, True)
                ElseIf menuIndex = 5 Then
                    ' Drawing is turned off while the textures reload and resumes only if loadHUD
                    ' succeeds; the index runs 1, 2, 3, 4, then back to 1.
                    bDrawTextures = False
                    HUDIndex += 1
                    If HUDIndex > 4 Then
                        HUDIndex = 1
                    End If
                    bDrawTextures = loadHUD()
                    bFirstDraw = bDrawTextures
                    switchHUDname()
                    Settings.SetValue("HUDIndex", "general", HUDIndex.ToString)
                    Settings.Save()
                ElseIf menuIndex = 6 Then
                    bNoFlightCollisionDetection = Not bNoFlightCollisionDetection
                    If bNoFlightCollisionDetection Then
                        Settings.SetValue("bNoFlightCollisionDetection", "general", "1")
                    Else
                        Settings.SetValue("bNoFlightCollisionDetection", "general", "0")
                    End If
                    Settings.Save()
                ElseIf menuIndex = 7 Then
                    jarvisVolume += 0.1
                    If jarvisVolume > 1.0 Then
                        jarvisVolume = 0.1
                    End If
                    Settings.SetValue("jarvisVolume", "general", jarvisVolume.ToString)
                    Settings.Save()
                    ' The new volume is applied and a sample line is played so the change can be
                    ' heard.
                    setJarvisVolume()
                    jarvis_congrats_1.play(True)
                ElseIf menuIndex = 8 Then
                    bShowArmorOptionsMenu = True
                    bShowMenu = False
                ElseIf Not bCreateSafeHouse AndAlso menuIndex = 10 Then
                    Player.Character.Position = towerRestorePoint
                    bShowMenu = False
                Else
                    bShowMenu = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves through the armor list with wrap-around; with three armors, Down from index 2 gives 3,
    ''' which wraps to 0.
    ''' </summary>
    Private Sub checkArmorIndex(ByVal key As Keys)
        If key = Keys.Up Then
            armorMenuIndex -= 1
        End If
        If key = Keys.Down Then
            armorMenuIndex += 1
        End If
        If armorMenuIndex >= TArmorList.Count Then
            armorMenuIndex = 0
        End If
        If armorMenuIndex < 0 Then
            armorMenuIndex = TArmorList.Count - 1
        End If

        If key = Keys.Enter Then
            bShowArmorMenu = False
            ' With delivery off, or when the last armor in the list is picked, the armor is
            ' switched at once and any delivery is reset.
            If Not bUseArmorDelivery OrElse armorMenuIndex = TArmorList.Count - 1 Then
                resetHeliDelivery()
                switchArmor()
            Else
                If ArmorDeliveryStatus = 0 Then
                    If Not checkHeliDeliveryExists(True) Then
                        msg("Error creating objects...", 5000)
                        Exit Sub
                    End If
                    ' The screen is faded out during setup and faded back after the Try block, so
                    ' it also returns when setup throws.
                    SomeNativeCalls.fadeScreenToBlack(500)
                    Try
                        ArmorDeliveryStatus = 1
                        Native.Function.Call("SET_CAR_COLLISION", heliDelivery, True)
                        heliDelivery.FreezePosition = True
                        heliDelivery.Visible = True
                        ' The helicopter is placed 50 units above ground near a random point
                        ' within 200 units of the player, held still for two seconds with its
                        ' engine on, then released with a small upward push.
                        heliDelivery.Position = World.GetGroundPosition(Player.Character.Position.Around(200.0!), GroundType.Closest) + Vector3.WorldUp * 50
                        heliDelivery.EngineRunning = True
                        SomeNativeCalls.waitEx(2000)
                        heliDelivery.FreezePosition = False
                        heliDelivery.ApplyForce(Vector3.WorldUp * 2)

                        heliDelivery.isRequiredForMission = True
                        pilotDelivery.isRequiredForMission = True
                        pilotDelivery.Task.ClearAll()
                        pilotDelivery.Task.AlwaysKeepTask = True
                        ' The pilot is sent to a point 150 units above where the player stands
                        ' now, keeping the task until it is cleared.
                        pilotDelivery.Task.DriveTo(Player.Character.Position + Vector3.WorldUp * 150, 50, True)

                        ' The blip marks the armor case, not the helicopter.
                        heliDeliveryBlip = armorCase.AttachBlip
                        heliDeliveryBlip.Color = CType(8, BlipColor)
                        HeliDeliveryTimeCheckRoute = 2000
                        DeliveryTime = 0
                        SomeNativeCalls.waitEx(1000)
                    Catch
                        msg("Error starting armor delivery.", 5000)
                    End Try
                    SomeNativeCalls.fadeScreenBackToNormal(500)
                End If
            End If
        End If
    End Sub

End Class
