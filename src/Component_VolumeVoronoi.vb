' Builds a 3D Voronoi diagram by computing one cell per input point. Each cell is its own Cell3,
' clipped to a shared box and sliced by all the other points. Invalid points are dropped first,
' and the box is either the supplied one or the points' bounding box. Cells and boundary flags are
' appended in matching pairs. Both output lists therefore line up with the cleaned point list,
' even when a cell is empty or throws.
Imports System
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections

Public Class Component_VolumeVoronoi
    Inherits GH_Component

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------

    Public Sub New()
        MyBase.New("Voronoi 3D", "Voronoi³", _
            "Volumetric voronoi diagram for a collection of points", "Mesh", "Triangulation")

    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Voronoi3D_24x24
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{BA9BB57A-61CF-4207-A1C4-994E371BA4F9}")
        End Get
    End Property

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Points", "P", "Points for Voronoi diagram", _
            GH_ParamAccess.list)
        pManager.AddBoxParameter("Box", "B", "Optional diagram boundary", GH_ParamAccess.item)

        pManager.Param(1).Optional = True
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddBrepParameter("Cells", "C", "Cells of the 3D Voronoi diagram", _
            GH_ParamAccess.list)
        pManager.AddBooleanParameter("Boundary", "B", _
            "List of boolean values indicating for each cell whether it is part of " + _
            "the original boundary", _
            GH_ParamAccess.list)
    End Sub

    '----------------------------------------------------------------------
    '----------------------------------------------------------------------
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim pts As New List(Of Point3d)

        ' boxGoo stays Nothing when the optional box is absent, which selects the bounding-box
        ' fallback below.
        Dim boxGoo As GH_Box = Nothing
        If Not DA.GetDataList(0, pts) Then Return
        DA.GetData(1, boxGoo)

        ' Walks backwards so that RemoveAt does not shift the indices still to be visited.
        For idx = pts.Count - 1 To 0 Step -1
            If Not pts(idx).IsValid Then pts.RemoveAt(idx)
        Next

        If pts.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, _
                "At least a single valid point must be supplied")
            Return
        End If

        Dim _bbox As Box
        If boxGoo IsNot Nothing Then
            _bbox = boxGoo.Value
        Else
            Dim lpts As New Point3dList(pts)
            _bbox = New Box(lpts.BoundingBox)
            ' A single point, or points sharing one coordinate, give a zero-volume box. For points
            ' all at z = 0 the Z size is zero, so each axis is grown by 0.01 to leave a volume to
            ' slice. A supplied box is used as it is, without this check.
            If _bbox.Volume = 0.0 Then _bbox.Inflate(0.01, 0.01, 0.01)
        End If

        Dim cells As New List(Of GH_Brep)()
        Dim brds As New List(Of GH_Boolean)()

        For i As Integer = 0 To pts.Count - 1
            ' Each cell starts as the whole box around its own point. Cells share nothing else, so
            ' a failure affects only that cell's own entry.
            Dim cell As New Cell3(pts(i), _bbox)

            Try
                Dim pts2 As New List(Of Point3d)(pts.Count - 1)
                For j As Integer = 0 To pts.Count - 1
                    If i = j Then Continue For
                    ' A coincident pair is skipped from both sides, because the test runs again
                    ' when i and j swap. The warning can therefore be raised once per direction.
                    If pts(i).DistanceTo(pts(j)) < 0.000001 Then
                        ' Points are ridicuously close... that's a recipe for trouble!
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, _
                            "Two coincident points were ignored")
                        Continue For
                    End If
                    pts2.Add(pts(j))
                Next
                cell.Slice(pts2)

                If cell.Facets.Count = 0 Then
                    ' Empty cell... create invalid output.
                    cells.Add(Nothing)
                    ' Both lists get a null here, so each index still pairs a cell with its flag.
                    brds.Add(Nothing)
                    Continue For
                End If

                Dim cellBrep As Brep = cell.ToBrep()
                If cellBrep IsNot Nothing AndAlso Not cellBrep.IsSolid Then
                    ' CapPlanarHoles may return Nothing. In that case the open Brep is kept rather
                    ' than lost.
                    Dim capped As Brep = cellBrep.CapPlanarHoles(DocumentTolerance())
                    If capped IsNot Nothing Then cellBrep = capped
                End If
                cells.Add(New GH_Brep(cellBrep))
                ' The flag is read from the cell, not from the Brep, so capping does not change
                ' it.
                brds.Add(New GH_Boolean(cell.BoundaryCount > 0))
            Catch ex As Exception
                cells.Add(Nothing)
                brds.Add(Nothing)
            End Try

        Next

        DA.SetDataList(0, cells)
        DA.SetDataList(1, brds)
    End Sub

End Class
