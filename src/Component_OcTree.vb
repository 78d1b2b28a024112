' Builds an oc-tree over the input points and outputs one box per leaf plus the points each leaf
' holds. The points are first mapped against world XY into a Node3List, and CreateTree turns that
' list into the tree using the Square and Group inputs. Two leaf-action objects then walk the same
' tree through PerformAction. LeafAction_Box fills the box output and LeafAction_Points fills the
' point output, each appending to a DataTree handed to it in its constructor. The node list is
' shared with the points action so it can resolve the node indices stored in each leaf.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry

Imports Rhino.Geometry

Public Class Component_OcTree
    Inherits GH_Component

    Public Sub New()
        MyBase.New("OcTree", "OcT", "A three-dimensional oc-tree structure", "Mesh", "Triangulation")
    End Sub

#Region " Input and output "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

        pManager.AddPointParameter("Points", "P", "Input points", GH_ParamAccess.list)
        pManager.AddBooleanParameter("Square", "S", "Square leafs", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Group", "G", "Permitted content per leaf", GH_ParamAccess.item, 5)

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

        pManager.AddBoxParameter("Boxes", "B", "Oc-tree leave boxes", GH_ParamAccess.tree)
        pManager.AddPointParameter("Points", "P", "Points per box", GH_ParamAccess.tree)

    End Sub

#End Region

#Region " Main code body "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        '__________________________________________________ Input
        Dim point_list As New List(Of GH_Point)
        ' Every input is read before any work is done; a failed read of any one ends the solve
        ' with no output set.
        If Not DA.GetDataList(0, point_list) Then Return

        Dim square As Boolean
        If Not DA.GetData(1, square) Then Return

        Dim group As Integer
        If Not DA.GetData(2, group) Then Return

        '__________________________________________________ Control
        If DA.Util_CountNonNullRefs(point_list) < 1 Then
            ' Null entries in the list don't count, so a list holding only nulls also ends here.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for quadtree. You need at least 1.")
            Return
        End If

        '__________________________________________________ Mapping
        Dim map = Transform.Unset
        Dim imap As Transform = Transform.Unset
        Dim nodes As Node3List = Nothing
        ' MapPointsToPlane fills map, imap and nodes through its arguments; on failure the reason
        ' is read from TwoDUtil.LastError and shown as an error.
        Dim ok As Boolean = TwoDUtil.MapPointsToPlane(point_list, Plane.WorldXY, map, imap, nodes)
        If ok = False Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' The Square and Group inputs go straight to CreateTree along with 0.0; a Nothing result
        ' ends the solve silently, leaving both outputs unset.
        Dim oct_tree As Node3Tree = nodes.CreateTree(0.0, square, group)
        If oct_tree Is Nothing Then Return

        '__________________________________________________ Boxes
        Dim boxes As New DataTree(Of GH_Box)
        ' The action writes into the DataTree passed in, and that same tree is then handed to DA
        ' as the output.
        Dim leaf_action As New LeafAction_Box(boxes)
        oct_tree.PerformAction(leaf_action, False)

        DA.SetDataTree(0, boxes)

        '__________________________________________________ Points
        Dim points As New DataTree(Of GH_Point)
        ' The node list that built the tree is passed in because leaves hold only integer indices
        ' into it.
        Dim point_action As New LeafAction_Points(nodes, points)
        oct_tree.PerformAction(point_action, False)

        DA.SetDataTree(1, points)

    End Sub

#End Region

#Region " Leaf action classes "

    ''' <summary>
    ''' Turns each visited leaf into a world-aligned Box spanning the leaf's min and max extents in
    ''' x, y and z.
    ''' </summary>
    Class LeafAction_Box : Implements Node3Leaf.ILeafAction

        ''' <summary>
        ''' Output tree supplied by SolveInstance; each visited leaf adds one box to it.
        ''' </summary>
        Dim boxes As DataTree(Of GH_Box)

        Public Sub New(ByVal box_list As DataTree(Of GH_Box))
            boxes = box_list
        End Sub
        Public Function LeafAction(ByVal Leaf As Node3Leaf) As Node3Leaf.VorLeafRecursionResult Implements Node3Leaf.ILeafAction.LeafAction

            ' The box is placed on a world-aligned plane through the leaf midpoint, so its
            ' intervals below are symmetric half-extents rather than absolute bounds.
            Dim x_centre As Double = Leaf.x_mid
            Dim y_centre As Double = Leaf.y_mid
            Dim z_centre As Double = Leaf.z_mid
            Dim centre_point As New Point3d(x_centre, y_centre, z_centre)

            '__________________________________________________ Lookup centerpoint

            Dim x_coordinate As Vector3d = Vector3d.XAxis
            Dim y_coordinate As Vector3d = Vector3d.YAxis
            Dim box_plane As New Plane(centre_point, x_coordinate, y_coordinate)

            '__________________________________________________ Lookup radii
            Dim radius_x As Double = 0.5 * (Leaf.x_max - Leaf.x_min)
            ' Each radius is half the extent, so y_min 2 and y_max 6 give 2, and the interval -2
            ' to 2 spans 4 units about the plane origin.
            Dim radius_y As Double = 0.5 * (Leaf.y_max - Leaf.y_min)
            Dim radius_z As Double = 0.5 * (Leaf.z_max - Leaf.z_min)

            '__________________________________________________ Extract Box
            Dim quad_box As New Box(box_plane, New Interval(-radius_x, radius_x), _
                                    New Interval(-radius_y, radius_y), _
                                    New Interval(-radius_z, radius_z))

            ' No path is given here, unlike the points action, so this code does not split boxes
            ' into per-leaf branches.
            boxes.Add(New GH_Box(quad_box))

            ' Continue is returned for every leaf, so this action never stops the walk early.
            Return Node3Leaf.VorLeafRecursionResult.Continue

        End Function

    End Class
    ''' <summary>
    ''' Collects the points of each leaf that has a node list into its own branch, numbered in visit
    ''' order.
    ''' </summary>
    Class LeafAction_Points : Implements Node3Leaf.ILeafAction

        Dim points As DataTree(Of GH_Point)
        Dim nodes As Node3List
        ''' <summary>
        ''' Seeded at {-1} so the first leaf with nodes is written to {0}, the next to {1}, and so
        ''' on.
        ''' </summary>
        Dim m_path As GH_Path = New GH_Path(-1)

        Public Sub New(ByVal nodelist As Node3List, ByVal point_list As DataTree(Of GH_Point))
            nodes = nodelist
            points = point_list
        End Sub
        Public Function LeafAction(ByVal Leaf As Node3Leaf) As Node3Leaf.VorLeafRecursionResult Implements Node3Leaf.ILeafAction.LeafAction

            '__________________________________________________ Add points to datatree
            If Leaf.Nodes Is Nothing = False Then

                ' Leaves whose Nodes is Nothing get no branch and don't advance the counter, so
                ' branch numbers count only leaves that hold a node list.
                m_path = New GH_Path(m_path.Dimension(0) + 1)

                For Each id As Integer In Leaf.Nodes

                    ' Each id indexes into the shared node list, and the stored x, y and z are
                    ' output as they are, with no transform applied.
                    Dim node As Node3 = nodes.Node(id)
                    Dim point As New Point3d(node.x, node.y, node.z)

                    points.Add(New GH_Point(point), m_path)

                Next
            End If

            Return Node3Leaf.VorLeafRecursionResult.Continue

        End Function

    End Class

#End Region

#Region " Component Properties "

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{A59A68AD-FDD6-41dd-88F0-D7A6FB8D2E16}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.OcTree_24x24
        End Get
    End Property

#End Region

End Class
