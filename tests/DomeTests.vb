Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class DomeTests

    ''' <summary>
    ''' Every test point is built on the sphere about C with radius R, so fits and facet checks
    ''' compare against these two values.
    ''' </summary>
    Private Shared ReadOnly C As New Point3d(1, -2, 3)
    Private Const R As Double = 4.0

    ''' <summary>
    ''' lon and lat are in degrees; lat 90 with the default radius gives C + (0, 0, 4) = (1, -2, 7),
    ''' and rad lets a test shrink the sphere while keeping its centre.
    ''' </summary>
    Private Shared Function OnSphere(lon As Double, lat As Double, Optional rad As Double = R) As Point3d
        Dim a = lon * Math.PI / 180, b = lat * Math.PI / 180
        Return C + rad * New Vector3d(Math.Cos(b) * Math.Cos(a), Math.Cos(b) * Math.Sin(a), Math.Sin(b))
    End Function

    ''' <summary>A top point and a ring of five at latitude 30°.</summary>
    Private Shared Function Dome() As List(Of Object)
        ' The five ring points sit 72° apart from 10°, all at height C.Z + R·sin 30° = 5, so
        ' without the top point they lie on one circle in one plane.
        Dim pts As New List(Of Object) From {OnSphere(0, 90)}
        For k = 0 To 4
            pts.Add(OnSphere(72 * k + 10, 30))
        Next
        Return pts
    End Function

    Private Shared Function Samples(crv As Curve) As List(Of Point3d)
        ' Gives 401 parameters from 0 to 1 in steps of 1/400, mapped through Domain.ParameterAt so
        ' any domain works; on a closed curve the first and last samples coincide.
        Return Enumerable.Range(0, 401).Select(Function(k) crv.PointAt(crv.Domain.ParameterAt(k / 400.0))).ToList()
    End Function

    ''' <summary>
    ''' The closed outline lies in p's tangent plane, inside every other point's tangent plane, and
    ''' winds one way round p.
    ''' </summary>
    Private Shared Function CheckFacet(crv As Curve, p As Point3d, pts As IEnumerable(Of Object)) As List(Of Point3d)
        Assert.True(crv.IsClosed)
        ' n is the outward unit normal at p, taking p as a point on the sphere about C, so (q -
        ' p)·n is q's height above p's tangent plane.
        Dim s = Samples(crv), n = p - C
        n.Unitize()
        For Each q In s
            Assert.InRange((q - p) * n, -0.000001, 0.000001)
            For Each o As Point3d In pts.Where(Function(x) x IsNot Nothing AndAlso CType(x, Point3d) <> p)
                ' Plane.DistanceTo is signed and positive on the side o - C points to, so this
                ' keeps every sample on or inside o's tangent plane, on C's side, within 1e-6.
                Assert.True(New Plane(o, o - C).DistanceTo(q) < 0.000001)
            Next
        Next
        ' Each term is the signed area spanned by two consecutive samples as seen from p.
        ' Near-zero terms, such as the repeated closing sample, are dropped, and one common sign
        ' means the outline goes round p without doubling back.
        Dim turns = Enumerable.Range(0, s.Count - 1).Select(Function(k) Vector3d.CrossProduct(s(k) - p, s(k + 1) - p) * n).Where(Function(t) Math.Abs(t) > 0.000000001).ToList()
        Assert.True(turns.All(Function(t) t > 0) OrElse turns.All(Function(t) t < 0))
        Return s
    End Function

    <Fact>
    Public Sub SphereFitGivesTheSphereThroughThePoints()
        ' Six points on the sphere with two null slots among them; the fit must pass over the
        ' nulls and still report no error.
        Dim pts As New List(Of Object) From {OnSphere(0, 0), Nothing, OnSphere(100, 20), OnSphere(200, -40), OnSphere(300, 60), OnSphere(45, -80), Nothing, OnSphere(150, 10)}
        Dim comp = Run(New Component_FitSphere(), pts)
        Assert.Empty(Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.True(Value(Of Point3d)(comp, 0).DistanceTo(C) < 0.000001)
        Assert.Equal(R, Value(Of Double)(comp, 1), 6)
        Dim s = Value(Of Sphere)(comp, 2)
        Assert.True(s.Center.DistanceTo(C) < 0.000001)
        Assert.Equal(R, s.Radius, 6)
    End Sub

    <Fact>
    Public Sub SphereFitReportsPointsThatFixNoSphere()
        ' Each case pairs its inputs with the only error expected: two points once the nulls are
        ' dropped; three points, through which a whole family of spheres passes; the five coplanar
        ' ring points, likewise on many spheres; and four points on a sphere of radius 1e-9.
        Dim cases As New List(Of Tuple(Of List(Of Object), String)) From {
            Tuple.Create(New List(Of Object) From {OnSphere(0, 0), Nothing, OnSphere(90, 0), Nothing}, "Insufficient points for sphere fit. You need at least three."),
            Tuple.Create(New List(Of Object) From {OnSphere(0, 0), OnSphere(90, 0), OnSphere(0, 90)}, "Sphere could not be fitted"),
            Tuple.Create(Dome().Skip(1).ToList(), "Sphere could not be fitted"),
            Tuple.Create(New List(Of Object) From {OnSphere(0, 0, 0.000000001), OnSphere(90, 0, 0.000000001), OnSphere(0, 90, 0.000000001), OnSphere(200, -30, 0.000000001)}, "Sphere fit has invalid radius")}
        For Each cs In cases
            Dim comp = Run(New Component_FitSphere(), cs.Item1)
            Assert.Equal({cs.Item2}, Messages(comp, GH_RuntimeMessageLevel.Error))
            ' A refused fit leaves all three outputs with no items at all, not with nulls.
            For i = 0 To 2
                Assert.Empty(Values(comp, i))
            Next
        Next
    End Sub

    <Fact>
    Public Sub FacetDomeGivesEachPointItsTangentFacetAndTheDome()
        Dim pts = Dome()
        ' The two trailing Nothing values leave the box and radius inputs empty.
        Dim comp = Run(New Component_FacetDome(), pts, Nothing, Nothing)
        Assert.Empty(Messages(comp, GH_RuntimeMessageLevel.Error))
        Dim crvs = Values(comp, 0)
        Assert.Equal(pts.Count, crvs.Count)
        For i = 0 To pts.Count - 1
            Assert.IsType(Of PolylineCurve)(crvs(i))
            CheckFacet(DirectCast(crvs(i), Curve), CType(pts(i), Point3d), pts)
        Next
        Dim surface = Value(Of NurbsSurface)(comp, 1)
        For Each p As Point3d In pts
            Dim u, v As Double
            ' The query point lies 12 units straight out from p, so its closest surface point
            ' comes back to p only if the surface passes through p square to the radius there.
            Assert.True(surface.ClosestPoint(p + 3 * (p - C), u, v))
            Assert.True(surface.PointAt(u, v).DistanceTo(p) < 0.000001)
        Next
    End Sub

    <Fact>
    Public Sub FacetDomeKeepsNullSlotsAndHoldsFacetsToTheBoxAndRadius()
        Dim pts = Dome()
        ' The null at index 2 must keep its slot, so output 0 still has one entry per input, with
        ' Nothing at 2.
        pts.Insert(2, Nothing)
        ' The box spans x -4..6, y -7..3 and z 3..8, so its floor lies in the sphere's equator
        ' plane.
        Dim box As New Box(New BoundingBox(C + New Vector3d(-5, -5, 0), C + New Vector3d(5, 5, 5)))
        Dim grown = box
        ' grown gives the box test the same 1e-6 allowance the other checks use.
        grown.Inflate(0.000001)
        ' Double.MinValue stands for no radius: Nothing is passed for that input, and the rad < 0
        ' checks below then drop the radius bounds.
        For Each rad In {Double.MinValue, 2.5}
            Dim comp = Run(New Component_FacetDome(), pts, box, If(rad > 0, CObj(rad), Nothing))
            Dim crvs = Values(comp, 0)
            Assert.Equal(pts.Count, crvs.Count)
            Assert.Null(crvs(2))
            For i = 0 To pts.Count - 1
                If i = 2 Then Continue For
                Dim p = CType(pts(i), Point3d)
                Dim s = CheckFacet(DirectCast(crvs(i), Curve), p, pts)
                For Each q In s
                    Dim d = q.DistanceTo(p), b = box.BoundingBox
                    Assert.True(grown.BoundingBox.Contains(q) AndAlso (rad < 0 OrElse d < rad + 0.000001))
                    ' Each piece runs along the circle, a box face or another facet's plane.
                    Assert.True(Math.Abs(d - rad) < 0.000001 OrElse {q.X - b.Min.X, q.Y - b.Min.Y, q.Z - b.Min.Z, q.X - b.Max.X, q.Y - b.Max.Y, q.Z - b.Max.Z}.Any(Function(x) Math.Abs(x) < 0.000001) OrElse
                                pts.Any(Function(o) o IsNot Nothing AndAlso CType(o, Point3d) <> p AndAlso New Plane(o, o - C).DistanceTo(q) > -0.000001))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub FacetDomeReportsPointsThatFixNoDome()
        ' Three points plus a null count as three, one short of the four the pattern needs.
        Dim comp = Run(New Component_FacetDome(), Dome().Take(3).Concat({Nothing}).ToList(), Nothing, Nothing)
        Assert.Equal({"Insufficient points for pattern. You need at least four."}, Messages(comp, GH_RuntimeMessageLevel.Error))
        ' The five ring points alone are coplanar, so they fix no sphere, and both outputs must
        ' stay empty.
        comp = Run(New Component_FacetDome(), Dome().Skip(1).ToList(), Nothing, Nothing)
        Assert.Equal({"Dome could not be fitted"}, Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(comp, 0))
        Assert.Empty(Values(comp, 1))
    End Sub

End Class
