Imports GTA

Public Class DeathAndArrestTests
    ' At this spot the nearest police station is here and the nearest hospital is elsewhere.
    Private Const Spot As String = "pos -790 880 6"

    <Fact>
    Public Sub AfterDeathThePlayerIsAtTheNearestHospitalWithTheArmorHealth()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run(Spot, "tick")
        host.Character.Health = 0
        ' The loop waits up to 200 ticks for a position within 0.1 of the hospital, and the assert
        ' after it then demands the exact point.
        For i As Integer = 1 To 200
            If host.Character.Position.DistanceTo(New Vector3(-420, 310, 5)) < 0.1 Then Exit For
            host.Run("tick")
        Next
        Assert.Equal(New Vector3(-420, 310, 5), host.Character.Position)
        ' Two more ticks pass before the armor's 1000 health is checked.
        host.Run("tick 2")
        Assert.Equal(1000, host.Character.Health)
    End Sub

    <Fact>
    Public Sub AfterAnArrestThePlayerIsAtTheNearestPoliceStation()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' The arrest happens at -700 800 6, yet the player must end at the first spot, -790 880 6,
        ' the police station the class comment names.
        host.Run(Spot, "tick", "pos -700 800 6", "arrest", "tick 80")
        Assert.Equal(New Vector3(-790, 880, 6), host.Character.Position)
        Assert.Equal(1000, host.Character.Health)
    End Sub
End Class
