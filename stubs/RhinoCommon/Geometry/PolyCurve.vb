' Stand-in for the host kernel's Rhino.Geometry.PolyCurve, written from its callers.
Namespace Rhino.Geometry
    ''' <summary>Curves joined in order; Domain is [0, SegmentCount], segment k on [k, k+1].</summary>
    Public Class PolyCurve
        Inherits Curve

        Private ReadOnly m_segments As New List(Of Curve)()

        ''' <summary>
        ''' Nothing is matched or rejected here; RhinoCommon's Append moves the new start onto the
        ''' current end and can refuse closed pieces.
        ''' </summary>
        Public Function Append(curve As Curve) As Boolean
            If curve Is Nothing Then Return False
            m_segments.Add(curve.DuplicateCurve())
            Return True
        End Function

        Public Function Append(line As Line) As Boolean
            If Not line.IsValid Then Return False
            m_segments.Add(New LineCurve(line))
            Return True
        End Function

        Public Function Append(arc As Arc) As Boolean
            If Not arc.IsValid Then Return False
            m_segments.Add(New ArcCurve(arc))
            Return True
        End Function

        Public ReadOnly Property SegmentCount As Integer
            Get
                Return m_segments.Count
            End Get
        End Property

        Public Function SegmentCurve(index As Integer) As Curve
            Return m_segments(index)
        End Function

        ''' <summary>
        ''' Each segment spans one unit here; RhinoCommon chains the segments' own domain lengths
        ''' instead.
        ''' </summary>
        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(0, m_segments.Count)
            End Get
        End Property

        Public Overrides Function PointAt(t As Double) As Point3d
            If m_segments.Count = 0 Then Return Point3d.Unset
            Dim k = CInt(Math.Max(0, Math.Min(m_segments.Count - 1, Math.Floor(t))))
            Dim seg = m_segments(k)
            Return seg.PointAt(seg.Domain.ParameterAt(t - k))
        End Function

        Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            Dim ok = True
            For Each seg In m_segments
                ok = seg.Transform(xform) AndAlso ok
            Next
            Return ok
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim bb = BoundingBox.Empty
            For Each seg In m_segments
                bb.Union(seg.GetBoundingBox(accurate))
            Next
            Return bb
        End Function

        Public Overrides Function DuplicateCurve() As Curve
            Dim pc As New PolyCurve()
            For Each seg In m_segments
                pc.Append(seg)
            Next
            Return pc
        End Function
    End Class
End Namespace
