Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

''' <summary>
''' The host's part in the tests: puts data into a component's inputs, solves it and reads the results.
''' </summary>
Module Host

    ''' <summary>
    ''' Puts each value into the input at its position (a list input takes a list; Nothing leaves the
    ''' input empty) and solves.
    ''' </summary>
    Function Run(Of T As GH_Component)(component As T, ParamArray inputs As Object()) As T
        For i As Integer = 0 To inputs.Length - 1
            Dim param As IGH_Param = component.Params.Input(i)
            param.ClearData()
            If inputs(i) Is Nothing Then Continue For
            If param.Access = GH_ParamAccess.list Then
                param.AddVolatileDataList(New GH_Path(0), DirectCast(inputs(i), IEnumerable))
            Else
                param.AddVolatileData(New GH_Path(0), 0, inputs(i))
            End If
        Next
        component.ExpireSolution(True)
        Return component
    End Function

    ''' <summary>
    ''' The values of an output in order, Nothing for an empty slot.
    ''' </summary>
    Function Values(component As GH_Component, index As Integer) As List(Of Object)
        Return component.Params.Output(index).VolatileData.AllData(False).Select(Function(g) If(g Is Nothing, Nothing, g.ScriptVariable())).ToList()
    End Function

    Function Value(Of T)(component As GH_Component, index As Integer) As T
        Return DirectCast(Values(component, index).Single(), T)
    End Function

    Function Messages(component As GH_Component, level As GH_RuntimeMessageLevel) As List(Of String)
        Return component.RuntimeMessages(level).ToList()
    End Function

End Module
