' Stand-in for the host's data tree interfaces (Grasshopper.Kernel.Data), written from their callers.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data

    ''' <summary>What the host reads from any tree handed to SetDataTree.</summary>
    Public Interface IGH_DataTree
        ReadOnly Property Paths As IList(Of GH_Path)
        Function Branch(path As GH_Path) As IList
    End Interface

    ''' <summary>The data held by a parameter: branches of goo, in the order their paths were made.</summary>
    Public Interface IGH_Structure
        Inherits IGH_DataTree
        ReadOnly Property PathCount As Integer
        ReadOnly Property DataCount As Integer
        Overloads Function Branch(index As Integer) As IList
        Function AllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo)
    End Interface

End Namespace
