' Stand-in for the host's Rhino.DocObjects.ObjectAttributes, ObjectColorSource and RhinoObject, written from their callers.
Namespace Rhino.DocObjects

    Public Enum ObjectColorSource
        ColorFromObject = 1
    End Enum

    Public Class ObjectAttributes
        Private groups As New List(Of Integer)
        Public Property ColorSource As ObjectColorSource
        Public Property ObjectColor As System.Drawing.Color

        Public Sub AddToGroup(groupIndex As Integer)
            If Not groups.Contains(groupIndex) Then groups.Add(groupIndex)
        End Sub

        Public Function GetGroupList() As Integer()
            Return groups.ToArray()
        End Function

        Friend Function Copy() As ObjectAttributes
            Dim c = DirectCast(MemberwiseClone(), ObjectAttributes)
            c.groups = New List(Of Integer)(groups)
            Return c
        End Function
    End Class

    ''' <summary>An object in the document: its geometry (a Polyline or a Line) and attributes.</summary>
    Public Class RhinoObject
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Geometry As Object
        Public ReadOnly Property Attributes As ObjectAttributes

        Friend Sub New(geometry As Object, attributes As ObjectAttributes)
            Me.Geometry = geometry
            Me.Attributes = attributes
        End Sub
    End Class

End Namespace
