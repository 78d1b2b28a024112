' Stand-in for the host's Grasshopper.Kernel.Geometry.ConvexHull.Solver, written from its callers.
Namespace Grasshopper.Kernel.Geometry.ConvexHull

    Public NotInheritable Class Solver

        ''' <summary>
        ''' Fills hull with the positions of the hull nodes, counter-clockwise from the lowest x
        ''' (then y); collinear and repeated nodes are left out. False when no node is not Nothing.
        ''' </summary>
        Public Shared Function Compute(nodes As Node2List, hull As List(Of Integer)) As Boolean
            hull.Clear()
            If nodes Is Nothing Then Return False
            Dim ids As New List(Of Integer)
            For Each i In Enumerable.Range(0, nodes.Count).Where(Function(k) nodes(k) IsNot Nothing).
                OrderBy(Function(k) nodes(k).x).ThenBy(Function(k) nodes(k).y)
                If ids.Count = 0 OrElse nodes(i).x <> nodes(ids.Last()).x OrElse nodes(i).y <> nodes(ids.Last()).y Then ids.Add(i)
            Next
            If ids.Count = 0 Then Return False
            ' Monotone chain: the lower hull left to right, then the upper hull back.
            For Each chain In {ids, Enumerable.Reverse(ids).ToList()}
                Dim start As Integer = hull.Count
                For Each i In chain
                    While hull.Count >= start + 2 AndAlso Cross(nodes(hull(hull.Count - 2)), nodes(hull(hull.Count - 1)), nodes(i)) <= 0.0
                        hull.RemoveAt(hull.Count - 1)
                    End While
                    hull.Add(i)
                Next
                hull.RemoveAt(hull.Count - 1)
            Next
            If hull.Count = 0 Then hull.Add(ids(0))
            Return True
        End Function

        Private Shared Function Cross(o As Node2, a As Node2, b As Node2) As Double
            Return (a.x - o.x) * (b.y - o.y) - (a.y - o.y) * (b.x - o.x)
        End Function

    End Class

End Namespace
