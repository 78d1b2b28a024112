Imports Grasshopper.Kernel
Imports Rhino.Geometry

#Disable Warning BC40008
Public Class IsovistTests

    ''' <summary>
    ''' Every isovist test samples on Floor, the XY plane through O, so the expected points are O
    ''' plus offsets in x and y.
    ''' </summary>
    Private Shared ReadOnly O As New Point3d(2, 3, 0)
    Private Const H As Double = 5
    Private Shared ReadOnly Floor As New Plane(O, Vector3d.XAxis, Vector3d.YAxis)

    ''' <summary>
    ''' Offsets are taken from O, so Wall(H, -H, H, H) is the room's side at x = O.X + H.
    ''' </summary>
    Private Shared Function Wall(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Polyline
        Return New Polyline({O + New Vector3d(x0, y0, 0), O + New Vector3d(x1, y1, 0)})
    End Function

    Private Shared Function Room() As Polyline
        ' Zips the x and y signs into the corners (±H, ±H) about O and repeats the first corner so
        ' the square closes.
        Return New Polyline({-1, 1, 1, -1, -1}.Zip({-1, -1, 1, 1, -1}, Function(x, y) O + New Vector3d(H * x, H * y, 0)))
    End Function

    ''' <summary>A circle of radius 2 around (6,0,0) in two arcs, the far one first; the X axis crosses them inside, at 8 and 4.</summary>
    Private Shared Function Ring() As PolyCurve
        Dim c As New PolyCurve()
        ' The arc through (8,0,0) is appended first. A ray along +X meets the second segment at x
        ' = 4 before it, so only choosing by distance, not by segment order, gives (4,0,0).
        c.Append(New Arc(New Point3d(6, -2, 0), New Point3d(8, 0, 0), New Point3d(6, 2, 0)))
        c.Append(New Arc(New Point3d(6, 2, 0), New Point3d(4, 0, 0), New Point3d(6, -2, 0)))
        Return c
    End Function

    Private Shared Function Slab(x As Double) As Mesh
        Dim m As New Mesh()
        ' The square face spans y and z from -1 to 1 in the plane X = x, so a ray along the X axis
        ' meets it at (x, 0, 0).
        For Each y In {-1, 1, 1, -1}.Zip({-1, -1, 1, 1}, Function(a, b) New Point3d(x, a, b))
            m.Vertices.Add(y)
        Next
        m.Faces.AddFace(0, 1, 2, 3)
        Return m
    End Function

    Private Shared Function Block(x0 As Double, x1 As Double) As Brep
        ' The box spans x0..x1 and is two units wide in y and z, so a ray along +X from the origin
        ' meets its face at x = x0 when x0 > 0.
        Return Brep.CreateFromBox(New Box(Plane.WorldXY, New Interval(x0, x1), New Interval(-1, 1), New Interval(-1, 1)))
    End Function

    Private Shared Function Ray(Of T As GH_Component)(comp As T, radius As Double, ParamArray obstacles As Object()) As T
        ' Every ray starts at the world origin and runs along +X with unit length, so a hit at
        ' (x,0,0) lies at distance x. The obstacles, nulls included, go in as one list, so indexes
        ' count the null slots.
        Return Run(comp, New Line(Point3d.Origin, New Point3d(1, 0, 0)), radius, obstacles.ToList())
    End Function

    Private Shared Sub AssertPoint(expected As Point3d, actual As Object)
        ' The actual value is the failure message, so a mismatch shows which point came back.
        Assert.True(expected.DistanceTo(DirectCast(actual, Point3d)) < 0.000001, actual.ToString())
    End Sub

    Private Shared Sub AssertRay(comp As GH_Component, hit As Point3d, third As Object)
        AssertPoint(hit, Values(comp, 0).Single())
        Assert.Equal(hit.DistanceTo(Point3d.Origin), Value(Of Double)(comp, 1), 6)
        Assert.Equal(third, Values(comp, 2).Single())
    End Sub

    Private Shared Sub AssertRefused(comp As GH_Component, message As String)
        Assert.Equal({message}, Messages(comp, GH_RuntimeMessageLevel.Error))
        ' Besides the single message, the point output must hold no data items.
        Assert.Equal(0, comp.Params.Output(0).VolatileData.DataCount)
    End Sub

    <Fact>
    Public Sub IsovistEndsEveryRayOnTheNearestWall()
        ' Index 0 is a null that keeps its slot. Index 1 is a long wall at x = O.X + 10, behind
        ' the room's right side, so it never wins. Indexes 2 to 5 are the room's top, left, bottom
        ' and right sides.
        Dim walls As New List(Of Object) From {Nothing, Wall(2 * H, -10 * H, 2 * H, 10 * H), Wall(-H, H, H, H), Wall(-H, -H, -H, H), Wall(-H, -H, H, -H), Wall(H, -H, H, H)}
        Dim comp = Run(New Component_Isovist(), Floor, 6, 100.0, walls)
        Dim pts = Values(comp, 0), dist = Values(comp, 1), idx = Values(comp, 2)
        Assert.Equal(6, pts.Count)
        For i = 0 To 5
            Dim c = Math.Cos(Math.PI * i / 3), s = Math.Sin(Math.PI * i / 3)
            ' Distance from O to the square of half-width H at angle iπ/3. For i = 1, cos = 0.5
            ' and sin ≈ 0.866, so d = 5 / 0.866 ≈ 5.774 on the top wall; along an axis d is
            ' exactly 5.
            Dim d = H / Math.Max(Math.Abs(c), Math.Abs(s))
            AssertPoint(O + New Vector3d(d * c, d * s, 0), pts(i))
            Assert.Equal(d, CDbl(dist(i)), 6)
            ' The larger of |cos| and |sin| picks the wall: right (5) or left (3) when the ray is
            ' nearer the X axis, top (2) or bottom (4) otherwise; i = 0 gives 5 and i = 3 gives 3.
            Assert.Equal(If(Math.Abs(c) > Math.Abs(s), If(c > 0, 5, 3), If(s > 0, 2, 4)), CInt(idx(i)))
        Next
    End Sub

    <Fact>
    Public Sub IsovistRayHitsEachKindOfObstacleAtItsNearestCrossing()
        AssertRay(Ray(New Component_IsovistRay(), 20, Ring()), New Point3d(4, 0, 0), 0)
        Dim wall As New Plane(New Point3d(9, 0, 0), Vector3d.XAxis)
        AssertRay(Ray(New Component_IsovistRay(), 20, wall), wall.Origin, 0)
        Dim slabs = Slab(7)
        ' A triangle at x = 5 becomes the mesh's second face. At z = 0 it spans y from -0.5 to
        ' 0.5, so the ray meets it at (5,0,0) before the first face at x = 7.
        slabs.Vertices.Add(5, -1, -1) : slabs.Vertices.Add(5, 1, -1) : slabs.Vertices.Add(5, 0, 1)
        slabs.Faces.AddFace(4, 5, 6)
        AssertRay(Ray(New Component_IsovistRay(), 20, slabs), New Point3d(5, 0, 0), 0)
        ' The near face of the block at x = 3 must be the hit, not the far face at x = 6.
        AssertRay(Ray(New Component_IsovistRay(), 20, Block(3, 6)), New Point3d(3, 0, 0), 0)
        ' Planes behind the start and beyond the radius are missed.
        AssertRay(Ray(New Component_IsovistRay(), 20, New Plane(New Point3d(-3, 0, 0), Vector3d.XAxis), New Plane(New Point3d(30, 0, 0), Vector3d.XAxis)), New Point3d(20, 0, 0), -1)
    End Sub

    <Fact>
    Public Sub IsovistRayKeepsTheNearerOfTwoObstacles()
        ' The null at index 1 still counts, so the slab is index 2. Swapping the order moves it to
        ' 0, so the nearer obstacle wins wherever it sits in the list.
        AssertRay(Ray(New Component_IsovistRay(), 20, Block(10, 12), Nothing, Slab(5)), New Point3d(5, 0, 0), 2)
        AssertRay(Ray(New Component_IsovistRay(), 20, Slab(5), Block(10, 12)), New Point3d(5, 0, 0), 0)
    End Sub

    <Fact>
    Public Sub HiddenVersionsFlagHitsAndMisses()
        ' Four samples fall along the axes, where the room wall is exactly H = 5 from O. Radius
        ' 100 reaches it, so the flag is True; radius 2.5 stops short, so the flag is False and
        ' each point sits at the radius.
        For Each radius In {100.0, H / 2}
            Dim comp = Run(New Component_Isovist_OBSOLETE(), Floor, 4, radius, New List(Of Object) From {Nothing, Room(), Wall(2 * H, -10 * H, 2 * H, 10 * H)})
            Dim hit = radius > H
            Assert.Equal(Enumerable.Repeat(CObj(hit), 4), Values(comp, 2))
            Assert.All(Values(comp, 1), Sub(d) Assert.Equal(If(hit, H, radius), CDbl(d), 6))
            Assert.All(Values(comp, 0), Sub(p) Assert.Equal(If(hit, H, radius), O.DistanceTo(DirectCast(p, Point3d)), 6))
        Next
        ' The line at x = 10 and the ring's crossings at 8 and 4 all lie within 20, and 4 is
        ' nearest. The old ray component reports True there instead of an index.
        AssertRay(Ray(New Component_IsovistRay_OBSOLETE(), 20, Nothing, New LineCurve(New Point3d(10, -1, 0), New Point3d(10, 1, 0)), Ring()), New Point3d(4, 0, 0), True)
        ' With radius 3 the ray ends at (3,0,0), one unit short of the ring, and reports False.
        AssertRay(Ray(New Component_IsovistRay_OBSOLETE(), 3, Ring()), New Point3d(3, 0, 0), False)
    End Sub

    <Fact>
    Public Sub ProjectPointLandsOnTheNearestShapeAlongTheDirection()
        Dim p As New Point3d(20, 0, 0)
        ' Looking from x = 20 toward -X, the slab at 10 (index 2) is nearest. The block face at 6
        ' and the plane at -3 lie farther, and the slab at 25 is behind the point. The direction's
        ' length of 3 does not move the hit.
        Dim shapes As New List(Of Object) From {Block(3, 6), Nothing, Slab(10), New Plane(New Point3d(-3, 0, 0), Vector3d.XAxis), Slab(25)}
        Dim comp = Run(New Component_ProjectPoint(), p, New Vector3d(-3, 0, 0), shapes)
        AssertPoint(New Point3d(10, 0, 0), Value(Of Point3d)(comp, 0))
        Assert.Equal(2, Value(Of Integer)(comp, 1))
        ' Along +Y the point passes every shape: the slabs and the plane are parallel to Y, and
        ' the block lies elsewhere in x. So the point is null and the index is -1.
        comp = Run(New Component_ProjectPoint(), p, Vector3d.YAxis, shapes)
        Assert.Null(Values(comp, 0).Single())
        Assert.Equal(-1, Value(Of Integer)(comp, 1))
    End Sub

    <Fact>
    Public Sub UnknownObstacleTypeIsReportedOnce()
        ' O is a point, which is not an obstacle kind here. The four rays still end on the room at
        ' index 1, and the error is raised once, not once per ray.
        Dim comp = Run(New Component_Isovist(), Floor, 4, 100.0, New List(Of Object) From {O, Room()})
        Assert.Equal({"Obstacle at index 0 is of an unknown type."}, Messages(comp, GH_RuntimeMessageLevel.Error))
        Assert.Equal(Enumerable.Repeat(CObj(1), 4), Values(comp, 2))
        Dim one = Ray(New Component_IsovistRay(), 20, O, Ring())
        Assert.Single(Messages(one, GH_RuntimeMessageLevel.Error))
        AssertRay(one, New Point3d(4, 0, 0), 1)
        ' The list holds two points, yet exactly one warning is expected, and the slab after them
        ' keeps index 2.
        Dim proj = Run(New Component_ProjectPoint(), New Point3d(20, 0, 0), -Vector3d.XAxis, New List(Of Object) From {O, Point3d.Origin, Slab(5)})
        Assert.Equal({"Geometry of type Point is not supported"}, Messages(proj, GH_RuntimeMessageLevel.Warning))
        Assert.Equal(2, Value(Of Integer)(proj, 1))
    End Sub

    <Fact>
    Public Sub InvalidInputsAreRefused()
        Dim walls As New List(Of Object) From {Room()}
        For Each c As GH_Component In {New Component_Isovist(), New Component_Isovist_OBSOLETE()}
            ' Each bad input is tried on both the current and the old component, which must give
            ' the same message.
            AssertRefused(Run(c, Plane.Unset, 4, 10.0, walls), "Sampling plane is invalid")
            AssertRefused(Run(c, Floor, 0, 10.0, walls), "Sample count must be one or higher")
            AssertRefused(Run(c, Floor, 4, 0.0, walls), "Sample radius must be larger than zero")
        Next
        For Each c As GH_Component In {New Component_IsovistRay(), New Component_IsovistRay_OBSOLETE()}
            AssertRefused(Run(c, New Line(O, O), 10.0, walls), "Sampling ray is invalid")
            AssertRefused(Ray(c, 0, Ring()), "Sample radius must be larger than zero")
        Next
        AssertRefused(Run(New Component_ProjectPoint(), O, Vector3d.Zero, walls), "Projection direction vector must not be zero-length")
        Dim comp = Run(New Component_ProjectPoint(), O, Vector3d.XAxis, New List(Of Object) From {Nothing})
        ' A list holding only nulls counts as no geometry; only the message is checked here, not
        ' the outputs.
        Assert.Equal({"You must supply at least some geometry"}, Messages(comp, GH_RuntimeMessageLevel.Error))
    End Sub

End Class
