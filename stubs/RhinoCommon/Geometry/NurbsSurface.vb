' Stand-in for the host kernel's Rhino.Geometry.NurbsSurface: only the sphere that Sphere.ToNurbsSurface gives, answering with sphere math.
Namespace Rhino.Geometry

    ''' <summary>
    ''' A sphere surface. u is the longitude (0 to 2π about world Z from world X) and v the latitude
    ''' (-π/2 to π/2).
    ''' </summary>
    Public Class NurbsSurface
        Private c As Point3d
        Private r As Double

        Friend Sub New(center As Point3d, radius As Double)
            c = center
            r = radius
        End Sub

        Public Function ClosestPoint(testPoint As Point3d, ByRef u As Double, ByRef v As Double) As Boolean
            Dim d = testPoint - c
            u = 0 : v = 0
            If Not testPoint.IsValid Then Return False
            If d.IsZero Then Return True
            u = Math.Atan2(d.Y, d.X)
            If u < 0 Then u += 2 * Math.PI
            v = Math.Atan2(d.Z, Math.Sqrt(d.X * d.X + d.Y * d.Y))
            Return True
        End Function

        Public Function PointAt(u As Double, v As Double) As Point3d
            Return c + NormalAt(u, v) * r
        End Function

        ''' <summary>Outward unit normal.</summary>
        Public Function NormalAt(u As Double, v As Double) As Vector3d
            Return New Vector3d(Math.Cos(v) * Math.Cos(u), Math.Cos(v) * Math.Sin(u), Math.Sin(v))
        End Function

        Public Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New Sphere(c, r).GetBoundingBox()
        End Function
    End Class

End Namespace
