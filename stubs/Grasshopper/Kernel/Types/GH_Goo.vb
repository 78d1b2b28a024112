' Stand-in for the host's goo types (Grasshopper.Kernel.Types), written from their callers.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

    ''' <summary>A value as the host carries it through parameters.</summary>
    Public Interface IGH_Goo
        ReadOnly Property TypeName As String
        ''' <summary>The plain value inside, e.g. a Point3d for a GH_Point.</summary>
        Function ScriptVariable() As Object
        ''' <summary>A copy; geometry held by reference is duplicated as well.</summary>
        Function Duplicate() As IGH_Goo
    End Interface

    Public Interface IGH_GeometricGoo
        Inherits IGH_Goo
        ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
    End Interface

    Public MustInherit Class GH_Goo(Of T)
        Implements IGH_Goo

        Public Property Value As T

        Protected Sub New(value As T)
            Me.Value = value
        End Sub

        ''' <summary>The class name without "GH_": Point, Curve, Number, ...</summary>
        Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
            Get
                ' TypeName here strips the first three characters of the runtime class name, so
                ' GH_Point gives "Point"; in Grasshopper, GH_Goo(Of T) leaves TypeName abstract
                ' and each goo type returns its own name.
                Return Me.GetType().Name.Substring(3)
            End Get
        End Property

        Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
            Return Value
        End Function

        Public Overridable Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            ' Duplicate defaults to a shallow MemberwiseClone here; in Grasshopper, Duplicate is
            ' abstract on GH_Goo(Of T) and each type implements its own copy.
            Return DirectCast(MemberwiseClone(), IGH_Goo)
        End Function

        Public Overrides Function ToString() As String
            Return If(CObj(Value) Is Nothing, "Null " & TypeName, Value.ToString())
        End Function
    End Class

    Public MustInherit Class GH_GeometricGoo(Of T)
        Inherits GH_Goo(Of T)
        Implements IGH_GeometricGoo

        Protected Sub New(value As T)
            MyBase.New(value)
        End Sub

        Public ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox Implements IGH_GeometricGoo.Boundingbox
            Get
                Return If(CObj(Value) Is Nothing, Rhino.Geometry.BoundingBox.Empty, GetBox())
            End Get
        End Property

        Protected MustOverride Function GetBox() As Rhino.Geometry.BoundingBox
    End Class

    Public Class GH_Number
        Inherits GH_Goo(Of Double)
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Integer
        Inherits GH_Goo(Of Integer)
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Boolean
        Inherits GH_Goo(Of Boolean)
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Vector
        Inherits GH_Goo(Of Vector3d)
        Public Sub New(value As Vector3d)
            MyBase.New(value)
        End Sub
    End Class

    Public Class GH_Point
        Inherits GH_GeometricGoo(Of Point3d)
        Public Sub New(value As Point3d)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return New BoundingBox(Value, Value)
        End Function
    End Class

    Public Class GH_Line
        Inherits GH_GeometricGoo(Of Line)
        Public Sub New(value As Line)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return New BoundingBox({Value.From, Value.To})
        End Function
    End Class

    Public Class GH_Plane
        Inherits GH_GeometricGoo(Of Plane)
        Public Sub New(value As Plane)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return New BoundingBox(Value.Origin, Value.Origin)
        End Function
    End Class

    Public Class GH_Rectangle
        Inherits GH_GeometricGoo(Of Rectangle3d)
        Public Sub New(value As Rectangle3d)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return New BoundingBox(Enumerable.Range(0, 4).Select(Function(i) Value.Corner(i)))
        End Function
    End Class

    Public Class GH_Box
        Inherits GH_GeometricGoo(Of Box)
        Public Sub New(value As Box)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return Value.BoundingBox
        End Function
    End Class

    Public Class GH_Curve
        Inherits GH_GeometricGoo(Of Curve)
        Public Sub New(value As Curve)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return Value.GetBoundingBox(True)
        End Function
        Public Overrides Function Duplicate() As IGH_Goo
            Return New GH_Curve(Value?.DuplicateCurve())
        End Function
    End Class

    Public Class GH_Mesh
        Inherits GH_GeometricGoo(Of Mesh)
        Public Sub New(value As Mesh)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return Value.GetBoundingBox(True)
        End Function
        Public Overrides Function Duplicate() As IGH_Goo
            Return New GH_Mesh(Value?.DuplicateMesh())
        End Function
    End Class

    Public Class GH_Brep
        Inherits GH_GeometricGoo(Of Brep)
        Public Sub New(value As Brep)
            MyBase.New(value)
        End Sub
        Protected Overrides Function GetBox() As BoundingBox
            Return Value.GetBoundingBox(True)
        End Function
        Public Overrides Function Duplicate() As IGH_Goo
            Return New GH_Brep(Value?.DuplicateBrep())
        End Function
    End Class

    ''' <summary>A surface output: holds the NurbsSurface or Sphere a component set.</summary>
    Public Class GH_Surface
        Inherits GH_GeometricGoo(Of Object)
        Public Sub New(value As Object)
            MyBase.New(value)
        End Sub
        ''' <summary>
        ''' Grasshopper's GH_Surface wraps a Brep, but this stub holds a Sphere or a NurbsSurface as
        ''' Object, and any other non-null value makes the DirectCast throw.
        ''' </summary>
        Protected Overrides Function GetBox() As BoundingBox
            If TypeOf Value Is Sphere Then Return DirectCast(Value, Sphere).GetBoundingBox()
            Return DirectCast(Value, NurbsSurface).GetBoundingBox(True)
        End Function
    End Class

End Namespace
