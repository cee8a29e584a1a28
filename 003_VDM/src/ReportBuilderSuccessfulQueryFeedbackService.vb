' Handles a user's answer to a pending offer to save an executed, validated query as reusable
' knowledge for a connection. Free-text replies come in through TryHandleAsync and are matched
' against fixed phrase patterns. Already-classified "accept" or "decline" actions come in through
' TryHandleIntentActionAsync. Both lead either to a save path, which takes the pending capture and
' stores it in the successful-query registry, or to a decline path, which clears it and records a
' negative retrieval outcome. The chat context registry is shared state: it supplies the
' conversation instance id that invalidates stale captures and the latest request stamped on
' approvals, and its LastSuccessfulQueryId is cleared once the offer is resolved.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Threading

Friend NotInheritable Class ReportBuilderSuccessfulQueryFeedbackService
    ''' <summary>
    ''' The whole reply must be one approval phrase, with optional surrounding whitespace and
    ''' trailing . ! or ? marks. For example, "Save it!!" matches, while "save it please" does not.
    ''' </summary>
    Private Shared ReadOnly ApproveSuccessfulQueryPattern As New Regex("^\s*(?:thumbs up|good query|approved|approve it|save it|save this|save that|keep it|remember it|use this query|use that query|this query is good|that query is good)\s*[.!?]*\s*$",
                                                                      RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' An explicit rejection of the query. Any match is treated the same as a declined save.
    ''' </summary>
    Private Shared ReadOnly RejectSuccessfulQueryPattern As New Regex("^\s*(?:thumbs down|bad query|wrong|not right|incorrect|don't save it|do not save it|discard it|forget it|do not use this|don't use this|do not use that|don't use that)\s*[.!?]*\s*$",
                                                                     RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The anchoring keeps "don't save it" from matching the approval phrase "save it". The
    ''' negative patterns are also checked before the approval pattern.
    ''' </summary>
    Private Shared ReadOnly DeclineSavePattern As New Regex("^\s*(?:no|nope|nah|not now|maybe later|skip|leave it|don't save it|do not save it|no thanks)\s*[.!?]*\s*$",
                                                            RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' A null value becomes an empty string, which never matches, so the result is False.
    ''' </summary>
    Friend Shared Function IsExplicitApprovalText(value As String) As Boolean
        Return ApproveSuccessfulQueryPattern.IsMatch((If(value, "")).Trim())
    End Function

    ''' <summary>
    ''' Free-text entry point. A blank connection name or a blank message returns a result with no
    ''' properties set, and no registry is read.
    ''' </summary>
    Public Async Function TryHandleAsync(chatId As String,
                                        connectionName As String,
                                        latestUserMessage As String,
                                        cancellationToken As CancellationToken) As Task(Of ReportBuilderSuccessfulQueryFeedbackResult)
        Dim normalizedRequest As String = (If(latestUserMessage, "")).Trim()
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(normalizedRequest) Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        Return Await TryHandlePendingSuccessfulQueryFeedbackAsync(chatId,
                                                                  connectionName,
                                                                  normalizedRequest,
                                                                  cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Entry point for an intent that has already been classified. The action is trimmed and
    ''' lowercased, so "Accept" and " accept " both select the save path. Blank, "none" or unknown
    ''' actions return a result with no properties set.
    ''' </summary>
    Public Async Function TryHandleIntentActionAsync(chatId As String,
                                                     connectionName As String,
                                                     action As String,
                                                     cancellationToken As CancellationToken) As Task(Of ReportBuilderSuccessfulQueryFeedbackResult)
        Dim normalizedAction As String = (If(action, "")).Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.IsNullOrWhiteSpace(normalizedAction) OrElse
           String.Equals(normalizedAction, "none", StringComparison.OrdinalIgnoreCase) Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        Select Case normalizedAction
            Case "accept"
                ' This path goes straight to TryTakeApproved. It does not first run the peek
                ' checks on row count, validation time and conversation that the text path runs.
                Return Await TrySavePendingSuccessfulQueryAsync(chatId,
                                                               connectionName,
                                                               cancellationToken).ConfigureAwait(False)
            Case "decline"
                Return TryDeclinePendingSuccessfulQuery(chatId, connectionName)
            Case Else
                Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End Select
    End Function

    ''' <summary>
    ''' Peeks at the pending capture without removing it and checks that it is still valid for this
    ''' conversation. The reply is then classified, with negative replies checked first.
    ''' </summary>
    Private Async Function TryHandlePendingSuccessfulQueryFeedbackAsync(chatId As String,
                                                                       connectionName As String,
                                                                       request As String,
                                                                       cancellationToken As CancellationToken) As Task(Of ReportBuilderSuccessfulQueryFeedbackResult)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        Dim pendingQuery As ReportBuilderSuccessfulQueryCapture = Nothing
        ' A capture only qualifies if it returned at least one row and has a validation timestamp.
        ' Otherwise the reply is not treated as feedback, and the capture is left alone.
        If Not ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(chatId, pendingQuery) OrElse
           pendingQuery Is Nothing OrElse
           pendingQuery.ResultRowCount <= 0 OrElse
           Not pendingQuery.ValidatedAtUtc.HasValue Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        ' A capture from a different conversation instance is removed, so that a later "yes"
        ' cannot save a query from an earlier conversation.
        Dim currentConversationInstanceId As String = ResolveCurrentConversationInstanceId(chatId)
        If Not PendingConversationMatches(pendingQuery, currentConversationInstanceId) Then
            ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        ' Negative phrases win over approval. This keeps decline handling in one place,
        ' TryDeclinePendingSuccessfulQuery, which runs its own checks again.
        If RejectSuccessfulQueryPattern.IsMatch(request) OrElse DeclineSavePattern.IsMatch(request) Then
            Return TryDeclinePendingSuccessfulQuery(chatId, connectionName)
        End If

        If ApproveSuccessfulQueryPattern.IsMatch(request) Then
            Return Await TrySavePendingSuccessfulQueryAsync(chatId,
                                                           connectionName,
                                                           cancellationToken).ConfigureAwait(False)
        End If

        ' A reply that is neither approval nor refusal leaves the pending capture untouched, so
        ' the user can still answer later.
        Return New ReportBuilderSuccessfulQueryFeedbackResult()
    End Function

    Private Async Function TrySavePendingSuccessfulQueryAsync(chatId As String,
                                                             connectionName As String,
                                                             cancellationToken As CancellationToken) As Task(Of ReportBuilderSuccessfulQueryFeedbackResult)
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(connectionName) Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        ' Cancellation is only honoured before the capture is taken. Past this point the method
        ' runs to completion, so a taken capture is either stored or put back.
        cancellationToken.ThrowIfCancellationRequested()

        Dim approvedQuery As ReportBuilderSuccessfulQueryCapture = Nothing
        Dim currentConversationInstanceId As String = ResolveCurrentConversationInstanceId(chatId)
        ' The current conversation id is passed in so the registry can refuse a capture from
        ' another conversation instance.
        If Not ReportBuilderPendingSuccessfulQueryRegistry.TryTakeApproved(chatId,
                                                                          approvedQuery,
                                                                          currentConversationInstanceId) OrElse
           approvedQuery Is Nothing Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        ' Stamped before storing, so the saved knowledge carries the user request and its revision
        ' as they stood at approval time. Without a chat context, the capture is stored unchanged.
        StampApprovalContext(chatId, approvedQuery)

        If Not ReportBuilderSuccessfulQueryRegistry.TryCapture(chatId, approvedQuery) Then
            ' If the capture cannot be stored, it is put back into the pending registry. A later
            ' approval can then retry the save instead of losing the query.
            ReportBuilderPendingSuccessfulQueryRegistry.Upsert(chatId, approvedQuery)
            Return New ReportBuilderSuccessfulQueryFeedbackResult With {
                .Handled = True,
                .AssistantMessage = "I could not save that query because the ReportBuilder knowledge handler is not available right now."
            }
        End If

        ' The context's LastSuccessfulQueryId is cleared only after a successful store. A failed
        ' save leaves it set together with the restored pending capture.
        ClearSuccessfulQueryApprovalContext(chatId)
        Await Task.CompletedTask.ConfigureAwait(False)
        Return New ReportBuilderSuccessfulQueryFeedbackResult With {
            .Handled = True,
            .AssistantMessage = "Saved that approved query as successful knowledge for this connection."
        }
    End Function

    ''' <summary>
    ''' Applies the same validity and conversation checks as the text path. A decline with no
    ''' qualifying capture returns a result with no properties set, records no outcome and logs no
    ''' event.
    ''' </summary>
    Private Function TryDeclinePendingSuccessfulQuery(chatId As String,
                                                     connectionName As String) As ReportBuilderSuccessfulQueryFeedbackResult
        If String.IsNullOrWhiteSpace(chatId) Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        Dim pendingQuery As ReportBuilderSuccessfulQueryCapture = Nothing
        If Not ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(chatId, pendingQuery) OrElse
           pendingQuery Is Nothing OrElse
           pendingQuery.ResultRowCount <= 0 OrElse
           Not pendingQuery.ValidatedAtUtc.HasValue Then
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        Dim currentConversationInstanceId As String = ResolveCurrentConversationInstanceId(chatId)
        If Not PendingConversationMatches(pendingQuery, currentConversationInstanceId) Then
            ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
            Return New ReportBuilderSuccessfulQueryFeedbackResult()
        End If

        ' The pending capture and the context link are cleared before the outcome is recorded. The
        ' capture's row count and request revision have already been read into pendingQuery, so
        ' clearing does not lose them.
        ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
        ClearSuccessfulQueryApprovalContext(chatId)
        ' A fixed score of -0.75 marks a user rejection. The capture's UserRequestRevision ties
        ' the outcome to the request revision that produced the query.
        RecordRetrievalOutcome(connectionName:=connectionName,
                              chatId:=chatId,
                              outcomeKind:="user_rejected",
                              outcomeScore:=-0.75,
                              issueSummary:="The user declined saving a validated query as successful knowledge.",
                              resultRowCount:=pendingQuery.ResultRowCount,
                              expectedUserRequestRevision:=pendingQuery.UserRequestRevision)
        ' Logged even when RecordRetrievalOutcome returned early because the connection name was
        ' blank.
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.successful_query_declined",
                                   New With {
                                       .reason = "user_declined_after_execution",
                                       .resultRowCount = pendingQuery.ResultRowCount
                                   },
                                   connectionName,
                                   BridgitChatType.ReportBuilder.ToString())
        Return New ReportBuilderSuccessfulQueryFeedbackResult With {
            .Handled = True,
            .AssistantMessage = "Understood. I will not save that executed query as successful knowledge."
        }
    End Function

    ''' <summary>
    ''' Clears only the LastSuccessfulQueryId field and writes the context back. Nothing happens for
    ''' a blank chat id or a chat without a context.
    ''' </summary>
    Private Shared Sub ClearSuccessfulQueryApprovalContext(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            context.LastSuccessfulQueryId = ""
            BuilderChatContextRegistry.Upsert(context)
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed instance id. It returns an empty string when the chat id is blank, no
    ''' context exists, or the context has no id, and PendingConversationMatches treats an empty id
    ''' as "no constraint".
    ''' </summary>
    Private Shared Function ResolveCurrentConversationInstanceId(chatId As String) As String
        If String.IsNullOrWhiteSpace(chatId) Then
            Return ""
        End If

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            Return (If(context.ConversationInstanceId, "")).Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Copies the context's latest request text, trimmed with null turned into an empty string, and
    ''' its revision onto the capture. The capture is changed in place.
    ''' </summary>
    Private Shared Sub StampApprovalContext(chatId As String,
                                            capture As ReportBuilderSuccessfulQueryCapture)
        If String.IsNullOrWhiteSpace(chatId) OrElse capture Is Nothing Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            capture.ApprovalUserRequest = (If(context.LatestUserRequest, "")).Trim()
            capture.ApprovalUserRequestRevision = context.LatestUserRequestRevision
        End If
    End Sub

    ''' <summary>
    ''' The rules run in order: a null capture never matches, an empty current id always matches,
    ''' and a capture without an id never matches a non-empty current id. Otherwise the ids must be
    ''' equal after trimming, compared ordinally and case-sensitively, despite Option Compare Text.
    ''' For example, "abc" against "ABC" is False.
    ''' </summary>
    Private Shared Function PendingConversationMatches(capture As ReportBuilderSuccessfulQueryCapture,
                                                       conversationInstanceId As String) As Boolean
        If capture Is Nothing Then
            Return False
        End If

        Dim expectedConversationInstanceId As String = (If(conversationInstanceId, "")).Trim()
        If String.IsNullOrWhiteSpace(expectedConversationInstanceId) Then
            Return True
        End If

        Dim pendingConversationInstanceId As String = (If(capture.ConversationInstanceId, "")).Trim()
        If String.IsNullOrWhiteSpace(pendingConversationInstanceId) Then
            Return False
        End If

        Return String.Equals(pendingConversationInstanceId,
                            expectedConversationInstanceId,
                            StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Persists one outcome record per call, tagged with provider kind, provider version and
    ''' environment fingerprint when these can be resolved. A blank connection or chat id means
    ''' nothing is written.
    ''' </summary>
    Private Shared Sub RecordRetrievalOutcome(connectionName As String,
                                             chatId As String,
                                             outcomeKind As String,
                                             outcomeScore As Double,
                                             issueSummary As String,
                                             resultRowCount As Integer,
                                             Optional expectedUserRequestRevision As Long = 0)
        Dim normalizedConnectionName As String = (If(connectionName, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedConnectionName) OrElse
           String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim providerInfo As ReportBuilderProviderInfo = Nothing
        Dim databaseEnvironmentFingerprint As String = ""
        ' Any exception while building the fingerprint or resolving the provider discards provider
        ' info. The outcome is still persisted, with an empty kind and version.
        Try
            ReportBuilderSchemaFingerprintService.TryBuildFingerprint(normalizedConnectionName,
                                                                      providerInfo,
                                                                      databaseEnvironmentFingerprint)
            ' Falls back to the metadata service when fingerprinting succeeded but produced no
            ' provider info.
            If providerInfo Is Nothing Then
                providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(normalizedConnectionName)
            End If
        Catch
            providerInfo = Nothing
        End Try

        ' The conversation instance id is looked up again at write time rather than taken from the
        ' pending capture.
        ReportBuilderKnowledgeOutcomeTracker.PersistLatestOutcome(normalizedConnectionName,
                                                                 chatId,
                                                                 ResolveCurrentConversationInstanceId(chatId),
                                                                 If(providerInfo?.ProviderKind, ""),
                                                                 If(providerInfo?.ProviderVersion, ""),
                                                                 databaseEnvironmentFingerprint,
                                                                 outcomeKind,
                                                                 outcomeScore,
                                                                 issueSummary,
                                                                 resultRowCount,
                                                                 expectedUserRequestRevision)
    End Sub

End Class
