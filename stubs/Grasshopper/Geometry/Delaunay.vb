' Stand-in for the host's Grasshopper.Kernel.Geometry.Delaunay (Solver, Face, Connectivity), written from its callers; the triangulation is NetTopologySuite's.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate
Imports NetTopologySuite.Triangulate.QuadEdge

Namespace Grasshopper.Kernel.Geometry.Delaunay

    ''' <summary>A triangle by node indices, counter-clockwise in the plane.</summary>
    Public Structure Face
        Public A, B, C As Integer

        Public Sub New(a As Integer, b As Integer, c As Integer)
            Me.A = a : Me.B = b : Me.C = c
        End Sub
    End Structure

    ''' <summary>For each node, the nodes joined to it by a Delaunay edge (ascending; symmetric).</summary>
    Public Class Connectivity
        Private ReadOnly m_links As List(Of Integer)()

        Friend Sub New(count As Integer)
            m_links = Enumerable.Range(0, count).Select(Function(i) New List(Of Integer)).ToArray()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_links.Length
            End Get
        End Property

        Public Function GetConnections(index As Integer) As List(Of Integer)
            Return m_links(index)
        End Function

        Friend Sub Link(a As Integer, b As Integer)
            If a = b OrElse m_links(a).Contains(b) Then Return
            m_links(a).Insert(Not m_links(a).BinarySearch(b), b)
            m_links(b).Insert(Not m_links(b).BinarySearch(a), a)
        End Sub
    End Class

    Public NotInheritable Class Solver

        ''' <summary>
        ''' NetTopologySuite's Delaunay subdivision of the non-null nodes (sites closer than tol are
        ''' merged); ids maps each site back to its first node index. Nothing when it fails.
        ''' </summary>
        Private Shared Function Triangulate(nodes As Node2List, tol As Double, ids As Dictionary(Of Coordinate, Integer)) As QuadEdgeSubdivision
            If nodes Is Nothing Then Return Nothing
            For i As Integer = 0 To nodes.Count - 1
                Dim n As Node2 = nodes(i)
                If n Is Nothing Then Continue For
                Dim c As New Coordinate(n.x, n.y)
                If Not ids.ContainsKey(c) Then ids.Add(c, i)
            Next
            If ids.Count < 2 Then Return New QuadEdgeSubdivision(New Envelope(0, 1, 0, 1), 0.0)
            Try
                Dim builder As New DelaunayTriangulationBuilder()
                builder.Tolerance = Math.Max(tol, 0.0)
                builder.SetSites(ids.Keys.ToList())
                Return builder.GetSubdivision()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The Delaunay triangles of the non-null nodes; Nothing when triangulation fails.</summary>
        Public Shared Function Solve_Faces(nodes As Node2List, tol As Double) As List(Of Face)
            Dim ids As New Dictionary(Of Coordinate, Integer)
            Dim sub2 As QuadEdgeSubdivision = Triangulate(nodes, tol, ids)
            If sub2 Is Nothing Then Return Nothing
            Dim faces As New List(Of Face)
            For Each verts In sub2.GetTriangleVertices(False)
                Dim f As Integer() = verts.Select(Function(v) If(ids.ContainsKey(v.Coordinate), ids(v.Coordinate), -1)).ToArray()
                If f.Contains(-1) Then Continue For
                Dim a As Node2 = nodes(f(0)), b As Node2 = nodes(f(1)), c As Node2 = nodes(f(2))
                Dim cross As Double = (b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x)
                If cross > 0.0 Then
                    faces.Add(New Face(f(0), f(1), f(2)))
                ElseIf cross < 0.0 Then
                    faces.Add(New Face(f(0), f(2), f(1)))
                End If
            Next
            Return faces
        End Function

        ''' <summary>
        ''' The Delaunay edges of the non-null nodes, one entry per node; Nothing when triangulation
        ''' fails. The flag is not used.
        ''' </summary>
        Public Shared Function Solve_Connectivity(nodes As Node2List, tol As Double, flag As Boolean) As Connectivity
            Dim ids As New Dictionary(Of Coordinate, Integer)
            Dim sub2 As QuadEdgeSubdivision = Triangulate(nodes, tol, ids)
            If sub2 Is Nothing Then Return Nothing
            Dim con As New Connectivity(nodes.Count)
            For Each e In sub2.GetPrimaryEdges(False)
                Dim a As Integer, b As Integer
                If ids.TryGetValue(e.Orig.Coordinate, a) AndAlso ids.TryGetValue(e.Dest.Coordinate, b) Then con.Link(a, b)
            Next
            Return con
        End Function

    End Class

End Namespace
