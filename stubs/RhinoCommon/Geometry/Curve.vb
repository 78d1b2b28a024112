' Stand-in for the host kernel's Rhino.Geometry.Curve, LineCurve and PolylineCurve, written from their callers.
Namespace Rhino.Geometry
    ''' <summary>
    ''' In RhinoCommon, Curve derives from GeometryBase, which supplies Transform, but here Curve
    ''' stands alone and each subclass must supply Transform, GetBoundingBox and DuplicateCurve
    ''' itself.
    ''' </summary>
    Public MustInherit Class Curve
        Public MustOverride ReadOnly Property Domain As Interval
        Public MustOverride Function PointAt(t As Double) As Point3d
        Public MustOverride Function Transform(xform As Rhino.Geometry.Transform) As Boolean
        Public MustOverride Function GetBoundingBox(accurate As Boolean) As BoundingBox
        Public MustOverride Function DuplicateCurve() As Curve

        Public ReadOnly Property PointAtStart As Point3d
            Get
                Return PointAt(Domain.T0)
            End Get
        End Property

        Public ReadOnly Property PointAtEnd As Point3d
            Get
                Return PointAt(Domain.T1)
            End Get
        End Property

        Public Overridable ReadOnly Property IsClosed As Boolean
            Get
                Return PointAtStart.DistanceTo(PointAtEnd) <= RhinoMath.ZeroTolerance
            End Get
        End Property
    End Class

    ''' <summary>A line segment; Domain is [0, length].</summary>
    Public Class LineCurve
        Inherits Curve

        Public Property Line As Line

        Public Sub New(line As Line)
            Me.Line = line
        End Sub

        Public Sub New([from] As Point3d, [to] As Point3d)
            Line = New Line([from], [to])
        End Sub

        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(0, Line.Length)
            End Get
        End Property

        Public Overrides Function PointAt(t As Double) As Point3d
            Dim l = Line.Length
            Return Line.PointAt(If(l = 0, 0.0, t / l))
        End Function

        Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            Dim ln = Line
            Dim ok = ln.Transform(xform)
            Line = ln
            Return ok
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox({Line.From, Line.To})
        End Function

        Public Overrides Function DuplicateCurve() As Curve
            Return New LineCurve(Line)
        End Function
    End Class

    ''' <summary>A polyline; Domain is [0, segment count], segment i on [i, i+1].</summary>
    Public Class PolylineCurve
        Inherits Curve

        Private ReadOnly m_pl As Polyline

        Public Sub New(polyline As Polyline)
            m_pl = If(polyline Is Nothing, New Polyline(), New Polyline(polyline))
        End Sub

        Public ReadOnly Property PointCount As Integer
            Get
                Return m_pl.Count
            End Get
        End Property

        Public Function Point(index As Integer) As Point3d
            Return m_pl(index)
        End Function

        Public Function ToPolyline() As Polyline
            Return m_pl.Duplicate()
        End Function

        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(0, m_pl.SegmentCount)
            End Get
        End Property

        Public Overrides Function PointAt(t As Double) As Point3d
            If m_pl.Count < 2 Then Return If(m_pl.Count = 1, m_pl(0), Point3d.Unset)
            Dim i = CInt(Math.Max(0, Math.Min(m_pl.Count - 2, Math.Floor(t))))
            Return m_pl.SegmentAt(i).PointAt(t - i)
        End Function

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_pl.IsClosed
            End Get
        End Property

        Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            Return m_pl.Transform(xform)
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return m_pl.BoundingBox
        End Function

        Public Overrides Function DuplicateCurve() As Curve
            Return New PolylineCurve(m_pl)
        End Function
    End Class
End Namespace
