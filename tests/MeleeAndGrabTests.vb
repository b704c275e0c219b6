Imports GTA

''' <summary>
''' Each test starts a host, calls Equip(2), then drives a melee or grab through scripted input.
''' Results are checked on the engine's peds and vehicles, or in the native log.
''' </summary>
Public Class MeleeAndGrabTests
    <Fact>
    Public Sub TheKickKnocksThePedInFrontAndThePunchHitsTheCarInFront()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn ped m_y_street_01 0 1.2 1", "key K", "tick 20")
        Dim ped As Ped = host.Engine.Peds.Last()
        Assert.True(ped.isRagdoll)
        ' The ped was spawned at Y 1.2, so ending beyond 1.5 means the kick moved it more than 0.3
        ' units forward.
        Assert.True(ped.Position.Y > 1.5)
        host.Run("spawn car sultan 0 3.8 0", "key J", "tick 20")
        Dim car As Vehicle = host.Engine.Vehicles.Last()
        ' The punch is checked only through the native log: some call line must start with
        ' DAMAGE_CAR( followed by the car's string form.
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("DAMAGE_CAR(" & car.ToString()))
    End Sub

    <Fact>
    Public Sub AGrabbedCarIsThrownAtTheAimedPed()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn car sultan 0 2.5 0", "hold B", "tick 2", "release B", "tick 5")
        Dim car As Vehicle = host.Engine.Vehicles.Last()
        Assert.True(car.isAttachedSomewhere)
        host.Run("spawn ped m_y_street_01 -10 20 1", "hold Aim", "tick 10")
        Dim ped As Ped = host.Engine.Peds.Last()
        host.Character.Heading = Helper.DirectionToHeading(ped.Position - host.Character.Position)
        host.Run("tick 5", "hold Attack", "tick 2", "release Attack", "release Aim")
        Assert.False(car.isAttachedSomewhere)
        Dim towardPed As Vector3 = Vector3.Normalize(ped.Position - car.Position)
        ' Comparing unit vectors ignores how fast the car flies, so the test does not depend on
        ' throw speed. A distance under 0.3 between them means the car moves roughly toward the
        ' ped.
        Assert.True(Vector3.Normalize(car.Velocity).DistanceTo(towardPed) < 0.3)
    End Sub

    <Fact>
    Public Sub AGrabbedLampPoleSwingsAtThePedsInFront()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn object bm_nylamp1 0 0.8 1", "hold B", "tick 2", "release B", "tick 5")
        host.Run("spawn ped m_y_street_01 0 2 1", "hold Attack", "tick 2", "release Attack", "tick")
        Dim ped As Ped = host.Engine.Peds.Last()
        Assert.True(ped.isRagdoll)
        ' The lamp swing must leave the ped ragdolled with health exactly 150.
        Assert.Equal(150, ped.Health)
    End Sub
End Class
