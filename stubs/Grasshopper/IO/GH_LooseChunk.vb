' Stand-in for the host's GH_IO.Serialization (writer, reader, in-memory chunk), written from its callers.
Namespace GH_IO.Serialization

    ''' <summary>
    ''' Only the boolean setter is imitated here, whereas the real GH_IWriter also writes integers,
    ''' doubles, strings and many other item types.
    ''' </summary>
    Public Interface GH_IWriter
        Sub SetBoolean(itemName As String, itemValue As Boolean)
    End Interface

    Public Interface GH_IReader
        Function ItemExists(itemName As String) As Boolean
        Function GetBoolean(itemName As String) As Boolean
    End Interface

    ''' <summary>A named chunk held in memory: write a component into it, then read it back.</summary>
    Public Class GH_LooseChunk
        Implements GH_IWriter, GH_IReader

        Private ReadOnly m_name As String
        Private ReadOnly m_items As New Dictionary(Of String, Object)

        Public Sub New(name As String)
            m_name = name
        End Sub

        Public Sub SetBoolean(itemName As String, itemValue As Boolean) Implements GH_IWriter.SetBoolean
            m_items(itemName) = itemValue
        End Sub

        Public Function ItemExists(itemName As String) As Boolean Implements GH_IReader.ItemExists
            Return m_items.ContainsKey(itemName)
        End Function

        Public Function GetBoolean(itemName As String) As Boolean Implements GH_IReader.GetBoolean
            Return CBool(Item(itemName))
        End Function

        Private Function Item(itemName As String) As Object
            If Not m_items.ContainsKey(itemName) Then
                Throw New KeyNotFoundException(String.Format("Item '{0}' is not in chunk '{1}'", itemName, m_name))
            End If
            Return m_items(itemName)
        End Function
    End Class

End Namespace
