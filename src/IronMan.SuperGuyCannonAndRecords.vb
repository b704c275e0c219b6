' Runs the Super Guy cannon fire each tick and declares plain record classes for armor settings,
' blips, sounds, melee targets, map points and a dart target HUD marker. shootCannonTick counts
' down a shared interval and picks an aim point from the primary target, the secondary target or
' straight ahead. It then fires through game natives, with effects for each cannon enabled in the
' current armor. It reads TArmor's cannon flags and damage values and updates its super cannon
' countdown. TTargetHUD instances add themselves to targetsListDarts when built and remove
' themselves in tick once their dart loses its target; tick also refreshes their screen position,
' health text and draw flag.
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Windows.Forms.Application
Imports System.Reflection.BindingFlags
Imports System.Drawing.Imaging
Imports GTA

Partial Public Class IronMan
    Inherits Script
    Partial Private Class TSuperGuy

        ''' <summary>
        ''' Called every tick and fires at most once per elapsed timeIntervalShootCannon, only while
        ''' heli is Nothing and p is neither ragdolled nor getting up; the two cannon effects are
        ''' stopped on every call that gets past the heli check.
        ''' </summary>
        Public Sub shootCannonTick() 'Super Guy fire cannon
            If heli IsNot Nothing Then Exit Sub
            stopPTFX(ptfxCannon)
            stopPTFX(ptfxCannonMuz)
            If p.isRagdoll Then Exit Sub
            If p.isGettingUp Then Exit Sub
            ' The interval is reset to 20 as soon as it runs out, before the range checks below,
            ' so a shot skipped by those checks still waits a full interval.
            If timeIntervalShootCannon <= 0 Then
                timeIntervalShootCannon = 20
                ' The shot origin is the given bone's position pushed 2 units along p's facing
                ' direction.
                Dim inicio As Vector3 = p.GetBonePosition(CType(15873, Bone)) + (p.Direction * 2)
                Dim coordTarget As Vector3
                Dim coordFixTarget As Vector3
                If targetPed IsNot Nothing Then
                    ' The primary target is only fired at within 5 units of height difference and
                    ' 50 units of distance.
                    If Math.Abs(targetPed.Position.Z - p.Position.Z) > 5 Then Exit Sub
                    If targetPed.Position.DistanceTo(p.Position) > 50 Then Exit Sub
                    ' The aim point lies 100 units beyond the target, on the line from p through
                    ' it.
                    coordTarget = targetPed.Position + Vector3.Normalize(targetPed.Position - p.Position) * 100
                    ' Around then scatters the aim point by ten times the target's speed, so a
                    ' target moving at 2 units/s gets a 20-unit radius and a still one gets none.
                    coordFixTarget = coordTarget.Around(targetPed.Velocity.DistanceTo(Vector3.Zero) * 10)
                ElseIf targetPedSecondary IsNot Nothing Then
                    ' A secondary target beyond 65 units is dropped for good rather than skipped.
                    If targetPedSecondary.Position.DistanceTo(p.Position) > 65 Then targetPedSecondary = Nothing : Exit Sub
                    ' A secondary target whose height difference is more than half its distance is
                    ' only skipped this time; at 40 units away, more than 20 units of height skips
                    ' it.
                    If Math.Abs(targetPedSecondary.Position.Z - p.Position.Z) > targetPedSecondary.Position.DistanceTo(p.Position) * 0.5 Then Exit Sub
                    coordTarget = targetPedSecondary.Position + Vector3.Normalize((targetPedSecondary.Position + Vector3.WorldDown * CSng(TRandom.NextDouble) * 1.5F) - p.Position) * 70
                    coordFixTarget = coordTarget.Around(2)
                    ' Metadata.shootingSG marks the ped, so for peds of this type the task clear
                    ' and the order to shoot back at p happen only once.
                    If targetPedSecondary.PedType = CType(2, PedType) AndAlso Not targetPedSecondary.Metadata.shootingSG Then
                        targetPedSecondary.Metadata.shootingSG = True
                        targetPedSecondary.Task.ClearAllImmediately()
                        targetPedSecondary.Task.ShootAt(p, CType(3, ShootMode))
                    End If
                Else
                    ' With no target, the shot goes straight ahead, 300 units from the origin.
                    coordFixTarget = inicio + (p.Direction * 300)
                End If
                ' rot.X is the pitch of the shot; it is added to -90 to tilt the bullet trace
                ' effect to match.
                Dim rot As Vector3 = Helper.DirectionToRotation(Vector3.Normalize(coordFixTarget - inicio), 0)
                ' The super cannon keeps its own countdown, reduced only on ticks where the main
                ' interval has run out and reset to 50 after each burst.
                If armor.timeWaitShootSuperCannon > 0 Then armor.timeWaitShootSuperCannon -= intervalFix()
                If Not armor.AIM_Robot Then
                    If armor.superCannon AndAlso armor.timeWaitShootSuperCannon <= 0 Then
                        armor.timeWaitShootSuperCannon = 50
                        ' A super cannon burst fires five bullets along the same line with
                        ' superCannon_Power, with one muzzle effect and one sound.
                        GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "muz_machine", p, -0.2, 0.28, 0.8, 0, 0, 90.0, 0.5)
                        GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", p, -0.2, 0.28, 0.8, -90.0 + rot.X, 0, 0, 1.0)
                        GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.superCannon_Power)
                        GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.superCannon_Power)
                        GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.superCannon_Power)
                        GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.superCannon_Power)
                        GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.superCannon_Power)
                        GTA.Native.Function.Call("PLAY_SOUND_FROM_position", -1, "shotgun_fire", inicio.X, inicio.Y, inicio.Z)
                    End If
                    ' The effect offset depends on whether a weapon set is chosen.
                    If armor.handCannon OrElse armor.shoulderCannon Then
                        If armor.weaponSet = eWeaponSet.NONE Then
                            GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "muz_machine", p, -0.15, 0, 0.7, 0, 0, 90.0, 0.5)
                            GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", p, -0.15, 0, 0.7, -90.0 + rot.X, 0, 0, 1.0)
                        Else
                            GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "muz_machine", p, -0.2, 0.28, 0.8, 0, 0, 90.0, 0.5)
                            GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", p, -0.2, 0.28, 0.8, -90.0 + rot.X, 0, 0, 1.0)
                        End If
                        ' Hand and shoulder cannons each fire their own bullet and sound, so with
                        ' both enabled one interval gives two shots.
                        If armor.handCannon Then
                            GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.handCannon_Damage)
                            GTA.Native.Function.Call("PLAY_SOUND_FROM_position", -1, "shotgun_fire", inicio.X, inicio.Y, inicio.Z)
                        End If
                        If armor.shoulderCannon Then
                            GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, armor.shoulderCannon_Damage)
                            GTA.Native.Function.Call("PLAY_SOUND_FROM_position", -1, "shotgun_fire", inicio.X, inicio.Y, inicio.Z)
                        End If
                    End If
                Else
                    ' AIM_Robot armors ignore the cannon flags and fire a single bullet with fixed
                    ' damage 50 from their own offset.
                    GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "muz_machine", p, 0, 0.2, 0.5, 0, 0, 90.0, 0.5)
                    GTA.Native.Function.Call(Of Integer)("trigger_PTFX_ON_ped", "wpn_bullet_trace", p, 0, 0.2, 0.5, -90.0 + rot.X, 0, 0, 1.0)
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", inicio.X, inicio.Y, inicio.Z, coordFixTarget.X, coordFixTarget.Y, coordFixTarget.Z, 50)
                    GTA.Native.Function.Call("PLAY_SOUND_FROM_position", -1, "shotgun_fire", inicio.X, inicio.Y, inicio.Z)
                End If
            Else
                timeIntervalShootCannon -= intervalFix()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Holds the settings for one armor; shootCannonTick reads its cannon flags, damage values and
    ''' weaponSet. With the defaults, only the hand cannon is enabled.
    ''' </summary>
    Private Class TArmor
        Public name As String = ""
        Public file_name As String = ""
        Public model As GTA.Model
        Public anim_group As String = "move_player"
        Public removeHair As Boolean = True
        Public removeHead As Boolean = False
        ''' <summary>
        ''' Holds 11 entries, indexes 0 to 10.
        ''' </summary>
        Public component_Var(10) As Short
        Public bMaskEquipped As Boolean = True
        Public mask_component_var_id As Short = 0
        Public mask_component_var_value As Short = 0
        Public enemy As Boolean = False
        Public ally As Boolean = False
        ''' <summary>
        ''' shootCannonTick compares this with eWeaponSet.NONE to choose the cannon effect offset.
        ''' </summary>
        Public weaponSet As Short = 0
        Public img_preview As String = ""
        Public drawTexture As Boolean = False
        Public texMenu As GTA.Texture
        Public AIM_Robot As Boolean = False
        Public cannonHandOffset As Vector3
        Public cannonShoulderOffset As Vector3
        Public superCannonShoulderOffset As Vector3
        Public superCannon As Boolean = False
        Public shoulderCannon As Boolean = False
        Public handCannon As Boolean = True
        Public handCannon_ShootInterval As Double = 20.0
        Public shoulderCannon_ShootInterval As Double = 10.0
        Public superCannon_ShootInterval As Double = 100.0
        Public handCannon_Damage As Short = 100
        Public shoulderCannon_Damage As Short = 100
        Public superCannon_Power As Short = 100
        ''' <summary>
        ''' Time left before the next super cannon burst; shootCannonTick counts it down and sets it
        ''' to 50 after a burst.
        ''' </summary>
        Public timeWaitShootSuperCannon As Double = 0
        Public bHandThrusters As Boolean = True
        Public bFootThrusters As Boolean = True
        Public bBackThrusters As Boolean = False
        Public bThrustersSound As Boolean = True
        Public back_rep_x_off As Double = 0.15
        Public back_rep_y_off As Double = -0.2
        Public back_rep_z_off As Double = -0.16
        Public back_rep_x_rot_off As Double = 0.0
        Public back_rep_y_rot_off As Double = 0.0
        Public back_rep_z_rot_off As Double = 192.0
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Pairs a ped or vehicle with its blip.
    ''' </summary>
    Private Class TEnemyBlip
        Public p As Ped = Nothing
        Public v As Vehicle = Nothing
        Public blip As GTA.Blip = Nothing
        Public Sub New()
        End Sub
    End Class
    Private Class TGameSounds
        Public id As Integer = 0
        Public timeWait As Double = 0
        Public Sub New()
        End Sub
    End Class
    Private Class meleeAffected
        Public p As Ped = Nothing
        Public v As Vehicle = Nothing
        Public bApplyforce As Boolean = False
        Public Sub New()
        End Sub
    End Class
    Private Class TTowerLights
        Public l As GTA.Object = Nothing
        Public pos As Vector3
        Public rot As Vector3
        ''' <summary>
        ''' Stores position and rotation only; l stays Nothing after construction.
        ''' </summary>
        Public Sub New(p As Vector3, r As Vector3)
            pos = p
            rot = r
        End Sub
    End Class
    Private Class THospital
        Public pos As Vector3
        Public heading As Double
        Public Sub New()
        End Sub
    End Class

    Private Class TPoliceStation
        Public pos As Vector3
        Public heading As Double
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Screen marker for one dart's target, showing its health text once its point is visible.
    ''' </summary>
    Private Class TTargetHUD
        Public pos As GTA.Vector2
        Public status As Short = 0
        Public timerChangeStatus As DateTime
        Public dart As TDarts
        Public bDrawTarget As Boolean = False
        ''' <summary>
        ''' Copied from the dart at construction and not changed here, so bTargetPed fixes whether
        ''' tick treats the target as a ped or a vehicle.
        ''' </summary>
        Dim targetPed As Ped = Nothing
        Dim bTargetPed As Boolean = False
        Public health As String = ""
        Public Sub New(d As TDarts)
            dart = d
            timerChangeStatus = Now
            status = 0
            ' Registers itself in targetsListDarts; tick removes it again.
            targetsListDarts.Add(Me)
            ' Errors while reading the dart's targets are swallowed, leaving targetPed Nothing so
            ' tick falls back to the vehicle.
            Try
                If d.target IsNot Nothing Then
                    targetPed = d.target
                ElseIf d.targetSuperGuy IsNot Nothing Then
                    targetPed = d.targetSuperGuy
                End If
            Catch ex As Exception
            End Try
            bTargetPed = targetPed IsNot Nothing
        End Sub
        Public Sub tick()
            Try
                Dim coord As Vector3 = Vector3.Zero
                Dim health_max As Short
                Dim bc As Boolean = False
                ' The marker removes itself once the dart is no longer ready or has lost all three
                ' targets.
                If dart.targetReady = False OrElse (dart.target Is Nothing AndAlso dart.targetSuperGuy Is Nothing AndAlso dart.targetVeh Is Nothing) Then targetsListDarts.Remove(Me) : Exit Sub
                If bTargetPed AndAlso targetPed IsNot Nothing Then 'True = is Ped , False = is Vehicle
                    ' A ped with negative health also removes the marker.
                    If targetPed.Health < 0 Then targetsListDarts.Remove(Me) : Exit Sub
                    coord = targetPed.GetBonePosition(Bone.Head)
                    ' For a ped, the raw Health value is shown with a percent sign.
                    health_max = targetPed.Health
                    bc = True
                ElseIf dart.targetVeh IsNot Nothing Then
                    coord = dart.targetVeh.Position
                    ' Sums body, engine and petrol tank health and scales by 100/3000; 1000, 1000
                    ' and 500 give 2500*100/3000, about 83.3, which is stored in the Short as 83.
                    health_max = (dart.targetVeh.Health + dart.targetVeh.EngineHealth + dart.targetVeh.PetrolTankHealth) * 100 / 3000
                    bc = True
                Else
                    targetsListDarts.Remove(Me) : Exit Sub
                End If
                ' Negative values are shown as 0.
                If health_max < 0 Then health_max = 0
                health = health_max & " %"
                ' The marker is drawn only when isCoordVisible accepts the point; any exception in
                ' the block also hides it.
                If bc AndAlso myNatives.isCoordVisible(coord, 1.0) Then
                    pos = myNatives.CoordToScreen(coord)
                    bDrawTarget = True
                Else
                    bDrawTarget = False
                End If
            Catch
                bDrawTarget = False
            End Try
            ' Status moves from 0 to 1 once 250 ms have passed since construction, and then stays
            ' 1.
            If status = 0 Then
                If Now.Subtract(timerChangeStatus).TotalMilliseconds > 250 Then
                    status = 1
                End If
            End If
        End Sub
    End Class

End Class
