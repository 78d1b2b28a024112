' Stand-in for the host's document Rhino.RhinoDoc: keeps what is added so that it can be read back.
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Rhino

    Public Class RhinoDoc
        Public ReadOnly Property Groups As New Rhino.DocObjects.Tables.GroupTable()
        Public ReadOnly Property Objects As New Rhino.DocObjects.Tables.ObjectTable()
    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class GroupTable
        Public ReadOnly Property Count As Integer

        ''' <summary>A new group; returns its index.</summary>
        Public Function Add() As Integer
            _Count += 1
            Return _Count - 1
        End Function
    End Class

    ''' <summary>The objects added, in order.</summary>
    Public Class ObjectTable
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of RhinoObject)

        Public Sub New()
            MyBase.New(New List(Of RhinoObject))
        End Sub

        ''' <summary>
        ''' Keeps the geometry as passed, a Line or Polyline value; Rhino's object table stores
        ''' these as LineCurve and PolylineCurve objects instead.
        ''' </summary>
        Private Function Add(geometry As Object, attributes As ObjectAttributes) As Guid
            Dim o As New RhinoObject(geometry, If(attributes, New ObjectAttributes()).Copy())
            Items.Add(o)
            Return o.Id
        End Function

        Public Function AddPolyline(polyline As Polyline, attributes As ObjectAttributes) As Guid
            Return Add(polyline.Duplicate(), attributes)
        End Function

        Public Function AddLine(line As Line, attributes As ObjectAttributes) As Guid
            Return Add(line, attributes)
        End Function
    End Class

End Namespace
