Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class TreeTests

    ' With G = 2 the 4-cube (square) divides, then its lowest octant (quadrant) divides once more.
    Private Shared ReadOnly Placed As Point3d() = {New Point3d(0, 0, 0), New Point3d(4, 4, 4), New Point3d(0.5, 0.2, 0.3), New Point3d(1.5, 0.5, 0.5), New Point3d(3, 3, 3)}

    Private Shared Function Octants(side As Double, dims As Integer) As IEnumerable(Of BoundingBox)
        Return Enumerable.Range(0, 1 << dims).Select(Function(k) New BoundingBox(
            New Point3d(side * (k And 1), side * ((k >> 1) And 1), side * ((k >> 2) And 1)),
            New Point3d(side * (1 + (k And 1)), side * (1 + ((k >> 1) And 1)), If(dims = 3, side * (1 + ((k >> 2) And 1)), 0))))
    End Function

    Private Shared Function Near(a As Point3d, b As Point3d) As Boolean
        Return a.DistanceTo(b) < 0.000000001
    End Function

    ''' <summary>Leaves match the expected cells; each leaf holding points gives the next point branch, of just those.</summary>
    Private Shared Sub CheckLeaves(cells As List(Of BoundingBox), dims As Integer, points As IGH_Structure, toCell As Func(Of Point3d, Point3d))
        Dim expected = Octants(2, dims).Skip(1).Concat(Octants(1, dims)).ToList()
        Assert.Equal(expected.Count, cells.Count)
        cells = cells.Select(Function(c) expected.Single(Function(e) Near(c.Min, e.Min) AndAlso Near(c.Max, e.Max))).Distinct().ToList()
        Assert.Equal(expected.Count, cells.Count)
        Dim pts = Placed.Select(Function(p) New Point3d(p.X, p.Y, If(dims = 3, p.Z, 0))).ToList()
        Dim b As Integer = 0
        For Each c In cells
            Dim inside = pts.Where(Function(p) c.Contains(p)).ToList()
            If inside.Count = 0 Then Continue For
            Assert.Equal(New GH_Path(b), points.Paths(b))
            Dim got = points.Branch(b).Cast(Of GH_Point)().Select(Function(g) toCell(g.Value)).ToList()
            Assert.Equal(inside.Count, got.Count)
            Assert.All(inside, Sub(p) Assert.Single(got, Function(q) Near(p, q)))
            b += 1
        Next
        Assert.Equal(b, points.PathCount)
    End Sub

    Private Shared Function InPlane(pl As Plane, p As Point3d) As Point3d
        Dim u, v As Double
        pl.ClosestParameter(p, u, v)
        Return New Point3d(u, v, pl.DistanceTo(p))
    End Function

    Private Shared Function Outlines(comp As GH_Component, pl As Plane) As List(Of BoundingBox)
        Dim cells As New List(Of BoundingBox)
        For Each c As PolylineCurve In Values(comp, 0)
            Assert.True(c.PointCount = 5 AndAlso Near(c.Point(0), c.Point(4)))
            cells.Add(New BoundingBox(Enumerable.Range(0, 5).Select(Function(i) InPlane(pl, c.Point(i)))))
        Next
        Return cells
    End Function

    <Fact>
    Public Sub QuadTreeDividesLeavesAndMapsThemByThePlane()
        Dim pl As New Plane(New Point3d(10, -5, 3), New Vector3d(1, 1, 0), New Vector3d(0, 0, 1))
        Dim comp = Run(New Component_QuadTree(), Placed.Select(Function(p) pl.PointAt(p.X, p.Y, p.Z)).ToList(), pl, False, 2)
        CheckLeaves(Outlines(comp, pl), 2, comp.Params.Output(1).VolatileData, Function(p) InPlane(pl, p))
    End Sub

    <Fact>
    Public Sub OcTreeDividesLeaves()
        Dim comp = Run(New Component_OcTree(), Placed.ToList(), False, 2)
        CheckLeaves(Values(comp, 0).Cast(Of Box)().Select(Function(x) x.BoundingBox).ToList(), 3, comp.Params.Output(1).VolatileData, Function(p) p)
    End Sub

    <Fact>
    Public Sub SquareMakesLeavesSquareAboutThePointBounds()
        Dim pts As New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(4, 2, 1), New Point3d(1, 0.5, 0)}
        For Each sq In {True, False}
            Dim cells = Outlines(Run(New Component_QuadTree(), pts, Nothing, sq, 1), Plane.WorldXY)
            Dim all As BoundingBox = BoundingBox.Empty
            cells.ForEach(Sub(c) all.Union(c))
            Assert.True(Near(all.Min, New Point3d(0, If(sq, -1, 0), 0)) AndAlso Near(all.Max, New Point3d(4, If(sq, 3, 2), 0)))
            Assert.Equal(sq, cells.All(Function(c) Math.Abs(c.Diagonal.X - c.Diagonal.Y) < 0.000000001))
            Dim box = Value(Of Box)(Run(New Component_OcTree(), pts, sq, 5), 0).BoundingBox
            Assert.True(Near(box.Min, New Point3d(0, If(sq, -1, 0), If(sq, -1.5, 0))) AndAlso Near(box.Max, New Point3d(4, If(sq, 3, 2), If(sq, 2.5, 1))))
        Next
    End Sub

    Private Shared Function Grid(nz As Integer, z As Func(Of Integer, Integer, Integer, Double)) As List(Of Point3d)
        Return (From k In Enumerable.Range(0, nz) From j In Enumerable.Range(0, 3) From i In Enumerable.Range(0, 3) Select New Point3d(i, 1.3 * j, z(i, j, k))).ToList()
    End Function

    ''' <summary>One branch a point; links: the nearest group others within the radii, nearest first, lines to them.</summary>
    Private Shared Sub CheckLinks(comp As GH_Component, pts As List(Of Point3d), group As Integer, dist As Func(Of Point3d, Point3d, Double), Optional min As Double = 0, Optional max As Double = Double.MaxValue)
        Dim lines = comp.Params.Output(0).VolatileData, ids = comp.Params.Output(1).VolatileData
        Assert.Equal(pts.Count, lines.PathCount)
        Assert.Equal(pts.Count, ids.PathCount)
        For i As Integer = 0 To pts.Count - 1
            Dim p = pts(i), self = i
            Dim path As New GH_Path(0, i)
            Dim links = ids.Branch(path).Cast(Of GH_Integer)().Select(Function(g) g.Value).ToList()
            Dim ls = lines.Branch(path).Cast(Of GH_Line)().Select(Function(g) g.Value).ToList()
            Dim want = pts.Where(Function(q, j) j <> self).Select(Function(q) dist(p, q)).Where(Function(d) d >= min AndAlso d <= max).OrderBy(Function(d) d).Take(group).ToList()
            Assert.Equal(want.Count, links.Count)
            Assert.Equal(links.Count, links.Distinct().Count())
            Assert.Equal(links.Count, ls.Count)
            For k As Integer = 0 To links.Count - 1
                Assert.NotEqual(i, links(k))
                Assert.Equal(want(k), dist(p, pts(links(k))), 9)
                Assert.True(Near(ls(k).From, p) AndAlso Near(ls(k).To, pts(links(k))))
            Next
        Next
    End Sub

    Private Shared ReadOnly Flat As Func(Of Point3d, Point3d, Double) = Function(a, b) Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
    Private Shared ReadOnly Space As Func(Of Point3d, Point3d, Double) = Function(a, b) a.DistanceTo(b)

    <Fact>
    Public Sub Proximity2DLinksNearestInThePlane()
        Dim pts = Grid(1, Function(i, j, k) 4 * ((i + j) Mod 2))
        CheckLinks(Run(New Component_Proximity2D(), pts, Nothing, 3), pts, 3, Flat)
    End Sub

    <Fact>
    Public Sub Proximity3DLinksNearestInSpace()
        Dim pts = Grid(2, Function(i, j, k) 0.9 * k)
        CheckLinks(Run(New Component_Proximity3D(), pts, 4), pts, 4, Space)
    End Sub

    <Fact>
    Public Sub GroupAndRadiiLimitTheLinks()
        Dim pts = Grid(2, Function(i, j, k) 0.9 * k)
        CheckLinks(Run(New Component_Proximity3D(), pts, 100, 1.2, 2.1), pts, 100, Space, 1.2, 2.1)
        CheckLinks(Run(New Component_Proximity2D(), pts, Nothing, 2, 1.2), pts, 2, Flat, 1.2)
        CheckLinks(Run(New Component_Proximity3D(), pts, 0), pts, 0, Space)
    End Sub

    <Fact>
    Public Sub NullPointsAreLeftOutAndOnlyNullsIsAnError()
        Dim pts As New List(Of Object) From {New Point3d(0, 0, 0), Nothing, New Point3d(1, 0, 0), New Point3d(0, 1, 1)}
        For Each comp As GH_Component In {Run(New Component_Proximity2D(), pts, Nothing, 5), Run(New Component_Proximity3D(), pts, 5)}
            Dim ids = comp.Params.Output(1).VolatileData
            Assert.Equal(4, ids.PathCount)
            Assert.Empty(ids.Branch(New GH_Path(0, 1)))
            Assert.Equal(6, ids.DataCount)
            Assert.DoesNotContain(1, ids.AllData(True).Cast(Of GH_Integer)().Select(Function(g) g.Value))
        Next
        Assert.Equal(3, Run(New Component_QuadTree(), pts, Nothing, False, 1).Params.Output(1).VolatileData.DataCount)
        Assert.Equal(3, Run(New Component_OcTree(), pts, False, 1).Params.Output(1).VolatileData.DataCount)

        Dim nulls As New List(Of Object) From {Nothing, Nothing}
        For Each comp As GH_Component In {Run(New Component_QuadTree(), nulls), Run(New Component_OcTree(), nulls), Run(New Component_Proximity2D(), nulls), Run(New Component_Proximity3D(), nulls)}
            Assert.NotEmpty(Messages(comp, GH_RuntimeMessageLevel.Error))
            Assert.Equal(0, comp.Params.Output(0).VolatileData.DataCount)
        Next
    End Sub

    <Fact>
    Public Sub NullPlaneItemGivesTheBestFitPlaneToHullAndQuadTree()
        Dim pl As New Plane(New Point3d(1, 2, 3), New Vector3d(1, 0, 0), New Vector3d(0, 0.5, Math.Sqrt(0.75)))
        Dim pts = {pl.PointAt(0, 0), pl.PointAt(4, 0.5), pl.PointAt(3.5, 4), pl.PointAt(0.2, 3), pl.PointAt(2, 2), pl.PointAt(1, 3), pl.PointAt(3, 1)}.ToList()
        Dim hull As GH_Component = Run(New Component_ConvexHull(), pts), quad As GH_Component = Run(New Component_QuadTree(), pts, Nothing, False, 1)
        For Each comp In {hull, quad}
            comp.Params.Input(1).AddVolatileData(New GH_Path(0), 0, Nothing)
            comp.ExpireSolution(True)
        Next
        Dim h As Polyline = Value(Of PolylineCurve)(hull, 0).ToPolyline(), hz As Polyline = Value(Of PolylineCurve)(hull, 1).ToPolyline()
        Assert.True(h.IsClosed AndAlso h.Count = 5 AndAlso h.Zip(hz, Function(a, b) Near(a, b)).All(Function(ok) ok))
        Dim leaves = Values(quad, 0).Cast(Of PolylineCurve)().ToList()
        Assert.True(leaves.Count >= 7 AndAlso leaves.All(Function(c) Enumerable.Range(0, 5).All(Function(i) Math.Abs(pl.DistanceTo(c.Point(i))) < 0.000000001)))
        Dim inLeaf = Function(c As PolylineCurve, p As Point3d) As Boolean
                         Dim e1 = c.Point(1) - c.Point(0), e2 = c.Point(3) - c.Point(0), d = p - c.Point(0)
                         Return {d * e1 / e1.SquareLength, d * e2 / e2.SquareLength}.All(Function(s) s > -0.000000001 AndAlso s < 1.000000001)
                     End Function
        Dim points = quad.Params.Output(1).VolatileData
        Assert.All(points.Paths, Sub(path) Assert.Contains(leaves, Function(c) points.Branch(path).Cast(Of GH_Point)().All(Function(g) inLeaf(c, g.Value))))
        Dim got = points.AllData(True).Cast(Of GH_Point)().Select(Function(g) g.Value).ToList()
        Assert.Equal(pts.Count, got.Count)
        Assert.All(pts, Sub(p) Assert.Single(got, Function(q) Near(p, q)))
    End Sub

End Class
