' Stand-in for the host CAD program's geometry API (BricsCAD .NET, namespace Teigha.Geometry):
' points, vectors, scales and 4x4 transformation matrices, with the members this library calls.
Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Function GetDistanceTo(other As Point2d) As Double
            Return Math.Sqrt((other.X - X) ^ 2 + (other.Y - Y) ^ 2)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1)
        End Function

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(p As Point3d, q As Point3d) As Vector3d
            Return New Vector3d(p.X - q.X, p.Y - q.Y, p.Z - q.Z)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            Return New Vector3d(X / l, Y / l, Z / l)
        End Function

        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        ''' <summary>True when both vectors point the same way (within 1e-10 of the angle's cosine).</summary>
        Public Function IsCodirectionalTo(v As Vector3d) As Boolean
            If Length = 0 OrElse v.Length = 0 Then Return False
            ' This stub compares the cosine against a fixed 1e-10. The real `Vector3d` compares
            ' with `Tolerance.Global` or a tolerance that is passed in.
            Return Math.Abs(GetNormal().DotProduct(v.GetNormal()) - 1) < 0.0000000001
        End Function

        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(X, Y, Z, 0).GetAsVector()
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d
        Public ReadOnly Xaxis As Vector3d
        Public ReadOnly Yaxis As Vector3d
        Public ReadOnly Zaxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin
            Me.Xaxis = xAxis
            Me.Yaxis = yAxis
            Me.Zaxis = xAxis.CrossProduct(yAxis)
        End Sub
    End Structure

    ''' <summary>Row-major 4x4 matrix acting on column vectors.</summary>
    Public Structure Matrix3d
        Private ReadOnly m() As Double

        Public Sub New(values() As Double)
            m = CType(values.Clone(), Double())
        End Sub

        Private ReadOnly Property Values As Double()
            Get
                If m Is Nothing Then Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
                Return m
            End Get
        End Property

        Public Function ToArray() As Double()
            Return CType(Values.Clone(), Double())
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        Public Shared Function Scaling(s As Scale3d) As Matrix3d
            ' This stub scales about the origin with separate X, Y and Z factors. The real
            ' `Matrix3d.Scaling` takes a single factor and a centre point and has no `Scale3d`
            ' overload.
            Return New Matrix3d(New Double() {s.X, 0, 0, 0, 0, s.Y, 0, 0, 0, 0, s.Z, 0, 0, 0, 0, 1})
        End Function

        ''' <summary>Rotation by angle (radians) about the Z axis through the origin.</summary>
        Public Shared Function RotationZ(angle As Double) As Matrix3d
            ' The real `Matrix3d` has no `RotationZ`. Its `Rotation` takes an angle, an axis and a
            ' centre point, while this stub always rotates about the Z axis through the origin.
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Return New Matrix3d(New Double() {c, -s, 0, 0, s, c, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
        End Function

        ''' <summary>Maps the XY plane onto the plane with the given normal (arbitrary axis algorithm).</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Dim n As Vector3d = normal.GetNormal()
            Dim ax As Vector3d
            If Math.Abs(n.X) < 1.0 / 64 AndAlso Math.Abs(n.Y) < 1.0 / 64 Then
                ax = Vector3d.YAxis.CrossProduct(n).GetNormal()
            Else
                ax = Vector3d.ZAxis.CrossProduct(n).GetNormal()
            End If
            Dim ay As Vector3d = n.CrossProduct(ax).GetNormal()
            Return New Matrix3d(New Double() {ax.X, ay.X, n.X, 0, ax.Y, ay.Y, n.Y, 0, ax.Z, ay.Z, n.Z, 0, 0, 0, 0, 1})
        End Function

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Dim v() As Double = Values
                Return New CoordinateSystem3d(New Point3d(v(3), v(7), v(11)), New Vector3d(v(0), v(4), v(8)), New Vector3d(v(1), v(5), v(9)))
            End Get
        End Property

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Dim v() As Double = Values
            Return New Point3d(v(0) * x + v(1) * y + v(2) * z + v(3) * w,
                               v(4) * x + v(5) * y + v(6) * z + v(7) * w,
                               v(8) * x + v(9) * y + v(10) * z + v(11) * w)
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim av() As Double = a.Values, bv() As Double = b.Values
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i * 4 + j) += av(i * 4 + k) * bv(k * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
    End Structure

End Namespace
