' Option Compare Text makes every = and <> on strings below case-insensitive, including the
' responseKind checks against "undo_last" and "create" and the revision comparisons. The
' assistant's design changes run as a prepare, render, retain and commit cycle against the report
' open in the designer. A capture step takes a snapshot on the UI thread: layout bytes, a copied
' DataSet, bindings and a revision string. Prepare builds a detached candidate report from a
' snapshot, validates it by rendering, and stores it under a new id in finishedDesignerCandidates.
' Commit or Discard later consumes that id, and each step rechecks the revision plus the identity
' of the active report and view. Commit pushes pre-commit state onto finishedDesignerUndo, and an
' "undo_last" request rebuilds from the top of that stack.
Option Compare Text

Imports System.Text.Json
Imports System.Threading
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraReports.UserDesigner

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' Container for designer-added components; Dispose releases it only when called with disposing
    ''' = True.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Raised to True while a committed report is opened in the design panel. Commit saves and
    ''' restores the previous value rather than forcing False, so a load that was already in
    ''' progress keeps its flag.
    ''' </summary>
    Private FinishedReportFormLoading As Boolean
    ''' <summary>
    ''' Fallback data for context capture, used when the active report's DataSource is not a DataSet
    ''' or has no tables.
    ''' </summary>
    Private ReportDataSet As DataSet
    ''' <summary>
    ''' Context capture returns Nothing while this is Nothing, and the same instance is passed to
    ''' the standalone-context check.
    ''' </summary>
    Private designerAiChat As AIChatControl
    Friend WithEvents ReportDesigner1 As XRDesignMdiController

#Region " Finished Designer Bridgit Host "

    ''' <summary>
    ''' The report instance that finishedDesignerRequirements belongs to. The guidance text includes
    ''' those requirements only while this same instance is active, so another report never sees
    ''' stale requirements.
    ''' </summary>
    Private finishedDesignerRequirementsReport As DevExpress.XtraReports.UI.XtraReport

    ''' <summary>
    ''' Each retained candidate owns a live XtraReport, so it is disposed before the entry is
    ''' dropped. Clearing without disposing would leave those reports alive.
    ''' </summary>
    Private Sub ClearFinishedDesignerCandidates()
        For Each candidate As FinishedDesignerCandidate In finishedDesignerCandidates.Values
            candidate.Report.Dispose()
        Next
        finishedDesignerCandidates.Clear()
    End Sub

    ''' <summary>
    ''' Forwards progress text to the UI-thread publisher together with the caller's ownership test.
    ''' </summary>
    Private Async Function IFinishedReportDesignerBridgitHost_PublishProgressAsync(statusText As String, ownsHost As Func(Of Boolean)) As Task Implements IFinishedReportDesignerBridgitHost.PublishProgressAsync
        Await PublishFinishedDesignerProgressOnUiAsync(statusText, ownsHost, True)
    End Function

    ''' <summary>
    ''' Runs the synchronous capture through OnFinishedDesignerUiAsync. A caller on another thread
    ''' therefore awaits instead of blocking in Invoke, and a closed form yields a faulted task.
    ''' </summary>
    Private Async Function CaptureFinishedDesignerContextAsync(componentNames As IEnumerable(Of String), allComponents As Boolean) As Task(Of FinishedReportDesignerSnapshot) Implements IFinishedReportDesignerAsyncContextHost.CaptureContextAsync
        Return Await OnFinishedDesignerUiAsync(Function() CaptureFinishedDesignerContext(componentNames, allComponents))
    End Function

    ''' <summary>
    ''' Builds three headed sections: retained requirements as JSON, selected control names as JSON,
    ''' and the raw saved brief text. For example, selecting XRLabels named label1 and label2 gives
    ''' ["label1","label2"]. With no selection the fallback empty array serializes as [], and a
    ''' missing brief leaves the last heading with nothing after it.
    ''' </summary>
    Private Function DescribeFinishedDesignerConversationGuidance(
            report As DevExpress.XtraReports.UI.XtraReport,
            view As ViewInfo) As String
        Dim retainedRequirements As List(Of String) =
            If(Object.ReferenceEquals(finishedDesignerRequirementsReport, report),
               finishedDesignerRequirements,
               New List(Of String)())
        ' Only XRControl selections contribute names; other selected components such as the report
        ' itself are filtered out by OfType.
        Dim selectedComponents As String() =
            If(ReportDesigner1.ActiveDesignPanel.GetSelectedComponents()?.OfType(Of DevExpress.XtraReports.UI.XRControl)().Select(Function(component) component.Name).ToArray(),
               Array.Empty(Of String)())

        Return "# Retained Requirements From The Last Applied Design" & vbCrLf &
               JsonSerializer.Serialize(retainedRequirements) & vbCrLf &
               "# Selected Native Components" & vbCrLf &
               JsonSerializer.Serialize(selectedComponents) & vbCrLf &
               "# Saved Report Design Brief" & vbCrLf &
               view.FRDesignerBridgitSettings?.FinishedReportDesignBrief
    End Function

    Private Function CaptureFinishedDesignerContext(componentNames As IEnumerable(Of String), allComponents As Boolean) As FinishedReportDesignerSnapshot Implements IFinishedReportDesignerBridgitHost.CaptureContext
        ' Returning Nothing rather than throwing lets every caller treat a closed form or missing
        ' chat the same as a stale state.
        If IsDisposed OrElse Disposing OrElse designerAiChat Is Nothing Then
            Return Nothing
        End If
        ' Invoke blocks the calling thread until the UI thread has produced the snapshot.
        If InvokeRequired Then
            Return Invoke(Of FinishedReportDesignerSnapshot)(Function() CaptureFinishedDesignerContext(componentNames, allComponents))
        End If
        ' A snapshot is produced only while this form's chat is the active standalone FRDesigner
        ' context; otherwise the assistant gets Nothing.
        If Not My.Forms.BridgeIt_Form.IsStandaloneContextActive(designerAiChat, BridgitChatType.FRDesigner, Me) Then
            Return Nothing
        End If

        Dim report As DevExpress.XtraReports.UI.XtraReport = ReportDesigner1?.ActiveDesignPanel?.Report
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
        If report Is Nothing OrElse view Is Nothing Then
            Return Nothing
        End If

        ' Prefers the report's own DataSet and falls back to ReportDataSet when that is missing or
        ' empty. If both are empty, no snapshot is produced.
        Dim sourceData As DataSet = TryCast(report.DataSource, DataSet)
        If sourceData Is Nothing OrElse sourceData.Tables.Count = 0 Then
            sourceData = ReportDataSet
        End If
        If sourceData Is Nothing OrElse sourceData.Tables.Count = 0 Then
            Return Nothing
        End If

        ' DataSet.Copy duplicates schema and rows, so the snapshot does not change when the live
        ' data does. Bindings are captured with both the original and the copy.
        Dim data As DataSet = sourceData.Copy()
        Dim bindings = FinishedReportDesignerBoundData.Capture(report, sourceData, data)
        Dim layout As Byte() = FinishedReportDesignerContextService.ExportLayout(report)
        ' contentRevision covers layout, data, the filtered binding table, view, report and
        ' bindings. The outer revision also folds in designerAttachmentId. Undo checks compare
        ' contentRevision, while candidate staleness checks compare the outer revision.
        Dim contentRevision As String =
            FinishedReportDesignerContextService.ComputeRevision(
                layout, data, GlobalVars.AppConnections.BindingTableFiltered,
                view, report, "", bindings)
        Dim revision As String = FinishedReportDesignerContextService.WithAttachmentRevision(contentRevision, designerAttachmentId)
        ' Undo is offered only when the top undo entry targets this exact report and view and the
        ' content is unchanged since that commit. For example, a manual edit after a commit
        ' changes contentRevision and turns canUndo off.
        Dim canUndo As Boolean = finishedDesignerUndo.Count > 0 AndAlso
                                  Object.ReferenceEquals(finishedDesignerUndo.Peek().ExpectedReport, report) AndAlso
                                  Object.ReferenceEquals(finishedDesignerUndo.Peek().View, view) AndAlso
                                  finishedDesignerUndo.Peek().ExpectedContentRevision = contentRevision

        Return New FinishedReportDesignerSnapshot With {
            .Revision = revision,
            .ContentRevision = contentRevision,
            .Layout = layout,
            .Data = data,
            .Bindings = bindings,
            .ActiveReport = report,
            .ActiveView = view,
            .ConnectionName = GlobalVars.AppConnections.SelectedConnection,
            .DataMember = report.DataMember,
            .IsReadOnly = GlobalVars.ViewOnly,
            .Context = FinishedReportDesignerContextService.BuildContext(
                report, data, view, revision, componentNames, allComponents, canUndo) & vbCrLf &
                DescribeFinishedDesignerConversationGuidance(report, view)
            }
    End Function


    ''' <summary>
    ''' Starts from a live snapshot, then swaps in the retained candidate's layout, bindings and
    ''' context. It returns Nothing when there is no live snapshot, the id is unknown, or the live
    ''' revision has moved since the candidate was prepared. Revision stays the live value, which
    ''' the appended note tells the assistant.
    ''' </summary>
    Private Function CaptureFinishedDesignerCheckpoint(candidateId As String, names As IEnumerable(Of String), allComponents As Boolean) As FinishedReportDesignerSnapshot Implements IFinishedReportDesignerBridgitHost.CaptureCheckpoint
        If IsDisposed OrElse Disposing Then Return Nothing
        If InvokeRequired Then
            Return Invoke(Of FinishedReportDesignerSnapshot)(Function() CaptureFinishedDesignerCheckpoint(candidateId, names, allComponents))
        End If

        Dim snapshot = CaptureFinishedDesignerContext(Nothing, False)
        Dim candidate As FinishedDesignerCandidate = Nothing
        If snapshot Is Nothing OrElse
           Not finishedDesignerCandidates.TryGetValue(candidateId, candidate) OrElse
           snapshot.Revision <> candidate.Snapshot.Revision Then
            Return Nothing
        End If

        snapshot.Layout = candidate.DesignLayout
        ' Bindings are recaptured from the candidate report and its original data against this
        ' snapshot's fresh data copy.
        snapshot.Bindings = FinishedReportDesignerBoundData.Capture(candidate.Report, candidate.Snapshot.Data, snapshot.Data)
        snapshot.Context = FinishedReportDesignerContextService.BuildContext(
            candidate.Report, snapshot.Data, snapshot.ActiveView,
            snapshot.Revision, names, allComponents, False) & vbCrLf &
            DescribeFinishedDesignerConversationGuidance(snapshot.ActiveReport, snapshot.ActiveView) & vbCrLf &
            "# Detached Report Draft" & vbCrLf &
            JsonSerializer.Serialize(New With {
                .stage = candidate.Contract.stage,
                .workflowStages = candidate.Contract.workflowStages,
                .requirements = candidate.Contract.requirements,
                .designBrief = candidate.Contract.designBrief}) & vbCrLf &
            "This draft is not applied. Continue with apply operations on its components, preserving existing work; create resets the design. expectedRevision remains the live report revision. Retained Draft Verification, when supplied, identifies missing evidence and unapproved status."
        Return snapshot
    End Function

    ''' <summary>
    ''' On the UI thread the action runs inline and its result or exception becomes an already
    ''' completed task. Otherwise the action is posted with BeginInvoke and a TaskCompletionSource
    ''' carries the outcome back. RunContinuationsAsynchronously keeps awaiters from resuming inside
    ''' TrySetResult on the UI thread.
    ''' </summary>
    Private Function OnFinishedDesignerUiAsync(Of T)(action As Func(Of T)) As Task(Of T)
        If IsDisposed OrElse Disposing Then
            Return Task.FromException(Of T)(New InvalidOperationException("The Finished Reports Designer is closed."))
        End If

        If Not InvokeRequired Then
            Try
                Return Task.FromResult(action())
            Catch ex As Exception
                Return Task.FromException(Of T)(ex)
            End Try
        End If

        Dim completionSource As New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' If the form is disposed before the posted delegate runs, the task is cancelled instead
        ' of never completing. The Try* setters let whichever path finishes first win without
        ' throwing.
        Dim disposedHandler As EventHandler = Sub(sender, e) completionSource.TrySetCanceled()
        AddHandler Disposed, disposedHandler
        Try
            ' Rechecks after subscribing, which covers disposal that happened between the first
            ' check and AddHandler.
            If IsDisposed OrElse Disposing Then
                Throw New InvalidOperationException("The Finished Reports Designer is closed.")
            End If
            BeginInvoke(Sub()
                            Try
                                completionSource.TrySetResult(action())
                            Catch ex As Exception
                                completionSource.TrySetException(ex)
                            Finally
                                ' Removed in Finally so the handler never outlives one run of the
                                ' action.
                                RemoveHandler Disposed, disposedHandler
                            End Try
                        End Sub)
        Catch ex As Exception
            ' BeginInvoke or the closed-form check can throw; the handler is detached and the
            ' failure is surfaced through the task.
            RemoveHandler Disposed, disposedHandler
            completionSource.TrySetException(ex)
        End Try
        Return completionSource.Task
    End Function

    ''' <summary>
    ''' Failures return a candidate whose Report is Nothing and whose Result holds the message;
    ''' PrepareFinishedDesignerCandidate stops on that. A revision mismatch or lost ownership is
    ''' flagged StaleState so the caller restarts from a fresh capture.
    ''' </summary>
    Private Function CreateFinishedDesignerCandidateOnUi(contract As FinishedReportDesignerAssistantContract, cancellationToken As CancellationToken, ownsHost As Func(Of Boolean)) As FinishedDesignerCandidate
        cancellationToken.ThrowIfCancellationRequested()

        Dim snapshot = CaptureFinishedDesignerContext(Nothing, False)
        If Not ownsHost() OrElse snapshot Is Nothing OrElse
           contract.expectedRevision <> snapshot.Revision Then
            Return New FinishedDesignerCandidate With {
                .Result = New FinishedReportDesignerApplyResult With {
                    .StaleState = True,
                    .ErrorMessage = "The active report, query data, or conversation changed. Start again from the current design."
                }
            }
        End If
        If snapshot.IsReadOnly Then
            Return New FinishedDesignerCandidate With {
                .Result = New FinishedReportDesignerApplyResult With {.ErrorMessage = "The current view is read-only."}
            }
        End If

        ' A base candidate's brief is preferred over the view's saved JSON. Each of the five lists
        ' is filled from it only when the contract's list is empty, and ToList copies keep the two
        ' briefs independent. For example, if the contract has 2 requirements and no export
        ' targets and the saved brief has 1 export target, the result keeps the 2 requirements and
        ' gains the 1 export target.
        Dim savedBrief As FinishedReportDesignerBrief = Nothing
        Dim baseCandidate As FinishedDesignerCandidate = Nothing
        If Not String.IsNullOrEmpty(contract.BaseCandidateId) AndAlso
           finishedDesignerCandidates.TryGetValue(contract.BaseCandidateId, baseCandidate) Then
            savedBrief = baseCandidate.Contract.designBrief
        End If
        If savedBrief Is Nothing AndAlso Not String.IsNullOrWhiteSpace(snapshot.ActiveView.FRDesignerBridgitSettings?.FinishedReportDesignBrief) Then
            savedBrief = JsonSerializer.Deserialize(Of FinishedReportDesignerBrief)(
                snapshot.ActiveView.FRDesignerBridgitSettings.FinishedReportDesignBrief,
                FinishedReportDesignerBridgitRegistry.JsonOptions)
        End If
        If contract.designBrief Is Nothing Then contract.designBrief = New FinishedReportDesignerBrief()
        If savedBrief IsNot Nothing Then
            If contract.designBrief.exportTargets.Count = 0 Then contract.designBrief.exportTargets = savedBrief.exportTargets.ToList()
            If contract.designBrief.referenceFiles.Count = 0 Then contract.designBrief.referenceFiles = savedBrief.referenceFiles.ToList()
            If contract.designBrief.calculations.Count = 0 Then contract.designBrief.calculations = savedBrief.calculations.ToList()
            If contract.designBrief.presentation.Count = 0 Then contract.designBrief.presentation = savedBrief.presentation.ToList()
            If contract.designBrief.requirements.Count = 0 Then contract.designBrief.requirements = savedBrief.requirements.ToList()
        End If

        Dim report As DevExpress.XtraReports.UI.XtraReport = Nothing
        Try
            If contract.responseKind = "undo_last" Then
                ' These are the same four conditions that set canUndo during capture, rechecked
                ' against this snapshot.
                If finishedDesignerUndo.Count = 0 OrElse
                   Not Object.ReferenceEquals(finishedDesignerUndo.Peek().ExpectedReport, snapshot.ActiveReport) OrElse
                   Not Object.ReferenceEquals(finishedDesignerUndo.Peek().View, snapshot.ActiveView) OrElse
                   finishedDesignerUndo.Peek().ExpectedContentRevision <> snapshot.ContentRevision Then
                    Return New FinishedDesignerCandidate With {
                        .Result = New FinishedReportDesignerApplyResult With {.ErrorMessage = "There is no Bridgit edit to reverse in this active report."}
                   }
                End If
                ' Rebuilds from the top entry's pre-commit layout against the current data copy,
                ' rebasing the stored bindings onto that copy. Peek leaves the entry in place;
                ' commit pops it.
                report = FinishedReportDesignerNativeBuilder.CloneReport(
                    finishedDesignerUndo.Peek().Layout, snapshot.Data, finishedDesignerUndo.Peek().Bindings.RebaseRoot(snapshot.Data))
            Else
                ' Without a base candidate the build starts from the live snapshot. With one it
                ' continues from that draft's checkpoint, and a missing checkpoint throws into the
                ' generic handler below, which returns an error result.
                Dim operationSnapshot = snapshot
                Dim operationCandidate As FinishedDesignerCandidate = Nothing
                If Not String.IsNullOrEmpty(contract.BaseCandidateId) Then
                    operationSnapshot = CaptureFinishedDesignerCheckpoint(contract.BaseCandidateId, Nothing, False)
                    If operationSnapshot Is Nothing OrElse
                       Not finishedDesignerCandidates.TryGetValue(contract.BaseCandidateId, operationCandidate) Then
                        Throw New InvalidOperationException("The validated checkpoint is no longer current.")
                    End If
                End If
                report = FinishedReportDesignerNativeBuilder.Build(operationSnapshot, contract, cancellationToken)
            End If
            ' Counts accumulate across drafts that continue a base candidate, while "create"
            ' starts over. For example, base 3 plus 2 operations gives 5, and with "create" it
            ' gives 2. If(..., "") keeps the lookup key from being Nothing.
            Dim existingCandidate As FinishedDesignerCandidate = Nothing
            Dim operationCount As Integer = 0
            If contract.responseKind <> "create" AndAlso
               finishedDesignerCandidates.TryGetValue(If(contract.BaseCandidateId, ""), existingCandidate) Then
                operationCount = existingCandidate.OperationCount
            End If

            Return New FinishedDesignerCandidate With {
                .Report = report,
                .Snapshot = snapshot,
                .Contract = contract,
            .DesignLayout = FinishedReportDesignerContextService.ExportLayout(report),
            .OperationCount = operationCount + If(contract.operations?.Count, 0)
        }
        Catch ex As OperationCanceledException
            report?.Dispose()
            Throw
        Catch ex As Exception
            report?.Dispose()
            Return New FinishedDesignerCandidate With {
                .Result = New FinishedReportDesignerApplyResult With {.ErrorMessage = ex.Message}
            }
        End Try
    End Function

    ''' <summary>
    ''' Reports with charts or script source are validated by the direct call with an extra 0
    ''' argument. All others are validated on a dedicated background STA thread that blocks on the
    ''' worker. SetApartmentState must precede Start, and IsBackground keeps the thread from holding
    ''' the process open.
    ''' </summary>
    Private Shared Function RenderFinishedDesignerCandidateAsync(
            report As DevExpress.XtraReports.UI.XtraReport,
            cancellationToken As CancellationToken, brief As FinishedReportDesignerBrief) As Task(Of FinishedReportDesignerApplyResult)
        If FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of DevExpress.XtraReports.UI.XRChart)().Any() OrElse
           Not String.IsNullOrWhiteSpace(report.ScriptsSource) Then
            Return FinishedReportDesignerRenderWorker.ValidateAsync(report, brief, cancellationToken, 0)
        End If

        Dim completionSource As New TaskCompletionSource(Of FinishedReportDesignerApplyResult)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        Dim thread As New Thread(
            Sub()
                Try
                    completionSource.SetResult(
                        FinishedReportDesignerRenderWorker.ValidateAsync(report, brief, cancellationToken).
                        GetAwaiter().GetResult())
                Catch ex As Exception
                    completionSource.SetException(ex)
                End Try
            End Sub)
        thread.IsBackground = True
        thread.Name = "Bridgit Finished Report Preview"
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return completionSource.Task
    End Function

    ''' <summary>
    ''' Rendering ran away from the UI thread, so revision, active report and view are all rechecked
    ''' before anything is stored. The report is disposed on each rejected path.
    ''' </summary>
    Private Function RetainFinishedDesignerCandidateOnUi(candidate As FinishedDesignerCandidate, cancellationToken As CancellationToken, ownsHost As Func(Of Boolean)) As FinishedReportDesignerApplyResult
        cancellationToken.ThrowIfCancellationRequested()

        If Not candidate.Result.Success Then
            candidate.Report.Dispose()
            Return candidate.Result
        End If

        Dim current = CaptureFinishedDesignerContext(Nothing, False)
        If Not ownsHost() OrElse current Is Nothing OrElse current.IsReadOnly OrElse
           current.Revision <> candidate.Snapshot.Revision OrElse
           Not Object.ReferenceEquals(current.ActiveReport, candidate.Snapshot.ActiveReport) OrElse
           Not Object.ReferenceEquals(current.ActiveView, candidate.Snapshot.ActiveView) Then
            candidate.Report.Dispose()
            Return New FinishedReportDesignerApplyResult With {
                .StaleState = True,
                .ErrorMessage = "The report or conversation changed while the preview was being rendered. The prepared candidate was discarded."
            }
        End If

        ' The "N" format yields 32 hex digits without hyphens. The dictionary entry now owns the
        ' report until commit or discard.
        candidate.Result.CandidateId = Guid.NewGuid().ToString("N")
        candidate.Result.Revision = candidate.Snapshot.Revision
        finishedDesignerCandidates(candidate.Result.CandidateId) = candidate
        Return candidate.Result
    End Function

    ''' <summary>
    ''' Runs progress, creation on the UI thread, rendering possibly off it, progress again, and
    ''' retention on the UI thread. Every failure path disposes the candidate report; on success,
    ''' ownership passes to finishedDesignerCandidates.
    ''' </summary>
    Private Async Function PrepareFinishedDesignerCandidate(contract As FinishedReportDesignerAssistantContract, cancellationToken As CancellationToken, ownsHost As Func(Of Boolean)) As Task(Of FinishedReportDesignerApplyResult) Implements IFinishedReportDesignerBridgitHost.PrepareAsync
        Await PublishFinishedDesignerProgressOnUiAsync(My.Resources.FinishedDesignerPrepareProgress, ownsHost, True)
        Dim candidate = Await OnFinishedDesignerUiAsync(
            Function() CreateFinishedDesignerCandidateOnUi(contract, cancellationToken, ownsHost))
        If candidate.Report Is Nothing Then
            Return candidate.Result
        End If

        Dim prepared As FinishedReportDesignerApplyResult
        Try
            prepared = Await RenderFinishedDesignerCandidateAsync(candidate.Report, cancellationToken,
                                                                  contract.designBrief)
        Catch
            candidate.Report.Dispose()
            Throw
        End Try
        If Not prepared.Success Then
            candidate.Report.Dispose()
            Return prepared
        End If
        ' Retain reads Success from Result, so the render outcome replaces the creation result
        ' here.
        candidate.Result = prepared

        Await PublishFinishedDesignerProgressOnUiAsync(My.Resources.FinishedDesignerRetainProgress, ownsHost, False)
        Return Await OnFinishedDesignerUiAsync(
            Function() RetainFinishedDesignerCandidateOnUi(candidate, cancellationToken, ownsHost))
    End Function

    Private Function CommitFinishedDesignerCandidate(candidateId As String, cancellationToken As CancellationToken, ownsHost As Func(Of Boolean)) As Task(Of FinishedReportDesignerApplyResult) Implements IFinishedReportDesignerBridgitHost.CommitAsync
        Return OnFinishedDesignerUiAsync(
            Function() CommitFinishedDesignerOnUi(candidateId, cancellationToken, ownsHost))
    End Function

    ''' <summary>
    ''' The candidate is removed before validation, so each id can be committed at most once even if
    ''' validation fails.
    ''' </summary>
    Private Function CommitFinishedDesignerOnUi(candidateId As String, cancellationToken As CancellationToken, ownsHost As Func(Of Boolean)) As FinishedReportDesignerApplyResult
        cancellationToken.ThrowIfCancellationRequested()

        Dim candidate As FinishedDesignerCandidate = Nothing
        If Not finishedDesignerCandidates.TryGetValue(candidateId, candidate) Then
            Return New FinishedReportDesignerApplyResult With {
            .ErrorMessage = "The prepared report is no longer available.", .StaleState = True
        }
        End If

        finishedDesignerCandidates.Remove(candidateId)
        Dim current = CaptureFinishedDesignerContext(Nothing, False)
        If Not ownsHost() OrElse current Is Nothing OrElse current.IsReadOnly OrElse
       current.Revision <> candidate.Snapshot.Revision OrElse
       Not Object.ReferenceEquals(current.ActiveReport, candidate.Snapshot.ActiveReport) OrElse
       Not Object.ReferenceEquals(current.ActiveView, candidate.Snapshot.ActiveView) Then
            candidate.Report.Dispose()
            Return New FinishedReportDesignerApplyResult With {
            .ErrorMessage = "The report changed before the prepared design could be applied.",
            .StaleState = True
        }
        End If

        ' The prior report state, loading flag and brief are saved for undo and for restoring
        ' after a failure. & "" turns a missing brief into an empty string.
        Dim designPanel As XRDesignPanel = ReportDesigner1.ActiveDesignPanel
        Dim previousState As ReportState = designPanel.ReportState
        Dim previousLoadingState As Boolean = FinishedReportFormLoading
        Dim previousBrief As String = current.ActiveView.FRDesignerBridgitSettings?.FinishedReportDesignBrief & ""
        Try
            FinishedReportFormLoading = True
            ' ReportState is cleared before the open and set to Changed after it, so the applied
            ' design counts as unsaved work.
            designPanel.ReportState = ReportState.None
            designPanel.OpenReport(candidate.Report)
            designPanel.ReportState = ReportState.Changed
            designPanel.ExecCommand(CType(24, ReportCommand))
            If candidate.Contract.responseKind = "undo_last" Then
                ' Reversing the final edit must reverse all artifacts
                ' attributable to that edit, including planning context.
                If current.ActiveView.FRDesignerBridgitSettings IsNot Nothing Then current.ActiveView.FRDesignerBridgitSettings.FinishedReportDesignBrief = finishedDesignerUndo.Peek().PriorBrief
            ElseIf current.ActiveView.FRDesignerBridgitSettings IsNot Nothing AndAlso candidate.Contract.designBrief IsNot Nothing AndAlso
                   candidate.Contract.designBrief.requirements.Count + candidate.Contract.designBrief.presentation.Count +
                   candidate.Contract.designBrief.calculations.Count + candidate.Contract.designBrief.exportTargets.Count +
                   candidate.Contract.designBrief.referenceFiles.Count > 0 Then
                current.ActiveView.FRDesignerBridgitSettings.FinishedReportDesignBrief =
                    JsonSerializer.Serialize(candidate.Contract.designBrief)
            End If
            ' Captured after the open so appliedRevision and the undo bookkeeping describe the
            ' report now in the designer.
            Dim updated = CaptureFinishedDesignerContext(Nothing, False)
            Dim appliedRevision As String = updated.Revision
            If candidate.Contract.responseKind = "undo_last" Then
                ' After popping, the next entry is repointed at the newly opened clone and its
                ' content revision. The restored state is what that entry expected, so undo stays
                ' available for further steps.
                Dim undo As FinishedDesignerUndoSnapshot = finishedDesignerUndo.Pop()
                designPanel.ReportState = undo.PriorState
                finishedDesignerRequirements = undo.PriorRequirements
                If finishedDesignerUndo.Count > 0 Then
                    finishedDesignerUndo.Peek().ExpectedReport = candidate.Report
                    finishedDesignerUndo.Peek().ExpectedContentRevision = updated.ContentRevision
                End If
            Else
                ' A new intent can only descend from the latest context. Older preserved
                ' states no longer have a coherent ancestry once a later edit is committed.
                If finishedDesignerUndo.Count > 0 AndAlso
                   Not Object.ReferenceEquals(finishedDesignerUndo.Peek().ExpectedReport, current.ActiveReport) Then
                    ' Existing entries refer to a report that is no longer the live one.
                    finishedDesignerUndo.Clear()
                End If
                ' Stores the pre-commit layout, bindings, state, requirements and brief, along
                ' with the report instance and content revision the next undo must find.
                finishedDesignerUndo.Push(New FinishedDesignerUndoSnapshot With {
                .Layout = current.Layout,
                .Bindings = current.Bindings,
                .ExpectedReport = candidate.Report,
                .View = current.ActiveView,
                .PriorState = previousState,
                .ExpectedContentRevision = updated.ContentRevision,
                .PriorRequirements = finishedDesignerRequirements.ToList(),
                .PriorBrief = previousBrief
            })
                finishedDesignerRequirements = If(candidate.Contract.requirements, New List(Of String)()).ToList()
            End If
            ' Ties the retained requirements to the newly opened report instance for later
            ' guidance text.
            finishedDesignerRequirementsReport = candidate.Report
            ' After an undo this follows the restored prior state, so returning to an unchanged
            ' design clears the flag.
            GlobalVars.ViewChangesMade = designPanel.ReportState = ReportState.Changed

            candidate.Result.AppliedOperationCount = candidate.OperationCount
            candidate.Result.Revision = appliedRevision
            candidate.Result.StatusMarkdown = $"The editable report is ready in the Designer ({candidate.Result.PageCount} page(s) with the current query data). Use Preview to view it or Save to keep it."
            Return candidate.Result
        Catch ex As Exception
            ' Native commit is transactional: a failed open must not
            ' leave the designer on the invalid candidate when the active report did not change.
            If current.ActiveView.FRDesignerBridgitSettings IsNot Nothing Then current.ActiveView.FRDesignerBridgitSettings.FinishedReportDesignBrief = previousBrief
            Try
                ' The pre-commit layout is rebuilt from the snapshot taken before the open and
                ' reopened with its earlier state. If that rebuild fails too, both failures are
                ' reported in one message.
                Dim restoredReport = FinishedReportDesignerNativeBuilder.CloneReport(
                    current.Layout, current.Data, current.Bindings)
                designPanel.ReportState = ReportState.None
                designPanel.OpenReport(restoredReport)
                designPanel.ReportState = previousState
                candidate.Report.Dispose()
            Catch restoreFailure As Exception
                Return New FinishedReportDesignerApplyResult With {
                    .ErrorMessage = "The Designer could not load the prepared report or restore the previous layout: " &
                                    restoreFailure.Message
                }
            End Try
            Return New FinishedReportDesignerApplyResult With {.ErrorMessage = ex.Message}
        Finally
            ' Runs on every exit, including the early returns inside the Catch.
            FinishedReportFormLoading = previousLoadingState
        End Try
    End Function

    ''' <summary>
    ''' When called off the UI thread it posts itself and returns at once. An unknown id, such as
    ''' one already removed by commit, is ignored.
    ''' </summary>
    Private Sub DiscardFinishedDesignerCandidate(candidateId As String) Implements IFinishedReportDesignerBridgitHost.Discard
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() DiscardFinishedDesignerCandidate(candidateId))
            Return
        End If

        Dim candidate As FinishedDesignerCandidate = Nothing
        If finishedDesignerCandidates.TryGetValue(candidateId, candidate) Then
            finishedDesignerCandidates.Remove(candidateId)
            candidate.Report.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Awaits the UI-thread result publisher for this contract and result.
    ''' </summary>
    Private Async Function PublishFinishedDesignerResultAsync(contract As FinishedReportDesignerAssistantContract, result As FinishedReportDesignerApplyResult) As Task Implements IFinishedReportDesignerBridgitHost.PublishResultAsync
        Await PublishFinishedDesignerResultOnUiAsync(contract, result)
    End Function

#End Region

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Designer-owned components are released only on explicit disposal; the base class runs in
        ' both cases.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
