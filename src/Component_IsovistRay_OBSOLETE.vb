' Earlier single-ray variant that accepts only curves as obstacles and reports a Boolean hit flag
' instead of an obstacle index. It is hidden from the toolbar but keeps its own GUID, so
' definitions that already hold it still load and solve. SolveInstance drops null curves and
' extends the input line to radius. It then intersects the line with each curve in turn,
' shortening it at each hit.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

<Obsolete>
Public Class Component_IsovistRay_OBSOLETE
    Inherits GH_Component

    Public Sub New()
        MyBase.New("IsoVist Ray", "IVRay", "Compute a single isovist sample at a location", "Intersect", "Mathematical")
    End Sub
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.IsovistSample_24x24
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            ' Hidden keeps this component off the toolbar while instances already placed continue
            ' to work.
            Return Grasshopper.Kernel.GH_Exposure.hidden
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{769F5B35-1780-4823-B593-118ECC3560E0}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddLineParameter("Sample", "S", "Sampling ray", GH_ParamAccess.item)
        pManager.AddNumberParameter("Radius", "R", "Sample radius", GH_ParamAccess.item, 100)
        pManager.AddCurveParameter("Obstacles", "O", "Obstacle outlines", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Point", "P", "Intersection point of the sample ray with the obstacles", GH_ParamAccess.item)
        pManager.AddNumberParameter("Distance", "D", "Distance from ray start to intersection point", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Hit", "H", "Hit flag indicating whether the ray hit any of the obstacles", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Declare input variables
        Dim ln As Line = Line.Unset
        Dim radius As Double = 0
        Dim obstacles As New List(Of Curve)

        'Attempt to read input data
        If Not DA.GetData(0, ln) Then Exit Sub
        If Not DA.GetData(1, radius) Then Exit Sub
        If Not DA.GetDataList(2, obstacles) Then Exit Sub

        'Validate input values
        If Not ln.IsValid Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sampling ray is invalid")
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
        ' Keeps only the input direction; the ray is rebuilt to be exactly radius long from the
        ' input start.
        ln = New Line(ln.From, ln.From + radius * ln.UnitTangent)
        Dim rayPt As Point3d = ln.To
        Dim rayHit As Boolean = False
        For Each crv As Curve In obstacles
            ' Rebuilt on each pass from the current ln, so every curve is tested against the ray
            ' as already shortened by earlier hits.
            Dim lnc As LineCurve = New LineCurve(ln)
            Dim ccx As CurveIntersections = Intersection.CurveCurve(lnc, crv, tol, 2 * tol)
            If ccx Is Nothing Then Continue For
            If ccx.Count = 0 Then Continue For
            ' Uses only the first intersection event. ParameterA is its parameter on lnc, the
            ' first CurveCurve argument, and gives the new ray end.
            rayPt = lnc.PointAt(ccx(0).ParameterA)
            rayHit = True
            ln.To = rayPt
        Next

        'Assign output data
        DA.SetData(0, rayPt)
        ' Equals radius when no curve was hit, since ln then keeps its extended end.
        DA.SetData(1, ln.Length)
        DA.SetData(2, rayHit)
    End Sub

End Class
