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

    ''' <summary>A new game folder, or the given one again (a fresh start of the same game).</summary>
    Public Sub New(Optional settings As String = Nothing, Optional again As String = Nothing, Optional missing As String = Nothing)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "game", "scripts", "IronMan.net.dll"))
            dir = dir.Parent
        End While
        Folder = If(again, Path.Combine(Path.GetTempPath(), "ironman-" & Guid.NewGuid().ToString("N")))
        If again Is Nothing Then Copy(Path.Combine(dir.FullName, "game", "scripts"), Path.Combine(Folder, "scripts"))
        If settings IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, "scripts", "IronMan.net.ini"), settings)
        If missing IsNot Nothing Then File.Delete(Path.Combine(Folder, "scripts", "Iron Man files", missing))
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
    Public Shared Function Started(Optional settings As String = Nothing, Optional again As String = Nothing, Optional missing As String = Nothing) As GameHost
        Dim h As New GameHost(settings, again, missing)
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

    Public ReadOnly Property Character As Ped
        Get
            Return Engine.Player.Character
        End Get
    End Property

    Public Function Native(Of T)(name As String, ParamArray args As Object()) As T
        Return GTA.Native.Function.Call(Of T)(name, args)
    End Function

    ''' <summary>Objects of a model, and whether they hang on something.</summary>
    Public Function ObjectsOf(model As String) As List(Of GTA.Object)
        Return Engine.Objects.Where(Function(o) o.Model = New Model(model)).ToList()
    End Function

    ''' <summary>How the drawing record names the texture of a file of "Iron Man files".</summary>
    Public Function TextureId(file As String) As String
        Return "texture#" & Texture.IdOf(IO.File.ReadAllBytes(Path.Combine(Folder, "scripts", "Iron Man files", file)))
    End Function

    ''' <summary>The weapon the HUD shows: the name of the HUD 1 texture drawn at the weapon spot.</summary>
    Public Function WeaponShown() As String
        Dim frame As String = Run("frame")
        Return {"Bullets", "darts", "rockets", "rep_hand", "rep_chest"}.Single(Function(f) frame.Contains(TextureId("HUD 1\" & f & ".png") & " 44.57 573.94"))
    End Function

    Public Function SettingsText() As String
        Return File.ReadAllText(Path.Combine(Folder, "scripts", "IronMan.net.ini"))
    End Function

    ''' <summary>Opens the main menu and steps down to the given row.</summary>
    Public Sub MenuRow(row As Integer)
        Run("key F9")
        For i As Integer = 1 To row : Run("key Down") : Next
    End Sub

    Private armorRow As Integer

    ''' <summary>Main menu, "Armors", then the armor of that row (the menu keeps its last row).</summary>
    Public Function Equip(row As Integer) As String
        Run("key F9", "key Enter")
        For i As Integer = 1 To (row - armorRow + 4) Mod 4 : Run("key Down") : Next
        armorRow = row
        Return Run("key Enter", "tick")
    End Function
End Class
