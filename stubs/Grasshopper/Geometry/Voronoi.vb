' Stand-in for the host's Grasshopper.Kernel.Geometry.Voronoi (Solver, Cell2), written from its callers.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.Voronoi

    ''' <summary>A planar cell: a centre node and its convex contour C, kept counter-clockwise.</summary>
    Public Class Cell2
        Private ReadOnly m_centre As Node2
        Public C As Node2List

        Public Sub New(centre As Node2, outline As IEnumerable(Of Node2))
            m_centre = centre
            C = New Node2List(outline.Where(Function(n) n IsNot Nothing).Select(Function(n) New Node2(n.x, n.y)))
            Dim pts As List(Of Node2) = C.InternalList, area As Double = 0.0
            For i As Integer = 0 To pts.Count - 1
                Dim a As Node2 = pts(i), b As Node2 = pts((i + 1) Mod pts.Count)
                area += a.x * b.y - a.y * b.x
            Next
            If area < 0.0 Then pts.Reverse()
        End Sub

        ''' <summary>Cuts the cell by the line, keeping the part on the centre's side.</summary>
        Public Sub Slice(line As Line2)
            Dim dx As Double = line.Bx - line.Ax, dy As Double = line.By - line.Ay
            Dim side As Func(Of Node2, Double) = Function(n) dx * (n.y - line.Ay) - dy * (n.x - line.Ax)
            Dim s As Double = Math.Sign(side(m_centre))
            If s = 0.0 Then Return
            Dim pts As List(Of Node2) = C.InternalList, kept As New List(Of Node2)
            For i As Integer = 0 To pts.Count - 1
                Dim p As Node2 = pts(i), q As Node2 = pts((i + 1) Mod pts.Count)
                Dim sp As Double = s * side(p), sq As Double = s * side(q)
                If sp >= 0.0 Then kept.Add(p)
                If (sp > 0.0 AndAlso sq < 0.0) OrElse (sp < 0.0 AndAlso sq > 0.0) Then
                    Dim t As Double = sp / (sp - sq)
                    kept.Add(New Node2(p.x + t * (q.x - p.x), p.y + t * (q.y - p.y)))
                End If
            Next
            C = New Node2List(kept)
        End Sub

        ''' <summary>The closed contour at z = 0; Nothing for fewer than 2 points.</summary>
        Public Function ToPolyline() As Polyline
            If C.Count < 2 Then Return Nothing
            Dim pl As New Polyline()
            For Each n In C.InternalList.Concat({C(0)})
                pl.Add(n.x, n.y, 0.0)
            Next
            Return pl
        End Function

        ''' <summary>
        ''' The cell limited to the circle of radius about its centre, at z = 0: its straight edges
        ''' inside the circle and circle arcs where the circle cuts the cell. Nothing when nothing is left.
        ''' </summary>
        Public Function ToPolyCurve(radius As Double) As PolyCurve
            If C.Count < 2 OrElse m_centre Is Nothing OrElse Not radius > 0.0 Then Return Nothing
            Dim cx As Double = m_centre.x, cy As Double = m_centre.y
            ' Parts of the edges inside the circle, in order around the cell.
            Dim pieces As New List(Of Node2())
            Dim pts As List(Of Node2) = C.InternalList
            For i As Integer = 0 To pts.Count - 1
                Dim p As Node2 = pts(i), q As Node2 = pts((i + 1) Mod pts.Count)
                Dim dx As Double = q.x - p.x, dy As Double = q.y - p.y, fx As Double = p.x - cx, fy As Double = p.y - cy
                Dim a As Double = dx * dx + dy * dy, b As Double = dx * fx + dy * fy
                Dim disc As Double = b * b - a * (fx * fx + fy * fy - radius * radius)
                If a = 0.0 OrElse disc <= 0.0 Then Continue For
                Dim t0 As Double = Math.Max(0.0, (-b - Math.Sqrt(disc)) / a), t1 As Double = Math.Min(1.0, (-b + Math.Sqrt(disc)) / a)
                If t1 - t0 > 1.0E-12 Then pieces.Add({New Node2(p.x + t0 * dx, p.y + t0 * dy), New Node2(p.x + t1 * dx, p.y + t1 * dy)})
            Next
            Dim crv As New PolyCurve()
            If pieces.Count = 0 Then
                ' The circle lies wholly inside the cell (or misses it).
                If Not New Region2(pts).Contains(m_centre) Then Return Nothing
                crv.Append(ArcBetween(New Node2(cx + radius, cy), New Node2(cx - radius, cy), radius))
                crv.Append(ArcBetween(New Node2(cx - radius, cy), New Node2(cx + radius, cy), radius))
                Return crv
            End If
            Dim tol As Double = 1.0E-10 * radius
            For k As Integer = 0 To pieces.Count - 1
                Dim pc As Node2() = pieces(k), nxt As Node2 = pieces((k + 1) Mod pieces.Count)(0)
                crv.Append(New Line(New Point3d(pc(0).x, pc(0).y, 0.0), New Point3d(pc(1).x, pc(1).y, 0.0)))
                Dim gap As Vec2 = nxt - pc(1)
                If gap.LengthSquared() > tol * tol Then
                    crv.Append(ArcBetween(pc(1), nxt, radius))
                ElseIf k < pieces.Count - 1 Then
                    pieces(k + 1)(0) = pc(1)
                End If
            Next
            Return crv
        End Function

        ''' <summary>The counter-clockwise arc of the circle about the centre from a to b.</summary>
        Private Function ArcBetween(a As Node2, b As Node2, radius As Double) As Arc
            Dim a0 As Double = Math.Atan2(a.y - m_centre.y, a.x - m_centre.x)
            Dim sweep As Double = Math.Atan2(b.y - m_centre.y, b.x - m_centre.x) - a0
            While sweep <= 0.0
                sweep += 2.0 * Math.PI
            End While
            Dim am As Double = a0 + 0.5 * sweep
            Return New Arc(New Point3d(a.x, a.y, 0.0),
                           New Point3d(m_centre.x + radius * Math.Cos(am), m_centre.y + radius * Math.Sin(am), 0.0),
                           New Point3d(b.x, b.y, 0.0))
        End Function
    End Class

    Public NotInheritable Class Solver

        ''' <summary>Each node's cell: the convex outline cut by the bisector with every other node; Nothing for a Nothing node.</summary>
        Public Shared Function Solve_BruteForce(nodes As Node2List, outline As IEnumerable(Of Node2)) As List(Of Cell2)
            If nodes Is Nothing Then Return Nothing
            Return Solve(nodes, outline, Function(i) Enumerable.Range(0, nodes.Count), False)
        End Function

        ''' <summary>
        ''' The same cells, each cut by its Delaunay neighbours and then by any node nearer than its
        ''' own to one of its corners (a neighbour merged or missed by the triangulation).
        ''' </summary>
        Public Shared Function Solve_Connectivity(nodes As Node2List, connectivity As Delaunay.Connectivity, outline As IEnumerable(Of Node2)) As List(Of Cell2)
            If nodes Is Nothing OrElse connectivity Is Nothing OrElse connectivity.Count <> nodes.Count Then Return Nothing
            Return Solve(nodes, outline, Function(i) If(connectivity.GetConnections(i), New List(Of Integer)), True)
        End Function

        Private Shared Function Solve(nodes As Node2List, outline As IEnumerable(Of Node2), others As Func(Of Integer, IEnumerable(Of Integer)), check As Boolean) As List(Of Cell2)
            If outline Is Nothing Then Return Nothing
            Dim tree As NodeTree = Nothing
            If check Then tree = New NodeTree(nodes.Select(Function(n) If(n Is Nothing, Nothing, New Double() {n.x, n.y})).ToList(), 2, 0.0, False, 8)
            Dim cells As New List(Of Cell2)
            For i As Integer = 0 To nodes.Count - 1
                Dim n As Node2 = nodes(i)
                If n Is Nothing Then
                    cells.Add(Nothing)
                    Continue For
                End If
                Dim cell As New Cell2(n, outline)
                Dim used As New HashSet(Of Integer)(others(i))
                For Each j In used
                    Cut(cell, n, nodes(j))
                Next
                ' Then by the node nearest to each corner, when it is nearer than n and not yet used.
                Dim k As Integer = 0
                While check AndAlso k < cell.C.Count
                    Dim v As Node2 = cell.C(k)
                    Dim near As List(Of Integer) = tree.Nearest({v.x, v.y}, i, 1, Double.MinValue, Double.MaxValue)
                    k += 1
                    If near.Count = 0 OrElse used.Contains(near(0)) Then Continue While
                    Dim m As Node2 = nodes(near(0))
                    If (v.x - m.x) ^ 2 + (v.y - m.y) ^ 2 < ((v.x - n.x) ^ 2 + (v.y - n.y) ^ 2) * (1.0 - 1.0E-12) Then
                        used.Add(near(0))
                        Cut(cell, n, m)
                        k = 0
                    End If
                End While
                cells.Add(cell)
            Next
            Return cells
        End Function

        ''' <summary>Cuts n's cell by the bisector of n and m.</summary>
        Private Shared Sub Cut(cell As Cell2, n As Node2, m As Node2)
            If m Is Nothing OrElse (m.x = n.x AndAlso m.y = n.y) OrElse cell.C.Count = 0 Then Return
            Dim mx As Double = 0.5 * (n.x + m.x), my As Double = 0.5 * (n.y + m.y)
            cell.Slice(New Line2(mx, my, mx - (m.y - n.y), my + (m.x - n.x)))
        End Sub

    End Class

End Namespace
