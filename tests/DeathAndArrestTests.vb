Imports GTA

Public Class DeathAndArrestTests
    ' At this spot the nearest police station is here and the nearest hospital is elsewhere.
    Private Const Spot As String = "pos -790 880 6"

    <Fact>
    Public Sub AfterDeathThePlayerIsAtTheNearestHospitalWithTheArmorHealth()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run(Spot, "tick")
        host.Me1.Health = 0
        For i As Integer = 1 To 200
            If host.Me1.Position.DistanceTo(New Vector3(-420, 310, 5)) < 0.1 Then Exit For
            host.Run("tick")
        Next
        Assert.Equal(New Vector3(-420, 310, 5), host.Me1.Position)
        host.Run("tick 2")
        Assert.Equal(1000, host.Me1.Health)
    End Sub

    <Fact>
    Public Sub AfterAnArrestThePlayerIsAtTheNearestPoliceStation()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run(Spot, "tick", "pos -700 800 6", "arrest", "tick 80")
        Assert.Equal(New Vector3(-790, 880, 6), host.Me1.Position)
        Assert.Equal(1000, host.Me1.Health)
    End Sub
End Class
