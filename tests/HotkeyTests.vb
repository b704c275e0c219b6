Imports GTA

Public Class HotkeyTests
    <Fact>
    Public Sub InvincibleNeverWantedAndTheSpawnKeys()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' The wanted level is set straight on the player, so after F6 and F7 the test can see it
        ' drop to 0 and every proof turn on.
        host.Engine.Player.WantedLevel = 3
        host.Run("key F6", "key F7", "tick")
        Assert.Equal(0, host.Engine.Player.WantedLevel)
        Assert.All(host.Character.Proofs, Sub(p) Assert.True(p))
        ' F11 and F12 spawn peds of im_mark2 and im_drone, and exactly two blips may point at
        ' peds.
        host.Run("key F11", "tick", "key F12", "tick")
        Dim models = host.Engine.Peds.Select(Function(p) p.Model.Name).ToList()
        Assert.Contains("im_mark2", models)
        Assert.Contains("im_drone", models)
        Assert.Equal(2, host.Engine.Blips.Where(Function(b) TypeOf b.Target Is Ped).Count())
    End Sub

    <Fact>
    Public Sub MaskLastArmorAndCameraSwitch()
        Dim host = GameHost.Started()
        ' Equipping row 1 and then row 2 makes row 1 the last armor, so L must give its model
        ' im_mark2.
        host.Equip(1)
        host.Equip(2)
        ' M changes component 0 from drawable 1 to 2.
        Assert.Equal(1, host.Native(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", host.Character, 0))
        host.Run("key M")
        Assert.Equal(2, host.Native(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", host.Character, 0))
        host.Run("key L", "tick")
        Assert.Equal("im_mark2", host.Character.Model.Name)
        ' V hides the character and makes a camera active, and a second V shows the character
        ' again.
        host.Run("key V", "tick")
        Assert.False(host.Character.Visible)
        Assert.NotNull(host.Engine.ActiveCamera)
        host.Run("key V", "tick")
        Assert.True(host.Character.Visible)
    End Sub

    <Fact>
    Public Sub WeaponKeysSwitchGunAndTheSelectorSetTheWeapon()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' D2 gives darts, the second of WeaponShown's list, and X steps on to rockets. After D5,
        ' one X gives Bullets, the first entry, so X wraps.
        host.Run("key D2", "tick")
        Assert.Equal("darts", host.WeaponShown())
        host.Run("key X", "tick")
        Assert.Equal("rockets", host.WeaponShown())
        host.Run("key D5", "key X", "tick")
        Assert.Equal("Bullets", host.WeaponShown())
        ' While Q is held the selector takes control from the player and draws wselect, and a
        ' mouse move of 1 0 picks darts. Releasing Q gives control back.
        host.Run("hold Q", "mouse 1 0", "tick")
        Assert.False(host.Engine.Player.CanControlCharacter)
        Assert.Contains(host.TextureId("HUD 1\wselect.png"), host.Run("frame"))
        Assert.Equal("darts", host.WeaponShown())
        host.Run("release Q")
        Assert.True(host.Engine.Player.CanControlCharacter)
    End Sub
End Class
