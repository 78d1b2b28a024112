' Fits a sphere through the input points, then turns each point into a flat facet outline on that
' sphere. Each point is projected to its closest spot on the sphere surface and given a tangent
' plane there. SolvePattern works in one such plane at a time. It starts from the boundary that
' BoxPlaneBoundary returns for the box and plane, then cuts that region with the lines where every
' other tangent plane crosses it. The plane list, the box and the radius are computed once in
' SolveInstance and shared by all SolvePattern calls. The output curve list stays index-aligned
' with the input points.
Imports System
Imports System.Linq

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections

Public Class Component_FacetDome
    Inherits GH_Component

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------

    Public Sub New()
        MyBase.New("Facet Dome", "Facet", "Create a facetted dome", "Mesh", "Triangulation")

    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{190C0070-8CBF-4347-94C2-D84BBB488D55}")
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.FacetDome_24x24
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points on dome that describe the facet centers", _
            GH_ParamAccess.list)
        pManager.AddBoxParameter("Box", "B", "Optional bounding box for facet boundary", _
            GH_ParamAccess.item)
        pManager.AddNumberParameter("Radius", "R", "Optional radius for facets", _
            GH_ParamAccess.item)

        ' Box and Radius may be left empty. SolveInstance then derives a box from the points and
        ' treats the radius as unset.
        pManager.Param(1).Optional = True
        pManager.Param(2).Optional = True
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddCurveParameter("Pattern", "P", "Complete facet pattern", _
            GH_ParamAccess.list)
        pManager.AddSurfaceParameter("Dome", "D", "dome surface", _
            GH_ParamAccess.item)

        ' The fitted dome is still output, but it is hidden from preview, so by default only the
        ' pattern curves draw.
        pManager.HideParameter(1)
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim pts As New List(Of GH_Point)
        If Not DA.GetDataList(0, pts) Then Return

        Dim _pts As List(Of GH_Point) = DA.Util_RemoveNullRefs(Of GH_Point)(pts)
        ' Nulls are dropped only for this count. The pts list keeps them, so that the plane and
        ' curve lists built later stay aligned with the input indices.
        If _pts.Count < 4 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, _
                "Insufficient points for pattern. You need at least four.")
            Return
        End If

        ' Extract and clean
        Dim cloud As New Point3dList(pts.Count)
        For Each p As GH_Point In pts
            If p Is Nothing Then Continue For
            cloud.Add(p.Value)
        Next

        ' Fit sphere
        Dim fit As Sphere = Sphere.FitSphereToPoints(cloud)
        If Not fit.IsValid Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Dome could not be fitted")
            Return
        End If
        ' Besides being valid, the fit must have a radius of at least RhinoMath.SqrtEpsilon.
        ' Smaller spheres are rejected with their own message.
        If fit.Radius < RhinoMath.SqrtEpsilon Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Dome fit has invalid radius")
            Return
        End If

        ' The dome is written to output 1 before any pattern is solved, and nothing later returns
        ' early, so it is output even when some facets fail.
        Dim dome As NurbsSurface = fit.ToNurbsSurface()
        DA.SetData(1, dome)

        ' A default Box is not valid. When no box is supplied, bbox stays invalid and the fallback
        ' below builds one; an invalid supplied box takes the same path.
        Dim bbox As New Box()
        DA.GetData(1, bbox)
        If Not bbox.IsValid Then
            Dim pl As New Point3dList(pts.Count)
            For idx = 0 To pts.Count - 1
                If pts(idx) Is Nothing Then Continue For
                pl.Add(pts(idx).Value)
            Next
            bbox = New Box(pl.BoundingBox)
            ' Grows the point bounding box by the length of its own diagonal, measured between
            ' opposite corners. For points spanning 4 x 3 x 0 the diagonal is 5, so the box grows
            ' by 5 in every direction.
            bbox.Inflate(bbox.PointAt(0.0, 0.0, 0.0).DistanceTo(bbox.PointAt(1.0, 1.0, 1.0)))

            ' Each axis is checked on its own after the diagonal inflation. Each failing check
            ' inflates the whole box again by 10, so a tiny cloud can be grown up to three more
            ' times.
            If bbox.X.Length < 10.0 Then bbox.Inflate(10.0)
            If bbox.Y.Length < 10.0 Then bbox.Inflate(10.0)
            If bbox.Z.Length < 10.0 Then bbox.Inflate(10.0)
        End If

        ' Double.MinValue stays in rad when no radius is supplied. Being negative, it makes
        ' SolvePattern output straight polylines.
        Dim rad As Double = Double.MinValue
        DA.GetData(2, rad)

        Dim planes As New List(Of Plane)(pts.Count)
        For idx = 0 To pts.Count - 1
            ' A null point still gets an entry. Nothing for the Plane structure is a default
            ' plane, which is invalid, so SolvePattern skips it both as a facet and as a cutter.
            If pts(idx) Is Nothing Then
                planes.Add(Nothing)
                Continue For
            End If

            Dim u As Double, v As Double
            ' The plane origin is the closest surface point, not the input point. Its normal is
            ' the surface normal there, so each plane touches the dome tangentially.
            If Not dome.ClosestPoint(pts(idx).Value, u, v) Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, _
                    "Facet projection onto dome failed")
                planes.Add(Nothing)
                Continue For
            End If
            Dim org As Point3d = dome.PointAt(u, v)
            Dim nml As Vector3d = dome.NormalAt(u, v)
            planes.Add(New Plane(org, nml))
        Next

        Dim curves As New List(Of GH_Curve)()
        ' Every index, including nulls and failed projections, yields exactly one entry, so output
        ' item k belongs to input point k.
        For idx = 0 To pts.Count - 1
            Dim pattern As Curve = _
                SolvePattern(planes, idx, bbox, rad)
            If pattern Is Nothing Then
                curves.Add(Nothing)
            Else
                curves.Add(New GH_Curve(pattern))
            End If
        Next

        DA.SetDataList(0, curves)
    End Sub

    ''' <summary>
    ''' Builds the facet outline for planes(index), or returns Nothing when that plane is invalid.
    ''' The work is done in the plane's own 2D coordinates, with a node at the origin, which is the
    ''' projected facet point. Every other valid plane is moved into these coordinates, and its
    ''' intersection with WorldXY slices the region. The finished curve is moved back to world
    ''' space.
    ''' </summary>
    Protected Function SolvePattern( _
                    planes As List(Of Plane), _
                    index As Integer, _
                    box As Box, _
                    radius As Double _
                    ) As Curve
        Dim pl = planes(index)
        If Not pl.IsValid Then Return Nothing

        ' Maps world coordinates into the frame of the facet plane, so that plane becomes WorldXY
        ' and the 2D cell work only needs X and Y.
        Dim xf As Transform = Transform.ChangeBasis(Plane.WorldXY, planes(index))
        Dim c2 As New Cell2( _
            New Node2(0.0, 0.0), _
            Component_PlanarVoronoi_OBSOLETE.BoxPlaneBoundary(box, pl).InternalList)

        For i As Integer = 0 To planes.Count - 1
            If i = index Then Continue For
            If Not planes(i).IsValid Then Continue For

            Dim p2 As Plane = planes(i)
            p2.Transform(xf)
            Dim cut As Line
            ' A plane parallel to the facet plane has no intersection line and adds no cut.
            If Not Rhino.Geometry.Intersect.Intersection.PlanePlane( _
                        Plane.WorldXY, p2, cut) Then Continue For

            ' Both ends of the cut lie on WorldXY, so dropping Z loses nothing.
            Dim l2 As New Line2(cut.From.X, cut.From.Y, cut.To.X, cut.To.Y)
            c2.Slice(l2)
        Next
        Dim crv As Curve = Nothing
        ' Double.MaxValue, as well as any negative value, means no radius. Every other value,
        ' including zero, is passed to ToPolyCurve.
        If radius < 0.0 OrElse radius = Double.MaxValue Then
            crv = New PolylineCurve(c2.ToPolyline())
        Else
            crv = c2.ToPolyCurve(radius)
        End If

        ' Swapping the arguments gives the inverse of xf, which returns the curve from facet
        ' coordinates to world space.
        Dim xf2 As Transform = Transform.ChangeBasis(pl, Plane.WorldXY)
        crv.Transform(xf2)

        Return crv
    End Function
End Class
