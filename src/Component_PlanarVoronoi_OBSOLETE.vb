' Grasshopper component, hidden from the toolbar, that builds a planar Voronoi diagram clipped by
' a box instead of a rectangle. BoxPlaneBoundary cuts the box with the plane: it intersects the
' plane with the box's twelve edges, converts the hits to plane parameters and takes their convex
' hull as the clipping outline. The points are flattened with TwoDUtil.MapPointsToPlane and solved
' either brute force or through Delaunay connectivity. The cell curves are then mapped back to 3D
' with the returned transform, and the brute-force menu flag is saved and shown as the component
' message.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Public Class Component_PlanarVoronoi_OBSOLETE
    Inherits GH_Component

    ''' <summary>
    ''' When True, forces the brute-force solver; saved as BruteForceOverride and shown as the
    ''' component message.
    ''' </summary>
    Protected m_brute_force As Boolean = False

    Public Sub New()
        MyBase.New("Voronoi", "Voronoi", "Planar voronoi diagram for a collection of points", "Mesh", "Triangulation")
        ' Brings the displayed message in line with the initial flag value.
        UpdateMessage()
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points for Voronoi diagram", GH_ParamAccess.list)
        pManager.AddNumberParameter("Radius", "R", "Optional cell radius", GH_ParamAccess.item)
        pManager.AddBoxParameter("Box", "B", "Optional containment box for diagram.", GH_ParamAccess.item)
        ' Unlike the other optional inputs, the plane has a default, so an unconnected plane input
        ' gives world XY.
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", GH_ParamAccess.item, Plane.WorldXY)
        pManager(1).Optional = True ' Optional radius
        pManager(2).Optional = True ' Optional containment box
        pManager(3).Optional = True ' Optional plane
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddCurveParameter("Cells", "C", "Cells of the voronoi diagram.", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Follows the same stages as the rectangle version, except that the boundary comes from a box
    ''' cut by the plane and the box has no say in choosing the plane.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Input values
        Dim points As New List(Of GH_Point)

        If (Not DA.GetDataList(0, points)) Then
            Return
        End If

        ' Nulls are stripped only when at least one exists; a list holding only nulls then fails
        ' the empty check below.
        If DA.Util_CountNullRefs(points) > 0 Then
            points = DA.Util_RemoveNullRefs(points)
        End If

        If points.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for voronoi diagram. You need at least one.")
            Return
        End If

        ' Optional radius value
        Dim r As Double = System.Double.MaxValue

        ' With no radius supplied, r keeps Double.MaxValue, which later selects plain polygon
        ' cells.
        DA.GetData(1, r)

        ' Any supplied value below document tolerance, zero or negative included, is raised to the
        ' tolerance; with a tolerance of 0.001, a radius of 0 becomes 0.001.
        If (r < GH_Component.DocumentTolerance()) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Radius too small.")
            r = GH_Component.DocumentTolerance()
        End If

        Dim plane As Plane = Plane.Unset

        DA.GetData(3, plane)

        Dim two_d_xform As Transform = Nothing
        Dim xform As Transform = Nothing
        Dim nl_points As Node2List = Nothing

        ' xform is kept for moving the curves back to 3D at the end; nl_points holds the flattened
        ' points.
        If (Not TwoDUtil.MapPointsToPlane(points, plane, two_d_xform, xform, nl_points)) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' The returned count only feeds the warning; solving continues with the same list.
        Dim count_nullify_duplicates As Integer = nl_points.NullifyDuplicates()

        If 0 < count_nullify_duplicates Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, (CStr(count_nullify_duplicates) & " duplicate points were found. They will be ignored during the solution."))
        End If

        ' Optional box
        Dim box As GH_Box = Nothing

        ' box stays Nothing when no box is supplied, which skips the box boundary entirely.
        DA.GetData(2, box)

        Dim nl_boundary As Node2List = Nothing

        If (box IsNot Nothing) Then
            ' The outline comes back in this plane's (u,v) parameters, the same frame as the plane
            ' used for flattening.
            nl_boundary = BoxPlaneBoundary(box.Value, plane)
            ' Fewer than three hull nodes enclose no area; a plane that misses the box yields no
            ' hits at all and lands here.
            If nl_boundary.Count < 3 Then nl_boundary = Nothing
        End If

        ' Without a box, or when the plane cuts the box in fewer than three hull corners, the
        ' points' bounding rectangle is the boundary. Its corners are
        ' appended in the order (min,min), (max,min), (max,max), (min,max) so they run around
        ' the rectangle.
        If (nl_boundary Is Nothing) Then
            Dim minX As Double
            Dim maxX As Double
            Dim minY As Double
            Dim maxY As Double

            nl_points.BoundingBox(2, False, minX, maxX, minY, maxY)

            nl_boundary = New Node2List()

            nl_boundary.Append(New Node2(minX, minY))
            nl_boundary.Append(New Node2(maxX, minY))
            nl_boundary.Append(New Node2(maxX, maxY))
            nl_boundary.Append(New Node2(minX, maxY))
        End If

        Dim cells As List(Of Voronoi.Cell2)

        ' Fewer than 20 points, or the menu override, select brute force; 20 or more first get a
        ' Delaunay connectivity, which the Voronoi solver then uses.
        If m_brute_force OrElse (nl_points.Count < 20) Then
            cells = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_BruteForce(nl_points, nl_boundary.InternalList)
        Else
            Dim delaunay_connectivity As Delaunay.Connectivity = Grasshopper.Kernel.Geometry.Delaunay.Solver.Solve_Connectivity(nl_points, 0.001, True)
            cells = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_Connectivity(nl_points, delaunay_connectivity, nl_boundary.InternalList)
        End If

        If cells Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Voronoi diagram could not be solved")
            Return
        End If

        Dim curves As New List(Of GH_Curve)

        ' Exactly one entry is added per cell, with Nothing for a cell that has fewer than two
        ' corners or fails to convert, so output index matches cell index.
        For idx As Integer = 0 To cells.Count - 1
            If (cells(idx) Is Nothing) OrElse (cells(idx).C.Count < 2) Then
                curves.Add(Nothing)
            Else

                ' Double.MaxValue is the no-radius marker; a clamped radius never equals it.
                If (r = System.Double.MaxValue) Then
                    Dim pl As Polyline = cells(idx).ToPolyline()

                    If pl Is Nothing Then
                        curves.Add(Nothing)
                        Continue For
                    End If

                    Dim curve As New PolylineCurve(pl)
                    curves.Add(New GH_Curve(curve))
                Else
                    ' With a radius, the cell becomes a PolyCurve built by ToPolyCurve from r.
                    Dim plc As PolyCurve = cells(idx).ToPolyCurve(r)

                    If (plc Is Nothing) Then
                        curves.Add(Nothing)
                        Continue For
                    End If

                    curves.Add(New GH_Curve(plc))
                End If

            End If
        Next

        ' Each curve is moved from plane coordinates into world space; Nothing entries stay in
        ' place.
        For idx As Integer = 0 To curves.Count - 1
            If (curves(idx) Is Nothing) Then
                Continue For
            End If

            curves(idx).Value.Transform(xform)
        Next

        DA.SetDataList(0, curves)
    End Sub

    ''' <summary>
    ''' Intersects the plane with the box's twelve edges and returns the convex outline of the hits
    ''' in plane (u,v) coordinates. The edges come from box.PointAt with normalized 0/1 parameters.
    ''' For example, a plane halfway between the bottom and top faces crosses only the four vertical
    ''' edges, each at t = 0.5, giving four candidates whose hull is the box's cross-section.
    ''' </summary>
    Public Shared Function BoxPlaneBoundary(ByVal box As Rhino.Geometry.Box, ByVal plane As Rhino.Geometry.Plane) As Grasshopper.Kernel.Geometry.Node2List
        ' Special case for box-plane intersection

        ' Line Segments...
        Dim line_segments As New List(Of Line)(12)

        ' Loop around the bottom face, where the third parameter is 0.
        Call line_segments.Add(New Line(box.PointAt(0.0, 0.0, 0.0), box.PointAt(1.0, 0.0, 0.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 0.0, 0.0), box.PointAt(1.0, 1.0, 0.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 1.0, 0.0), box.PointAt(0.0, 1.0, 0.0)))
        Call line_segments.Add(New Line(box.PointAt(0.0, 1.0, 0.0), box.PointAt(0.0, 0.0, 0.0)))

        ' Vertical edges, each running from a bottom corner to the corner above it.
        Call line_segments.Add(New Line(box.PointAt(0.0, 0.0, 0.0), box.PointAt(0.0, 0.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 0.0, 0.0), box.PointAt(1.0, 0.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 1.0, 0.0), box.PointAt(1.0, 1.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(0.0, 1.0, 0.0), box.PointAt(0.0, 1.0, 1.0)))

        ' Loop around the top face, mirroring the bottom one at third parameter 1.
        Call line_segments.Add(New Line(box.PointAt(0.0, 0.0, 1.0), box.PointAt(1.0, 0.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 0.0, 1.0), box.PointAt(1.0, 1.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(1.0, 1.0, 1.0), box.PointAt(0.0, 1.0, 1.0)))
        Call line_segments.Add(New Line(box.PointAt(0.0, 1.0, 1.0), box.PointAt(0.0, 0.0, 1.0)))

        ' The ConvexHull operation requires at least 3
        ' Therefore, the maximum allocation size should be 6

        Dim nl_candidates As New Grasshopper.Kernel.Geometry.Node2List()
        nl_candidates.Capacity = 6

        For i As Integer = 0 To line_segments.Count - 1
            Dim t As Double

            ' t is the parameter along the edge line; only values from 0 to 1 lie on the edge
            ' itself, so hits on the extended line past a corner are rejected.
            If (Rhino.Geometry.Intersect.Intersection.LinePlane(line_segments(i), plane, t)) AndAlso ((t >= 0.0) AndAlso (t <= 1.0)) Then
                Dim line As Rhino.Geometry.Line = line_segments(i)

                Dim location_3d As Point3d = line.PointAt(t)

                Dim u As Double
                Dim v As Double

                ' Storing the hit as plane (u,v) parameters puts it in the same 2D frame as the
                ' outline.
                plane.ClosestParameter(location_3d, u, v)

                Call nl_candidates.Append(New Grasshopper.Kernel.Geometry.Node2(u, v))
            End If
        Next

        Dim ch_indices As New List(Of Integer)()
        ' ch_indices receives, for the hull nodes, their indices into nl_candidates.
        Call Grasshopper.Kernel.Geometry.ConvexHull.Solver.Compute(nl_candidates, ch_indices)

        Dim nl_outline As New Grasshopper.Kernel.Geometry.Node2List()

        ' Copies the hull nodes in the order the hull returns them; candidates not on the hull are
        ' dropped.
        For i As Integer = 0 To ch_indices.Count - 1
            Call nl_outline.Append(nl_candidates.Node(ch_indices(i)))
        Next

        Return nl_outline
    End Function

    Private Sub UpdateMessage()
        If m_brute_force Then
            Message = "Brute Force"
        Else
            Message = Nothing
        End If
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar.
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Saved definitions refer to the component by this id, so it must not change.
            Return New System.Guid("{EE9261AB-75A4-478f-B483-A50B755B07FD}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Voronoi_24x24
        End Get
    End Property

#Region "[Additional Runtime Menu Items]"

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)

        ' The last argument shows the item as checked while the flag is on.
        Menu_AppendItem(menu, "Brute Force", AddressOf BruteForce_Clicked, True, m_brute_force)
    End Sub

    Private Sub BruteForce_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Flips the flag, refreshes the message and expires the solution so the diagram is
        ' recomputed.
        m_brute_force = (Not m_brute_force)

        UpdateMessage()

        ExpireSolution(True)
    End Sub

#End Region

#Region "[Persistent Data]"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Stored before the base data; Read looks up the same key.
        writer.SetBoolean("BruteForceOverride", m_brute_force)

        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Reset first so that files without a BruteForceOverride entry load as False; the message
        ' is then synced to the loaded value.
        m_brute_force = False

        If reader.ItemExists("BruteForceOverride") Then
            m_brute_force = reader.GetBoolean("BruteForceOverride")
        End If

        UpdateMessage()

        Return MyBase.Read(reader)
    End Function

#End Region
End Class
