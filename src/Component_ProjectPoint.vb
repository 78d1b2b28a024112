' Finds where a ray cast from a point along a direction first meets any item in a list of
' geometry, as a Grasshopper component. SolveInstance checks the inputs and builds a bounding box
' around all non-null items to size a finite segment. It passes that segment to
' Component_IsovistRay.LineObstacleIntersect for each item and keeps the hit nearest the start
' point. The output is that point with the item's list index, or no point and -1 when nothing is
' hit.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class Component_ProjectPoint
    Inherits GH_Component
    Public Sub New()
        MyBase.New("Project Point", "Project", _
                   "Project a point onto a collection of shapes", _
                   "Vector", "Point")
    End Sub
    Protected Overrides ReadOnly Property Icon() As Bitmap
        Get
            Return My.Resources.ProjectPoint_24x24
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The flags are combined, so the component sits in the tertiary group and is also
            ' marked obscure.
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{5184B8CB-B71E-4def-A590-CD2C9BC58906}")
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Point", "P", "Point to project", GH_ParamAccess.item)
        ' Defaults to pointing straight down when no direction is supplied.
        pManager.AddVectorParameter("Direction", "D", "Projection direction", GH_ParamAccess.item, -Vector3d.ZAxis)
        pManager.AddGeometryParameter("Geometry", "G", "Geometry to project onto", GH_ParamAccess.list)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Point", "P", "Projected point", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Index", "I", "Index of object that was projected onto", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim p As Point3d = Point3d.Unset
        Dim v As Vector3d = Vector3d.Unset
        Dim l As New List(Of IGH_GeometricGoo)
        If Not DA.GetData(0, p) Then Exit Sub
        If Not DA.GetData(1, v) Then Exit Sub
        If Not DA.GetDataList(2, l) Then Exit Sub
        ' An unset or invalid point or vector ends the solve with no output and no message.
        If Not p.IsValid Then Exit Sub
        If Not v.IsValid Then Exit Sub
        If v.IsZero Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Projection direction vector must not be zero-length")
            Exit Sub
        End If
        ' Counts the non-null items and unions their boxes; null entries are skipped here and in
        ' the hit loop below.
        Dim c As Integer = 0
        Dim b As BoundingBox = BoundingBox.Empty
        For Each g As IGH_GeometricGoo In l
            If g Is Nothing Then
                Continue For
            End If
            c += 1
            b.Union(g.Boundingbox)
        Next
        If c = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply at least some geometry")
        End If
        ' Unitize, then scale so the segment reaches 10% past the box corner farthest from p; with
        ' p at the origin and that corner 10 units away, the segment is 11 units long and crosses
        ' every item in that direction.
        v.Unitize()
        Dim f As Point3d = b.FurthestPoint(p)
        v *= 1.1 * p.DistanceTo(f)
        Dim ln As New Line(p, v)
        Dim idx As Integer = -1
        Dim d As Double = Double.MaxValue
        Dim pt As Point3d = p
        Dim warn As New List(Of String)
        ' i indexes the input list with nulls included, so the Index output matches the input
        ' position.
        For i As Integer = 0 To l.Count - 1
            If l(i) Is Nothing Then Continue For
            Dim res As Point3d = Point3d.Unset
            Select Case Component_IsovistRay.LineObstacleIntersect(ln, l(i), res)
                Case Component_IsovistRay.LineObstacleResult.Intersection
                    Dim d1 As Double = p.DistanceTo(res)
                    ' Strict less-than keeps the earlier item when two hits are equally near.
                    If d1 < d Then
                        idx = i
                        pt = res
                        d = d1
                    End If
                Case Component_IsovistRay.LineObstacleResult.UnhandledType
                    Dim s As String = String.Format("Geometry of type {0} is not supported", l(i).TypeName)
                    ' Each unsupported type name is reported only once, after the loop.
                    If Not warn.Contains(s) Then
                        warn.Add(s)
                    End If
                Case Else
                    Continue For
            End Select
        Next
        For Each w As String In warn
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, w)
        Next
        ' With no hit, the point output is null and Index is -1.
        If idx = -1 Then
            DA.SetData(0, Nothing)
            DA.SetData(1, idx)
            Exit Sub
        End If
        DA.SetData(0, pt)
        DA.SetData(1, idx)
    End Sub
End Class
