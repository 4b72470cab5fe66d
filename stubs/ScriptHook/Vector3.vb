' Stand-in for the game's script hook: not the game's library. A vector of the flat world, whose
' ground is Z = 0 everywhere, and the enums that src/AC130.vb names.
Imports System.Globalization

Namespace GTA
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Private Shared ReadOnly rnd As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)
        Public Shared ReadOnly RelativeBottom As New Vector3(0, 0, -1)
        Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeBack As New Vector3(0, -1, 0)

        Public ReadOnly Property Length As Single
            Get
                Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property

        Public Function DistanceTo(other As Vector3) As Single
            Return (other - Me).Length
        End Function

        ''' <summary>A random point within distance of this one.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim offset As New Vector3(CSng(rnd.NextDouble() * 2 - 1), CSng(rnd.NextDouble() * 2 - 1), CSng(rnd.NextDouble() * 2 - 1))
            If offset.Length > 1 Then offset /= offset.Length
            Return Me + offset * distance
        End Function

        ''' <summary>
        ''' In this stub the ground is the flat plane Z = 0, so this only sets Z to 0 and keeps X
        ''' and Y; the game's script hook instead finds the height of the real ground under the
        ''' point.
        ''' </summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Friend Function Normalized() As Vector3
            If Length = 0 Then Return Me
            Return Me / Length
        End Function

        ''' <summary>
        ''' Turns an offset by a rotation in degrees: X tilts up, Y rolls, Z is the heading, turning
        ''' counter-clockwise from north (+Y).
        ''' </summary>
        Friend Shared Function Rotate(offset As Vector3, rotation As Vector3) As Vector3
            Dim r = rotation.Y * Math.PI / 180, p = rotation.X * Math.PI / 180, h = rotation.Z * Math.PI / 180
            Dim v As New Vector3(CSng(offset.X * Math.Cos(r) + offset.Z * Math.Sin(r)), offset.Y, CSng(offset.Z * Math.Cos(r) - offset.X * Math.Sin(r)))
            v = New Vector3(v.X, CSng(v.Y * Math.Cos(p) - v.Z * Math.Sin(p)), CSng(v.Y * Math.Sin(p) + v.Z * Math.Cos(p)))
            Return New Vector3(CSng(v.X * Math.Cos(h) - v.Y * Math.Sin(h)), CSng(v.X * Math.Sin(h) + v.Y * Math.Cos(h)), v.Z)
        End Function

        ''' <summary>The rotation whose forward (+Y) points along this vector, without roll.</summary>
        Friend Function ToRotation() As Vector3
            Dim d = Normalized()
            Return New Vector3(CSng(Math.Asin(Math.Max(-1, Math.Min(1, d.Z))) * 180 / Math.PI), 0, CSng(Math.Atan2(-d.X, d.Y) * 180 / Math.PI))
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator /(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X / f, a.Y / f, a.Z / f)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Enum GroundType
        Closest
        NextAboveCurrent
    End Enum

    Public Enum ExplosionType
        Rocket
    End Enum

    Public Enum GameEpisode
        GTAIV
        Expansion
    End Enum

    Public Enum GameKey
        Aim
    End Enum

    Public Enum WeaponSlot
        Unarmed
    End Enum

    Public Enum Bone
        Head
    End Enum
End Namespace
