' Stand-in for the host's variable-parameter interfaces (Grasshopper.Kernel), written from their callers.
Namespace Grasshopper.Kernel

    ''' <summary>Which parameter a variable-parameter request is about.</summary>
    Public Class GH_VarParamEventArgs
        Inherits EventArgs

        Public Sub New(side As GH_VarParamSide, index As Integer)
            Me.Side = side
            Me.Index = index
        End Sub

        Public ReadOnly Property Side As GH_VarParamSide
        Public ReadOnly Property Index As Integer
    End Class

    ''' <summary>Older variable-parameter scheme: the host asks, constructs, registers, then reports.</summary>
    Public Interface IGH_VarParamComponent
        ReadOnly Property IsInputVariable As Boolean
        ReadOnly Property IsOutputVariable As Boolean
        Function IsVariableParam(e As GH_VarParamEventArgs) As Boolean
        Function ConstructVariable(e As GH_VarParamEventArgs) As IGH_Param
        Sub ManagerConstructed(side As GH_VarParamSide, manager As Grasshopper.GUI.GH_VariableParameterManager)
        Sub ParametersModified(side As GH_VarParamSide)
    End Interface

    ''' <summary>
    ''' Newer scheme. To insert: CanInsertParameter, CreateParameter, Params.RegisterInputParam(p, index),
    ''' VariableParameterMaintenance, Params.OnParametersChanged. Removal mirrors it with DestroyParameter.
    ''' </summary>
    Public Interface IGH_VariableParameterComponent
        Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param
        Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Sub VariableParameterMaintenance()
    End Interface

    ''' <summary>Names new variable parameters from a format and a first number, e.g. ("G{0}", 0).</summary>
    Public Class GH_IncrementalParamNameConstructor
        Public Sub New(format As String, start As Integer)
        End Sub
    End Class

End Namespace
