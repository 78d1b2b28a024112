' Stand-in for the host kernel's Rhino.Geometry.Sphere, written from its callers.
Namespace Rhino.Geometry

    Public Structure Sphere
        Public Property Center As Point3d
        Public Property Radius As Double

        Public Sub New(center As Point3d, radius As Double)
            Me.Center = center
            Me.Radius = radius
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Center.IsValid AndAlso Radius > 0 AndAlso Not Double.IsInfinity(Radius)
            End Get
        End Property

        ''' <summary>
        ''' Least-squares sphere: the algebraic fit, refined to minimise the squared distances to the
        ''' surface. An invalid sphere when the points fix none (fewer than four, or all on one plane).
        ''' </summary>
        Public Shared Function FitSphereToPoints(points As IEnumerable(Of Point3d)) As Sphere
            Dim p = points.ToArray()
            Dim n = p.Length
            If n < 4 Then Return New Sphere()
            Dim c0 = Point3d.Origin
            For Each q In p
                c0 += q
            Next
            c0 /= n
            Dim s = Math.Sqrt(p.Sum(Function(q) (q - c0).SquareLength) / n)
            If s = 0 Then Return New Sphere()
            ' Normal equations of 2a·x + 2b·y + 2c·z + k = |x|² on points scaled about their centroid.
            Dim m(3, 4) As Double
            For Each q In p
                Dim v = (q - c0) / s
                Dim r = {2 * v.X, 2 * v.Y, 2 * v.Z, 1.0}
                For i = 0 To 3
                    For j = 0 To 3
                        m(i, j) += r(i) * r(j)
                    Next
                    m(i, 4) += r(i) * v.SquareLength
                Next
            Next
            For col = 0 To 3
                Dim piv = col
                For i = col + 1 To 3
                    If Math.Abs(m(i, col)) > Math.Abs(m(piv, col)) Then piv = i
                Next
                If Math.Abs(m(piv, col)) < 0.0000000001 * n Then Return New Sphere()
                For j = 0 To 4
                    Dim t = m(col, j) : m(col, j) = m(piv, j) : m(piv, j) = t
                Next
                For i = 0 To 3
                    If i = col Then Continue For
                    Dim f = m(i, col) / m(col, col)
                    For j = col To 4
                        m(i, j) -= f * m(col, j)
                    Next
                Next
            Next
            Dim a = New Vector3d(m(0, 4) / m(0, 0), m(1, 4) / m(1, 1), m(2, 4) / m(2, 2))
            Dim r2 = m(3, 4) / m(3, 3) + a.SquareLength
            If r2 <= 0 Then Return New Sphere()
            Dim ctr = c0 + a * s
            ' Geometric refinement: c = mean(p) - r·mean(unit(p - c)), r = mean|p - c|.
            For it = 1 To 200
                Dim rad = 0.0, u = New Vector3d(0, 0, 0)
                For Each q In p
                    Dim d = q - ctr
                    rad += d.Length / n
                    If d.Unitize() Then u += d / n
                Next
                Dim nc = c0 - u * rad
                Dim moved = nc.DistanceTo(ctr)
                ctr = nc
                If moved < 0.0000000000001 * s Then Exit For
            Next
            Return New Sphere(ctr, p.Average(Function(q) q.DistanceTo(ctr)))
        End Function

        Public Function ToNurbsSurface() As NurbsSurface
            Return New NurbsSurface(Center, Radius)
        End Function

        Public Function GetBoundingBox() As BoundingBox
            Dim d = New Vector3d(Radius, Radius, Radius)
            Return New BoundingBox(Center - d, Center + d)
        End Function
    End Structure

End Namespace
