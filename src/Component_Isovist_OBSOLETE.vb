' Earlier multi-ray isovist that takes only curves as obstacles and reports a Boolean hit flag per
' ray instead of an obstacle index. It is hidden from the toolbar but keeps its own GUID, so saved
' definitions that contain it still solve. SolveInstance validates the inputs and drops null
' curves. For each of count rays spread evenly around the plane origin, it intersects the ray with
' every curve in turn, shortening it at each hit, and gathers end points, distances and flags into
' three parallel lists.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

<Obsolete>
Public Class Component_Isovist_OBSOLETE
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
            ' Hidden removes the component from the toolbar while placed instances keep working.
            Return Grasshopper.Kernel.GH_Exposure.hidden
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{C08AC8F7-CF90-4cdb-9862-2BA66B8408EF}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddPlaneParameter("Plane", "P", "Sampling plane and origin", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Count", "N", "Sample count", GH_ParamAccess.item, 10)
        pManager.AddNumberParameter("Radius", "R", "Sample radius", GH_ParamAccess.item, 100)
        pManager.AddCurveParameter("Obstacles", "O", "Obstacle outlines", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Points", "P", "Intersection points of the sample rays with the obstacles", GH_ParamAccess.list)
        pManager.AddNumberParameter("Distance", "D", "List of intersection distances", GH_ParamAccess.list)
        pManager.AddBooleanParameter("Hits", "H", "List of ray|obstacle hit flags", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Declare input variables
        Dim plane As Plane = Plane.Unset
        Dim count As Integer = 0
        Dim radius As Double = 0
        Dim obstacles As New List(Of Curve)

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

        'Clean up obstacle list
        For i As Integer = obstacles.Count - 1 To 0 Step -1
            If obstacles(i) Is Nothing Then obstacles.RemoveAt(i)
        Next

        'Code
        Dim tol As Double = GH_Component.DocumentTolerance()
        Dim outPts As New List(Of Point3d)
        Dim outDist As New List(Of Double)
        Dim outHits As New List(Of Boolean)
        For i As Integer = 0 To count - 1
            ' i / count is floating division in Visual Basic. With count = 8, i = 2 gives an angle
            ' of π/2 and a ray of length radius along the plane's Y axis.
            Dim angle As Double = 2 * Math.PI * (i / count)
            Dim u As Double = radius * Math.Cos(angle)
            Dim v As Double = radius * Math.Sin(angle)
            Dim pt As Point3d = plane.PointAt(u, v)
            Dim ln As New Line(plane.Origin, pt)

            ' Starts at the full-length end, so a ray that meets no curve keeps pt and reports a
            ' distance of radius with a False flag.
            Dim rayPt As Point3d = pt
            Dim rayHit As Boolean = False
            For Each crv As Curve In obstacles
                ' Built anew from ln for each curve, so later curves are tested only against the
                ' part of the ray left before the last hit.
                Dim lnc As LineCurve = New LineCurve(ln)
                Dim ccx As CurveIntersections = Intersection.CurveCurve(lnc, crv, tol, 2 * tol)
                ' A null or empty result leaves both the ray and its flag unchanged for this
                ' curve.
                If ccx Is Nothing Then Continue For
                If ccx.Count = 0 Then Continue For
                ' The first event's parameter on the line curve gives the hit point. That point
                ' becomes both the reported point and the ray's new end.
                rayPt = lnc.PointAt(ccx(0).ParameterA)
                rayHit = True
                ln.To = rayPt
            Next

            outPts.Add(rayPt)
            outDist.Add(plane.Origin.DistanceTo(rayPt))
            outHits.Add(rayHit)
        Next

        'Assign output data
        DA.SetDataList(0, outPts)
        DA.SetDataList(1, outDist)
        DA.SetDataList(2, outHits)

    End Sub

End Class
