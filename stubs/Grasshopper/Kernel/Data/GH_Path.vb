' Stand-in for the host's Grasshopper.Kernel.Data.GH_Path, written from its callers.
Namespace Grasshopper.Kernel.Data

    ''' <summary>Address of a branch in a data tree, e.g. {0;3}. Compared by value.</summary>
    Public Class GH_Path
        Private ReadOnly m_indices As Integer()

        Public Sub New(ParamArray indices() As Integer)
            m_indices = If(indices, New Integer() {}).ToArray()
        End Sub

        Public Function Dimension(level As Integer) As Integer
            Return m_indices(level)
        End Function

        ''' <summary>A new path one level deeper: {0} and 3 give {0;3}.</summary>
        Public Function AppendElement(element As Integer) As GH_Path
            Return New GH_Path(m_indices.Concat({element}).ToArray())
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As GH_Path = TryCast(obj, GH_Path)
            Return other IsNot Nothing AndAlso m_indices.SequenceEqual(other.m_indices)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim h As Integer = 17
            For Each i In m_indices
                h = CInt((h * 31L + i) And Integer.MaxValue)
            Next
            Return h
        End Function

        Public Overrides Function ToString() As String
            Return "{" & String.Join(";", m_indices) & "}"
        End Function
    End Class

End Namespace
