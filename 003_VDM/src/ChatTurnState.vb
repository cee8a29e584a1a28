' Keeps per-chat conversation continuity in memory: the last response id and message list for each
' chat, plus the last response id for each chat-and-stage pair used by agent calls. All three maps
' are concurrent dictionaries with ordinal keys, so lookups are case-sensitive and calls from
' several threads are allowed. Writers ignore blank ids instead of storing them, and readers
' report False for blank keys. Clear is the single teardown path: it drops this module's entries
' for a chat and also tells the voice workflow queue, the response chain and the context block
' reuse service to clear that chat.
Imports System.Collections.Concurrent
Imports Microsoft.Extensions.AI

Public Module ChatTurnState

    Private ReadOnly _lastResponseByChatId As New ConcurrentDictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds a copy of the messages sent in the chat's last turn, kept next to the response id in
    ''' the dictionary above.
    ''' </summary>
    Private ReadOnly _lastMessagesByChatId As New ConcurrentDictionary(Of String, IReadOnlyList(Of ChatMessage))(StringComparer.Ordinal)
    ''' <summary>
    ''' Keys here are composite strings built by BuildAgentStageCompositeKey, so one chat can hold a
    ''' separate response id for each stage.
    ''' </summary>
    Private ReadOnly _lastAgentResponseByChatStage As New ConcurrentDictionary(Of String, String)(StringComparer.Ordinal)

    Public Function TryGetLastResponseId(chatId As String, ByRef lastResponseId As String) As Boolean
        lastResponseId = Nothing
        If String.IsNullOrWhiteSpace(chatId) Then Return False
        Return _lastResponseByChatId.TryGetValue(chatId, lastResponseId)
    End Function

    ''' <summary>
    ''' Replaces only the response id; any message list stored earlier for the chat stays as it was.
    ''' </summary>
    Public Sub SetLastResponseId(chatId As String, responseId As String)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(responseId) Then
            Return
        End If

        _lastResponseByChatId(chatId) = responseId
    End Sub

    Public Function TryGetLastTurnState(chatId As String,
                                       ByRef lastResponseId As String,
                                       ByRef messages As IReadOnlyList(Of ChatMessage)) As Boolean
        lastResponseId = Nothing
        messages = Nothing

        If String.IsNullOrWhiteSpace(chatId) Then
            Return False
        End If

        ' Both lookups always run, so either output may be filled even when the function returns
        ' False because the other entry is missing.
        Dim hasResponseId = _lastResponseByChatId.TryGetValue(chatId, lastResponseId)
        Dim hasMessages = _lastMessagesByChatId.TryGetValue(chatId, messages)
        Return hasResponseId AndAlso hasMessages
    End Function

    Public Sub SetLastTurnState(chatId As String,
                                responseId As String,
                                messages As IReadOnlyList(Of ChatMessage))
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(responseId) OrElse messages Is Nothing Then
            Return
        End If

        _lastResponseByChatId(chatId) = responseId
        ' ToList stores a new list, so later changes to the caller's collection do not alter the
        ' saved turn.
        _lastMessagesByChatId(chatId) = messages.ToList()
    End Sub

    Public Function TryGetLastAgentResponseId(chatId As String,
                                              stageKey As String,
                                              ByRef lastResponseId As String) As Boolean
        lastResponseId = Nothing
        ' Blank chat or stage ids produce an empty key, which makes the check below return False.
        Dim compositeKey = BuildAgentStageCompositeKey(chatId, stageKey)
        If String.IsNullOrWhiteSpace(compositeKey) Then
            Return False
        End If

        Return _lastAgentResponseByChatStage.TryGetValue(compositeKey, lastResponseId)
    End Function

    Public Sub SetLastAgentResponseId(chatId As String,
                                      stageKey As String,
                                      responseId As String)
        Dim compositeKey = BuildAgentStageCompositeKey(chatId, stageKey)
        If String.IsNullOrWhiteSpace(compositeKey) OrElse String.IsNullOrWhiteSpace(responseId) Then
            Return
        End If

        _lastAgentResponseByChatStage(compositeKey) = responseId
    End Sub

    Public Sub Clear(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        DesignerVoiceWorkflowQueue.Remove(chatId)
        DesignerResponseChain.Clear(chatId)
        Dim removedResponseId As String = Nothing
        _lastResponseByChatId.TryRemove(chatId, removedResponseId)
        Dim removedMessages As IReadOnlyList(Of ChatMessage) = Nothing
        _lastMessagesByChatId.TryRemove(chatId, removedMessages)
        ReportBuilderContextBlockReuseService.Clear(chatId)
        ' Composite keys start with the chat id and a pipe, so this prefix selects every stage
        ' entry of the chat; for chat "abc", the key "abc|plan" matches.
        Dim stagePrefix = chatId & "|"
        ' Matching keys are collected into a list first and then removed one at a time, so the set
        ' being removed is fixed before any removal starts.
        Dim matchingKeys = _lastAgentResponseByChatStage.
            Keys.
            Where(Function(key) key.StartsWith(stagePrefix, StringComparison.Ordinal)).
            ToList()
        For Each key In matchingKeys
            Dim removedAgentResponseId As String = Nothing
            _lastAgentResponseByChatStage.TryRemove(key, removedAgentResponseId)
        Next
    End Sub

    Private Function BuildAgentStageCompositeKey(chatId As String, stageKey As String) As String
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(stageKey) Then
            Return String.Empty
        End If

        ' Both parts are trimmed and joined with a pipe, e.g. " abc " and "plan" give "abc|plan".
        Return chatId.Trim() & "|" & stageKey.Trim()
    End Function
End Module
