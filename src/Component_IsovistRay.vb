' Casts a single ray from the start of an input line, along its direction and radius long, and
' shortens it at the obstacles it meets among any mix of geometry. The enum LineObstacleResult and
' the test LineObstacleIntersect belong to this partial class and are also called by
' Component_Isovist, so changing their outcomes changes both components. SolveInstance reads and
' validates the inputs, shortens the ray obstacle by obstacle, and outputs its end point, its
' length and the index of the last obstacle hit.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Partial Public Class Component_IsovistRay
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
            Return Grasshopper.Kernel.GH_Exposure.tertiary Or Grasshopper.Kernel.GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{93D0DCBC-6207-4745-AAF7-FE57A880F959}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddLineParameter("Sample", "S", "Sampling ray", GH_ParamAccess.item)
        pManager.AddNumberParameter("Radius", "R", "Sample radius", GH_ParamAccess.item, 100)
        pManager.AddGeometryParameter("Obstacles", "O", "Obstacle outlines (curves, planes, meshes and breps are allowed)", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Point", "P", "Intersection point of the sample ray with the obstacles", GH_ParamAccess.item)
        pManager.AddNumberParameter("Distance", "D", "Distance from ray start to intersection point", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Index", "I", "Obstacle index for hit, or -1 if no obstacle was hit", GH_ParamAccess.item)
    End Sub

#Region "Function for Calculations"

    ''' <summary>
    ''' Outcomes of one ray-obstacle test. Both solvers skip NullObstacle and NoResult, report
    ''' UnhandledType as an error and null that obstacle, and shorten the ray only on Intersection.
    ''' Any value added here falls into their Case Else and is skipped.
    ''' </summary>
    Public Enum LineObstacleResult
        NullObstacle
        UnhandledType
        Intersection
        NoResult
    End Enum

#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Declare input variables
        Dim ln As Line = Line.Unset
        Dim radius As Double = 0
        Dim obstacles As New List(Of IGH_GeometricGoo)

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

        'Extend line to requested length
        ln = New Line(ln.From, ln.From + radius * ln.UnitTangent)

        'Compute every intersection, only keeping the closest
        Dim hitIndex As Integer = -1
        ' Each test runs against the ray as already shortened by earlier hits, so hitIndex holds
        ' the last obstacle that reported an Intersection, or -1 if none did.
        For i As Integer = 0 To obstacles.Count - 1
            'Get obstacle
            Dim obstacle = obstacles(i)

            'Compute intersection
            Dim pt As Point3d = ln.To
            Select Case LineObstacleIntersect(ln, obstacle, pt)
                Case LineObstacleResult.NullObstacle, LineObstacleResult.NoResult
                    Continue For
                Case LineObstacleResult.UnhandledType
                    ' Nulled so the list no longer holds the unknown geometry; the error names the
                    ' obstacle's index in the input list.
                    obstacles(i) = Nothing
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Obstacle at index {0} is of an unknown type.", i))
                    Continue For
                Case LineObstacleResult.Intersection
                    'Valid result
                Case Else
                    Continue For
            End Select

            'Reduce ray length
            ln.To = pt
            hitIndex = i
        Next

        'Assign output data
        DA.SetData(0, ln.To)
        ' The ray still starts at the input start, so its length is the distance to the end point.
        ' This equals radius when nothing was hit.
        DA.SetData(1, ln.Length)
        DA.SetData(2, hitIndex)
    End Sub

End Class
