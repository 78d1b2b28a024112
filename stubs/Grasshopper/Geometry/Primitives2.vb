' Stand-in for the host's 2D primitives (Line2, LineX, Side2, Vec2, Rectangle2, Region2), written from their callers.
Namespace Grasshopper.Kernel.Geometry

    ''' <summary>Where a point lies seen along a directed line: Left is counter-clockwise of it.</summary>
    Public Enum Side2
        Coincident
        Left
        Right
    End Enum

    ''' <summary>How two lines meet; Point (3) means one crossing, with both parameters valid.</summary>
    Public Enum LineX
        None = 0
        Parallel = 1
        Coincident = 2
        Point = 3
    End Enum

    Public Structure Vec2
        Public x As Double
        Public y As Double

        Public Sub New(x As Double, y As Double)
            Me.x = x
            Me.y = y
        End Sub

        Public Function LengthSquared() As Double
            Return x * x + y * y
        End Function

        ''' <summary>Scales to length 1; False for a zero vector.</summary>
        Public Function Unitize() As Boolean
            Dim l As Double = Math.Sqrt(LengthSquared())
            If l = 0.0 OrElse Double.IsNaN(l) Then Return False
            x /= l
            y /= l
            Return True
        End Function
    End Structure

    ''' <summary>A segment from A to B; its parameter runs 0 at A to 1 at B.</summary>
    Public Structure Line2
        Public Ax, Ay, Bx, By As Double

        Public Sub New(ax As Double, ay As Double, bx As Double, by As Double)
            Me.Ax = ax : Me.Ay = ay : Me.Bx = bx : Me.By = by
        End Sub

        Public Sub New(a As Node2, b As Node2)
            [Set](a, b)
        End Sub

        Public Sub [Set](a As Node2, b As Node2)
            Ax = a.x : Ay = a.y : Bx = b.x : By = b.y
        End Sub

        Public Function PointAt(t As Double) As Node2
            Return New Node2(Ax + t * (Bx - Ax), Ay + t * (By - Ay))
        End Function

        Public Shared Function Side(ax As Double, ay As Double, bx As Double, by As Double, px As Double, py As Double) As Side2
            Dim cross As Double = (bx - ax) * (py - ay) - (by - ay) * (px - ax)
            If cross > 0.0 Then Return Side2.Left
            If cross < 0.0 Then Return Side2.Right
            Return Side2.Coincident
        End Function

        ''' <summary>
        ''' Where the infinite lines through a and b cross: t0 on a, t1 on b (each may lie outside
        ''' 0..1). Point when they cross once; otherwise Parallel, Coincident or None (a zero-length
        ''' line), with t0 = t1 = 0.
        ''' </summary>
        Public Shared Function Intersect(a As Line2, b As Line2, ByRef t0 As Double, ByRef t1 As Double) As LineX
            t0 = 0.0 : t1 = 0.0
            Dim dax As Double = a.Bx - a.Ax, day As Double = a.By - a.Ay
            Dim dbx As Double = b.Bx - b.Ax, dby As Double = b.By - b.Ay
            Dim ex As Double = b.Ax - a.Ax, ey As Double = b.Ay - a.Ay
            Dim la As Double = dax * dax + day * day, lb As Double = dbx * dbx + dby * dby
            If la = 0.0 OrElse lb = 0.0 Then Return LineX.None
            Dim den As Double = dax * dby - day * dbx
            If den * den <= 1.0E-24 * la * lb Then
                Dim off As Double = ex * day - ey * dax
                Return If(off * off <= 1.0E-24 * la * (ex * ex + ey * ey), LineX.Coincident, LineX.Parallel)
            End If
            t0 = (ex * dby - ey * dbx) / den
            t1 = (ex * day - ey * dax) / den
            Return LineX.Point
        End Function
    End Structure

    ''' <summary>An axis-aligned rectangle; New() gives an empty one that Grow fills.</summary>
    Public Class Rectangle2
        Public x_min As Double = Double.PositiveInfinity
        Public x_max As Double = Double.NegativeInfinity
        Public y_min As Double = Double.PositiveInfinity
        Public y_max As Double = Double.NegativeInfinity

        ''' <summary>Grows this rectangle to also cover r.</summary>
        Public Sub Grow(r As Rectangle2)
            x_min = Math.Min(x_min, r.x_min) : x_max = Math.Max(x_max, r.x_max)
            y_min = Math.Min(y_min, r.y_min) : y_max = Math.Max(y_max, r.y_max)
        End Sub

        ''' <summary>
        ''' The point where the segment leaves the rectangle; Nothing when it ends before leaving.
        ''' A segment that starts outside heading away, or misses, gives its own start point.
        ''' </summary>
        Public Function Intersect(line As Line2) As Node2
            Dim t0 As Double = Double.NegativeInfinity, t1 As Double = Double.PositiveInfinity
            Dim d As Double() = {line.Bx - line.Ax, line.By - line.Ay}
            Dim p As Double() = {line.Ax, line.Ay}
            Dim lo As Double() = {x_min, y_min}, hi As Double() = {x_max, y_max}
            For k As Integer = 0 To 1
                If d(k) = 0.0 Then
                    If p(k) < lo(k) OrElse p(k) > hi(k) Then t1 = Double.NegativeInfinity
                Else
                    Dim a As Double = (lo(k) - p(k)) / d(k), b As Double = (hi(k) - p(k)) / d(k)
                    t0 = Math.Max(t0, Math.Min(a, b))
                    t1 = Math.Min(t1, Math.Max(a, b))
                End If
            Next
            If t0 > t1 Then Return line.PointAt(0.0)
            If t1 >= 1.0 Then Return Nothing
            Return line.PointAt(Math.Max(t1, 0.0))
        End Function
    End Class

    ''' <summary>A polygon region; its boundary counts as inside.</summary>
    Public Class Region2
        Private ReadOnly m_pts As List(Of Node2)
        Private ReadOnly m_tol As Double

        Public Sub New(outline As IEnumerable(Of Node2))
            m_pts = outline.Where(Function(n) n IsNot Nothing).ToList()
            Dim size As Double = m_pts.Select(Function(n) Math.Abs(n.x) + Math.Abs(n.y)).DefaultIfEmpty(0.0).Max()
            m_tol = 1.0E-9 * (1.0 + size)
        End Sub

        Public Function Contains(node As Node2) As Boolean
            If node Is Nothing Then Return False
            Dim inside As Boolean = False
            For i As Integer = 0 To m_pts.Count - 1
                Dim a As Node2 = m_pts(i), b As Node2 = m_pts((i + 1) Mod m_pts.Count)
                Dim ab As Vec2 = b - a, an As Vec2 = node - a
                Dim t As Double = If(ab.LengthSquared() = 0.0, 0.0, Math.Max(0.0, Math.Min(1.0, (ab.x * an.x + ab.y * an.y) / ab.LengthSquared())))
                If (an.x - t * ab.x) ^ 2 + (an.y - t * ab.y) ^ 2 <= m_tol * m_tol Then Return True
                If (a.y > node.y) <> (b.y > node.y) AndAlso
                    node.x < a.x + (node.y - a.y) * (b.x - a.x) / (b.y - a.y) Then inside = Not inside
            Next
            Return inside
        End Function
    End Class

End Namespace
