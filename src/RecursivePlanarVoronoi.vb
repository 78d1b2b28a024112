' Splits a planar region into nested Voronoi diagrams, one per generation of points. The first
' generation is solved inside an outer rectangle. Each later generation's points are sorted into
' the previous generation's cells, and each cell is solved as its own container. Both components
' run the same loop in SolveInstance: map world points into plane coordinates, give each point to
' the first parent cell that contains it, solve each parent's local diagram, turn the cells back
' into world curves through AddCells, then make the non-null cells the next parents. The hidden
' variant takes a plane and derives its outer rectangle from the first generation's points, while
' the current one takes an explicit boundary rectangle; each keeps one curve output paired with
' each generation input.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi

Imports Rhino
Imports Rhino.Geometry


''' <summary>
''' Variant that takes a reference plane instead of a boundary; input 0 is the plane, so input i
''' holds generation i and its diagram goes to output i-1.
''' </summary>
<System.Obsolete()>
Public Class Component_RecursivePlanarVoronoi_OBSOLETE
    Inherits GH_Component
    Implements IGH_VarParamComponent

    Public Sub New()
        MyBase.New("Voronoi Groups", "VorGroup", "Compute a custom set of nested voronoi diagrams.", "Mesh", "Triangulation")
    End Sub

#Region " ComponentInfo Overrides "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Hidden exposure keeps this variant off the component tab.
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            ' Differs from the current component's GUID, so the two are registered as separate
            ' component types; saved instances are identified by this value.
            Return New GUID("{AB454A50-DEBF-46d1-9BD1-82648416A802}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.VoronoiRecursive_24x24
        End Get
    End Property

#End Region

#Region " IO "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        ' World XY is the default, so the component can solve without a plane wired in.
        pManager.AddPlaneParameter("Plane", "P", "Plane for diagram", GH_ParamAccess.item, Plane.WorldXY)

        pManager.AddPointParameter("Generation 1", "G1", "Points in generation 1", GH_ParamAccess.list)

        pManager.AddPointParameter("Generation 2", "G2", "Points in generation 2", GH_ParamAccess.list)
        ' Optional only suppresses the missing-input state for G1; SolveInstance still returns
        ' without output when G1 has no data.
        pManager(1).Optional = True
        pManager(2).Optional = True

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.AddCurveParameter("Diagram 1", "D1", "Voronoi diagram for generation 1 points", GH_ParamAccess.list)
        pManager.AddCurveParameter("Diagram 2", "D2", "Voronoi diagram for generation 2 points", GH_ParamAccess.list)
    End Sub

#End Region

#Region " Solve Instance "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        '1) Find super-cell
        '2a) Construct voronoi dataset for fist generation
        '2b) Solve cells
        '2c) Prepare output data
        '2d) Refine cell set for next pass
        '
        '2a) Construct partial sets for next generation
        '2b) Solve voronoi diagram for each partial set

        Dim container As Node2List
        ' Holds the parent outlines in plane coordinates; each generation replaces them with the
        ' contours of the cells it just produced.
        Dim voronoiGroup As List(Of Node2List)

        'Define cell plane
        Dim referencePlane As Plane = Plane.Unset
        If Not DA.GetData(0, referencePlane) Then
            Return
        End If

        'Define root point set
        Dim region_pts As New List(Of GH_Point)
        If Not DA.GetDataList(1, region_pts) Then
            Return
        End If
        ' Nulls are stripped only when present, so the common case skips rebuilding the list.
        If DA.Util_CountNullRefs(region_pts) > 0 Then
            region_pts = DA.Util_RemoveNullRefs(region_pts)
        End If
        If region_pts.Count = 0 Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for Voronoi solution, you need at least 1")
            Return
        End If


        Dim planePts As Node2List = Nothing
        Dim map As New Transform
        Dim unmap As New Transform
        ' Fills planePts and both transforms; unmap is what AddCells later uses to bring cells
        ' back to world space.
        If Not TwoDUtil.MapPointsToPlane(region_pts, referencePlane, map, unmap, planePts) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        Dim XMin As Double, YMin As Double, XMax As Double, Ymax As Double
        ' The super-cell is built from this box, so its extent depends only on generation 1
        ' points, and later points outside it fall in no parent and are dropped.
        If Not planePts.BoundingBox(2.0, False, XMin, XMax, YMin, Ymax) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Boundingbox could not be solved")
            Return
        End If

        container = New Node2List
        ' Corners go lower-left, lower-right, upper-right, upper-left, which traces a closed
        ' counter-clockwise outline in plane coordinates for Region2.
        container.Append(New Node2(XMin, YMin)) 'Lower Left
        container.Append(New Node2(XMax, YMin)) 'Lower right
        container.Append(New Node2(XMax, Ymax)) 'Upper Right
        container.Append(New Node2(XMin, Ymax)) 'Upper Left


        'We set voronoi group equal to dummy set - point in super-cell
        voronoiGroup = New List(Of Node2List)
        ' The box is the single parent for the first pass.
        voronoiGroup.Add(container)

        'Start Solving
        For i As Int32 = 1 To Params.Input.Count - 1
            'Define local cell set
            Dim localCells As New List(Of Cell2)

            'Update planar nodes
            region_pts.Clear()
            ' At i = 1 generation 1 is read again, now as the points to solve. When an input has
            ' no data the pass is skipped, its output stays unset and the current parents carry
            ' over, so with G2 empty the G3 points subdivide the G1 cells.
            If Not DA.GetDataList(i, region_pts) Then
                Continue For
            End If

            'Test that list has no null points
            region_pts = DA.Util_RemoveNullRefs(region_pts)
            'Test that atleast 1 point remains
            If region_pts.Count = 0 Then
                ' A list that held only nulls aborts the whole solve, so no later generation gets
                ' output.
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for voronoi diagram.")
                Return
            End If

            'Gather points
            planePts = Nothing
            ' unmap is overwritten each pass, but always from the same plane, so it stays valid
            ' for every generation.
            If Not TwoDUtil.MapPointsToPlane(region_pts, referencePlane, map, unmap, planePts) Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
                Return
            End If
            'Confirm that a point list has been extracted from the data
            If planePts Is Nothing OrElse planePts.Count = 0 Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for Voronoi diagram")
                Return
            End If

            'Solve each voronoi cell
            Dim partial_container As Region2

            For j = 0 To voronoiGroup.Count - 1
                partial_container = New Region2(voronoiGroup(j))

                Dim localPts As New Node2List
                For k As Int32 = 0 To planePts.Count - 1
                    If planePts(k) Is Nothing Then Continue For
                    ' Nulling a node once it is taken gives each point to at most one parent, the
                    ' first in list order whose region contains it, even on a shared edge; points
                    ' inside no parent are left out of every diagram.
                    If partial_container.Contains(planePts(k)) Then
                        localPts.Append(planePts(k))
                        planePts(k) = Nothing
                    End If
                Next
                'Solve voronoi cell
                '>20 voronoi cells then connectivity methods is actually more effective, although, as always, it depends.
                Dim localVoronoi As List(Of Cell2)
                ' Below 20 local points the brute-force solver is used; at 20 or more a Delaunay
                ' connectivity is built first with a tolerance of one tenth of the document
                ' tolerance. Either way, cells are clipped to the parent outline voronoiGroup(j).
                If localPts.Count < 20 Then
                    localVoronoi = Solver.Solve_BruteForce(localPts, voronoiGroup(j))
                Else
                    Dim connectivity As Delaunay.Connectivity
                    connectivity = Delaunay.Solver.Solve_Connectivity(localPts, 0.1 * GH_Component.DocumentTolerance, True)
                    localVoronoi = Voronoi.Solver.Solve_Connectivity(localPts, connectivity, voronoiGroup(j))
                End If

                If localVoronoi Is Nothing Then
                    ' A failed parent contributes no cells, so its area gets no children in this
                    ' or any later generation.
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Local diagram could not be solved")
                Else
                    localCells.AddRange(localVoronoi)
                    localVoronoi = Nothing
                End If
            Next

            ' Generation i goes to output i-1, because input 0 is the plane.
            AddCells(DA, localCells, unmap, i - 1)

            voronoiGroup.Clear()

            For Each cel In localCells
                If cel Is Nothing Then Continue For
                ' Each surviving cell's contour becomes one parent outline for the next
                ' generation.
                voronoiGroup.Add(New Node2List(cel.C))
            Next

        Next
    End Sub

    ''' <summary>
    ''' Converts plane-space cells into world curves. A null cell or a failed polyline yields a null
    ''' entry, so position n in the output always matches cells(n).
    ''' </summary>
    Private Sub AddCells(ByVal DA As IGH_DataAccess, ByVal cells As List(Of Cell2), ByVal map As Transform, ByVal out_param_index As Int32)
        Dim pl As Polyline
        Dim plC As PolylineCurve
        Dim Ghcrv As GH_Curve

        Dim crvlist As New List(Of GH_Curve)
        Dim index As Int32

        For index = 0 To cells.Count - 1
            If cells(index) Is Nothing Then
                crvlist.Add(Nothing)
                Continue For
            End If

            pl = cells(index).ToPolyline()
            If pl Is Nothing Then
                crvlist.Add(Nothing)
                Continue For
            End If

            ' Receives the unmap transform from SolveInstance, taking the polyline from plane
            ' coordinates back to world coordinates.
            pl.Transform(map)

            plC = New PolylineCurve(pl)
            Ghcrv = New GH_Curve(plC)
            crvlist.Add(Ghcrv)

        Next

        ' The whole list is written once per output index.
        DA.SetDataList(out_param_index, crvlist)

    End Sub

#End Region

#Region " VarParam Handlers "

    Public ReadOnly Property IsInputVariable() As Boolean Implements IGH_VarParamComponent.IsInputVariable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsOutputVariable() As Boolean Implements IGH_VarParamComponent.IsOutputVariable
        Get
            Return False
        End Get
    End Property

    Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
        If e.Side <> GH_VarParamSide.Input Then Return False
        ' Inputs 0 to 2 (plane, G1, G2) are fixed; only later ones can be added or removed.
        Return e.Index > 2
    End Function

    Public Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param Implements IGH_VarParamComponent.ConstructVariable
        Dim p As Param_Point
        p = New Param_Point()
        ' e.Index doubles as the generation number, because input 0 is the plane.
        p.Name = "Generation " & e.Index
        p.NickName = "G" & e.Index.ToString()
        p.Description = "Points in generation " & e.Index
        p.Optional = True
        p.Access = GH_ParamAccess.list
        Return p
    End Function

    Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements IGH_VarParamComponent.ManagerConstructed
        Dim g As GH_IncrementalParamNameConstructor
        g = New GH_IncrementalParamNameConstructor("G{0}", 0)
        manager.NameConstructor = g
    End Sub

    Public Sub ParametersModified(ByVal side As GH_VarParamSide) Implements IGH_VarParamComponent.ParametersModified
        Dim co As Param_Curve

        ' Renaming after every change keeps generation numbers consecutive after an insert or
        ' removal in the middle.
        For i = 1 To Params.Input.Count - 1
            'RENAME INPUTS
            Params.Input(i).Name = "Generation " & i
            Params.Input(i).NickName = "G" & i
            Params.Input(i).Description = "Point in generation " & i
            Params.Input(i).Access = GH_ParamAccess.list
            Params.Input(i).Optional = True

            'Ensure that at least one voronoi pair exists for each root point input
            If i - 1 >= Params.Output.Count Then
                co = New Param_Curve
                co.Name = "Diagram " & i
                co.NickName = "D" & i
                co.Description = "Voronoi diagram for generation " & i & " points"
                co.Access = GH_ParamAccess.list
                Params.RegisterOutputParam(co)
            End If

        Next

        'DELETE redundant output params - Because we are only deleting those params that have no equivalent input param, there is no need to renumber the final set.
        For i As Int32 = Params.Output.Count - 1 To Params.Input.Count - 1 Step -1
            ' Removes from the top down so earlier indices stay valid; with 4 inputs and 5
            ' outputs, outputs 4 and 3 go, leaving one diagram per generation.
            Params.UnregisterOutputParameter(Params.Output(i))
        Next

    End Sub

#End Region

End Class


''' <summary>
''' Current component: the outer container is an explicit rectangle, and generation inputs are added
''' or removed through the variable parameter interface, each paired with a curve output.
''' </summary>
Public Class Component_RecursivePlanarVoronoi
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

    Public Sub New()
        MyBase.New("Voronoi Groups", "VorGroup", "Compute a custom set of nested voronoi diagrams.", "Mesh", "Triangulation")
    End Sub

#Region " ComponentInfo Overrides "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Shown in the secondary section, with the obscure flag set.
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New GUID("{9D4854FE-70DB-4863-967B-4120D0B6D2E4}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.VoronoiRecursive_24x24
        End Get
    End Property



#End Region

#Region " Solve Instance "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim bound_rec As Rectangle3d = Rectangle3d.Unset
        If Not DA.GetData(0, bound_rec) Then
            Return
        End If
        ' A zero width or height would give a degenerate container outline.
        If bound_rec.Width = 0 OrElse bound_rec.Height = 0 Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Boundary must have a positive area")
            Return
        End If

        'Configure mapping planes
        Dim boundPlane As Plane = bound_rec.Plane

        'Configure boundary
        Dim map As Transform = Transform.Unset
        Dim unmap As Transform = Transform.Unset
        Dim container As Node2List = Nothing
        Dim points As New List(Of Point3d)
        points.Add(bound_rec.Corner(0))
        points.Add(bound_rec.Corner(1))
        points.Add(bound_rec.Corner(2))
        points.Add(bound_rec.Corner(3))
        ' Puts the rectangle corners into the rectangle's own plane as the outer container; the
        ' map and unmap from this call serve every generation.
        TwoDUtil.MapPointsToPlane(points, boundPlane, map, unmap, container)

        'Initialize voronoi group equal to dummy set - point in super-cell
        Dim voronoiGroup As List(Of Cell2)
        voronoiGroup = New List(Of Cell2)
        ' Seed parent for the first pass; only its contour C is read below, so the default node
        ' plays no part.
        voronoiGroup.Add(New Cell2(New Node2, container))

        'Collect and solve other generations
        For i As Int32 = 1 To Params.Input.Count - 1
            'Update planar nodes
            Dim planePts As List(Of Point3d) = New List(Of Point3d)
            If Not DA.GetDataList(i, planePts) Then
                Continue For
            End If
            ' Unlike the hidden variant, an empty generation is skipped silently: its output stays
            ' unset and the current parents carry over.
            If planePts.Count = 0 Then Continue For

            Dim planeNodes As Node2List = Nothing
            ' Transforms are not needed here, because the points use the same boundary plane whose
            ' unmap was already captured.
            TwoDUtil.MapPointsToPlane(planePts, boundPlane, Nothing, Nothing, planeNodes)

            'Define local cell set
            Dim localCells As New List(Of Cell2)

            'Solve each voronoi cell
            For j = 0 To voronoiGroup.Count - 1
                ' Parents are kept as whole cells here, and only their contour is used as the
                ' containing region.
                Dim partial_container As New Region2(voronoiGroup(j).C)

                Dim localPts As New Node2List
                For k As Int32 = 0 To planeNodes.Count - 1
                    If planeNodes(k) Is Nothing Then Continue For
                    If partial_container.Contains(planeNodes(k)) Then
                        localPts.Append(planeNodes(k))
                        planeNodes(k) = Nothing
                    End If
                Next

                'Solve voronoi cell
                '>20 voronoi cells then connectivity methods is actually more effective, although, as always, it depends.
                Dim localVoronoi As List(Of Cell2)
                If localPts.Count < 20 Then
                    localVoronoi = Solver.Solve_BruteForce(localPts, voronoiGroup(j).C)
                Else
                    Dim connectivity As Delaunay.Connectivity
                    connectivity = Delaunay.Solver.Solve_Connectivity(localPts, 0.1 * GH_Component.DocumentTolerance, True)
                    localVoronoi = Voronoi.Solver.Solve_Connectivity(localPts, connectivity, voronoiGroup(j).C)
                End If

                If localVoronoi Is Nothing Then
                    ' The generation number in the warning tells which input's diagram lost a
                    ' cell.
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Local diagram for {0} could not be solved", i))
                Else
                    localCells.AddRange(localVoronoi)
                End If
            Next

            ' Generation i goes to output i-1, because input 0 is the boundary.
            AddCells(DA, localCells, unmap, i - 1)

            ' The cells of this generation, less any null cell, become the parents of the next
            ' one. If every local solve failed, the list is empty and all later generations
            ' produce empty outputs.
            voronoiGroup = localCells.FindAll(Function(cel) cel IsNot Nothing)
        Next


    End Sub

    ''' <summary>
    ''' Same conversion as the hidden variant: null cells or polylines keep their slot as null, and
    ''' the rest are moved back to world space with the unmap transform.
    ''' </summary>
    Private Sub AddCells(ByVal DA As IGH_DataAccess, ByVal cells As List(Of Cell2), ByVal map As Transform, ByVal parameterIndex As Int32)
        Dim pl As Polyline
        Dim plC As PolylineCurve
        Dim Ghcrv As GH_Curve

        Dim crvlist As New List(Of GH_Curve)
        Dim index As Int32

        For index = 0 To cells.Count - 1
            If cells(index) Is Nothing Then
                crvlist.Add(Nothing)
                Continue For
            End If

            pl = cells(index).ToPolyline()
            If pl Is Nothing Then
                crvlist.Add(Nothing)
                Continue For
            End If

            pl.Transform(map)

            plC = New PolylineCurve(pl)
            Ghcrv = New GH_Curve(plC)
            crvlist.Add(Ghcrv)

        Next

        DA.SetDataList(parameterIndex, crvlist)

    End Sub

#End Region

#Region " Variable parameter manager "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        ' The default boundary is a 20 by 20 square centred on the world origin.
        pManager.AddRectangleParameter("Boundary", "B", "Diagram boundary", GH_ParamAccess.item, New Rectangle3d(Plane.WorldXY, New Interval(-10, 10), New Interval(-10, 10)))
        pManager.AddPointParameter("Generation 1", "G1", "Points in generation 1", GH_ParamAccess.list)
        pManager.AddPointParameter("Generation 2", "G2", "Points in generation 2", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.AddCurveParameter("Diagram 1", "D1", "Voronoi diagram for generation 1", GH_ParamAccess.list)
        pManager.AddCurveParameter("Diagram 2", "D2", "Voronoi diagram for generation 2", GH_ParamAccess.list)
        ' Running maintenance here also marks the default generation inputs optional with list
        ' access and fixes their names.
        VariableParameterMaintenance()
    End Sub

    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        ' Outputs are never edited directly, and the boundary at index 0 stays first; generations
        ' can be inserted at any later index.
        If side = GH_ParameterSide.Output Then Return False
        If index = 0 Then Return False
        Return True
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        If side = GH_ParameterSide.Output Then Return False
        If index = 0 Then Return False
        ' Keeps at least one generation input besides the boundary.
        If Params.Input.Count <= 2 Then Return False
        Return True
    End Function

    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        Dim output As New Param_Curve
        ' The paired output goes in at index-1, so Diagram n stays aligned with input n; names are
        ' assigned afterwards by VariableParameterMaintenance.
        Params.RegisterOutputParam(output, index - 1)
        Dim points As New Param_Point
        Return points
    End Function

    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        If side = GH_ParameterSide.Output Then Return False
        If index = 0 Then Return False
        ' Removes the output paired with the removed input, keeping one diagram per generation.
        Params.UnregisterOutputParameter(Params.Output(index - 1))
        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
        ' Numbers generations from 1 in input order, so they stay consecutive after an insert or
        ' removal.
        For i As Int32 = 1 To Params.Input.Count - 1
            With Params.Input(i)
                .Name = String.Format("Generation {0}", i)
                .NickName = String.Format("G{0}", i)
                .Description = String.Format("Points in generation {0}", i)
                .MutableNickName = False
                .Optional = True
                .Access = GH_ParamAccess.list
            End With
        Next

        ' Outputs are numbered one ahead of their index, matching the generation that writes to
        ' them.
        For i As Int32 = 0 To Params.Output.Count - 1
            With Params.Output(i)
                .Name = String.Format("Diagram {0}", i + 1)
                .NickName = String.Format("D{0}", i + 1)
                .Description = String.Format("Voronoi diagram for generation {0}", i + 1)
                .MutableNickName = False
                .Access = GH_ParamAccess.list
            End With
        Next

    End Sub


#End Region


End Class
