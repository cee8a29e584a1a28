' Sends progress and final outcomes of the finished-report designer into its AI chat panel. The
' public progress entry point reads the announce flag, hops onto the UI thread through
' OnFinishedDesignerUiAsync and waits for the publishing task. Both publishers first check that
' designerAiChat is live and its standalone context active, then push updates through
' AiChatWebViewEnhancements using designerChatId and the queue's current request id. Option
' Compare Text makes string equality case-insensitive, so "clarify" and the attachment-id check
' ignore casing.
Option Compare Text

Imports BRATAREX.ReportResources.FinishedReportsAgentResources
Imports DevExpress.AIIntegration.WinForms.Chat
Imports Microsoft.Extensions.AI


Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' isCurrent lets the caller suppress progress from a run that has been superseded.
    ''' </summary>
    Public Async Function ReportFinishedDesignerProgressAsync(progressText As String, isCurrent As Func(Of Boolean)) As Task
        Try
            Dim announce As Boolean = FinishedReportDesignerBridgitRegistry.ShouldAnnounceProgress
            ' The UI helper returns a Task(Of Task): the outer await yields the publishing task
            ' and the inner await waits for it, so its exceptions reach the Catch below.
            Await (Await OnFinishedDesignerUiAsync(Of Task)(Function() PublishFinishedDesignerProgressOnUiAsync(progressText, isCurrent, announce)).ConfigureAwait(False)).ConfigureAwait(False)
        Catch ex As Exception
            ' Failures are only logged, never rethrown, so a progress glitch cannot fail the
            ' designer run.
            BridgitChatLogger.LogEvent(designerChatId, "finished_report_designer.progress_notification_failed", New With {ex.Message}, "", BridgitChatType.FRDesigner.ToString())
        End Try
    End Function


    Private Async Function PublishFinishedDesignerResultOnUiAsync(contract As FinishedReportDesignerAssistantContract, result As FinishedReportDesignerApplyResult) As Task
        If designerAiChat Is Nothing OrElse designerAiChat.IsDisposed OrElse Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(designerAiChat, BridgitChatType.FRDesigner, Me) Then
            Return
        End If

        ' A missing result counts as success, as for an answer-only reply. With result Nothing and
        ' answer "X", the text becomes "X".
        Dim succeeded As Boolean = result Is Nothing OrElse result.Success
        Dim needsClarification As Boolean = contract?.responseKind = "clarify"
        ' Partial means the design applied but the contract says the workflow is not finished.
        Dim isPartial As Boolean = result IsNot Nothing AndAlso result.Success AndAlso contract IsNot Nothing AndAlso Not contract.workflowComplete

        Dim resultText As String = If(result IsNot Nothing,
            If(Not succeeded,
               "I couldn't apply that design. " & If(result?.ErrorMessage, "Check the Designer before continuing."),
               If(contract?.voiceCompletion, "")),
            If(contract?.answer, ""))

        If succeeded AndAlso (needsClarification OrElse isPartial) Then
            ' Joins status markdown and answer with a blank line, dropping null or blank parts.
            resultText = String.Join(vbCrLf & vbCrLf, New String() {result?.StatusMarkdown, contract?.answer}.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
        End If

        If String.IsNullOrWhiteSpace(resultText) Then
            resultText = "The report design is ready."
        End If

        Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceRuntimeContextAsync(designerAiChat, designerChatId, False)

        ' Partial runs still get the completed StatusKind. RunId prefers the queue's request id,
        ' then the result's CandidateId, then a new GUID.
        Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceWorkflowResultAsync(designerAiChat, New ReportBuilderVoiceWorkflowContextUpdate With {
            .ChatId = designerChatId,
            .ResultText = resultText,
            .Disposition = If(succeeded, If(needsClarification, "clarification", If(isPartial, "partial", "completed")), "failed"),
            .RequiresUserAction = succeeded AndAlso needsClarification,
            .RunId = If(String.IsNullOrWhiteSpace(DesignerVoiceWorkflowQueue.CurrentRequestId(designerChatId)),
                        If(String.IsNullOrWhiteSpace(result?.CandidateId), Guid.NewGuid().ToString("N"), result.CandidateId),
                        DesignerVoiceWorkflowQueue.CurrentRequestId(designerChatId)),
            .StatusKind = If(succeeded, If(needsClarification, "finished_report_designer_clarification_required", "finished_report_designer_completed"), "finished_report_designer_failed"),
            .StatusMessage = resultText,
            .ErrorText = If(result?.ErrorMessage, ""),
            .UpdatedAtUtc = DateTime.UtcNow
        })
    End Function

    Private Async Function PublishFinishedDesignerProgressOnUiAsync(progressText As String, isCurrent As Func(Of Boolean), announce As Boolean) As Task
        Dim chat As AIChatControl = designerAiChat
        Dim attachmentId As String = designerAttachmentId
        ' Captures the chat and attachment id now; each later check fails if either was swapped,
        ' the form or chat disposed, or the caller's run is stale.
        Dim stillCurrent As Func(Of Boolean) = Function() Not IsDisposed AndAlso Not Disposing AndAlso isCurrent() AndAlso designerAiChat Is chat AndAlso designerAttachmentId = attachmentId AndAlso chat IsNot Nothing AndAlso Not chat.IsDisposed AndAlso My.Forms.BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.FRDesigner, Me)

        If Not stillCurrent() Then
            Return
        End If

        ' A null progressText is stored as empty.
        finishedDesignerProgressText = If(progressText, "")
        BridgitChatLogger.LogEvent(designerChatId, "finished_report_designer.progress", New With {.Message = finishedDesignerProgressText}, "", BridgitChatType.FRDesigner.ToString())

        ' The current liveness is passed as a value, not re-evaluated inside the call.
        Await AiChatWebViewEnhancements.SetFinishedReportDesignerThinkingStatusAsync(chat, finishedDesignerProgressText, stillCurrent())

        ' Rechecked after the await; a voice announcement also needs the announce flag and
        ' non-blank text.
        If Not stillCurrent() OrElse Not announce OrElse String.IsNullOrWhiteSpace(finishedDesignerProgressText) Then
            Return
        End If

        Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceWorkflowResultAsync(chat, New ReportBuilderVoiceWorkflowContextUpdate With {
            .ChatId = designerChatId,
            .StatusKind = "finished_report_designer_progress",
            .Disposition = "processing",
            .RunId = DesignerVoiceWorkflowQueue.CurrentRequestId(designerChatId),
            .StatusMessage = finishedDesignerProgressText,
            .UpdatedAtUtc = DateTime.UtcNow
        })
    End Function
End Class
