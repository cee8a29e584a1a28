''' <summary>
''' Read access to a connection's knowledge entries and their stored embeddings, as kept in the
''' connection's SQLite retrieval index. Without a name it serves the selected connection.
''' </summary>
Friend NotInheritable Class SqlKnowledgeVectorStore

    Private ReadOnly _connectionName As String

    Public Sub New(Optional connectionName As String = Nothing)
        _connectionName = If(connectionName, "").Trim()
    End Sub

    Public ReadOnly Property ConnectionName As String
        Get
            If _connectionName.Length > 0 Then Return _connectionName
            Return If(GlobalVars.AppConnections?.SelectedConnection, "").Trim()
        End Get
    End Property

    ''' <summary>The indexed entries, or an empty list when the connection has no readable index.</summary>
    Public Function LoadEntries() As List(Of KnowledgeRetrievalIndexEntry)
        If String.IsNullOrWhiteSpace(ConnectionName) Then Return New List(Of KnowledgeRetrievalIndexEntry)()
        Dim index = New ConnectionKnowledgeStore(ConnectionName).LoadRetrievalIndex()
        Return If(index?.Entries, New List(Of KnowledgeRetrievalIndexEntry)()).Where(Function(entry) entry IsNot Nothing).ToList()
    End Function

End Class
