' Stand-in for the game itself, as far as the script host needs it: a plain in-memory world that
' keeps what scripts set, moves entities by their velocity, answers the natives that scripts read
' from that state or from the host's input, records every other native, and runs the host's part
' (loading scripts, ticks, frames, key, console and script command events). Not a game: see README.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Namespace ScriptHost

    Public Class Engine
        Public Shared Current As Engine
        Public Shared ReadOnly Random As New Random()
        ''' <summary>
        ''' The whole world here is one flat ground at height zero, so every floor, water and
        ''' landing check in this stub compares against this one value, unlike the game's terrain.
        ''' </summary>
        Public Const GroundZ As Single = 0

        Public ReadOnly Scripts As New List(Of Script)
        Public ReadOnly Peds As New List(Of Ped)
        Public ReadOnly Vehicles As New List(Of Vehicle)
        Public ReadOnly Objects As New List(Of GTA.Object)
        Public ReadOnly Blips As New List(Of Blip)
        Public ReadOnly Lights As New List(Of Light)
        Public ReadOnly Checkpoints As New List(Of Checkpoint)
        Public ReadOnly Cameras As New List(Of Camera)
        Public ReadOnly Player As New Player
        Public ReadOnly GameCamera As New Camera(True)
        Public ActiveCamera As Camera
        ''' <summary>
        ''' A fixed 1280 x 720 in this stub, whatever the window, whereas the game reports the
        ''' screen's actual resolution.
        ''' </summary>
        Public ReadOnly Resolution As New Drawing.Size(1280, 720)
        ''' <summary>
        ''' The frame rate is fixed, so each RunTick advances game time by exactly 40 ms; in the
        ''' game the frame time varies with the frame rate.
        ''' </summary>
        Public ReadOnly FPS As Single = 25
        Public TimeScale As Single = 1
        ''' <summary>Game time in milliseconds.</summary>
        Public Time As Double
        Public ScreenFaded As Boolean
        Public ReadOnly HeldKeys As New HashSet(Of Keys)
        Public ReadOnly HeldGameKeys As New HashSet(Of GameKey)
        Public MouseMovement As Vector2
        Public PadInUse As Boolean
        Public ReadOnly PadButtons As New HashSet(Of Integer)
        Public ReadOnly Sticks As Integer() = New Integer(3) {}
        Public ArrestedUntil As Double = -1
        Public ReadOnly LoadedAnimationSets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly LoadedModels As New HashSet(Of Integer)
        Public ReadOnly NativeLog As New List(Of String)
        Public NativeFilter As Regex
        Public SettingsPathForLoading As String
        ''' <summary>When set, game time never runs ahead of the wall clock, as in the game.</summary>
        Public Pace As Boolean = True
        Public Out As TextWriter = Console.Out
        Public GameCamPitch As Single
        Public GameCamHeading As Single
        Private ReadOnly clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Private lastTexts As New HashSet(Of String)
        Private soundId As Integer
        Private ptfxId As Integer
        Private deadSince As Double = -1
        Private lastWall As Double

        Public Sub New()
            Current = Me
            Player.MaxHealth = 200
            Player.Character.Position = New Vector3(0, 0, GroundZ + 1)
            Add(Player.Character)
        End Sub

#Region "world"
        Public Function Add(Of T As HandleObject)(x As T) As T
            If TypeOf x Is Ped Then Peds.Add(CType(CObj(x), Ped))
            If TypeOf x Is Vehicle Then Vehicles.Add(CType(CObj(x), Vehicle))
            If TypeOf x Is GTA.Object Then Objects.Add(CType(CObj(x), GTA.Object))
            If TypeOf x Is Blip Then Blips.Add(CType(CObj(x), Blip))
            If TypeOf x Is Light Then Lights.Add(CType(CObj(x), Light))
            If TypeOf x Is Checkpoint Then Checkpoints.Add(CType(CObj(x), Checkpoint))
            If TypeOf x Is Camera Then Cameras.Add(CType(CObj(x), Camera))
            Return x
        End Function

        Public Sub Remove(x As HandleObject)
            x.Alive = False
            Peds.Remove(TryCast(x, Ped)) : Vehicles.Remove(TryCast(x, Vehicle)) : Objects.Remove(TryCast(x, GTA.Object))
            Blips.Remove(TryCast(x, Blip))
            Dim v As Vehicle = TryCast(x, Vehicle)
            If v IsNot Nothing Then
                For Each p In v.Occupants.Values.ToList() : p.LeaveVehicle() : Next
            End If
        End Sub

        ''' <summary>A vector turned about the vertical axis by a heading in degrees.</summary>
        Public Shared Function Turn(v As Vector3, heading As Single) As Vector3
            Dim h As Double = Helper.DegreeToRadian(heading)
            Return New Vector3(CSng(v.X * Math.Cos(h) - v.Y * Math.Sin(h)), CSng(v.X * Math.Sin(h) + v.Y * Math.Cos(h)), v.Z)
        End Function

        Public Shared Function Touching(a As Entity, b As Entity) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse Not a.Exists() OrElse Not b.Exists() Then Return False
            Return a.Position.DistanceTo(b.Position) <= a.Radius + b.Radius
        End Function

        ''' <summary>On foot the game camera looks the player's way; in a vehicle the mouse turns it.</summary>
        Public Function GameCameraRotation() As Vector3
            Return New Vector3(GameCamPitch, 0, If(Player.Character.CurrentVehicle Is Nothing, Player.Character.Heading, GameCamHeading))
        End Function

        Public Function GameCameraPosition() As Vector3
            Return Player.Character.Position - Helper.HeadingToDirection(GameCameraRotation().Z) * 3.5F + New Vector3(0, 0, 0.6F)
        End Function

        Public Function IsOnScreen(position As Vector3) As Boolean
            Dim cam As Camera = Game.CurrentCamera
            Dim d As Vector3 = position - cam.Position
            Dim dist As Single = d.Length()
            If dist < 0.01 OrElse dist > 300 Then Return False
            Dim dir As Vector3 = cam.Direction
            Dim cosA As Double = Dot(d, dir) / dist
            Return cosA > Math.Cos(50 * Math.PI / 180)
        End Function

        Public Function PedOnCameraRay() As Ped
            Dim cam As Camera = Game.CurrentCamera
            For Each p In Peds
                If p Is Player.Character OrElse p.isDead Then Continue For
                Dim dist As Single = p.Position.DistanceTo(cam.Position)
                If p.Position.DistanceTo(cam.Position + cam.Direction * dist) < 2 AndAlso IsOnScreen(p.Position) Then Return p
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Only logs the explosion and takes a flat 100 health from peds and 400 from vehicles
        ''' within 4 units of their edge. Power is only logged and scales nothing, and nothing is
        ''' pushed or set alight, unlike an explosion in the game.
        ''' </summary>
        Public Sub Explode(position As Vector3, power As Single)
            Log("ADD_EXPLOSION", {position, power})
            For Each p In Peds.ToList()
                If p.Position.DistanceTo(position) - p.Radius < 4 AndAlso Not p.Proofs(2) Then p.Health -= 100
            Next
            For Each v In Vehicles.ToList()
                If v.Position.DistanceTo(position) - v.Radius < 4 AndAlso v.CanBeDamaged Then v.Health -= 400
            Next
        End Sub
#End Region

#Region "time"
        ''' <summary>Runs the game for the given time in frames, drawn but without ticking the scripts.</summary>
        Public Sub Advance(ms As Double)
            Dim frame As Double = 1000 / FPS
            While ms > 0
                Dim dt As Double = Math.Min(frame, ms)
                Stepping(dt)
                ShowFrame()
                ms -= dt
            End While
        End Sub

        Private Sub Stepping(dt As Double)
            Time += dt
            If Pace Then
                ' Each frame lasts at least its own time on the wall clock.
                Dim target As Double = lastWall + dt
                Dim wall As Double = clock.Elapsed.TotalMilliseconds
                If target > wall Then Threading.Thread.Sleep(CInt(target - wall))
                lastWall = Math.Max(target, wall)
            End If
            Dim sec As Double = dt / 1000 * TimeScale
            Dim me1 As Ped = Player.Character
            If me1.Health <= 0 Then
                If deadSince < 0 Then deadSince = Time
                ' After 4 s of game time dead, the player gets full health back where they fell;
                ' the game instead ends the life and respawns the player elsewhere.
                If Time - deadSince > 4000 Then me1.Health = me1.MaxHealth : me1.isRagdoll = False : deadSince = -1
            End If
            Player.ApplyWanted()
            If me1.CurrentVehicle Is Nothing Then GameCamHeading = me1.Heading
            For Each v In Vehicles.ToList()
                Dim driver As Ped = v.Driver
                If driver IsNot Nothing AndAlso driver.Task.Current = "DriveTo" AndAlso Not v.frozen Then
                    ' Drives toward the target at up to the task's speed, speeding up and braking
                    ' by at most 3 m/s each second.
                    Dim gap As Vector3 = driver.Task.Target - v.Position
                    Dim wanted As Vector3 = Vector3.Normalize(gap) * CSng(Math.Min(driver.Task.Speed, Math.Sqrt(6 * gap.Length())))
                    Dim change As Vector3 = wanted - v.vel
                    If change.Length() > 3 * sec Then change = Vector3.Normalize(change) * CSng(3 * sec)
                    v.vel += change
                    If gap.Length() >= 2 Then v.Heading = Helper.DirectionToHeading(gap)
                End If
                ' Vehicles stay at the height they are put at; they slow down by themselves unless
                ' they are driving somewhere. A driven one keeps nearly all its speed along its
                ' direction, so the speed set is the speed read on the next frame.
                Dim damping As Double = 0.8
                If driver IsNot Nothing Then damping = If(driver.Task.Current = "DriveTo", 1, 0.9)
                Dim d As Vector3 = v.Direction
                Dim forward As Single = Dot(v.vel, d)
                Move(v, sec, False, damping, dt)
                If driver IsNot Nothing Then v.vel += d * (forward * CSng(Math.Pow(0.99, dt / 40)) - Dot(v.vel, d))
            Next
            For Each p In Peds.ToList()
                If p.Vehicle Is Nothing Then Move(p, sec, False, 0.95, dt)
            Next
            For Each o In Objects.ToList()
                Move(o, sec, True, 0.8, dt)
            Next
        End Sub

        ''' <summary>Moves one entity by its velocity. Falling ones get gravity; peds and driven vehicles slow down by themselves.</summary>
        Private Sub Move(e As Entity, sec As Double, falls As Boolean, damping As Double, dt As Double)
            If e.AttachedTo IsNot Nothing OrElse e.frozen OrElse Not e.Exists() Then Exit Sub
            If falls Then e.vel.Z -= CSng(9.8 * sec)
            Dim from As Vector3 = e.pos
            Dim target As Vector3 = e.pos + e.vel * CSng(sec)
            Dim landed As Boolean = False
            ' A ped's position is its middle, which stands one unit above the ground.
            Dim floor As Single = If(TypeOf e Is Ped, GroundZ + 1, GroundZ)
            If from.Z >= floor AndAlso target.Z < floor Then
                target.Z = floor : e.vel.Z = 0 : landed = True
            End If
            e.pos = target
            Dim f As Single = CSng(Math.Pow(damping, dt / 40))
            If Not falls Then
                e.vel *= f
            ElseIf target.Z <= floor + 0.01 AndAlso target.Z >= floor Then
                e.vel.X *= f : e.vel.Y *= f
            End If
            Dim o As GTA.Object = TryCast(e, GTA.Object)
            If o IsNot Nothing AndAlso o.RecordsCollisions AndAlso Not o.Collided Then
                o.Collided = landed OrElse Peds.Cast(Of Entity)().Concat(Vehicles).Any(Function(x) x.Exists() AndAlso Not x Is o AndAlso SegmentDistance(x.Position, from, target) <= x.Radius + 0.5)
            End If
        End Sub

        Private Shared Function SegmentDistance(p As Vector3, a As Vector3, b As Vector3) As Single
            Dim ab As Vector3 = b - a
            Dim l2 As Single = Dot(ab, ab)
            If l2 = 0 Then Return p.DistanceTo(a)
            Dim t As Single = Math.Max(0, Math.Min(1, Dot(p - a, ab) / l2))
            Return p.DistanceTo(a + ab * t)
        End Function

        Private Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
#End Region

#Region "natives"
        Private Sub Log(name As String, args As Object())
            Dim line As String = name & "(" & String.Join(", ", args.Select(AddressOf Show)) & ")"
            NativeLog.Add(line)
            If NativeFilter IsNot Nothing AndAlso NativeFilter.IsMatch(name) Then Out.WriteLine("native: " & line)
        End Sub

        Private Shared Function Show(a As Object) As String
            If a Is Nothing Then Return "null"
            If TypeOf a Is String Then Return """" & CStr(a) & """"
            If TypeOf a Is Single OrElse TypeOf a Is Double Then Return CDbl(a).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
            If TypeOf a Is Pointer Then Return "&" & Show(CType(a, Pointer).Value)
            If TypeOf a Is Player Then Return "player"
            Return a.ToString()
        End Function

        ''' <summary>
        ''' The name is matched case-insensitively. Any native not listed below is only logged and
        ''' returns Nothing, so it has no effect in this stub, unlike the game, which would carry it
        ''' out.
        ''' </summary>
        Public Function CallNative(name As String, args As Object()) As Object
            Dim n As String = name.ToUpperInvariant()
            Log(n, args)
            Dim ped As Ped = If(args.Length > 0, TryCast(args(0), Ped), Nothing)
            Dim veh As Vehicle = If(args.Length > 0, TryCast(args(0), Vehicle), Nothing)
            Dim obj As GTA.Object = If(args.Length > 0, TryCast(args(0), GTA.Object), Nothing)
            Dim num As Func(Of Integer, Single) = Function(i) CSng(Convert.ToDouble(args(i)))
            Select Case n
                Case "IS_CHAR_PLAYING_ANIM" : Return ped IsNot Nothing AndAlso ped.Animation.isPlaying(CStr(args(1)), CStr(args(2)))
                ' There is no water in this world: a ped counts as in water only when below the
                ' flat ground.
                Case "IS_CHAR_IN_WATER" : Return ped IsNot Nothing AndAlso ped.Position.Z < GroundZ
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING" : Return obj IsNot Nothing AndAlso obj.Collided
                Case "HAS_OBJECT_BEEN_DAMAGED" : Return obj IsNot Nothing AndAlso obj.ObjectHealth < 1000
                Case "SET_OBJECT_HEALTH" : obj.ObjectHealth = num(1)
                Case "IS_PLAYER_BEING_ARRESTED" : Return Time < ArrestedUntil
                ' Hands out increasing numbers and plays nothing; the effect starts below likewise
                ' only return new ids.
                Case "GET_SOUND_ID" : soundId += 1 : Return soundId
                Case "START_PTFX_ON_PED", "START_PTFX_ON_PED_BONE", "START_PTFX_ON_OBJ" : ptfxId += 1 : Return ptfxId
                Case "IS_VEH_DRIVEABLE" : Return veh IsNot Nothing AndAlso veh.Exists() AndAlso veh.Health > 0
                Case "IS_CAR_ATTACHED" : Return veh IsNot Nothing AndAlso veh.isAttachedSomewhere
                Case "IS_USING_CONTROLLER" : Return PadInUse
                Case "IS_BUTTON_PRESSED" : Return PadInUse AndAlso PadButtons.Contains(CInt(args(1)))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    For i As Integer = 0 To 3 : CType(args(i + 1), Pointer).SetValue(Sticks(i)) : Next
                Case "HAS_MODEL_LOADED" : Return LoadedModels.Contains(ModelOf(args(0)).Hash)
                ' The model counts as loaded at once, so HAS_MODEL_LOADED is true right after the
                ' request; in the game loading takes some frames, which is why scripts poll for
                ' it.
                Case "REQUEST_MODEL" : LoadedModels.Add(ModelOf(args(0)).Hash)
                Case "ARE_ENEMY_PEDS_IN_AREA"
                    Dim c As New Vector3(num(1), num(2), num(3))
                    Return Peds.Any(Function(p) p.isAlive AndAlso p.Position.DistanceTo(c) <= num(4) AndAlso (p.Hostile OrElse (p.PedType = PedType.Cop AndAlso Player.Wanted > 0)))
                Case "STORE_WANTED_LEVEL" : CType(args(1), Pointer).SetValue(Player.Wanted)
                Case "ALTER_WANTED_LEVEL" : Player.PendingWanted = CInt(args(1))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW" : Player.ApplyWanted()
                Case "SET_MAX_WANTED_LEVEL" : Player.MaxWanted = CInt(args(0))
                Case "SET_PLAYER_CONTROL" : Player.Control = CBool(args(1))
                Case "DAMAGE_CHAR" : If ped IsNot Nothing Then ped.Health -= CInt(args(1))
                Case "DAMAGE_CAR" : If veh IsNot Nothing AndAlso veh.CanBeDamaged Then veh.Health -= num(4)
                Case "SET_CAR_FORWARD_SPEED"
                    ' Only the part of the velocity along the vehicle's direction is replaced.
                    Dim d As Vector3 = veh.Direction
                    veh.vel += d * (num(1) - Dot(veh.vel, d))
                Case "SET_OBJECT_INITIAL_VELOCITY" : obj.vel = New Vector3(num(1), num(2), num(3))
                Case "SET_CAR_COLLISION", "SET_CHAR_COLLISION", "SET_OBJECT_COLLISION" : CType(args(0), Entity).Collision = CBool(args(1))
                Case "SET_OBJECT_RECORDS_COLLISIONS" : obj.RecordsCollisions = CBool(args(1)) : obj.Collided = False
                Case "ATTACH_OBJECT_TO_CAR", "ATTACH_CAR_TO_CAR", "ATTACH_PED_TO_CAR", "ATTACH_OBJECT_TO_OBJECT"
                    CType(args(0), Entity).AttachTo(TryCast(args(1), Entity), New Vector3(num(3), num(4), num(5)), New Vector3(num(6), num(7), num(8)))
                Case "ATTACH_CAR_TO_OBJECT_PHYSICALLY"
                    veh.AttachTo(TryCast(args(1), Entity), New Vector3(num(4), num(5), num(6)), Vector3.Zero)
                Case "DETACH_CAR", "DETACH_OBJECT" : CType(args(0), Entity).Detach()
                Case "SET_CHAR_COMPONENT_VARIATION"
                    ped.DrawableVariation(CInt(args(1))) = CInt(args(2)) : ped.TextureVariation(CInt(args(1))) = CInt(args(3))
                Case "SET_CHAR_DEFAULT_COMPONENT_VARIATION"
                    ped.DrawableVariation = New Integer(10) {} : ped.TextureVariation = New Integer(10) {}
                Case "GET_CHAR_DRAWABLE_VARIATION" : Return ped.DrawableVariation(CInt(args(1)))
                Case "GET_CHAR_TEXTURE_VARIATION" : Return ped.TextureVariation(CInt(args(1)))
                Case "SET_CHAR_ANIM_SPEED"
                    If ped.Animation.isPlaying(CStr(args(1)), CStr(args(2))) Then
                        Dim t As Double = ped.Animation.Progress()
                        ped.Animation.Speed = num(3)
                        ped.Animation.Started = Time - t * PedAnimation.Duration / ped.Animation.Speed
                    End If
                Case "ATTACH_CAM_TO_PED" : CType(args(0), Camera).AttachedPed = TryCast(args(1), Ped)
                Case "UNATTACH_CAM" : CType(args(0), Camera).AttachedPed = Nothing
                Case "SET_CAM_ATTACH_OFFSET" : CType(args(0), Camera).AttachOffset = New Vector3(num(1), num(2), num(3))
                Case "SET_CAM_POS" : CType(args(0), Camera).pos = New Vector3(num(1), num(2), num(3))
                Case "SET_CAM_ROT" : CType(args(0), Camera).rot = New Vector3(num(1), num(2), num(3))
                Case "SET_GAME_CAM_PITCH" : GameCamPitch = num(0)
                ' The text is written to the host's output right away, and the display time and
                ' flag arguments are ignored, whereas the game shows it on screen for the given
                ' time.
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW" : Out.WriteLine("print: " & CStr(args(1)))
            End Select
            Return Nothing
        End Function

        Private Shared Function ModelOf(a As Object) As Model
            If TypeOf a Is String Then Return New Model(CStr(a))
            Return New Model(Convert.ToInt32(a))
        End Function
#End Region

#Region "host"
        ''' <summary>Loads every script assembly (*.net.dll) of the folder and constructs its scripts, as the game's host does.</summary>
        Public Sub LoadScripts(folder As String)
            Dim asm As Reflection.Assembly
            Dim full As String = Path.GetFullPath(folder)
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(s, e)
                    Dim f As String = Path.Combine(full, New Reflection.AssemblyName(e.Name).Name & ".dll")
                    Return If(File.Exists(f), Reflection.Assembly.LoadFrom(f), Nothing)
                End Function
            For Each file As String In Directory.GetFiles(full, "*.net.dll")
                asm = Reflection.Assembly.LoadFile(file)
                For Each t As Type In asm.GetTypes().Where(Function(x) GetType(Script).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                    SettingsPathForLoading = Path.Combine(full, Path.GetFileNameWithoutExtension(file) & ".ini")
                    Try
                        Scripts.Add(CType(Activator.CreateInstance(t), Script))
                        Out.WriteLine("loaded: " & t.Name & " from " & Path.GetFileName(file))
                    Catch ex As Reflection.TargetInvocationException
                        Out.WriteLine("error: " & t.Name & " failed to start: " & ex.InnerException.ToString())
                    End Try
                Next
            Next
        End Sub

        Private Sub Guard(action As Action)
            Try
                action()
            Catch ex As Exception
                Out.WriteLine("error: " & ex.ToString())
            End Try
        End Sub

        ''' <summary>One frame: the game moves on, scripts whose interval is due tick, then they draw. New texts are printed.</summary>
        Public Sub RunTick()
            Stepping(1000 / FPS)
            For Each s In Scripts
                If Time >= s.NextTick Then
                    s.NextTick = Time + s.Interval
                    Guard(AddressOf s.RaiseTick)
                End If
            Next
            MouseMovement = New Vector2(0, 0)
            ShowFrame()
        End Sub

        Private Sub ShowFrame()
            Dim texts As New HashSet(Of String)
            For Each c In Draw().Where(Function(x) x.StartsWith("text "))
                Dim t As String = c.Substring(c.IndexOf(" "c, c.IndexOf("#"c)) + 1)
                If texts.Add(t) AndAlso Not lastTexts.Contains(t) Then Out.WriteLine("show: " & t.Trim())
            Next
            lastTexts = texts
        End Sub

        ''' <summary>Lets every script draw once and returns the recorded calls.</summary>
        Public Function Draw() As List(Of String)
            Dim g As New GTA.Graphics
            For Each s In Scripts
                Guard(Sub() s.RaiseDrawing(g))
            Next
            Return g.Calls
        End Function

        ''' <summary>As the game does on the enter key: out of the vehicle, or into the driver's seat of the nearest one within 4 units.</summary>
        Private Sub EnterOrLeaveVehicle()
            Dim c As Ped = Player.Character
            If c.Vehicle IsNot Nothing Then c.LeaveVehicle() : Exit Sub
            Dim v As Vehicle = Vehicles.Where(Function(x) x.Visible AndAlso x.Position.DistanceTo(c.Position) < 4).OrderBy(Function(x) x.Position.DistanceTo(c.Position)).FirstOrDefault()
            If v IsNot Nothing Then c.WarpIntoVehicle(v, VehicleSeat.Driver)
        End Sub

        Private Shared ReadOnly PadNames As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"BUMPER_LEFT", 4}, {"TRIGGER_LEFT", 5}, {"BUMPER_RIGHT", 6}, {"TRIGGER_RIGHT", 7}, {"DPAD_UP", 8}, {"DPAD_DOWN", 9},
            {"DPAD_LEFT", 10}, {"DPAD_RIGHT", 11}, {"START", 12}, {"BACK", 13}, {"X", 14}, {"Y", 15}, {"A", 16}, {"B", 17},
            {"STICK_LEFT", 18}, {"STICK_RIGHT", 19}}

        Private Shared Function F(s As String) As Single
            Return Single.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Carries out one input line of the host; False ends the session.</summary>
        Public Function Execute(line As String) As Boolean
            Dim w As String() = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 Then Return True
            Dim rest As String = line.Trim().Substring(w(0).Length).Trim()
            Dim gk As GameKey
            Dim k As Keys
            Select Case w(0).ToLowerInvariant()
                Case "quit" : Return False
                Case "tick"
                    For i As Integer = 1 To If(w.Length > 1, Integer.Parse(w(1)), 1) : RunTick() : Next
                Case "frame"
                    For Each c In Draw() : Out.WriteLine(c) : Next
                Case "key"
                    Execute("hold " & w(1))
                    Execute("release " & w(1))
                Case "hold", "release"
                    Dim down As Boolean = w(0).ToLowerInvariant() = "hold"
                    If [Enum].TryParse(w(1), True, gk) AndAlso Not IsNumeric(w(1)) Then
                        If down Then HeldGameKeys.Add(gk) Else HeldGameKeys.Remove(gk)
                        If down AndAlso gk = GameKey.EnterCar Then EnterOrLeaveVehicle()
                        ' Attack and aim sit on the mouse buttons, which go down and up as keys too.
                        If gk = GameKey.Attack Then Execute(w(0) & " LButton")
                        If gk = GameKey.Aim Then Execute(w(0) & " RButton")
                    ElseIf [Enum].TryParse(w(1), True, k) Then
                        ' A key goes down once when it is held and up once when it is released.
                        If down AndAlso HeldKeys.Add(k) Then
                            For Each s In Scripts : Guard(Sub() s.RaiseKeyDown(k)) : Next
                        ElseIf Not down AndAlso HeldKeys.Remove(k) Then
                            For Each s In Scripts : Guard(Sub() s.RaiseKeyUp(k)) : Next
                        End If
                    Else
                        Out.WriteLine("unknown key " & w(1))
                    End If
                Case "pad"
                    If w.Length = 2 Then
                        PadInUse = w(1).ToLowerInvariant() = "on"
                    Else
                        Dim b As Integer
                        If Not PadNames.TryGetValue(w(1), b) Then b = Integer.Parse(w(1))
                        If w(2).ToLowerInvariant() = "on" Then PadButtons.Add(b) Else PadButtons.Remove(b)
                    End If
                Case "stick"
                    For i As Integer = 0 To 3 : Sticks(i) = Integer.Parse(w(i + 1)) : Next
                Case "mouse"
                    ' While the player has control, moving the mouse up or down also tilts the game
                    ' camera, 90 degrees per unit, and in a vehicle sideways turns it.
                    MouseMovement = New Vector2(F(w(1)), F(w(2)))
                    If Player.Control Then
                        GameCamPitch = Math.Max(-89, Math.Min(89, GameCamPitch - MouseMovement.Y * 90))
                        GameCamHeading = (GameCamHeading - MouseMovement.X * 90 + 360) Mod 360
                    End If
                Case "arrest" : ArrestedUntil = Time + 3000
                Case "console"
                    For Each s In Scripts : Guard(Sub() s.RaiseConsole(rest)) : Next
                Case "command"
                    For Each s In Scripts
                        Dim h As ScriptCommandDelegate = Nothing
                        If s.Commands.TryGetValue(rest, h) Then Guard(Sub() h(s, New ObjectCollection From {Player.Character}))
                    Next
                Case "pos"
                    Player.Character.Position = New Vector3(F(w(1)), F(w(2)), F(w(3)))
                    Player.Character.vel = Vector3.Zero
                Case "spawn"
                    Dim p As New Vector3(F(w(3)), F(w(4)), F(w(5)))
                    Dim e As Entity
                    Select Case w(1).ToLowerInvariant()
                        Case "ped" : e = World.CreatePed(w(2), p)
                        Case "car" : e = World.CreateVehicle(w(2), p)
                        Case Else : e = World.CreateObject(w(2), p)
                    End Select
                    Out.WriteLine("spawned: " & e.ToString())
                Case "state" : Out.Write(State())
                Case "natives"
                    NativeFilter = If(rest = "", Nothing, New Regex(rest, RegexOptions.IgnoreCase))
                Case Else : Out.WriteLine("unknown input: " & line)
            End Select
            Return True
        End Function

        Public Function State() As String
            Dim c As Ped = Player.Character
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                "position: {0}{7}velocity: {13}{7}animation: {14}{7}heading: {8:0.#}{7}health: {1}/{9}{7}model: {2}{7}vehicle: {3}{7}wanted: {4}{7}control: {10}{7}peds: {5} vehicles: {6} objects: {11} blips: {12}{7}",
                c.Position, c.Health, c.Model.Name, If(c.CurrentVehicle Is Nothing, "none", c.CurrentVehicle.ToString()), Player.Wanted,
                Peds.Count, Vehicles.Count, Environment.NewLine, c.Heading, c.MaxHealth, Player.Control, Objects.Count, Blips.Count, c.Velocity,
                If(c.Animation.Progress() < 0, "none", c.Animation.SetName & "/" & c.Animation.Name & " at " & c.Animation.Progress().ToString("0.00", Globalization.CultureInfo.InvariantCulture)))
        End Function
#End Region

    End Class

End Namespace
