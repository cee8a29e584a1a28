' Keeps, for each chat, a record of the SQL last dispatched for a report run, so that a later
' completion can be matched to the dispatch that caused it. RegisterDispatch admits a record only
' when its conversation instance matches the chat's current context. Upsert then stores a trimmed
' copy and fills in a missing signature, generation or timestamp on that copy. TryTake hands a
' record out once and removes it, and it discards the record instead when the caller's
' conversation instance differs. Records are copied on the way in and out, so no caller holds the
' stored instance.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Concurrent
Imports System.Collections.Generic

Friend NotInheritable Class ReportBuilderRunEvidence
    Public Property ChatId As String = ""
    Public Property ConversationInstanceId As String = ""
    Public Property RunId As String = ""
    Public Property DispatchedSql As String = ""
    Public Property DispatchedSqlSignature As String = ""
    ''' <summary>
    ''' Zero or less means unassigned, and Upsert then draws the next value from the shared counter,
    ''' so each later stored dispatch gets a larger number.
    ''' </summary>
    Public Property DispatchGeneration As Long
    ''' <summary>
    ''' Date.MinValue, the default, means unset, and Upsert replaces it with the current UTC time.
    ''' </summary>
    Public Property DispatchedAtUtc As Date
    Public Property Source As String = ""
End Class

Friend Module ReportBuilderRunEvidenceRegistry

    ''' <summary>
    ''' Shared across all chats and changed only through Interlocked.Increment, so concurrent
    ''' callers each get a distinct value and the first value handed out is 1.
    ''' </summary>
    Private _nextDispatchGeneration As Long = 0
    ''' <summary>
    ''' One record per chat, keyed ordinally and case-sensitively; a newer dispatch for the same
    ''' chat overwrites the older one.
    ''' </summary>
    Private ReadOnly _evidenceByChatId As New ConcurrentDictionary(Of String, ReportBuilderRunEvidence)(StringComparer.Ordinal)

    Public Function NextDispatchGeneration() As Long
        Return Threading.Interlocked.Increment(_nextDispatchGeneration)
    End Function

    Public Sub RegisterDispatch(evidence As ReportBuilderRunEvidence,
                                connectionName As String,
                                parameterNames As IEnumerable(Of String))
        ' Run id, SQL and conversation instance must all be present; incomplete evidence is
        ' dropped without being stored and without an error.
        If evidence Is Nothing OrElse
           String.IsNullOrWhiteSpace(evidence.RunId) OrElse
           String.IsNullOrWhiteSpace(evidence.DispatchedSql) OrElse
           String.IsNullOrWhiteSpace(evidence.ConversationInstanceId) Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        ' Evidence from a conversation instance other than the chat's current one is ignored, so a
        ' dispatch from a replaced conversation can never be matched later.
        If Not BuilderChatContextRegistry.TryGet(evidence.ChatId, context) OrElse context Is Nothing OrElse
           Not String.Equals(context.ConversationInstanceId, evidence.ConversationInstanceId, StringComparison.Ordinal) Then
            Return
        End If

        Upsert(evidence)
        ' Only manual dispatches publish a run_dispatched status here, and the match is exact and
        ' ordinal, so "Manual" would not qualify; other sources are stored silently.
        If String.Equals(evidence.Source, "manual", StringComparison.Ordinal) Then
            ReportBuilderWorkflowStatusService.PublishStatus(
                evidence.ChatId,
                "run_dispatched",
                "You started this report run in VDM. Wait for its host-confirmed completion or failure; do not start another run to watch it.",
                evidence.DispatchedSql,
                "",
                evidence.RunId,
                parameterNames,
                False,
                "",
                "",
                0,
                connectionName,
                False,
                Nothing)
        End If
    End Sub

    Public Sub Upsert(evidence As ReportBuilderRunEvidence)
        ' The raw ChatId is checked here, while the stored key is the trimmed ChatId from the
        ' clone.
        If evidence Is Nothing OrElse String.IsNullOrWhiteSpace(evidence.ChatId) OrElse String.IsNullOrWhiteSpace(evidence.DispatchedSql) Then
            Return
        End If

        ' All defaults below are filled in on the copy, so the caller's object is never modified
        ' or stored.
        Dim clone = CloneEvidence(evidence)
        If String.IsNullOrWhiteSpace(clone.DispatchedSqlSignature) Then
            clone.DispatchedSqlSignature = ReportBuilderSqlAuthority.Signature(clone.DispatchedSql)
        End If
        If clone.DispatchGeneration <= 0 Then
            clone.DispatchGeneration = NextDispatchGeneration()
        End If
        If clone.DispatchedAtUtc = Date.MinValue Then
            clone.DispatchedAtUtc = Date.UtcNow
        End If
        ' The indexer replaces any earlier record for this chat without comparing generations or
        ' times.
        _evidenceByChatId(clone.ChatId) = clone
    End Sub

    Public Function TryTake(chatId As String,
                            conversationInstanceId As String,
                            ByRef evidence As ReportBuilderRunEvidence) As Boolean
        evidence = Nothing
        Dim key = (If(chatId, "")).Trim()
        If String.IsNullOrWhiteSpace(key) Then Return False

        Dim existing As ReportBuilderRunEvidence = Nothing
        If Not _evidenceByChatId.TryGetValue(key, existing) OrElse existing Is Nothing Then
            Return False
        End If

        Dim expectedConversationInstanceId = (If(conversationInstanceId, "")).Trim()
        ' A blank expected id skips this check. On a mismatch the record is discarded only if it
        ' is still the same instance, so a newer dispatch stored in the meantime survives.
        If Not String.IsNullOrWhiteSpace(expectedConversationInstanceId) AndAlso
           Not String.Equals((If(existing.ConversationInstanceId, "")).Trim(), expectedConversationInstanceId, StringComparison.Ordinal) Then
            DirectCast(_evidenceByChatId, ICollection(Of KeyValuePair(Of String, ReportBuilderRunEvidence))).Remove(
                New KeyValuePair(Of String, ReportBuilderRunEvidence)(key, existing))
            Return False
        End If

        ' The record is removed on take, so a dispatch is consumed once. If another caller removed
        ' or replaced it first, this call returns False.
        If Not DirectCast(_evidenceByChatId, ICollection(Of KeyValuePair(Of String, ReportBuilderRunEvidence))).Remove(
            New KeyValuePair(Of String, ReportBuilderRunEvidence)(key, existing)) Then
            Return False
        End If

        evidence = CloneEvidence(existing)
        Return True
    End Function

    Public Sub Clear(chatId As String)
        Dim key = (If(chatId, "")).Trim()
        Dim removed As ReportBuilderRunEvidence = Nothing
        If Not String.IsNullOrWhiteSpace(key) Then
            _evidenceByChatId.TryRemove(key, removed)
        End If
    End Sub

    ''' <summary>
    ''' Trims every string and turns Nothing into an empty string; generation and time are copied as
    ''' they are.
    ''' </summary>
    Private Function CloneEvidence(evidence As ReportBuilderRunEvidence) As ReportBuilderRunEvidence
        If evidence Is Nothing Then Return Nothing
        Return New ReportBuilderRunEvidence With {
            .ChatId = (If(evidence.ChatId, "")).Trim(),
            .ConversationInstanceId = (If(evidence.ConversationInstanceId, "")).Trim(),
            .RunId = (If(evidence.RunId, "")).Trim(),
            .DispatchedSql = (If(evidence.DispatchedSql, "")).Trim(),
            .DispatchedSqlSignature = (If(evidence.DispatchedSqlSignature, "")).Trim(),
            .DispatchGeneration = evidence.DispatchGeneration,
            .DispatchedAtUtc = evidence.DispatchedAtUtc,
            .Source = (If(evidence.Source, "")).Trim()
        }
    End Function

End Module

Friend Module ReportBuilderRunCompletionGuards

    ''' <summary>
    ''' Returns True only when all of these hold: the status kind is run_queued or run_dispatched in
    ''' any case, the evidence run id is non-blank and ordinally equal to the trimmed active run id,
    ''' and the workflow SQL is blank or formatting-equivalent to the dispatched SQL. Example: kind
    ''' "RUN_QUEUED", evidence "r7", active " r7 " and empty workflow SQL give True; an empty
    ''' evidence run id gives False.
    ''' </summary>
    Public Function HasMatchingActiveWorkflowRun(statusKind As String,
                                                 activeRunId As String,
                                                 evidenceRunId As String,
                                                 workflowSql As String,
                                                 dispatchedSql As String) As Boolean
        Dim kind = (If(statusKind, "")).Trim()
        If Not String.Equals(kind, "run_queued", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(kind, "run_dispatched", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        Dim runId = (If(evidenceRunId, "")).Trim()
        If String.IsNullOrWhiteSpace(runId) OrElse
           Not String.Equals(runId, (If(activeRunId, "")).Trim(), StringComparison.Ordinal) Then
            Return False
        End If

        Dim resolvedWorkflowSql = (If(workflowSql, "")).Trim()
        Return String.IsNullOrWhiteSpace(resolvedWorkflowSql) OrElse
               ReportBuilderSqlAuthority.FormattingEquivalent(resolvedWorkflowSql, dispatchedSql)
    End Function

End Module
