' Stand-in for the host's Grasshopper.GUI.GH_VariableParameterManager, written from its callers.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

    ''' <summary>Handed to IGH_VarParamComponent.ManagerConstructed; holds how new parameters are named.</summary>
    Public Class GH_VariableParameterManager
        Public Property NameConstructor As GH_IncrementalParamNameConstructor
    End Class

End Namespace
