' Tests the Substrate road-growing component through the Host helpers. Grow runs it with border,
' count, angles, deviation and seed and returns its lines. OnLine tests whether a point lies on a
' segment within Tol, and MeetOnlyAtEnds checks in XY that no two lines cross through each other's
' interiors. Covered are where roads end and branch, repeatability per seed, placement on a tilted
' plane, input fallbacks and the grid's debug drawing.
Imports Rhino
Imports Rhino.Geometry

Public Class SubstrateTests

    Private Const Tol As Double = 0.000000001
    Private Shared ReadOnly Border As New Rectangle3d(Plane.WorldXY, 20, 5)

    Private Function Grow(border As Rectangle3d, count As Integer, seed As Integer, Optional angles As IEnumerable = Nothing, Optional deviation As Double = 0.2) As List(Of Line)
        Return Values(Run(New Component_Substrate(), border, count, angles, deviation, seed), 0).Cast(Of Line)().ToList()
    End Function

    Private Function OnLine(p As Point3d, ln As Line) As Boolean
        Dim t As Double = ln.ClosestParameter(p)
        ' t may lie slightly outside 0..1, so a point at a segment's very end still counts as on
        ' it.
        Return t > -Tol AndAlso t < 1 + Tol AndAlso ln.PointAt(t).DistanceTo(p) < Tol
    End Function

    Private Sub MeetOnlyAtEnds(lines As List(Of Line))
        For i As Integer = 0 To lines.Count - 1
            For j As Integer = 0 To i - 1
                Dim d1 As Vector3d = lines(i).Direction, d2 As Vector3d = lines(j).Direction, e As Vector3d = lines(j).From - lines(i).From
                ' Solving From_i + t·d1 = From_j + u·d2 with this 2D cross product gives t along
                ' line i and u along line j. The pair fails only when both lie more than 1e-6
                ' inside their segments, so T-junctions pass. Near-parallel pairs are skipped.
                Dim den As Double = d1.X * d2.Y - d1.Y * d2.X
                If Math.Abs(den) < 0.000000000001 Then Continue For
                Dim t As Double = (e.X * d2.Y - e.Y * d2.X) / den, u As Double = (e.X * d1.Y - e.Y * d1.X) / den
                Assert.False(Math.Min(t, 1 - t) > 0.000001 AndAlso Math.Min(u, 1 - u) > 0.000001, $"lines {i} and {j} cross")
            Next
        Next
    End Sub

    <Fact>
    Public Sub SubstrateGrowsBranchesThatStopAtRoadsAndBorder()
        Dim lines As List(Of Line) = Grow(Border, 60, 7)
        Assert.Equal(60, lines.Count)
        Dim edges As Line() = Enumerable.Range(0, 4).Select(Function(k) New Line(Border.Corner(k), Border.Corner((k + 1) Mod 4))).ToArray()
        For i As Integer = 0 To lines.Count - 1
            Dim ln As Line = lines(i)
            For Each p As Point3d In {ln.From, ln.To}
                Dim q As Point3d = p, k As Integer = i
                Assert.Equal(0.0, q.Z)
                Assert.True(edges.Any(Function(b) OnLine(q, b)) OrElse lines.Where(Function(o, n) n <> k AndAlso OnLine(q, o)).Any(), $"line {i} ends in the open")
            Next
            Dim dir As Vector3d = ln.UnitTangent
            If i < 3 Then
                ' With no angles given, the first three roads must run at 0.1, 0.3 and 0.5
                ' radians.
                Assert.Equal(0.1 + 0.2 * i, Math.Atan(dir.Y / dir.X), 9)
            Else
                ' A later line must start on an earlier one. Its |cos| with that line must be at
                ' most sin 0.2 ≈ 0.199, which keeps it within 0.2 radians of perpendicular.
                Assert.True(lines.Take(i).Any(Function(o) OnLine(ln.From, o) AndAlso Math.Abs(dir * o.UnitTangent) <= Math.Sin(0.2) + Tol), $"line {i} is no branch")
            End If
        Next
        MeetOnlyAtEnds(lines)

        Assert.Equal(lines, Grow(Border, 60, 7))
        Assert.NotEqual(lines, Grow(Border, 60, 8))

        Dim tilted As New Plane(New Point3d(1, 2, 3), New Vector3d(1, 0, 1), New Vector3d(0, 1, 0))
        Dim placed As List(Of Line) = Grow(New Rectangle3d(tilted, 20, 5), 60, 7)
        Assert.Equal(60, placed.Count)
        For i As Integer = 0 To 59
            ' The tilted run must equal the flat run mapped through tilted.PointAt, so lines are
            ' grown in the rectangle's own coordinates and only then placed on its plane.
            Assert.True(placed(i).From.DistanceTo(tilted.PointAt(lines(i).FromX, lines(i).FromY)) + placed(i).To.DistanceTo(tilted.PointAt(lines(i).ToX, lines(i).ToY)) < Tol)
        Next
    End Sub

    <Fact>
    Public Sub UprightRoadsStopCrossingRays()
        Dim lines As List(Of Line) = Grow(New Rectangle3d(Plane.WorldXY, 1, 1), 30, 5, New Double() {Math.PI / 2})
        Assert.True(Math.Abs(lines(0).Direction.X) < Tol)
        MeetOnlyAtEnds(lines)
    End Sub

    <Fact>
    Public Sub CountAndAnglesFallBack()
        Dim comp As Component_Substrate = Run(New Component_Substrate(), Border, 0, Nothing, 0.2, 7)
        Assert.Equal(0, comp.Params.Output(0).VolatileData.DataCount)

        Dim lines As List(Of Line) = Grow(Border, 30, 7, New Object() {Nothing}, 0.0)
        Assert.Equal(30, lines.Count)
        ' With angles {Nothing} and deviation 0 the first road is horizontal and every later line
        ' is horizontal or vertical.
        Assert.True(Math.Abs(lines(0).Direction.Y) < Tol)
        Assert.All(lines, Sub(ln) Assert.True(Math.Abs(ln.Direction.X) < Tol OrElse Math.Abs(ln.Direction.Y) < Tol))

        Dim bare As New Component_Substrate.Substrate() With {.m_x = Border.X, .m_y = Border.Y, .m_N = 5}
        Assert.Empty(bare.Create())
    End Sub

    <Fact>
    Public Sub GridDumpDrawsOccupiedCells()
        Dim roads As Line() = {New Line(New Point3d(2.5, 10.5, 0), New Point3d(7.5, 10.5, 0)), New Line(New Point3d(30.2, 20.5, 0), New Point3d(33.2, 23.5, 0))}
        ' 50 by 50 cells over 20 by 5 gives cells 0.4 wide and 0.1 tall, hence the division by 2.5
        ' and 10. The roads array itself is in cell units.
        Dim grid As New Component_Substrate.Grid(50, 50, New Interval(0, 20), New Interval(0, 5))
        For Each r As Line In roads
            grid.AddRoad(New Line(New Point3d(r.FromX / 2.5, r.FromY / 10, 0), New Point3d(r.ToX / 2.5, r.ToY / 10, 0)))
        Next
        Dim cells As New HashSet(Of Tuple(Of Integer, Integer, Integer))
        For k As Integer = 0 To 1
            ' Dense sampling finds each cell a road crosses: road 0 gives x 2 to 7 at y 10, road 1
            ' seven diagonal cells, 13 in all.
            For s As Integer = 0 To 2000
                Dim p As Point3d = roads(k).PointAt(s / 2000)
                cells.Add(Tuple.Create(CInt(Math.Floor(p.X)), CInt(Math.Floor(p.Y)), k))
            Next
        Next

        Dim doc As New RhinoDoc()
        grid.DebugDump(doc)
        Dim occupied = cells.Select(Function(c) Tuple.Create(c.Item1, c.Item2)).Distinct().ToList()
        ' One group per occupied cell, two outlines per cell, and one cell-unit copy of each road
        ' per cell it enters.
        Assert.Equal(occupied.Count, doc.Groups.Count)
        Dim outlines = doc.Objects.Where(Function(o) TypeOf o.Geometry Is Polyline).ToList()
        Dim drawn = doc.Objects.Where(Function(o) TypeOf o.Geometry Is Line).ToList()
        Assert.Equal(2 * occupied.Count, outlines.Count)
        Assert.Equal(cells.Count, drawn.Count)
        For Each o In outlines
            Dim box As BoundingBox = DirectCast(o.Geometry, Polyline).BoundingBox
            Dim c As Integer() = {CInt(Math.Floor(box.Min.X)), CInt(Math.Floor(box.Min.Y))}
            Dim ks = cells.Where(Function(t) t.Item1 = c(0) AndAlso t.Item2 = c(1)).Select(Function(t) t.Item3).ToList()
            Dim group As Integer = o.Attributes.GetGroupList().Single()
            Dim inGroup = drawn.Where(Function(d) d.Attributes.GetGroupList().Single() = group).Select(Function(d) DirectCast(d.Geometry, Line)).ToList()
            Assert.NotEmpty(ks)
            Assert.Equal(ks.Count, inGroup.Count)
            Assert.All(ks, Sub(k) Assert.Contains(inGroup, Function(d) d.From.DistanceTo(roads(k).From) < Tol AndAlso d.To.DistanceTo(roads(k).To) < Tol))
        Next
    End Sub

End Class
