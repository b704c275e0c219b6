Imports GTA

''' <summary>
''' Each test reads the drawn menu from the text a "frame" command returns, and reads saved choices
''' from SettingsText, so it checks both screen and settings.
''' </summary>
Public Class MenuTests
    <Fact>
    Public Sub TheHotkeyTheConsoleAndTheScriptCommandToggleTheMainMenu()
        Dim host = GameHost.Started()
        Assert.Contains("Armors", host.Run("key F9", "frame"))
        ' The console command closes the open menu: "Armors" is gone from the next frame.
        Assert.DoesNotContain("Armors", host.Run("console ironman", "frame"))
        Assert.Contains("Invincible Iron Man: Off", host.Run("command mainMenuShow", "frame"))
        Assert.DoesNotContain("Armors", host.Run("key Back", "frame"))
    End Sub

    <Fact>
    Public Sub EnterOnActualHudCyclesTheHudAndSavesIt()
        Dim host = GameHost.Started()
        ' Five Down presses reach the HUD row, and Enter moves it from the default index 1 to 2.
        ' Two more presses show None, and a third saves HUDIndex=1 again, so the choice cycles
        ' back to its start.
        host.Run("key F9", "key Down", "key Down", "key Down", "key Down", "key Down", "key Enter")
        Assert.Contains("Actual HUD: v2.0", host.Run("frame"))
        Assert.Contains("HUDIndex=2", host.SettingsText())
        host.Run("key Enter", "key Enter")
        Assert.Contains("Actual HUD: None", host.Run("frame"))
        host.Run("key Enter")
        Assert.Contains("HUDIndex=1", host.SettingsText())
    End Sub

    <Fact>
    Public Sub TheTogglesAreShownAndSaved()
        Dim host = GameHost.Started()
        host.Run("key F9", "key Down", "key Enter", "key Down", "key Enter")
        Dim menu As String = host.Run("frame")
        Assert.Contains("Invincible Iron Man: On", menu)
        Assert.Contains("Never wanted mode: On", menu)
        Assert.All(host.Character.Proofs, Sub(p) Assert.True(p))
        ' These Down counts walk on from the never-wanted row to the flight collision, volume and
        ' custom animation rows, pressing Enter once on each.
        host.Run("key Down", "key Down", "key Down", "key Down", "key Enter", "key Down", "key Enter", "key Down", "key Down", "key Enter")
        menu = host.Run("frame")
        Assert.Contains("Flight collision: False", menu)
        Assert.Contains("J.A.R.V.I.S. volume: 0.6", menu)
        Assert.Contains("Use custom animations by Qorvex92: No", menu)
        Dim ini As String = host.SettingsText()
        Assert.Contains("bNoFlightCollisionDetection=1", ini)
        Assert.Contains("jarvisVolume=0.6", ini)
        Assert.Contains("bUseCustomAnims=0", ini)
    End Sub

    <Fact>
    Public Sub UpFromTheFirstRowWrapsToTheWarpToTheTower()
        Dim host = GameHost.Started()
        ' Up from the first row wraps to the last row. Enter there moves the character to (34, 54,
        ' 222) and also closes the menu.
        host.Run("key F9", "key Up", "key Enter", "tick")
        Assert.Equal(New Vector3(34, 54, 222), host.Character.Position)
        Assert.DoesNotContain("Armors", host.Run("frame"))
    End Sub

    <Fact>
    Public Sub TheArmorConfigNeedsAnArmorOn()
        Dim host = GameHost.Started()
        host.MenuRow(8)
        Assert.Contains("You need to equip an armor first", host.Run("key Enter", "tick"))
    End Sub

    <Fact>
    Public Sub TheVolumeRowSetsTheLoadedVoices()
        Dim host = GameHost.Started()
        host.MenuRow(7)
        host.Run("key Enter")
        Dim script As Object = host.Engine.Scripts(0)
        ' The voice is read by reflection from a non-public instance field of the first script.
        ' Its volume must be 0.6 to five decimal places.
        Dim voice As Object = script.GetType().GetField("jarvis_enemy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(script)
        Assert.Equal(0.6, voice.getVolume(), 5)
    End Sub
End Class
