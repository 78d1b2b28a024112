' Checks the mesh smoothing component against a hand-made reference. Grid builds a lifted 3 by 3
' mesh, Pass does one smoothing step from a neighbour table matching its faces, and Smooth runs
' the component through the Host helpers. Near compares the results vertex by vertex within 1e-5.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class SmoothMeshTests

    ' 3 by 3 grid, centre (vertex 4) lifted; the lower quads are split into triangles along 0-4 and 1-5.
    Private Shared ReadOnly Neighbours As Integer()() = {({1, 3, 4}), ({0, 2, 4, 5}), ({1, 5}), ({0, 4, 6}), ({0, 1, 3, 5, 7}), ({1, 2, 4, 8}), ({3, 7}), ({4, 6, 8}), ({5, 7})}

    Private Function Grid() As Mesh
        Dim m As New Mesh()
        For i As Integer = 0 To 8
            m.Vertices.Add(i Mod 3, i \ 3, If(i = 4, 1, 0))
        Next
        m.Faces.AddFace(0, 1, 4) : m.Faces.AddFace(0, 4, 3) : m.Faces.AddFace(1, 2, 5) : m.Faces.AddFace(1, 5, 4)
        m.Faces.AddFace(3, 4, 7, 6) : m.Faces.AddFace(4, 5, 8, 7)
        Return m
    End Function

    ''' <summary>One pass at strength 0.5 toward the neighbours' average, from the old positions.</summary>
    Private Function Pass(p As Point3d(), skipNaked As Boolean) As Point3d()
        ' Each vertex reads the unmoved array p, so every move in a pass uses old positions; with
        ' skipNaked only vertex 4, the one inner vertex, moves. Example: vertex 4 at (1,1,1) has
        ' neighbour average (0.8,0.8,0) and goes to (0.9,0.9,0.5), about 0.52 away.
        Return p.Select(Function(v, i) If(skipNaked AndAlso i <> 4, v, v + 0.5 * (Neighbours(i).Aggregate(Point3d.Origin, Function(s, k) s + p(k)) / Neighbours(i).Length - v))).ToArray()
    End Function

    Private Function Smooth(skipNaked As Boolean, iterations As Integer, limit As Object) As Point3d()
        ' Inputs in order are mesh, strength 0.5, skip flag, iterations and limit; a Nothing limit
        ' leaves that input empty.
        Dim comp As Component_SmoothMesh = Run(New Component_SmoothMesh(), Grid(), 0.5, skipNaked, iterations, limit)
        Dim m As Mesh = Value(Of Mesh)(comp, 0)
        Assert.Equal(9, m.Normals.Count)
        Return m.Vertices.ToPoint3dArray()
    End Function

    Private Sub Near(expected As Point3d(), actual As Point3d())
        Assert.Equal(expected.Length, actual.Length)
        For i As Integer = 0 To expected.Length - 1
            Assert.True(expected(i).DistanceTo(actual(i)) < 0.00001, $"vertex {i}: {actual(i)} for {expected(i)}")
        Next
    End Sub

    <Fact>
    Public Sub SmoothMovesInnerVertexHalfwayToNeighbours()
        Dim start As Point3d() = Grid().Vertices.ToPoint3dArray()
        Dim once As Point3d() = Smooth(True, 1, Nothing)
        Near(Pass(start, True), once)
        Assert.True(once(4).DistanceTo(start(4)) > 0.1)

        Near(Pass(start, False), Smooth(False, 1, Nothing))
        Dim twice As Point3d() = Smooth(False, 2, Nothing)
        Near(Pass(Pass(start, False), False), twice)
        Assert.True(twice(4).DistanceTo(start(4)) > once(4).DistanceTo(start(4)))
    End Sub

    <Fact>
    Public Sub LimitCapsTotalMovement()
        Dim start As Point3d() = Grid().Vertices.ToPoint3dArray()
        Dim capped As Point3d() = Smooth(True, 3, 0.2)
        Assert.Equal(0.2, capped(4).DistanceTo(start(4)), 5)
        ' The capped move must point the same way as an uncapped first step; a unit dot product
        ' above 0.9999 allows under one degree between them.
        Dim free As Vector3d = Pass(start, True)(4) - start(4), moved As Vector3d = capped(4) - start(4)
        free.Unitize() : moved.Unitize()
        Assert.True(free * moved > 0.9999)
    End Sub

    <Fact>
    Public Sub BadIterationsAndLimitWarnAndFallBack()
        Dim comp As Component_SmoothMesh = Run(New Component_SmoothMesh(), Grid(), 0.5, True, 0, 0.0)
        Dim warnings As List(Of String) = Messages(comp, GH_RuntimeMessageLevel.Warning)
        Assert.Contains("Iteration count must be at least 1", warnings)
        Assert.Contains("Limit must be omitted or larger than zero", warnings)
        ' Matching a single held-edge pass shows that 0 iterations fell back to 1 and the 0.0
        ' limit was dropped.
        Near(Pass(Grid().Vertices.ToPoint3dArray(), True), Value(Of Mesh)(comp, 0).Vertices.ToPoint3dArray())
    End Sub

End Class
