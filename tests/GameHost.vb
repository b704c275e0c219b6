Imports System.IO
Imports GTA
Imports ScriptHost

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the real script in the stand-in host, from a fresh copy of the built game folder, as the
''' host does, and feeds it the host's input lines.
''' </summary>
Public Class GameHost
    Public ReadOnly Engine As Engine
    Public ReadOnly Folder As String
    Private ReadOnly output As New StringWriter

    Public Sub New(Optional settings As String = Nothing)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "game", "scripts", "IronMan.net.dll"))
            dir = dir.Parent
        End While
        Folder = Path.Combine(Path.GetTempPath(), "ironman-" & Guid.NewGuid().ToString("N"))
        Copy(Path.Combine(dir.FullName, "game", "scripts"), Path.Combine(Folder, "scripts"))
        If settings IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, "scripts", "IronMan.net.ini"), settings)
        Directory.SetCurrentDirectory(Folder)
        Engine = New Engine With {.Out = output}
        Engine.LoadScripts("scripts")
    End Sub

    Private Shared Sub Copy(from As String, [to] As String)
        Directory.CreateDirectory([to])
        For Each f In Directory.GetFiles(from) : File.Copy(f, Path.Combine([to], Path.GetFileName(f))) : Next
        For Each d In Directory.GetDirectories(from) : Copy(d, Path.Combine([to], Path.GetFileName(d))) : Next
    End Sub

    ''' <summary>Starts and lets the script's load delay pass.</summary>
    Public Shared Function Started(Optional settings As String = Nothing) As GameHost
        Dim h As New GameHost(settings)
        h.Run("tick 55")
        Return h
    End Function

    ''' <summary>Runs input lines and returns what the host printed since the last call.</summary>
    Public Function Run(ParamArray lines As String()) As String
        For Each l In lines : Engine.Execute(l) : Next
        Dim printed As String = output.ToString()
        output.GetStringBuilder().Clear()
        Return printed
    End Function

    Public ReadOnly Property Me1 As Ped
        Get
            Return Engine.Player.Character
        End Get
    End Property

    Public Function SettingsText() As String
        Return File.ReadAllText(Path.Combine(Folder, "scripts", "IronMan.net.ini"))
    End Function

    ''' <summary>Main menu, "Armors", then the armor of that row.</summary>
    Public Sub Equip(row As Integer)
        Run("key F9", "key Enter")
        For i As Integer = 1 To row : Run("key Down") : Next
        Run("key Enter", "tick")
    End Sub
End Class
