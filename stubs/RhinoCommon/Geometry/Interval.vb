' Stand-in for the host kernel's Rhino.Geometry.Interval, written from its callers.
Namespace Rhino.Geometry
    Public Structure Interval
        ''' <summary>
        ''' T0 and T1 are public fields in this stub; RhinoCommon's Interval exposes them as
        ''' properties.
        ''' </summary>
        Public T0 As Double, T1 As Double

        Public Sub New(t0 As Double, t1 As Double)
            Me.T0 = t0 : Me.T1 = t1
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return T1 - T0
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(T0) AndAlso RhinoMath.IsValidDouble(T1)
            End Get
        End Property
        Public ReadOnly Property IsSingleton As Boolean
            Get
                Return IsValid AndAlso T0 = T1
            End Get
        End Property
        Public ReadOnly Property IsIncreasing As Boolean
            Get
                Return IsValid AndAlso T0 < T1
            End Get
        End Property

        Public Function ParameterAt(t As Double) As Double
            Return If(t = 1, T1, (1 - t) * T0 + t * T1)
        End Function

        Public Function ParameterIntervalAt(normalized As Interval) As Interval
            Return New Interval(ParameterAt(normalized.T0), ParameterAt(normalized.T1))
        End Function

        ''' <summary>UnsetValue for a singleton.</summary>
        Public Function NormalizedParameterAt(value As Double) As Double
            Return If(T1 = T0, RhinoMath.UnsetValue, (value - T0) / (T1 - T0))
        End Function

        Public Function MakeIncreasing() As Boolean
            If T0 > T1 Then
                Dim t = T0 : T0 = T1 : T1 = t
            End If
            Return IsIncreasing
        End Function
    End Structure
End Namespace
