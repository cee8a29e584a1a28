Option Compare Text

Imports BRATAREX.ReportResources.FinishedReportsAgentResources
Imports DevExpress.AIIntegration.WinForms.Chat
Imports Microsoft.Extensions.AI


Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    Public Async Function ReportFinishedDesignerProgressAsync(progressText As String, isCurrent As Func(Of Boolean)) As Task
        Try
            ' Read before switching to the UI thread and passed along as a plain value.
            Dim announce As Boolean = FinishedReportDesignerBridgitRegistry.ShouldAnnounceProgress
            ' The UI helper returns the inner task, so both awaits are needed. Failures are only
            ' logged.
            Await (Await OnFinishedDesignerUiAsync(Of Task)(Function() PublishFinishedDesignerProgressOnUiAsync(progressText, isCurrent, announce)).ConfigureAwait(False)).ConfigureAwait(False)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(designerChatId, "finished_report_designer.progress_notification_failed", New With {ex.Message}, "", BridgitChatType.FRDesigner.ToString())
        End Try
    End Function

End Class
