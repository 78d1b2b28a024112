' Grasshopper component that computes the convex hull of a point list in a plane and returns it as
' a closed polyline, plus the indices of the hull points. Points are cleaned, mapped to 2D nodes
' by TwoDUtil and solved by ConvexHull.Solver; the node indices it returns are turned back into
' input indices, which pick the 3D points for the polyline. One polyline serves both curve
' outputs, first as built, then projected onto the base plane.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Public Class Component_ConvexHull
    Inherits GH_Component
    Public Sub New()
        MyBase.New("Convex Hull", "Hull", "Compute the planar, convex hull for a collection of points", "Mesh", "Triangulation")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points for convex hull solution", GH_ParamAccess.list)
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", GH_ParamAccess.item, Plane.WorldXY)
        pManager.Param(1).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddCurveParameter("Hull", "H", "Convex hull in base plane space", GH_ParamAccess.item)
        pManager.AddCurveParameter("Hull(z)", "Hz", "Convex hull in world space", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Indices", "I", "Indices of points on convex hull", GH_ParamAccess.list)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        '1/ Data
        Dim pts As New List(Of GH_Point)
        If Not DA.GetDataList(Of GH_Point)(0, pts) Then Return
        ' Nulls go first, so the count and all later indices, including the Indices output, refer
        ' to the cleaned list; two points suffice here.
        If DA.Util_CountNullRefs(pts) > 0 Then pts = DA.Util_RemoveNullRefs(pts)
        If pts.Count < 2 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for convex diagram. You need at least two.")
            Return
        End If
        Dim basePlane As Plane = Plane.Unset
        DA.GetData(1, basePlane)

        '2/ Planarize
        Dim w2p As Transform = Transform.Unset, p2w As Transform = Transform.Unset
        Dim nodes As Node2List = Nothing
        If Not TwoDUtil.MapPointsToPlane(pts, basePlane, w2p, p2w, nodes) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        '3/ Convex Hull
        Dim verts As New List(Of Integer)
        If Not ConvexHull.Solver.Compute(nodes, verts) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Convex hull could not be computed")
            Return
        End If
        For i As Integer = 0 To verts.Count - 1
            ' Each node's Tag is used as its point's position in pts, so verts ends up holding
            ' input indices.
            verts(i) = nodes.Node(verts(i)).Tag
        Next i

        '4/ Output
        Dim hull2D As New Polyline()
        With hull2D
            .Capacity = verts.Count
            For i As Integer = 0 To verts.Count - 1
                .Add(pts(verts(i)).Value)
            Next i
            ' Repeating the first vertex closes the loop, so four hull points give five vertices;
            ' a single vertex stays open.
            If .Count > 1 Then .Add(.Item(0))
            ' Segments shorter than a hundredth of the document tolerance are dropped, below
            ' 0.0001 when the tolerance is 0.01.
            .DeleteShortSegments(0.01 * GH_Component.DocumentTolerance())
        End With

        ' Output 1 is set from the polyline through the original points, before the in-place
        ' Transform below changes hull2D.
        DA.SetData(1, hull2D)

        Dim proj As Transform = Transform.PlanarProjection(basePlane)
        hull2D.Transform(proj)

        DA.SetData(0, hull2D)
        DA.SetDataList(2, verts)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{9D0C5284-EA24-4f9f-A183-EF57FC48B5B8}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.ConvexHull_24x24
        End Get
    End Property
End Class
