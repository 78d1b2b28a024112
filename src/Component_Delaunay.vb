' Grasshopper component that builds a Delaunay mesh from a point list: points are cleaned, mapped
' to 2D nodes by TwoDUtil, triangulated by Delaunay.Solver, and the faces are then applied to the
' original 3D points. A null face list is an error and an empty one only a warning; either way the
' output stays unset.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Public Class Component_Delaunay
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Delaunay Mesh", "Del", "Delaunay triangulation", "Mesh", "Triangulation")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Delaunay_24x24
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{1EB4F6FF-3547-4184-BEAD-1B01E7CFD668}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points for triangulate", GH_ParamAccess.list)
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", GH_ParamAccess.item, Plane.WorldXY)
        pManager.Param(1).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        '1/ Data
        Dim pts As New List(Of GH_Point)
        Dim basePlane As Plane = Plane.Unset
        If Not DA.GetDataList(Of GH_Point)(0, pts) Then Return
        ' The result of GetData is ignored; basePlane stays Plane.Unset if the read fails.
        DA.GetData(1, basePlane)
        ' Nulls are removed before counting, so vertex indices below follow the cleaned list.
        If DA.Util_CountNullRefs(pts) > 0 Then pts = DA.Util_RemoveNullRefs(pts)
        If pts.Count < 3 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for triangulation. You need at least 3.")
            Return
        End If

        '2/ Planarize
        Dim w2p As Transform = Transform.Unset, p2w As Transform = Transform.Unset
        Dim nodes As Node2List = Nothing
        If Not TwoDUtil.MapPointsToPlane(pts, basePlane, w2p, p2w, nodes) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        '3/ Triangulate
        Dim faces As List(Of Delaunay.Face) = Delaunay.Solver.Solve_Faces(nodes, 0.1 * GH_Component.DocumentTolerance())
        If faces Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Triangulation could not be solved")
            Return
        End If
        If faces.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Triangulation resulted in an empty mesh")
            Return
        End If

        '4/ Output
        Dim msh As Mesh = New Mesh()
        For i As Integer = 0 To pts.Count - 1
            ' Every cleaned point becomes a vertex at the same index and at its original 3D
            ' position, including points no face uses.
            msh.Vertices.SetVertex(i, pts(i).Value)
        Next i
        For i As Integer = 0 To faces.Count - 1
            ' Corners A, B and C are used directly as vertex indices, which relies on the solver
            ' numbering nodes in the order of pts.
            msh.Faces.SetFace(i, faces(i).A, faces(i).B, faces(i).C)
        Next i
        ' Normals are computed after all faces are set, since vertex normals derive from the
        ' surrounding faces.
        msh.Normals.ComputeNormals()
        DA.SetData(0, msh)
    End Sub
End Class
