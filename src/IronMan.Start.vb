Imports GTA
Imports GTA.Native
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Media
Imports System.Windows.Forms

Partial Public Class IronMan
    Inherits Script

    ''' <summary>
    ''' The host constructs the script once. Every setting is read through settingsGetString, which
    ''' writes the default of a missing key, and the file is saved at the end, so it always holds
    ''' every key. The part that needs the game world waits for loadAux.
    ''' </summary>
    Public Sub New()
        ' The tick period is set before anything else, and the Tick handler that uses it is
        ' attached only at the end of the constructor.
        Interval = myInterval

        ' Numbers are converted straight from the stored text with the current culture. A value
        ' that does not parse throws here, so the constructor stops and bScriptOk at the end is
        ' never set.
        HUDIndex = CDbl(settingsGetString("HUDIndex", "general", "1"))
        jarvisVolume = CDbl(settingsGetString("jarvisVolume", "general", "0.5"))
        ' Only the exact text "1" turns a flag on. Any other value, such as "true" or "yes", reads
        ' as False.
        bUseCustomAnims = settingsGetString("bUseCustomAnims", "general", "1") = "1"
        bNoFlightCollisionDetection = settingsGetString("bNoFlightCollisionDetection", "general", "0") = "1"
        bUseArmorDelivery = settingsGetString("bUseArmorDelivery", "general", "0") = "1"
        bCreateSafeHouse = settingsGetString("bCreateSafeHouse", "general", "0") = "1"
        ' These three counts are Short, so a stored value above 32767 overflows and throws instead
        ' of being clamped.
        maxAlly = CShort(settingsGetString("maxAlly", "general", "3"))
        maxEnemy = CShort(settingsGetString("maxEnemy", "general", "3"))
        maxEnemyHeli = CShort(settingsGetString("maxEnemyHeli", "general", "2"))
        speedSlow = CDbl(settingsGetString("speedSlow", "general", "10"))
        speedFast = CDbl(settingsGetString("speedFast", "general", "100"))
        bUseCustomRes = settingsGetString("bUseCustomRes", "general", "0") = "1"
        ' The custom size is read every time, but it only affects the scale factors when
        ' bUseCustomRes is on.
        custom_width = CShort(settingsGetString("custom_width", "general", "1680"))
        custom_height = CShort(settingsGetString("custom_height", "general", "1050"))
        heliDeliveryModel = settingsGetString("heliDeliveryModel", "general", "maverick")
        pilotDeliveryModel = settingsGetString("pilotDeliveryModel", "general", "m_y_pilot")
        armorCaseModel = settingsGetString("armorCaseModel", "general", "cj_case_1")

        ' Each hotkey is stored as an Integer key code. The file holds the key's name, so the
        ' default Keys.F9 is written as "F9".
        hkShowMenu = settingsGetKey("hkShowMenu", Keys.F9)
        hkWeaponSelectMenu = settingsGetKey("hkWeaponSelectMenu", Keys.Q)
        hkSwitchGun = settingsGetKey("hkSwitchGun", Keys.X)
        hkCannon = settingsGetKey("hkCannon", Keys.D1)
        hkDarts = settingsGetKey("hkDarts", Keys.D2)
        hkRockets = settingsGetKey("hkRockets", Keys.D3)
        hkHandRep = settingsGetKey("hkHandRep", Keys.D4)
        hkChestRep = settingsGetKey("hkChestRep", Keys.D5)
        hkKick = settingsGetKey("hkKick", Keys.K)
        hkPunch = settingsGetKey("hkPunch", Keys.J)
        hkSpawnAlly = settingsGetKey("hkSpawnAlly", Keys.F11)
        hkSpawnEnemy = settingsGetKey("hkSpawnEnemy", Keys.F12)
        hkSwitchCam = settingsGetKey("hkSwitchCam", Keys.V)
        hkUnlockFlightCam = settingsGetKey("hkUnlockFlightCam", Keys.U)
        hkShoot = settingsGetKey("hkShoot", Keys.NumPad0)
        hkNoWantedLevel = settingsGetKey("hkNoWantedLevel", Keys.F6)
        hkGodMode = settingsGetKey("hkGodMode", Keys.F7)
        hkGrab = settingsGetKey("hkGrab", Keys.B)
        hkToggleMask = settingsGetKey("hkToggleMask", Keys.M)
        hkEquipLastArmor = settingsGetKey("hkEquipLastArmor", Keys.L)

        ' The tower stands around x 0 to 50, y 45 to 75: the lobby and the garage at z 222, the armor
        ' floor at z 232, the street doors at ground level.
        towerEntrance = settingsGetVector("towerEntrance", New Vector3(60, 40, 1))
        towerExit = settingsGetVector("towerExit", New Vector3(24, 56, 222))
        towerGoToNextFloor = settingsGetVector("towerGoToNextFloor", New Vector3(30, 62, 222))
        towerGoToArmorFloor = settingsGetVector("towerGoToArmorFloor", New Vector3(14, 66, 232))
        towerArmorSelectorPos = settingsGetVector("towerArmorSelectorPos", New Vector3(12, 60, 232))
        towerCamSelectorPosAux = settingsGetVector("towerCamSelectorPosAux", New Vector3(12, 60, 233.5))
        towerUnequipArmorPos = settingsGetVector("towerUnequipArmorPos", New Vector3(16, 56, 232))
        towerSaveGamePos = settingsGetVector("towerSaveGamePos", New Vector3(34, 52, 222))
        towerRestorePoint = settingsGetVector("towerRestorePoint", New Vector3(34, 54, 222))
        towerGarage_Initial_pos = settingsGetVector("towerGarage_Initial_pos", New Vector3(42, 56, 222))
        ' Headings are single keys in section "tower", read directly, unlike positions, which are
        ' split into three keys.
        towerGarage_Initial_heading = CDbl(settingsGetString("towerGarage_Initial_heading", "tower", "180"))
        towerGarage_exit = settingsGetVector("towerGarage_exit", New Vector3(44, 50, 222))
        towerGarage_entrance = settingsGetVector("towerGarage_entrance", New Vector3(70, 56, 1))
        towerGarage_car_exit_pos = settingsGetVector("towerGarage_car_exit_pos", New Vector3(78, 56, 0.5))
        towerGarage_car_exit_heading = CDbl(settingsGetString("towerGarage_car_exit_heading", "tower", "270"))
        towerDoorGotoNextFloor_pos = settingsGetVector("towerDoorGotoNextFloor_pos", New Vector3(30, 63.5, 222))
        towerDoorGotoNextFloor_heading = CDbl(settingsGetString("towerDoorGotoNextFloor_heading", "tower", "0"))
        towerDoorEnterTower_pos = settingsGetVector("towerDoorEnterTower_pos", New Vector3(61, 41.5, 0))
        towerDoorEnterTower_heading = CDbl(settingsGetString("towerDoorEnterTower_heading", "tower", "90"))
        towerDoorEnterTower2_pos = settingsGetVector("towerDoorEnterTower2_pos", New Vector3(61, 38.5, 0))
        towerDoorEnterTower2_heading = CDbl(settingsGetString("towerDoorEnterTower2_heading", "tower", "90"))
        towerDoorGarage_pos = settingsGetVector("towerDoorGarage_pos", New Vector3(71, 56, 0))
        towerDoorGarage_heading = CDbl(settingsGetString("towerDoorGarage_heading", "tower", "90"))
        towerCarPos = settingsGetVector("towerCarPos", New Vector3(66, 30, 0))
        towerCarHeading = CDbl(settingsGetString("towerCarHeading", "tower", "90"))
        towerCar_Model = settingsGetString("towerCar_Model", "tower", "supergt")
        towerHeliPos = settingsGetVector("towerHeliPos", New Vector3(25, 65, 250))
        towerHeliHeading = CDbl(settingsGetString("towerHeliHeading", "tower", "0"))
        towerHelicopter_Model = settingsGetString("towerHelicopter_Model", "tower", "maverick")

        ' The six garage slots stand in a row along the garage's west wall; only what is parked in
        ' them is saved, in "tower_garage".
        ReDim towerGarage_Car(5), towerGarage_Car_pos(5), towerGarage_Car_heading(5), towerGarage_Car_model(5)
        ReDim towerGarage_Car_color(5), towerGarage_Car_colorf1(5), towerGarage_Car_colorf2(5), towerGarage_Car_colorspec(5)
        For i As Short = 0 To 5
            ' Slot positions and headings come from code and not from the file. Slot i is at y =
            ' 47 + 3.5 * i, so slot 0 is at 47, slot 5 at 64.5, and x 38 and z 222 are fixed.
            towerGarage_Car_pos(i) = New Vector3(38, 47 + 3.5F * i, 222)
            towerGarage_Car_heading(i) = 270
            ' A slot that has never been saved reads "none".
            towerGarage_Car_model(i) = settingsGetString("towerGarage_Car_model_" & i, "tower_garage", "none")
            ' Colours are stored as text and turned into a ColorIndex by stringToCarColor, which
            ' also receives Black as its second argument.
            towerGarage_Car_color(i) = stringToCarColor(settingsGetString("towerGarage_Car_color_" & i, "tower_garage", ""), ColorIndex.Black)
            towerGarage_Car_colorf1(i) = stringToCarColor(settingsGetString("towerGarage_Car_colorf1_" & i, "tower_garage", ""), ColorIndex.Black)
            towerGarage_Car_colorf2(i) = stringToCarColor(settingsGetString("towerGarage_Car_colorf2_" & i, "tower_garage", ""), ColorIndex.Black)
            towerGarage_Car_colorspec(i) = stringToCarColor(settingsGetString("towerGarage_Car_colorspec_" & i, "tower_garage", ""), ColorIndex.Black)
        Next
        ' The flag is raised only after all six slots are filled, so anything reading it finds the
        ' slot arrays complete.
        bCreateTowerGarageCars = True
        ' Saving here, before the HUD, sound and armour loading, keeps the newly written keys on
        ' disk even if a later step throws.
        Settings.Save()

        ' Both factors scale from a 1680 x 1050 base. With 1920 x 1080, width_Coef = 1920 / 1680 ≈
        ' 1.143 and height_Coef = 1080 / 1050 ≈ 1.029; the default custom size gives 1 for both.
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        Else
            width_Coef = myNatives.getWidthCoef()
            height_Coef = myNatives.getHeightCoef()
        End If

        ' Both lists are created before the six add calls below register three hospitals and three
        ' police stations with fixed numbers.
        hospitalList = New List(Of THospital)
        policeStationList = New List(Of TPoliceStation)
        addHospital(0, -420, 310, 5, 90)
        addHospital(1, 1210, -480, 8, 180)
        addHospital(2, 230, 1520, 6, 0)
        addPoliceStation(0, 120, -310, 5, 270)
        addPoliceStation(1, -790, 880, 6, 0)
        addPoliceStation(2, 930, 700, 4, 90)

        ' Every list and helper is created before the handlers are attached at the end, so the
        ' first tick finds them allocated.
        TEnemyBlipList = New List(Of TEnemyBlip)
        DartsList = New List(Of TDarts)
        LaunchedDartsList = New List(Of TDarts)
        TSuperGuyList = New List(Of TSuperGuy)
        TSuperGuyExplodeList = New List(Of TSuperGuy)
        freeRocketList = New List(Of GTA.Object)
        TGameSoundsList = New List(Of TGameSounds)
        meleeAffectedList = New List(Of meleeAffected)
        meleeAffectedFront = New meleeAffected
        towerLights = New List(Of TTowerLights)
        protectedObjects = New List(Of GTA.Object)
        lampPoles = New List(Of GTA.Object)
        liftedCarPedTargets = New List(Of Ped)
        liftedCarVehTargets = New List(Of Vehicle)
        pedTargets = New PedCollection
        ' A bound of 44 gives 45 entries, indices 0 to 44.
        ReDim gunsBack(44)
        OH = New ObjectsHandler
        XControl = New XControls
        clothesBack = New ClothesBackup

        camAux = New Camera
        towerCamera = New Camera
        ' The selector light sits at the armour selector, the repulsor light starts at the origin,
        ' and the unequip light is raised one unit above its spot.
        towerLight_SelectorAux = New Light(Color.White, 3, 20, towerArmorSelectorPos)
        repulsorLight = New Light(Color.White, 10, 50, Vector3.Zero)
        towerUnequipArmorLight = New Light(Color.Red, 3, 10, towerUnequipArmorPos + Vector3.WorldUp)
        targetFont = New GTA.Font(20)

        ' bFirstDraw starts equal to whatever loadHUD reported, and switchHUDname runs only after
        ' the HUD has loaded.
        bDrawTextures = loadHUD()
        bFirstDraw = bDrawTextures
        switchHUDname()
        texNumbers = New List(Of TTexNumber)
        ' Digit textures are added in order, so the list index equals the digit: entry 7 is 7.png.
        For i As Integer = 0 To 9
            texNumbers.Add(New TTexNumber(".\scripts\Iron Man files\Numbers\" & i & ".png"))
        Next
        ' If the heart image is missing or fails to load, the error is swallowed and
        ' texHUDHeartIndicator stays unset.
        Try
            texHUDHeartIndicator = New Texture(File.ReadAllBytes(".\scripts\Iron Man files\HeartIndicator.png"))
        Catch
        End Try

        ' The effect sounds are optional: without them bSoundOK stays False and nothing plays them.
        Try
            ' Constructing a SoundPlayer does not read the file; Load does, and it throws on a
            ' missing file. One failure marks all four sounds unusable, even those that loaded
            ' before it.
            sndBeep = New SoundPlayer(".\scripts\Iron Man files\Sounds\beep.wav")
            sndTargetSet = New SoundPlayer(".\scripts\Iron Man files\Sounds\target.wav")
            sndRepulsorStart = New SoundPlayer(".\scripts\Iron Man files\Sounds\repulsor_start.wav")
            sndRepulsorBlast = New SoundPlayer(".\scripts\Iron Man files\Sounds\repulsor_blast.wav")
            sndBeep.Load()
            sndTargetSet.Load()
            sndRepulsorStart.Load()
            sndRepulsorBlast.Load()
            bSoundOK = True
        Catch
            bSoundOK = False
        End Try
        ' The voices are not wrapped in Try, so whatever NAudioPlayer does on a missing file
        ' reaches the constructor.
        jarvis_congrats_1 = loadJarvis("congrats_1")
        jarvis_congrats_2 = loadJarvis("congrats_2")
        jarvis_congrats_3 = loadJarvis("congrats_3")
        jarvis_congrats_4 = loadJarvis("congrats_4")
        jarvis_enemy = loadJarvis("enemy")
        jarvis_warning = loadJarvis("warning")
        jarvis_warning_2 = loadJarvis("warning_2")
        jarvis_warning_3 = loadJarvis("warning_3")
        ' This must come after the eight loads, because setJarvisVolume calls setVolume on each of
        ' them.
        setJarvisVolume()

        ' Both flight sets are created before setAnimSet runs, so it can choose between them.
        animSetFlight_Old = New AnimationSet("parachute")
        animSetFlight_New = New AnimationSet("im_flight")
        setAnimSet()
        animSetPointArm = New AnimationSet("amb@dir_traffic")
        animSetPunchKick = New AnimationSet("melee_player_unarmed")
        ' The lift, loop and throw sets all name the same group; only the lift instance is
        ' preloaded in loadAux.
        animSetLiftCars_lift = New AnimationSet("im_lift_car")
        animSetLiftCars_loop = New AnimationSet("im_lift_car")
        animSetLiftCars_throw = New AnimationSet("im_lift_car")
        animLiftCar_Pick = "pick_up"
        animLiftCar_Loop = "hold_loop"
        animLiftCar_throw = "throw"
        animSetBaseball = New AnimationSet("melee_baseball")
        animBaseballHitLeft = "attack_left"
        animBaseballHitRight = "attack_right"
        animBaseballHitGround = "attack_ground"
        animSetThrow = New AnimationSet("throw_grenade")
        animThrowLong = "throw_long"

        ' The armour list is built before the armour selector menu is created.
        loadArmors()
        towerArmorMenu = New Menuz("A.I.M. - Armor selector")

        ' The player's model is captured here, before any armour is worn.
        playerModel = Player.Model
        ' -1 cannot be the index of any list row, so no armour entry counts as selected yet.
        lastArmorMenuIndex = -1
        indexCheckDartShoot = -1
        GameTimeScale = 1.0
        camYAttach = -2
        camZAttach = 0.5
        ptfxBootSize = 1
        ptfxLeftHandSize = 1
        ptfxRightHandSize = 1
        timeNotAimDown = Now

        ' The handlers are attached last, once every field they read has a value.
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        AddHandler ConsoleCommand, AddressOf console_CMD
        BindScriptCommand("mainMenuShow", AddressOf mainMenuShow)
        BindScriptCommand("switch_char", AddressOf switch_char)

        ' This is the delay that must pass before loadAux runs. bScriptOk is set last, so it is
        ' True only if every step above finished without throwing.
        timeWaitLoad = 500
        bScriptOk = True
    End Sub

    ''' <summary>
    ''' Runs once, when the load delay is over and the game world is up.
    ''' </summary>
    Private Sub loadAux()
        ' The objects are created first, then the seven animation sets are asked into memory.
        OH.createObjects()
        For Each animSet As AnimationSet In {animSetFlight_Old, animSetFlight_New, animSetPointArm, animSetPunchKick, animSetLiftCars_lift, animSetBaseball, animSetThrow}
            animSet.LoadToMemory()
        Next
        getGameSoundID(IDsndCannonRotate)
        ' The unequip checkpoint and its light follow bArmorON as it is at load time, so both show
        ' only while armour is worn.
        towerUnequipArmorCheckpoint = New Checkpoint(towerUnequipArmorPos, Color.Red, 1.0F)
        towerUnequipArmorCheckpoint.Visible = bArmorON
        towerUnequipArmorLight.Enabled = bArmorON
    End Sub

    ''' <summary>
    ''' A hotkey setting holds the name of a key, in section "hotkeys".
    ''' </summary>
    Private Function settingsGetKey(ByVal sOption As String, ByVal kDefault As Keys) As Integer
        ' Parsing ignores case, so "f9" also reads as F9. A numeric string is taken as a raw key
        ' code, and an unknown name throws.
        Return CInt([Enum].Parse(GetType(Keys), settingsGetString(sOption, "hotkeys", kDefault.ToString()), True))
    End Function

    ''' <summary>
    ''' A position setting is three keys of section "tower", the name with _x, _y and _z.
    ''' </summary>
    Private Function settingsGetVector(ByVal sOption As String, ByVal vDefault As Vector3) As Vector3
        ' Each default is written with ToString and read back with CSng, both in the current
        ' culture. towerExit, for example, uses the keys towerExit_x, towerExit_y and towerExit_z.
        Return New Vector3(CSng(settingsGetString(sOption & "_x", "tower", vDefault.X.ToString())),
                           CSng(settingsGetString(sOption & "_y", "tower", vDefault.Y.ToString())),
                           CSng(settingsGetString(sOption & "_z", "tower", vDefault.Z.ToString())))
    End Function

    Private Function loadJarvis(ByVal sName As String) As NAudioPlayer
        ' For example, "warning_2" becomes .\scripts\Iron Man files\Sounds\jarvis_warning_2.wav.
        Return New NAudioPlayer(".\scripts\Iron Man files\Sounds\jarvis_" & sName & ".wav")
    End Function

    ''' <summary>
    ''' Hands jarvisVolume to the eight loaded voices.
    ''' </summary>
    Private Sub setJarvisVolume()
        ' The array must list the same eight fields that the constructor loads, so a new voice has
        ' to be added in both places.
        For Each voice As NAudioPlayer In {jarvis_congrats_1, jarvis_congrats_2, jarvis_congrats_3, jarvis_congrats_4,
                                           jarvis_enemy, jarvis_warning, jarvis_warning_2, jarvis_warning_3}
            voice.setVolume(jarvisVolume)
        Next
    End Sub

#Region "Armors"
    ''' <summary>
    ''' Reads one key of section "armor" of the armor file in hand (iniFile); a missing key gives
    ''' the default.
    ''' </summary>
    Private Function iniGetString(ByVal sKey As String, ByVal oDefault As Object) As String
        ' The buffer holds 256 characters, and GetPrivateProfileString truncates longer values to
        ' fit.
        Dim sb As New StringBuilder(256)
        ' The default is passed through Convert.ToString, so Boolean defaults become "True" or
        ' "False", which CBool reads back. The file read is whichever path the shared iniFile
        ' field holds at the moment of the call.
        GetPrivateProfileString("armor", sKey, Convert.ToString(oDefault), sb, sb.Capacity, iniFile)
        Return sb.ToString()
    End Function

    Private Function iniGetVector(ByVal sKey As String, ByVal vDefault As Vector3) As Vector3
        ' The key name gets _x, _y and _z added, in the same way as the tower positions.
        Return New Vector3(CSng(iniGetString(sKey & "_x", vDefault.X)), CSng(iniGetString(sKey & "_y", vDefault.Y)), CSng(iniGetString(sKey & "_z", vDefault.Z)))
    End Function

    Private Sub iniSetString(ByVal sKey As String, ByVal oValue As Object)
        ' The value is written as Convert.ToString gives it: Booleans as "True" or "False",
        ' Doubles in the current culture's format.
        WritePrivateProfileString("armor", sKey, Convert.ToString(oValue), iniFile)
    End Sub

    ''' <summary>
    ''' One INI file per armor in "Iron Man files\Armors", keys named as the TArmor fields. Every
    ''' armor can be worn; those marked enemy or ally also serve the super guys, and those with a
    ''' positionActivator stand in the tower. The last row of TArmorList takes the armor off.
    ''' </summary>
    Private Sub loadArmors()
        ' All three lists are recreated, so calling this again rebuilds them from disk.
        TArmorList = New List(Of TArmor)
        TEnemyAllyArmorList = New List(Of TArmor)
        ArmorInTowerList = New List(Of TArmorInTower)
        ' A missing folder throws here and is not caught. Sorting makes the armour order follow
        ' the file names.
        Dim files() As String = Directory.GetFiles(".\scripts\Iron Man files\Armors", "*.ini")
        Array.Sort(files)
        ' The loop variable is the shared iniFile field, so each iniGetString call inside the loop
        ' reads the file being processed.
        For Each iniFile In files
            ' Each file gets a fresh TArmor, so every default passed below is that field's initial
            ' value, such as "move_player" for anim_group.
            tmpTArmor = New TArmor
            With tmpTArmor
                .file_name = iniFile
                .name = iniGetString("name", Path.GetFileNameWithoutExtension(iniFile))
                .model = iniGetString("model", "player")
                .anim_group = iniGetString("anim_group", .anim_group)
                .removeHair = CBool(iniGetString("removeHair", .removeHair))
                .removeHead = CBool(iniGetString("removeHead", .removeHead))
                ' The keys component_Var_0 to component_Var_10 fill the array's eleven slots.
                For i As Integer = 0 To 10
                    .component_Var(i) = CShort(iniGetString("component_Var_" & i, .component_Var(i)))
                Next
                .bMaskEquipped = CBool(iniGetString("bMaskEquipped", .bMaskEquipped))
                .mask_component_var_id = CShort(iniGetString("mask_component_var_id", .mask_component_var_id))
                .mask_component_var_value = CShort(iniGetString("mask_component_var_value", .mask_component_var_value))
                .enemy = CBool(iniGetString("enemy", .enemy))
                .ally = CBool(iniGetString("ally", .ally))
                .weaponSet = CShort(iniGetString("weaponSet", .weaponSet))
                .img_preview = iniGetString("img_preview", .img_preview)
                .AIM_Robot = CBool(iniGetString("AIM_Robot", .AIM_Robot))
                .cannonHandOffset = iniGetVector("cannonHandOffset", .cannonHandOffset)
                .cannonShoulderOffset = iniGetVector("cannonShoulderOffset", .cannonShoulderOffset)
                .superCannonShoulderOffset = iniGetVector("superCannonShoulderOffset", .superCannonShoulderOffset)
                .superCannon = CBool(iniGetString("superCannon", .superCannon))
                .shoulderCannon = CBool(iniGetString("shoulderCannon", .shoulderCannon))
                .handCannon = CBool(iniGetString("handCannon", .handCannon))
                .handCannon_ShootInterval = CDbl(iniGetString("handCannon_ShootInterval", .handCannon_ShootInterval))
                .shoulderCannon_ShootInterval = CDbl(iniGetString("shoulderCannon_ShootInterval", .shoulderCannon_ShootInterval))
                .superCannon_ShootInterval = CDbl(iniGetString("superCannon_ShootInterval", .superCannon_ShootInterval))
                .handCannon_Damage = CShort(iniGetString("handCannon_Damage", .handCannon_Damage))
                .shoulderCannon_Damage = CShort(iniGetString("shoulderCannon_Damage", .shoulderCannon_Damage))
                .superCannon_Power = CShort(iniGetString("superCannon_Power", .superCannon_Power))
                .bHandThrusters = CBool(iniGetString("bHandThrusters", .bHandThrusters))
                .bFootThrusters = CBool(iniGetString("bFootThrusters", .bFootThrusters))
                .bBackThrusters = CBool(iniGetString("bBackThrusters", .bBackThrusters))
                .bThrustersSound = CBool(iniGetString("bThrustersSound", .bThrustersSound))
                .back_rep_x_off = CDbl(iniGetString("back_rep_x_off", .back_rep_x_off))
                .back_rep_y_off = CDbl(iniGetString("back_rep_y_off", .back_rep_y_off))
                .back_rep_z_off = CDbl(iniGetString("back_rep_z_off", .back_rep_z_off))
                .back_rep_x_rot_off = CDbl(iniGetString("back_rep_x_rot_off", .back_rep_x_rot_off))
                .back_rep_y_rot_off = CDbl(iniGetString("back_rep_y_rot_off", .back_rep_y_rot_off))
                .back_rep_z_rot_off = CDbl(iniGetString("back_rep_z_rot_off", .back_rep_z_rot_off))
                ' The preview path is relative to "Iron Man files". A failed load leaves
                ' drawTexture False, so the menu has no image to draw for that armour.
                If .img_preview <> "" Then
                    Try
                        .texMenu = New Texture(File.ReadAllBytes(".\scripts\Iron Man files\" & .img_preview))
                        .drawTexture = True
                    Catch
                    End Try
                End If
                ' The same instance goes into both lists, so an option changed on an enemy or ally
                ' armour also shows in TArmorList.
                TArmorList.Add(tmpTArmor)
                If .enemy OrElse .ally Then TEnemyAllyArmorList.Add(tmpTArmor)
                ' An armour goes into the tower only when its file has a positionActivator_x key.
                ' Without that key the default comes back and the armour is left out.
                If iniGetString("positionActivator_x", "") <> "" Then
                    tmpTArmorInTower = New TArmorInTower
                    tmpTArmorInTower.displayName = .name
                    tmpTArmorInTower.modelName = .model.ToString()
                    tmpTArmorInTower.positionModel = iniGetVector("positionModel", Vector3.Zero)
                    tmpTArmorInTower.positionActivator = iniGetVector("positionActivator", Vector3.Zero)
                    ArmorInTowerList.Add(tmpTArmorInTower)
                End If
            End With
        Next
        ' This row is added after the loop, so it is always last. With no armour files, it is the
        ' only row.
        tmpTArmor = New TArmor
        tmpTArmor.name = "Unequip armor"
        TArmorList.Add(tmpTArmor)
    End Sub

    ''' <summary>
    ''' Writes the options of the armor options menu back to the armor's own file.
    ''' </summary>
    Private Sub saveArmorCFG(ByVal armor As TArmor)
        ' Setting the shared iniFile field first directs each of the writes below to this armour's
        ' own file. Keys not written here keep their stored values.
        iniFile = armor.file_name
        iniSetString("handCannon", armor.handCannon)
        iniSetString("shoulderCannon", armor.shoulderCannon)
        iniSetString("superCannon", armor.superCannon)
        iniSetString("bHandThrusters", armor.bHandThrusters)
        iniSetString("bFootThrusters", armor.bFootThrusters)
        iniSetString("bBackThrusters", armor.bBackThrusters)
        iniSetString("back_rep_x_off", armor.back_rep_x_off)
        iniSetString("back_rep_y_off", armor.back_rep_y_off)
        iniSetString("back_rep_z_off", armor.back_rep_z_off)
        iniSetString("back_rep_x_rot_off", armor.back_rep_x_rot_off)
        iniSetString("back_rep_y_rot_off", armor.back_rep_y_rot_off)
        iniSetString("back_rep_z_rot_off", armor.back_rep_z_rot_off)
    End Sub
#End Region

    ''' <summary>
    ''' Plays an animation once its set is in memory; the set is asked for and waited on for at most
    ''' 1000 ms, after which the animation is started anyway.
    ''' </summary>
    Private Sub securePlayAnim(ByVal ped As Ped, ByVal animSet As AnimationSet, ByVal animName As String, ByVal speed As Double, ByVal flags As AnimationFlags)
        ' time grows by 10 on each Wait, so at most about 100 waits are made. For example, a set
        ' that becomes ready after 35 ms ends the loop at time 40.
        Dim time As Double = 0
        If Not animSet.isInMemory Then animSet.LoadToMemory()
        While Not animSet.isInMemory AndAlso time < 1000
            Wait(10)
            time += 10
        End While
        ' The animation plays whether or not the wait succeeded, with the speed converted to
        ' Single.
        ped.Animation.Play(animSet, animName, CSng(speed), flags)
    End Sub

End Class
