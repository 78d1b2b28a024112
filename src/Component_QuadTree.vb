' Builds a two-dimensional quadtree over the input points and outputs each leaf as a closed
' rectangular outline, with each leaf's points in a branch of their own. The points are mapped
' onto the base plane into a Node2List, and CreateTree builds the tree using the Square and Group
' inputs. Two leaf actions then walk the tree through PerformAction. Both actions build the same
' change of basis between the base plane and world XY, so outlines and points are transformed the
' same way out of planar leaf coordinates.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry

Imports Rhino.Geometry

Public Class Component_QuadTree
    Inherits GH_Component

    Public Sub New()
        MyBase.New("QuadTree", "QT", "A two-dimensional quadtree structure", "Mesh", "Triangulation")
    End Sub

#Region " Input and output "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

        pManager.AddPointParameter("Points", "P", "Input points", GH_ParamAccess.list)
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If omitted, the best fit plane is used", GH_ParamAccess.item, Plane.WorldXY)
        pManager.AddBooleanParameter("Square", "S", "Square leafs", GH_ParamAccess.item, False)
        pManager.AddIntegerParameter("Group", "G", "Permitted content per leaf", GH_ParamAccess.item, 5)

        pManager(1).Optional = True

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

        pManager.AddCurveParameter("Quads", "Q", "Quad tree leaves", GH_ParamAccess.tree)
        pManager.AddPointParameter("Points", "P", "Points per quad", GH_ParamAccess.tree)

    End Sub

#End Region

#Region " Main code body "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        '__________________________________________________ Input
        Dim point_list As New List(Of GH_Point)
        ' The GetData result below is not checked; if no value arrives, Plane.Unset goes to the
        ' mapping, which hands the best-fit plane back for both leaf actions.
        Dim base_plane As Plane = Plane.Unset

        ' A missing point list ends the solve, while the plane read below goes unchecked.
        If Not DA.GetDataList(0, point_list) Then Return
        DA.GetData(1, base_plane)

        Dim square As Boolean
        If Not DA.GetData(2, square) Then Return

        Dim group As Integer
        ' Group is handed to CreateTree unchanged, with no range check here.
        If Not DA.GetData(3, group) Then Return

        '__________________________________________________ Control
        If DA.Util_CountNonNullRefs(point_list) < 1 Then
            ' Only non-null entries count toward this minimum of one.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for quadtree. You need at least 1.")
            Return
        End If

        '__________________________________________________ Mapping
        Dim map As Transform = Transform.Unset
        Dim imap As Transform = Transform.Unset
        Dim nodes As Node2List = Nothing
        ' On failure, the reason is taken from TwoDUtil.LastError.
        Dim ok As Boolean = TwoDUtil.MapPointsToPlane(point_list, base_plane, map, imap, nodes)
        If ok = False Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' The first argument is 0.0; a Nothing tree ends the solve with no output set.
        Dim quad_tree As Node2Tree = nodes.CreateTree(0.0, square, group)
        If quad_tree Is Nothing Then Return

        '__________________________________________________ Boxes
        Dim quads As New DataTree(Of GH_Curve)
        ' Each action builds its transform once in its constructor from base_plane, so base_plane
        ' must already hold its final value at this point.
        Dim quad_action As New LeafAction_Outline(quads, base_plane)
        quad_tree.PerformAction(quad_action, False)

        DA.SetDataTree(0, quads)

        '__________________________________________________ Points
        Dim points As New DataTree(Of GH_Point)
        Dim point_action As New LeafAction_Points(nodes, points, base_plane)
        quad_tree.PerformAction(point_action, False)

        DA.SetDataTree(1, points)

    End Sub

#End Region

#Region " Leaf action classes "

    ''' <summary>
    ''' Turns each visited leaf into a closed rectangular PolylineCurve placed in the base plane's
    ''' frame.
    ''' </summary>
    Class LeafAction_Outline : Implements Node2Leaf.ILeafAction

        Dim boxes As DataTree(Of GH_Curve)
        Dim x_form As Transform

        Public Sub New(ByVal box_list As DataTree(Of GH_Curve), ByVal plane As Plane)
            boxes = box_list
            ' Computed once per action and reused for every leaf.
            x_form = Transform.ChangeBasis(plane, Plane.WorldXY)
        End Sub
        Public Function LeafAction(ByVal Leaf As Node2Leaf) As Node2Leaf.VorLeafRecursionResult Implements Node2Leaf.ILeafAction.LeafAction

            ' Five vertices, with the first repeated at the end, close the rectangle. A leaf from
            ' (0,0) to (4,2) gives (0,0), (4,0), (4,2), (0,2), (0,0).
            Dim quad_outline As New Polyline
            quad_outline.Add(Leaf.x_min, Leaf.y_min, 0.0)
            quad_outline.Add(Leaf.x_max, Leaf.y_min, 0.0)
            quad_outline.Add(Leaf.x_max, Leaf.y_max, 0.0)
            quad_outline.Add(Leaf.x_min, Leaf.y_max, 0.0)
            quad_outline.Add(Leaf.x_min, Leaf.y_min, 0.0)

            Dim quad_curve As New PolylineCurve(quad_outline)
            ' The outline is built flat at z = 0 in leaf coordinates and only then moved by
            ' x_form.
            quad_curve.Transform(x_form)

            Dim gh_curve As New GH_Curve(quad_curve)
            ' No path is given, so this action does not branch per leaf.
            boxes.Add(gh_curve)

            Return Node2Leaf.VorLeafRecursionResult.Continue

        End Function

    End Class
    ''' <summary>
    ''' Gathers the points of every leaf that has a node list into its own numbered branch,
    ''' transformed by the same change of basis as the outlines.
    ''' </summary>
    Class LeafAction_Points : Implements Node2Leaf.ILeafAction

        Dim points As DataTree(Of GH_Point)
        Dim nodes As Node2List
        Dim x_form As Transform
        ''' <summary>
        ''' The seed {-1} makes the first leaf with nodes land in {0}.
        ''' </summary>
        Dim m_path As GH_Path = New GH_Path(-1)

        Public Sub New(ByVal nodelist As Node2List, ByVal point_list As DataTree(Of GH_Point), ByVal plane As Plane)
            nodes = nodelist
            points = point_list
            x_form = Transform.ChangeBasis(plane, Plane.WorldXY)
        End Sub
        Public Function LeafAction(ByVal Leaf As Node2Leaf) As Node2Leaf.VorLeafRecursionResult Implements Node2Leaf.ILeafAction.LeafAction

            '__________________________________________________ Add points to datatree
            If Leaf.Nodes Is Nothing = False Then

                ' Only leaves with a non-null node list advance the counter, so leaves without one
                ' leave no gap in the numbering.
                m_path = New GH_Path(m_path.Dimension(0) + 1)

                For Each id As Integer In Leaf.Nodes

                    Dim node As Node2 = nodes.Node(id)
                    ' Nodes hold only x and y, so z is set to 0 before the same transform as the
                    ' outlines is applied.
                    Dim point As New Point3d(node.x, node.y, 0.0)
                    point.Transform(x_form)

                    points.Add(New GH_Point(point), m_path)

                Next
            End If

            ' Continue is returned for every leaf, which keeps the walk going to its end.
            Return Node2Leaf.VorLeafRecursionResult.Continue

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
            Return New Guid("{8102032B-9699-4949-AB12-3017A31D1062}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.QuadTree_24x24
        End Get
    End Property

#End Region

End Class
