' Stand-in for the game's script host API: the Script base class, its settings file, the Game and
' World entry points, drawing, and the native call gateway. Everything routes to
' ScriptHost.Engine.Current, the in-memory world of the stand-in host.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public Delegate Sub KeyEventHandler(sender As Object, e As KeyEventArgs)
    Public Delegate Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs)
    Public Delegate Sub ConsoleEventHandler(sender As Object, e As ConsoleEventArgs)
    Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Property Command As String
        Public Sub New(line As String)
            Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Command = If(words.Length > 0, words(0), "")
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As Graphics
        Public Sub New(g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class Script
        Public Property Interval As Integer = 100
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event PerFrameDrawing As GraphicsEventHandler
        Public Event ConsoleCommand As ConsoleEventHandler
        Friend ReadOnly Commands As New Dictionary(Of String, ScriptCommandDelegate)(StringComparer.OrdinalIgnoreCase)
        Friend NextTick As Double
        Public ReadOnly Property Settings As SettingsFile

        Public Sub New()
            Settings = New SettingsFile(ScriptHost.Engine.Current.SettingsPathForLoading)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return ScriptHost.Engine.Current.Player
            End Get
        End Property
        Public Sub BindScriptCommand(name As String, handler As ScriptCommandDelegate)
            Commands(name) = handler
        End Sub
        ''' <summary>Hands control back to the game for the given time, which keeps running meanwhile.</summary>
        Public Shared Sub Wait(ms As Integer)
            ScriptHost.Engine.Current.Advance(ms)
        End Sub
        Public Shared Function Exists(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            Dim h As HandleObject = TryCast(obj, HandleObject)
            Return h Is Nothing OrElse h.Exists()
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseKeyDown(k As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(k))
        End Sub
        Friend Sub RaiseKeyUp(k As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(k))
        End Sub
        Friend Sub RaiseDrawing(g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
        Friend Sub RaiseConsole(line As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(line))
        End Sub
    End Class

    ''' <summary>The script's INI file: [section] then key=value lines. Save writes it back.</summary>
    Public Class SettingsFile
        Private ReadOnly path As String
        Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly order As New List(Of String)

        Public Sub New(path As String)
            Me.path = path
            If path Is Nothing OrElse Not File.Exists(path) Then Exit Sub
            Dim section As String = ""
            For Each raw As String In File.ReadAllLines(path)
                Dim line As String = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim i As Integer = line.IndexOf("="c)
                    Store(section, line.Substring(0, i).Trim(), line.Substring(i + 1).Trim())
                End If
            Next
        End Sub
        Private Sub Store(section As String, key As String, value As String)
            If Not sections.ContainsKey(section) Then
                sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                order.Add(section)
            End If
            sections(section)(key) = value
        End Sub
        Public Function GetValueString(key As String, section As String, defaultValue As String) As String
            Dim s As Dictionary(Of String, String) = Nothing
            Dim v As String = Nothing
            If sections.TryGetValue(section, s) AndAlso s.TryGetValue(key, v) Then Return v
            Return defaultValue
        End Function
        Public Sub SetValue(key As String, section As String, value As Object)
            Store(section, key, Convert.ToString(value))
        End Sub
        Public Sub Save()
            If path Is Nothing Then Exit Sub
            Using w As New StreamWriter(path)
                For Each name As String In order
                    w.WriteLine("[" & name & "]")
                    For Each kv In sections(name)
                        w.WriteLine(kv.Key & "=" & kv.Value)
                    Next
                    w.WriteLine()
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The script reads key 1090 as the forward key (its speed drops while it is up) and key 7
    ''' beside its own free camera key, so those two carry these values here.
    ''' </summary>
    Public Enum GameKey
        Sprint = 1
        Jump = 2
        EnterCar = 3
        Attack = 4
        Action = 5
        LookBehind = 7
        Crouch = 8
        Aim = 9
        SeekCover = 10
        Reload = 11
        MoveForward = 1090
        MoveBackward = 13
        MoveLeft = 14
        MoveRight = 15
        SoundHorn = 16
        Phone = 17
        RadarZoom = 18
        Esc = 19
    End Enum

    Public Enum GroundType
        Closest = 0
        Highest = 1
        Lowest = 2
    End Enum

    Public Enum ExplosionType
        [Default] = 0
        Molotov = 1
        Rocket = 2
    End Enum

    Public Enum Bone
        Head = 1205
        SKEL_Head = 1205
        Left_Hand = 1219
        Right_Hand = 1232
    End Enum

    ''' <summary>A car colour by its index in the game's palette; as text it is that index.</summary>
    Public Structure ColorIndex
        Public ReadOnly Index As Integer
        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
        Public Shared ReadOnly Black As New ColorIndex(0)
        Public Shared ReadOnly BlackPoly As New ColorIndex(1)
        Public Shared ReadOnly SilverStonePoly As New ColorIndex(8)
        Public Shared ReadOnly White As New ColorIndex(133)
        Public Shared Widening Operator CType(index As Integer) As ColorIndex
            Return New ColorIndex(index)
        End Operator
        Public Overrides Function ToString() As String
            Return Index.ToString()
        End Function
    End Structure

    Public Enum TextAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Class Mouse
        Public ReadOnly Property Movement As Vector2
            Get
                Return ScriptHost.Engine.Current.MouseMovement
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        Private Shared ReadOnly theMouse As New Mouse
        Private Shared ReadOnly Property Engine As ScriptHost.Engine
            Get
                Return ScriptHost.Engine.Current
            End Get
        End Property
        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return Engine.Player
            End Get
        End Property
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(Engine.ActiveCamera, Engine.GameCamera)
            End Get
        End Property
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Return Engine.GameCamera
            End Get
        End Property
        Public Shared ReadOnly Property Resolution As Size
            Get
                Return Engine.Resolution
            End Get
        End Property
        Public Shared ReadOnly Property FPS As Single
            Get
                Return Engine.FPS
            End Get
        End Property
        Public Shared Property TimeScale As Single
            Get
                Return Engine.TimeScale
            End Get
            Set(value As Single)
                Engine.TimeScale = value
            End Set
        End Property
        Public Shared ReadOnly Property Mouse As Mouse
            Get
                Return theMouse
            End Get
        End Property
        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Engine.HeldKeys.Contains(key)
        End Function
        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return Engine.HeldGameKeys.Contains(key)
        End Function
        ''' <summary>
        ''' The stub sets the faded flag at once and only waits out the duration when asked to,
        ''' unlike the game, where the screen fades gradually over the duration.
        ''' </summary>
        Public Shared Sub FadeScreenOut(duration As Integer, waitUntilDone As Boolean)
            Engine.ScreenFaded = True
            If waitUntilDone Then Script.Wait(duration)
        End Sub
        Public Shared Sub FadeScreenIn(duration As Integer)
            FadeScreenIn(duration, False)
        End Sub
        Public Shared Sub FadeScreenIn(duration As Integer, waitUntilDone As Boolean)
            Engine.ScreenFaded = False
            If waitUntilDone Then Script.Wait(duration)
        End Sub
        Public Shared Sub WaitInCurrentScript(ms As Integer)
            Script.Wait(ms)
        End Sub
    End Class

    Public NotInheritable Class World
        Private Shared ReadOnly Property Engine As ScriptHost.Engine
            Get
                Return ScriptHost.Engine.Current
            End Get
        End Property
        Public Shared Function CreatePed(position As Vector3) As Ped
            Return CreatePed(New Model("m_y_street_01"), position)
        End Function
        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Return Engine.Add(New Ped With {.Model = model, .Position = position})
        End Function
        Public Shared Function CreateVehicle(position As Vector3) As Vehicle
            Return CreateVehicle(New Model("sultan"), position)
        End Function
        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return Engine.Add(New Vehicle With {.Model = model, .Position = position})
        End Function
        Public Shared Function CreateObject(model As Model, position As Vector3) As [Object]
            Return Engine.Add(New [Object] With {.Model = model, .Position = position})
        End Function
        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Return Engine.Peds.Where(Function(p) p.Position.DistanceTo(position) <= radius).ToArray()
        End Function
        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Engine.Vehicles.Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
        End Function
        Public Shared Function GetVehicles(position As Vector3, radius As Single, model As Model) As Vehicle()
            Return GetVehicles(position, radius).Where(Function(v) v.Model = model).ToArray()
        End Function
        Public Shared Function GetAllObjects(model As Model) As [Object]()
            Return Engine.Objects.Where(Function(o) o.Model = model).ToArray()
        End Function
        Public Shared Function GetGroundPosition(position As Vector3) As Vector3
            Return position.ToGround()
        End Function
        ''' <summary>
        ''' The ground type is ignored here, so this gives the same result as the overload without
        ''' it, unlike the library, where the type picks which ground surface is used.
        ''' </summary>
        Public Shared Function GetGroundPosition(position As Vector3, type As GroundType) As Vector3
            Return position.ToGround()
        End Function
        ''' <summary>Where a ped would stand there: its middle, one unit above the ground.</summary>
        Public Shared Function GetNextPositionOnPavement(position As Vector3) As Vector3
            Return position.ToGround() + Vector3.WorldUp
        End Function
        ''' <summary>
        ''' This returns the point dropped to the ground, with no search for a street, unlike the
        ''' game, which moves the point onto the nearest road.
        ''' </summary>
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return position.ToGround()
        End Function
        Public Shared Sub AddExplosion(position As Vector3)
            AddExplosion(position, ExplosionType.Default, 1, True, False, 1)
        End Sub
        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, power As Single)
            AddExplosion(position, type, power, True, False, 1)
        End Sub
        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, power As Single, playSound As Boolean, noVisual As Boolean, cameraShake As Single)
            Engine.Explode(position, power)
        End Sub
    End Class

    Public Class Texture
        Public ReadOnly Property Data As Byte()
        Public ReadOnly Property Id As String
        Public Sub New(data As Byte())
            Me.Data = data
            Id = IdOf(data)
        End Sub
        ''' <summary>The first 8 hex digits of the MD5 of the bytes, which names the texture in the drawing record.</summary>
        Public Shared Function IdOf(data As Byte()) As String
            Using md5 = Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(data), 0, 4).Replace("-", "").ToLowerInvariant()
            End Using
        End Function
    End Class

    Public Class Font
        Public ReadOnly Property Height As Single
        Public Sub New(height As Single)
            Me.Height = height
        End Sub
    End Class

    ''' <summary>Records each draw call of the frame as a line of text.</summary>
    Public Class Graphics
        Friend ReadOnly Calls As New List(Of String)
        Private Shared Function F(ParamArray v As Single()) As String
            Return String.Join(" ", v.Select(Function(x) x.ToString("0.##", Globalization.CultureInfo.InvariantCulture)))
        End Function
        Private Shared Function C(col As Color) As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", col.A, col.R, col.G, col.B)
        End Function
        Private Shared Function T(tex As Texture) As String
            If tex Is Nothing Then Throw New ArgumentNullException("texture")
            Return "texture#" & tex.Id
        End Function
        Public Sub DrawSprite(tex As Texture, x As Single, y As Single, w As Single, h As Single, rotation As Single)
            Calls.Add("sprite " & T(tex) & " " & F(x, y, w, h, rotation))
        End Sub
        Public Sub DrawSprite(tex As Texture, x As Single, y As Single, w As Single, h As Single, rotation As Single, col As Color)
            Calls.Add("sprite " & T(tex) & " " & F(x, y, w, h, rotation) & " " & C(col))
        End Sub
        Public Sub DrawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, width As Single, col As Color)
            Calls.Add("line " & F(x1, y1, x2, y2, width) & " " & C(col))
        End Sub
        Public Sub DrawRectangle(x As Single, y As Single, w As Single, h As Single, col As Color)
            Calls.Add("rectangle " & F(x, y, w, h) & " " & C(col))
        End Sub
        Public Sub DrawText(text As String, x As Single, y As Single, col As Color)
            Calls.Add("text " & F(x, y) & " " & C(col) & " " & text)
        End Sub
        Public Sub DrawText(text As String, rect As RectangleF, align As TextAlignment, col As Color, font As Font)
            Calls.Add("text " & F(rect.X, rect.Y, rect.Width, rect.Height) & " " & align.ToString() & " " & C(col) & " " & text)
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    Public Class Parameter
        Public Overridable Property Value As Object
    End Class

    ''' <summary>A value a native writes into, of the type given at creation.</summary>
    Public Class Pointer
        Inherits Parameter
        Public ReadOnly Property Type As Type
        Public Sub New(t As Type)
            Type = t
            Value = If(t.IsValueType, Activator.CreateInstance(t), Nothing)
        End Sub
        Public Sub SetValue(v As Object)
            Value = Convert.ChangeType(v, Type)
        End Sub
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args As Object())
            ScriptHost.Engine.Current.CallNative(name, args)
        End Sub
        Public Shared Function [Call](Of T)(name As String, ParamArray args As Object()) As T
            Dim r As Object = ScriptHost.Engine.Current.CallNative(name, args)
            If r Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(r, GetType(T)), T)
        End Function
    End Class

End Namespace
