' Keeps one builder chat context per chat id in a thread-safe map with ordinal keys. Upsert fills
' in a missing workspace id, stores the context, registers it as a "query_builder" capability of
' its workspace, and refreshes its pending handoff, while TryGet and Remove read and drop entries.
Imports System.Collections.Concurrent

Public Module BuilderChatContextRegistry

    Private ReadOnly _contexts As New ConcurrentDictionary(Of String, BuilderChatContext)(StringComparer.Ordinal)

    Public Sub Upsert(context As BuilderChatContext)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        If String.IsNullOrWhiteSpace(context.WorkspaceId) Then
            context.WorkspaceId = BridgitWorkspaceContextRegistry.ResolveWorkspaceId(context.ConnectionName, context.ViewName, context.ChatId)
        End If
        ' Last write wins, so a second upsert for the same chat id replaces the stored object.
        _contexts(context.ChatId) = context
        BridgitWorkspaceContextRegistry.RegisterCapability(
            context.WorkspaceId,
            context.ConnectionName,
            context.ViewName,
            "query_builder",
            context.LastResultObservation)
        ' A failed peek clears any handoff left on the context by an earlier upsert.
        Dim pendingHandoff As BridgitWorkspaceHandoff = Nothing
        If BridgitWorkspaceContextRegistry.TryPeekPendingHandoff(context.WorkspaceId, pendingHandoff) Then
            context.PendingWorkspaceHandoff = pendingHandoff
        Else
            context.PendingWorkspaceHandoff = Nothing
        End If
    End Sub

    Public Function TryGet(chatId As String, ByRef context As BuilderChatContext) As Boolean
        context = Nothing
        If String.IsNullOrWhiteSpace(chatId) Then Return False
        Return _contexts.TryGetValue(chatId, context)
    End Function

    Public Sub Remove(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim removed As BuilderChatContext = Nothing
        _contexts.TryRemove(chatId, removed)
    End Sub

End Module
