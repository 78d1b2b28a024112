' Stand-in for the host's parameter types (Grasshopper.Kernel.Parameters), written from their callers.
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Point
        Inherits GH_Param(Of GH_Point)
        Protected Overrides Function Cast(value As Object) As GH_Point
            Return New GH_Point(CType(value, Point3d))
        End Function
    End Class

    Public Class Param_Vector
        Inherits GH_Param(Of GH_Vector)
        Protected Overrides Function Cast(value As Object) As GH_Vector
            Return New GH_Vector(CType(value, Vector3d))
        End Function
    End Class

    Public Class Param_Number
        Inherits GH_Param(Of GH_Number)
        Protected Overrides Function Cast(value As Object) As GH_Number
            Return New GH_Number(CDbl(value))
        End Function
    End Class

    Public Class Param_Integer
        Inherits GH_Param(Of GH_Integer)
        Protected Overrides Function Cast(value As Object) As GH_Integer
            Return New GH_Integer(CInt(value))
        End Function
    End Class

    Public Class Param_Boolean
        Inherits GH_Param(Of GH_Boolean)
        Protected Overrides Function Cast(value As Object) As GH_Boolean
            Return New GH_Boolean(CBool(value))
        End Function
    End Class

    Public Class Param_Line
        Inherits GH_Param(Of GH_Line)
        Protected Overrides Function Cast(value As Object) As GH_Line
            Return New GH_Line(CType(value, Line))
        End Function
    End Class

    Public Class Param_Plane
        Inherits GH_Param(Of GH_Plane)
        Protected Overrides Function Cast(value As Object) As GH_Plane
            Return New GH_Plane(CType(value, Plane))
        End Function
    End Class

    Public Class Param_Rectangle
        Inherits GH_Param(Of GH_Rectangle)
        Protected Overrides Function Cast(value As Object) As GH_Rectangle
            Return New GH_Rectangle(CType(value, Rectangle3d))
        End Function
    End Class

    Public Class Param_Box
        Inherits GH_Param(Of GH_Box)
        Protected Overrides Function Cast(value As Object) As GH_Box
            Return New GH_Box(CType(value, Box))
        End Function
    End Class

    ''' <summary>Takes a Curve as is; a Polyline or Line becomes a new PolylineCurve or LineCurve.</summary>
    Public Class Param_Curve
        Inherits GH_Param(Of GH_Curve)
        Protected Overrides Function Cast(value As Object) As GH_Curve
            If TypeOf value Is Polyline Then Return New GH_Curve(New PolylineCurve(DirectCast(value, Polyline)))
            If TypeOf value Is Line Then Return New GH_Curve(New LineCurve(DirectCast(value, Line)))
            Return New GH_Curve(CType(value, Curve))
        End Function
    End Class

    Public Class Param_Mesh
        Inherits GH_Param(Of GH_Mesh)
        Protected Overrides Function Cast(value As Object) As GH_Mesh
            Return New GH_Mesh(CType(value, Mesh))
        End Function
    End Class

    Public Class Param_Brep
        Inherits GH_Param(Of GH_Brep)
        Protected Overrides Function Cast(value As Object) As GH_Brep
            Return New GH_Brep(CType(value, Brep))
        End Function
    End Class

    ''' <summary>Takes a NurbsSurface or a Sphere.</summary>
    Public Class Param_Surface
        Inherits GH_Param(Of GH_Surface)
        Protected Overrides Function Cast(value As Object) As GH_Surface
            ' Any other surface, such as a PlaneSurface, is refused here, whereas Grasshopper's
            ' surface parameter accepts every Rhino Surface.
            If TypeOf value Is NurbsSurface OrElse TypeOf value Is Sphere Then Return New GH_Surface(value)
            Throw New InvalidCastException()
        End Function
    End Class

    ''' <summary>Takes any geometry into the goo of its kind.</summary>
    Public Class Param_Geometry
        Inherits GH_Param(Of IGH_GeometricGoo)
        Protected Overrides Function Cast(value As Object) As IGH_GeometricGoo
            If TypeOf value Is Point3d Then Return New GH_Point(CType(value, Point3d))
            If TypeOf value Is Line Then Return New GH_Line(CType(value, Line))
            If TypeOf value Is Plane Then Return New GH_Plane(CType(value, Plane))
            If TypeOf value Is Rectangle3d Then Return New GH_Rectangle(CType(value, Rectangle3d))
            If TypeOf value Is Box Then Return New GH_Box(CType(value, Box))
            If TypeOf value Is Mesh Then Return New GH_Mesh(CType(value, Mesh))
            If TypeOf value Is Brep Then Return New GH_Brep(CType(value, Brep))
            If TypeOf value Is NurbsSurface OrElse TypeOf value Is Sphere Then Return New GH_Surface(value)
            Return DirectCast(New Param_Curve().ToGoo(value), GH_Curve)
        End Function
    End Class

End Namespace
