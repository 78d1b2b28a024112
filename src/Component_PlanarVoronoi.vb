' Grasshopper component that builds a planar Voronoi diagram from a list of points, with an
' optional cell radius, an optional rectangle and an optional plane. The points are flattened to
' 2D through TwoDUtil.MapPointsToPlane. The cells are clipped to the rectangle or, without one, to
' the points' 2D bounds, and the resulting curves are moved back into 3D with the transform that
' same mapping returned. A brute-force flag is toggled from the component menu, saved with the
' document and shown as the component message; without it, the solver is chosen by point count.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Public Class Component_PlanarVoronoi
    Inherits GH_Component

    ''' <summary>
    ''' When True, every solve uses the brute-force Voronoi solver regardless of point count; the
    ''' value is saved under BruteForceOverride and mirrored in the component message.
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
        pManager.AddRectangleParameter("Boundary", "B", "Optional containment boundary for diagram.", GH_ParamAccess.item)
        pManager.AddPlaneParameter("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", GH_ParamAccess.item)

        ' Only the points are required; the other three inputs may stay empty, and SolveInstance
        ' gives each of them a fallback.
        pManager(1).Optional = True ' Optional radius
        pManager(2).Optional = True ' Optional containment boundary
        pManager(3).Optional = True ' Optional plane
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddCurveParameter("Cells", "C", "Cells of the voronoi diagram.", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Runs in stages: gather and clean points, clamp the radius, check the rectangle, pick a
    ''' plane, flatten to 2D, flag duplicates, build the clipping outline, solve, turn cells into
    ''' curves and move them back to 3D. Any stage that fails reports an error and returns without
    ''' setting the output.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Input values
        Dim points As New List(Of GH_Point)

        If (Not DA.GetDataList(0, points)) Then
            Return
        End If

        ' Nulls are removed before counting, so a list holding only nulls reaches the empty check
        ' below and stops there.
        points = DA.Util_RemoveNullRefs(points)

        If points.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for voronoi diagram. You need at least one.")
            Return
        End If

        ' Optional radius value
        Dim r As Double = System.Double.MaxValue

        ' With no radius supplied, r keeps Double.MaxValue, which later selects plain polygon
        ' cells instead of radius-limited curves.
        DA.GetData(1, r)

        ' Any supplied value below document tolerance, zero and negatives included, is raised to
        ' the tolerance with a warning; with a tolerance of 0.01, a radius of 0.001 or -3 becomes
        ' 0.01.
        If (r < GH_Component.DocumentTolerance()) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Radius too small.")
            r = GH_Component.DocumentTolerance()
        End If

        Dim boundary As Rectangle3d = Rectangle3d.Unset

        DA.GetData(2, boundary)

        ' Rectangle3d.Unset is invalid, so this check only applies to a supplied rectangle; one
        ' with width 5 and height 0 stops the solve.
        If (boundary.IsValid AndAlso ((boundary.Width <= 0.0) OrElse (boundary.Height <= 0.0))) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Bounds rectangle must have non-zero width and height")
            Return
        End If

        Dim plane As Plane = Plane.Unset

        DA.GetData(3, plane)

        ' An explicit plane wins; without one, a supplied rectangle lends its own plane so points
        ' and boundary share a frame. If neither is given, Plane.Unset is passed on as is.
        If (Not plane.IsValid) AndAlso boundary.IsValid Then
            plane = boundary.Plane
        End If

        Dim two_d_xform As Transform = Nothing
        Dim xform As Transform = Nothing
        Dim nl_points As Node2List = Nothing

        ' xform is kept for moving the curves back to 3D at the end; nl_points holds the flattened
        ' points used by the solvers.
        If (Not TwoDUtil.MapPointsToPlane(points, plane, two_d_xform, xform, nl_points)) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' The returned count only feeds the warning; solving continues with the same nl_points
        ' list.
        Dim count_nullify_duplicates As Integer = nl_points.NullifyDuplicates()

        If 0 < count_nullify_duplicates Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, (CStr(count_nullify_duplicates) & " duplicate points were found. They will be ignored during the solution."))
        End If

        Dim nl_boundary As Node2List = Nothing

        If boundary.IsValid Then
            ' The rectangle corners become (u,v) parameters of the chosen plane.
            nl_boundary = RectanglePlaneBoundary(boundary, plane)
        End If

        If (nl_boundary Is Nothing) Then
            Dim minX As Double
            Dim maxX As Double
            Dim minY As Double
            Dim maxY As Double

            ' Without a rectangle, the outline is the 2D bounds of the flattened points, appended
            ' counter-clockwise starting from (minX, minY).
            nl_points.BoundingBox(2, False, minX, maxX, minY, maxY)

            nl_boundary = New Node2List()

            nl_boundary.Append(New Node2(minX, minY))
            nl_boundary.Append(New Node2(maxX, minY))
            nl_boundary.Append(New Node2(maxX, maxY))
            nl_boundary.Append(New Node2(minX, maxY))
        End If

        Dim cells As List(Of Voronoi.Cell2)

        ' Fewer than 20 points, or the menu override, select the brute-force solver. For example,
        ' 19 points go brute force, while 20 points first get a Delaunay connectivity, which the
        ' Voronoi solver then uses to build the cells.
        If (m_brute_force OrElse (nl_points.Count < 20)) Then
            cells = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_BruteForce(nl_points, nl_boundary.InternalList)
        Else
            Dim delaunay_connectivity As Delaunay.Connectivity = Grasshopper.Kernel.Geometry.Delaunay.Solver.Solve_Connectivity(nl_points, 0.001, True)
            cells = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_Connectivity(nl_points, delaunay_connectivity, nl_boundary.InternalList)
        End If

        If (cells Is Nothing) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Voronoi diagram could not be solved")
            Return
        End If

        ' Collection of curves
        Dim curves As New List(Of GH_Curve)

        ' Exactly one entry is added per cell, with Nothing standing in for a failed cell, so
        ' output index i always matches cell i.
        For i As Integer = 0 To cells.Count - 1
            ' A cell with fewer than two corners can't form a curve.
            If (cells(i) Is Nothing) OrElse (cells(i).C.Count < 2) Then
                curves.Add(Nothing)
                Continue For
            End If

            ' Double.MaxValue is the no-radius marker set above; a clamped radius never equals it.
            If (r = Double.MaxValue) Then
                Dim pl As Polyline = cells(i).ToPolyline()

                If (pl Is Nothing) Then
                    curves.Add(Nothing)
                    Continue For
                End If

                Dim crv As New Rhino.Geometry.PolylineCurve(pl)
                curves.Add(New GH_Curve(crv))
            Else
                ' With a radius, ToPolyCurve receives r and yields a PolyCurve instead of a
                ' straight-edged polyline.
                Dim plc As PolyCurve = cells(i).ToPolyCurve(r)

                If (plc Is Nothing) Then
                    curves.Add(Nothing)
                    Continue For
                End If

                curves.Add(New GH_Curve(plc))
            End If

        Next

        ' The cells were built in plane coordinates, so each curve is moved into world space with
        ' xform; Nothing entries are skipped but stay in the list.
        For i As Integer = 0 To curves.Count - 1
            If (curves(i) Is Nothing) Then
                Continue For
            End If

            curves(i).Value.Transform(xform)
        Next

        DA.SetDataList(0, curves)
    End Sub

    ''' <summary>
    ''' Projects each of the four rectangle corners onto the plane with ClosestParameter and keeps
    ''' its (u,v), in corner order 0 to 3, giving a four-node outline.
    ''' </summary>
    Public Shared Function RectanglePlaneBoundary(ByVal bounds As Rectangle3d, ByVal plane As Plane) As Node2List
        ' Special case for rectangle-plane intersection

        Dim nl_outline As New Node2List()
        nl_outline.Capacity = 4

        For i As Integer = 0 To 3
            Dim u As Double
            Dim v As Double

            plane.ClosestParameter(bounds.Corner(i), u, v)

            nl_outline.Append(New Node2(u, v))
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
            ' Places the component in the second group of its panel.
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Saved definitions refer to the component by this id, so it must not change.
            Return New System.Guid("{A4011BE0-1C91-45BD-8280-17DD3A9F46F1}")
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
        ' Flips the flag, refreshes the message and expires the solution, so the diagram is
        ' recomputed with the new solver choice.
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
        ' Reset first so that files without a BruteForceOverride entry load with the default
        ' False; the message is then synced to the loaded value.
        m_brute_force = False

        If reader.ItemExists("BruteForceOverride") Then
            m_brute_force = reader.GetBoolean("BruteForceOverride")
        End If

        UpdateMessage()

        Return MyBase.Read(reader)
    End Function

#End Region
End Class
