' Stand-in for the host kernel's Rhino.Geometry.Intersect.Intersection (line, plane and curve part), written from its callers.
Imports Rhino.Geometry

Namespace Rhino.Geometry.Intersect
    Partial Public NotInheritable Class Intersection
        Private Sub New()
        End Sub

        ''' <summary>t: line parameter (0 at From, 1 at To) of the crossing. False when parallel.</summary>
        Public Shared Function LinePlane(line As Line, plane As Plane, ByRef t As Double) As Boolean
            Dim d = line.Direction
            Dim n = plane.ZAxis
            Dim dn = d * n
            If Math.Abs(dn) <= RhinoMath.ZeroTolerance * d.Length * n.Length Then Return False
            t = ((plane.Origin - line.From) * n) / dn
            Return True
        End Function

        ''' <summary>A unit segment from the point nearest planeA's origin. False when parallel.</summary>
        Public Shared Function PlanePlane(planeA As Plane, planeB As Plane, ByRef intersectionLine As Line) As Boolean
            Dim na = planeA.ZAxis, nb = planeB.ZAxis
            Dim u = Vector3d.CrossProduct(na, nb)
            Dim u2 = u.SquareLength
            If u2 <= RhinoMath.SqrtEpsilon * RhinoMath.SqrtEpsilon * na.SquareLength * nb.SquareLength Then Return False
            Dim p = planeA.Origin + ((nb * (planeB.Origin - planeA.Origin)) / u2) * Vector3d.CrossProduct(u, na)
            intersectionLine = New Line(p, u / Math.Sqrt(u2))
            Return True
        End Function

        ''' <summary>curveA a LineCurve; curveB lines and arcs. Sorted by ParameterA; an overlap gives its two ends.</summary>
        Public Shared Function CurveCurve(curveA As Curve, curveB As Curve, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            ' Only a LineCurve curveA is intersected, and only with lines, polylines, arcs and
            ' polycurves made of these; any other pair gives Count 0 here, where RhinoCommon
            ' intersects general curves. overlapTolerance is never read.
            Dim events As New List(Of IntersectionEvent)()
            Dim la = TryCast(curveA, LineCurve)
            If la IsNot Nothing AndAlso curveB IsNot Nothing Then
                tolerance = Math.Max(tolerance, RhinoMath.ZeroTolerance)
                Pieces(curveB, la.Line, tolerance, events)
                events.Sort(Function(x, y) x.ParameterA.CompareTo(y.ParameterA))
                ' A hit at a shared vertex is found twice.
                For i = events.Count - 1 To 1 Step -1
                    If events(i).ParameterA - events(i - 1).ParameterA <= tolerance AndAlso
                       events(i).PointB.DistanceTo(events(i - 1).PointB) <= tolerance Then events.RemoveAt(i)
                Next
            End If
            Return New CurveIntersections(events)
        End Function

        Private Shared Sub Pieces(c As Curve, a As Line, tol As Double, events As List(Of IntersectionEvent))
            If TypeOf c Is LineCurve Then
                LineLine(a, DirectCast(c, LineCurve).Line, tol, events)
            ElseIf TypeOf c Is PolylineCurve Then
                Dim pl = DirectCast(c, PolylineCurve).ToPolyline()
                For i = 0 To pl.SegmentCount - 1
                    LineLine(a, pl.SegmentAt(i), tol, events)
                Next
            ElseIf TypeOf c Is ArcCurve Then
                LineArc(a, DirectCast(c, ArcCurve).Arc, tol, events)
            ElseIf TypeOf c Is PolyCurve Then
                Dim pc = DirectCast(c, PolyCurve)
                For i = 0 To pc.SegmentCount - 1
                    Pieces(pc.SegmentCurve(i), a, tol, events)
                Next
            End If
        End Sub

        Private Shared Sub AddHit(a As Line, s As Double, b As Line, t As Double, tol As Double, events As List(Of IntersectionEvent))
            Dim la = a.Length, lb = b.Length
            If s * la < -tol OrElse (s - 1) * la > tol OrElse t * lb < -tol OrElse (t - 1) * lb > tol Then Return
            s = Math.Max(0, Math.Min(1, s)) : t = Math.Max(0, Math.Min(1, t))
            Dim pa = a.PointAt(s), pb = b.PointAt(t)
            If pa.DistanceTo(pb) > tol Then Return
            events.Add(New IntersectionEvent With {.ParameterA = s * la, .PointA = pa, .PointB = pb})
        End Sub

        Private Shared Sub LineLine(a As Line, b As Line, tol As Double, events As List(Of IntersectionEvent))
            Dim d = a.Direction, e = b.Direction, w = a.From - b.From
            Dim dd = d * d, de = d * e, ee = e * e
            If dd = 0 OrElse ee = 0 Then Return
            Dim den = dd * ee - de * de
            If den > RhinoMath.ZeroTolerance * dd * ee Then
                AddHit(a, (de * (e * w) - ee * (d * w)) / den, b, (dd * (e * w) - de * (d * w)) / den, tol, events)
                Return
            End If
            ' Parallel: the ends of a collinear overlap.
            Dim s0 = a.ClosestParameter(b.From), s1 = a.ClosestParameter(b.To)
            If a.PointAt(s0).DistanceTo(b.From) > tol Then Return
            Dim lo = Math.Max(0, Math.Min(s0, s1)), hi = Math.Min(1, Math.Max(s0, s1))
            ' A collinear overlap comes back as one or two plain point events at its ends, whereas
            ' RhinoCommon reports it as a single overlap event.
            For Each s In If(hi - lo > RhinoMath.ZeroTolerance, {lo, hi}, {lo})
                AddHit(a, s, b, b.ClosestParameter(a.PointAt(s)), tol, events)
            Next
        End Sub

        Private Shared Sub LineArc(a As Line, arc As Arc, tol As Double, events As List(Of IntersectionEvent))
            If Not arc.IsValid Then Return
            Dim pl = arc.Plane, r = arc.Radius, h0 = pl.DistanceTo(a.From), h1 = pl.DistanceTo(a.To)
            Dim ss As New List(Of Double)()
            If Math.Abs(h0) > tol OrElse Math.Abs(h1) > tol Then
                If h0 <> h1 Then ss.Add(h0 / (h0 - h1))
            Else
                ' In the arc's plane: |w + s d| = r.
                Dim w = pl.ClosestPoint(a.From) - pl.Origin, d = pl.ClosestPoint(a.To) - pl.Origin - w
                Dim q = d * d
                If q = 0 Then Return
                Dim sm = -(w * d) / q, h2 = (w + sm * d).SquareLength
                If h2 > (r + tol) * (r + tol) Then Return
                Dim half = Math.Sqrt(Math.Max(0, r * r - h2) / q)
                ss.AddRange(If(half * Math.Sqrt(q) <= tol, {sm}, {sm - half, sm + half}))
            End If
            For Each s In ss
                Dim p = a.PointAt(Math.Max(0, Math.Min(1, s))), x = p - pl.Origin
                Dim th = Math.Atan2(x * pl.YAxis, x * pl.XAxis)
                If th < 0 Then th += 2 * Math.PI
                If th > arc.Angle AndAlso (2 * Math.PI - th) * r <= tol Then th -= 2 * Math.PI ' just before the start
                Dim t = Math.Max(0, Math.Min(arc.Angle, th)), pb = arc.PointAt(t), sa = s * a.Length
                If Math.Abs(th - t) * r > tol OrElse sa < -tol OrElse sa > a.Length + tol OrElse p.DistanceTo(pb) > tol Then Continue For
                events.Add(New IntersectionEvent With {.ParameterA = Math.Max(0, Math.Min(a.Length, sa)), .PointA = p, .PointB = pb})
            Next
        End Sub
    End Class

    ''' <summary>Count is 0 on a miss.</summary>
    Public Class CurveIntersections
        Private ReadOnly m_events As List(Of IntersectionEvent)

        Friend Sub New(events As List(Of IntersectionEvent))
            m_events = events
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_events.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IntersectionEvent
            Get
                Return m_events(index)
            End Get
        End Property
    End Class

    Public Class IntersectionEvent
        Public Property ParameterA As Double
        Public Property PointA As Point3d
        Public Property PointB As Point3d
    End Class
End Namespace
