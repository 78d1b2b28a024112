' Stand-in for the host kernel's Rhino.Geometry.Box, written from its callers.
Namespace Rhino.Geometry
    ''' <summary>A default Box is invalid.</summary>
    Public Structure Box
        ''' <summary>
        ''' Plane, X, Y and Z are public fields in this stub; RhinoCommon's Box exposes them as
        ''' properties.
        ''' </summary>
        Public Plane As Rhino.Geometry.Plane, X As Interval, Y As Interval, Z As Interval

        Public Sub New(bbox As BoundingBox)
            Me.New(Rhino.Geometry.Plane.WorldXY, New Interval(bbox.Min.X, bbox.Max.X), New Interval(bbox.Min.Y, bbox.Max.Y), New Interval(bbox.Min.Z, bbox.Max.Z))
        End Sub

        Public Sub New(basePlane As Rhino.Geometry.Plane, xSize As Interval, ySize As Interval, zSize As Interval)
            Plane = basePlane : X = xSize : Y = ySize : Z = zSize
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso X.IsValid AndAlso Y.IsValid AndAlso Z.IsValid
            End Get
        End Property

        Public ReadOnly Property Volume As Double
            Get
                Return Math.Abs(X.Length * Y.Length * Z.Length)
            End Get
        End Property

        Public Sub Inflate(amount As Double)
            Inflate(amount, amount, amount)
        End Sub

        Public Sub Inflate(xAmount As Double, yAmount As Double, zAmount As Double)
            X = Grow(X, xAmount) : Y = Grow(Y, yAmount) : Z = Grow(Z, zAmount)
        End Sub

        Private Shared Function Grow(i As Interval, a As Double) As Interval
            Return If(i.T0 <= i.T1, New Interval(i.T0 - a, i.T1 + a), New Interval(i.T0 + a, i.T1 - a))
        End Function

        ''' <summary>Normalised parameters, 0..1 along each interval.</summary>
        Public Function PointAt(x As Double, y As Double, z As Double) As Point3d
            Return Plane.PointAt(Me.X.ParameterAt(x), Me.Y.ParameterAt(y), Me.Z.ParameterAt(z))
        End Function

        Public Function GetCorners() As Point3d()
            Return {PointAt(0, 0, 0), PointAt(1, 0, 0), PointAt(1, 1, 0), PointAt(0, 1, 0),
                    PointAt(0, 0, 1), PointAt(1, 0, 1), PointAt(1, 1, 1), PointAt(0, 1, 1)}
        End Function

        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                Return New BoundingBox(GetCorners())
            End Get
        End Property
    End Structure
End Namespace
