''' <summary>
''' Serialized root of the user-memory file: schema number, last save time and memory list.
''' </summary>
Friend NotInheritable Class BridgitUserMemoryProfile

    Public Property SchemaVersion As Integer = 1
    Public Property UpdatedAtUtc As Date = Date.UtcNow
    Public Property Memories As List(Of KnowledgeUserMemory) = New List(Of KnowledgeUserMemory)()

End Class
