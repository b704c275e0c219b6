Imports GTA

''' <summary>
''' Tests measure weapons by counting native call lines per name, and read HUD draws from frame
''' text.
''' </summary>
Public Class WeaponTests
    Private Shared Function Calls(host As GameHost, name As String) As Integer
        ' A line counts only if it starts with the name plus "(", so another call whose name
        ' merely begins with the same text is not counted.
        Return host.Engine.NativeLog.Where(Function(l) l.StartsWith(name & "(")).Count()
    End Function

    <Fact>
    Public Sub TheCannonFiresWhileAimingAndAttackingAndHeatSlowsIt()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("hold Aim", "hold Attack", "tick 30")
        ' "cool" counts shots in the first 30 ticks. After 300 more ticks of holding, "hot" counts
        ' only the next 30 ticks by subtracting the earlier total.
        Dim cool As Integer = Calls(host, "FIRE_SINGLE_BULLET")
        host.Run("tick 300")
        Dim before As Integer = Calls(host, "FIRE_SINGLE_BULLET")
        host.Run("tick 30")
        Dim hot As Integer = Calls(host, "FIRE_SINGLE_BULLET") - before
        Assert.True(cool >= 6, cool.ToString())
        ' At least 6 shots while cool and at most 4 when hot shows the slowdown. Each count is
        ' passed as the assert message.
        Assert.True(hot <= 4, hot.ToString())
    End Sub

    <Fact>
    Public Sub DartsLockOnAPedOnTheCrosshairAndHitIt()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn ped m_y_cop -0.7 15 1", "key D2", "hold Aim", "tick 20")
        Dim cop As Ped = host.Engine.Peds.Last()
        ' The cop at X -0.7 sits on the crosshair, so after 20 ticks of aiming the first lock-step
        ' texture must be drawn with these exact numbers.
        Assert.Contains(host.TextureId("TargetHUD_step_1.png") & " 640 356.98 75 75", host.Run("frame"))
        host.Run("key NumPad0", "tick 40")
        ' NumPad0 fires. The log must then show DAMAGE_CHAR on the cop with 150 and 1, and the cop
        ' must be dead.
        Assert.Contains("DAMAGE_CHAR(" & cop.ToString() & ", 150, 1)", host.Engine.NativeLog)
        Assert.True(cop.isDead)
    End Sub

    <Fact>
    Public Sub RocketsLockOnAVehicleAndBlowIt()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn car sultan 0 30 0", "key D3", "hold Aim", "tick 20", "key NumPad0", "tick 80")
        Dim car As Vehicle = host.Engine.Vehicles.Last()
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("ADD_EXPLOSION"))
        ' Car health below 1000 counts as damage from the explosion.
        Assert.True(car.Health < 1000)
    End Sub

    <Fact>
    Public Sub RocketsLockOnAVehicleAndAnEnemyUnderTheAimTogether()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("key F12", "tick", "spawn car sultan 0 30 0")
        Dim car As Vehicle = host.Engine.Vehicles.Last()
        Dim enemy As Ped = host.Engine.Peds.Single(Function(p) p.Model.Name = "im_drone")
        ' Held above the line of the car's rocket, so each rocket reaches only its own target.
        enemy.Position = New Vector3(-0.7, 12, 3.2)
        enemy.FreezePosition = True
        Dim health As Integer = enemy.Health
        ' One lock and one launch must hurt both targets. The frozen drone's health is compared
        ' with its value before firing.
        host.Run("key D3", "hold Aim", "tick 20", "key NumPad0", "tick 80")
        Assert.True(car.Health < 1000)
        Assert.True(enemy.Health < health)
    End Sub

    <Fact>
    Public Sub TheHandRepulsorPushesAndBurnsThePedInFront()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn ped m_y_street_01 0 10 1", "key D4", "hold Aim", "tick 5", "key NumPad0", "tick 25")
        Dim ped As Ped = host.Engine.Peds.Last()
        Assert.True(ped.isOnFire)
        Assert.True(ped.isRagdoll)
        ' The ped started at Y 10, so ending beyond 10 means the repulsor pushed it away.
        Assert.True(ped.Position.Y > 10)
    End Sub

    <Fact>
    Public Sub ARocketOnAHelicopterDamagesIt()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn car maverick 0 20 1", "key D3", "hold Aim", "tick 20", "key NumPad0", "tick 80")
        Assert.True(host.Engine.Vehicles.Last().Health < 1000)
    End Sub
End Class
