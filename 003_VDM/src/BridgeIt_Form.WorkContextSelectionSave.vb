' Queues selections and, once a selection completes, asks the chat's voice workflow whether to
' save the view. Both methods go through WorkContextOnUiAsync, which hands back the task started
' on the UI thread, or Nothing, which is treated as no result. The save prompt reads the shared
' fields _workContextSave and _workContextCapture, and sets VoiceQuestionAnnounced so that later
' calls skip the prompt.
Imports BridgeIt.Common
Imports BridgeIt.dxBridgit
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.Utils.Extensions
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraTabbedMdi
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns False when the UI dispatch yields no inner task; otherwise it returns the inner
    ''' task's result.
    ''' </summary>
    Private Async Function QueueSelectionAsync(snapshot As BridgitWorkContextSnapshot, contextId As String, originalRequest As String, force As Boolean, cancellationToken As CancellationToken) As Task(Of Boolean)
        Dim pending = Await WorkContextOnUiAsync(Of Task(Of Boolean))(Function() QueueSelectionOnUiAsync(snapshot, contextId, originalRequest, force), cancellationToken)
        Return If(pending IsNot Nothing, Await pending, False)
    End Function

    Private Async Function TrySaveViewFromWorkContextAfterSelectionCompleteAsync(latestSelectionRequestId As String) As Task
        ' Off the UI thread, the method calls itself again on the UI thread, using the capture's
        ' token or None, and awaits that call, so the checks below run on the UI thread.
        If InvokeRequired Then
            Dim token = If(_workContextCapture Is Nothing, CancellationToken.None, _workContextCapture.Token)
            Dim pending = Await WorkContextOnUiAsync(Of Task)(Function() TrySaveViewFromWorkContextAfterSelectionCompleteAsync(latestSelectionRequestId), token)
            If pending IsNot Nothing Then
                Await pending
            End If
            Return
        End If

        Dim workContext = _workContextSave
        Dim capture = _workContextCapture
        ' Goes on only with a save context that has not asked yet and a current capture that
        ' follows the active voice.
        If workContext Is Nothing OrElse workContext.VoiceQuestionAnnounced OrElse capture Is Nothing OrElse Not IsWorkContextCaptureCurrent(capture) OrElse Not capture.Snapshot.FollowActiveVoice Then
            Return
        End If

        Dim targetWorkContext = capture.Snapshot.Contexts.FirstOrDefault(Function(item) String.Equals(item.Id, workContext.ContextId, StringComparison.Ordinal))
        ' Prompts only if the matched context needs saving, no view file name was requested and
        ' the selection receipt equals the latest request id, so a stale completion stays silent.
        If targetWorkContext Is Nothing OrElse Not targetWorkContext.RequiresSave OrElse Not String.IsNullOrWhiteSpace(capture.Snapshot.RequestedViewFileName) OrElse Not String.Equals(latestSelectionRequestId, BridgitWorkContextRegistry.SelectionReceipt(capture.Snapshot, targetWorkContext), StringComparison.Ordinal) Then
            Return
        End If

        Dim statusMessage = BridgitWorkContextRegistry.ViewSaveQuestion(targetWorkContext)
        Dim announced = Await AiChatWebViewEnhancements.NotifyReportBuilderVoiceWorkflowResultAsync(aiChat, New ReportBuilderVoiceWorkflowContextUpdate With {
            .ChatId = workContext.SourceChatId,
            .UserRequest = workContext.OriginalRequest,
            .RunId = capture.Snapshot.RequestId,
            .Disposition = "needs_user_input",
            .StatusKind = "work_context_save_required",
            .RequiresUserAction = True,
            .StatusMessage = statusMessage,
            .ResultText = statusMessage,
            .UpdatedAtUtc = DateTime.UtcNow
        })

        ' After the await, the flag is set only if the same save context and capture are still
        ' current.
        If announced AndAlso ReferenceEquals(workContext, _workContextSave) AndAlso IsWorkContextCaptureCurrent(capture) Then
            workContext.VoiceQuestionAnnounced = True
        End If

        ' Logs both successful and failed announcements.
        BridgitChatLogger.LogEvent(workContext.SourceChatId, "work_context.voice_save_question", New With {.Announced = announced, .CaptureId = capture.Snapshot.RequestId}, "", "")
    End Function

End Class
