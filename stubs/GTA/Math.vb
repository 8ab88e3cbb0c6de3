' Stand-in for the game (GTA IV's .NET ScriptHook): vectors and angle helpers.
Namespace GTA

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As New Vector3(0, 1, 0)
        Public Shared ReadOnly Property WorldEast As New Vector3(1, 0, 0)
        Public Shared ReadOnly Property WorldWest As New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeTop As New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As New Vector3(0, 0, -1)
        Public Shared ReadOnly Property RelativeFront As New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As New Vector3(-1, 0, 0)

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Sub Normalize()
            Dim n = Normalize(Me)
            X = n.X : Y = n.Y : Z = n.Z
        End Sub

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function

        Public Function DistanceTo(v As Vector3) As Single
            Return (Me - v).Length()
        End Function

        Public Function DistanceTo2D(v As Vector3) As Single
            Return New Vector3(X - v.X, Y - v.Y, 0).Length()
        End Function

        ''' <summary>
        ''' The angle comes from Host.Rnd, so the spot only looks random and repeats between runs.
        ''' The point stays at the given distance in X and Y with Z unchanged, and nothing checks
        ''' that it lies on a road or on ground.
        ''' </summary>
        Public Function Around(distance As Single) As Vector3
            Dim a = Host.Rnd.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(a) * distance), CSng(System.Math.Sin(a) * distance), 0)
        End Function

        ' The stand-in's ground is the plane Z = 0.
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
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

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub

        Public Shared Operator +(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X + b.X, a.Y + b.Y)
        End Operator
        Public Shared Operator -(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X - b.X, a.Y - b.Y)
        End Operator
        Public Shared Operator *(a As Vector2, s As Single) As Vector2
            Return New Vector2(a.X * s, a.Y * s)
        End Operator
    End Structure

    ' Headings and rotations in degrees; heading 0 faces +Y (north) and grows anticlockwise.
    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(d As Single) As Single
            Return CSng(d * System.Math.PI / 180)
        End Function

        Public Shared Function RadianToDegree(r As Double) As Single
            Return CSng(r * 180 / System.Math.PI)
        End Function

        Public Shared Function HeadingToDirection(h As Single) As Vector3
            Dim r = DegreeToRadian(h)
            Return New Vector3(CSng(-System.Math.Sin(r)), CSng(System.Math.Cos(r)), 0)
        End Function

        Public Shared Function DirectionToHeading(d As Vector3) As Single
            Dim h = RadianToDegree(System.Math.Atan2(-d.X, d.Y))
            Return If(h < 0, h + 360, h)
        End Function

        ' Rotation = (pitch, roll, heading).
        Public Shared Function DirectionToRotation(d As Vector3, roll As Single) As Vector3
            d = Vector3.Normalize(d)
            Return New Vector3(RadianToDegree(System.Math.Asin(System.Math.Max(-1, System.Math.Min(1, d.Z)))), roll, DirectionToHeading(d))
        End Function

        Public Shared Function RotationToDirection(r As Vector3) As Vector3
            Dim p = DegreeToRadian(r.X)
            Dim f = HeadingToDirection(r.Z) * CSng(System.Math.Cos(p))
            Return New Vector3(f.X, f.Y, CSng(System.Math.Sin(p)))
        End Function
    End Class

End Namespace
