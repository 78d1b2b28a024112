' Computes a single 3D Voronoi cell for one seed point against a list of neighbours, clipped to a
' box. The neighbours are cleaned first, a box is taken from the input or derived, and a Cell3 for
' the seed is sliced by every remaining neighbour. The result is converted to a Brep and capped
' when it is not solid.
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

Public Class Component_VoronoiCell
    Inherits GH_Component

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------

    Public Sub New()
        MyBase.New("Voronoi Cell", "VCell", "Compute a single 3D Voronoi cell", "Mesh", "Triangulation")

    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Voronoi3DCell_24x24
        End Get
    End Property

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
            Return New Guid("{7B181BE1-30E7-4a97-915A-1B461741AEF8}")
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Point", "P", "Seed point for voronoi cell", GH_ParamAccess.item)
        pManager.AddPointParameter("Neighbours", "N", "Neighbour points", GH_ParamAccess.list)
        pManager.AddBoxParameter("Box", "B", "Optional cell boundary", GH_ParamAccess.item)

        ' Without a box the cell is clipped to the bounding box of the neighbours and the seed.
        pManager.Param(2).Optional = True
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddBrepParameter("Cell", "C", "Voronoi 3D cell", GH_ParamAccess.item)
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim seed As Point3d = Point3d.Unset
        Dim neighbours As New List(Of Point3d)
        Dim boxGoo As GH_Box = Nothing

        If Not DA.GetData(0, seed) Then Return
        If Not DA.GetDataList(1, neighbours) Then Return
        DA.GetData(2, boxGoo)
        ' A seed that arrives but is not valid ends the solve with no message and no output.
        If Not seed.IsValid Then Return

        ' Removal runs from the end, so the index in the warning is still the neighbour's position
        ' in the input list.
        For idx As Integer = neighbours.Count - 1 To 0 Step -1
            If Not neighbours(idx).IsValid Then
                neighbours.RemoveAt(idx)
            ElseIf neighbours(idx) = seed Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, _
                    String.Format("Coincident point was found at index {0}.", idx))
                neighbours.RemoveAt(idx)
            End If
        Next

        ' Also reached when every neighbour was invalid or equal to the seed.
        If neighbours.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, _
                "At least a single valid neighbour must be supplied")
            Return
        End If

        Dim _bbox As Box
        ' A supplied box is used unchanged, even if it does not contain the seed.
        If boxGoo IsNot Nothing Then
            _bbox = boxGoo.Value
        Else
            ' Built from the neighbours and the seed, so the seed's cell lies inside the box.
            Dim pts As New Point3dList(neighbours)
            pts.Add(seed)
            _bbox = New Box(pts.BoundingBox)
            ' Points that all share one coordinate give a zero-volume box. It is inflated
            ' by 0.01 per axis so there is a volume left to cut.
            If _bbox.Volume = 0.0 Then _
                _bbox.Inflate(0.01, 0.01, 0.01)
        End If

        Dim cell As New Cell3(seed, _bbox)
        cell.Slice(neighbours)
        ' With no facets left, the output is not set and only the error is shown.
        If cell.Facets.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Voronoi cell is empty")
        Else
            Dim _brep As Brep = cell.ToBrep()
            If _brep IsNot Nothing AndAlso Not _brep.IsSolid Then
                ' When capping returns Nothing, _brep has been overwritten. The open Brep is then
                ' rebuilt with a second ToBrep call and output as it is.
                _brep = _brep.CapPlanarHoles(DocumentTolerance())
                If _brep Is Nothing Then _brep = cell.ToBrep()
            End If
            DA.SetData(0, _brep)
        End If
    End Sub
End Class
