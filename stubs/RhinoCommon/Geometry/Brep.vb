' Stand-in for the host kernel's Rhino.Geometry.Brep: a polyhedron of planar polygon faces, written from its callers.
' Cell3 in the host stand-in builds its breps through the Friend constructor.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Grasshopper")>

Namespace Rhino.Geometry

    Public Class Brep
        Friend ReadOnly Verts As New List(Of Point3d)
        ''' <summary>Each face is a loop of indices into Verts, counter-clockwise seen from outside.</summary>
        Friend ReadOnly Loops As New List(Of Integer())

        ''' <summary>Keeps only the vertices that the faces use.</summary>
        Friend Sub New(vertices As IList(Of Point3d), faces As IEnumerable(Of Integer()))
            Dim map As New Dictionary(Of Integer, Integer)
            For Each f In faces
                Loops.Add(f.Select(Function(i)
                                   If Not map.ContainsKey(i) Then map(i) = Verts.Count : Verts.Add(vertices(i))
                                   Return map(i)
                               End Function).ToArray())
            Next
        End Sub

        ''' <summary>The six faces of a box, outward.</summary>
        Public Shared Function CreateFromBox(box As Box) As Brep
            Dim c(7) As Point3d
            For k = 0 To 7
                c(k) = box.PointAt(k And 1, (k >> 1) And 1, (k >> 2) And 1)
            Next
            Dim b As New Brep(c, "0462 1375 0154 2673 0231 4576".Split(" "c).Select(Function(w) w.Select(Function(ch) AscW(ch) - 48).ToArray()))
            If b.SignedVolume() < 0 Then b.Loops.ForEach(Sub(f) Array.Reverse(f))
            Return b
        End Function

        ''' <summary>A new closed polyline per face.</summary>
        Public ReadOnly Property Faces As List(Of Polyline)
            Get
                Return Loops.Select(Function(f) New Polyline(f.Concat({f(0)}).Select(Function(i) Verts(i)))).ToList()
            End Get
        End Property

        Friend Function FacePoints(fi As Integer) As Point3d()
            Return Loops(fi).Select(Function(i) Verts(i)).ToArray()
        End Function

        Private Function EdgeUses() As Dictionary(Of Long, Integer)
            Dim d As New Dictionary(Of Long, Integer)
            For Each f In Loops
                For i = 0 To f.Length - 1
                    Dim k = Mesh.EdgeKey(f(i), f((i + 1) Mod f.Length)), n As Integer
                    d.TryGetValue(k, n)
                    d(k) = n + 1
                Next
            Next
            Return d
        End Function

        ''' <summary>True when every edge is shared by exactly two faces.</summary>
        Public ReadOnly Property IsSolid As Boolean
            Get
                Return Loops.Count > 0 AndAlso EdgeUses().Values.All(Function(n) n = 2)
            End Get
        End Property

        ''' <summary>
        ''' Closes every naked edge loop with a new planar face. Nothing when there is no loop, a loop is
        ''' not closed or not planar within tolerance.
        ''' </summary>
        Public Function CapPlanarHoles(tolerance As Double) As Brep
            Dim uses = EdgeUses()
            Dim nxt As New Dictionary(Of Integer, Integer)
            For Each f In Loops
                For i = 0 To f.Length - 1
                    Dim a = f(i), b = f((i + 1) Mod f.Length)
                    If uses(Mesh.EdgeKey(a, b)) <> 1 Then Continue For
                    ' The cap runs the naked edge the other way round.
                    If nxt.ContainsKey(b) Then Return Nothing
                    nxt(b) = a
                Next
            Next
            If nxt.Count = 0 Then Return Nothing
            Dim caps As New List(Of Integer())
            While nxt.Count > 0
                Dim lp As New List(Of Integer), cur = nxt.Keys.First()
                Do
                    lp.Add(cur)
                    Dim nx As Integer
                    If Not nxt.TryGetValue(cur, nx) Then Return Nothing
                    nxt.Remove(cur)
                    cur = nx
                Loop Until cur = lp(0)
                Dim p = lp.Select(Function(i) Verts(i)).ToArray()
                Dim n = Newell(p)
                If lp.Count < 3 OrElse Not n.Unitize() Then Return Nothing
                If p.Any(Function(q) Math.Abs(n * (q - p(0))) > tolerance) Then Return Nothing
                caps.Add(lp.ToArray())
            End While
            Return New Brep(Verts, Loops.Concat(caps))
        End Function

        Friend Function SignedVolume() As Double
            Dim s = 0.0
            For fi = 0 To Loops.Count - 1
                Dim p = FacePoints(fi)
                For i = 1 To p.Length - 2
                    s += (p(0) - Point3d.Origin) * Vector3d.CrossProduct(p(i) - Point3d.Origin, p(i + 1) - Point3d.Origin)
                Next
            Next
            Return s / 6
        End Function

        Public Function GetVolume() As Double
            Return Math.Abs(SignedVolume())
        End Function

        ''' <summary>
        ''' By the winding number of the faces around the point; points within tolerance of a face count
        ''' as inside unless strictlyIn. False for a brep that is not solid.
        ''' </summary>
        Public Function IsPointInside(point As Point3d, tolerance As Double, strictlyIn As Boolean) As Boolean
            If Not IsSolid Then Return False
            Dim w = 0.0
            For fi = 0 To Loops.Count - 1
                If OnFace(fi, point, tolerance) Then Return Not strictlyIn
                Dim p = FacePoints(fi).Select(Function(q) q - point).ToArray()
                For i = 1 To p.Length - 2
                    Dim a = p(0), b = p(i), c = p(i + 1), la = a.Length, lb = b.Length, lc = c.Length
                    w += 2 * Math.Atan2(a * Vector3d.CrossProduct(b, c), la * lb * lc + (a * b) * lc + (a * c) * lb + (b * c) * la)
                Next
            Next
            Return Math.Abs(w) > 2 * Math.PI
        End Function

        ''' <summary>True when q lies within tol of face fi.</summary>
        Friend Function OnFace(fi As Integer, q As Point3d, tol As Double) As Boolean
            Dim p = FacePoints(fi), n = Newell(p)
            If Not n.Unitize() Then Return False
            Dim h = n * (q - p(0))
            If Math.Abs(h) > tol Then Return False
            Dim qq = q - n * h, w = 0.0
            For i = 0 To p.Length - 1
                Dim a = p(i), e = p((i + 1) Mod p.Length) - a
                Dim t = Math.Max(0, Math.Min(1, ((q - a) * e) / Math.Max(e * e, Double.Epsilon)))
                If (a + e * t).DistanceTo(q) <= tol Then Return True
                w += Math.Atan2(n * Vector3d.CrossProduct(a - qq, a + e - qq), (a - qq) * (a + e - qq))
            Next
            Return Math.Abs(w) > Math.PI
        End Function

        ''' <summary>Area normal of a polygon (twice its area long).</summary>
        Friend Shared Function Newell(p As IList(Of Point3d)) As Vector3d
            Dim n As New Vector3d(0, 0, 0)
            For i = 0 To p.Count - 1
                n += Vector3d.CrossProduct(p(i) - Point3d.Origin, p((i + 1) Mod p.Count) - Point3d.Origin)
            Next
            Return n
        End Function

        Public Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return If(Verts.Count = 0, BoundingBox.Empty, New BoundingBox(Verts))
        End Function

        Public Function DuplicateBrep() As Brep
            Return New Brep(Verts, Loops)
        End Function
    End Class

End Namespace
