' Stand-in for the host kernel's Rhino.Geometry.Transform, written from its callers.
Namespace Rhino.Geometry
    ''' <summary>4x4 row-major, on column vectors; a default Transform is all zero.</summary>
    Public Structure Transform
        ' Copied before every write, so copies never share it.
        Private m As Double()

        Default Public Property Item(row As Integer, column As Integer) As Double
            Get
                ' Row and column are not checked one by one, so (0, 4) reads element (1, 0), and a
                ' default transform reads 0 at any index. RhinoCommon's indexer throws
                ' IndexOutOfRangeException for a row or column outside 0 to 3.
                Return If(m Is Nothing, 0.0, m(row * 4 + column))
            End Get
            Set(value As Double)
                Dim a(15) As Double
                If m IsNot Nothing Then Array.Copy(m, a, 16)
                a(row * 4 + column) = value
                m = a
            End Set
        End Property

        Private Shared Function Diagonal(d As Double) As Transform
            Dim t As New Transform With {.m = New Double(15) {}}
            For i = 0 To 3
                t.m(i * 5) = d
            Next
            Return t
        End Function

        Public Shared ReadOnly Identity As Transform = Diagonal(1)
        Public Shared ReadOnly Unset As New Transform With {.m = Enumerable.Repeat(RhinoMath.UnsetValue, 16).ToArray()}

        Public ReadOnly Property IsValid As Boolean
            Get
                Return m Is Nothing OrElse m.All(AddressOf RhinoMath.IsValidDouble)
            End Get
        End Property

        Public Shared Function PlanarProjection(plane As Plane) As Transform
            Dim n = plane.ZAxis
            n.Unitize()
            Dim v() As Double = {n.X, n.Y, n.Z}
            Dim d = (plane.Origin - Point3d.Origin) * n
            Dim t = Identity
            For i = 0 To 2
                For j = 0 To 2
                    t(i, j) -= v(i) * v(j)
                Next
                t(i, 3) = d * v(i)
            Next
            Return t
        End Function

        ''' <summary>Coordinates in plane1's frame to the same coordinates in plane0's frame.</summary>
        Public Shared Function ChangeBasis(plane0 As Plane, plane1 As Plane) As Transform
            Dim inv As Transform = Nothing
            If Not Frame(plane1).TryGetInverse(inv) Then Return Unset
            Return Frame(plane0) * inv
        End Function

        ' Columns X, Y, Z, Origin: plane coordinates to world.
        Private Shared Function Frame(p As Plane) As Transform
            Dim t = Identity
            Dim c() As Vector3d = {p.XAxis, p.YAxis, p.ZAxis, p.Origin - Point3d.Origin}
            For j = 0 To 3
                t(0, j) = c(j).X : t(1, j) = c(j).Y : t(2, j) = c(j).Z
            Next
            Return t
        End Function

        Public Function TryGetInverse(ByRef inverse As Transform) As Boolean
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3
                    a(i, j) = Me(i, j)
                Next
                a(i, i + 4) = 1
            Next
            For c = 0 To 3
                Dim p = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-14 OrElse Not RhinoMath.IsValidDouble(a(p, c)) Then Return False
                For k = 0 To 7
                    Dim s = a(c, k) : a(c, k) = a(p, k) : a(p, k) = s
                Next
                Dim f = a(c, c)
                For k = 0 To 7
                    a(c, k) /= f
                Next
                For r = 0 To 3
                    If r = c OrElse a(r, c) = 0 Then Continue For
                    Dim g = a(r, c)
                    For k = 0 To 7
                        a(r, k) -= g * a(c, k)
                    Next
                Next
            Next
            Dim t = Diagonal(0)
            For i = 0 To 3
                For j = 0 To 3
                    t.m(i * 4 + j) = a(i, j + 4)
                Next
            Next
            inverse = t
            Return True
        End Function

        Public Shared Operator *(a As Transform, b As Transform) As Transform
            Dim t = Diagonal(0)
            For i = 0 To 3
                For j = 0 To 3
                    Dim s = 0.0
                    For k = 0 To 3
                        s += a(i, k) * b(k, j)
                    Next
                    t.m(i * 4 + j) = s
                Next
            Next
            Return t
        End Operator

        Public Shared Operator *(t As Transform, p As Point3d) As Point3d
            Dim w = t(3, 0) * p.X + t(3, 1) * p.Y + t(3, 2) * p.Z + t(3, 3)
            If w = 0 Then w = 1
            Return New Point3d((t(0, 0) * p.X + t(0, 1) * p.Y + t(0, 2) * p.Z + t(0, 3)) / w,
                               (t(1, 0) * p.X + t(1, 1) * p.Y + t(1, 2) * p.Z + t(1, 3)) / w,
                               (t(2, 0) * p.X + t(2, 1) * p.Y + t(2, 2) * p.Z + t(2, 3)) / w)
        End Operator

        Public Shared Operator *(t As Transform, v As Vector3d) As Vector3d
            Return New Vector3d(t(0, 0) * v.X + t(0, 1) * v.Y + t(0, 2) * v.Z,
                                t(1, 0) * v.X + t(1, 1) * v.Y + t(1, 2) * v.Z,
                                t(2, 0) * v.X + t(2, 1) * v.Y + t(2, 2) * v.Z)
        End Operator
    End Structure
End Namespace
