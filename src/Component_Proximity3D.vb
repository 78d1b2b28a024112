' Finds, for each input point, up to Group neighbours in three dimensions inside an optional
' radius band, and outputs the links as lines plus the neighbour indices. The points become a
' Node3List through the mapping call against world XY, and a tree is built from it once. Each
' point is then queried against that tree with its own Node3Proximity object. Both outputs get one
' branch per point, in point order.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry

Imports Rhino.Geometry

Public Class Component_Proximity3D
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Proximity 3D", "Prox", "Search for three-dimensional proximity within a point list", "Mesh", "Triangulation")
    End Sub

#Region " Input and output "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

        pManager.AddPointParameter("Points", "P", "Input points", GH_ParamAccess.list)
        pManager.AddIntegerParameter("Group", "G", "Maximum number of closest points to find", GH_ParamAccess.item, 5)
        pManager.AddNumberParameter("Min Radius", "R-", "Optional minimum search radius.", GH_ParamAccess.item)
        pManager.AddNumberParameter("Max Radius", "R+", "Optional maximum search radius.", GH_ParamAccess.item)

        pManager(2).Optional = True
        pManager(3).Optional = True

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

        pManager.AddLineParameter("Links", "L", "Proximity links", GH_ParamAccess.tree)
        pManager.AddIntegerParameter("Topology", "T", "Proximity topology", GH_ParamAccess.tree)

    End Sub

#End Region

#Region " Main code body "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        '__________________________________________________ Input
        Dim group As Integer
        ' Group is read first; a failed read ends the solve before the points are even fetched.
        If Not DA.GetData(1, group) Then Return

        ' Double.MinValue and Double.MaxValue remain when R- or R+ is left empty, so an unset
        ' bound does not restrict the search.
        Dim min_radius As Double = Double.MinValue
        Dim max_radius As Double = Double.MaxValue

        DA.GetData(2, min_radius)
        DA.GetData(3, max_radius)

        '__________________________________________________ Mapping
        Dim point_list As New List(Of GH_Point)
        If Not DA.GetDataList(0, point_list) Then Return

        Dim map As New Transform
        Dim imap As New Transform
        Dim nodes As Node3List = Nothing
        ' The world XY plane is always passed, since this component has no plane input.
        Dim ok As Boolean = TwoDUtil.MapPointsToPlane(point_list, Plane.WorldXY, map, imap, nodes)
        If ok = False Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' The third argument is fixed at 10 here; Group reaches only the per-point queries.
        Dim node_tree As Node3Tree = nodes.CreateTree(0.0, False, 10)
        If node_tree Is Nothing Then Return

        '__________________________________________________ Proximity
        Dim topology As New DataTree(Of GH_Line)
        Dim indices As New DataTree(Of GH_Integer)
        Dim dpath As GH_Path = DA.ParameterTargetPath(0)

        For id As Integer = 0 To nodes.Count - 1
            ' Each point id is appended to the first output's target path, so {0} becomes {0;7}
            ' for point 7.
            Dim path As GH_Path = dpath.AppendElement(id)
            topology.EnsurePath(path)
            ' Created up front so that points without neighbours still occupy an empty branch.
            indices.EnsurePath(path)

            Dim node As New Node3Proximity(nodes.Node(id), id, group, min_radius, max_radius)
            node_tree.SolveProximity(node)
            ' Zero hits leave both branches empty, and the loop moves on to the next point.
            If node.CurrentCount = 0 Then Continue For

            For Each link_id As Integer In node.IndexList
                ' The line joins the input point to its neighbour, with both ends taken from
                ' point_list by index.
                Dim link_line As New Line(point_list(id).Value, point_list(link_id).Value)
                Dim link_out As New GH_Line(link_line)

                topology.Add(link_out, path)
                indices.Add(New GH_Integer(link_id), path)

            Next
        Next

        DA.SetDataTree(0, topology)
        DA.SetDataTree(1, indices)

    End Sub

#End Region

#Region " Component Properties "


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{E504D619-4467-437a-92FA-C6822D16B066}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Proximity3D_24x24
        End Get
    End Property

#End Region

End Class
