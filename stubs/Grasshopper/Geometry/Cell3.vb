' Stand-in for the host's Grasshopper.Kernel.Geometry.Voronoi.Cell3, a 3D Voronoi cell, written from its callers.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.Voronoi

    ''' <summary>
    ''' A convex cell that starts as a box and is cut down by bisector planes. Faces share vertex
    ''' indices, so the brep it gives is closed.
    ''' </summary>
    Public Class Cell3
        Private ReadOnly seed As Point3d
        Private ReadOnly vs As List(Of Point3d)
        Private faces As New List(Of Integer())
        ''' <summary>Per face: True when it lies on the box.</summary>
        Private onBox As New List(Of Boolean)
        Private ReadOnly eps As Double

        Public Sub New(seed As Point3d, box As Box)
            Me.seed = seed
            Dim b = Brep.CreateFromBox(box)
            vs = New List(Of Point3d)(b.Verts)
            faces.AddRange(b.Loops)
            onBox.AddRange(faces.Select(Function(f) True))
            ' Rounding grows with the distance from the origin as well as with the box's size.
            Dim bb = b.GetBoundingBox(True)
            eps = 0.0000000001 * Math.Max(1, bb.Diagonal.Length + 0.001 * Math.Max((bb.Min - Point3d.Origin).Length, (bb.Max - Point3d.Origin).Length))
        End Sub

        ''' <summary>Cuts by the bisector plane between the seed and each point, keeping the seed's side.</summary>
        Public Sub Slice(points As List(Of Point3d))
            For Each p In points
                Dim n = p - seed
                If n.Unitize() Then Cut(n, n * ((seed + p) / 2 - Point3d.Origin))
            Next
        End Sub

        ''' <summary>Keeps the part where n·x &lt;= d; the new face has outward normal n.</summary>
        Private Sub Cut(n As Vector3d, d As Double)
            Dim s = vs.Select(Function(q) n * (q - Point3d.Origin) - d).ToArray()
            Dim used = faces.SelectMany(Function(f) f).Distinct().ToList()
            If used.All(Function(i) s(i) <= eps) Then Return
            If used.All(Function(i) s(i) >= -eps) Then faces.Clear() : onBox.Clear() : Return
            Dim made As New Dictionary(Of Long, Integer)
            Dim nf As New List(Of Integer()), nb As New List(Of Boolean)
            For k = 0 To faces.Count - 1
                Dim f = faces(k), r As New List(Of Integer), inside = False
                For i = 0 To f.Length - 1
                    Dim a = f(i), b = f((i + 1) Mod f.Length)
                    If s(a) <= eps Then r.Add(a)
                    If s(a) < -eps Then inside = True
                    If Math.Min(s(a), s(b)) < -eps AndAlso Math.Max(s(a), s(b)) > eps Then
                        Dim key = Mesh.EdgeKey(a, b), x As Integer
                        If Not made.TryGetValue(key, x) Then
                            x = vs.Count
                            vs.Add(vs(a) + (vs(b) - vs(a)) * (s(a) / (s(a) - s(b))))
                            made(key) = x
                        End If
                        r.Add(x)
                    End If
                Next
                If inside AndAlso r.Count >= 3 Then nf.Add(r.ToArray()) : nb.Add(onBox(k))
            Next
            ' The new face: every remaining vertex on the plane, counter-clockwise about n.
            Dim cap = nf.SelectMany(Function(f) f).Distinct().Where(Function(i) i >= s.Length OrElse Math.Abs(s(i)) <= eps).ToList()
            If cap.Count >= 3 Then
                Dim u = Vector3d.CrossProduct(n, If(Math.Abs(n.X) < 0.9, Vector3d.XAxis, Vector3d.YAxis))
                Dim v = Vector3d.CrossProduct(n, u)
                Dim c = Point3d.Origin
                For Each i In cap
                    c += vs(i)
                Next
                c /= cap.Count
                nf.Add(cap.OrderBy(Function(i) Math.Atan2((vs(i) - c) * v, (vs(i) - c) * u)).ToArray())
                nb.Add(False)
            End If
            faces = nf
            onBox = nb
        End Sub

        ''' <summary>The cell's planar faces as closed polylines; empty when nothing is left.</summary>
        Public ReadOnly Property Facets As List(Of Polyline)
            Get
                Return faces.Select(Function(f) New Polyline(f.Concat({f(0)}).Select(Function(i) vs(i)))).ToList()
            End Get
        End Property

        ''' <summary>How many facets lie on the box.</summary>
        Public ReadOnly Property BoundaryCount As Integer
            Get
                Return onBox.Where(Function(b) b).Count()
            End Get
        End Property

        ''' <summary>A new brep of the cell on each call; Nothing when the cell is empty.</summary>
        Public Function ToBrep() As Brep
            If faces.Count = 0 Then Return Nothing
            Return New Brep(vs, faces)
        End Function
    End Class

End Namespace
