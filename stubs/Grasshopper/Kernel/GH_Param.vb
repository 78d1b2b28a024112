' Stand-in for the host's parameters (Grasshopper.Kernel: IGH_Param, parameter base, GH_ComponentParamServer), written from their callers.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel

    Public Interface IGH_Param
        Property Name As String
        Property NickName As String
        Property Description As String
        Property [Optional] As Boolean
        Property Access As GH_ParamAccess
        Property MutableNickName As Boolean
        ''' <summary>Data put in by a caller (inputs) or set by the last solution (outputs).</summary>
        ReadOnly Property VolatileData As IGH_Structure
        ''' <summary>Sets item index of the branch at path, padding with null slots; data is turned into this parameter's goo.</summary>
        Sub AddVolatileData(path As GH_Path, index As Integer, data As Object)
        ''' <summary>Appends every item to the branch at path (created even when the list is empty).</summary>
        Sub AddVolatileDataList(path As GH_Path, list As IEnumerable)
        Sub ClearData()
    End Interface

    ''' <summary>State shared by every Param_*: names, flags, volatile and persistent data.</summary>
    Public MustInherit Class GH_Param
        Implements IGH_Param

        Private m_volatile As New DataTree(Of IGH_Goo)
        Private m_persistent As New DataTree(Of IGH_Goo)

        Protected Sub New()
            Name = Me.GetType().Name.Replace("Param_", "")
            NickName = Name
            Description = ""
        End Sub

        Public Property Name As String Implements IGH_Param.Name
        Public Property NickName As String Implements IGH_Param.NickName
        Public Property Description As String Implements IGH_Param.Description
        Public Property [Optional] As Boolean Implements IGH_Param.Optional
        Public Property Access As GH_ParamAccess Implements IGH_Param.Access
        Public Property MutableNickName As Boolean = True Implements IGH_Param.MutableNickName

        Public ReadOnly Property VolatileData As IGH_Structure Implements IGH_Param.VolatileData
            Get
                Return m_volatile
            End Get
        End Property

        Public Sub AddVolatileData(path As GH_Path, index As Integer, data As Object) Implements IGH_Param.AddVolatileData
            Dim b = m_volatile.EnsurePath(path)
            While b.Count <= index
                b.Add(Nothing)
            End While
            b(index) = ToGoo(data)
        End Sub

        Public Sub AddVolatileDataList(path As GH_Path, list As IEnumerable) Implements IGH_Param.AddVolatileDataList
            Dim b = m_volatile.EnsurePath(path)
            If list Is Nothing Then Return
            For Each item In list
                b.Add(ToGoo(item))
            Next
        End Sub

        Public Sub ClearData() Implements IGH_Param.ClearData
            m_volatile = New DataTree(Of IGH_Goo)
        End Sub

        ''' <summary>Data used when nothing was put in: one branch {0} holding these values.</summary>
        Public Sub SetPersistentData(ParamArray values() As Object)
            m_persistent = New DataTree(Of IGH_Goo)
            For Each v In values
                m_persistent.Add(ToGoo(v), New GH_Path(0))
            Next
        End Sub

        ''' <summary>What a solution reads: the volatile data if any branch was put in, else the persistent data.</summary>
        Friend ReadOnly Property CollectedData As DataTree(Of IGH_Goo)
            Get
                Return If(m_volatile.BranchCount > 0, m_volatile, m_persistent)
            End Get
        End Property

        ''' <summary>Turns a plain value or goo into this parameter's goo; Nothing stays Nothing.</summary>
        Friend MustOverride Function ToGoo(data As Object) As IGH_Goo
    End Class

    Public MustInherit Class GH_Param(Of T As IGH_Goo)
        Inherits GH_Param

        Friend Overrides Function ToGoo(data As Object) As IGH_Goo
            If data Is Nothing OrElse TypeOf data Is T Then Return DirectCast(data, IGH_Goo)
            Dim value As Object = If(TypeOf data Is IGH_Goo, DirectCast(data, IGH_Goo).ScriptVariable(), data)
            If value Is Nothing Then Return Nothing
            Try
                Return Cast(value)
            Catch ex As InvalidCastException
                Throw New InvalidCastException(String.Format("Data conversion failed from {0} to {1}", value.GetType().Name, Name), ex)
            End Try
        End Function

        ''' <summary>Wraps a plain value; throws InvalidCastException when it is of the wrong kind.</summary>
        Protected MustOverride Function Cast(value As Object) As T
    End Class

    ''' <summary>A component's inputs and outputs, in order.</summary>
    Public Class GH_ComponentParamServer
        Private ReadOnly m_owner As GH_Component

        Friend Sub New(owner As GH_Component)
            m_owner = owner
        End Sub

        Public ReadOnly Property Input As New List(Of IGH_Param)
        Public ReadOnly Property Output As New List(Of IGH_Param)

        Public Function RegisterInputParam(param As IGH_Param) As Boolean
            Return RegisterInputParam(param, Input.Count)
        End Function

        Public Function RegisterInputParam(param As IGH_Param, index As Integer) As Boolean
            Input.Insert(index, param)
            Return True
        End Function

        Public Function RegisterOutputParam(param As IGH_Param) As Boolean
            Return RegisterOutputParam(param, Output.Count)
        End Function

        Public Function RegisterOutputParam(param As IGH_Param, index As Integer) As Boolean
            Output.Insert(index, param)
            Return True
        End Function

        Public Function UnregisterInputParameter(param As IGH_Param) As Boolean
            Return Input.Remove(param)
        End Function

        Public Function UnregisterOutputParameter(param As IGH_Param) As Boolean
            Return Output.Remove(param)
        End Function

        ''' <summary>Tells the component its parameters changed: its old solution is expired (outputs and messages cleared).</summary>
        Public Sub OnParametersChanged()
            m_owner.ExpireSolution(False)
        End Sub
    End Class

End Namespace
