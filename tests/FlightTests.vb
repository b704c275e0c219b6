Imports GTA

Public Class FlightTests
    ''' <summary>Mark III on, taken off and hovering.</summary>
    Private Shared Function Hovering(Optional settings As String = Nothing) As GameHost
        ' Jump held for 14 ticks takes off, and the 10 ticks after release let the hover settle.
        Dim host = GameHost.Started(settings)
        host.Equip(2)
        host.Run("hold Jump", "tick 14", "release Jump", "tick 10")
        Return host
    End Function

    <Fact>
    Public Sub HoldingJumpTakesOffTheMoveKeysSteerAndJumpAgainLandsWithFallDamage()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("hold Jump", "tick 14", "release Jump", "tick")
        ' Flight seats the character in a vehicle of model faggio, so a null CurrentVehicle means
        ' the flight has ended, which is how this test and the others check it.
        Assert.Equal("faggio", host.Character.CurrentVehicle.Model.Name)
        host.Run("hold MoveLeft", "tick 20", "release MoveLeft")
        ' Heading 0 faces +Y, so moving left goes toward negative X.
        Assert.True(host.Character.Position.X < -1)
        ' After this sequence the test checks both forward distance (Y above 10) and height (Z
        ' above 20).
        host.Run("hold Sprint", "tick 60", "release Sprint", "hold MoveForward", "tick 20", "release MoveForward")
        Assert.True(host.Character.Position.Y > 10)
        Assert.True(host.Character.Position.Z > 20)
        host.Run("hold Jump", "tick 14", "release Jump")
        Assert.Null(host.Character.CurrentVehicle)
        ' Up to 100 ticks of falling until Z is below 1.5, then 5 more ticks so the landing can be
        ' handled before the log is read.
        For i As Integer = 1 To 100
            If host.Character.Position.Z < 1.5 Then Exit For
            host.Run("tick")
        Next
        host.Run("tick 5")
        Assert.True(host.Character.Position.Z < 1.5)
        ' Fall damage is seen as a DAMAGE_CHAR native call on this character in the engine's
        ' native log.
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("DAMAGE_CHAR(" & host.Character.ToString()))
    End Sub

    <Fact>
    Public Sub WaterEndsTheFlight()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("hold Jump", "tick 14", "release Jump", "tick")
        ' Putting the flight vehicle at Z -2 is what this test counts as reaching water.
        host.Character.CurrentVehicle.Position = New Vector3(0, 0, -2)
        host.Run("tick")
        Assert.Null(host.Character.CurrentVehicle)
        Assert.True(host.Character.isRagdoll)
    End Sub

    <Fact>
    Public Sub HeldMoveForwardSpeedsPastTheFastSpeedIntoTheFastPose()
        ' speedFast is lowered to 30 through the settings file, so held MoveForward should pass it
        ' within 90 ticks, and the state output should then name the free_fall_fast pose.
        Dim host = Hovering("[general]" & vbLf & "speedFast=30" & vbLf)
        host.Run("hold MoveForward", "tick 90")
        Assert.True(host.Character.CurrentVehicle.Speed > 30)
        Assert.Contains("free_fall_fast", host.Run("state"))
    End Sub

    <Fact>
    Public Sub TheMouseTurnsTheFlight()
        Dim host = Hovering()
        ' A positive mouse X for 30 ticks must turn the forward flight toward +X by more than 3
        ' units.
        host.Run("hold MoveForward", "tick 30", "mouse 0.3 0", "tick 30")
        Assert.True(host.Character.Position.X > 3)
    End Sub

    <Fact>
    Public Sub DivingIntoTheGroundEndsTheFlight()
        Dim host = Hovering()
        ' Two downward mouse moves pitch the flight toward the ground; 20 ticks after releasing
        ' MoveForward the ground must have ended the flight.
        host.Run("hold MoveForward", "tick 60", "mouse 0 0.6", "tick", "mouse 0 0.6", "tick", "release MoveForward", "tick 20")
        Assert.Null(host.Character.CurrentVehicle)
    End Sub
End Class
