Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Partial Public Class Component_IsovistRay

    ''' <summary>
    ''' Intersects the segment ln with one obstacle (a curve, plane, mesh or brep). On Intersection,
    ''' hit is the crossing on the segment nearest ln.From; otherwise hit is left as it was.
    ''' </summary>
    Public Shared Function LineObstacleIntersect(ByVal ln As Line, ByVal obstacle As IGH_GeometricGoo, ByRef hit As Point3d) As LineObstacleResult
        If obstacle Is Nothing Then Return LineObstacleResult.NullObstacle

        Dim tol As Double = GH_Component.DocumentTolerance()
        Dim hits As New List(Of Point3d)
        Dim geometry As Object = obstacle.ScriptVariable()
        ' A line is a curve too.
        If TypeOf geometry Is Line Then geometry = New LineCurve(DirectCast(geometry, Line))

        If TypeOf geometry Is Curve Then
            Dim ccx As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(New LineCurve(ln), DirectCast(geometry, Curve), tol, 2 * tol)
            If ccx IsNot Nothing Then
                For i As Integer = 0 To ccx.Count - 1
                    hits.Add(ccx(i).PointA)
                Next
            End If
        ElseIf TypeOf geometry Is Plane Then
            Dim t As Double
            ' Only a crossing with 0 <= t <= 1 lies on the segment.
            If Rhino.Geometry.Intersect.Intersection.LinePlane(ln, DirectCast(geometry, Plane), t) AndAlso t >= 0.0 AndAlso t <= 1.0 Then
                hits.Add(ln.PointAt(t))
            End If
        ElseIf TypeOf geometry Is Mesh Then
            Dim faceIds As Integer() = Nothing
            Dim pts As Point3d() = Rhino.Geometry.Intersect.Intersection.MeshLine(DirectCast(geometry, Mesh), ln, faceIds)
            If pts IsNot Nothing Then hits.AddRange(pts)
        ElseIf TypeOf geometry Is Brep Then
            Dim overlaps As Curve() = Nothing
            Dim pts As Point3d() = Nothing
            If Rhino.Geometry.Intersect.Intersection.CurveBrep(New LineCurve(ln), DirectCast(geometry, Brep), tol, overlaps, pts) AndAlso pts IsNot Nothing Then
                hits.AddRange(pts)
            End If
        Else
            Return LineObstacleResult.UnhandledType
        End If

        If hits.Count = 0 Then Return LineObstacleResult.NoResult

        ' Keep the hit closest to the start of the segment.
        hit = hits(0)
        For Each pt As Point3d In hits
            If ln.From.DistanceTo(pt) < ln.From.DistanceTo(hit) Then hit = pt
        Next
        Return LineObstacleResult.Intersection
    End Function

End Class
