' Spawns and maintains the entities around a fixed tower location, and toggles the script's menu
' flags, through the GTA scripting library. It also holds most of the script's per-session state:
' timers, input flags, entity handles and hotkeys. checkTowerObjectsTick is the periodic entry
' point. At most once a second, and only while the player is near the tower, it restores the
' helicopter, car, garage cars, doors and wall lights that no longer exist. It hands that work to
' createCar and createObject. Both try to reuse a matching entity already in the world before
' creating one. createObject records each object it places in protectedObjects, so later searches
' for the same model skip objects that are already claimed.
Imports GTA
Imports GTA.Native
Imports System.Text
Imports System.Runtime.InteropServices
Imports System
Imports System.Security


Partial Public Class IronMan
    Inherits Script

    ''' <summary>
    ''' Shared fields are a single copy for the class as a whole, not one per script instance.
    ''' </summary>
    Shared myNatives As New SomeNativeCalls
    Shared myInterval As Double = 10
    Shared DisplayMessage As New TDisplayMsg
    Shared damageTime As Short = 255
    Shared lowHealthIndicator As Short = 255
    ''' <summary>
    ''' Seeded from the millisecond part of the current time, so the seed is always between 0 and
    ''' 999.
    ''' </summary>
    Shared TRandom As New Random(System.DateTime.Now.Millisecond)
    Shared targetsListDarts As New List(Of TTargetHUD)

    Private warpToHospitalPos As GTA.Vector3
    Private HospitalHeading As Double
    Private timeWaitCheckTower As System.DateTime
    Private towerArmorSelectorPos As GTA.Vector3
    Private towerLight_Selector As GTA.Light
    Private towerLight_SelectorAux As GTA.Light
    Private towerLight_SelectorPos As GTA.Vector3
    Private towerSaveGamePos As GTA.Vector3
    Private towerArmorMenu As Menuz
    Private towerArmorIndex As Integer
    Private towerCamera As GTA.Camera
    Private towerEntrance, towerExit As GTA.Vector3
    Private towerHeliPos As GTA.Vector3
    Private towerHeliHeading As Double
    Private towerHelicopter_Model As String
    Private towerHelicopter As GTA.Vehicle
    Private towerHelicopterBlip As GTA.Blip
    Private towerCarPos As GTA.Vector3
    Private towerCar_Model As String
    Private towerCarBlip As GTA.Blip
    Private towerArmorDirectSelect As TArmorInTower
    Private towerCamSelectorPosAux As GTA.Vector3
    Private towerGoToNextFloor As GTA.Vector3
    Private towerGoToArmorFloor As GTA.Vector3
    Private towerUnequipArmorPos As GTA.Vector3
    Private towerDoor As GTA.Object
    Private towerDoorGotoNextFloor_pos As GTA.Vector3
    Private towerDoorGotoNextFloor_heading As Double
    Private towerDoorEnterTower_pos As GTA.Vector3
    Private towerDoorEnterTower_heading As Double
    Private towerDoorEnterTower2_pos As GTA.Vector3
    Private towerDoorEnterTower2_heading As Double
    Private towerDoorGarage_pos As GTA.Vector3
    Private towerDoorGarage_heading As Double
    Private towerGarage_Initial_pos As GTA.Vector3
    Private towerGarage_Initial_heading As Double
    Private towerGarage_exit As GTA.Vector3
    Private towerGarage_entrance As GTA.Vector3
    Private towerGarage_car_exit_pos As GTA.Vector3
    Private towerGarage_car_exit_heading As Double
    Private towerUnequipArmorCheckpoint As GTA.Checkpoint
    Private towerUnequipArmorLight As GTA.Light
    Private tmpTArmorInTower As TArmorInTower

    Private ArmorInTowerList As List(Of TArmorInTower)

    Private timeWaitLoad As Double

    Private clothesBack As ClothesBackup
    Private gunsBack() As Short

    Private superCannonHitObject As GTA.Object

    'jarvis
    Private jarvis_congrats_2 As NAudioPlayer
    Private jarvis_congrats_3 As NAudioPlayer
    Private jarvis_congrats_4 As NAudioPlayer
    Private jarvis_enemy As NAudioPlayer
    Private jarvis_warning As NAudioPlayer
    Private jarvis_warning_2 As NAudioPlayer
    Private jarvis_warning_3 As NAudioPlayer
    Private timePlayJarvisWarn As Double
    Private timePlayJarvisCongrats As Double


    'flight related
    Private flying As Boolean
    Private bDrawDamageIndicator As Boolean
    Private myFlyHabs As GTA.Vehicle
    Private myFlyHabsNormal As GTA.Vehicle
    Private timeWaitCheckHighSpeed As Double
    Private mySpeed, myRealSpeed As Double
    Private timeKeepHighSpeed As Double
    Private camXAttach As Double
    Private camYAttach As Double
    Private camZAttach As Double
    Private timeResetFlight As Double
    Private animSetPointArm, animSetPunchKick, animSetPunch As GTA.AnimationSet
    Private myLastPos As GTA.Vector3
    Private vRotation As GTA.Vector3
    Private upAmount As Double
    Private downAmount As Double
    Private forwardAmount As Double
    Private backwardAmount As Double
    Private camMode As Short
    Private bLandAnim As Boolean
    Private timeFalling As Double
    Private playerLandVel As GTA.Vector3
    Private timeLandAnim As Double
    Private inAirTime As Double
    Private PTFXDamage As Integer
    Private lastHealth As Short
    Private healthAux As Double
    Private timeHeal As Double
    Private GameTimeScale As Double
    Private timeDisableMouseControl As Double
    Private timeHideFlyAbs As Double
    Private lastFlightZ, lastFlightZ2 As Double
    Private timeRestorePreventRagdoll As Double
    Private timeRemoveCellPhone As Double
    Private WeapXSelection, WeapYSelection As Double
    Private timeCheckWSelect As Double


    Private lastArmorMenuIndex As Short
    Private armorOptionsMenuIndex As Short
    Private playerModel As GTA.Model


    'hud

    Private speedChange As Double
    Private bAnTargetLocked As Boolean
    Private timeCheckTargetLocked As Double
    Private timeCheckAimlockAvoidList As Double
    Private timeCheckHair As Double
    Private timeWaitAntiMeleeAnim As Double
    Private GroundZDist As Double
    Private maxEnemy As Short
    Private maxEnemyHeli As Short
    Private maxAlly As Short
    Private lastXFlight As Double

    Private heliDeliveryModel, pilotDeliveryModel, armorCaseModel As String

    Private hkSwitchGun As Integer
    Private hkCannon As Integer
    Private hkDarts As Integer
    Private hkRockets As Integer
    Private hkHandRep As Integer
    Private hkChestRep As Integer
    Private hkKick As Integer
    Private hkPunch As Integer
    Private hkSpawnAlly As Integer
    Private hkSwitchCam As Integer
    Private hkUnlockFlightCam As Integer
    Private hkShoot As Integer
    Private hkSpawnEnemy As Integer
    Private hkNoWantedLevel As Integer
    Private hkGodMode As Integer
    Private hkGrab As Integer
    Private hkToggleMask As Integer
    Private hkEquipLastArmor As Integer


    'textures
    Private texHUDHeartIndicator As GTA.Texture

    Private bMissileAlarm As Boolean
    Private hudRotation As Double
    Private texNumbers As List(Of TTexNumber)

    Private speedSlow As Double
    Private speedFast As Double
    Private FlightTurningRight As Double
    Private FlightTurningLeft As Double
    'for users with large screens or lower res screens
    Private bUseCustomRes As Boolean
    Private custom_height As Short
    Private custom_width As Short
    ''' <summary>
    ''' Shared scaling coefficients. They sit next to the custom width and height settings used when
    ''' bUseCustomRes is on.
    ''' </summary>
    Shared width_Coef, height_Coef As Double
    Private lastZPos As Double
    Private bFast As Boolean
    Private timeActivateDown As Double
    Private timeOfFlight As Double
    Private heightFix As Double
    Private timeRestartFlight As Double
    Private smokeTime As Double
    Private bAdaptToFlightHeading As Boolean
    Private FlightSpeedChange As GTA.Vector3
    Private camAimPosition As GTA.Vector3
    Private camAimMoveEase As Double
    Private bResetCamAim As Boolean
    Private camLastZDiff As Double
    Private camLastXMove As Double
    Private timeClearTask As Double
    Private timeShooting As Double
    Private gunMode As Short
    ''' <summary>
    ''' The five gunMode values are 0 to 4 and are stored in the Short gunMode. lastGunMode uses the
    ''' same numbering.
    ''' </summary>
    Const gunMode_Bullets As Short = 0
    Const gunMode_Darts As Short = 1
    Const gunMode_Rockets As Short = 2
    Const gunMode_RepHand As Short = 3
    Const gunMode_RepChest As Short = 4
    Private WeaponSelectTime As Double
    Private bShowingWeaponSelector As Boolean
    Private timeKeepArmAnim As Double
    Private weaponHeat0, weaponHeat1, weaponHeat2, weaponHeat3, weaponHeat4 As Double
    Private bBlinkWeaponHeat As Boolean
    Private timeWaitStartCannonShoot As Double
    Private timeRepulsorBeamON As Double
    Private timeWaitShootRepulsor As Double
    Private timeWaitRepulsorSound As Double
    Private pedsRepulsorHit() As GTA.Ped
    Private vehRepulsorHit() As GTA.Vehicle
    Private PTFXRepulsor As Integer
    Private repulsorDiameter As Double
    Private repulsorChest As Boolean
    Private sndRepulsorStart As System.Media.SoundPlayer
    Private sndRepulsorBlast As System.Media.SoundPlayer
    Private repulsorLight As GTA.Light
    Private bWasAlive As Boolean
    Private bWasDead As Boolean
    Private timeKeepRepulsorSound As Double
    Private bArrested As Boolean
    Private TimeDontCheckArrest As Double

    Private bSoundOK As Boolean
    Private IDsndCannonRotate As Integer
    Private timeShootCannon As Double
    Private timeShootSuperCannon As Double
    Private cannPTFX1 As Integer
    Private PTFX_SmokeRB As Integer
    Private PTFX_SmokeLB As Integer
    Private ptfxBootSize As Double
    Private ptfxLeftHandSize As Double
    Private ptfxRightHandSize As Double
    Private IDsndJets1 As Integer
    Private jetSoundAux As GTA.Object
    Private jetSoundDistance As Double
    Private jetSoundDesiredDistance As Double

    Private XControl As XControls

    Private lastPacketNumber As Long
    Private timeWaitCheckXKeys As Double

    Private lastAutoAimedPed As GTA.Ped
    Private AutoAimedPed As GTA.Ped
    Private autoAimPedList() As GTA.Ped
    Private timeCheckAutoAimPed As Double
    Private timeWaitSearchAutoAimPed As Double
    Private camFixAutoAimRot As GTA.Vector3
    Private bFixCamRotation As Boolean

    Private timeShowMenuDown As Double
    Private timeWaitXControlCheck As Double
    Private bMoveFDown, bMoveBDown, bMoveLDown, bMoveRDown, bJumpDown As Boolean
    Private bAttackDown, bAttackDown2, bAimDown, bActionDown As Boolean
    Private bCrouchDown, bEnterCarDown, bEscDown, bPhoneDown, bRadarZoomDown As Boolean
    Private bReloadDown, bSeekCoverDown, bSoundHornDown, bSprintDown As Boolean
    Private bDPadDown, bDPadLeft, bDPadRight As Boolean
    Private timeNotAimDown As System.DateTime

    Private DartsList As List(Of TDarts)
    Private LaunchedDartsList As List(Of TDarts)

    Private tmpDart As TDarts
    Private pedTargets As GTA.PedCollection
    Private vehTargets() As GTA.Vehicle

    Private timeSearchForPedTargets As Double
    Private indexCheckDartShoot As Double
    Private targetHUDRotation As Double
    Private timeWaitLaunchDarts As Double

    Private timeKeepArmorConfig As Double

    Private tmpEnemy As TSuperGuy
    Private TSuperGuyList, TSuperGuyExplodeList As List(Of TSuperGuy)
    'rocket
    Private freeRocketList As List(Of GTA.Object)
    Private explosionEffectTime As Double
    Private sndBeep As System.Media.SoundPlayer
    Private timeWaitBeep As Double
    Private sndTargetSet As System.Media.SoundPlayer
    Private wantedLevel As Double
    Private tmpTEnemyBlip As TEnemyBlip
    Private timeWaitSearchEnemy As Double
    Private timeSetWanted As Double
    Private copKillCont As Short

    Private tmpTArmor As TArmor
    Private TEnemyAllyArmorList As List(Of TArmor)

    Private iniFile As String
    Private tmpTGameSounds As TGameSounds
    Private TGameSoundsList As List(Of TGameSounds)
    Private meleeAffectedList As List(Of meleeAffected)
    Private tmpmeleeAffected As meleeAffected
    Private meleeAffectedFront As meleeAffected

    'tower
    Private tmpRot As GTA.Vector3
    Private tmpOffset As GTA.Vector3
    Private towerDoor1 As GTA.Object
    Private TowerDoor2, towerDoor3, towerDoor4 As GTA.Object
    ''' <summary>
    ''' A DateTime rather than a Double timer, so its default is DateTime.MinValue. The first tower
    ''' check therefore passes its one-second throttle straight away.
    ''' </summary>
    Private timeCheckTowerItens As System.DateTime
    ''' <summary>
    ''' One-shot flag. checkTowerObjectsTick clears it before it spawns the six garage cars, so they
    ''' are requested once per time the flag is set, not on every tick.
    ''' </summary>
    Private bCreateTowerGarageCars As Boolean

    ''' <summary>
    ''' Filled lazily with six fixed light placements the first time the player is near the tower.
    ''' Each entry carries a position, a rotation and the object handle passed to createObject.
    ''' </summary>
    Private towerLights As List(Of TTowerLights)

    ''' <summary>
    ''' Registry of objects this script has placed. createObject adds to it and skips its entries
    ''' when it searches the world for reusable objects, so two slots that ask for the same model
    ''' never end up sharing one object.
    ''' </summary>
    Private protectedObjects As List(Of GTA.Object)

    Private lastGunMode As Short

    Private targetOther As GTA.Vector2
    Private bDrawTargetOther As Boolean
    Private targetFont As GTA.Font

    'lift cars
    Private bGrabButtonUp As Boolean
    Private liftedCar As GTA.Vehicle
    Private grabbedPole, liftCar_AttachPoint As GTA.Object
    Private bShouldExistsLiftedCar As Boolean
    Private liftedCarOriginalRotation As GTA.Vector3
    Private liftedCarZRotDif As Double
    Private liftedCarDimensions As GTA.Vector3
    Private lampPoles As List(Of GTA.Object)
    Private lampPoleAux, grabbedPoleOld As GTA.Object
    Private lampPoleAttackCounter As Short
    Private grabbedpoleHitObject As GTA.Object
    Private animSetLiftCars_lift, animSetLiftCars_loop, animSetLiftCars_throw, animSetBaseball, animSetThrow As GTA.AnimationSet
    Private animLiftCar_Pick, animLiftCar_Loop, animLiftCar_throw As String
    Private animBaseballHitLeft, animBaseballHitRight, animBaseballHitGround, animThrowLong As String

    Private liftedCarPedTargets As List(Of GTA.Ped)
    Private liftedCarVehTargets As List(Of GTA.Vehicle)
    Private timeWaitSearchLiftCarTargets As Double
    Private liftedCarPedTargetSet As GTA.Ped
    Private liftedCarVehTargetSet As GTA.Vehicle

    ''' <summary>
    ''' Win32 profile-string API for reading and writing INI-format files. Auto lets the runtime
    ''' choose the Unicode or ANSI entry point.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer


    Private Sub switch_char(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)

        If Exists(playerArmor) Then

            If CType(Parameter(0), GTA.Ped).Model.Hash = playerArmor.model.Hash Then


            End If
        End If
    End Sub

    ''' <summary>
    ''' Script-event style handler. Its sender and parameter are ignored, and it only forwards to
    ''' showMenu.
    ''' </summary>
    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
        showMenu()
    End Sub

    ''' <summary>
    ''' Toggles the main menu and always closes the armor menu and the armor options menu first. The
    ''' main menu is therefore never shown together with either of them.
    ''' </summary>
    Private Sub showMenu()

        ' Nothing changes until bScriptOk has been set, so the menus stay unchanged while the
        ' script is not ready.
        If bScriptOk = False Then Exit Sub

        bShowArmorMenu = False
        bShowArmorOptionsMenu = False
        ' The main menu can only be toggled while ArmorDeliveryStatus is 0. Any other status
        ' forces it hidden. For example, pressing the menu key during a delivery closes it rather
        ' than opening it.
        If ArmorDeliveryStatus = 0 Then
            bShowMenu = Not (bShowMenu)
        Else
            bShowMenu = False
        End If
    End Sub

#Region "tower_stuff"
    ''' <summary>
    ''' Restores the tower's world entities. It runs every frame but returns early unless a second
    ''' has passed and the player is within 200 units of towerSaveGamePos, measured on the
    ''' horizontal plane only. Each entity is recreated only if its handle no longer exists.
    ''' Standing near the tower therefore repairs destroyed or despawned pieces about once a second
    ''' without duplicating them.
    ''' </summary>
    Private Sub checkTowerObjectsTick()
        Dim c As Short
        Dim tmpVec As Vector3
        Dim offset As GTA.Vector3
        ' Throttle: the timestamp is reset only when the check passes, so the checks are at least
        ' 1000 ms apart however often the tick is called.
        If Now.Subtract(timeCheckTowerItens).TotalMilliseconds > 1000 Then
            timeCheckTowerItens = Now
            tmpVec = Player.Character.Position
            ' DistanceTo2D ignores height. A player 200 units above the tower still counts as near
            ' if they are horizontally close.
            If tmpVec.DistanceTo2D(towerSaveGamePos) < 200 Then

                If bCreateTowerGarageCars = True Then
                    bCreateTowerGarageCars = False
                    ' Indices 0 to 5 give six garage car slots. Each slot is passed with its own
                    ' towerGarage_Car entry.
                    For c = 0 To 5
                        createGarageCar(c, towerGarage_Car(c))
                    Next

                End If

                If Not Exists(towerHelicopter) Then
                    ' The stored heading becomes a direction and then a rotation vector, because
                    ' createCar takes a full rotation rather than a heading.
                    createCar(towerHelicopter, towerHelicopter_Model, towerHeliPos, Helper.DirectionToRotation(Helper.HeadingToDirection(CSng(towerHeliHeading)), 0))
                    ' The blip is only created and styled when none exists. An existing blip is
                    ' left as it is, even when the helicopter behind it has just been recreated.
                    If Not Exists(towerHelicopterBlip) Then
                        If Exists(towerHelicopter) Then
                            towerHelicopterBlip = towerHelicopter.AttachBlip()
                            If Exists(towerHelicopterBlip) Then
                                towerHelicopterBlip.Icon = BlipIcon.AirHeliAndPlane
                                towerHelicopterBlip.Name = "Tony Stark's Helicopter"
                                towerHelicopterBlip.Scale = 0.7
                                towerHelicopterBlip.Display = BlipDisplay.ArrowAndMap
                            End If
                        End If
                    End If
                    ' Colours are applied only in this recreation branch. A helicopter that
                    ' survived from an earlier tick is not repainted.
                    If Exists(towerHelicopter) Then
                        towerHelicopter.SpecularColor = GTA.ColorIndex.White
                        towerHelicopter.FeatureColor1 = GTA.ColorIndex.BlackPoly
                        towerHelicopter.FeatureColor2 = GTA.ColorIndex.BlackPoly

                    End If
                End If

                ' Same pattern as the helicopter: recreate when missing, attach a blip only when
                ' none exists, then apply the paint.
                If Not Exists(towerCar) Then
                    createCar(towerCar, towerCar_Model, towerCarPos, Helper.DirectionToRotation(Helper.HeadingToDirection(CSng(towerCarHeading)), 0))
                    If Not Exists(towerCarBlip) Then
                        If Exists(towerCar) Then
                            towerCarBlip = towerCar.AttachBlip()
                            If Exists(towerCarBlip) Then
                                towerCarBlip.Icon = BlipIcon.AnimalCar
                                towerCarBlip.Name = "Tony Stark's Car"
                                towerCarBlip.Scale = 0.7
                                towerCarBlip.Display = BlipDisplay.ArrowAndMap
                            End If
                        End If

                    End If

                    ' Unlike the helicopter, the car also gets its main Color set here, not only
                    ' its specular and feature colours.
                    If Exists(towerCar) Then
                        towerCar.Color = GTA.ColorIndex.SilverStonePoly
                        towerCar.SpecularColor = GTA.ColorIndex.White
                        towerCar.FeatureColor1 = GTA.ColorIndex.BlackPoly
                        towerCar.FeatureColor2 = GTA.ColorIndex.BlackPoly
                    End If

                End If

                ' Each door is created frozen. It is then made non-dynamic and placed again with
                ' its stored position and heading after createObject has applied a zero rotation.
                If Exists(towerDoor1) = False Then
                    createObject(towerDoor1, "ab_ritzglassdoor", towerDoorGotoNextFloor_pos, New GTA.Vector3(0, 0, 0), True)
                    If Exists(towerDoor1) Then
                        towerDoor1.FreezePosition = True
                        ' SET_OBJECT_DYNAMIC is set to False right after creation so the door
                        ' keeps the pose set below rather than reacting to physics.
                        Native.Function.Call("SET_OBJECT_DYNAMIC", towerDoor1, False)
                        towerDoor1.Position = towerDoorGotoNextFloor_pos
                        towerDoor1.Heading = CSng(towerDoorGotoNextFloor_heading)
                        ' Heading sets the yaw first. Only the Y component of the resulting
                        ' rotation is then overwritten with 180, so the door is flipped while it
                        ' keeps its heading.
                        offset = towerDoor1.Rotation
                        offset.Y = 180
                        towerDoor1.Rotation = offset
                    End If

                End If

                ' Doors 2 and 3 use the same model. protectedObjects keeps the search for door 3
                ' from picking up the object just claimed for door 2.
                If Exists(TowerDoor2) = False Then
                    createObject(TowerDoor2, "corpdoor", towerDoorEnterTower_pos, New GTA.Vector3(0, 0, 0), True)
                    If Exists(TowerDoor2) Then
                        TowerDoor2.FreezePosition = True
                        Native.Function.Call("SET_OBJECT_DYNAMIC", TowerDoor2, False)
                        TowerDoor2.Position = towerDoorEnterTower_pos
                        TowerDoor2.Heading = CSng(towerDoorEnterTower_heading)
                    End If

                End If

                If Exists(towerDoor3) = False Then
                    createObject(towerDoor3, "corpdoor", towerDoorEnterTower2_pos, New GTA.Vector3(0, 0, 0), True)
                    If Exists(towerDoor3) Then
                        towerDoor3.FreezePosition = True
                        Native.Function.Call("SET_OBJECT_DYNAMIC", towerDoor3, False)
                        towerDoor3.Position = towerDoorEnterTower2_pos
                        towerDoor3.Heading = CSng(towerDoorEnterTower2_heading)
                    End If
                End If

                If Exists(towerDoor4) = False Then
                    createObject(towerDoor4, "nj01_garagedoor02", towerDoorGarage_pos, New GTA.Vector3(0, 0, 0), True)
                    If Exists(towerDoor4) Then
                        towerDoor4.FreezePosition = True
                        Native.Function.Call("SET_OBJECT_DYNAMIC", towerDoor4, False)
                        towerDoor4.Position = towerDoorGarage_pos
                        towerDoor4.Heading = CSng(towerDoorGarage_heading)

                    End If
                End If

                ' Seeded only once. Later ticks reuse the same six entries, and each entry keeps
                ' its own object handle.
                If towerLights.Count = 0 Then
                    towerLights.Add(New TTowerLights(New GTA.Vector3(47.37, 64.83, 222.02), New GTA.Vector3(-90, 0, 0)))
                    towerLights.Add(New TTowerLights(New GTA.Vector3(47.49, 48.38, 222.02), New GTA.Vector3(-90, 0, 180)))

                    towerLights.Add(New TTowerLights(New GTA.Vector3(5.76, 59.12, 232.19), New GTA.Vector3(-90, 0, 128)))
                    towerLights.Add(New TTowerLights(New GTA.Vector3(2.39, 64.17, 232.19), New GTA.Vector3(-90, 0, 108)))
                    towerLights.Add(New TTowerLights(New GTA.Vector3(1.93, 69.95, 232.19), New GTA.Vector3(-90, 0, 66)))
                    towerLights.Add(New TTowerLights(New GTA.Vector3(6.71, 73.35, 232.19), New GTA.Vector3(-90, 0, 20)))
                End If

                ' Runs on every passing tick for every light, not only when one is missing. For a
                ' light that still exists, createObject skips the search but re-applies position,
                ' rotation, freeze, collision and visibility.
                For Each itemx As TTowerLights In towerLights
                    createObject(itemx.l, "bm_wall_light_05", itemx.pos, itemx.rot, True)
                Next

            End If
        End If
    End Sub
#End Region


    'Customized create a car
    Private Sub createCar(ByRef vCar As GTA.Vehicle, ByVal sModel As String, ByVal vPos As GTA.Vector3, ByVal vRot As GTA.Vector3)
        ' Does nothing when the handle already exists. The position, rotation and ground placement
        ' below are applied only when a car was just reused or created.
        If Exists(vCar) = False Then
            Dim c As Integer
            Dim mVeh As Vehicle
            ' Looks for vehicles of the requested model within 20 units of the target position.
            ' This lets a matching car left nearby be reclaimed instead of spawning a second one.
            Dim vehReady() As GTA.Vehicle = GTA.World.GetVehicles(vPos, 20, sModel)
            For c = 0 To vehReady.Length() - 1
                mVeh = vehReady(c)
                ' An exception while testing one candidate is swallowed, and the loop moves on to
                ' the next vehicle.
                Try
                    If Exists(mVeh) Then
                        ' A candidate is taken only if it is driveable and not attached to
                        ' anything. It is repaired before use. For example, a damaged but
                        ' driveable match 15 units away is repaired and moved to vPos.
                        If GTA.Native.Function.Call(Of Boolean)("is_veh_driveable", mVeh) Then
                            If Not GTA.Native.Function.Call(Of Boolean)("IS_CAR_ATTACHED", mVeh) Then
                                mVeh.Repair()
                                vCar = mVeh
                                Exit For
                            End If
                        End If
                    End If
                Catch

                End Try
            Next
            ' Falls back to spawning a new vehicle at vPos when no nearby candidate qualified.
            ' Creation can still fail, which is why the next block checks Exists again.
            If Not Exists(vCar) Then
                vCar = GTA.World.CreateVehicle(sModel, vPos)
            End If

            ' The car is placed again even when it was just created at vPos, so that the rotation
            ' is applied and the car is settled onto the ground.
            If Exists(vCar) Then
                vCar.Position = vPos
                vCar.Rotation = vRot
                vCar.PlaceOnGroundProperly()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the point 25 units behind the current camera along its view direction, then asks the
    ''' world for the next pavement position from there.
    ''' </summary>
    Private Function bestCreationPos() As GTA.Vector3
        Return World.GetNextPositionOnPavement(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 25)

    End Function

    ''' <summary>
    ''' Fills obj ByRef with a world object of the given model. It reuses an unclaimed, unattached
    ''' existing object before creating a new one. Unlike createCar, the placement block runs
    ''' whenever obj exists, so calling it on a live handle re-applies the given pose and flags.
    ''' </summary>
    Private Sub createObject(ByRef obj As GTA.Object, ByVal sModel As String, ByVal vPos As GTA.Vector3, ByVal vRot As GTA.Vector3, ByVal freezePos As Boolean)
        If Exists(obj) = False Then
            Dim c As Integer
            Dim mObj As GTA.Object
            ' Searches every object of this model in the world, not only nearby ones. A reused
            ' object can therefore come from anywhere and is moved to vPos below.
            Dim objReady() As GTA.Object = GTA.World.GetAllObjects(sModel)
            For c = 0 To objReady.Length() - 1
                mObj = objReady(c)
                Try
                    If Exists(mObj) Then
                        ' Objects already claimed by this script are skipped, so several callers
                        ' that request the same model each get a distinct object.
                        If protectedObjects.Contains(mObj) = False Then
                            'free it
                            If mObj.isAttachedSomewhere = False Then
                                obj = mObj
                                mObj.Detach()
                                Exit For
                            End If
                        End If
                    End If
                Catch

                End Try
            Next
            If Not Exists(obj) Then
                obj = GTA.World.CreateObject(sModel, vPos)
            End If

        End If
        ' freezePos decides whether the object stays fixed in place. Collision and visibility are
        ' always switched on, whichever way the object was obtained.
        If Exists(obj) Then
            obj.FreezePosition = freezePos

            obj.Position = vPos
            obj.Rotation = vRot
            obj.Collision = True
            obj.Visible = True
            ' Registering the object here, once only, is what hides it from later searches in this
            ' method.
            If protectedObjects.Contains(obj) = False Then
                protectedObjects.Add(obj)
            End If
        End If
    End Sub

End Class
