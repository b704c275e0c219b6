''' <summary>
''' These tests switch the host to gamepad input with "pad on" and press each button as "pad NAME
''' on" and release it with "pad NAME off", with ticks in between. The few ticks left after each
''' release keep one press from being read twice. The checks read the frame text, the character
''' position, the weapon the HUD shows, or the engine's native log.
''' </summary>
Public Class GamepadTests
    <Fact>
    Public Sub BothBumpersToggleTheMenuWhichTheDPadAndADrive()
        Dim host = GameHost.Started()
        ' Both bumpers held together for 12 ticks open the main menu.
        host.Run("pad on", "pad BUMPER_LEFT on", "pad BUMPER_RIGHT on", "tick 12", "pad BUMPER_LEFT off", "pad BUMPER_RIGHT off")
        Assert.Contains("Armors", host.Run("frame"))
        ' One D-pad Down and then A on that row must switch "Invincible Iron Man" to On.
        host.Run("pad DPAD_DOWN on", "tick", "pad DPAD_DOWN off", "tick 6", "pad A on", "tick", "pad A off", "tick 6")
        Assert.Contains("Invincible Iron Man: On", host.Run("frame"))
        host.Run("pad B on", "tick", "pad B off", "tick 6")
        Assert.DoesNotContain("Armors", host.Run("frame"))
    End Sub

    <Fact>
    Public Sub TheDPadMovesThroughTheTower()
        Dim host = GameHost.Started()
        ' From 60 40 1, D-pad right must move the character to the tower point 24 56 222, and
        ' D-pad left then moves it to 42 56 222.
        host.Run("pad on", "pos 60 40 1", "tick", "pad DPAD_RIGHT on", "tick", "pad DPAD_RIGHT off")
        Assert.Equal(New GTA.Vector3(24, 56, 222), host.Character.Position)
        host.Run("tick 6", "pad DPAD_LEFT on", "tick", "pad DPAD_LEFT off")
        Assert.Equal(New GTA.Vector3(42, 56, 222), host.Character.Position)
    End Sub

    <Fact>
    Public Sub DPadLeftAndRightStepTheWeaponOnce()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' Steps follow WeaponShown's list order. Right from Bullets gives darts and left goes back
        ' to Bullets. Left from Bullets, the first entry, wraps to rep_chest, the last.
        host.Run("pad on", "pad DPAD_RIGHT on", "tick", "pad DPAD_RIGHT off", "tick 6")
        Assert.Equal("darts", host.WeaponShown())
        host.Run("pad DPAD_LEFT on", "tick", "pad DPAD_LEFT off", "tick 6")
        Assert.Equal("Bullets", host.WeaponShown())
        host.Run("pad DPAD_LEFT on", "tick", "pad DPAD_LEFT off", "tick 6")
        Assert.Equal("rep_chest", host.WeaponShown())
    End Sub

    <Fact>
    Public Sub TheTriggersAimAndFireTheCannon()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' With both triggers held for 20 ticks, the cannon shot appears in the native log as
        ' FIRE_SINGLE_BULLET.
        host.Run("pad on", "pad TRIGGER_LEFT on", "pad TRIGGER_RIGHT on", "tick 20")
        Assert.Contains(host.Engine.NativeLog, Function(l) l.StartsWith("FIRE_SINGLE_BULLET("))
    End Sub

    <Fact>
    Public Sub TheRightStickAutoAimsAtAPedBesideTheCrosshair()
        Dim host = GameHost.Started()
        host.Equip(2)
        host.Run("spawn ped m_y_street_01 8 20 1", "pad on", "pad TRIGGER_LEFT on", "tick 5")
        Dim ped As GTA.Ped = host.Engine.Peds.Last()
        ' The right stick is pushed for 3 ticks and centred, and the character's heading must then
        ' lie within 10 degrees of the heading to the ped, which DirectionToHeading gives from
        ' their position difference.
        host.Run("stick 0 0 20 0", "tick 3", "stick 0 0 0 0", "tick 10")
        Dim toPed As Single = GTA.Helper.DirectionToHeading(ped.Position - host.Character.Position)
        Assert.True(Math.Abs(host.Character.Heading - toPed) < 10, host.Character.Heading & " vs " & toPed)
    End Sub
End Class
