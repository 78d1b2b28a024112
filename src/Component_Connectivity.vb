' Grasshopper component that finds which input points are neighbours in a planar Delaunay
' triangulation and outputs both their indices and the lines joining them. SolveInstance runs in
' fixed steps: gather and clean the points, map them to 2D nodes through TwoDUtil, solve
' connectivity, then read the same connectivity object twice, once to fill the index tree and once
' for the edge list. A failed step reports an error and returns before any output is set.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Geometry.Delaunay
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.Geometry
Public Class Component_Connectivity
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Delaunay Edges", "Con", "Delaunay connectivity", "Mesh", "Triangulation")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The obscure flag is OR'd onto primary, unlike the other triangulation components
            ' here, which return primary alone.
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Connectivity_24x24
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{DB2A4D25-23FA-4887-8983-EE5293CC82C0}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points for triangulate", GH_ParamAccess.list)
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", GH_ParamAccess.item, Plane.WorldXY)
        pManager.Param(1).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddIntegerParameter("Connectivity", "C", "Topological Connectivity diagram", GH_ParamAccess.tree)
        pManager.AddLineParameter("Edges", "E", "Edges of the connectivity diagram", GH_ParamAccess.list)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        '1/ Data
        Dim basePlane As Plane = Plane.Unset
        Dim pts As New List(Of GH_Point)
        If Not DA.GetDataList(Of GH_Point)(0, pts) Then Return
        ' The result of GetData is ignored; if the read fails, basePlane keeps Plane.Unset and is
        ' passed on unchanged.
        DA.GetData(1, basePlane)
        ' Nulls are stripped before the count check, so every later index refers to this cleaned
        ' list; five inputs with two nulls leave three points, numbered 0 to 2.
        If DA.Util_CountNullRefs(pts) > 0 Then pts = DA.Util_RemoveNullRefs(pts)
        If pts.Count < 3 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for triangulation. You need at least 3.")
            Return
        End If

        '2/ Planarize
        Dim w2p, p2w As New Transform()
        Dim nodes As Node2List = Nothing
        ' MapPointsToPlane fills nodes by reference; on failure its LastError text becomes the
        ' runtime message.
        If Not TwoDUtil.MapPointsToPlane(pts, basePlane, w2p, p2w, nodes) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        '3/ Connectivity
        Dim connect As Connectivity = Solver.Solve_Connectivity(nodes, 0.001, False)
        If connect Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Connectivity could not be solved")
            Return
        End If

        Dim viv As DataTree(Of GH_Integer) = New DataTree(Of GH_Integer)()
        ' Branches hang under the target path of output 0 with the point index appended; with
        ' target {0}, the neighbours of point 3 go to {0;3}.
        Dim path0 As Grasshopper.Kernel.Data.GH_Path = DA.ParameterTargetPath(0)
        For i As Integer = 0 To connect.Count - 1
            Dim path1 As Grasshopper.Kernel.Data.GH_Path = path0.AppendElement(i)
            ' EnsurePath creates the branch even for a point with no connections, so branch
            ' numbering stays aligned with point indices.
            viv.EnsurePath(path1)
            Dim connections As List(Of Integer) = connect.GetConnections(i)
            If Not connections Is Nothing Then
                For j As Integer = 0 To connections.Count - 1
                    viv.Add(New GH_Integer(connections.Item(j)), path1)
                Next
            End If
        Next
        DA.SetDataTree(0, viv)

        '4/ Edges
        Dim edgeList As List(Of GH_Line) = New List(Of GH_Line)()
        For i As Integer = 0 To connect.Count - 1
            ' Connectivity index i is used directly as an index into pts, so line endpoints are
            ' the cleaned input points.
            Dim links As List(Of Integer) = connect.GetConnections(i)
            If Not links Is Nothing AndAlso links.Count <> 0 Then
                For j As Integer = 0 To links.Count - 1
                    ' We can visit each connection twice.
                    If i < links.Item(j) Then
                        ' Keeping only pairs where i is lower emits each undirected edge once: a
                        ' 2-5 link listed under both 2 and 5 yields one line, from the visit at 2.
                        edgeList.Add(New GH_Line(New Line(pts.Item(i).Value, pts.Item(links.Item(j)).Value)))
                    End If
                Next
            End If
        Next
        DA.SetDataList(1, edgeList)
    End Sub
End Class
