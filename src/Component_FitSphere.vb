' Fits a best-fit sphere to a list of points and outputs its center, its radius and the sphere
' itself. Null inputs are filtered out, and at least three points must remain. A fit that is
' invalid or has a near-zero radius produces an error and leaves all outputs empty.
Imports System
Imports System.Linq

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections

Public Class Component_FitSphere
    Inherits GH_Component

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------

    Public Sub New()

        MyBase.New("Sphere Fit", "SFit", "Fit a sphere to a 3D collection of points", "Surface", "Primitive")
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points to fit", GH_ParamAccess.list)
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Center", "C", "Center of fitted sphere", _
            GH_ParamAccess.item)
        pManager.AddNumberParameter("Radius", "R", "Radius of fitted sphere", _
            GH_ParamAccess.item)
        pManager.AddSurfaceParameter("Sphere", "S", "Sphere surface", _
            GH_ParamAccess.item)
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.SphereFit_24x24
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{E7FFB3AF-2D77-4804-A260-755308BF8285}")
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim pts As New List(Of GH_Point)
        ' Returns without a message when no list arrives at all. The error below is only for lists
        ' with too few usable entries.
        If Not DA.GetDataList(0, pts) Then Return

        Dim _pts As List(Of GH_Point) = DA.Util_RemoveNullRefs(Of GH_Point)(pts)
        ' The count uses the null-free copy. For example, three nulls plus two points is rejected,
        ' because only 2 entries count.
        If _pts.Count < 3 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, _
                "Insufficient points for sphere fit. You need at least three.")
            Return
        End If

        ' The capacity comes from the filtered count, while the loop walks the raw list and skips
        ' nulls, so both describe the same points.
        Dim pl As New Point3dList(_pts.Count)
        For Each p As GH_Point In pts
            If p Is Nothing Then Continue For
            pl.Add(p.Value)
        Next

        ' Failure of the fit is detected through IsValid on the returned sphere, not through an
        ' exception.
        Dim fit As Sphere = Sphere.FitSphereToPoints(pl)
        If Not fit.IsValid Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sphere could not be fitted")
            Return
        End If
        ' A valid fit can still be too small to use, so a radius under RhinoMath.SqrtEpsilon is
        ' treated as a failure.
        If fit.Radius < RhinoMath.SqrtEpsilon Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sphere fit has invalid radius")
            Return
        End If

        ' All three outputs are written only after both checks pass. Either error therefore leaves
        ' every output empty, never a partial result.
        DA.SetData(0, fit.Center)
        DA.SetData(1, fit.Radius)
        DA.SetData(2, fit)
    End Sub
End Class
