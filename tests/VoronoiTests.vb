Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Rhino.Geometry

#Disable Warning BC40008
Public Class VoronoiTests

    Private Shared ReadOnly XY As Plane = Plane.WorldXY

    ''' <summary>
    ''' Returns n points whose plane coordinates are drawn uniformly from [-half, half] on both
    ''' axes. The fixed seed makes each test's layout repeatable.
    ''' </summary>
    Private Shared Function Scatter(pl As Plane, n As Integer, half As Double, seed As Integer) As List(Of Point3d)
        Dim r As New Random(seed)
        Return Enumerable.Range(0, n).Select(Function(i) pl.PointAt((2 * r.NextDouble() - 1) * half, (2 * r.NextDouble() - 1) * half)).ToList()
    End Function

    ''' <summary>
    ''' Asserts that the point lies within 1e-9 of the plane before taking its (u, v), so every
    ''' vertex checked this way is also checked to be coplanar.
    ''' </summary>
    Private Shared Function UV(p As Point3d, pl As Plane) As Node2
        Dim u, v As Double
        Assert.True(pl.DistanceTo(p) < 0.000000001)
        pl.ClosestParameter(p, u, v)
        Return New Node2(u, v)
    End Function

    Private Shared Function Sites(pts As IEnumerable(Of Point3d), pl As Plane) As List(Of Node2)
        Return pts.Select(Function(p) UV(p, pl)).ToList()
    End Function

    ''' <summary>Each cell's closed outline in the plane's (u, v).</summary>
    Private Shared Function Cells(comp As GH_Component, i As Integer, pl As Plane) As List(Of List(Of Node2))
        Return Values(comp, i).Select(Function(c) Outline(c, pl)).ToList()
    End Function

    ''' <summary>
    ''' A closed polyline repeats its start point at the end, so taking PointCount - 1 points yields
    ''' each vertex once.
    ''' </summary>
    Private Shared Function Outline(c As Object, pl As Plane) As List(Of Node2)
        Dim crv = DirectCast(c, PolylineCurve)
        Assert.True(crv.IsClosed)
        Return Enumerable.Range(0, crv.PointCount - 1).Select(Function(k) UV(crv.Point(k), pl)).ToList()
    End Function

    ''' <summary>
    ''' Shoelace formula, wrapping around with Mod. For the unit square (0,0), (1,0), (1,1), (0,1)
    ''' the terms are 0, 1, 1, 0, giving 2 / 2 = 1. Abs makes the result independent of winding.
    ''' </summary>
    Private Shared Function Area(o As List(Of Node2)) As Double
        Return Math.Abs(Enumerable.Range(0, o.Count).Sum(Function(k) o(k).x * o((k + 1) Mod o.Count).y - o((k + 1) Mod o.Count).x * o(k).y)) / 2
    End Function

    Private Shared Function Corners(rect As Rectangle3d, pl As Plane) As List(Of Node2)
        Return Sites({0, 1, 2, 3}.Select(Function(k) rect.Corner(k)), pl)
    End Function

    ''' <summary>The components' default boundary.</summary>
    Private Shared Function Frame(nodes As List(Of Node2)) As List(Of Node2)
        ' The corners run min-min, max-min, max-max, min-max. The assertion fails if no bounding
        ' box can be computed.
        Dim x0, x1, y0, y1 As Double
        Assert.True(New Node2List(nodes).BoundingBox(2, False, x0, x1, y0, y1))
        Return {New Node2(x0, y0), New Node2(x1, y0), New Node2(x1, y1), New Node2(x0, y1)}.ToList()
    End Function

    ''' <summary>Cell i holds site i and no other, no corner of it is nearer another site, and the cells fill the bounds.</summary>
    Private Shared Sub AssertTiles(cells As List(Of List(Of Node2)), s As List(Of Node2), bounds As List(Of Node2))
        ' Every vertex of every cell must fall inside the boundary polygon.
        Dim inside As New Region2(bounds)
        Assert.All(cells.SelectMany(Function(c) c), Sub(v) Assert.True(inside.Contains(v)))
        Assert.Equal(s.Count, cells.Count)
        For i = 0 To s.Count - 1
            Dim own = New Region2(cells(i)), k = i
            ' Comparing against {k} checks both that site i is in cell i and that no other site
            ' is.
            Assert.Equal({k}, Enumerable.Range(0, s.Count).Where(Function(j) own.Contains(s(j))))
            ' Squared distances get 1e-9 of slack because a vertex shared by two cells is equally
            ' near both sites.
            Assert.All(cells(i), Sub(v) Assert.True(s.All(Function(o) (v - s(k)).LengthSquared() <= (v - o).LengthSquared() + 0.000000001)))
        Next
        ' Cell areas must add up to the boundary's area, to 6 decimals, so that no gap is left.
        Assert.Equal(Area(bounds), cells.Sum(AddressOf Area), 6)
    End Sub

    ''' <summary>Each inner cell lies in an outer cell and holds one site (sites outside are dropped); they fill the outer cells that hold one.</summary>
    Private Shared Sub AssertNests(outer As List(Of List(Of Node2)), inner As List(Of List(Of Node2)), s As List(Of Node2))
        Dim regions = outer.Select(Function(c) New Region2(c)).ToList()
        ' Sites outside every outer cell are discarded first, so each remaining site needs exactly
        ' one inner cell.
        s = s.Where(Function(p) regions.Any(Function(r) r.Contains(p))).ToList()
        Assert.Equal(s.Count, inner.Count)
        For Each c In inner
            ' All vertices of an inner cell must lie within a single outer cell.
            Assert.Contains(regions, Function(r) c.All(AddressOf r.Contains))
            Assert.Single(s, Function(p) New Region2(c).Contains(p))
        Next
        ' The indexed Where keeps only the outer cells that hold at least one kept site. Their
        ' total area must equal the inner cells' total.
        Assert.Equal(outer.Where(Function(c, i) s.Any(AddressOf regions(i).Contains)).Sum(AddressOf Area), inner.Sum(AddressOf Area), 6)
    End Sub

    Private Shared Function Covers(a As List(Of Node2), b As List(Of Node2)) As Boolean
        ' Each point of a must be within 1e-6 (1e-12 squared) of some point of b. Calling this
        ' both ways compares two outlines whatever their start vertex or direction.
        Return a.All(Function(p) b.Any(Function(q) (p - q).LengthSquared() < 0.000000000001))
    End Function

    ''' <summary>
    ''' Builds a fresh menu on each call, so Checked shows the component's current state. Single
    ''' fails unless exactly one item has that title.
    ''' </summary>
    Private Shared Function BruteItem(comp As GH_Component) As ToolStripMenuItem
        Dim menu As New ContextMenuStrip()
        comp.AppendMenuItems(menu)
        Return menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(m) m.Text = "Brute Force")
    End Function

    Private Shared Function Both() As GH_Component()
        ' New instances on each call, so every test gets components with no earlier state.
        Return {New Component_PlanarVoronoi(), New Component_PlanarVoronoi_OBSOLETE()}
    End Function

    <Fact>
    Public Sub VoronoiTilesTheRectangleOnItsPlane()
        ' The plane has a tilted x axis and is offset from the origin. The points span ±4, inside
        ' the rectangle's -6..6 by -5..5.
        Dim pl As New Plane(New Point3d(1, 2, 3), New Vector3d(1, 0, 1), New Vector3d(0, 1, 0))
        Dim rect As New Rectangle3d(pl, New Interval(-6, 6), New Interval(-5, 5))
        Dim pts = Scatter(pl, 7, 4, 1)
        Dim comp = Run(New Component_PlanarVoronoi(), pts, Nothing, rect)
        AssertTiles(Cells(comp, 0, pl), Sites(pts, pl), Corners(rect, pl))
    End Sub

    <Fact>
    Public Sub BoxVersionTilesTheSectionOfTheBoxByThePlane()
        ' This plane is y + z = 10. It cuts the 10-unit cube in the rectangle through (0, 0, 10),
        ' (10, 0, 10), (10, 10, 0) and (0, 10, 0), the box points used as bounds below.
        Dim pl As New Plane(New Point3d(5, 5, 5), New Vector3d(0, 1, 1))
        Dim box As New Box(XY, New Interval(0, 10), New Interval(0, 10), New Interval(0, 10))
        Dim pts = Scatter(pl, 6, 4, 2)
        Dim comp = Run(New Component_PlanarVoronoi_OBSOLETE(), pts, Nothing, box, pl)
        AssertTiles(Cells(comp, 0, pl), Sites(pts, pl), Sites({box.PointAt(0, 0, 1), box.PointAt(1, 0, 1), box.PointAt(1, 1, 0), box.PointAt(0, 1, 0)}, pl))
        ' A box that the plane misses leaves the points' bounding rectangle as the boundary.
        Run(comp, pts, Nothing, New Box(pl, New Interval(-5, 5), New Interval(-5, 5), New Interval(1, 2)), pl)
        AssertTiles(Cells(comp, 0, pl), Sites(pts, pl), Frame(Sites(pts, pl)))
    End Sub

    <Fact>
    Public Sub BruteForceMenuFlipsTheSettingKeepsTheCellsAndIsSaved()
        Dim pts = Scatter(XY, 30, 10, 3)
        For Each comp In Both()
            ' raw keeps the first solution's output so a later check can tell that the click
            ' produced a new solution.
            Dim raw = Values(Run(comp, pts), 0), before = Cells(comp, 0, XY)
            Assert.False(BruteItem(comp).Checked)
            BruteItem(comp).PerformClick()
            Assert.Equal("Brute Force", comp.Message)
            Assert.True(BruteItem(comp).Checked)
            ' A different first item shows that the click recomputed the outputs.
            Assert.NotSame(raw(0), Values(comp, 0)(0))
            Dim after = Cells(comp, 0, XY)
            ' Each cell must match its earlier outline as a point set, so brute force yields the
            ' same diagram site by site.
            For i = 0 To pts.Count - 1
                Assert.True(Covers(before(i), after(i)) AndAlso Covers(after(i), before(i)))
            Next
            ' Writes the component, then reads it into a new instance of the same type. The
            ' setting and its message must carry over.
            Dim chunk As New GH_LooseChunk("component")
            Assert.True(comp.Write(chunk))
            Dim copy = DirectCast(Activator.CreateInstance(comp.GetType()), GH_Component)
            copy.Read(chunk)
            Assert.Equal("Brute Force", copy.Message)
            Assert.True(BruteItem(copy).Checked)
            ' A second click turns the setting off and clears the message.
            BruteItem(comp).PerformClick()
            Assert.Null(comp.Message)
            ' Reading a chunk that holds no setting resets the copy to the default and clears its
            ' message.
            copy.Read(New GH_LooseChunk("old"))
            Assert.Null(copy.Message)
        Next
    End Sub

    <Fact>
    Public Sub VoronoiGroupsNestAndAnInsertedGenerationGetsItsDiagram()
        ' Three generations of 3, 12 and 27 points within ±9, each from its own seed, all inside
        ' the -10..12 by -9..10 rectangle.
        Dim g = Enumerable.Range(1, 3).Select(Function(k) Scatter(XY, 3 * k * k, 9, k)).ToList()
        Dim rect As New Rectangle3d(XY, New Interval(-10, 12), New Interval(-9, 10))
        Dim comp = Run(New Component_RecursivePlanarVoronoi(), rect, g(0), g(1))
        AssertTiles(Cells(comp, 0, XY), Sites(g(0), XY), Corners(rect, XY))
        AssertNests(Cells(comp, 0, XY), Cells(comp, 1, XY), Sites(g(1), XY))

        ' Keeps a reference to the second generation's output so it can be followed through the
        ' parameter changes.
        Dim d2 = comp.Params.Output(1)
        ' Nothing may be inserted at index 0, but index 2, between the two generation inputs, is
        ' allowed.
        Assert.False(comp.CanInsertParameter(GH_ParameterSide.Input, 0))
        Assert.True(comp.CanInsertParameter(GH_ParameterSide.Input, 2))
        comp.Params.RegisterInputParam(comp.CreateParameter(GH_ParameterSide.Input, 2), 2)
        comp.VariableParameterMaintenance()
        comp.Params.OnParametersChanged()
        ' Maintenance renumbers nicknames by position and grows the outputs to one per generation.
        Assert.Equal({"G1", "G2", "G3"}, comp.Params.Input.Skip(1).Select(Function(p) p.NickName))
        Assert.Equal({"D1", "D2", "D3"}, comp.Params.Output.Select(Function(p) p.NickName))
        ' The kept output moved to slot 2 and was renamed, so outputs shift along with their
        ' inputs instead of being recreated.
        Assert.Equal("Diagram 3", d2.Name)
        Assert.Same(d2, comp.Params.Output(2))
        ' The third generation's cells must nest in the second's.
        Run(comp, rect, g(0), g(1), g(2))
        AssertNests(Cells(comp, 1, XY), Cells(comp, 2, XY), Sites(g(2), XY))

        ' Input 1 is removed twice. Outputs drop to 2 and then 1, and the kept output, which stays
        ' last, is renamed D2 and then D1.
        For Each n In {2, 1}
            Assert.True(comp.CanRemoveParameter(GH_ParameterSide.Input, 1))
            Assert.True(comp.DestroyParameter(GH_ParameterSide.Input, 1))
            comp.Params.UnregisterInputParameter(comp.Params.Input(1))
            comp.VariableParameterMaintenance()
            Assert.Equal(n, comp.Params.Output.Count)
            Assert.Equal("D" & n, d2.NickName)
        Next
        ' The last remaining generation cannot be removed.
        Assert.False(comp.CanRemoveParameter(GH_ParameterSide.Input, 1))
    End Sub

    <Fact>
    Public Sub OlderVoronoiGroupsNestAndTakeVariableGenerations()
        Dim g = Enumerable.Range(1, 3).Select(Function(k) Scatter(XY, 3 * k * k, 9, k)).ToList()
        Dim comp As New Component_RecursivePlanarVoronoi_OBSOLETE()
        Dim e As New GH_VarParamEventArgs(GH_VarParamSide.Input, 3)
        ' Index 2 cannot take a variable input; index 3 can.
        Assert.False(comp.IsVariableParam(New GH_VarParamEventArgs(GH_VarParamSide.Input, 2)))
        Assert.True(comp.IsVariableParam(e))
        comp.Params.RegisterInputParam(comp.ConstructVariable(e), 3)
        ' ParametersModified names the new input G3 and adds a matching third output.
        comp.ParametersModified(GH_VarParamSide.Input)
        Assert.Equal("G3", comp.Params.Input(3).NickName)
        Assert.Equal({"D1", "D2", "D3"}, comp.Params.Output.Select(Function(p) p.NickName))

        ' With the first input empty, generation 1 tiles its own points' bounding frame.
        Run(comp, Nothing, g(0), g(1), g(2))
        Dim s = Sites(g(0), XY)
        AssertTiles(Cells(comp, 0, XY), s, Frame(s))
        AssertNests(Cells(comp, 0, XY), Cells(comp, 1, XY), Sites(g(1), XY))
        AssertNests(Cells(comp, 1, XY), Cells(comp, 2, XY), Sites(g(2), XY))

        ' Removing the extra input and calling ParametersModified again drops its output.
        comp.Params.UnregisterInputParameter(comp.Params.Input(3))
        comp.ParametersModified(GH_VarParamSide.Input)
        Assert.Equal({"D1", "D2"}, comp.Params.Output.Select(Function(p) p.NickName))
    End Sub

    <Fact>
    Public Sub RadiusRoundsCellsWithArcsAndTooSmallARadiusWarns()
        Dim pts = Scatter(XY, 6, 10, 5)
        For Each comp In Both()
            ' r = 2 gives rounding with no warning. r = 0 triggers the warning, and the bound
            ' below falls back to 0.01.
            For Each r In {2.0, 0.0}
                Run(comp, pts, r)
                Assert.Equal(r < 0.01, Messages(comp, GH_RuntimeMessageLevel.Warning).Contains("Radius too small."))
                Dim crvs = Values(comp, 0).Cast(Of PolyCurve)().ToList()
                Assert.Equal(pts.Count, crvs.Count)
                ' At least one cell must contain an arc segment.
                Assert.Contains(crvs, Function(c) Enumerable.Range(0, c.SegmentCount).Any(Function(k) TypeOf c.SegmentCurve(k) Is ArcCurve))
                For i = 0 To pts.Count - 1
                    Dim c = crvs(i), p = pts(i)
                    Assert.True(c.IsClosed)
                    ' Samples parameters from 0 to SegmentCount in steps of 0.1. Each sample must
                    ' lie within max(r, 0.01) + 1e-6 of the cell's site.
                    Assert.All(Enumerable.Range(0, 10 * c.SegmentCount + 1), Sub(k) Assert.True(p.DistanceTo(c.PointAt(k / 10)) <= Math.Max(r, 0.01) + 0.000001))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub DuplicatePointsWarnAndAreLeftOut()
        Dim pts = Scatter(XY, 5, 10, 6)
        ' Appends a copy of point 1 at index 5.
        pts.Add(pts(1))
        For Each comp In Both()
            Run(comp, pts, Nothing, Nothing, XY)
            Assert.Equal({"1 duplicate points were found. They will be ignored during the solution."}, Messages(comp, GH_RuntimeMessageLevel.Warning))
            ' The duplicate keeps its slot in the output as null, so indices still line up with
            ' the inputs.
            Assert.Null(Values(comp, 0)(5))
            Dim s = Sites(pts.Take(5), XY)
            ' The first five cells still tile their points' frame.
            AssertTiles(Values(comp, 0).Take(5).Select(Function(c) Outline(c, XY)).ToList(), s, Frame(s))
        Next
    End Sub

    <Fact>
    Public Sub ZeroWidthRectangleIsAnError()
        ' The interval 2 to 2 gives zero width.
        Dim flat As New Rectangle3d(XY, New Interval(2, 2), New Interval(0, 5))
        Dim pts = Scatter(XY, 4, 3, 7)
        Dim comp = Run(New Component_PlanarVoronoi(), pts, Nothing, flat)
        Assert.Equal({"Bounds rectangle must have non-zero width and height"}, Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(comp, 0))
        ' The groups component rejects the same rectangle with its own message.
        Dim groups = Run(New Component_RecursivePlanarVoronoi(), flat, pts)
        Assert.Equal({"Boundary must have a positive area"}, Messages(groups, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(groups, 0))
    End Sub

    <Fact>
    Public Sub GenerationOfOnlyNullPointsIsAnError()
        Dim pts = Scatter(XY, 3, 5, 8)
        ' The second generation holds only nulls. The error is raised, but the first generation's
        ' 3 cells are still output and output 1 stays empty.
        Dim comp = Run(New Component_RecursivePlanarVoronoi_OBSOLETE(), Nothing, pts, New Object() {Nothing, Nothing})
        Assert.Equal({"Insufficient points for voronoi diagram."}, Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Equal(3, Values(comp, 0).Count)
        Assert.Empty(Values(comp, 1))
        ' With only a null in the first generation, the error message differs and nothing is
        ' output.
        Run(comp, Nothing, New Object() {Nothing}, pts)
        Assert.Equal({"Insufficient points for Voronoi solution, you need at least 1"}, Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Empty(Values(comp, 0))
    End Sub

End Class
