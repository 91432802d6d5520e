Namespace Model

    ''' <summary>
    ''' A point or direction in the layout's space (mm).
    ''' </summary>
    Public Structure Vec3
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ''' <summary>
        ''' The vector scaled to length 1; a zero vector stays zero, so callers can test the
        ''' length of the result for a degenerate input.
        ''' </summary>
        Public Function Normalized() As Vec3
            Dim l = Length
            If l = 0 Then Return New Vec3(0, 0, 0)
            Return New Vec3(X / l, Y / l, Z / l)
        End Function

        Public Function Dot(o As Vec3) As Double
            Return X * o.X + Y * o.Y + Z * o.Z
        End Function

        ''' <summary>
        ''' The right-handed cross product: X × Y = Z.
        ''' </summary>
        Public Function Cross(o As Vec3) As Vec3
            Return New Vec3(Y * o.Z - Z * o.Y, Z * o.X - X * o.Z, X * o.Y - Y * o.X)
        End Function

        Public Shared Function Min(a As Vec3, b As Vec3) As Vec3
            Return New Vec3(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z))
        End Function

        Public Shared Function Max(a As Vec3, b As Vec3) As Vec3
            Return New Vec3(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z))
        End Function

        Public Shared Operator +(a As Vec3, b As Vec3) As Vec3
            Return New Vec3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vec3, b As Vec3) As Vec3
            Return New Vec3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(a As Vec3) As Vec3
            Return New Vec3(-a.X, -a.Y, -a.Z)
        End Operator

        Public Shared Operator *(a As Vec3, f As Double) As Vec3
            Return New Vec3(a.X * f, a.Y * f, a.Z * f)
        End Operator
    End Structure

    ''' <summary>
    ''' A rigid placement: the origin and the three axes of a part's own coordinates, the axes
    ''' taken as the columns of its matrix.
    ''' </summary>
    Public Structure Frame3
        Public Property Origin As Vec3
        Public Property AxisX As Vec3
        Public Property AxisY As Vec3
        Public Property AxisZ As Vec3

        Public Shared ReadOnly Property Identity As Frame3
            Get
                Return New Frame3 With {.AxisX = New Vec3(1, 0, 0), .AxisY = New Vec3(0, 1, 0), .AxisZ = New Vec3(0, 0, 1)}
            End Get
        End Property

        ''' <summary>
        ''' A point in the frame's coordinates as a point outside it.
        ''' </summary>
        Public Function Apply(p As Vec3) As Vec3
            Return Origin + ApplyDir(p)
        End Function

        ''' <summary>
        ''' A direction in the frame's coordinates, turned only.
        ''' </summary>
        Public Function ApplyDir(d As Vec3) As Vec3
            Return AxisX * d.X + AxisY * d.Y + AxisZ * d.Z
        End Function

        ''' <summary>
        ''' A point outside as a point in the frame's coordinates. The frames made here are
        ''' orthonormal, so the transpose undoes the turn.
        ''' </summary>
        Public Function Inverse(p As Vec3) As Vec3
            Return InverseDir(p - Origin)
        End Function

        Public Function InverseDir(d As Vec3) As Vec3
            Return New Vec3(d.Dot(AxisX), d.Dot(AxisY), d.Dot(AxisZ))
        End Function

        ''' <summary>
        ''' This placement seen from outside <paramref name="outer"/>: the result applies this
        ''' frame first, then the outer one.
        ''' </summary>
        Public Function PlacedIn(outer As Frame3) As Frame3
            Return New Frame3 With {.Origin = outer.Apply(Origin), .AxisX = outer.ApplyDir(AxisX),
                .AxisY = outer.ApplyDir(AxisY), .AxisZ = outer.ApplyDir(AxisZ)}
        End Function
    End Structure

End Namespace
