' Applies an assistant's dashboard plan to the live DevExpress dashboard designer as one
' rollback-protected transaction, builds preview candidates on a disposable hidden Visualize form,
' and reports outcomes to the designer chat. The apply method checks cancellation, ownership, host
' health and the state revision before touching the dashboard. It then handles undo and whole-XML
' replacement on their own paths, or runs validated operations between a snapshot and either an
' undo push or a restore. The candidate method runs a copy of the contract on the hidden instance,
' stamped with that instance's own revision, and then copies back layout, runtime state and
' rendered evidence. Option Compare Text makes plain = string comparisons in this file, such as
' the undo_last check, case-insensitive.
Option Compare Text

Imports AppEngine
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports DevExpress.DashboardCommon

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost,
               IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

#Region "Headless agent host"

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Applies one validated assistant contract/operation set to the real
    ''' <see cref="DashboardDesigner"/> instance on the UI thread.
    ''' </summary>
    ''' <remarks>
    ''' This method contains the entire apply transaction. It verifies the live
    ''' designer owner and state revision, snapshots the dashboard before mutation,
    ''' executes every operation, refreshes the designer, and restores the
    ''' snapshot taken before mutation if any operation fails.
    ''' Native designer commands run outside a BeginUpdate block; all other
    ''' operations are batched inside one.
    ''' </remarks>
    Private Async Function ApplyVisualizeDesignerPlanCoreAsync(assistantContract As VisualizeDesignerAssistantContract,
                                                               token As CancellationToken,
                                                               isStillOwned As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult)

        ' Cancellation and ownership are checked before any designer state is read. The
        ' isStillOwned delegate comes from the caller, and False means this request no longer
        ' controls the designer, so a failure result is returned instead of an exception.
        token.ThrowIfCancellationRequested()
        If IsDisposed OrElse Disposing OrElse Not isStillOwned() Then
            Return New VisualizeDesignerApplyResult With {
                .Success = False,
                .ErrorMessage = "The Visualize Designer is no longer owned by this request."
            }
        End If
        ' A missing contract is reported as a failed result rather than thrown, so callers always
        ' receive a VisualizeDesignerApplyResult for bad input.
        If assistantContract Is Nothing Then
            Dim result = New VisualizeDesignerApplyResult()
            result.Success = False
            result.ErrorMessage = "the dashboard plan was empty."
            Return result
        End If
        ' While designerBridgitHostHealthy is False, every plan is refused here, before the
        ' revision check or any mutation, and HostHealthy=False is passed back to the caller.
        If Not designerBridgitHostHealthy Then
            Return New VisualizeDesignerApplyResult With {
                .Success = False,
                .HostHealthy = False,
                .ErrorMessage = "the Visualize Designer mutation host is unavailable for this session because its previous rollback could not be verified. Reopen the designer before making another Bridgit change."
            }
        End If

        ' A Nothing responseKind becomes an empty string, and the value is trimmed and
        ' lower-cased. This lets the ordinal comparisons below match any spacing or casing, for
        ' example " Undo_Last " becomes "undo_last".
        Dim kindForApply = (If(assistantContract.responseKind, "")).Trim().ToLowerInvariant()
        Dim dashboardForApply = DashboardDesigner1?.Dashboard
        If dashboardForApply Is Nothing Then
            Dim result2 = New VisualizeDesignerApplyResult()
            result2.Success = False
            result2.ErrorMessage = "no dashboard is loaded in Visualize Designer."
            Return result2
        End If

        ' In async mode the data reload is awaited with the request token before the transaction
        ' check and the revision read.
        If DashboardDesigner1.AsyncMode Then
            Await DashboardDesigner1.ReloadDataAsync(token)
        End If
        ' This check repeats before and after every operation and after the final refresh, so
        ' whatever it enforces is re-verified at each step of the transaction.
        EnsureVisualizeDesignerTransactionActive(dashboardForApply)
        Dim revisionBeforeApply = GetVisualizeDesignerStateRevision()
        ' This is optimistic concurrency: a blank expectedRevision, or one that differs from the
        ' live revision after trimming and a case-insensitive compare, returns StaleState with the
        ' current revision and leaves the dashboard untouched.
        If String.IsNullOrWhiteSpace(assistantContract.expectedRevision) OrElse
           Not String.Equals(assistantContract.expectedRevision.Trim(), revisionBeforeApply.Revision, StringComparison.OrdinalIgnoreCase) Then
            Return New VisualizeDesignerApplyResult With {
                .Success = False,
                .StaleState = True,
                .StateRevision = revisionBeforeApply.Revision,
                .ErrorMessage = "the dashboard changed after this plan was prepared. The plan must be regenerated from the current Visualize Designer state."
            }
        End If
        ' This is checked again because the awaited reload above may have yielded long enough for
        ' cancellation or a change of owner.
        token.ThrowIfCancellationRequested()
        If Not isStillOwned() Then
            Return New VisualizeDesignerApplyResult With {
                .Success = False,
                .ErrorMessage = "The Visualize Designer host changed before applying the plan."
            }
        End If

        ' Undo skips validation, snapshotting and the operation loop entirely; its result comes
        ' straight from the stored snapshot.
        If String.Equals(kindForApply, "undo_last", StringComparison.Ordinal) Then
            Return RestoreLastVisualizeDesignerSnapshot()
        End If

        If String.Equals(kindForApply, "replace_dashboard_xml", StringComparison.Ordinal) Then
            ' The third argument is False only for a contract marked as a prepared undo. A data
            ' refresh follows only on success, and the lambda picks an async or synchronous reload
            ' to match the designer's mode.
            Dim xmlCmd = ApplyVisualizeDesignerDashboardXml(dashboardForApply, assistantContract.dashboardXml, Not assistantContract.IsPreparedUndo)
            If xmlCmd.Success Then
                Await RefreshCommittedVisualizeDesignerAsync(xmlCmd, Function()
                    If DashboardDesigner1.AsyncMode Then
                        Return DashboardDesigner1.ReloadDataAsync(token)
                    End If
                    DashboardDesigner1.ReloadData()
                    Return Task.CompletedTask
                End Function)
            End If
            Return xmlCmd
        End If

        ' A Nothing operation list becomes an empty list, so validation and the loop never see
        ' Nothing.
        Dim operations = If(assistantContract.operations, New List(Of VisualizeDesignerOperation)())
        Dim validationErrors = ValidateVisualizeDesignerOperations(dashboardForApply, operations)
        ' All validation messages are joined with spaces into one error. Nothing has been mutated
        ' yet, so no rollback is needed on this path.
        If validationErrors.Count > 0 Then
            Dim result = New VisualizeDesignerApplyResult()
            result.Success = False
            result.ErrorMessage = String.Join(" ", validationErrors)
            Return result
        End If
        ' Capture restore data from the current live dashboard.
        Dim commandSnapshot = CaptureVisualizeDesignerSnapshot(dashboardForApply)

        ' appliedCount numbers the log entries and also identifies the failing step: on an
        ' exception, appliedCount + 1 is the step that threw.
        Dim appliedCount = 0
        ' Tracks whether a BeginUpdate batch is open, so that EndUpdate is called exactly once for
        ' each batch, including on the failure path.
        Dim editTransactionOpen = False
        Try
            ' Record the initial runtime state when an operation changes it.
            If operations.Any(AddressOf VisualizeOperationChangesInitialState) AndAlso commandSnapshot.RuntimeState IsNot Nothing Then
                ' The snapshot's runtime-state XML is loaded into a DashboardState and written as
                ' the initial state before any operation runs.
                Dim initialState = New DevExpress.DashboardCommon.DashboardState()
                initialState.LoadFromXml(commandSnapshot.RuntimeState)
                WriteVisualizeInitialState(dashboardForApply, initialState)
            End If

            For Each operation In operations
                EnsureVisualizeDesignerTransactionActive(dashboardForApply)
                ' Native commands run with no update batch open, so a pending batch is closed
                ' first. Runs of other operations share one batch: for [filter, native, filter]
                ' the sequence is Begin, filter, End, native, Begin, filter, and the last End
                ' comes after the loop.
                If String.Equals((If(operation.operation, "")).Trim(), "execute_native_command", StringComparison.OrdinalIgnoreCase) Then
                    If editTransactionOpen Then
                        dashboardForApply.EndUpdate()
                        editTransactionOpen = False
                    End If
                    ApplyVisualizeDesignerOperation(dashboardForApply, operation)
                Else
                    If Not editTransactionOpen Then
                        dashboardForApply.BeginUpdate()
                        editTransactionOpen = True
                    End If
                    ApplyVisualizeDesignerOperation(dashboardForApply, operation)
                End If
                EnsureVisualizeDesignerTransactionActive(dashboardForApply)
                ' The count rises only after the operation and its post-check succeed, so an
                ' operation that throws is never counted as applied.
                appliedCount += 1
                ' Each applied operation is logged with its step number, and any Nothing field is
                ' logged as an empty string.
                BridgitChatLogger.LogEvent(designerChatId,
                                           "visualize_designer.operation_applied",
                                           New With {
                                               .StepNumber = appliedCount,
                                               .Operation = If(operation.operation, ""),
                                               .ItemName = If(operation.itemName, ""),
                                               .DataSourceName = If(operation.dataSourceName, ""),
                                               .NativeCommandName = If(operation.nativeCommandName, ""),
                                               .TargetItemName = If(operation.targetItemName, ""),
                                               .NativeCommandValue = If(operation.nativeCommandValue, ""),
                                               .NativeCheckState = If(operation.nativeCheckState, "")
                                           },
                                           "",
                                           BridgitChatType.VizDesigner.ToString())
            Next

            ' The final batch must be closed before the reload and refresh below, so they see the
            ' committed changes.
            If editTransactionOpen Then
                dashboardForApply.EndUpdate()
                editTransactionOpen = False
            End If
            ' Host-test-only deterministic rollback hook.
            If visualizeDesignerTestThrowAfterMutation Then
                Throw New InvalidOperationException("deliberate host-test commit failure")
            End If
            ' Async designers always reload; synchronous designers reload only when
            ' an operation requires requerying the data.
            If DashboardDesigner1.AsyncMode Then
                ' The async reload uses the request token, so cancellation here lands in the Catch
                ' and triggers a restore.
                Await DashboardDesigner1.ReloadDataAsync(token)
            ElseIf operations.Any(AddressOf VisualizeDesignerOperationRequiresDataReload) Then
                DashboardDesigner1.ReloadData()
            End If

            ' Selection and parameter changes restore the recorded initial state.
            If operations.Any(Function(operation) {"set_filter_selection", "clear_filter_selection", "set_range_selection", "upsert_parameter", "set_parameter_value", "remove_parameter"}.Contains(If(operation.operation, "").Trim(), StringComparer.OrdinalIgnoreCase)) Then RestoreVisualizeInitialState()

            ' Refresh is followed by DoEvents, which pumps pending messages so the designer
            ' redraws before the closing checks. The reference check afterwards catches a
            ' Dashboard swapped during that pump and treats it as a failure that rolls back.
            DashboardDesigner1.Refresh()
            Application.DoEvents()
            EnsureVisualizeDesignerTransactionActive(dashboardForApply)
            If Not ReferenceEquals(DashboardDesigner1.Dashboard, dashboardForApply) Then
                Throw New InvalidOperationException("the live Dashboard reference changed during the transaction")
            End If
            ' The form title is set to "Visualize*" only once every check has passed.
            Text = "Visualize*"
            ' The pre-mutation snapshot becomes an undo entry only here, after success, so a plan
            ' that fails never adds an undo step.
            PushVisualizeDesignerUndoSnapshot(commandSnapshot)
            ' The revision is recomputed after mutation and returned in StateRevision.
            Dim revisionAfterApply = GetVisualizeDesignerStateRevision()
            Dim cmdResult = New VisualizeDesignerApplyResult()
            cmdResult.Success = True
            cmdResult.AppliedOperationCount = appliedCount
            cmdResult.StateRevision = revisionAfterApply.Revision
            ' Example: with appliedCount = 1 the text is "Applied 1 dashboard step in Visualize
            ' Designer."; with 3 it is "Applied 3 dashboard steps in Visualize Designer."
            Dim statusMarkdown = If(appliedCount = 1, "Applied 1 dashboard step in Visualize Designer.", String.Format("Applied {0} dashboard steps in Visualize Designer.", appliedCount))
            cmdResult.StatusMarkdown = statusMarkdown
            ' The audit entry is recorded only on the success path, after the undo snapshot is
            ' pushed.
            VisualizeDesignerMutationAuditRegistry.Record(dashboardForApply, operations)
            Return cmdResult
        Catch ex As Exception
            ' An open batch is closed first and any error from EndUpdate is swallowed, so the
            ' snapshot restore always runs.
            If editTransactionOpen Then
                Try
                    dashboardForApply.EndUpdate()
                Catch
                End Try
                editTransactionOpen = False
            End If
            ' A failed plan must roll back to the original live dashboard.
            Dim restoreVerified = RestoreVisualizeDesignerSnapshot(dashboardForApply, commandSnapshot)
            ' A cancellation is rethrown only after a verified restore.
            If TypeOf ex Is OperationCanceledException AndAlso restoreVerified Then Throw

            ' AppliedOperationCount is 0 because the restore reverted every step. HostHealthy
            ' reports whether the restore was verified. A cancellation whose restore was not
            ' verified is not rethrown and ends up as this failure result.
            Dim result = New VisualizeDesignerApplyResult With {
                .Success = False,
                .AppliedOperationCount = 0,
                .HostHealthy = restoreVerified,
                .StateRevision = GetVisualizeDesignerStateRevision().Revision
            }
            ' Example: if the third operation throws, appliedCount is 2 and the message reads
            ' "step 3 failed (...)", with the wording chosen by whether the restore was verified.
            result.ErrorMessage = If(restoreVerified,
                String.Format("step {0} failed ({1}); the original dashboard was restored and verified.", appliedCount + 1, ex.Message),
                String.Format("step {0} failed ({1}); rollback could not be verified, so Bridgit dashboard changes are disabled until Visualize Designer is reopened.", appliedCount + 1, ex.Message))
            Return result
        End Try
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Applies one candidate to a transient hidden Visualize instance and
    ''' captures the resulting layout, runtime state and rendered evidence.
    ''' </summary>
    ''' ---------------------------------------------------------------------------
    Private Async Function PrepareVisualizeDesignerCandidateAsync(candidate As VisualizeDesignerCandidate,
                                                                  token As CancellationToken,
                                                                  isStillOwned As Func(Of Boolean)) As Task(Of VisualizeDesignerCandidate)
        ' These are the same pre-checks as the apply path, but here a change of ownership throws
        ' OperationCanceledException instead of returning a result.
        token.ThrowIfCancellationRequested()
        If Not isStillOwned() Then Throw New OperationCanceledException("The Visualize Designer request changed.", token)

        ' The candidate is applied to a transient hidden host that is always
        ' disposed. The user-visible designer is never used.
        Dim hidden = New Visualize() With {
            .isBridgitPreview = True,
            .ShowInTaskbar = False,
            .ClientSize = New Drawing.Size(1400, 900)
        }
        ' The outer Finally disposes the hidden form whether the candidate succeeds, fails or is
        ' cancelled.
        Try
            ' Force synchronous loading so Dashboard.Load never runs on a worker
            ' that can outlive the transient host.
            Dim forceHandle = hidden.Handle
            ' Reading Handle above creates the hidden form's window without showing it; async mode
            ' is then switched off so loading and reloading run synchronously on this thread.
            hidden.DashboardDesigner1.AsyncMode = False
            hidden.DashboardDesigner1.DataSourceOptions.ObjectDataSourceLoadingBehavior =
                CType(1, DevExpress.DataAccess.DocumentLoadingBehavior)
            ' When the candidate has no Layout yet, the baseline XML is used, so the first
            ' candidate in a chain starts from the baseline dashboard.
            Dim candidateSnapshot = New VisualizeDesignerDashboardSnapshot With {
                .Xml = If(candidate.Layout, candidate.Baseline.Xml)
            }
            candidateSnapshot.DataSourceBindings.AddRange(candidate.PreviewBindings)
            ' The detached dashboard belongs to this method and is disposed in the inner Finally,
            ' which runs before the form is disposed.
            Dim dashboard = hidden.CreateDetachedVisualizeDesignerDashboard(candidateSnapshot)
            Try
                hidden.DashboardDesigner1.Dashboard = dashboard
                ' The designer control's handle is forced before ReloadData so the reload runs
                ' against a created control.
                Dim designerHandle = hidden.DashboardDesigner1.Handle
                hidden.DashboardDesigner1.ReloadData()

                ' A saved runtime state, such as filter selections, is restored before the
                ' operations run, so the hidden designer starts where the previous candidate
                ' ended.
                If candidate.RuntimeState IsNot Nothing Then
                    Dim state = New DevExpress.DashboardCommon.DashboardState()
                    state.LoadFromXml(candidate.RuntimeState)
                    hidden.DashboardDesigner1.SetDashboardState(state)
                End If

                ' Undo only restores the runtime checkpoint; it is not sent
                ' through the operation executor.
                If candidate.Contract.responseKind = "undo_last" Then
                    ' Undo is reported as one successful step even though no executor ran; the
                    ' runtime state loaded above is its whole effect.
                    candidate.Result = New VisualizeDesignerApplyResult() With {
                        .Success = True,
                        .AppliedOperationCount = 1
                    }
                Else
                    ' A JSON round trip yields a separate contract object, so setting
                    ' expectedRevision below does not alter candidate.Contract. Serialization uses
                    ' default options and deserialization uses VisualizeDesignerJson.Options.
                    Dim chainContract = JsonSerializer.Deserialize(Of VisualizeDesignerAssistantContract)(
                        JsonSerializer.Serialize(Of VisualizeDesignerAssistantContract)(candidate.Contract, CType(Nothing, JsonSerializerOptions)), VisualizeDesignerJson.Options)
                    ' The revision is taken from the hidden instance itself, so the contract is
                    ' compared against the freshly loaded hidden dashboard rather than the
                    ' revision it carried.
                    chainContract.expectedRevision = hidden.GetVisualizeDesignerStateRevision().Revision
                    ' The contract runs on the hidden instance with the same token and ownership
                    ' delegate, so cancellation reaches it as well.
                    candidate.Result = Await hidden.ApplyVisualizeDesignerContractAsync(chainContract, token, isStillOwned)
                End If

                ' Capture happens only on success. A failed Result is returned with the
                ' candidate's previous Layout and RuntimeState left unchanged.
                If candidate.Result.Success Then
                    ' Capture the result from the hidden designer.
                    token.ThrowIfCancellationRequested()
                    If Not isStillOwned() Then Throw New OperationCanceledException("The Visualize Designer request changed.", token)
                    ' Layout, runtime state and rendered evidence are read before the Finally
                    ' blocks dispose the dashboard and the form.
                    candidate.Layout = hidden.CaptureVisualizeDesignerSnapshot(dashboard).Xml
                    candidate.RuntimeState = hidden.DashboardDesigner1.GetDashboardState().SaveToXml()
                    candidate.Result.RenderedEvidence = hidden.CaptureVisualizeDesignerRenderedEvidence(candidate.Result.RenderedImages, token, isStillOwned)
                End If
            Finally
                dashboard?.Dispose()
            End Try
        Finally
            hidden.Dispose()
        End Try
        ' The same candidate object is returned with Result updated, plus Layout, RuntimeState and
        ' evidence when the apply succeeded.
        Return candidate
    End Function

#End Region

#Region "Visualize designer agent speech/UI synchronization"

    ''' <summary>
    ''' Sends the spoken result of an applied contract to the designer chat.
    ''' </summary>
    Private Async Function NotifyVisualizeDesignerApplyResultAsync(assistantContract As VisualizeDesignerAssistantContract,
                                                                   result As VisualizeDesignerApplyResult) As Task
        ' Nothing is sent when the chat is missing or disposed or the result is Nothing. The
        ' spoken text is built from both the contract and the result.
        If designerAiChat IsNot Nothing AndAlso Not designerAiChat.IsDisposed AndAlso result IsNot Nothing Then
            Await NotifyVisualizeDesignerVoiceTextAsync(BuildVisualizeDesignerVoiceResultText(assistantContract, result), result.Success, "")
        End If
    End Function

    ''' <summary>
    ''' Publishes the Visualize result text to the designer chat while its
    ''' standalone Visualize context is active.
    ''' </summary>
    ''' <param name="resultText">Spoken/displayed plain text describing
    ''' successful or failed application.</param>
    ''' <param name="success">Whether the contract application completed
    ''' successfully.</param>
    Private Async Function NotifyVisualizeDesignerVoiceTextAsync(resultText As String,
                                                                 success As Boolean,
                                                                 statusKind As String) As Task Implements IVisualizeDesignerCancellableHost.NotifyVisualizeDesignerVoiceTextAsync
        ' The update is published only while the designer chat has a standalone VizDesigner
        ' context active for this form.
        If designerAiChat IsNot Nothing AndAlso Not designerAiChat.IsDisposed AndAlso
           My.Forms.BridgeIt_Form.IsStandaloneContextActive(designerAiChat, BridgitChatType.VizDesigner, Me) Then
            ' success selects both the disposition ("completed" or "failed") and the status kind.
            ' The result text is used as both ResultText and StatusMessage, and RunId is the
            ' chat's current voice request id.
            Dim update As New ReportBuilderVoiceWorkflowContextUpdate With {
                .ChatId = designerChatId,
                .ResultText = resultText,
                .Disposition = If(success, "completed", "failed"),
                .StatusKind = If(success, "visualize_designer_completed", "visualize_designer_failed"),
                .RunId = DesignerVoiceWorkflowQueue.CurrentRequestId(designerChatId),
                .StatusMessage = resultText,
                .ErrorText = "",
                .UpdatedAtUtc = DateTime.UtcNow
            }
            ' The chat's result handler is awaited, so callers resume only after the update has
            ' been delivered.
            Await designerAiChat.NotifyReportBuilderVoiceWorkflowResultAsync(update)
        End If
    End Function

#End Region

End Class
