Imports GTA

''' <summary>
''' Right after GameHost.Started the tower props and vehicle blips already exist. Other tests
''' teleport with "pos" and read prompts from the returned text.
''' </summary>
Public Class TowerTests
    <Fact>
    Public Sub NearTheTowerItsDoorsLightsCarAndHelicopterAppearWithBlips()
        Dim host = GameHost.Started()
        Assert.Equal(6, host.ObjectsOf("bm_wall_light_05").Count)
        Assert.Equal(2, host.ObjectsOf("corpdoor").Count)
        Assert.Single(host.ObjectsOf("ab_ritzglassdoor"))
        Assert.Single(host.ObjectsOf("nj01_garagedoor02"))
        ' Each blip becomes "model:name", so one string checks both the vehicle and its label.
        Dim names = host.Engine.Blips.Select(Function(b) b.Target.Model.Name & ":" & b.Name).ToList()
        Assert.Contains("supergt:Tony Stark's Car", names)
        Assert.Contains("maverick:Tony Stark's Helicopter", names)
    End Sub

    <Fact>
    Public Sub TheKeysMoveThePlayerBetweenThePointsOfTheTower()
        Dim host = GameHost.Started()
        ' The "tick 6" after each "pos" lets the script see the new spot before the prompt text is
        ' read.
        Assert.Contains("Press E to enter the Stark Tower.", host.Run("pos 60 40 1", "tick 6"))
        host.Run("key E")
        ' Each key teleports with no tick. E goes from the street to (24, 56, 222) and G to (42,
        ' 56, 222). E near (44, 50, 222) leads back to (70, 56, 1), T returns to the tower, and E
        ' near (30, 62, 222) reaches (14, 66, 232).
        Assert.Equal(New Vector3(24, 56, 222), host.Character.Position)
        host.Run("key G")
        Assert.Equal(New Vector3(42, 56, 222), host.Character.Position)
        host.Run("pos 44 50 222", "key E")
        Assert.Equal(New Vector3(70, 56, 1), host.Character.Position)
        host.Run("key T")
        Assert.Equal(New Vector3(24, 56, 222), host.Character.Position)
        host.Run("pos 30 62 222", "key E")
        Assert.Equal(New Vector3(14, 66, 232), host.Character.Position)
    End Sub

    <Fact>
    Public Sub TheArmorSelectorShowsTheTowerArmorsAndEquipsOrCancels()
        Dim host = GameHost.Started()
        Dim shown As String = host.Run("pos 12 60 232", "key E", "tick")
        Assert.Contains("show: A.I.M. - Armor selector", shown)
        Assert.Contains("show: Mark II", shown)
        ' While the selector shows, the player has no control and a camera is active. Equipping
        ' clears the camera, and the next E then C closes the selector and gives control back.
        Assert.False(host.Engine.Player.CanControlCharacter)
        Assert.NotNull(host.Engine.ActiveCamera)
        Assert.Contains("Mark III", host.Run("key Right", "tick 2"))
        host.Run("key E", "tick")
        Assert.Equal("im_mark3", host.Character.Model.Name)
        Assert.Null(host.Engine.ActiveCamera)
        host.Run("key E", "tick", "key C", "tick")
        Assert.DoesNotContain("A.I.M. - Armor selector", host.Run("frame"))
        Assert.True(host.Engine.Player.CanControlCharacter)
    End Sub

    <Fact>
    Public Sub AnActivatorEquipsItsArmorAndTheUnequipPointTakesItOff()
        Dim host = GameHost.Started()
        Assert.Contains("Press E to change to armor Mark III", host.Run("pos 7.3 59.5 232", "tick 6"))
        host.Run("key E", "tick")
        Assert.Equal("im_mark3", host.Character.Model.Name)
        ' Equipping makes the single checkpoint visible. The unequip point restores the "player"
        ' model and hides the checkpoint again.
        Assert.True(host.Engine.Checkpoints.Single().Visible)
        host.Run("pos 16 56 232", "tick 6", "key E", "tick")
        Assert.Equal("player", host.Character.Model.Name)
        Assert.False(host.Engine.Checkpoints.Single().Visible)
    End Sub

    <Fact>
    Public Sub WithTheSafeHouseTheSavePointOpensTheSaveMenu()
        ' The settings text given to Started turns on bCreateSafeHouse under [general]. After E,
        ' the save menu call is logged and the player stands at (34, 54, 222).
        Dim host = GameHost.Started("[general]" & vbLf & "bCreateSafeHouse=1" & vbLf)
        Assert.Contains("Press E to save your game.", host.Run("pos 34 52 222", "tick 6"))
        host.Run("key E")
        Assert.Contains("ACTIVATE_SAVE_MENU()", host.Engine.NativeLog)
        Assert.Equal(New Vector3(34, 54, 222), host.Character.Position)
    End Sub
End Class
