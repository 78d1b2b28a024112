' Stand-in for the host kernel's Rhino.Geometry.Rectangle3d, written from its callers.
Namespace Rhino.Geometry
    Public Structure Rectangle3d
        Public Plane As Rhino.Geometry.Plane, X As Interval, Y As Interval

        Public Sub New(plane As Rhino.Geometry.Plane, width As Double, height As Double)
            Me.New(plane, New Interval(0, width), New Interval(0, height))
        End Sub

        Public Sub New(plane As Rhino.Geometry.Plane, xSize As Interval, ySize As Interval)
            Me.Plane = plane : X = xSize : Y = ySize
        End Sub

        Public Shared ReadOnly Unset As New Rectangle3d(Rhino.Geometry.Plane.Unset, New Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue), New Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue))

        ''' <summary>A zero or negative size is still valid.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso X.IsValid AndAlso Y.IsValid
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return X.Length
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Y.Length
            End Get
        End Property

        ''' <summary>0..3 around from (X.T0, Y.T0).</summary>
        Public Function Corner(index As Integer) As Point3d
            Return Plane.PointAt(If(index = 1 OrElse index = 2, X.T1, X.T0), If(index >= 2, Y.T1, Y.T0))
        End Function
    End Structure
End Namespace
