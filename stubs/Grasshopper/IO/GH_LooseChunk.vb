' Stand-in for the host's GH_IO.Serialization (writer, reader, in-memory chunk), written from its callers.
Namespace GH_IO.Serialization

    Public Interface GH_IWriter
        Sub SetBoolean(itemName As String, itemValue As Boolean)
        Sub SetString(itemName As String, itemValue As String)
        Sub SetInt32(itemName As String, itemValue As Integer)
        Sub SetDouble(itemName As String, itemValue As Double)
    End Interface

    Public Interface GH_IReader
        Function ItemExists(itemName As String) As Boolean
        Function GetBoolean(itemName As String) As Boolean
        Function GetString(itemName As String) As String
        Function GetInt32(itemName As String) As Integer
        Function GetDouble(itemName As String) As Double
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

        Public Sub SetString(itemName As String, itemValue As String) Implements GH_IWriter.SetString
            m_items(itemName) = itemValue
        End Sub

        Public Sub SetInt32(itemName As String, itemValue As Integer) Implements GH_IWriter.SetInt32
            m_items(itemName) = itemValue
        End Sub

        Public Sub SetDouble(itemName As String, itemValue As Double) Implements GH_IWriter.SetDouble
            m_items(itemName) = itemValue
        End Sub

        Public Function ItemExists(itemName As String) As Boolean Implements GH_IReader.ItemExists
            Return m_items.ContainsKey(itemName)
        End Function

        Public Function GetBoolean(itemName As String) As Boolean Implements GH_IReader.GetBoolean
            Return CBool(Item(itemName))
        End Function

        Public Function GetString(itemName As String) As String Implements GH_IReader.GetString
            Return CStr(Item(itemName))
        End Function

        Public Function GetInt32(itemName As String) As Integer Implements GH_IReader.GetInt32
            Return CInt(Item(itemName))
        End Function

        Public Function GetDouble(itemName As String) As Double Implements GH_IReader.GetDouble
            Return CDbl(Item(itemName))
        End Function

        Private Function Item(itemName As String) As Object
            If Not m_items.ContainsKey(itemName) Then
                Throw New KeyNotFoundException(String.Format("Item '{0}' is not in chunk '{1}'", itemName, m_name))
            End If
            Return m_items(itemName)
        End Function
    End Class

End Namespace
