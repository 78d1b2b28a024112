' Stand-in for the host kernel's Rhino.Geometry.Vector3d, written from its callers.
Namespace Rhino.Geometry
    Public Structure Vector3d
        Public X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)
        Public Shared ReadOnly Zero As New Vector3d(0, 0, 0)
        Public Shared ReadOnly Unset As New Vector3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)

        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(X) AndAlso RhinoMath.IsValidDouble(Y) AndAlso RhinoMath.IsValidDouble(Z)
            End Get
        End Property

        Public ReadOnly Property IsZero As Boolean
            Get
                Return X = 0 AndAlso Y = 0 AndAlso Z = 0
            End Get
        End Property

        Public ReadOnly Property SquareLength As Double
            Get
                Return X * X + Y * Y + Z * Z
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                ' The squares are summed directly, so components of about 1e155 or more overflow
                ' to infinity. RhinoCommon's Length scales by the largest component first and
                ' stays finite there.
                Return Math.Sqrt(SquareLength)
            End Get
        End Property

        Public Function Unitize() As Boolean
            Dim l = Length
            If Not IsValid OrElse l <= RhinoMath.ZeroTolerance Then Return False
            X /= l : Y /= l : Z /= l
            Return True
        End Function

        ''' <summary>Right-hand rotation, angle in radians.</summary>
        Public Function Rotate(angle As Double, axis As Vector3d) As Boolean
            If Not axis.Unitize() Then Return False
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Set3(c * Me + s * CrossProduct(axis, Me) + ((1 - c) * (axis * Me)) * axis)
            Return True
        End Function

        Private Sub Set3(v As Vector3d)
            X = v.X : Y = v.Y : Z = v.Z
        End Sub

        Public Shared Function CrossProduct(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, f As Double) As Vector3d
            Return New Vector3d(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator *(f As Double, a As Vector3d) As Vector3d
            Return New Vector3d(a.X * f, a.Y * f, a.Z * f)
        End Operator
        ''' <summary>Dot product.</summary>
        Public Shared Operator *(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator
        Public Shared Operator /(a As Vector3d, f As Double) As Vector3d
            Return New Vector3d(a.X / f, a.Y / f, a.Z / f)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
    End Structure
End Namespace
