' Stand-in for the host kernel's Rhino.Geometry.Polyline, written from its callers.
Namespace Rhino.Geometry
    Public Class Polyline
        Inherits Rhino.Collections.Point3dList

        Public Sub New()
        End Sub

        Public Sub New(initialCapacity As Integer)
            MyBase.New(initialCapacity)
        End Sub

        Public Sub New(collection As IEnumerable(Of Point3d))
            MyBase.New(collection)
        End Sub

        Public Overloads Sub Add(x As Double, y As Double, z As Double)
            Add(New Point3d(x, y, z))
        End Sub

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Count >= 4 AndAlso Me(0).DistanceTo(Me(Count - 1)) <= RhinoMath.ZeroTolerance
            End Get
        End Property

        Public ReadOnly Property SegmentCount As Integer
            Get
                Return Math.Max(0, Count - 1)
            End Get
        End Property

        Public Function SegmentAt(index As Integer) As Line
            Return New Line(Me(index), Me(index + 1))
        End Function

        ''' <summary>Drops points within tolerance of the previous kept one (the last point always stays).</summary>
        Public Function DeleteShortSegments(tolerance As Double) As Integer
            If Count < 2 Then Return 0
            Dim kept As New List(Of Point3d) From {Me(0)}
            For i = 1 To Count - 1
                If Me(i).DistanceTo(kept(kept.Count - 1)) > tolerance Then
                    kept.Add(Me(i))
                ElseIf i = Count - 1 Then
                    If kept.Count > 1 Then kept(kept.Count - 1) = Me(i) Else kept.Add(Me(i))
                End If
            Next
            Dim removed = Count - kept.Count
            m_items.Clear()
            m_items.AddRange(kept)
            Return removed
        End Function

        Public Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            For i = 0 To Count - 1
                Me(i) = xform * Me(i)
            Next
            Return xform.IsValid
        End Function

        Public Function Duplicate() As Polyline
            Return New Polyline(Me)
        End Function
    End Class
End Namespace
