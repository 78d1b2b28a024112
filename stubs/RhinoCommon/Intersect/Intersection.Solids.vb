' Stand-in for the host kernel's Rhino.Geometry.Intersect.Intersection, its mesh and brep part, written from its callers.
Namespace Rhino.Geometry.Intersect

    Partial Public NotInheritable Class Intersection

        ''' <summary>
        ''' Every crossing of the segment with a mesh face (quads as two triangles), one per face, sorted
        ''' along the line from line.From; faceIds gives each point's face.
        ''' </summary>
        Public Shared Function MeshLine(mesh As Mesh, line As Line, ByRef faceIds As Integer()) As Point3d()
            Dim p = mesh.Vertices.ToPoint3dArray()
            Dim d = line.To - line.From
            Dim hits As New List(Of Tuple(Of Double, Integer))
            For fi = 0 To mesh.Faces.Count - 1
                Dim f = mesh.Faces(fi)
                For Each tri In If(f.IsQuad, {New Integer() {f.A, f.B, f.C}, New Integer() {f.A, f.C, f.D}}, {New Integer() {f.A, f.B, f.C}})
                    Dim a = p(tri(0)), e1 = p(tri(1)) - a, e2 = p(tri(2)) - a
                    Dim pv = Vector3d.CrossProduct(d, e2), det = e1 * pv
                    If Math.Abs(det) <= 1.0E-300 Then Continue For
                    Dim tv = line.From - a, qv = Vector3d.CrossProduct(tv, e1)
                    Dim u = tv * pv / det, v = d * qv / det, t = e2 * qv / det
                    Const eps = 0.000000000001
                    If u >= -eps AndAlso v >= -eps AndAlso u + v <= 1 + eps AndAlso t >= -eps AndAlso t <= 1 + eps Then
                        hits.Add(Tuple.Create(t, fi))
                        Exit For
                    End If
                Next
            Next
            hits.Sort()
            faceIds = hits.Select(Function(h) h.Item2).ToArray()
            Return hits.Select(Function(h) line.PointAt(h.Item1)).ToArray()
        End Function

        ''' <summary>
        ''' The points where a LineCurve's segment crosses the brep's faces, sorted from its start, with
        ''' points closer than tolerance merged. Segments lying in a face plane give no overlap curves.
        ''' </summary>
        Public Shared Function CurveBrep(curve As Curve, brep As Brep, tolerance As Double, ByRef overlapCurves As Curve(), ByRef intersectionPoints As Point3d()) As Boolean
            overlapCurves = New Curve() {}
            intersectionPoints = New Point3d() {}
            Dim lc = TryCast(curve, LineCurve)
            If lc Is Nothing OrElse brep Is Nothing Then Return False
            Dim ln = lc.Line, d = ln.To - ln.From
            Dim ts As New List(Of Double)
            For fi = 0 To brep.Loops.Count - 1
                Dim p = brep.FacePoints(fi), n = Brep.Newell(p)
                Dim den = n * d
                If Math.Abs(den) <= 1.0E-300 Then Continue For
                Dim t = n * (p(0) - ln.From) / den
                Dim slack = tolerance / Math.Max(d.Length, Double.Epsilon)
                If t < -slack OrElse t > 1 + slack Then Continue For
                If brep.OnFace(fi, ln.PointAt(t), tolerance) Then ts.Add(t)
            Next
            ts.Sort()
            Dim pts As New List(Of Point3d)
            For Each t In ts
                Dim q = ln.PointAt(t)
                If pts.Count = 0 OrElse pts(pts.Count - 1).DistanceTo(q) > tolerance Then pts.Add(q)
            Next
            intersectionPoints = pts.ToArray()
            Return True
        End Function

    End Class

End Namespace
