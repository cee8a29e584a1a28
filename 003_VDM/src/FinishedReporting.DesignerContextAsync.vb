' Runs two asynchronous designer-assistant steps for the report form, moving work between the UI
' thread and background threads. Context preparation captures designer state on the UI thread and
' builds a snapshot on a worker thread. It then frees the captured filtered data and checks again
' on the UI thread that the same conversation is still current. Candidate generation publishes
' progress, builds a draft report on the UI thread, then renders and checks it, and disposes the
' draft if that fails or is cancelled.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Data
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.UI.Wizard
Imports DevExpress.Utils
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.TextEditController
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost


    Friend Async Function PrepareFinishedReportDesignerContextAsync(capabilities As IEnumerable(Of String), includeData As Boolean) As Task(Of FinishedReportDesignerSnapshot) Implements IFinishedReportDesignerBridgitHost.PrepareFinishedReportDesignerContextAsync
        Dim context = Await OnFinishedDesignerUiAsync(Function() _
            CaptureFinishedDesignerContext(capabilities)).ConfigureAwait(False)
        ' A Nothing capture ends preparation at once with Nothing, so no snapshot work or
        ' staleness check runs.
        If context Is Nothing Then Return Nothing
        Dim snapshot As FinishedReportDesignerSnapshot
        Try
            ' The snapshot is built off the UI thread; because ConfigureAwait(False) lets the
            ' following code continue on any thread, later UI reads go back through
            ' OnFinishedDesignerUiAsync.
            snapshot = Await Task.Run(Function() _
                BuildFinishedDesignerSnapshot(context, includeData)).ConfigureAwait(False)
        Finally
            ' Released before the staleness check, so it is freed even when the snapshot is then
            ' discarded or fails to build.
            If context.Filtered IsNot Nothing Then
                context.Filtered.Dispose()
            End If
        End Try
        Dim stillCurrent = Await OnFinishedDesignerUiAsync(Function() _
            FinishedDesignerContextIsStillCurrent(context)).ConfigureAwait(False)
        ' If the conversation changed while the snapshot was being built, the snapshot is dropped
        ' and cancellation is raised instead of returning stale context.
        If Not stillCurrent Then
            Throw New OperationCanceledException("The Designer conversation changed during context preparation.")
        End If
        Return snapshot
    End Function

    Friend Async Function GenerateFinishedReportDesignCandidateAsync(contract As FinishedReportDesignerAssistantContract,
                                                                     cancellationToken As Threading.CancellationToken,
                                                                     shouldDeliverResult As Func(Of Boolean)) As Task(Of FinishedReportDesignerApplyResult) Implements IFinishedReportDesignerBridgitHost.GenerateFinishedReportDesignCandidateAsync
        ' A null, empty or whitespace stage falls back to a generic description for the progress
        ' text.
        Dim stageDetail = If(String.IsNullOrWhiteSpace(contract.stage), "Your requested report changes", contract.stage)
        Dim progressDetail = DesignerChainedChatClient.ProgressDetail(stageDetail)
        ' Option Compare Text makes this comparison case-insensitive, so a value such as
        ' "UNDO_LAST" also selects the undo message.
        Await PublishFinishedDesignerProgressAsync(If(
            contract.responseKind = "undo_last",
            "Bridgit is preparing the previous report design...",
            $"Bridgit is building a draft with {contract.operations.Count} planned changes: " & progressDetail), shouldDeliverResult).ConfigureAwait(False)

        Dim candidate = Await OnFinishedDesignerUiAsync(Function() _
            CreateFinishedDesignerCandidateOnUi(contract, cancellationToken, shouldDeliverResult)).ConfigureAwait(False)
        ' A missing report means the UI step already settled the outcome, such as an error, so
        ' that result is returned without rendering.
        If candidate.Report Is Nothing Then Return candidate.Result
        Try
            Await PublishFinishedDesignerProgressAsync(
                "Bridgit is rendering the draft and checking its layout, totals, and chart values: " & progressDetail,
                shouldDeliverResult).ConfigureAwait(False)
            candidate.Result = Await RenderFinishedDesignerCandidateAsync(candidate.Report, cancellationToken, contract.designBrief).ConfigureAwait(False)
            Return Await OnFinishedDesignerUiAsync(Function() candidate.Result).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            candidate.Report.Dispose()
            Throw
        Catch ex As Exception
            candidate.Report.Dispose()
            Return New FinishedReportDesignerApplyResult() With {.ErrorMessage = ex.Message}
        End Try
    End Function


End Class
