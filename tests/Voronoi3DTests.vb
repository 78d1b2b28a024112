Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class Voronoi3DTests

    Private Shared Function P(x As Double, y As Double, z As Double) As Point3d
        Return New Point3d(x, y, z)
    End Function

    Private Shared Function BoxOf(a As Point3d, b As Point3d) As Box
        Return New Box(New BoundingBox(a, b))
    End Function

    Private Shared Function Breps(comp As GH_Component) As List(Of Brep)
        Return Values(comp, 0).Cast(Of Brep)().ToList()
    End Function

    Private Shared Function Bounds(breps As IEnumerable(Of Brep)) As BoundingBox
        Dim bb = BoundingBox.Empty
        For Each b In breps
            bb.Union(b.GetBoundingBox(True))
        Next
        Return bb
    End Function

    Private Shared Sub Near(a As Point3d, b As Point3d)
        Assert.True(a.DistanceTo(b) < 0.000000001, a.ToString() & " / " & b.ToString())
    End Sub

    <Fact>
    Public Sub Voronoi3DTilesTheBoxWithOneCellPerPoint()
        ' The box is 10 by 8 by 6, so the cells must add up to a volume of 480.
        Dim box = BoxOf(P(0, 0, 0), P(10, 8, 6))
        ' The first point sits at the box centre, with one point offset from it along each of -x,
        ' +x, -y, +y, -z and +z.
        Dim pts = {P(5, 4, 3), P(1, 4, 3), P(9, 4.5, 3), P(5, 1, 2.5), P(5, 7, 3.5), P(5.5, 4, 0.8), P(4.5, 4, 5.2)}
        Dim comp = Run(New Component_VolumeVoronoi(), pts.ToList(), box)
        Dim cells = Breps(comp)
        Assert.Empty(Messages(comp, GH_RuntimeMessageLevel.Warning))
        Assert.Equal(pts.Length, cells.Count)
        For i = 0 To pts.Length - 1
            ' Cell i must be a closed solid holding point i strictly inside, and no other point
            ' may lie in it, even on its boundary.
            Assert.True(cells(i).IsSolid)
            Assert.True(cells(i).IsPointInside(pts(i), 0.000000001, True))
            For j = 0 To pts.Length - 1
                If j <> i Then Assert.False(cells(i).IsPointInside(pts(j), 0.000000001, False))
            Next
        Next
        Assert.Equal(box.Volume, cells.Sum(Function(c) c.GetVolume()), 6)
        ' Output 1 holds one boolean per point. Only the central first point, enclosed by the
        ' other six, gets False; the rest get True.
        Assert.Equal(New Object() {False, True, True, True, True, True, True}, Values(comp, 1).ToArray())
    End Sub

    <Fact>
    Public Sub VoronoiCellFacesLieOnBisectorPlanes()
        ' The neighbours surround the seed on all six sides. The far one at x = 20 bisects at x =
        ' 10.05, beyond the box face at x = 10, so it bounds no face.
        Dim seed = P(0.1, -0.2, 0.3)
        Dim nbs = {P(2, 0, 0), P(-3, 0.5, 0), P(0, 2.5, 0), P(0.3, -2, 0), P(0, 0, 2), P(0.2, 0.1, -3), P(1.5, 1.5, 1.5), P(20, 0, 0)}.ToList()
        Dim cell = Value(Of Brep)(Run(New Component_VoronoiCell(), seed, nbs, BoxOf(P(-10, -10, -10), P(10, 10, 10))), 0)
        Assert.True(cell.IsSolid)
        Assert.True(cell.IsPointInside(seed, 0.000000001, True))
        ' Each face's vertices must be equidistant, within 1e-9, from the seed and from one
        ' neighbour, so the face lies on that pair's bisector plane. A box face would fail this,
        ' so neighbours alone must close the cell.
        For Each face In cell.Faces
            Assert.Contains(nbs, Function(n) face.All(Function(v) Math.Abs(v.DistanceTo(seed) - v.DistanceTo(n)) < 0.000000001))
        Next
    End Sub

    <Fact>
    Public Sub CoincidentPointsAreWarnedAndIgnored()
        Dim a = P(2, 2, 2)
        Dim box = BoxOf(P(0, 0, 0), P(10, 10, 10))
        ' The second point differs from the first by 1e-7 in z and is still treated as coincident
        ' with it.
        Dim comp = Run(New Component_VolumeVoronoi(), {a, P(2, 2, 2.0000001), P(8, 8, 8)}.ToList(), box)
        Assert.Contains("Two coincident points were ignored", Messages(comp, GH_RuntimeMessageLevel.Warning))
        Dim cells = Breps(comp)
        Assert.Equal(3, cells.Count)
        ' Three cells still come back. The duplicate's cell 1 matches cell 0 in volume and holds
        ' a, while cells 0 and 2 alone fill the 1000-unit box.
        Assert.Equal(cells(0).GetVolume(), cells(1).GetVolume(), 4)
        Assert.True(cells(1).IsPointInside(a, 0.000000001, True))
        Assert.Equal(box.Volume, cells(0).GetVolume() + cells(2).GetVolume(), 4)

        ' The neighbour equal to the seed, at index 0, is skipped, leaving only (4, 2, 2).
        Dim vc = Run(New Component_VoronoiCell(), a, {a, P(4, 2, 2)}.ToList(), box)
        Assert.Contains("Coincident point was found at index 0.", Messages(vc, GH_RuntimeMessageLevel.Warning))
        Dim cell = Value(Of Brep)(vc, 0)
        Assert.True(cell.IsSolid)
        ' With one neighbour, the bisector of x = 2 and x = 4 cuts the box at x = 3, so the cell's
        ' top corner is (3, 10, 10).
        Near(Bounds({cell}).Max, P(3, 10, 10))
    End Sub

    <Fact>
    Public Sub NoValidPointOrNeighbourIsAnError()
        ' The only input is Point3d.Unset, so no valid point remains, and the box is left unset.
        Dim comp = Run(New Component_VolumeVoronoi(), {Point3d.Unset}.ToList(), Nothing)
        Assert.Contains("At least a single valid point must be supplied", Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(comp, 0))

        Dim seed = P(1, 1, 1)
        ' The unset neighbour is invalid and the other equals the seed, so neither counts.
        Dim vc = Run(New Component_VoronoiCell(), seed, {Point3d.Unset, seed}.ToList(), Nothing)
        Assert.Contains("At least a single valid neighbour must be supplied", Messages(vc, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(vc, 0))
    End Sub

    <Fact>
    Public Sub WithoutABoxThePointsBoundsAreUsedInflatedWhenFlat()
        ' All points share z = 1, so their bounds are flat. Every side is then pushed out by 0.01,
        ' giving (-0.01, -0.01, 0.99) to (4.01, 3.01, 1.01) and a volume of 4.02 * 3.02 * 0.02.
        Dim pts = {P(0, 0, 1), P(4, 0, 1), P(0, 3, 1), P(4, 3, 1), P(2, 1, 1)}.ToList()
        Dim cells = Breps(Run(New Component_VolumeVoronoi(), pts, Nothing))
        Assert.True(cells.All(Function(c) c.IsSolid))
        Dim bb = Bounds(cells)
        Near(bb.Min, P(-0.01, -0.01, 0.99))
        Near(bb.Max, P(4.01, 3.01, 1.01))
        Assert.Equal(4.02 * 3.02 * 0.02, cells.Sum(Function(c) c.GetVolume()), 9)

        ' These bounds have depth on every axis, so there is no inflation and the cells fill
        ' exactly (0, 0, 0) to (4, 3, 2).
        pts = {P(0, 0, 0), P(4, 3, 2), P(1, 2, 1)}.ToList()
        bb = Bounds(Breps(Run(New Component_VolumeVoronoi(), pts, Nothing)))
        Near(bb.Min, pts(0))
        Near(bb.Max, pts(1))

        ' The seed is in the cell's box: a cell beyond the neighbours reaches past their bounds to the seed.
        Dim cell = Value(Of Brep)(Run(New Component_VoronoiCell(), P(2, 2, 3), {P(0, 0, 0), P(4, 4, 2)}.ToList(), Nothing), 0)
        Assert.Equal(3, cell.GetBoundingBox(True).Max.Z, 9)
        ' Seed and neighbour both lie on the x axis, so the bounds are flat in y and z and get
        ' inflated by 0.01. The bisector at x = 5 closes the far side.
        bb = Bounds(Breps(Run(New Component_VoronoiCell(), P(0, 0, 0), {P(10, 0, 0)}.ToList(), Nothing)))
        Near(bb.Min, P(-0.01, -0.01, -0.01))
        Near(bb.Max, P(5, 0.01, 0.01))
    End Sub

End Class
