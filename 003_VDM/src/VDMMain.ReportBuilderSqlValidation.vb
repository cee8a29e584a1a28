' Handles what happens after report-builder SQL runs in the builder chat, and checks generated SQL
' against the database before it runs. When a run fails,
' CaptureReportBuilderAutoRunExecutionFailure moves to the UI thread. It then handles either a
' manual run, using its stored run evidence, or the pending auto-run described by the
' builderChatAutoRun* fields. For an auto-run it records a pending repair and publishes a
' run_failed status. When a run succeeds,
' TryPromotePendingReportBuilderSuccessfulQueryAfterExecution publishes run_completed, resets the
' auto-run fields, and moves a matching pending successful-query capture to validated so the user
' can approve it. TryValidateReportBuilderSql resolves the provider kind, builds provider-specific
' validation SQL and runs it with a short timeout. It returns Nothing on pass or bypass, or a
' ReportBuilderDatabaseFailure. The active chat id comes from builderAiChat.Tag, and the
' registries are keyed by that chat id.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Linq
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Records a failed report execution. It reads form fields and builderAiChat, so a call from
    ''' another thread is re-posted with the same arguments through BeginInvoke and returns at once;
    ''' the caller does not wait for the failure to be handled.
    ''' </summary>
    Private Sub CaptureReportBuilderAutoRunExecutionFailure(ByVal connectionName As String, ByVal rawError As String, Optional ByVal databaseFailure As ReportBuilderDatabaseFailure = Nothing)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String, String, ReportBuilderDatabaseFailure)(AddressOf CaptureReportBuilderAutoRunExecutionFailure), connectionName, rawError, databaseFailure)
            Return
        End If

        ' A null chat control or a non-string Tag gives an empty id after the trim, which skips
        ' the manual-run branch below.
        Dim activeRunChatId As String = TryCast(builderAiChat?.Tag, String)
        activeRunChatId = If(activeRunChatId, "").Trim()
        If Not String.IsNullOrWhiteSpace(activeRunChatId) Then
            Dim activeEvidence As ReportBuilderRunEvidence = Nothing
            Dim activeEvidenceConversationInstanceId As String =
                ResolveBuilderChatConversationInstanceId(activeRunChatId)
            ' Manual-run path: evidence is looked up for the active chat within its current
            ' conversation instance. The branch is taken only when that evidence has Source
            ' exactly "manual" (ordinal compare); any other outcome falls through to the auto-run
            ' handling.
            If ReportBuilderRunEvidenceRegistry.TryTake(activeRunChatId, activeEvidenceConversationInstanceId, activeEvidence) AndAlso
               activeEvidence IsNot Nothing AndAlso
               String.Equals(activeEvidence.Source, "manual", StringComparison.Ordinal) Then
                Dim activeContext As BuilderChatContext = Nothing
                ' Returns silently when there is no error text or no chat context, or when
                ' HasMatchingActiveWorkflowRun says the context's last workflow run does not match
                ' the evidence's run id and SQL. This keeps a failure from an earlier run from
                ' overwriting the status of a newer one.
                If String.IsNullOrWhiteSpace(rawError) OrElse
                   Not BuilderChatContextRegistry.TryGet(activeRunChatId, activeContext) OrElse
                   activeContext Is Nothing OrElse
                   Not ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun(
                        activeContext.LastWorkflowStatusKind,
                        activeContext.LastWorkflowRunId,
                        activeEvidence.RunId,
                        activeContext.LastWorkflowResultSql,
                        activeEvidence.DispatchedSql) Then
                    Return
                End If

                ' Publishes run_failed with the evidence's run id and dispatched SQL. Unlike the
                ' auto-run path, this branch stores no pending repair and sends nothing to the
                ' chat.
                ReportBuilderWorkflowStatusService.PublishStatus(
                    activeRunChatId,
                    "run_failed",
                    BuildReportBuilderRunFailureUserMessage(rawError),
                    activeEvidence.DispatchedSql,
                    rawError,
                    activeEvidence.RunId,
                    Nothing,
                    True,
                    "run_failed",
                    "",
                    0L,
                    connectionName,
                    True,
                    Nothing)
                Return
            End If
        End If

        ' An auto-run owned by a chat other than the active manual chat has its run evidence
        ' cleared here, before the checks below can return.
        Dim autoRunChatId As String = If(builderChatAutoRunChatId, "").Trim()
        If Not String.IsNullOrWhiteSpace(autoRunChatId) AndAlso
           Not String.Equals(autoRunChatId, activeRunChatId, StringComparison.Ordinal) Then
            ReportBuilderRunEvidenceRegistry.Clear(autoRunChatId)
        End If

        Dim autoRunSql As String = If(builderChatAutoRunSql, "").Trim()
        Dim rawFailureText As String = If(rawError, "").Trim()
        ' All four are required. A missing auto-run chat or SQL means no auto-run is pending, and
        ' blank error text gives nothing to repair.
        If String.IsNullOrWhiteSpace(autoRunChatId) OrElse
           String.IsNullOrWhiteSpace(autoRunSql) OrElse
           String.IsNullOrWhiteSpace(rawFailureText) OrElse
           builderAiChat Is Nothing Then
            Return
        End If

        ' The auto-run must belong to the chat that is shown now; failures for a chat the user has
        ' left are dropped.
        Dim activeChatId As String = TryCast(builderAiChat.Tag, String)
        If Not String.Equals(autoRunChatId, activeChatId, StringComparison.Ordinal) Then
            Return
        End If
        ' The auto-run generation must be positive and equal to the current validation generation,
        ' so no newer validation has started. It must also be above the last notified generation.
        ' Example: autoRun=3, current=3, lastNotified=2 continues; lastNotified=3 returns, so each
        ' generation is reported at most once.
        If builderChatAutoRunValidationGeneration <= 0 OrElse
           builderChatAutoRunValidationGeneration <> builderChatValidationGeneration OrElse
           builderChatLastValidationGenerationNotified >= builderChatAutoRunValidationGeneration Then
            Return
        End If
        ' The request must still be current for the connection, conversation instance and user
        ' request revision captured when the auto-run was dispatched.
        If Not IsReportBuilderRequestCurrent(autoRunChatId,
                                             builderChatAutoRunConnectionName,
                                             builderChatAutoRunConversationInstanceId,
                                             builderChatAutoRunUserRequestRevision) Then
            Return
        End If

        ' Connection name fallback order: the argument, then the auto-run field, then the selected
        ' application connection or the chat context's connection.
        Dim actualConnectionName As String = If(connectionName, "").Trim()
        If String.IsNullOrWhiteSpace(actualConnectionName) Then
            actualConnectionName = If(builderChatAutoRunConnectionName, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(actualConnectionName) Then
            actualConnectionName = ResolveReportBuilderValidationConnectionName(autoRunChatId)
        End If

        Dim cleanError As String = rawFailureText
        ' When the caller passes no classified failure, it is treated as Unavailable, so only
        ' explicit DatabaseSql failures reach the chat repair step at the end.
        Dim failure As ReportBuilderDatabaseFailure = If(databaseFailure,
                                                         ReportBuilderDatabaseFailure.Unavailable(rawFailureText))
        ' Any pending success capture is cleared before the repair is stored, so this failed SQL
        ' cannot later be promoted as a successful query.
        ReportBuilderPendingSuccessfulQueryRegistry.Clear(autoRunChatId)
        StoreReportBuilderPendingRepair(autoRunChatId,
                                        actualConnectionName,
                                        autoRunSql,
                                        cleanError,
                                        "database_execution",
                                        Nothing,
                                        failure)
        ' The status includes the parameter placeholders found in the failed SQL, along with the
        ' cleaned error and the resolved connection.
        ReportBuilderWorkflowStatusService.PublishStatus(
            autoRunChatId,
            "run_failed",
            BuildReportBuilderRunFailureUserMessage(cleanError),
            autoRunSql,
            cleanError,
            "",
            ExtractVdmParameterPlaceholders(autoRunSql),
            True,
            "run_failed",
            "",
            0L,
            actualConnectionName,
            True,
            Nothing)
        ' Only SQL errors returned by the database are sent to the chat as a validation error
        ' under the auto-run generation; connection and availability failures stop at the status
        ' message.
        If failure.Kind = ReportBuilderDatabaseFailureKind.DatabaseSql Then
            SendReportBuilderValidationErrorToChat(
                autoRunChatId,
                builderChatAutoRunValidationGeneration,
                actualConnectionName,
                cleanError,
                "")
        End If
    End Sub

    ''' <summary>
    ''' Resets every auto-run field, but only when chatId matches the stored auto-run chat after
    ''' trimming; calls for other chats change nothing. Setting the generation to 0 makes the
    ''' generation check in the failure handler reject later failure callbacks.
    ''' </summary>
    Private Sub ClearReportBuilderAutoRunExecutionFailureContext(ByVal chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        If Not String.Equals(If(builderChatAutoRunChatId, "").Trim(), chatId.Trim(), StringComparison.Ordinal) Then Return
        builderChatAutoRunValidationGeneration = 0
        builderChatAutoRunChatId = ""
        builderChatAutoRunConversationInstanceId = ""
        builderChatAutoRunUserRequestRevision = 0
        builderChatAutoRunConnectionName = ""
        builderChatAutoRunSql = ""
        builderChatAutoRunRunId = ""
    End Sub

    ''' <summary>
    ''' Runs after a successful execution. It publishes run completion, resets the auto-run context,
    ''' and then either skips, defers or marks the pending successful-query capture as validated,
    ''' depending on conversation, SQL match and row count.
    ''' </summary>
    Private Sub TryPromotePendingReportBuilderSuccessfulQueryAfterExecution()
        If builderAiChat Is Nothing Then
            Return
        End If

        Dim chatId As String = TryCast(builderAiChat.Tag, String)
        If String.IsNullOrWhiteSpace(chatId) Then
            Return
        End If

        Dim currentConversationInstanceId As String =
            ResolveBuilderChatConversationInstanceId(chatId)
        Dim runEvidence As ReportBuilderRunEvidence = Nothing
        ' Without run evidence for the current conversation, nothing happens, not even the
        ' completion status.
        If Not ReportBuilderRunEvidenceRegistry.TryTake(chatId,
                                                        currentConversationInstanceId,
                                                        runEvidence) OrElse
           runEvidence Is Nothing Then
            Return
        End If

        Dim executedSql As String = If(runEvidence.DispatchedSql, "").Trim()
        If String.IsNullOrWhiteSpace(executedSql) Then
            Return
        End If

        ' The row count comes from the shared binding table and is 0 when the table is absent or
        ' cannot be read.
        Dim resultRowCount As Integer = GetReportBuilderExecutionResultRowCount()
        ' Completion is published before the capture checks, so it happens even when promotion is
        ' skipped later. The source label becomes, for example, "manual_run_evidence", or
        ' "execution_run_evidence" when Source is null.
        Dim publishedRunCompletionStatus As Boolean =
            TryPublishReportBuilderRunCompletedStatus(
                chatId,
                executedSql,
                resultRowCount,
                $"{If(runEvidence.Source, "execution")}_run_evidence",
                runEvidence.RunId)
        ' After this reset, a late failure callback for this chat no longer passes the auto-run
        ' checks.
        ClearReportBuilderAutoRunExecutionFailureContext(chatId)
        Dim pendingCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        ' With no pending capture, a skip is logged only when the executed SQL matches the chat's
        ' last generated SQL. In that case generated SQL ran but there was nothing to promote;
        ' other SQL is not logged.
        If Not ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(chatId, pendingCapture) OrElse
           pendingCapture Is Nothing Then
            Dim context As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
                Dim generatedSql As String = If(context.LastGeneratedSql, "").Trim()
                If Not String.IsNullOrWhiteSpace(executedSql) AndAlso
                   Not String.IsNullOrWhiteSpace(generatedSql) AndAlso
                   ReportBuilderSqlMatches(generatedSql, executedSql) Then
                    BridgitChatLogger.LogEvent(
                        chatId,
                        "reportbuilder.knowledge_promotion_skipped",
                        New With {.Reason = "no_pending_capture",
                                  .ExecutedSqlSignature = NormalizeReportBuilderSqlExecutionSignature(executedSql)},
                        ResolveReportBuilderValidationConnectionName(chatId),
                        BridgitChatType.ReportBuilder.ToString())
                End If
            End If
            Return
        End If

        ' A capture from another conversation instance is discarded and its feedback hidden. When
        ' the current instance id is empty, any capture matches.
        If Not ReportBuilderConversationMatches(pendingCapture.ConversationInstanceId,
                                                currentConversationInstanceId) Then
            ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
            HideReportBuilderSuccessfulQueryFeedback("", "successfulQuery")
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.knowledge_promotion_skipped",
                New With {.Reason = "stale_conversation_capture",
                          .CaptureConversationInstanceId = If(pendingCapture.ConversationInstanceId, ""),
                          .CurrentConversationInstanceId = currentConversationInstanceId},
                ResolveReportBuilderValidationConnectionName(chatId),
                BridgitChatType.ReportBuilder.ToString())
            Return
        End If

        ' On a SQL mismatch the capture is kept and only the feedback is hidden ("deferred"), so a
        ' later run of the captured SQL can still promote it.
        If Not ReportBuilderSqlMatches(pendingCapture.Sql, executedSql) Then
            HideReportBuilderSuccessfulQueryFeedback("", "successfulQuery")
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.knowledge_promotion_deferred",
                New With {.Reason = "executed_sql_mismatch",
                          .PendingSqlSignature = NormalizeReportBuilderSqlExecutionSignature(pendingCapture.Sql),
                          .ExecutedSqlSignature = NormalizeReportBuilderSqlExecutionSignature(executedSql)},
                ResolveReportBuilderValidationConnectionName(chatId),
                BridgitChatType.ReportBuilder.ToString())
            Return
        End If

        ' An empty result cancels promotion. The capture and any pending repair are cleared, and a
        ' zero_result retrieval outcome with score 0.0 is recorded against the capture's user
        ' request revision.
        If resultRowCount <= 0 Then
            ReportBuilderPendingSuccessfulQueryRegistry.Clear(chatId)
            ClearReportBuilderPendingRepairForChat(chatId)
            HideReportBuilderSuccessfulQueryFeedback("", "successfulQuery")
            RecordReportBuilderRetrievalOutcome(
                ResolveReportBuilderValidationConnectionName(chatId),
                chatId,
                "zero_result",
                0.0,
                "Generated SQL executed but returned no rows.",
                resultRowCount,
                pendingCapture.UserRequestRevision)
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.knowledge_promotion_skipped",
                New With {.Reason = "zero_result_execution", .ResultRowCount = resultRowCount},
                ResolveReportBuilderValidationConnectionName(chatId),
                BridgitChatType.ReportBuilder.ToString())
            Return
        End If

        Dim validated As ReportBuilderSuccessfulQueryCapture = Nothing
        ' The capture is marked validated using its own SQL, the row count and the current
        ' conversation. Approval feedback is shown only when marking succeeds, so the capture is
        ' not used further until the user approves it.
        If ReportBuilderPendingSuccessfulQueryRegistry.TryMarkValidated(chatId, pendingCapture.Sql, resultRowCount, validated, currentConversationInstanceId) Then
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.successful_query_pending_user_approval",
                New With {.ResultRowCount = resultRowCount, .RunCompletionStatusPublished = publishedRunCompletionStatus},
                ResolveReportBuilderValidationConnectionName(chatId),
                BridgitChatType.ReportBuilder.ToString())
            ShowReportBuilderSuccessfulQueryFeedback()
        End If
    End Sub

    ''' <summary>
    ''' Publishes run_completed for the chat's active workflow run and returns whether a completion
    ''' is in place. It returns False when the chat id is blank, the context is missing, or the run
    ''' does not match.
    ''' </summary>
    Private Function TryPublishReportBuilderRunCompletedStatus(ByVal chatId As String, ByVal executedSql As String, ByVal resultRowCount As Integer, Optional ByVal completionSource As String = "execution_result", Optional ByVal runId As String = "") As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then Return False
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return False

        Dim completedRunId As String = If(runId, "").Trim()
        ' A terminal completion is published only for the currently active workflow run.
        ' Repeating the same terminal status does not publish it again.
        Dim statusKind As String = If(context.LastWorkflowStatusKind, "").Trim()
        If String.Equals(statusKind, "run_completed", StringComparison.OrdinalIgnoreCase) Then
            ' For a repeat, this returns True without publishing when the run id equals the last
            ' run id and the SQL matches or no result SQL was recorded. A repeated completion for
            ' the same run therefore still reports success.
            Return String.Equals(completedRunId,
                                 If(context.LastWorkflowRunId, "").Trim(),
                                 StringComparison.Ordinal) AndAlso
                   (String.IsNullOrWhiteSpace(context.LastWorkflowResultSql) OrElse
                    ReportBuilderSqlMatches(context.LastWorkflowResultSql, executedSql))
        End If

        ' For any other current status, the guard must confirm that the run id and SQL belong to
        ' the active workflow run before completion is published.
        If Not ReportBuilderRunCompletionGuards.HasMatchingActiveWorkflowRun(
            statusKind,
            context.LastWorkflowRunId,
            completedRunId,
            context.LastWorkflowResultSql,
            executedSql) Then
            Return False
        End If

        ' When no executed SQL is given, the status carries the workflow's last result SQL.
        Dim statusSql As String = If(executedSql, "").Trim()
        If String.IsNullOrWhiteSpace(statusSql) Then statusSql = If(context.LastWorkflowResultSql, "").Trim()
        ' Singular only for exactly 1. For example, 1234 becomes "1,234 hits" (N0 uses the current
        ' culture's group separator), and a negative count is clamped to "0 hits".
        Dim rowCountText As String = If(resultRowCount = 1, "1 hit", $"{Math.Max(0, resultRowCount):N0} hits")
        Dim resultObservation As BridgitResultObservation = BuildReportBuilderResultObservation(context, completedRunId, resultRowCount, statusSql)
        Dim completionMessage As String = $"The report run completed and returned {rowCountText}."
        ' The wording depends on whether an observation was built. Nothing comes back when the
        ' disclosure policy is disabled or when building the observation threw.
        If resultObservation IsNot Nothing Then
            completionMessage &= " Bridgit can inspect the privacy-safe result structure and aggregate profile, but not individual returned row values."
        Else
            completionMessage &= " Privacy-safe result observations are disabled, so Bridgit cannot inspect the returned grid."
        End If

        ' The publish result is both logged and returned to the caller.
        Dim status As Boolean = ReportBuilderWorkflowStatusService.PublishStatus(
            chatId,
            "run_completed",
            completionMessage,
            statusSql,
            "",
            completedRunId,
            Nothing,
            False,
            "run_completed",
            "",
            0L,
            ResolveReportBuilderValidationConnectionName(chatId),
            True,
            resultObservation)
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.run_completed_status_published",
            New With {.CompletionSource = If(completionSource, ""),
                      .PreviousStatusKind = statusKind,
                      .ResultRowCount = resultRowCount,
                      .WorkspaceId = context.WorkspaceId,
                      .ObservationAvailable = resultObservation IsNot Nothing,
                      .ObservationContainsRawValues = resultObservation IsNot Nothing AndAlso resultObservation.ContainsRawValues,
                      .Published = status},
            ResolveReportBuilderValidationConnectionName(chatId),
            BridgitChatType.ReportBuilder.ToString())
        Return status
    End Function

    ''' <summary>
    ''' Clears the chat context's pending repair and writes the context back to the registry with
    ''' Upsert. Does nothing for a blank id or an unknown chat.
    ''' </summary>
    Private Shared Sub ClearReportBuilderPendingRepairForChat(ByVal chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            ClearReportBuilderPendingRepair(context)
            BuilderChatContextRegistry.Upsert(context)
        End If
    End Sub

    ''' <summary>
    ''' Returns the context's trimmed conversation instance id, or an empty string when the id is
    ''' blank or the chat is unknown.
    ''' </summary>
    Private Shared Function ResolveBuilderChatConversationInstanceId(ByVal chatId As String) As String
        If String.IsNullOrWhiteSpace(chatId) Then Return ""
        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            Return If(context.ConversationInstanceId, "").Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' An empty current id matches any capture, including an empty one. Otherwise both ids must be
    ''' non-empty and equal (ordinal). Example: current "", captured "abc" gives True; current "x",
    ''' captured "" gives False.
    ''' </summary>
    Private Shared Function ReportBuilderConversationMatches(ByVal captureConversationInstanceId As String,
                                                            ByVal currentConversationInstanceId As String) As Boolean
        Dim current As String = If(currentConversationInstanceId, "").Trim()
        If String.IsNullOrWhiteSpace(current) Then Return True
        Dim captured As String = If(captureConversationInstanceId, "").Trim()
        Return Not String.IsNullOrWhiteSpace(captured) AndAlso
               String.Equals(captured, current, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Blank SQL on either side never matches. Otherwise the match is decided by formatting
    ''' equivalence, not exact text.
    ''' </summary>
    Private Shared Function ReportBuilderSqlMatches(ByVal leftSql As String, ByVal rightSql As String) As Boolean
        If String.IsNullOrWhiteSpace(leftSql) OrElse String.IsNullOrWhiteSpace(rightSql) Then
            Return False
        End If

        Return ReportBuilderSqlAuthority.FormattingEquivalent(leftSql, rightSql)
    End Function

    ''' <summary>
    ''' Gives an empty signature for blank SQL; this value is only used in log events.
    ''' </summary>
    Private Shared Function NormalizeReportBuilderSqlExecutionSignature(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Return ReportBuilderSqlAuthority.Signature(sql)
    End Function

    ''' <summary>
    ''' Any exception while reading the table returns 0, the same as having no table, so callers
    ''' treat it as a zero-row result.
    ''' </summary>
    Private Shared Function GetReportBuilderExecutionResultRowCount() As Integer
        Try
            If GlobalVars.AppConnections.BindingTable IsNot Nothing Then
                Return GlobalVars.AppConnections.BindingTable.Rows.Count
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Builds a privacy-limited description of the result grid under the query-builder disclosure
    ''' policy. The row count is overwritten with the caller's count clamped to 0 or more, instead
    ''' of relying on the table.
    ''' </summary>
    Private Shared Function BuildReportBuilderResultObservation(ByVal context As BuilderChatContext, ByVal runId As String, ByVal resultRowCount As Integer, ByVal sourceSql As String) As BridgitResultObservation
        If context Is Nothing Then Return Nothing
        Try
            Dim disclosurePolicy As BridgitDataDisclosurePolicy = BridgitDataDisclosurePolicy.CreateQueryBuilderDefault()
            If String.Equals(disclosurePolicy.DisclosureLevel, "disabled", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
            Dim resultDataTable As DataTable = Nothing
            If GlobalVars.AppConnections.BindingTable IsNot Nothing Then
                resultDataTable = GlobalVars.AppConnections.BindingTable
            End If
            Dim observation As BridgitResultObservation = BridgitResultObservationService.Build(
                resultDataTable,
                context.WorkspaceId,
                runId,
                context.ConnectionName,
                context.ViewName,
                disclosurePolicy,
                sourceSql)
            observation.ResultRowCount = Math.Max(0, resultRowCount)
            Return observation
        Catch ex As Exception
            ' A failure is logged with the exception type and message, and Nothing is returned, so
            ' completion publishing still continues without an observation.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.result_observation_failed",
                New With {.ExceptionType = ex.GetType().FullName, .Message = ex.Message, .WorkspaceId = context.WorkspaceId},
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The application's selected connection takes priority over the chat context's connection.
    ''' Returns an empty string when neither is set.
    ''' </summary>
    Private Function ResolveReportBuilderValidationConnectionName(ByVal chatId As String) As String
        If Not String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection) Then
            Return GlobalVars.AppConnections.SelectedConnection
        End If
        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            Return context.ConnectionName
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing both when the SQL passes and when validation is skipped (blank inputs or a
    ''' bypass), so callers cannot tell the two apart except from the log. A missing connection
    ''' gives an Unavailable failure.
    ''' </summary>
    Private Function TryValidateReportBuilderSql(ByVal chatId As String, ByVal connectionName As String, ByVal sql As String) As ReportBuilderDatabaseFailure
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(sql) Then Return Nothing

        Dim con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
        If con Is Nothing OrElse con.DConnection Is Nothing Then
            Return ReportBuilderDatabaseFailure.Unavailable($"Connection '{connectionName}' is not available.")
        End If

        Try
            ' A closed connection is reopened and fetched again, and the fetched result is checked
            ' again. An exception from reopening is classified with parametersAttached=False and
            ' connection-open=True.
            If GlobalVars.AppConnections.Closed(connectionName) Then
                GlobalVars.AppConnections.ReOpenConnection(connectionName)
                con = GlobalVars.AppConnections.ReturnConnection(connectionName)
                If con Is Nothing OrElse con.DConnection Is Nothing Then
                    Return ReportBuilderDatabaseFailure.Unavailable($"Connection '{connectionName}' is not available.")
                End If
            End If
        Catch ex As Exception
            Return ReportBuilderDatabaseFailure.FromException(ex, False, True)
        End Try

        ' An empty validation SQL means this provider or SQL shape cannot be checked. The bypass
        ' is logged with its reason and treated as a pass.
        Dim providerKind As String = ResolveReportBuilderProviderKind(connectionName, con)
        Dim validationSql As String = BuildReportBuilderDatabaseValidationSql(providerKind, sql)

        If String.IsNullOrWhiteSpace(validationSql) Then
            LogReportBuilderDatabaseValidationBypassed(chatId, connectionName, providerKind, DetermineReportBuilderDatabaseValidationBypassReason(providerKind, sql))
            Return Nothing
        End If

        Return TryValidateReportBuilderSqlWithProviderCommand(chatId, connectionName, con, providerKind, validationSql, sql)
    End Function

    ''' <summary>
    ''' Runs the provider-specific validation command on the connection's DbConnection and turns any
    ''' exception into a classified failure.
    ''' </summary>
    Private Function TryValidateReportBuilderSqlWithProviderCommand(ByVal chatId As String, ByVal connectionName As String, ByVal con As ConnectionSchema, ByVal providerKind As String, ByVal validationSql As String, ByVal originalSql As String) As ReportBuilderDatabaseFailure
        If con Is Nothing OrElse con.DConnection Is Nothing OrElse con.DConnection.Connection Is Nothing Then
            Return ReportBuilderDatabaseFailure.Unavailable($"Connection '{connectionName}' is not available.")
        End If

        ' A connection that does not expose a DbConnection cannot run commands here, so validation
        ' is bypassed and logged.
        Dim dbConnection As DbConnection = TryCast(con.DConnection.Connection, DbConnection)
        If dbConnection Is Nothing Then
            LogReportBuilderDatabaseValidationBypassed(chatId, connectionName, providerKind, "connection_does_not_expose_dbconnection")
            Return Nothing
        End If

        ' Passed to FromException to show whether execution had started. It is set before the
        ' execute call in every provider branch.
        Dim parametersAttached As Boolean = False

        Try
            If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()

            Using cmd As DbCommand = dbConnection.CreateCommand()
                cmd.CommandText = validationSql
                ' Validation is capped at 15 seconds so a heavy query cannot hold up the chat for
                ' long.
                cmd.CommandTimeout = 15

                ' SQL Server: the original SQL, with its trailing semicolon trimmed, is passed as
                ' the @tsql parameter. Any non-empty scalar text is treated as the database error;
                ' null or DBNull converts to an empty string and counts as a pass.
                If String.Equals(providerKind, "sqlserver", StringComparison.OrdinalIgnoreCase) Then
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@tsql"
                    p.Value = TrimReportBuilderSqlTerminator(originalSql)
                    cmd.Parameters.Add(p)
                    parametersAttached = True

                    Dim sqlServerError As String = Convert.ToString(cmd.ExecuteScalar())
                    If Not String.IsNullOrWhiteSpace(sqlServerError) Then
                        Return ReportBuilderDatabaseFailure.SqlError(sqlServerError.Trim())
                    End If
                ElseIf String.Equals(providerKind, "oracle", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(providerKind, "intersystems", StringComparison.OrdinalIgnoreCase) Then
                    parametersAttached = True
                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SchemaOnly)
                    End Using
                Else
                    ' Other providers run the validation SQL as given with SingleResult only,
                    ' without SchemaOnly.
                    parametersAttached = True
                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleResult)
                    End Using
                End If
            End Using

            ' Reaching this point means no exception and no SQL Server error text, so the check is
            ' logged as passed.
            LogReportBuilderDatabaseValidation(chatId, connectionName, providerKind, "passed", "")
            Return Nothing
        Catch ex As Exception
            ' The outcome is logged as "failed" only for DatabaseSql failures; every other kind is
            ' logged as "unavailable".
            Dim failure As ReportBuilderDatabaseFailure = ReportBuilderDatabaseFailure.FromException(
                ex,
                parametersAttached,
                dbConnection.State = ConnectionState.Open)
            LogReportBuilderDatabaseValidation(
                chatId,
                connectionName,
                providerKind,
                If(failure.Kind = ReportBuilderDatabaseFailureKind.DatabaseSql, "failed", "unavailable"),
                failure.Message)
            Return failure
        End Try
    End Function

    Private Function BuildReportBuilderDatabaseValidationSql(ByVal providerKind As String, ByVal sql As String) As String
        Return ReportBuilderDatabaseValidationService.BuildDatabaseValidationSql(providerKind, sql)
    End Function

    ''' <summary>
    ''' Reopens a closed connection before resolving its provider kind. Any exception gives an empty
    ''' string.
    ''' </summary>
    Private Function ResolveReportBuilderProviderKindForDatabaseValidation(ByVal connectionName As String) As String
        If String.IsNullOrWhiteSpace(connectionName) Then Return ""

        Try
            Dim con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If con IsNot Nothing AndAlso con.DConnection IsNot Nothing AndAlso GlobalVars.AppConnections.Closed(connectionName) Then
                GlobalVars.AppConnections.ReOpenConnection(connectionName)
                con = GlobalVars.AppConnections.ReturnConnection(connectionName)
            End If
            Return ResolveReportBuilderProviderKind(connectionName, con)
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function IsReportBuilderDatabaseValidationSupported(ByVal providerKind As String) As Boolean
        Return ReportBuilderDatabaseValidationService.IsDatabaseValidationSupported(providerKind)
    End Function

    ''' <summary>
    ''' Provider metadata is tried first, and exceptions there are swallowed so the type adapter is
    ''' tried next. A null adapter or an exception from it gives an empty string.
    ''' </summary>
    Private Function ResolveReportBuilderProviderKind(ByVal connectionName As String, ByVal con As ConnectionSchema) As String
        Try
            Dim info As ReportBuilderProviderInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
            If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.ProviderKind) Then
                Return info.ProviderKind.Trim()
            End If
        Catch
        End Try

        Try
            Dim adapter As IReportBuilderTypeProviderAdapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(con)
            Return If(adapter?.ProviderKind, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The checks run in order: unknown provider, then an unsafe SQL shape, and otherwise
    ''' provider_not_supported. Example: provider "sqlserver" with "DELETE FROM t" gives
    ''' not_safe_readonly_select_shape.
    ''' </summary>
    Private Function DetermineReportBuilderDatabaseValidationBypassReason(ByVal providerKind As String, ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(providerKind) Then Return "unknown_provider"
        If Not IsSafeReportBuilderDatabaseValidationSql(sql) Then Return "not_safe_readonly_select_shape"
        Return "provider_not_supported"
    End Function

    ''' <summary>
    ''' Removes only the final semicolon and the whitespace after it: "SELECT 1 ;  " becomes "SELECT
    ''' 1", and "SELECT 1;;" becomes "SELECT 1;".
    ''' </summary>
    Private Shared Function TrimReportBuilderSqlTerminator(ByVal sql As String) As String
        Return Regex.Replace(If(sql, "").Trim(), ";\s*$", "").Trim()
    End Function

    ''' <summary>
    ''' Works on scrubbed text. A semicolon followed by more text means multiple statements and is
    ''' rejected. The text must start with SELECT or WITH, and none of the listed keywords may
    ''' appear as a whole word anywhere. "SELECT 'DROP'" passes because the literal is emptied,
    ''' while a column named exec is rejected.
    ''' </summary>
    Private Shared Function IsSafeReportBuilderDatabaseValidationSql(ByVal sql As String) As Boolean
        Dim scrubbed As String = ScrubSqlForValidationSafety(sql)
        If String.IsNullOrWhiteSpace(scrubbed) Then Return False
        If Regex.IsMatch(scrubbed, ";\s*\S") Then Return False
        If Not Regex.IsMatch(scrubbed, "^\s*(?:SELECT|WITH)\b", RegexOptions.IgnoreCase) Then Return False
        Return Not Regex.IsMatch(scrubbed, "\b(?:INSERT|UPDATE|DELETE|MERGE|CREATE|ALTER|DROP|TRUNCATE|EXEC|EXECUTE|CALL|GRANT|REVOKE)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' String literals are emptied before comments are removed, so "--" inside a literal does not
    ''' cut the line. Quoted identifiers are emptied too. Block comments are matched lazily across
    ''' lines.
    ''' </summary>
    Private Shared Function ScrubSqlForValidationSafety(ByVal sql As String) As String
        Dim scrubbed As String = Regex.Replace(If(sql, ""), "'(?:''|[^'])*'", "''")
        scrubbed = Regex.Replace(scrubbed, """(?:""""|[^""])*""", """""")
        scrubbed = Regex.Replace(scrubbed, "--[^\r\n]*", "")
        scrubbed = Regex.Replace(scrubbed, "/\*.*?\*/", "", RegexOptions.Singleline)
        Return scrubbed.Trim()
    End Function

    ''' <summary>
    ''' Does nothing without a chat id, since log events are keyed by chat.
    ''' </summary>
    Private Sub LogReportBuilderDatabaseValidation(ByVal chatId As String, ByVal connectionName As String, ByVal providerKind As String, ByVal outcome As String, ByVal errorMessage As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.database_validation", New With {.Outcome = If(outcome, "").Trim(), .ProviderKind = If(providerKind, "").Trim(), .ErrorMessage = If(errorMessage, "").Trim()}, connectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    Private Sub LogReportBuilderDatabaseValidationBypassed(ByVal chatId As String, ByVal connectionName As String, ByVal providerKind As String, ByVal reason As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        BridgitChatLogger.LogEvent(chatId, "reportbuilder.database_validation_bypassed", New With {.Reason = If(reason, "").Trim(), .ProviderKind = If(providerKind, "").Trim()}, connectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Joins the outer and inner exception messages, collapses whitespace, and falls back to a
    ''' fixed text when the result is empty.
    ''' </summary>
    Private Function CleanReportBuilderValidationError(ByVal ex As Exception) As String
        If ex Is Nothing Then Return "Unknown database error."
        Dim messageText As String = ex.Message
        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ex.InnerException.Message) Then
            messageText &= " " & ex.InnerException.Message
        End If
        messageText = Regex.Replace(messageText, "\s+", " ").Trim()
        Return If(String.IsNullOrWhiteSpace(messageText), "Unknown database error.", messageText)
    End Function

    ''' <summary>
    ''' Prefixes the summarized error, or uses a generic failure sentence when the summary is empty.
    ''' </summary>
    Private Function BuildReportBuilderRunFailureUserMessage(ByVal errorText As String) As String
        Dim summary As String = SummarizeReportBuilderDatabaseError(errorText)

        If String.IsNullOrWhiteSpace(summary) Then
            Return "The report run failed. The database returned an error while executing the query."
        End If

        Return "The report run failed. Database error: " & summary
    End Function

    ''' <summary>
    ''' Collapses whitespace first. "could not be bound" errors are de-duplicated (case-insensitive)
    ''' and at most three are shown; with five distinct errors, three appear followed by "(2 more
    ''' binding errors.)". Other text keeps its first two sentences, split after ".", "!" or "?".
    ''' </summary>
    Private Function SummarizeReportBuilderDatabaseError(ByVal errorText As String) As String
        Dim normalizedText As String = Regex.Replace(If(errorText, ""), "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalizedText) Then Return ""

        Dim repeatedBindingMatches As MatchCollection = Regex.Matches(normalizedText, "The multi-part identifier ""[^""]+"" could not be bound\.", RegexOptions.IgnoreCase)
        If repeatedBindingMatches.Count > 0 Then
            Dim boundItems As List(Of String) = repeatedBindingMatches.Cast(Of Match)().Select(Function(bindingMatch) bindingMatch.Value.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim shownItems As List(Of String) = boundItems.Take(3).ToList()
            Dim remainingCount As Integer = boundItems.Count - shownItems.Count
            Dim summary As String = String.Join(" ", shownItems)
            If remainingCount > 0 Then
                summary &= $" ({remainingCount} more binding error{If(remainingCount = 1, "", "s")}.)"
            End If
            Return summary
        End If

        Dim sentenceParts As List(Of String) = Regex.Split(normalizedText, "(?<=[.!?])\s+").Where(Function(part) Not String.IsNullOrWhiteSpace(part)).Select(Function(part) part.Trim()).Take(2).ToList()
        Dim sentenceSummary As String = If(sentenceParts.Count > 0, String.Join(" ", sentenceParts), normalizedText)
        ' Text over 360 characters keeps its first 357 characters and gets "...", so the result is
        ' at most 360 characters.
        If sentenceSummary.Length > 360 Then
            sentenceSummary = sentenceSummary.Substring(0, 357).TrimEnd() & "..."
        End If
        Return sentenceSummary
    End Function

End Class
