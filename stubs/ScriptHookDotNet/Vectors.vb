' Stand-in for the game's script host API: vectors and the Helper conversions.
' Headings are in degrees, 0 faces north (+Y) and they grow counter-clockwise.
Imports System.Math

Namespace GTA

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##} {1:0.##}", X, Y)
        End Function
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Function DistanceTo(v As Vector3) As Single
            Return (Me - v).Length()
        End Function
        Public Function DistanceTo2D(v As Vector3) As Single
            Return CSng(Sqrt((X - v.X) ^ 2 + (Y - v.Y) ^ 2))
        End Function
        ''' <summary>A random point at the given distance around this one, on the same height.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a As Double = ScriptHost.Engine.Random.NextDouble() * 2 * PI
            Return New Vector3(CSng(X + Cos(a) * distance), CSng(Y + Sin(a) * distance), Z)
        End Function
        Public Function ToGround() As Vector3
            ' Every point gets the same height in this stub, the host engine's GroundZ, whatever
            ' its X and Y, whereas ScriptHookDotNet asks the game for the ground height under the
            ' point.
            Return New Vector3(X, Y, ScriptHost.Engine.GroundZ)
        End Function
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3) As Vector3
            Return New Vector3(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Single, a As Vector3) As Vector3
            Return a * s
        End Operator
        Public Shared Operator /(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##} {1:0.##} {2:0.##}", X, Y, Z)
        End Function
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(deg As Single) As Single
            Return CSng(deg * PI / 180)
        End Function
        Public Shared Function HeadingToDirection(heading As Single) As Vector3
            Dim h As Double = DegreeToRadian(heading)
            Return New Vector3(CSng(-Sin(h)), CSng(Cos(h)), 0)
        End Function
        Public Shared Function DirectionToHeading(dir As Vector3) As Single
            Dim h As Double = -Atan2(dir.X, dir.Y) * 180 / PI
            If h < 0 Then h += 360
            Return CSng(h)
        End Function
        ''' <summary>Pitch in X, the given roll in Y and the heading in Z, all in degrees.</summary>
        Public Shared Function DirectionToRotation(dir As Vector3, roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Dim pitch As Double = Atan2(dir.Z, Sqrt(dir.X * dir.X + dir.Y * dir.Y)) * 180 / PI
            Return New Vector3(CSng(pitch), roll, DirectionToHeading(dir))
        End Function
        Public Shared Function RotationToDirection(rot As Vector3) As Vector3
            Dim p As Double = DegreeToRadian(rot.X)
            Dim h As Double = DegreeToRadian(rot.Z)
            Return New Vector3(CSng(-Sin(h) * Cos(p)), CSng(Cos(h) * Cos(p)), CSng(Sin(p)))
        End Function
        Public Shared Function StringToModel(name As String) As Model
            Return New Model(name)
        End Function
    End Class

End Namespace
