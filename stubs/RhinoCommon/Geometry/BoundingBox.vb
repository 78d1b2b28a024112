' Stand-in for the host kernel's Rhino.Geometry.BoundingBox, written from its callers.
Namespace Rhino.Geometry
    Public Structure BoundingBox
        ''' <summary>
        ''' Min and Max are public fields in this stub; RhinoCommon's BoundingBox exposes them as
        ''' properties.
        ''' </summary>
        Public Min As Point3d, Max As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            Me.Min = min : Me.Max = max
        End Sub

        Public Sub New(points As IEnumerable(Of Point3d))
            Min = Empty.Min : Max = Empty.Max
            If points Is Nothing Then Return
            For Each p In points
                Union(p)
            Next
        End Sub

        Public Shared ReadOnly Empty As New BoundingBox(New Point3d(1, 0, 0), New Point3d(-1, 0, 0))

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.IsValid AndAlso Max.IsValid AndAlso Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
            End Get
        End Property

        Public Sub Union(other As BoundingBox)
            If Not other.IsValid Then Return
            If Not IsValid Then
                Min = other.Min : Max = other.Max
            Else
                Min = New Point3d(Math.Min(Min.X, other.Min.X), Math.Min(Min.Y, other.Min.Y), Math.Min(Min.Z, other.Min.Z))
                Max = New Point3d(Math.Max(Max.X, other.Max.X), Math.Max(Max.Y, other.Max.Y), Math.Max(Max.Z, other.Max.Z))
            End If
        End Sub

        Public Sub Union(pt As Point3d)
            If pt.IsValid Then Union(New BoundingBox(pt, pt))
        End Sub

        Public ReadOnly Property Diagonal As Vector3d
            Get
                Return Max - Min
            End Get
        End Property

        Public Function FurthestPoint(pt As Point3d) As Point3d
            Return New Point3d(If(pt.X - Min.X > Max.X - pt.X, Min.X, Max.X),
                               If(pt.Y - Min.Y > Max.Y - pt.Y, Min.Y, Max.Y),
                               If(pt.Z - Min.Z > Max.Z - pt.Z, Min.Z, Max.Z))
        End Function

        Public Function Contains(pt As Point3d) As Boolean
            Return IsValid AndAlso Min.X <= pt.X AndAlso pt.X <= Max.X AndAlso Min.Y <= pt.Y AndAlso pt.Y <= Max.Y AndAlso Min.Z <= pt.Z AndAlso pt.Z <= Max.Z
        End Function
    End Structure
End Namespace
