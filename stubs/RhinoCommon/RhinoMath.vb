' Stand-in for the host kernel's Rhino.RhinoMath, written from its callers.
Namespace Rhino
    Public NotInheritable Class RhinoMath
        Public Const SqrtEpsilon As Double = 1.490116119384765625E-8
        Public Const ZeroTolerance As Double = 1.0E-12
        Public Const UnsetValue As Double = -1.23432101234321E+308

        Public Shared Function IsValidDouble(x As Double) As Boolean
            Return x <> UnsetValue AndAlso Not Double.IsNaN(x) AndAlso Not Double.IsInfinity(x)
        End Function
    End Class
End Namespace
