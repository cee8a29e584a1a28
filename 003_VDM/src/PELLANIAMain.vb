' Handles a user's approve or reject choice on the report builder's query-feedback control in the
' AI chat form, and manages that control's visibility and the chat composer's focus. Feedback is
' normalized, logged, then routed by value. Approval takes the validated pending query from a
' per-chat registry, tries to enrich it, and saves it as history knowledge off the UI thread.
' Rejection records a negative retrieval outcome and a correction, then clears the chat's pending
' query and repair state. Every step keys on the chat id stored in the chat control's Tag, so
' nothing happens while that Tag is empty.
Option Compare Text

Imports System.Text.Json.Serialization
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.XtraEditors
Imports Microsoft.Extensions.AI
Imports System.Web

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' As an Async Sub, callers cannot await it; control returns to the caller at the first Await.
    ''' </summary>
    Private Async Sub OnBuilderAiChatSuccessfulQueryFeedbackSelected(ByVal feedback As String)
        If builderAiChat Is Nothing Then Exit Sub
        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then Exit Sub

        ' Null feedback becomes empty text, and " Approve " becomes "approve"; any value other
        ' than approve or reject matches no Case, so only the log entry is written.
        Dim normalized As String = If(feedback, "").Trim().ToLowerInvariant()
        Dim pendingQuery As ReportBuilderSuccessfulQueryCapture = Nothing
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.successful_query_feedback_received", New With {
            .feedback = normalized
        }, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())

        Select Case normalized
            Case "approve"
                Dim selectedChatId As String = ResolveBuilderChatConversationInstanceId(chatId)
                ' If the registry yields no approved query for this chat and conversation
                ' instance, the attempt is logged as unhandled and the control is hidden with a
                ' status message.
                If Not ReportBuilderPendingSuccessfulQueryRegistry.TryTakeApproved(chatId, pendingQuery, selectedChatId) OrElse pendingQuery Is Nothing Then
                    BridgitChatLogger.LogEvent(chatId, "reportbuilder.successful_query_feedback_unhandled", New With {
                        .feedback = normalized,
                        .reason = "no_validated_pending_query"
                    }, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
                    HideReportBuilderSuccessfulQueryFeedback("No approved query is pending.", "successfulQuery")
                    Exit Sub
                End If

                Await FocusBuilderChatComposerAsync()

                Dim approvedQueryCapture As ReportBuilderSuccessfulQueryCapture = pendingQuery

                ' If enrichment throws, the error is logged and the unenriched pending query is
                ' saved instead, so approval still completes.
                Try
                    Dim orchestrator As New ReportBuilderOpenAiOrchestrator(GlobalVars.VDMSettings.Bridgit_APIKey)
                    approvedQueryCapture = Await orchestrator.EnrichApprovedSuccessfulQueryCaptureAsync(chatId, ResolveReportBuilderValidationConnectionName(chatId), pendingQuery, CancellationToken.None)
                Catch ex As Exception
                    BridgitChatLogger.LogEvent(chatId, "reportbuilder.successful_query_summary_deferred_failed", New With {
                        .[error] = ex.Message
                    }, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
                    approvedQueryCapture = pendingQuery
                End Try

                ' Saving runs on a thread-pool thread through Task.Run, and the composer is
                ' focused again once it finishes.
                Dim historyKnowledgeSaved As Boolean = Await Task.Run(Function()
                                                                          Return RecordReportBuilderHistoryKnowledgePair(chatId, approvedQueryCapture)
                                                                      End Function)
                Await FocusBuilderChatComposerAsync()
                ' The status text reflects whether the knowledge pair was saved.
                If historyKnowledgeSaved Then
                    HideReportBuilderSuccessfulQueryFeedback("Saved as useful query knowledge. Knowledge indexing is running in the background to improve future answers.", "successfulQuery")
                Else
                    HideReportBuilderSuccessfulQueryFeedback("Unable to save query knowledge.", "successfulQuery")
                End If
            Case "reject"
                ' Only a peeked query with at least one result row and a validation time is
                ' recorded; Peek leaves the entry in place until Clear removes it after the
                ' outcome and correction have used it.
                If ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(chatId, pendingQuery) AndAlso pendingQuery IsNot Nothing AndAlso pendingQuery.ResultRowCount > 0 AndAlso pendingQuery.ValidatedAtUtc.HasValue Then
                    ' Passes a fixed negative score together with the row count and request
                    ' revision of the rejected query.
                    RecordReportBuilderRetrievalOutcome(ResolveReportBuilderValidationConnectionName(chatId), chatId, "user_rejected", -0.75, "The user rejected a validated query from the feedback control.", pendingQuery.ResultRowCount, pendingQuery.UserRequestRevision)
                    StoreReportBuilderRejectedQueryCorrection(chatId, pendingQuery)
                    ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
                    ClearReportBuilderPendingRepairForChat(chatId)
                    BridgitChatLogger.LogEvent(chatId, "reportbuilder.successful_query_declined", New With {
                        .source = "user_declined_from_ui",
                        .sql_signature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(pendingQuery.Sql),
                        .user_request = If(pendingQuery.UserRequest, ""),
                        .error_category = "validated_execution",
                        .row_count = pendingQuery.ResultRowCount
                    }, ResolveReportBuilderValidationConnectionName(chatId), BridgitChatType.ReportBuilder.ToString())
                    PromptForReportBuilderRejectedQueryCorrection()
                End If
                ' Runs whether or not a qualifying query was found, so the control is always
                ' dismissed on reject.
                HideReportBuilderSuccessfulQueryFeedback("Query feedback discarded.", "successfulQuery")
        End Select
    End Sub

    ''' <summary>
    ''' Null status text becomes empty, and the empty Catch means a failed WebView update never
    ''' reaches the caller.
    ''' </summary>
    Private Async Function SetReportBuilderSuccessfulQueryFeedbackVisibilityAsync(ByVal visible As Boolean, ByVal statusText As String, ByVal animationMode As String) As Task
        If builderAiChat Is Nothing Then Exit Function
        Try
            Await AiChatWebViewEnhancements.SetReportBuilderSuccessfulQueryFeedbackAsync(builderAiChat, visible, If(statusText, ""), animationMode)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Fire-and-forget wrapper that passes 250 to the focus routine; the short variant below passes
    ''' 75.
    ''' </summary>
    Private Async Sub QueueBuilderChatComposerFocusRestore()
        Await FocusBuilderChatComposerAsync(250)
    End Sub

    Private Async Sub QueueBuilderChatComposerFocusRestoreShort()
        Await FocusBuilderChatComposerAsync(75)
    End Sub
End Class
