' Casts count rays from the origin of a plane, spread evenly around a full turn in that plane and
' each radius long, and shortens each ray at the obstacles it meets. Obstacles may be any
' geometry. Each ray-obstacle test and its outcome come from LineObstacleIntersect and
' LineObstacleResult of Component_IsovistRay. SolveInstance reads and validates the inputs, then
' emits three parallel lists with one entry per ray: the end point, the distance from the origin,
' and the index of the obstacle that set the end.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class Component_Isovist
    Inherits GH_Component

    Public Sub New()
        MyBase.New("IsoVist", "IVist", "Compute an isovist sampling at a location", "Intersect", "Mathematical")
    End Sub

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Isovist_24x24
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            Return Grasshopper.Kernel.GH_Exposure.tertiary Or Grasshopper.Kernel.GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            ' Fixed identity of this component type. Saved definitions refer to it, so it must not
            ' change, and it differs from the obsolete variant's GUID.
            Return New Guid("{CAB92254-1C79-4e5a-9972-0A4412B35C88}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddPlaneParameter("Plane", "P", "Sampling plane and origin", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Count", "N", "Sample count", GH_ParamAccess.item, 10)
        pManager.AddNumberParameter("Radius", "R", "Sample radius", GH_ParamAccess.item, 100)
        ' Takes geometry rather than curves, so any type the shared intersection test handles can
        ' be passed; unknown types are reported by index at solve time.
        pManager.AddGeometryParameter("Obstacles", "O", "Obstacle outlines", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Points", "P", "Intersection points of the sample rays with the obstacles", GH_ParamAccess.list)
        pManager.AddNumberParameter("Distance", "D", "List of intersection distances", GH_ParamAccess.list)
        pManager.AddIntegerParameter("Index", "I", "List of obstacle indices for each hit, or -1 if no obstacle was hit", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Declare input variables
        Dim plane As Plane = Plane.Unset
        Dim count As Integer = 0
        Dim radius As Double = 0
        Dim obstacles As New List(Of IGH_GeometricGoo)

        'Attempt to read input data
        If Not DA.GetData(0, plane) Then Exit Sub
        If Not DA.GetData(1, count) Then Exit Sub
        If Not DA.GetData(2, radius) Then Exit Sub
        If Not DA.GetDataList(3, obstacles) Then Exit Sub

        'Validate input values
        If Not plane.IsValid Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sampling plane is invalid")
            Exit Sub
        End If
        If count <= 0 Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sample count must be one or higher")
            Exit Sub
        End If
        If radius <= 0 Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sample radius must be larger than zero")
            Exit Sub
        End If

        'Code
        Dim outPts As New List(Of Point3d)
        Dim outDist As New List(Of Double)
        Dim outIndices As New List(Of Integer)
        ' Visual Basic's / on two integers yields a Double, so i / count is a true fraction. For
        ' count = 4 and i = 1 the angle is π/2, which gives u ≈ 0 and v = radius: a ray along the
        ' plane's Y axis. The loop stops at count - 1, so the last ray does not repeat the first
        ' at 2π.
        For i As Integer = 0 To count - 1
            Dim angle As Double = 2 * Math.PI * (i / count)
            Dim u As Double = radius * Math.Cos(angle)
            Dim v As Double = radius * Math.Sin(angle)
            Dim pt As Point3d = plane.PointAt(u, v)
            Dim ln As New Line(plane.Origin, pt)

            'Compute every intersection, only keeping the closest
            Dim hitIndex As Integer = -1
            ' Each obstacle is tested against the ray as it stands, already shortened by earlier
            ' hits. hitIndex therefore ends as the last obstacle that reported an Intersection,
            ' and stays -1 when none did.
            For j As Integer = 0 To obstacles.Count - 1
                'Get obstacle
                Dim obstacle As IGH_GeometricGoo = obstacles(j)

                'Compute intersection
                Dim hitPt As Point3d = ln.To
                Select Case Component_IsovistRay.LineObstacleIntersect(ln, obstacle, hitPt)
                    Case Component_IsovistRay.LineObstacleResult.NullObstacle, Component_IsovistRay.LineObstacleResult.NoResult
                        Continue For
                    Case Component_IsovistRay.LineObstacleResult.UnhandledType
                        ' Nulling the entry means later rays in this solve pass Nothing for that
                        ' obstacle instead of the unknown geometry.
                        obstacles(j) = Nothing
                        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Obstacle at index {0} is of an unknown type.", j))
                        Continue For
                    Case Component_IsovistRay.LineObstacleResult.Intersection
                        'Valid result
                    Case Else
                        Continue For
                End Select

                'Reduce ray length
                ln.To = hitPt
                hitIndex = j
            Next

            outPts.Add(ln.To)
            ' Measured from the plane origin, so a ray with no hit reports exactly radius.
            outDist.Add(plane.Origin.DistanceTo(ln.To))
            ' Stays -1 when no obstacle shortened this ray, keeping all three lists the same
            ' length as count.
            outIndices.Add(hitIndex)
        Next

        'Assign output data
        DA.SetDataList(0, outPts)
        DA.SetDataList(1, outDist)
        DA.SetDataList(2, outIndices)
    End Sub

End Class
