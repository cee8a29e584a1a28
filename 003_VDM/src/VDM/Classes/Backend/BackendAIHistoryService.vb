Imports System.Text.Json.Nodes

Namespace VDM.Classes.Backend

''' <summary>
''' Conversation history for backend AI queries, one store per conversation id, plus the code
''' interpreter container the provider last reported for it. Input arrays are the stored history
''' followed by the new items that are not already in it; nodes are copied, never reparented.
''' </summary>
Module BackendAIHistoryService

    Public NotInheritable Class HistoryStorage
        Public ReadOnly Property History As New List(Of JsonNode)
        Public Property CodeInterpreterContainerId As String = ""
    End Class

    Private ReadOnly StorageLock As New Object()
    Private ReadOnly Storages As New Dictionary(Of String, HistoryStorage)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The conversation later calls refer to; "" is the default conversation.</summary>
    Public Property CurrentConversationId As String = ""

    Public Function GetHistoryStorageForCurrentConversation() As HistoryStorage
        SyncLock StorageLock
            Dim key = If(CurrentConversationId, "")
            Dim storage As HistoryStorage = Nothing
            If Not Storages.TryGetValue(key, storage) Then
                storage = New HistoryStorage()
                Storages(key) = storage
            End If
            Return storage
        End SyncLock
    End Function

    Public Sub ClearCurrentConversationHistory()
        GetHistoryStorageForCurrentConversation().History.Clear()
    End Sub

    Public Sub ClearCodeInterpreterContainerIdForCurrentConversation()
        GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId = ""
    End Sub

    Friend Sub SetCodeInterpreterContainerIdForCurrentConversation(containerId As String)
        If Not String.IsNullOrWhiteSpace(containerId) Then GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId = containerId.Trim()
    End Sub

    Private Sub AddToHistory(items As IEnumerable(Of JsonNode))
        Dim history = GetHistoryStorageForCurrentConversation().History
        For Each item In If(items, Enumerable.Empty(Of JsonNode)())
            If item IsNot Nothing AndAlso Not history.Contains(item) Then history.Add(item)
        Next
    End Sub

    Private Function BuildInputArray(items As IEnumerable(Of JsonNode)) As JsonArray
        Dim history = GetHistoryStorageForCurrentConversation().History
        Dim input As New JsonArray()
        For Each item In history.Concat(If(items, Enumerable.Empty(Of JsonNode)()).Where(Function(node) node IsNot Nothing AndAlso Not history.Contains(node)))
            input.Add(JsonNode.Parse(item.ToJsonString()))
        Next
        Return input
    End Function

    Public Sub AddOpenAITextMessagesToHistory(items As List(Of JsonNode))
        AddToHistory(items)
    End Sub

    Public Function BuildOpenAIInputArray(items As List(Of JsonNode)) As JsonArray
        Return BuildInputArray(items)
    End Function

    ''' <summary>The stored container id, or an automatic container when none is stored yet.</summary>
    Public Function GetOpenAICodeInterpreterContainer(model As String) As JsonNode
        Dim containerId = GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
        If Not String.IsNullOrWhiteSpace(containerId) Then Return JsonValue.Create(containerId)
        Return New JsonObject From {{"type", "auto"}}
    End Function

    ''' <summary>Points every code_interpreter tool in tool (one tool or an array) at the conversation's container.</summary>
    Public Sub AddOpenAICodeInterpreterContainer(tool As JsonNode, model As String)
        For Each item In ToolObjects(tool)
            If String.Equals(item("type")?.ToString(), "code_interpreter", StringComparison.OrdinalIgnoreCase) Then
                item("container") = GetOpenAICodeInterpreterContainer(model)
            End If
        Next
    End Sub

    Public Sub AddClaudePromptToHistory(items As List(Of JsonNode))
        AddToHistory(items)
    End Sub

    Public Function BuildClaudeInputArray(items As List(Of JsonNode)) As JsonArray
        Return BuildInputArray(items)
    End Function

    ''' <summary>The stored container id as a Claude container reference, or Nothing when there is none.</summary>
    Public Function GetClaudeCodeInterpreterContainer() As JsonNode
        Dim containerId = GetHistoryStorageForCurrentConversation().CodeInterpreterContainerId
        If String.IsNullOrWhiteSpace(containerId) Then Return Nothing
        Return JsonValue.Create(containerId)
    End Function

    ''' <summary>Gives the code execution tool its name when the caller's definition has none.</summary>
    Public Sub AddClaudeCodeInterpreterContainer(tool As JsonNode)
        For Each item In ToolObjects(tool)
            If item("name") Is Nothing Then item("name") = "code_execution"
        Next
    End Sub

    Public Sub AddGeminiPromptToHistory(items As List(Of JsonNode))
        AddToHistory(items)
    End Sub

    Public Function BuildGeminiInputArray(items As List(Of JsonNode)) As JsonArray
        Return BuildInputArray(items)
    End Function

    Private Function ToolObjects(tool As JsonNode) As IEnumerable(Of JsonObject)
        If TypeOf tool Is JsonArray Then Return DirectCast(tool, JsonArray).OfType(Of JsonObject)().ToList()
        If TypeOf tool Is JsonObject Then Return {DirectCast(tool, JsonObject)}
        Return Enumerable.Empty(Of JsonObject)()
    End Function

End Module

End Namespace
