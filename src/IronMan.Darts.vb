' Runs the homing dart and rocket weapon and keeps the armour settings applied. searchDartsTargets
' runs on a countdown while aiming and locks free, unlaunched DartsList entries onto on-screen
' peds, vehicles or TSuperGuyList entries that lie near the aim ray. DrawDartTargets drops locks
' whose target goes off-screen or dies, ticks the targetsListDarts HUD entries and creates a
' TTargetHUD for a newly locked dart. launchDarts then steps indexCheckDartShoot through
' DartsList, firing one ready dart per call and moving it into LaunchedDartsList, which later
' searches skip. keepArmorConfig reapplies the proofs on its own one-second countdown.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Media
Imports System.Math
Imports NAudio.Wave

Partial Public Class IronMan
    Inherits Script
#Region "search darts targets"
    ''' <summary>
    ''' Assigns targets to darts, at most once every 125 units of the intervalFix countdown; between
    ''' runs it only decrements the timer.
    ''' </summary>
    Private Sub searchDartsTargets()
        If timeSearchForPedTargets <= 0 Then
            timeSearchForPedTargets = 125
            ' When every dart is already in LaunchedDartsList there is nothing left to lock.
            If LaunchedDartsList.Count = DartsList.Count Then Exit Sub
            Dim outDistance As Double
            Dim vShootToo As Vector3
            ' Searching needs aiming held and at least 300 ms since timeNotAimDown; otherwise the
            ' Else branch clears every unlaunched dart's target.
            If bAimDown AndAlso Now.Subtract(timeNotAimDown).TotalMilliseconds > 300 Then
                If gunMode = gunMode_Darts Then
                    Dim cTM As Short
                    ' The loop runs backwards so that RemoveAt does not shift entries it has not
                    ' yet checked; only existing, on-screen, living peds are kept.
                    For cTM = pedTargets.Count - 1 To 0 Step -1
                        If Exists(pedTargets(cTM)) AndAlso pedTargets(cTM).isOnScreen AndAlso pedTargets(cTM).isDead = False Then Continue For
                        pedTargets.RemoveAt(cTM)
                    Next
                    ' Adds peds within 100 units of a point 50 units ahead along the camera. A ped
                    ' may then appear twice, but the second copy is skipped because a dart already
                    ' holds it.
                    pedTargets.AddRange(World.GetPeds(Player.Character.Position + (Game.CurrentCamera.Direction * 50), 100))
                    ' Errors from pruning or sorting are ignored, and the list is used as it
                    ' stands.
                    Try
                        pedTargets.RemoveDead()
                        pedTargets.OrderByDistanceTo(Player.Character.Position)
                    Catch
                    End Try
                    ' Because the list was sorted by distance to the player, nearer peds get the
                    ' free darts first.
                    For cTM = 0 To pedTargets.Count - 1
                        If Exists(pedTargets(cTM)) AndAlso pedTargets(cTM).isAlive AndAlso pedTargets(cTM) <> Player.Character AndAlso pedTargets(cTM).isOnScreen Then
                            Dim targetLocked As Boolean = False
                            For Each item In DartsList
                                If item.target = pedTargets(cTM) Then
                                    targetLocked = True
                                    Exit For
                                End If
                            Next
                            If targetLocked Then Continue For
                            ' Projects the camera ray out to the ped's own distance. For a ped 20
                            ' units away the test point is camera + direction*20, and the ped
                            ' locks if its position is within 0.5 of that point or its head within
                            ' 0.3.
                            outDistance = pedTargets(cTM).Position.DistanceTo(Game.CurrentCamera.Position)
                            vShootToo = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * outDistance)
                            If pedTargets(cTM).Position.DistanceTo(vShootToo) <= 0.5 OrElse pedTargets(cTM).GetBonePosition(Bone.SKEL_Head).DistanceTo(vShootToo) <= 0.3 Then
                                For Each item In DartsList
                                    ' A free dart is one that is not launched, has no living ped
                                    ' target and is not in LaunchedDartsList; only the first such
                                    ' dart is taken for each ped.
                                    If item.launched = False AndAlso Exists(item.target) = False AndAlso LaunchedDartsList.IndexOf(item) < 0 Then
                                        item.targetVeh = Nothing
                                        item.target = pedTargets(cTM)
                                        item.targetSuperGuy = Nothing
                                        item.targetReady = True
                                        bAnTargetLocked = True
                                        item.diameterMulti = 1.0
                                        If timeKeepRepulsorSound <= 0 AndAlso bSoundOK Then
                                            sndTargetSet.Play()
                                        End If
                                        Exit For
                                    End If
                                    If DartsList.IndexOf(item) = DartsList.Count - 1 Then Exit For
                                Next
                            End If
                        End If
                    Next
                ElseIf gunMode = gunMode_Rockets Then
                    ' Rocket mode looks for vehicles within 200 units of a point 100 units ahead
                    ' of the player along the camera.
                    vehTargets = World.GetVehicles(Player.Character.Position + (Game.CurrentCamera.Direction * 100), 200)
                    Dim targetLocked As Boolean
                    For Each item In vehTargets
                        If Exists(item) AndAlso item <> myFlyHabs AndAlso item.isOnScreen Then
                            targetLocked = False
                            For Each itemDart In DartsList
                                If itemDart.targetVeh = item Then
                                    targetLocked = True
                                    Exit For
                                End If
                            Next
                            If targetLocked Then Continue For
                            ' Unlike the ped search, the ray here starts at the player's position,
                            ' not the camera, and is scaled by the vehicle's distance from the
                            ' player.
                            outDistance = item.Position.DistanceTo(Player.Character.Position)
                            vShootToo = Player.Character.Position + (Game.CurrentCamera.Direction * outDistance)
                            ' Draws a checkpoint marker at the ray point for each candidate
                            ' vehicle, so the aim point is visible.
                            GTA.Native.Function.Call("DRAW_CHECKPOINT", vShootToo.X, vShootToo.Y, vShootToo.Z, 5, 0, 255, 0)
                            ' Vehicles use a wider tolerance of 1.7 units, because they are larger
                            ' than a ped's body or head.
                            If item.Position.DistanceTo(vShootToo) < 1.7 Then
                                For Each itemDart In DartsList
                                    ' The free-dart test here only rules out darts holding a
                                    ' vehicle or a TSuperGuyList target, so a dart that holds only
                                    ' a ped target can be taken over.
                                    If Exists(itemDart.targetVeh) = False AndAlso Exists(itemDart.targetSuperGuy) = False AndAlso LaunchedDartsList.IndexOf(itemDart) < 0 Then
                                        itemDart.target = Nothing
                                        itemDart.targetVeh = item
                                        itemDart.targetSuperGuy = Nothing
                                        itemDart.targetReady = True
                                        bAnTargetLocked = True
                                        ' Scales the dart's effect size with the vehicle's model
                                        ' length. A model 6 units long along Y gives 2.0.
                                        itemDart.diameterMulti = item.Model.GetDimensions.Y / 3
                                        If timeKeepRepulsorSound <= 0 AndAlso bSoundOK Then
                                            sndTargetSet.Play()
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' TSuperGuyList entries are tested against a camera-based ray with a 2.0
                    ' tolerance and skipped if a dart already holds them.
                    For Each item In TSuperGuyList
                        If Exists(item.p) Then
                            outDistance = item.p.Position.DistanceTo(Game.CurrentCamera.Position)
                            vShootToo = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * outDistance)
                            If item.p.Position.DistanceTo(vShootToo) < 2.0 Then
                                targetLocked = False
                                For Each itemDart In DartsList
                                    If itemDart.targetSuperGuy = item.p Then
                                        targetLocked = True
                                        Exit For
                                    End If
                                Next
                                ' Continue For here moves on to the next TSuperGuyList entry.
                                If targetLocked Then Continue For
                                For Each itemDart In DartsList
                                    If Exists(itemDart.targetSuperGuy) = False AndAlso Exists(itemDart.targetVeh) = False AndAlso LaunchedDartsList.IndexOf(itemDart) < 0 Then
                                        itemDart.target = Nothing
                                        itemDart.targetVeh = Nothing
                                        itemDart.targetSuperGuy = item.p
                                        itemDart.targetReady = True
                                        bAnTargetLocked = True
                                        itemDart.diameterMulti = 1.0
                                        If timeKeepRepulsorSound <= 0 AndAlso bSoundOK Then
                                            sndTargetSet.Play()
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Else
                ' When not aiming, every unlaunched dart loses its lock and its size multiplier
                ' returns to 1.0. Darts in flight keep their targets.
                For Each item In DartsList
                    If item.launched = False Then
                        item.target = Nothing
                        item.targetVeh = Nothing
                        item.targetSuperGuy = Nothing
                        item.targetReady = False
                        item.diameterMulti = 1.0
                    End If
                Next
            End If
        Else
            ' Counts down by the frame interval until the next search is due.
            timeSearchForPedTargets -= intervalFix()
        End If
    End Sub
#End Region
#Region "keep armor config"
    ''' <summary>
    ''' Reapplies proofs to the player and to myFlyHabs once per 1000 countdown units, and ignores
    ''' any error so that a failed call does not stop the script.
    ''' </summary>
    Private Sub keepArmorConfig()
        Try
            If timeKeepArmorConfig <= 0 Then
                timeKeepArmorConfig = 1000
                If bArmorON Then
                    ' The fourth proof argument is 1 when either bNoFlightCollisionDetection or
                    ' bPlayerFallingDamageProof is set, and 0 only when both are off.
                    Player.Character.MakeProofTo(False, True, False, If(bNoFlightCollisionDetection = False AndAlso bPlayerFallingDamageProof = False, 0, 1), True)
                End If
                ' myFlyHabs is kept invisible, proofed and undamageable on every refresh, not just
                ' once.
                If Exists(myFlyHabs) Then
                    myFlyHabs.Visible = False
                    myFlyHabs.MakeProofTo(True, True, True, False, True)
                    myFlyHabs.CanBeDamaged = False
                    myFlyHabs.CanBeVisiblyDamaged = False
                End If
            Else
                timeKeepArmorConfig -= intervalFix()
            End If
        Catch
        End Try
    End Sub
#End Region
#Region "draw darts targets"
    ''' <summary>
    ''' Keeps HUD markers in step with the darts' locks, and should run every frame while darts are
    ''' in use.
    ''' </summary>
    Private Sub DrawDartTargets()
        If bAimDown = False Then
            ' Releasing aim clears all HUD markers. While aiming, each marker is ticked from the
            ' end of the list, so the loop still works if tick removes its own entry.
            targetsListDarts.Clear()
        Else
            Dim cTM As Short
            For cTM = targetsListDarts.Count - 1 To 0 Step -1
                targetsListDarts(cTM).tick()
            Next
        End If
        For Each itemDart In DartsList
            If bAimDown = False AndAlso itemDart.launched = False Then
                itemDart.target = Nothing
                itemDart.targetVeh = Nothing
                itemDart.targetSuperGuy = Nothing
                ' Resetting the search timer makes searchDartsTargets run at once when aiming
                ' resumes.
                timeSearchForPedTargets = 0
            End If
            If itemDart.launched = False Then
                If Exists(itemDart.target) OrElse Exists(itemDart.targetVeh) OrElse Exists(itemDart.targetSuperGuy) Then
                    ' A ped or TSuperGuyList lock is dropped when the target goes off-screen or
                    ' dies; a vehicle lock is dropped only when it goes off-screen.
                    If (Exists(itemDart.target) AndAlso (itemDart.target.isOnScreen = False OrElse itemDart.target.isDead)) OrElse (Exists(itemDart.targetVeh) AndAlso itemDart.targetVeh.isOnScreen = False) OrElse (Exists(itemDart.targetSuperGuy) AndAlso (itemDart.targetSuperGuy.isOnScreen = False OrElse itemDart.targetSuperGuy.isDead)) Then
                        If Exists(itemDart.target) Then itemDart.target = Nothing
                        If Exists(itemDart.targetVeh) Then itemDart.targetVeh = Nothing
                        If Exists(itemDart.targetSuperGuy) Then itemDart.targetSuperGuy = Nothing
                        itemDart.targetReady = False
                    Else
                        ' A new TTargetHUD is built only when no entry in targetsListDarts already
                        ' refers to this dart, which avoids duplicate markers.
                        If Not findTargetOnList(itemDart) Then
                            Dim locked As New TTargetHUD(itemDart)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#End Region
#Region "darts functions"
    ''' <summary>
    ''' Matches by reference identity, and ignores an entry that throws while being read.
    ''' </summary>
    Private Function findTargetOnList(ByVal d As TDarts) As Boolean
        For Each targt In targetsListDarts
            Try
                If targt.dart Is d Then
                    Return True
                End If
            Catch
            End Try
        Next
        Return False
    End Function
    ''' <summary>
    ''' Gets the on-screen position of a ped's head or, if no ped exists, of a vehicle. The ped wins
    ''' when both are given.
    ''' </summary>
    Private Sub drawTargetHUD(ByVal pTarget As Ped, ByVal vTarget As Vehicle)
        ' Cleared first, so the flag stays false when neither target exists or the point is not
        ' visible.
        bDrawTargetOther = False
        Dim trgtPos As GTA.Vector3
        If Exists(pTarget) Then
            trgtPos = pTarget.GetBonePosition(Bone.SKEL_Head)
        ElseIf Exists(vTarget) Then
            trgtPos = vTarget.Position
        Else : Exit Sub
        End If
        If myNatives.isCoordVisible(trgtPos, 1) Then
            bDrawTargetOther = True
            targetOther = myNatives.CoordToScreen(trgtPos)
        End If
    End Sub
#End Region
#Region "launch darts"
    ''' <summary>
    ''' Fires at most one dart per call. indexCheckDartShoot is -1 when idle and otherwise points at
    ''' the next DartsList entry to try.
    ''' </summary>
    Private Sub launchDarts()
        ' Heat gate: darts stop when weaponHeat1 is above 80, since 85 + 20 = 105 > 100. Rockets
        ' stop when weaponHeat2 is above 90. Either case cancels the firing sequence.
        If (gunMode = gunMode_Darts AndAlso weaponHeat1 + 20 > 100) OrElse (gunMode = gunMode_Rockets AndAlso weaponHeat2 + 10 > 100) Then
            indexCheckDartShoot = -1
        End If
        If indexCheckDartShoot > -1 Then
            ' An index past the end of the list, for example after DartsList shrank, ends the
            ' sequence.
            If indexCheckDartShoot > DartsList.Count - 1 Then
                indexCheckDartShoot = -1
            Else
                ' Only unlaunched darts with targetReady fire. Any other dart is passed over and
                ' the index advances.
                If DartsList(indexCheckDartShoot).launched = False AndAlso DartsList(indexCheckDartShoot).targetReady = True Then
                    If Exists(DartsList(indexCheckDartShoot).target) Then
                        weaponHeat1 += 10
                        ' Ped darts add heat to weaponHeat1 and aim at the head bone. Vehicle and
                        ' TSuperGuyList darts add heat to weaponHeat2 and aim at the target's
                        ' position.
                        DartsList(indexCheckDartShoot).initial_direction = Vector3.Normalize(DartsList(indexCheckDartShoot).target.GetBonePosition(Bone.SKEL_Head) - DartsList(indexCheckDartShoot).dart.Position)
                    ElseIf Exists(DartsList(indexCheckDartShoot).targetVeh) Then
                        ' timeShooting and timeSetWanted are set only when the previous shooting
                        ' timer has run out.
                        If timeShooting <= 0 Then
                            timeShooting = 100
                            timeSetWanted = 0
                        End If
                        weaponHeat2 += 10
                        DartsList(indexCheckDartShoot).initial_direction = Vector3.Normalize(DartsList(indexCheckDartShoot).targetVeh.Position - DartsList(indexCheckDartShoot).dart.Position)
                    ElseIf Exists(DartsList(indexCheckDartShoot).targetSuperGuy) Then
                        If timeShooting <= 0 Then
                            timeShooting = 100
                            timeSetWanted = 0
                        End If
                        weaponHeat2 += 10
                        DartsList(indexCheckDartShoot).initial_direction = Vector3.Normalize(DartsList(indexCheckDartShoot).targetSuperGuy.Position - DartsList(indexCheckDartShoot).dart.Position)
                    Else
                        ' The target vanished after locking, so the lock is cleared and the method
                        ' returns without advancing. On the next call this dart fails the
                        ' targetReady check and the index moves on.
                        DartsList(indexCheckDartShoot).target = Nothing
                        DartsList(indexCheckDartShoot).targetVeh = Nothing
                        DartsList(indexCheckDartShoot).targetSuperGuy = Nothing
                        DartsList(indexCheckDartShoot).targetReady = False
                        Exit Sub
                    End If
                    DartsList(indexCheckDartShoot).launched = True
                    DartsList(indexCheckDartShoot).timeOut = 0
                    ' The old flight effect is stopped before a new one is started, so the dart
                    ' never holds two handles.
                    stopPTFX(DartsList(indexCheckDartShoot).PTFXFlight)
                    If Exists(DartsList(indexCheckDartShoot).target) Then
                        ' Ped darts get a steam trail and a silenced shot sound. Vehicle and
                        ' TSuperGuyList darts get a rocket trail and an explosion sound played
                        ' from the player.
                        DartsList(indexCheckDartShoot).PTFXFlight = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "shot_directed_steam", DartsList(indexCheckDartShoot).dart, 0, 0, 0.1, 0, 0, 0, 0.3)
                        GTA.Native.Function.Call("play_sound_from_object", -1, "silenced_pistol_fire", DartsList(indexCheckDartShoot).dart)
                    ElseIf Exists(DartsList(indexCheckDartShoot).targetVeh) Then
                        DartsList(indexCheckDartShoot).PTFXFlight = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", DartsList(indexCheckDartShoot).dart, 0, 0, 0.1, 0, 0, 0, 0.5)
                        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_lows_grenade_explosion_r", Player.Character)
                    ElseIf Exists(DartsList(indexCheckDartShoot).targetSuperGuy) Then
                        DartsList(indexCheckDartShoot).PTFXFlight = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", DartsList(indexCheckDartShoot).dart, 0, 0, 0.1, 0, 0, 0, 0.5)
                        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_lows_grenade_explosion_r", Player.Character)
                    End If
                    ' The dart is detached, made visible and added to LaunchedDartsList. From then
                    ' on searchDartsTargets will not reassign it.
                    DartsList(indexCheckDartShoot).dart.Detach()
                    DartsList(indexCheckDartShoot).readyToBlowUp = False
                    DartsList(indexCheckDartShoot).dart.Visible = True
                    LaunchedDartsList.Add(DartsList(indexCheckDartShoot))
                End If
                indexCheckDartShoot += 1
                ' After the last dart the sequence returns to idle.
                If indexCheckDartShoot > DartsList.Count - 1 Then indexCheckDartShoot = -1
            End If
        End If
    End Sub
#End Region
End Class
