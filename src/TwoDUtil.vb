Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' Maps points into a plane's own frame as nodes for the 2D and 3D solvers. Every form gives one
''' node per input point, in input order, with Tag set to its index; a null point gives a Nothing
''' node at its index.
''' </summary>
Public NotInheritable Class TwoDUtil

    ''' <summary>
    ''' Why the last MapPointsToPlane call returned False.
    ''' </summary>
    Public Shared Property LastError As String = ""

    ''' <summary>
    ''' Node2 holds the point's (u, v) in the plane. An invalid plane means the best-fit plane of
    ''' the points, and plane comes back as that fitted plane. toPlane maps world to plane
    ''' coordinates, toWorld maps them back.
    ''' </summary>
    Public Shared Function MapPointsToPlane(ByVal points As List(Of GH_Point), ByRef plane As Plane, ByRef toPlane As Transform, ByRef toWorld As Transform, ByRef nodes As Node2List) As Boolean
        nodes = ToNode2List(Map(Wrap(points), plane, toPlane, toWorld))
        Return nodes IsNot Nothing
    End Function

    Public Shared Function MapPointsToPlane(ByVal points As List(Of Point3d), ByRef plane As Plane, ByRef toPlane As Transform, ByRef toWorld As Transform, ByRef nodes As Node2List) As Boolean
        Dim list As List(Of Point3d?) = Nothing
        If points IsNot Nothing Then list = points.Select(Function(p) If(p.IsValid, CType(p, Point3d?), Nothing)).ToList()
        nodes = ToNode2List(Map(list, plane, toPlane, toWorld))
        Return nodes IsNot Nothing
    End Function

    ''' <summary>
    ''' Node3 holds the point's coordinates in the plane's frame (world coordinates for WorldXY).
    ''' </summary>
    Public Shared Function MapPointsToPlane(ByVal points As List(Of GH_Point), ByRef plane As Plane, ByRef toPlane As Transform, ByRef toWorld As Transform, ByRef nodes As Node3List) As Boolean
        Dim mapped As List(Of Point3d?) = Map(Wrap(points), plane, toPlane, toWorld)
        nodes = Nothing
        If mapped Is Nothing Then Return False
        nodes = New Node3List()
        For i As Integer = 0 To mapped.Count - 1
            Dim p As Point3d? = mapped(i)
            nodes.Append(If(p.HasValue, New Node3(p.Value.X, p.Value.Y, p.Value.Z) With {.Tag = i}, Nothing))
        Next
        Return True
    End Function

    Private Shared Function Wrap(ByVal points As List(Of GH_Point)) As List(Of Point3d?)
        If points Is Nothing Then Return Nothing
        Return points.Select(Function(p) If(p Is Nothing, Nothing, CType(p.Value, Point3d?))).ToList()
    End Function

    Private Shared Function ToNode2List(ByVal mapped As List(Of Point3d?)) As Node2List
        If mapped Is Nothing Then Return Nothing
        Dim nodes As New Node2List()
        For i As Integer = 0 To mapped.Count - 1
            Dim p As Point3d? = mapped(i)
            nodes.Append(If(p.HasValue, New Node2(p.Value.X, p.Value.Y) With {.Tag = i}, Nothing))
        Next
        Return nodes
    End Function

    ''' <summary>
    ''' The points in the plane's frame (Nothing stays Nothing), or Nothing with LastError set when
    ''' there is no point or no plane can be fitted.
    ''' </summary>
    Private Shared Function Map(ByVal points As List(Of Point3d?), ByRef pl As Plane, ByRef toPlane As Transform, ByRef toWorld As Transform) As List(Of Point3d?)
        Dim valid As New List(Of Point3d)
        If points IsNot Nothing Then valid.AddRange(points.Where(Function(p) p.HasValue).Select(Function(p) p.Value))
        If valid.Count = 0 Then
            LastError = "No points to map to the plane"
            Return Nothing
        End If
        If Not pl.IsValid Then
            If Plane.FitPlaneToPoints(valid, pl) = PlaneFitResult.Failure OrElse Not pl.IsValid Then
                LastError = "No plane could be fitted through the points"
                Return Nothing
            End If
        End If
        toPlane = Transform.ChangeBasis(Plane.WorldXY, pl)
        toWorld = Transform.ChangeBasis(pl, Plane.WorldXY)
        Dim xf As Transform = toPlane
        Return points.Select(Function(p) If(p.HasValue, CType(xf * p.Value, Point3d?), Nothing)).ToList()
    End Function

End Class
