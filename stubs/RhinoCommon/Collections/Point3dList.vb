' Stand-in for the host kernel's Rhino.Collections.Point3dList, written from its callers.
Imports Rhino.Geometry

Namespace Rhino.Collections
    ''' <summary>
    ''' In RhinoCommon, Point3dList derives from RhinoList(Of Point3d), but this stub wraps a plain
    ''' List(Of Point3d) and implements only IEnumerable(Of Point3d).
    ''' </summary>
    Public Class Point3dList
        Implements IEnumerable(Of Point3d)

        Protected ReadOnly m_items As List(Of Point3d)

        Public Sub New()
            m_items = New List(Of Point3d)()
        End Sub

        Public Sub New(initialCapacity As Integer)
            m_items = New List(Of Point3d)(initialCapacity)
        End Sub

        Public Sub New(collection As IEnumerable(Of Point3d))
            m_items = New List(Of Point3d)(collection)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Property Capacity As Integer
            Get
                Return m_items.Capacity
            End Get
            Set(value As Integer)
                m_items.Capacity = value
            End Set
        End Property

        Default Public Property Item(index As Integer) As Point3d
            Get
                Return m_items(index)
            End Get
            Set(value As Point3d)
                m_items(index) = value
            End Set
        End Property

        Public Sub Add(item As Point3d)
            m_items.Add(item)
        End Sub

        Public Sub Clear()
            m_items.Clear()
        End Sub

        Public ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
            Get
                Return New Rhino.Geometry.BoundingBox(m_items)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Point3d) Implements IEnumerable(Of Point3d).GetEnumerator
            Return m_items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class
End Namespace
