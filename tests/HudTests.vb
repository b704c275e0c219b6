''' <summary>
''' These tests check HUD drawing through the host's frame text, where each sprite appears as its
''' texture id followed by its drawn numbers, so one check pins both the file and its place. HUD
''' versions are switched through the main menu, and textures are removed with the missing option to
''' reach the fallback drawing.
''' </summary>
Public Class HudTests
    Private Shared Function Has(host As GameHost, file As String, at As String) As Boolean
        ' A plain Contains is used, so "at" only has to match the first numbers after the id, and
        ' further size or colour fields may follow.
        Return host.Run("frame").Contains(host.TextureId(file) & " " & at)
    End Function

    <Fact>
    Public Sub EachHudVersionDrawsItsOwnSpritesAndTheFourthOnlyTheCrosshair()
        Dim host = GameHost.Started()
        host.Equip(2)
        Assert.True(Has(host, "HUD 1\HUDBottom.png", "731.43 665.14"))
        ' F9, five Downs and Enter pick the HUD version row, and Back closes the menu. The menu
        ' keeps its row, so each later F9 and Enter steps one version on: 2, then 3, then the
        ' fourth, which while aiming draws only the crosshair.
        host.Run("key F9", "key Down", "key Down", "key Down", "key Down", "key Down", "key Enter", "key Back")
        Assert.True(Has(host, "HUD 2\HBI1.png", "731.43 665.14 891.43 89.14"))
        host.Run("key F9", "key Enter", "key Back")
        Assert.True(Has(host, "HUD 3\HUDRight.png", "990.48 548.57"))
        host.Run("key F9", "key Enter", "key Back", "hold Aim", "tick")
        Dim frame As String = host.Run("frame")
        Assert.Contains(host.TextureId("CrossHair.png") & " 640 360 57.14 57.14", frame)
        Assert.DoesNotContain(host.TextureId("HUD 3\HUDLeft.png"), frame)
    End Sub

    <Fact>
    Public Sub TheNumbersShowHealthAndAltitude()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' Health 1000 is drawn digit by digit, with 1 at 140.57 and 0 at 165.26. Altitude starts
        ' as 1 at 226.97 643.2 and becomes 5 after moving to height 5.
        Assert.True(Has(host, "Numbers\1.png", "140.57 490.29"))
        Assert.True(Has(host, "Numbers\0.png", "165.26 494.67"))
        Assert.True(Has(host, "Numbers\1.png", "226.97 643.2"))
        host.Run("pos 0 0 5", "tick")
        Assert.True(Has(host, "Numbers\5.png", "226.97 643.2"))
    End Sub

    <Fact>
    Public Sub WithoutItsTexturesTheHudDrawsTheLineCrosshair()
        ' Deleting HUD 1\HUDTop.png from the copied folder leaves no sprite drawn at all, and
        ' aiming draws a red line crosshair around the centre 640 360.
        Dim host = GameHost.Started(missing:="HUD 1\HUDTop.png")
        host.Equip(2)
        host.Run("hold Aim", "tick")
        Dim frame As String = host.Run("frame")
        Assert.Contains("line 637.71 360 642.29 360 1.52 #64FF0000", frame)
        Assert.DoesNotContain("sprite", frame)
    End Sub

    <Fact>
    Public Sub TheIndicatorTurnsRedUnderAThirdOfMaxHealth()
        Dim host = GameHost.Started()
        host.Equip(2)
        ' The last field is the colour: white at 1000 health, and red at 300, which is under a
        ' third of 1000 (333.3).
        Assert.True(Has(host, "HUD 1\HUD.png", "137.14 592.46 251.66 222.86 0 #FFFFFFFF"))
        host.Character.Health = 300
        Assert.True(Has(host, "HUD 1\HUD.png", "137.14 592.46 251.66 222.86 0 #FFFF0000"))
    End Sub
End Class
