' Plays one WAV file through DirectSound with volume, seeking, pause and stop. The constructor
' chains a file reader, a 32-bit channel and an output device, and sets bWorking only if all three
' succeed. Every other method checks bWorking first, so after a failed load they do nothing and
' return 0 or False. isPlaying must be polled repeatedly, because it compares the read position
' with the one from the previous call.
Imports NAudio
Imports System.IO
Imports NAudio.Wave

Public Class NAudioPlayer
    Private wfr As WaveFileReader
    Private wc As WaveChannel32
    Private dso As DirectSoundOut
    Dim oldPos As Long = 0
    Public stoppedTime As Double = 0
    Public bWorking As Boolean = False
    Public length As Integer
    Public Sub New(s As String)
        Try
            wfr = New NAudio.Wave.WaveFileReader(s)
            wc = New NAudio.Wave.WaveChannel32(wfr)
            dso = New NAudio.Wave.DirectSoundOut()
            dso.Init(wc)
            ' Total duration in milliseconds: a 2.5 s file gives 2500.
            length = CInt(wc.TotalTime.TotalMilliseconds)
            bWorking = True
        Catch
            ' A failed load lets go of the file and the device it opened.
            If dso IsNot Nothing Then dso.Dispose()
            If wfr IsNot Nothing Then wfr.Dispose()
        End Try
    End Sub
    Sub setVolume(dVolumeMulti As Double)
        If bWorking = False Then Exit Sub
        wc.Volume = CSng(dVolumeMulti)
    End Sub
    Function getVolume() As Double
        If bWorking = False Then Return 0
        getVolume = wc.Volume
    End Function
    Sub play(Optional bFromBeginning As Boolean = True)
        If bWorking = False Then Exit Sub
        ' A volume of zero skips playback entirely, yet stoppedTime is still cleared below.
        If wc.Volume > 0 Then
            If bFromBeginning Then wc.Seek(0, SeekOrigin.Begin)
            dso.Play()
        End If
        stoppedTime = 0
    End Sub
    Function getPosition() As Integer
        If bWorking = False Then Return 0
        getPosition = CInt(wfr.CurrentTime.TotalMilliseconds)
    End Function
    Sub seek(pos As Integer)
        If bWorking = False Then Exit Sub
        wc.CurrentTime = New TimeSpan(0, 0, 0, 0, pos)
    End Sub
    Sub pausePlay()
        If bWorking = False Then Exit Sub
        dso.Pause()
    End Sub
    Sub stopPlay()
        If bWorking = False Then Exit Sub
        dso.Stop()
    End Sub
    Function isPlaying() As Boolean
        If bWorking = False Then Return False
        ' The file counts as moving when its position is non-zero and has changed since the last
        ' call. Each still call adds 10 to stoppedTime. After playback halts, this keeps reporting
        ' True for nine more polls (10 to 90) and turns False on the tenth, when it reaches 100.
        isPlaying = wfr.Position <> 0 AndAlso wfr.Position <> oldPos
        oldPos = wfr.Position
        If isPlaying = False Then
            If stoppedTime < 100 Then stoppedTime += 10
        Else
            stoppedTime = 0
        End If
        Return stoppedTime < 100
    End Function

End Class
