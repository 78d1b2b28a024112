' Stand-in for the host kernel's Rhino.Geometry.Plane, written from its callers.
Namespace Rhino.Geometry
    Public Enum PlaneFitResult
        Success
        Inconclusive
        Failure
    End Enum

    Public Structure Plane
        Public Origin As Point3d, XAxis As Vector3d, YAxis As Vector3d, ZAxis As Vector3d

        ''' <summary>X is chosen perpendicular to the normal.</summary>
        Public Sub New(origin As Point3d, normal As Vector3d)
            Dim z = normal
            z.Unitize()
            Dim x = If(Math.Abs(z.Y) < 0.9, New Vector3d(z.Z, 0, -z.X), New Vector3d(1 - z.X * z.X, -z.X * z.Y, -z.X * z.Z))
            x.Unitize()
            Me.Origin = origin : XAxis = x : ZAxis = z
            YAxis = Vector3d.CrossProduct(z, x)
        End Sub

        ''' <summary>X along xAxis; Y is yAxis made perpendicular to X.</summary>
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            xAxis.Unitize()
            yAxis = yAxis - (yAxis * xAxis) * xAxis
            yAxis.Unitize()
            Me.Origin = origin : Me.XAxis = xAxis : Me.YAxis = yAxis
            ZAxis = Vector3d.CrossProduct(xAxis, yAxis)
        End Sub

        Public ReadOnly Property Normal As Vector3d
            Get
                Return ZAxis
            End Get
        End Property

        Public Shared ReadOnly WorldXY As New Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
        Public Shared ReadOnly Unset As New Plane With {.Origin = Point3d.Unset, .XAxis = Vector3d.Unset, .YAxis = Vector3d.Unset, .ZAxis = Vector3d.Unset}

        Public ReadOnly Property IsValid As Boolean
            Get
                Const tol = RhinoMath.SqrtEpsilon
                If Not (Origin.IsValid AndAlso XAxis.IsValid AndAlso YAxis.IsValid AndAlso ZAxis.IsValid) Then Return False
                If Math.Abs(XAxis.Length - 1) > tol OrElse Math.Abs(YAxis.Length - 1) > tol OrElse Math.Abs(ZAxis.Length - 1) > tol Then Return False
                If Math.Abs(XAxis * YAxis) > tol OrElse Math.Abs(YAxis * ZAxis) > tol OrElse Math.Abs(ZAxis * XAxis) > tol Then Return False
                Return Vector3d.CrossProduct(XAxis, YAxis) * ZAxis > 0
            End Get
        End Property

        Public Function PointAt(u As Double, v As Double) As Point3d
            Return Origin + u * XAxis + v * YAxis
        End Function

        Public Function PointAt(u As Double, v As Double, w As Double) As Point3d
            Return Origin + u * XAxis + v * YAxis + w * ZAxis
        End Function

        Public Function ClosestParameter(pt As Point3d, ByRef u As Double, ByRef v As Double) As Boolean
            Dim d = pt - Origin
            u = d * XAxis
            v = d * YAxis
            Return IsValid
        End Function

        Public Function ClosestPoint(pt As Point3d) As Point3d
            Dim u, v As Double
            ClosestParameter(pt, u, v)
            Return PointAt(u, v)
        End Function

        ''' <summary>Signed distance along the normal.</summary>
        Public Function DistanceTo(pt As Point3d) As Double
            Return (pt - Origin) * ZAxis
        End Function

        ''' <summary>Keeps the frame orthonormal (X first, then Y).</summary>
        Public Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            Dim o = xform * Origin
            Dim p = New Plane(o, xform * (Origin + XAxis) - o, xform * (Origin + YAxis) - o)
            If Not p.IsValid Then Return False
            Origin = p.Origin : XAxis = p.XAxis : YAxis = p.YAxis : ZAxis = p.ZAxis
            Return True
        End Function

        ''' <summary>Least squares: origin at the centroid, X along the most spread, normal along the least.</summary>
        Public Shared Function FitPlaneToPoints(points As IEnumerable(Of Point3d), ByRef plane As Plane) As PlaneFitResult
            Dim pts = If(points Is Nothing, New List(Of Point3d)(), points.Where(Function(p) p.IsValid).ToList())
            If pts.Count < 3 Then Return PlaneFitResult.Failure
            Dim c As New Point3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), pts.Average(Function(p) p.Z))
            Dim a(2, 2) As Double
            For Each p In pts
                Dim d() As Double = {p.X - c.X, p.Y - c.Y, p.Z - c.Z}
                For i = 0 To 2
                    For j = 0 To 2
                        a(i, j) += d(i) * d(j)
                    Next
                Next
            Next
            ' Jacobi rotations; columns of e are the eigenvectors.
            Dim e(2, 2) As Double
            e(0, 0) = 1 : e(1, 1) = 1 : e(2, 2) = 1
            For sweep = 1 To 50
                For p = 0 To 1
                    For q = p + 1 To 2
                        If Math.Abs(a(p, q)) < 1.0E-300 Then Continue For
                        Dim th = 0.5 * Math.Atan2(2 * a(p, q), a(q, q) - a(p, p))
                        Dim cs = Math.Cos(th), sn = Math.Sin(th)
                        For k = 0 To 2
                            Dim akp = a(k, p), akq = a(k, q), ekp = e(k, p), ekq = e(k, q)
                            a(k, p) = cs * akp - sn * akq : a(k, q) = sn * akp + cs * akq
                            e(k, p) = cs * ekp - sn * ekq : e(k, q) = sn * ekp + cs * ekq
                        Next
                        For k = 0 To 2
                            Dim apk = a(p, k), aqk = a(q, k)
                            a(p, k) = cs * apk - sn * aqk : a(q, k) = sn * apk + cs * aqk
                        Next
                    Next
                Next
            Next
            Dim idx = {0, 1, 2}.OrderByDescending(Function(i) a(i, i)).ToArray()
            Dim l0 = a(idx(0), idx(0)), l1 = a(idx(1), idx(1)), l2 = Math.Max(0, a(idx(2), idx(2)))
            If l0 <= 0 OrElse l1 <= RhinoMath.SqrtEpsilon * l0 Then Return PlaneFitResult.Failure
            Dim x As New Vector3d(e(0, idx(0)), e(1, idx(0)), e(2, idx(0)))
            Dim z = Vector3d.CrossProduct(x, New Vector3d(e(0, idx(1)), e(1, idx(1)), e(2, idx(1))))
            ' Normal towards +Z, X towards +X (ties go to the next axis).
            If z.Z < 0 OrElse (z.Z = 0 AndAlso (z.Y < 0 OrElse (z.Y = 0 AndAlso z.X < 0))) Then z = -z
            If x.X < 0 OrElse (x.X = 0 AndAlso (x.Y < 0 OrElse (x.Y = 0 AndAlso x.Z < 0))) Then x = -x
            plane = New Plane(c, x, Vector3d.CrossProduct(z, x))
            Return If(l1 - l2 <= RhinoMath.SqrtEpsilon * l0, PlaneFitResult.Inconclusive, PlaneFitResult.Success)
        End Function
    End Structure
End Namespace
