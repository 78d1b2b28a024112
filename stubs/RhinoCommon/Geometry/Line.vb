' Stand-in for the host kernel's Rhino.Geometry.Line, written from its callers.
Namespace Rhino.Geometry
    Public Structure Line
        Public [From] As Point3d, [To] As Point3d

        Public Sub New([from] As Point3d, [to] As Point3d)
            Me.From = [from] : Me.To = [to]
        End Sub

        Public Sub New([from] As Point3d, span As Vector3d)
            Me.From = [from] : Me.To = [from] + span
        End Sub

        Public Shared ReadOnly Unset As New Line(Point3d.Unset, Point3d.Unset)

        ''' <summary>
        ''' Read-only in this stub, unlike RhinoCommon, where FromX, FromY, ToX and ToY can also be
        ''' set.
        ''' </summary>
        Public ReadOnly Property FromX As Double
            Get
                Return From.X
            End Get
        End Property
        Public ReadOnly Property FromY As Double
            Get
                Return From.Y
            End Get
        End Property
        Public ReadOnly Property ToX As Double
            Get
                Return [To].X
            End Get
        End Property
        Public ReadOnly Property ToY As Double
            Get
                Return [To].Y
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return From.IsValid AndAlso [To].IsValid AndAlso From <> [To]
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3d
            Get
                Return [To] - From
            End Get
        End Property

        Public ReadOnly Property UnitTangent As Vector3d
            Get
                Dim d = Direction
                If Not d.Unitize() Then Return Vector3d.Zero
                Return d
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return From.DistanceTo([To])
            End Get
        End Property

        Public Function PointAt(t As Double) As Point3d
            Return If(t = 1, [To], From + t * Direction)
        End Function

        ''' <summary>Parameter of the closest point on the infinite line.</summary>
        Public Function ClosestParameter(pt As Point3d) As Double
            Dim d = Direction
            Dim l2 = d.SquareLength
            Return If(l2 = 0, 0.0, ((pt - From) * d) / l2)
        End Function

        Public Function Transform(xform As Rhino.Geometry.Transform) As Boolean
            From = xform * From
            [To] = xform * [To]
            Return xform.IsValid
        End Function
    End Structure
End Namespace
