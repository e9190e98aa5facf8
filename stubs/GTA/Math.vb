' Stand-in for the game host API: vectors, models and the Helper conversions (flat world, ground
' at Z = 0; heading 0 faces north (+Y) and grows counter-clockwise).
Imports System.Globalization

Namespace GTA
    Public Structure Vector3
        Public X, Y, Z As Single
        Private Shared ReadOnly rnd As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Function DistanceTo(v As Vector3) As Single
            Return (v - Me).Length()
        End Function
        Public Function DistanceTo2D(v As Vector3) As Single
            Return CSng(Math.Sqrt((v.X - X) ^ 2 + (v.Y - Y) ^ 2))
        End Function
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l = v.Length()
            If l = 0 Then Return Zero
            Return v * (1 / l)
        End Function
        ''' <summary>A point at the given distance in a random horizontal direction.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a As Double
            SyncLock rnd : a = rnd.NextDouble() * 2 * Math.PI : End SyncLock
            Return New Vector3(CSng(X + Math.Cos(a) * distance), CSng(Y + Math.Sin(a) * distance), Z)
        End Function
        Public Function ToGround() As Vector3
            ' Z is just set to 0, unlike the game, which looks up the ground height at that point.
            Return New Vector3(X, Y, 0)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "X:{0} Y:{1} Z:{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Model
        Public ReadOnly Name As String
        Private Shared ReadOnly bikes As String() = {"nrg900", "pcj", "faggio", "sanchez", "hellfury", "zombieb"}

        Public Sub New(name As String)
            Me.Name = If(name, "").ToLowerInvariant()
        End Sub
        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        ''' <summary>One-at-a-time hash of the lower-case name; 0 for an empty model.</summary>
        Public ReadOnly Property Hash As Integer
            Get
                If String.IsNullOrEmpty(Name) Then Return 0
                Dim h As UInteger = 0
                For Each c In Name
                    h += CUInt(AscW(c)) : h += h << 10 : h = h Xor (h >> 6)
                Next
                h += h << 3 : h = h Xor (h >> 11) : h += h << 15
                Return CInt(h And &H7FFFFFFFUI)
            End Get
        End Property
        ''' <summary>
        ''' Bikes are only the six names in the fixed list, so any other bike model counts as a car;
        ''' the game asks its own model data instead.
        ''' </summary>
        Public ReadOnly Property isBike As Boolean
            Get
                Return Array.IndexOf(bikes, Name) >= 0
            End Get
        End Property
        ''' <summary>
        ''' Any model outside the bike list, even an empty one, counts as a car here, unlike the
        ''' game's check.
        ''' </summary>
        Public ReadOnly Property isCar As Boolean
            Get
                Return Not isBike
            End Get
        End Property
        ''' <summary>Width, length and height.</summary>
        Public Function GetDimensions() As Vector3
            ' Fixed sizes for bike or car rather than the model's own dimensions, which the game
            ' reports.
            Return If(isBike, New Vector3(0.8, 2.2, 1.2), New Vector3(2, 5, 1.5))
        End Function
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(d As Single) As Single
            Return CSng(d * Math.PI / 180)
        End Function
        Public Shared Function RadianToDegree(r As Single) As Single
            Return CSng(r * 180 / Math.PI)
        End Function
        Public Shared Function DirectionToHeading(dir As Vector3) As Single
            Dim h = RadianToDegree(CSng(Math.Atan2(-dir.X, dir.Y)))
            Return If(h < 0, h + 360, h)
        End Function
        Public Shared Function RotationToDirection(rot As Vector3) As Vector3
            Dim z = DegreeToRadian(rot.Z), x = DegreeToRadian(rot.X)
            Return New Vector3(CSng(-Math.Sin(z) * Math.Cos(x)), CSng(Math.Cos(z) * Math.Cos(x)), CSng(Math.Sin(x)))
        End Function
        Public Shared Function DirectionToRotation(dir As Vector3, roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Return New Vector3(RadianToDegree(CSng(Math.Asin(dir.Z))), roll, DirectionToHeading(dir))
        End Function
        Public Shared Function StringToBoolean(s As String, defaultValue As Boolean) As Boolean
            Select Case If(s, "").Trim().ToLowerInvariant()
                Case "1", "true", "yes", "on" : Return True
                Case "0", "false", "no", "off" : Return False
            End Select
            Return defaultValue
        End Function
    End Class
End Namespace
