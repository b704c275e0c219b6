''' <summary>
''' A plain new host loads the script, and the settings it then writes hold the default HUD index,
''' menu hotkey and an empty garage slot.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub TheHostStartsTheScriptWhichWritesItsDefaultSettings()
        Dim host As New GameHost()
        Assert.Contains("loaded: IronMan from IronMan.net.dll", host.Run())
        Dim ini As String = host.SettingsText()
        Assert.Contains("HUDIndex=1", ini)
        Assert.Contains("hkShowMenu=F9", ini)
        Assert.Contains("towerGarage_Car_model_5=none", ini)
    End Sub
End Class
