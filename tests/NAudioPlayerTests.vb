Imports System.IO

''' <summary>
''' The player type is looked up by name in the script's assembly and built from a wave file path.
''' Playback is reported for nine polls and stops on the tenth.
''' </summary>
Public Class NAudioPlayerTests
    <Fact>
    Public Sub AVoiceLoadsWithItsLengthAndWithoutADeviceStopsPlayingAfterTenPolls()
        Dim host As New GameHost()
        Dim type As Type = host.Engine.Scripts(0).GetType().Assembly.GetType("RustemSoft.Skater.NAudioPlayer")
        Dim voice As Object = Activator.CreateInstance(type, Path.Combine(host.Folder, "scripts", "Iron Man files", "Sounds", "jarvis_enemy.wav"))
        Assert.True(voice.bWorking)
        Assert.Equal(100, voice.length)
        voice.setVolume(0.5)
        voice.play(True)
        For i As Integer = 1 To 9
            Assert.True(voice.isPlaying())
        Next
        Assert.False(voice.isPlaying())
        ' A path that does not exist gives a player with bWorking false that never reports
        ' playing.
        Dim missing As Object = Activator.CreateInstance(type, "no such file.wav")
        Assert.False(missing.bWorking)
        Assert.False(missing.isPlaying())
    End Sub
End Class
