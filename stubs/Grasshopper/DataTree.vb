' Stand-in for the host's Grasshopper.DataTree(Of T), written from its callers.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper

    ''' <summary>Branches of items keyed by path, kept in the order the paths were first used.</summary>
    Public Class DataTree(Of T)
        Implements IGH_Structure

        Private ReadOnly m_paths As New List(Of GH_Path)
        Private ReadOnly m_branches As New Dictionary(Of GH_Path, List(Of T))

        ''' <summary>The branch at path, created empty if it does not exist yet.</summary>
        Public Function EnsurePath(path As GH_Path) As List(Of T)
            Dim b As List(Of T) = Nothing
            If Not m_branches.TryGetValue(path, b) Then
                b = New List(Of T)
                m_branches.Add(path, b)
                m_paths.Add(path)
            End If
            Return b
        End Function

        ''' <summary>Adds to the last branch, or to {0} when there is none.</summary>
        Public Sub Add(item As T)
            Add(item, If(m_paths.Count = 0, New GH_Path(0), m_paths(m_paths.Count - 1)))
        End Sub

        Public Sub Add(item As T, path As GH_Path)
            EnsurePath(path).Add(item)
        End Sub

        Public ReadOnly Property Paths As IList(Of GH_Path) Implements IGH_DataTree.Paths
            Get
                Return m_paths.AsReadOnly()
            End Get
        End Property

        ''' <summary>The branch at path, or Nothing.</summary>
        Public Function Branch(path As GH_Path) As List(Of T)
            Dim b As List(Of T) = Nothing
            m_branches.TryGetValue(path, b)
            Return b
        End Function

        Public ReadOnly Property BranchCount As Integer Implements IGH_Structure.PathCount
            Get
                Return m_paths.Count
            End Get
        End Property

        Public ReadOnly Property DataCount As Integer Implements IGH_Structure.DataCount
            Get
                Return m_branches.Values.Sum(Function(b) b.Count)
            End Get
        End Property

        ''' <summary>Every item of every branch, in path order.</summary>
        Public Function AllData() As List(Of T)
            Return m_paths.SelectMany(Function(p) m_branches(p)).ToList()
        End Function

        Private Function IBranch(path As GH_Path) As IList Implements IGH_DataTree.Branch
            Return Branch(path)
        End Function

        Private Function IBranchAt(index As Integer) As IList Implements IGH_Structure.Branch
            Return m_branches(m_paths(index))
        End Function

        Private Function IAllData(skipNulls As Boolean) As IEnumerable(Of IGH_Goo) Implements IGH_Structure.AllData
            Return AllData().Select(Function(x) TryCast(CObj(x), IGH_Goo)).Where(Function(g) Not skipNulls OrElse g IsNot Nothing).ToList()
        End Function
    End Class

End Namespace
