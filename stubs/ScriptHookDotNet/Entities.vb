' Stand-in for the game's script host API: the world's entities and what they carry. Each keeps
' the state the script sets and reads; the movement itself is done by ScriptHost.Engine.
Imports System.Drawing
Imports System.Dynamic

Namespace GTA

    Public Structure Model
        Public ReadOnly Hash As Integer

        Public Sub New(name As String)
            Hash = HashOf(name)
            SyncLock Names
                Names(Hash) = name.ToLowerInvariant()
            End SyncLock
        End Sub
        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub

        Private Shared ReadOnly Names As New Dictionary(Of Integer, String)
        Private Shared ReadOnly Helicopters As String() = {"maverick", "annihilator", "polmav", "tourmav", "buzzard", "swift"}
        Private Shared ReadOnly Boats As String() = {"jetmax", "squalo", "predator", "tropic", "marquis", "dinghy", "reefer", "tuga", "smuggler"}
        Private Shared ReadOnly Bikes As String() = {"faggio", "pcj", "nrg900", "sanchez", "bobber", "hellfury"}

        ''' <summary>The game's model hash: one-at-a-time of the lower case name.</summary>
        Public Shared Function HashOf(name As String) As Integer
            Dim h As UInteger = 0
            For Each c As Char In name.ToLowerInvariant()
                h = CUInt((CULng(h) + AscW(c)) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function

        Public ReadOnly Property Name As String
            Get
                Dim n As String = Nothing
                SyncLock Names
                    If Names.TryGetValue(Hash, n) Then Return n
                End SyncLock
                Return Hash.ToString()
            End Get
        End Property
        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return Helicopters.Contains(Name)
            End Get
        End Property
        Public ReadOnly Property isBoat As Boolean
            Get
                Return Boats.Contains(Name)
            End Get
        End Property
        Public ReadOnly Property isBike As Boolean
            Get
                Return Bikes.Contains(Name)
            End Get
        End Property
        ''' <summary>
        ''' Dimensions here come from fixed name lists and not from the model: a helicopter is
        ''' 3×12×3.5, a boat 3×9×2.5, a bike 0.8×2×1.2, and any other name, including an
        ''' unregistered hash, is 2×4.6×1.5. The game instead reads the real bounds of each model.
        ''' </summary>
        Public Function GetDimensions() As Vector3
            If isHelicopter Then Return New Vector3(3, 12, 3.5F)
            If isBoat Then Return New Vector3(3, 9, 2.5F)
            If isBike Then Return New Vector3(0.8F, 2, 1.2F)
            Return New Vector3(2, 4.6F, 1.5F)
        End Function

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure

    ''' <summary>Anything the world hands out by handle. Two references are equal when they are the same thing.</summary>
    Public MustInherit Class HandleObject
        Friend Alive As Boolean = True
        Private Shared lastHandle As Integer
        Public ReadOnly Handle As Integer = Threading.Interlocked.Increment(lastHandle)

        Public Overridable Function Exists() As Boolean
            Return Alive
        End Function
        Public Shared Operator =(a As HandleObject, b As HandleObject) As Boolean
            Return ReferenceEquals(a, b)
        End Operator
        Public Shared Operator <>(a As HandleObject, b As HandleObject) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return ReferenceEquals(Me, obj)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
    End Class

    ''' <summary>Free-form values the script hangs on an entity, read and written by name.</summary>
    Public Class Metadata
        Inherits DynamicObject
        Private ReadOnly values As New Dictionary(Of String, Object)
        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            ' A value never set reads as False, the default of the flags the script keeps here.
            If Not values.TryGetValue(binder.Name, result) Then result = False
            Return True
        End Function
        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            values(binder.Name) = value
            Return True
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits HandleObject
        Friend pos As Vector3
        Friend rot As Vector3
        Friend vel As Vector3
        Friend frozen As Boolean
        Friend AttachedTo As Entity
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3
        Friend Mission As Boolean = True
        Private meta As Metadata

        ''' <summary>Proof against bullets, fire, explosions, collisions and melee, in that order.</summary>
        Public Property Proofs As Boolean() = New Boolean(4) {}
        Public Property Model As Model
        Public Property Visible As Boolean = True
        Public Property Collision As Boolean = True
        Public Property isOnFire As Boolean

        Public Overridable Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property
        Public Property Rotation As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Rotation + AttachRotation
                Return rot
            End Get
            Set(value As Vector3)
                rot = value
            End Set
        End Property
        Public Property Heading As Single
            Get
                Dim h As Single = Rotation.Z Mod 360
                Return If(h < 0, h + 360, h)
            End Get
            Set(value As Single)
                rot.Z = value
            End Set
        End Property
        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property
        Public Overridable Property Velocity As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Velocity
                Return vel
            End Get
            Set(value As Vector3)
                vel = value
            End Set
        End Property
        Public Property FreezePosition As Boolean
            Get
                Return frozen
            End Get
            Set(value As Boolean)
                frozen = value
                If value Then vel = Vector3.Zero
            End Set
        End Property
        Public Property isRequiredForMission As Boolean
            Get
                Return Mission
            End Get
            Set(value As Boolean)
                Mission = value
            End Set
        End Property
        Public ReadOnly Property Metadata As Object
            Get
                If meta Is Nothing Then meta = New Metadata
                Return meta
            End Get
        End Property
        Public ReadOnly Property isOnScreen As Boolean
            Get
                Return Visible AndAlso ScriptHost.Engine.Current.IsOnScreen(Position)
            End Get
        End Property
        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property
        ''' <summary>The point at the given offset, turned with the entity's heading.</summary>
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Return Position + ScriptHost.Engine.Turn(offset, Heading)
        End Function
        Public Sub ApplyForce(force As Vector3)
            If Not frozen Then vel += force * PushScale
        End Sub
        ''' <summary>How much a unit of force changes the velocity: vehicles are ten times harder to push.</summary>
        Friend Overridable ReadOnly Property PushScale As Single
            Get
                Return 1
            End Get
        End Property
        ''' <summary>
        ''' The rotation argument is ignored in this stub, which applies only the linear force
        ''' through the one-argument overload. The game passes both vectors on to the native.
        ''' </summary>
        Public Sub ApplyForce(force As Vector3, rotation As Vector3)
            ApplyForce(force)
        End Sub
        Public Sub ApplyForceRelative(force As Vector3)
            ApplyForce(ScriptHost.Engine.Turn(force, Heading))
        End Sub
        Public Sub Detach()
            If AttachedTo IsNot Nothing Then
                pos = Position
                rot = Rotation
                AttachedTo = Nothing
            End If
        End Sub
        Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, collisions As Boolean, melee As Boolean)
            Proofs = {bullets, fire, explosions, collisions, melee}
        End Sub
        Public Sub NoLongerNeeded()
            Mission = False
        End Sub
        Public Sub Delete()
            ScriptHost.Engine.Current.Remove(Me)
        End Sub
        Public Function AttachBlip() As Blip
            Return ScriptHost.Engine.Current.Add(New Blip(Me))
        End Function
        Friend Overridable ReadOnly Property Radius As Single
            Get
                Return 0.5F
            End Get
        End Property
        Friend Sub AttachTo(parent As Entity, offset As Vector3, rotation As Vector3)
            If parent Is Nothing Then Exit Sub
            AttachedTo = parent
            AttachOffset = offset
            AttachRotation = rotation
        End Sub
        Public Overrides Function ToString() As String
            Return Model.Name & "#" & Handle
        End Function
    End Class

    Public Enum PedType
        Player1 = 0
        CivMale = 1
        Cop = 2
        CivFemale = 3
    End Enum

    Public Class Ped
        Inherits Entity
        Friend Vehicle As Vehicle
        Friend RagdollUntil As Double
        Friend DrawableVariation As Integer() = New Integer(10) {}
        Friend TextureVariation As Integer() = New Integer(10) {}
        Friend Hostile As Boolean
        Private hp As Integer = 200
        Public Property MaxHealth As Integer = 200
        Public Property PedType As PedType = PedType.CivMale
        Public Property PreventRagdoll As Boolean
        Public Property CanBeDraggedOutOfVehicle As Boolean = True
        Public Property CanBeKnockedOffBike As Boolean = True
        Public ReadOnly Property Animation As New PedAnimation(Me)
        Public ReadOnly Property Task As New PedTasks(Me)
        Public ReadOnly Property Euphoria As New Euphoria(Me)
        Public ReadOnly Property Weapons As New WeaponCollection

        Public Sub New()
            Mission = False
        End Sub

        Public Property Health As Integer
            Get
                Return hp
            End Get
            Set(value As Integer)
                hp = value
            End Set
        End Property
        Public ReadOnly Property isDead As Boolean
            Get
                Return hp <= 0
            End Get
        End Property
        Public ReadOnly Property isAlive As Boolean
            Get
                Return hp > 0
            End Get
        End Property
        Public Sub Die()
            hp = 0
        End Sub
        Public Overrides Property Position As Vector3
            Get
                If Vehicle IsNot Nothing Then Return Vehicle.Position
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                Unseat()
                MyBase.Position = value
            End Set
        End Property
        Public Overrides Property Velocity As Vector3
            Get
                If Vehicle IsNot Nothing Then Return Vehicle.Velocity
                Return MyBase.Velocity
            End Get
            Set(value As Vector3)
                MyBase.Velocity = value
            End Set
        End Property
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Vehicle
            End Get
        End Property
        Public Function isSittingInVehicle() As Boolean
            Return Vehicle IsNot Nothing
        End Function
        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            Unseat()
            Vehicle = v
            v.Occupants(seat) = Me
        End Sub
        Private Sub Unseat()
            If Vehicle Is Nothing Then Exit Sub
            For Each seat In Vehicle.Occupants.Where(Function(kv) kv.Value Is Me).Select(Function(kv) kv.Key).ToList()
                Vehicle.Occupants.Remove(seat)
            Next
            Vehicle = Nothing
        End Sub
        Friend Sub LeaveVehicle()
            If Vehicle Is Nothing Then Exit Sub
            Dim v As Vehicle = Vehicle
            Position = v.GetOffsetPosition(New Vector3(-v.Model.GetDimensions().X / 2 - 0.6F, 0, 0))
            pos.Z = Math.Max(ScriptHost.Engine.GroundZ + 1, v.Position.Z)
            vel = Vector3.Zero
        End Sub
        Public Property isRagdoll As Boolean
            Get
                Return RagdollUntil > ScriptHost.Engine.Current.Time
            End Get
            Set(value As Boolean)
                RagdollUntil = If(value, Double.MaxValue, 0)
            End Set
        End Property
        ''' <summary>
        ''' The second argument is ignored here, and the duration is simply added to the engine
        ''' clock. The game hands both to the native.
        ''' </summary>
        Public Sub ForceRagdoll(duration As Integer, unknown As Boolean)
            If Not PreventRagdoll Then RagdollUntil = ScriptHost.Engine.Current.Time + duration
        End Sub
        ''' <summary>
        ''' This is always False in this stub, unlike the game, which reports whether the ped is
        ''' actually getting up.
        ''' </summary>
        Public ReadOnly Property isGettingUp As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' This is always False in this stub, unlike the game, which reports whether the ped is
        ''' entering a vehicle.
        ''' </summary>
        Public ReadOnly Property isGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function isTouching(e As Entity) As Boolean
            Return ScriptHost.Engine.Touching(Me, e)
        End Function
        Friend Overrides ReadOnly Property Radius As Single
            Get
                Return 0.6F
            End Get
        End Property
        ''' <summary>
        ''' No skeleton exists here. The head is 0.6 above Position and every other bone is 0.3
        ''' above it, where the game returns the bone's true world position.
        ''' </summary>
        Public Function GetBonePosition(b As Bone) As Vector3
            If b = Bone.Head Then Return Position + New Vector3(0, 0, 0.6F)
            Return Position + New Vector3(0, 0, 0.3F)
        End Function
        Public Sub BecomeMissionCharacter()
            Mission = True
        End Sub
        ''' <summary>
        ''' This is an empty body in this stub. In the game the call silences the ped's ambient
        ''' speech.
        ''' </summary>
        Public Sub CancelAmbientSpeech()
        End Sub
    End Class

    Public Enum VehicleSeat
        None = -3
        AnyPassengerSeat = -2
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Class Vehicle
        Inherits Entity
        Friend ReadOnly Occupants As New Dictionary(Of VehicleSeat, Ped)
        Public Property EngineRunning As Boolean
        Public Property Health As Single = 1000
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property Color As ColorIndex
        Public Property FeatureColor1 As ColorIndex
        Public Property FeatureColor2 As ColorIndex
        Public Property SpecularColor As ColorIndex
        Public Property CanBeDamaged As Boolean = True
        Public Property CanBeVisiblyDamaged As Boolean = True

        Public Sub New()
            Mission = False
        End Sub
        ''' <summary>Speed along the vehicle's own direction.</summary>
        Public Property Speed As Single
            Get
                Return Velocity.Length()
            End Get
            Set(value As Single)
                vel = Direction * value
            End Set
        End Property
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            Occupants.TryGetValue(seat, p)
            Return p
        End Function
        Friend ReadOnly Property Driver As Ped
            Get
                Return GetPedOnSeat(VehicleSeat.Driver)
            End Get
        End Property
        Public Sub Repair()
            Health = 1000 : EngineHealth = 1000 : PetrolTankHealth = 1000
        End Sub
        Public Sub PlaceOnGroundProperly()
            pos.Z = ScriptHost.Engine.GroundZ
            rot.X = 0 : rot.Y = 0
        End Sub
        Friend Overrides ReadOnly Property PushScale As Single
            Get
                Return 0.1F
            End Get
        End Property
        Friend Overrides ReadOnly Property Radius As Single
            Get
                Dim d As Vector3 = Model.GetDimensions()
                Return Math.Max(d.X, d.Y) / 2
            End Get
        End Property
    End Class

    Public Class [Object]
        Inherits Entity
        Friend RecordsCollisions As Boolean
        Friend Collided As Boolean
        Friend ObjectHealth As Single = 1000
        Public Sub New()
            Mission = False
        End Sub
        ''' <summary>
        ''' The bone argument is ignored, so the object hangs at the offset from the ped's position,
        ''' turned by its heading, and does not follow that bone as it would in the game.
        ''' </summary>
        Public Sub AttachToPed(p As Ped, b As Bone, offset As Vector3, rotation As Vector3)
            AttachTo(p, offset, rotation)
        End Sub
        Public Sub AttachToVehicle(v As Vehicle, offset As Vector3, rotation As Vector3)
            AttachTo(v, offset, rotation)
        End Sub
    End Class

    Public Class Player
        Friend ped As New Ped With {.PedType = PedType.Player1, .Model = New Model("player")}
        Friend Control As Boolean = True
        Friend Wanted As Integer
        Friend PendingWanted As Integer = -1
        Friend MaxWanted As Integer = 6

        ''' <summary>A wanted level altered by a native takes effect here, within the maximum.</summary>
        Friend Sub ApplyWanted()
            If PendingWanted < 0 Then Exit Sub
            Wanted = Math.Min(PendingWanted, MaxWanted)
            PendingWanted = -1
        End Sub

        Public ReadOnly Property Character As Ped
            Get
                Return ped
            End Get
        End Property
        Public Property Model As Model
            Get
                Return ped.Model
            End Get
            Set(value As Model)
                ped.Model = value
                ped.DrawableVariation = New Integer(10) {}
                ped.TextureVariation = New Integer(10) {}
            End Set
        End Property
        Public Property MaxHealth As Integer
        Public Property CanControlCharacter As Boolean
            Get
                Return Control
            End Get
            Set(value As Boolean)
                Control = value
            End Set
        End Property
        Public Property WantedLevel As Integer
            Get
                Return Wanted
            End Get
            Set(value As Integer)
                Wanted = value
            End Set
        End Property
        Public Property IgnoredByEveryone As Boolean
        ''' <summary>The ped the player aims at: the first one on the camera ray within 2 units.</summary>
        Public Function GetTargetedPed() As Ped
            Return ScriptHost.Engine.Current.PedOnCameraRay()
        End Function
    End Class

    Public Enum BlipIcon
        AirHeliAndPlane = 56
        AnimalCar = 57
    End Enum
    Public Enum BlipDisplay
        Hidden = 0
        MapOnly = 1
        ArrowOnly = 2
        ArrowAndMap = 3
    End Enum
    Public Enum BlipColor
        White = 0
        Red = 1
    End Enum

    Public Class Blip
        Inherits HandleObject
        Public ReadOnly Target As Entity
        Public Property Icon As BlipIcon
        Public Property Name As String = ""
        Public Property Scale As Single = 1
        Public Property Display As BlipDisplay = BlipDisplay.ArrowAndMap
        Public Property Color As BlipColor
        Public Property Friendly As Boolean
        Friend Sub New(target As Entity)
            Me.Target = target
        End Sub
        Public Sub Delete()
            ScriptHost.Engine.Current.Remove(Me)
        End Sub
    End Class

    Public Class Camera
        Inherits HandleObject
        Friend pos As Vector3
        Friend rot As Vector3
        Friend AttachedPed As Ped
        Friend AttachOffset As Vector3
        Friend LookAtEntity As Entity
        Friend ReadOnly IsGameCamera As Boolean
        Public Property FOV As Single = 70

        Public Sub New()
            ScriptHost.Engine.Current.Add(Me)
        End Sub
        Friend Sub New(gameCamera As Boolean)
            IsGameCamera = gameCamera
        End Sub

        Public Property Position As Vector3
            Get
                If IsGameCamera Then Return ScriptHost.Engine.Current.GameCameraPosition()
                If AttachedPed IsNot Nothing Then Return AttachedPed.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property
        Public Property Rotation As Vector3
            Get
                If IsGameCamera Then Return ScriptHost.Engine.Current.GameCameraRotation()
                If LookAtEntity IsNot Nothing Then Return Helper.DirectionToRotation(LookAtEntity.Position - Position, 0)
                Return rot
            End Get
            Set(value As Vector3)
                rot = value
                LookAtEntity = Nothing
            End Set
        End Property
        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property
        Public ReadOnly Property Heading As Single
            Get
                Return Helper.DirectionToHeading(Direction)
            End Get
        End Property
        Public ReadOnly Property isActive As Boolean
            Get
                Return ScriptHost.Engine.Current.ActiveCamera Is Me
            End Get
        End Property
        Public Sub Activate()
            ScriptHost.Engine.Current.ActiveCamera = Me
        End Sub
        Public Sub Deactivate()
            If isActive Then ScriptHost.Engine.Current.ActiveCamera = Nothing
        End Sub
        Public Sub LookAt(e As Entity)
            LookAtEntity = e
        End Sub
    End Class

    Public Class Light
        Inherits HandleObject
        Public Property Color As Color
        Public Property Range As Single
        Public Property Intensity As Single
        Public Property Position As Vector3
        Public Property Enabled As Boolean
        Public Sub New(color As Color, range As Single, intensity As Single, position As Vector3)
            Me.Color = color : Me.Range = range : Me.Intensity = intensity : Me.Position = position
            ScriptHost.Engine.Current.Add(Me)
        End Sub
    End Class

    Public Class Checkpoint
        Inherits HandleObject
        Public Property Position As Vector3
        Public Property Color As Color
        Public Property Diameter As Single
        Public Property Visible As Boolean = True
        Public Sub New(position As Vector3, color As Color, diameter As Single)
            Me.Position = position : Me.Color = color : Me.Diameter = diameter
            ScriptHost.Engine.Current.Add(Me)
        End Sub
    End Class

    <Flags>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown02 = 2
        Unknown03 = 4
        Unknown04 = 8
        Unknown05 = 16
        Unknown06 = 32
    End Enum

    Public Class AnimationSet
        Public ReadOnly Property Name As String
        Public ReadOnly Property isInMemory As Boolean
            Get
                Return ScriptHost.Engine.Current.LoadedAnimationSets.Contains(Name)
            End Get
        End Property
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Sub LoadToMemory()
            ScriptHost.Engine.Current.LoadedAnimationSets.Add(Name)
        End Sub
    End Class

    ''' <summary>One animation at a time. Each lasts one second of game time at speed 1, then ends.</summary>
    Public Class PedAnimation
        Private ReadOnly ped As Ped
        Friend SetName As String = ""
        Friend Name As String = ""
        Friend Started As Double
        Friend Speed As Single = 1
        Friend Const Duration As Double = 1000
        Friend Sub New(p As Ped)
            ped = p
        End Sub
        Public Sub Play(animSet As AnimationSet, animName As String, blend As Single)
            Play(animSet, animName, blend, AnimationFlags.None)
        End Sub
        ''' <summary>
        ''' Blend and flags are ignored, and every animation lasts a fixed 1000 ms of engine time at
        ''' speed 1 whatever its real clip length. The set is not checked against the loaded sets
        ''' either.
        ''' </summary>
        Public Sub Play(animSet As AnimationSet, animName As String, blend As Single, flags As AnimationFlags)
            SetName = If(animSet Is Nothing, "", animSet.Name)
            Name = animName
            Started = ScriptHost.Engine.Current.Time
            Speed = 1
        End Sub
        Friend Function Progress() As Double
            If Name = "" Then Return -1
            Dim t As Double = (ScriptHost.Engine.Current.Time - Started) * Speed / Duration
            Return If(t < 1, t, -1)
        End Function
        Friend Function isPlaying(setName As String, animName As String) As Boolean
            Return String.Equals(Me.SetName, setName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Name, animName, StringComparison.OrdinalIgnoreCase) AndAlso Progress() >= 0
        End Function
        Public Function isPlaying(animSet As AnimationSet, animName As String) As Boolean
            Return animSet IsNot Nothing AndAlso isPlaying(animSet.Name, animName)
        End Function
        Public Function GetCurrentAnimationTime(animSet As AnimationSet, animName As String) As Single
            If Not isPlaying(animSet, animName) Then Return 0
            Return CSng(Progress())
        End Function
    End Class

    Public Enum ShootMode
        Continuous = 0
        Burst = 3
    End Enum

    ''' <summary>What the ped was told to do last; leaving the vehicle is done at once.</summary>
    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public Property AlwaysKeepTask As Boolean
        Friend Current As String = ""
        Friend Target As Vector3
        Friend Speed As Single
        Friend Sub New(p As Ped)
            ped = p
        End Sub
        Public Sub ClearAll()
            Current = ""
        End Sub
        Public Sub ClearAllImmediately()
            Current = ""
            ped.LeaveVehicle()
        End Sub
        Public Sub LeaveVehicle()
            Current = ""
            ped.LeaveVehicle()
        End Sub
        ''' <summary>
        ''' obeyTraffic is ignored. Only the task name, the target and the speed are recorded for
        ''' the engine to act on.
        ''' </summary>
        Public Sub DriveTo(position As Vector3, speed As Single, obeyTraffic As Boolean)
            Current = "DriveTo" : Target = position : Me.Speed = speed
        End Sub
        Public Sub TurnTo(position As Vector3)
            ped.Heading = Helper.DirectionToHeading(position - ped.Position)
        End Sub
        ''' <summary>
        ''' The shoot mode is ignored. Only the task name is recorded, and the ped is marked hostile
        ''' when the target is the player's character.
        ''' </summary>
        Public Sub ShootAt(target As Ped, mode As ShootMode)
            Current = "ShootAt"
            ped.Hostile = target Is ScriptHost.Engine.Current.Player.Character
        End Sub
        ''' <summary>
        ''' The target and duration are ignored here, and the call only records the task name
        ''' "Flee". In the game the ped runs from that ped for that long.
        ''' </summary>
        Public Sub FleeFromChar(target As Ped, duration As Integer)
            Current = "Flee"
        End Sub
    End Class

    Public Class Euphoria
        Public ReadOnly Property BodyBalance As EuphoriaBodyBalance
        Friend Sub New(p As Ped)
            BodyBalance = New EuphoriaBodyBalance(p)
        End Sub
    End Class
    Public Class EuphoriaBodyBalance
        Private ReadOnly ped As Ped
        Friend Sub New(p As Ped)
            ped = p
        End Sub
        Public Sub Start(duration As Integer)
            ped.ForceRagdoll(duration, True)
        End Sub
    End Class

    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat = 1
        Handgun_Glock = 7
        Rifle_M4 = 15
    End Enum

    Public Class WeaponInfo
        Private ReadOnly owner As WeaponCollection
        Public ReadOnly Property Type As Weapon
        Public Property Ammo As Integer
        Friend Sub New(o As WeaponCollection, t As Weapon)
            owner = o : Type = t
        End Sub
        Public Sub [Select]()
            owner.CurrentType = Type
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly all As New Dictionary(Of Weapon, WeaponInfo)
        Friend CurrentType As Weapon = Weapon.Unarmed
        Default Public ReadOnly Property Item(w As Weapon) As WeaponInfo
            Get
                If Not all.ContainsKey(w) Then all(w) = New WeaponInfo(Me, w)
                Return all(w)
            End Get
        End Property
        Public ReadOnly Property Current As WeaponInfo
            Get
                Return Item(CurrentType)
            End Get
        End Property
        Public ReadOnly Property Unarmed As WeaponInfo
            Get
                Return Item(Weapon.Unarmed)
            End Get
        End Property
    End Class

    Public Class PedCollection
        Inherits List(Of Ped)
        Public Sub RemoveDead()
            RemoveAll(Function(p) p Is Nothing OrElse Not p.Exists() OrElse p.isDead)
        End Sub
        Public Sub OrderByDistanceTo(position As Vector3)
            Sort(Function(a, b) a.Position.DistanceTo(position).CompareTo(b.Position.DistanceTo(position)))
        End Sub
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    Public Class NonExistingObjectException
        Inherits Exception
    End Class

End Namespace
