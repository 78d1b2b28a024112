' Stand-in for the host kernel's Rhino.Geometry.Point3d and Point3f, written from their callers.
Namespace Rhino.Geometry
    Public Structure Point3d
        Public X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Origin As New Point3d(0, 0, 0)
        Public Shared ReadOnly Unset As New Point3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)

        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(X) AndAlso RhinoMath.IsValidDouble(Y) AndAlso RhinoMath.IsValidDouble(Z)
            End Get
        End Property

        Public Function DistanceTo(other As Point3d) As Double
            Return (other - Me).Length
        End Function

        Public Sub Transform(xform As Rhino.Geometry.Transform)
            Dim p = xform * Me
            X = p.X : Y = p.Y : Z = p.Z
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function

        Public Shared Operator +(a As Point3d, b As Point3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator +(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Point3d, f As Double) As Point3d
            Return New Point3d(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator *(f As Double, a As Point3d) As Point3d
            Return New Point3d(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator /(a As Point3d, f As Double) As Point3d
            Return New Point3d(a.X / f, a.Y / f, a.Z / f)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Point3f
        Public X As Single, Y As Single, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure
End Namespace
