Imports GTA

''' <summary>
''' Tests summon an enemy with F12 and an ally with F11, move them close to the player and run
''' ticks. They then read the native log and blips.
''' </summary>
Public Class SuperGuyTests
    Private Shared Function Drones(host As GameHost) As List(Of Ped)
        ' Filtering by model name keeps spawned street peds and cops out of the drone count.
        Return host.Engine.Peds.Where(Function(p) p.Model.Name = "im_drone").ToList()
    End Function

    <Fact>
    Public Sub AnEnemyComesShootsAndLaunchesRocketsAtThePlayer()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("key F12", "tick")
        Dim enemy As Ped = Drones(host).Single()
        ' The enemy appears over 100 units away, so it is moved to (0, 40, 1) for its attacks to
        ' show within the ticks run.
        Assert.True(enemy.Position.DistanceTo(host.Character.Position) > 100)
        enemy.Position = New Vector3(0, 40, 1)
        host.Run("tick 40")
        ' A shot counts only if its log line ends in ", 50)", the last argument of the call.
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("FIRE_SINGLE_BULLET(") AndAlso l.EndsWith(", 50)"))
        host.Run("tick 150")
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("START_PTFX_ON_OBJ(""weap_rocket_player"""))
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("ADD_EXPLOSION("))
    End Sub

    <Fact>
    Public Sub AnAllyTargetsTheEnemyAndAKilledSuperGuyExplodesAndGoes()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("key F12", "key F11", "tick")
        Dim enemy As Ped = Drones(host).Single()
        Dim ally As Ped = host.Engine.Peds.Single(Function(p) p.Model.Name = "im_mark2")
        enemy.Position = New Vector3(0, 40, 1)
        ally.Position = New Vector3(0, 20, 1)
        host.Run("tick 30")
        ' Shots aimed past the enemy, away from the player, come from the ally.
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("FIRE_SINGLE_BULLET(") AndAlso Double.Parse(l.Split(","c)(4), Globalization.CultureInfo.InvariantCulture) > 100)
        ' Health 0 kills the enemy. After 110 ticks exactly one ped blip remains, and 210 ticks
        ' later the destroy effect must be logged on the dead enemy.
        enemy.Health = 0
        host.Run("tick 110")
        Assert.Equal(1, host.Engine.Blips.Where(Function(b) TypeOf b.Target Is Ped).Count())
        host.Run("tick 210")
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("START_PTFX_ON_PED(""exp_ship_destroy"", " & enemy.ToString()))
    End Sub

    <Fact>
    Public Sub KillingMoreThanTwentyCopsRaisesTheWantedLevelAndSendsASuperGuy()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Engine.Player.WantedLevel = 1
        ' Twenty-one cops, one more than twenty, are spawned 3 units apart along X at Y 50. Each
        ' is marked PedType.Cop by hand.
        For i As Integer = 1 To 21
            host.Run("spawn ped m_y_cop " & i * 3 & " 50 1")
            host.Engine.Peds.Last().PedType = PedType.Cop
        Next
        host.Run("tick 105")
        ' After 105 ticks the wanted level has risen from 1 to 2, and the 21 cops give 21 blips of
        ' color 6.
        Assert.Equal(2, host.Engine.Player.WantedLevel)
        Assert.Equal(21, host.Engine.Blips.Where(Function(b) b.Color = CType(6, BlipColor)).Count())
        ' Health -1 kills every cop at once. The next 105 ticks must raise the level to 3 and
        ' bring exactly one drone.
        For Each cop In host.Engine.Peds.Where(Function(p) p.PedType = PedType.Cop) : cop.Health = -1 : Next
        host.Run("tick 105")
        Assert.Equal(3, host.Engine.Player.WantedLevel)
        Assert.Single(Drones(host))
    End Sub

    <Fact>
    Public Sub TheCopBlipsGoWithTheWantedLevel()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Engine.Player.WantedLevel = 1
        host.Run("spawn ped m_y_cop 3 50 1")
        host.Engine.Peds.Last().PedType = PedType.Cop
        host.Run("tick 105")
        Assert.Single(host.Engine.Blips.Where(Function(b) b.Color = CType(6, BlipColor)))
        ' Dropping the wanted level to 0 must remove the single color-6 blip within 105 ticks.
        host.Engine.Player.WantedLevel = 0
        host.Run("tick 105")
        Assert.Empty(host.Engine.Blips.Where(Function(b) b.Color = CType(6, BlipColor)))
    End Sub
End Class
