' Keeps one conversation checkpoint per trimmed chat id in an in-memory concurrent dictionary.
' RecordSuccessfulMutation folds each successful apply result into that chat's checkpoint and
' marks it as pending a rebase. TryGetPending hands back the stored checkpoint only while that
' flag is set. ToProviderNeutralContext renders it as a heading plus JSON. MarkConsumed clears the
' flag only for the UpdatedAtUtc value the caller saw.
Imports System.Collections.Concurrent
Imports System.Text.Json

Public NotInheritable Class VisualizeDesignerConversationCheckpoint

    Public Property VerifiedRevision As String = ""
    Public Property CompletedOperations As New List(Of String)
    Public Property OriginalUserRequests As New List(Of String)
    Public Property UnresolvedRequirements As New List(Of String)
    Public Property ValidationOutcomes As New List(Of String)
    Public Property UpdatedAtUtc As DateTime
    Public Property RebasePending As Boolean

End Class

Friend Module VisualizeDesignerConversationCheckpointRegistry

    ''' <summary>
    ''' Keys are compared ordinally, so ids are case-sensitive; every public member trims the id
    ''' before lookup.
    ''' </summary>
    Private ReadOnly Checkpoints As New ConcurrentDictionary(Of String, VisualizeDesignerConversationCheckpoint)(StringComparer.Ordinal)

    Public Sub RecordSuccessfulMutation(chatId As String,
                                         latestUserRequest As String,
                                         contract As VisualizeDesignerAssistantContract,
                                         result As VisualizeDesignerApplyResult)

        ' A null id becomes empty, so blank ids, a missing result or a failed result leave the
        ' registry unchanged.
        Dim normalizedChatId = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedChatId) OrElse
           result Is Nothing OrElse
           Not result.Success Then Return

        ' The first success for a chat builds a fresh checkpoint; later successes are merged into
        ' the stored one.
        Checkpoints.AddOrUpdate(normalizedChatId,
            Function(key) BuildCheckpoint(Nothing, latestUserRequest, contract, result),
            Function(key, current) BuildCheckpoint(current, latestUserRequest, contract, result))

    End Sub

    Private Function BuildCheckpoint(current As VisualizeDesignerConversationCheckpoint,
                                      latestUserRequest As String,
                                      contract As VisualizeDesignerAssistantContract,
                                      result As VisualizeDesignerApplyResult) As VisualizeDesignerConversationCheckpoint

        ' An existing checkpoint is modified and returned as the same object, so its lists keep
        ' growing across mutations.
        Dim checkpoint = If(current, New VisualizeDesignerConversationCheckpoint())
        Dim requestText = If(latestUserRequest, "").Trim()
        ' Duplicates are checked ordinally, so "Add chart" and "add chart" are both kept.
        If Not String.IsNullOrWhiteSpace(requestText) AndAlso
           Not checkpoint.OriginalUserRequests.Contains(requestText, StringComparer.Ordinal) Then
            checkpoint.OriginalUserRequests.Add(requestText)
        End If

        For Each operation In (If(contract?.operations, New List(Of VisualizeDesignerOperation)))
            ' The three parts are joined with colons and only the outer colons are trimmed. For
            ' example, "a", "", "b" gives "a::b", "" "" "x" gives "x", and all-empty parts give
            ' "", which is skipped.
            Dim completed = String.Join(":", {
                If(operation.capabilityId, "").Trim(),
                If(operation.operation, "").Trim(),
                If(operation.itemName, "").Trim()}).Trim(":"c)
            If Not String.IsNullOrWhiteSpace(completed) Then checkpoint.CompletedOperations.Add(completed)
        Next

        ' A contract that has a response kind but no operations records the lowercased kind
        ' instead, so " Answer " becomes "answer".
        If contract IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(contract.responseKind) AndAlso
           (contract.operations Is Nothing OrElse contract.operations.Count = 0) Then
            checkpoint.CompletedOperations.Add(contract.responseKind.Trim().ToLowerInvariant())
        End If

        checkpoint.VerifiedRevision = If(result.StateRevision, "")
        ' UtcNow is read separately here and below, so this log timestamp can differ slightly from
        ' UpdatedAtUtc.
        checkpoint.ValidationOutcomes.Add($"{DateTime.UtcNow:O}: applied {result.AppliedOperationCount} operation(s); host healthy={result.HostHealthy}")
        ' Each successful mutation empties the unresolved list; nothing in this module adds to it.
        checkpoint.UnresolvedRequirements.Clear()
        checkpoint.UpdatedAtUtc = DateTime.UtcNow
        checkpoint.RebasePending = True
        Return checkpoint

    End Function

    ''' <summary>
    ''' Returns the live stored instance rather than a copy. It returns False with Nothing for a
    ''' blank id, an unknown id or a checkpoint that is not pending.
    ''' </summary>
    Public Function TryGetPending(chatId As String, ByRef checkpoint As VisualizeDesignerConversationCheckpoint) As Boolean

        checkpoint = Nothing
        Dim stored As VisualizeDesignerConversationCheckpoint = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse
           Not Checkpoints.TryGetValue(chatId.Trim(), stored) OrElse
           stored Is Nothing OrElse Not stored.RebasePending Then Return False

        checkpoint = stored
        Return True

    End Function

    ''' <summary>
    ''' Works as a compare-and-clear. If another mutation has updated the checkpoint since the
    ''' caller read UpdatedAtUtc, the exact DateTime comparison fails and the flag stays set.
    ''' </summary>
    Public Sub MarkConsumed(chatId As String, expectedUpdatedAtUtc As DateTime)

        Dim stored As VisualizeDesignerConversationCheckpoint = Nothing
        If Not String.IsNullOrWhiteSpace(chatId) AndAlso Checkpoints.TryGetValue(chatId.Trim(), stored) Then
            If stored IsNot Nothing AndAlso stored.UpdatedAtUtc = expectedUpdatedAtUtc Then
                stored.RebasePending = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' A null checkpoint yields an empty string; otherwise it returns two fixed lines followed by
    ''' the JSON, using the shared serializer options.
    ''' </summary>
    Public Function ToProviderNeutralContext(checkpoint As VisualizeDesignerConversationCheckpoint) As String

        If checkpoint Is Nothing Then Return ""
        Return "# Canonical Visualize Designer Conversation Checkpoint" & vbCrLf &
               "This local provider-neutral checkpoint replaces the accumulated provider response chain. It contains no dashboard row payload or credentials." & vbCrLf &
               JsonSerializer.Serialize(checkpoint, VisualizeDesignerJson.Options)

    End Function

    Public Sub Remove(chatId As String)

        Dim removed As VisualizeDesignerConversationCheckpoint = Nothing
        ' An unknown or blank id is a no-op.
        If Not String.IsNullOrWhiteSpace(chatId) Then Checkpoints.TryRemove(chatId.Trim(), removed)

    End Sub

End Module
