' Stand-in for the host kernel's Rhino.Geometry.Arc and ArcCurve, written from their callers.
Namespace Rhino.Geometry
    ''' <summary>Centre at Plane.Origin, from Plane.XAxis sweeping Angle radians about Plane.ZAxis.</summary>
    Public Structure Arc
        ''' <summary>
        ''' Plane, Radius and Angle are public fields in this stub; RhinoCommon's Arc exposes them
        ''' as properties.
        ''' </summary>
        Public Plane As Rhino.Geometry.Plane, Radius As Double, Angle As Double

        ''' <summary>From startPoint through interiorPoint to endPoint; invalid when collinear.</summary>
        Public Sub New(startPoint As Point3d, interiorPoint As Point3d, endPoint As Point3d)
            Dim u = interiorPoint - startPoint, v = endPoint - startPoint
            Dim n = Vector3d.CrossProduct(u, v)
            Dim n2 = n.SquareLength
            If Not n2 > RhinoMath.ZeroTolerance * u.SquareLength * v.SquareLength Then Return
            Dim c = startPoint + (u.SquareLength * Vector3d.CrossProduct(v, n) + v.SquareLength * Vector3d.CrossProduct(n, u)) / (2 * n2)
            Dim x = startPoint - c
            Radius = x.Length
            Plane = New Rhino.Geometry.Plane(c, x, Vector3d.CrossProduct(n, x))
            Dim e = endPoint - c
            Angle = Math.Atan2(e * Plane.YAxis, e * Plane.XAxis)
            If Angle <= 0 Then Angle += 2 * Math.PI
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso Radius > RhinoMath.ZeroTolerance AndAlso Angle > 0 AndAlso Angle <= 2 * Math.PI
            End Get
        End Property

        Public Function PointAt(t As Double) As Point3d
            Return Plane.PointAt(Radius * Math.Cos(t), Radius * Math.Sin(t))
        End Function

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(Angle)
            End Get
        End Property
    End Structure

    Public Class ArcCurve
        Inherits Curve

        Public Property Arc As Arc

        Public Sub New(arc As Arc)
            Me.Arc = arc
        End Sub

        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(0, Arc.Angle)
            End Get
        End Property

        Public Overrides Function PointAt(t As Double) As Point3d
            Return Arc.PointAt(t)
        End Function

        ''' <summary>Rebuilds the arc through the moved start, middle and end.</summary>
        Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            Dim a = Arc
            Dim full = a.Angle >= 2 * Math.PI - RhinoMath.SqrtEpsilon
            Dim s = xform * a.StartPoint, m = xform * a.PointAt(a.Angle / If(full, 4, 2)), e = xform * a.PointAt(If(full, a.Angle / 2, a.Angle))
            Dim b = New Arc(s, m, e)
            If Not b.IsValid Then Return False
            If full Then b.Angle = 2 * Math.PI
            Arc = b
            Return True
        End Function

        ''' <summary>
        ''' The accurate argument is ignored, and the box always comes from the endpoints plus each
        ''' axis extreme that falls inside the sweep; RhinoCommon may return a looser estimate when
        ''' accurate is False.
        ''' </summary>
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim a = Arc
            Dim bb As New BoundingBox({a.StartPoint, a.EndPoint})
            Dim xs() As Double = {a.Plane.XAxis.X, a.Plane.XAxis.Y, a.Plane.XAxis.Z}
            Dim ys() As Double = {a.Plane.YAxis.X, a.Plane.YAxis.Y, a.Plane.YAxis.Z}
            For k = 0 To 2
                Dim t0 = Math.Atan2(ys(k), xs(k))
                For Each t In {t0, t0 + Math.PI, t0 + 2 * Math.PI, t0 + 3 * Math.PI}
                    If t >= 0 AndAlso t <= a.Angle Then bb.Union(a.PointAt(t))
                Next
            Next
            Return bb
        End Function

        Public Overrides Function DuplicateCurve() As Curve
            Return New ArcCurve(Arc)
        End Function
    End Class
End Namespace
