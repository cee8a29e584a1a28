''' <summary>
''' Carries the changes from one automation pass over stored user memories: deletions by id, by kind
''' or all, memories to upsert, kinds to replace, scope and summary.
''' </summary>
Public Class KnowledgeMemoryAutomationResult
    Public Property DeleteAll As Boolean
    Public Property DeleteMemoryIds As List(Of String) = New List(Of String)
    Public Property DeleteKinds As List(Of String) = New List(Of String)
    Public Property MemoriesToUpsert As List(Of KnowledgeUserMemory) = New List(Of KnowledgeUserMemory)
    Public Property ReplaceKinds As List(Of String) = New List(Of String)
    Public Property Scope As String = "profile"
    Public Property Summary As String = ""
End Class
