' Stand-in for the host's Grasshopper.Kernel.IGH_DataAccess and its implementation, written from its callers.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

    ''' <summary>What SolveInstance reads its inputs from and writes its outputs to.</summary>
    Public Interface IGH_DataAccess
        ''' <summary>The first item of input index. False, leaving destination as it was, when there is none or it is null.</summary>
        Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean
        ''' <summary>Replaces list's contents with every item of input index. False, leaving list as it was, when there is no data.</summary>
        Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean
        ''' <summary>Output index becomes the single item data (Nothing gives a null slot) in branch {0}.</summary>
        Function SetData(index As Integer, data As Object) As Boolean
        ''' <summary>Output index becomes the items of data in branch {0}; Nothing sets no data.</summary>
        Function SetDataList(index As Integer, data As IEnumerable) As Boolean
        ''' <summary>Output index becomes a copy of every branch of tree, empty ones included.</summary>
        Function SetDataTree(index As Integer, tree As IGH_DataTree) As Boolean
        ''' <summary>The path output index is written at: {0}, as there is one solution.</summary>
        Function ParameterTargetPath(index As Integer) As GH_Path
        Function Util_CountNullRefs(Of T)(list As List(Of T)) As Integer
        Function Util_CountNonNullRefs(Of T)(list As List(Of T)) As Integer
        ''' <summary>A copy of list without the null entries; list itself is unchanged.</summary>
        Function Util_RemoveNullRefs(Of T)(list As List(Of T)) As List(Of T)
    End Interface

    Friend NotInheritable Class GH_DataAccess
        Implements IGH_DataAccess

        Private ReadOnly m_owner As GH_Component

        Friend Sub New(owner As GH_Component)
            m_owner = owner
        End Sub

        Private Function Items(index As Integer) As List(Of IGH_Goo)
            Return DirectCast(m_owner.Params.Input(index), GH_Param).CollectedData.AllData()
        End Function

        Private Function Output(index As Integer) As IGH_Param
            Dim p = m_owner.Params.Output(index)
            p.ClearData()
            Return p
        End Function

        ''' <summary>
        ''' The goo itself when it is a T, else its plain value (a copy for geometry held by reference),
        ''' converted the way Visual Basic converts numbers. A failed conversion is reported as an Error.
        ''' </summary>
        Private Function Convert(Of T)(goo As IGH_Goo, ByRef value As T) As Boolean
            If TypeOf goo Is T Then
                value = DirectCast(CObj(goo), T)
                Return True
            End If
            Dim v As Object = goo.Duplicate().ScriptVariable()
            Try
                value = If(TypeOf v Is T, DirectCast(v, T), CTypeDynamic(Of T)(v))
                Return True
            Catch ex As InvalidCastException
                m_owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Data conversion failed from {0} to {1}", goo.TypeName, GetType(T).Name))
                Return False
            End Try
        End Function

        Public Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
            Dim data = Items(index)
            If data.Count = 0 OrElse data(0) Is Nothing Then Return False
            Dim value As T = Nothing
            If Not Convert(data(0), value) Then Return False
            destination = value
            Return True
        End Function

        ''' <summary>Null items become Nothing entries, or are left out when T is a structure.</summary>
        Public Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
            Dim data = Items(index)
            If data.Count = 0 Then Return False
            list.Clear()
            For Each goo In data
                Dim value As T = Nothing
                If goo Is Nothing Then
                    If Not GetType(T).IsValueType Then list.Add(value)
                ElseIf Convert(goo, value) Then
                    list.Add(value)
                End If
            Next
            Return True
        End Function

        Public Function SetData(index As Integer, data As Object) As Boolean Implements IGH_DataAccess.SetData
            Output(index).AddVolatileData(New GH_Path(0), 0, data)
            Return True
        End Function

        Public Function SetDataList(index As Integer, data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
            Dim p = Output(index)
            If data Is Nothing Then Return False
            p.AddVolatileDataList(New GH_Path(0), data)
            Return True
        End Function

        Public Function SetDataTree(index As Integer, tree As IGH_DataTree) As Boolean Implements IGH_DataAccess.SetDataTree
            Dim p = Output(index)
            If tree Is Nothing Then Return False
            For Each path In tree.Paths
                p.AddVolatileDataList(path, tree.Branch(path))
            Next
            Return True
        End Function

        Public Function ParameterTargetPath(index As Integer) As GH_Path Implements IGH_DataAccess.ParameterTargetPath
            Return New GH_Path(0)
        End Function

        Public Function Util_CountNullRefs(Of T)(list As List(Of T)) As Integer Implements IGH_DataAccess.Util_CountNullRefs
            Return list.Where(Function(x) x Is Nothing).Count()
        End Function

        Public Function Util_CountNonNullRefs(Of T)(list As List(Of T)) As Integer Implements IGH_DataAccess.Util_CountNonNullRefs
            Return list.Where(Function(x) x IsNot Nothing).Count()
        End Function

        Public Function Util_RemoveNullRefs(Of T)(list As List(Of T)) As List(Of T) Implements IGH_DataAccess.Util_RemoveNullRefs
            Return list.Where(Function(x) x IsNot Nothing).ToList()
        End Function
    End Class

End Namespace
