' Handles a chat request to run the opened report: it chooses which SQL to run, checks that it is
' read-only for the connection's provider, and then queues a run or answers with a redirect.
' TryBuildResponse picks the SQL in priority order: SQL supplied with the request, then pending
' unbounded SQL, then the active query artifact or opened report SQL, then the last applied
' conversation SQL. It then takes one of three paths: a saved Example Report run, an opened
' Advanced Query run, or a redirect to Home > Run View. QueueRun does not execute anything itself;
' it marks the per-chat snapshot in BuilderChatContextRegistry as having a pending run, and the
' host acts on that shared state. Every other helper goes through an optional callback and falls
' back to false, an empty value or Nothing when that callback is absent.
Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderOpenedReportRunService

    ''' <summary>
    ''' Delegates for read-only detection, SQL resolution, parameter handling and response building;
    ''' each private helper checks its own delegate for Nothing before invoking it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderOpenedReportRunCallbacks

    Public Sub New(callbacks As ReportBuilderOpenedReportRunCallbacks)
        ' A Nothing argument is replaced with an empty callback set, so the field itself is never
        ' Nothing, although any individual delegate inside it may be.
        _callbacks = If(callbacks, New ReportBuilderOpenedReportRunCallbacks())
    End Sub

    ''' <summary>
    ''' Returns Nothing only when there is no context or no run was requested, so the caller can
    ''' fall through to other handling; every other path returns whatever BuildContractResponse
    ''' produces.
    ''' </summary>
    Friend Function TryBuildResponse(context As ReportBuilderRequestContext,
                                     responseId As String,
                                     Optional suppliedRunSql As String = "") As ChatResponse
        If context Is Nothing OrElse Not context.OpenedReportRunRequested Then
            Return Nothing
        End If

        context.OpenedReportRunRequested = True
        ' Nothing becomes an empty string, so the supplied SQL is always a trimmed, non-null value
        ' for the checks below.
        Dim suppliedSql = (If(suppliedRunSql, "")).Trim()
        Dim suppliedReadOnlySql = LooksLikeReadOnlySql(suppliedSql)
        Dim pendingRunSql = ResolvePendingUnboundedRunSql(context)
        Dim activeArtifactSql = ReportBuilderRetrievedSavedExampleService.ResolveActiveQueryArtifactSql(context)
        Dim activeArtifactReadOnlySql = LooksLikeReadOnlySql(activeArtifactSql)
        ' Active artifact SQL is preferred only when it looks read-only; otherwise the opened
        ' report's current SQL is used, even if that SQL is empty.
        Dim openedReportReadOnlySql = If(activeArtifactReadOnlySql, activeArtifactSql, context.CurrentOpenedReportSql)
        ' Opened report context counts as runnable when its SQL source is the advanced query
        ' editor or a saved example; for any other source it depends on the active artifact SQL
        ' being read-only.
        Dim canRunFromOpenReportContext = If(IsAdvancedQueryEditorSqlSource(context) OrElse IsSavedExampleSqlSource(context), True, activeArtifactReadOnlySql)
        ' The opened report SQL is chosen for the run only when no read-only SQL was supplied, no
        ' pending unbounded SQL exists, the context is runnable and the chosen SQL itself looks
        ' read-only.
        Dim canRunOpenedReportSql = Not suppliedReadOnlySql AndAlso
                                    String.IsNullOrWhiteSpace(pendingRunSql) AndAlso
                                    canRunFromOpenReportContext AndAlso
                                    LooksLikeReadOnlySql(openedReportReadOnlySql)
        ' Priority is supplied read-only SQL, then pending SQL, then opened report SQL. Example:
        ' supplied is empty and pending is "SELECT * FROM T", so the validated SQL is the pending
        ' SQL; canRunOpenedReportSql is false because pending is non-empty, so the applied SQL is
        ' also the pending SQL.
        Dim sqlToValidate = If(suppliedReadOnlySql,
                               suppliedSql,
                               If(String.IsNullOrWhiteSpace(pendingRunSql), openedReportReadOnlySql, pendingRunSql))
        ' This can differ from sqlToValidate. Example: no pending SQL, and the opened report SQL
        ' is read-only but the context is not runnable; sqlToValidate then holds the opened report
        ' SQL, while this value becomes the empty pendingRunSql.
        Dim sqlToApplyBeforeRun = If(suppliedReadOnlySql,
                                     suppliedSql,
                                     If(canRunOpenedReportSql, openedReportReadOnlySql, pendingRunSql))
        ' The last applied conversation SQL is used only when no other candidate exists, and only
        ' if it looks read-only; it sets both variables so they agree.
        If String.IsNullOrWhiteSpace(sqlToValidate) Then
            Dim lastAppliedSql = ResolveLastAppliedConversationSql(context)
            If LooksLikeReadOnlySql(lastAppliedSql) Then
                sqlToValidate = lastAppliedSql
                sqlToApplyBeforeRun = lastAppliedSql
            End If
        End If
        ' Keeps the SQL as it was before parameter values are substituted, so the example-report
        ' checks and the signature comparison below work on the unsubstituted text.
        Dim exampleReportReadOnlySql = sqlToValidate
        ' A request counts as an Example Report run only when pending unbounded SQL is not the
        ' chosen source, and at least one saved-example signal holds: read-only artifact SQL, a
        ' saved-example source, a match with the last retrieved example, or a chat-imported
        ' example run.
        Dim isExampleReportSql = (suppliedReadOnlySql OrElse String.IsNullOrWhiteSpace(pendingRunSql)) AndAlso
                                 (activeArtifactReadOnlySql OrElse
                                  IsSavedExampleSqlSource(context) OrElse
                                  IsLastRetrievedSavedExampleSql(context, exampleReportReadOnlySql) OrElse
                                  IsChatImportedSavedExampleRun(context, exampleReportReadOnlySql))
        ' Separates a run of the retrieved example as-is from a run of SQL derived from it; this
        ' choice only changes the messages and the logged source.
        Dim isOriginalExampleReportRun = isExampleReportSql AndAlso
                                         IsOriginalSavedExampleRun(context, exampleReportReadOnlySql)
        ' Substitutes parameter values the user supplied; when that callback is missing, the SQL
        ' is only trimmed.
        sqlToValidate = ApplySuppliedVdmParameterValues(context, sqlToValidate)
        ' When substitution changes the normalized signature, the run uses the substituted SQL.
        ' When the signature is unchanged, sqlToApplyBeforeRun is kept as it was, which may still
        ' be empty.
        If Not String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sqlToValidate),
                             ConnectionKnowledgeStore.NormalizeExampleSqlSignature(exampleReportReadOnlySql),
                             StringComparison.OrdinalIgnoreCase) Then
            sqlToApplyBeforeRun = sqlToValidate
        End If

        ' Example reports may reference completed views. Keep Report Builder's
        ' application-level SELECT/WITH guard, but do not run local whole-object
        ' schema validation before the normal VDM queue.
        If Not ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(
            If(ReportBuilderProviderMetadataService.ResolveProviderInfo(context.ConnectionName)?.ProviderKind, ""), sqlToValidate) Then
            Dim blockedContract = New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .sql = "",
                .answer = ReportBuilderSqlSafetyService.BuildReadOnlySqlBlockedAnswer(),
                .explanation = "Blocked a database-changing command before the run was queued."
            }
            Return BuildContractResponse(blockedContract, responseId, context)
        End If
        ' Recording happens only after the read-only guard has passed, and it stores the
        ' parameter-substituted SQL rather than the unsubstituted example text.
        ReportBuilderSqlAuthority.Record(
            context.ChatId,
            "run_requested",
            sqlToValidate,
            "",
            "model_selected_or_explicit_run",
            ReportBuilderValidationProvenance.LocalAdvisory)

        ' Placeholders are read from the substituted SQL, so only those still left unfilled are
        ' logged here and passed along with the status update.
        Dim sqlParameters = ExtractVdmParameterPlaceholders(sqlToValidate)
        If sqlParameters.Count > 0 Then
            BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.opened_report_run_parameters_preserved",
                                       New With {.view = context.ViewName,
                                                  .parameters = sqlParameters,
                                                  .request = context.LatestUserMessage},
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
        End If

        If isExampleReportSql Then
            ' Fills the case traced above, where the applied SQL was empty but validated SQL
            ' existed, so the example run is never queued with empty text when validated SQL is
            ' available.
            If String.IsNullOrWhiteSpace(sqlToApplyBeforeRun) Then
                sqlToApplyBeforeRun = sqlToValidate
            End If

            Dim exampleRunStarted = False
            ' The original/derived flag chooses the status text, the answer and the explanation
            ' together, so all three describe the same kind of run.
            Dim exampleRunProcessingMessage = If(isOriginalExampleReportRun,
                                                 "The saved Example Report run has been queued for VDM. Wait for the host run status before saying it completed.",
                                                 "The current Advanced Query run has been queued for VDM. Wait for the host run status before saying it completed.")
            Dim exampleRunAnswer = If(isOriginalExampleReportRun,
                                      "Running the retrieved saved Example Report query through VDM.",
                                      "Running the current Advanced Query through VDM.")
            Dim exampleRunExplanation = If(isOriginalExampleReportRun,
                                           "Queued the normal VDM run action for the retrieved saved Example Report. Live schema validation was not used to block this curated example pattern.",
                                           "Queued the normal VDM run action for the current query derived from the selected saved example or successful query.")
            BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.saved_example_report_run_requested",
                                       New With {.view = context.ViewName,
                                                  .source = If(isOriginalExampleReportRun, "retrieved_saved_example", "saved_example_derived_current_sql"),
                                                  .sql_available = Not String.IsNullOrWhiteSpace(sqlToApplyBeforeRun),
                                                  .execution_mode = "queued_post_response_normal_vdm_run"},
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
            ' QueueRun returns false when the chat id is empty or no registry snapshot exists. In
            ' that case no status is published, no capture is registered, and the answer tells the
            ' user to use Home > Run View.
            exampleRunStarted = QueueRun(context.ChatId, sqlToApplyBeforeRun)
            If exampleRunStarted Then
                ' Publish the processing status before the assistant reply reaches the UI so
                ' the user cannot see the pre-run state as a completed run.
                ReportBuilderWorkflowStatusService.PublishStatus(
                    context.ChatId,
                    "run_queued",
                    exampleRunProcessingMessage,
                    sqlToApplyBeforeRun,
                    "",
                    "",
                    sqlParameters,
                    False,
                    "",
                    "",
                    0L,
                    context.ConnectionName,
                    False,
                    Nothing)
                ' A successful-query capture is registered only after the run has been queued, so
                ' a failed queue leaves no pending capture behind.
                RegisterPendingSuccessfulQueryCaptureForSavedExampleRun(context, sqlToApplyBeforeRun, sqlToValidate)
            End If
            Dim exampleRunContract = New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = If(exampleRunStarted,
                             exampleRunAnswer,
                             "I could not start the saved Example Report run from chat. Please use Home > Run View."),
                .sql = "",
                .explanation = If(exampleRunStarted,
                                  exampleRunExplanation,
                                  "The saved Example Report run could not be queued.")
            }
            Return BuildContractResponse(exampleRunContract, responseId, context)
        End If

        ' Either of the first two conditions lets execution fall through to the queue below. In
        ' the normal-run Advanced Query case, sqlToApplyBeforeRun may be empty, and QueueRun then
        ' stores empty pending SQL.
        If String.Equals(context.OpenedReportRunMode, "normal-run", StringComparison.OrdinalIgnoreCase) AndAlso
           context.OpenedReportUsesAdvancedQuery Then
            ' Normal Advanced Query report: queue the same action path as Home > Run View.
        ElseIf LooksLikeReadOnlySql(sqlToApplyBeforeRun) Then
            ' Explicit read-only run request: apply the requested SQL with Home > Run View semantics.
        Else
            ' The redirect path logs the request and returns without queuing anything or touching
            ' the registry snapshot.
            BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.opened_report_run_redirected",
                                       New With {.view = context.ViewName,
                                                  .mode = context.OpenedReportRunMode,
                                                  .request = context.LatestUserMessage},
                                       context.ConnectionName,
                                       BridgitChatType.ReportBuilder.ToString())
            Dim contract = New ReportBuilderAssistantPayload() With {
                .intent = "answer",
                .answer = "This opened report is not using Advanced Query. To run it, click Home > Run View.",
                .sql = "",
                .explanation = "Redirected execution to the normal VDM run path because the opened report is not an Advanced Query report."
            }
            Return BuildContractResponse(contract, responseId, context)
        End If

        ' The sql_source label is "latest_user_sql" only for supplied read-only SQL; every other
        ' source, including pending SQL, is logged as "opened_report".
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.opened_advanced_report_run_requested",
                                   New With {.view = context.ViewName,
                                              .has_parameters = context.OpenedReportHasEnabledParameters,
                                              .sql_source = If(suppliedReadOnlySql,
                                                               "latest_user_sql",
                                                               "opened_report"),
                                              .sql_available = Not String.IsNullOrWhiteSpace(sqlToApplyBeforeRun),
                                              .execution_mode = "queued_post_response_normal_vdm_run"},
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())
        ' Uses the same QueueRun path as the example branch, so the host sees the same pending
        ' flags whichever branch queued the run.
        Dim advancedRunStarted = QueueRun(context.ChatId, sqlToApplyBeforeRun)
        If advancedRunStarted Then
            ReportBuilderWorkflowStatusService.PublishStatus(
                context.ChatId,
                "run_queued",
                "The opened Advanced Query report run has been queued for VDM. Wait for the host run status before saying it completed.",
                sqlToApplyBeforeRun,
                "",
                "",
                sqlParameters,
                False,
                "",
                "",
                0L,
                context.ConnectionName,
                False,
                Nothing)
        End If
        ' A non-empty pending unbounded SQL here means the user approved that SQL. A capture is
        ' registered for it, and the approved SQL, preferring the applied text over the validated
        ' text, is handed to the optional store callback.
        If advancedRunStarted AndAlso Not String.IsNullOrWhiteSpace(pendingRunSql) Then
            RegisterPendingSuccessfulQueryCaptureForApprovedRun(context, sqlToApplyBeforeRun, sqlToValidate)
            Dim approvedSql = (If(sqlToApplyBeforeRun, "")).Trim()
            If String.IsNullOrWhiteSpace(approvedSql) Then
                approvedSql = (If(sqlToValidate, "")).Trim()
            End If
            ' The store step is skipped silently when the callback is not configured.
            _callbacks.StoreApprovedUnboundedSql?.Invoke(context, approvedSql)
        End If
        ' The answer wording depends on whether the run was queued and whether the SQL came from
        ' the user; the sql field stays empty in every case.
        Dim advancedRunContract = New ReportBuilderAssistantPayload() With {
            .intent = "answer",
            .answer = If(advancedRunStarted,
                         If(suppliedReadOnlySql,
                            "Running the supplied SQL through VDM.",
                            "The report is being executed, and the results will be displayed in the Detail Grid when the query has completed."),
                         "I could not start the opened report run from chat. Please use Home > Run View."),
            .sql = "",
            .explanation = If(advancedRunStarted,
                              If(suppliedReadOnlySql,
                                 "Queued the normal VDM run action for the supplied SQL after the chat response completes.",
                                 "Queued the normal VDM run action for the opened Advanced Query report after the chat response completes."),
                              "The opened report run could not be queued.")
        }
        Return BuildContractResponse(advancedRunContract, responseId, context)
    End Function

    ''' <summary>
    ''' Marks a run as pending in the chat's shared snapshot instead of executing it. It returns
    ''' True whenever a snapshot was found and written back, whether or not the artifact was
    ''' changed.
    ''' </summary>
    Friend Function QueueRun(chatId As String, sqlToApplyBeforeRun As String) As Boolean
        If String.IsNullOrWhiteSpace(chatId) Then
            Return False
        End If
        Dim snapshot As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, snapshot) OrElse snapshot Is Nothing Then
            Return False
        End If
        snapshot.PendingOpenedReportRunRequested = True
        ' The pending SQL is stored trimmed and may be empty; Nothing becomes an empty string.
        snapshot.PendingOpenedReportRunSql = (If(sqlToApplyBeforeRun, "")).Trim()
        If snapshot.WorkingContext Is Nothing Then
            ' Creates the working context when it is missing, so the artifact check below can read
            ' it without a null check on WorkingContext.
            snapshot.WorkingContext = New ReportBuilderWorkingContext()
        End If
        ' The artifact is updated only when it already held SQL, and its CurrentSql is replaced
        ' only by non-empty SQL. An empty artifact is left untouched.
        If snapshot.WorkingContext.ActiveQueryArtifact IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(snapshot.WorkingContext.ActiveQueryArtifact.CurrentSql) Then
            If Not String.IsNullOrWhiteSpace(snapshot.PendingOpenedReportRunSql) Then
                snapshot.WorkingContext.ActiveQueryArtifact.CurrentSql = snapshot.PendingOpenedReportRunSql
            End If
            snapshot.WorkingContext.ActiveQueryArtifact.PendingRunRequested = True
            snapshot.WorkingContext.ActiveQueryArtifact.LastDisposition = "run_requested"
            snapshot.WorkingContext.ActiveQueryArtifact.UpdatedAtUtc = DateTime.UtcNow
        End If
        ' The changes are written back through Upsert so that later reads of the registry,
        ' including the host's, see the pending run.
        BuilderChatContextRegistry.Upsert(snapshot)
        Return True
    End Function

    ''' <summary>
    ''' Returns true only for an Advanced Query report that has enabled parameters and non-empty
    ''' opened report SQL, when SQL is present and there is no pending unbounded SQL. If the SQL
    ''' contains placeholders, the answer depends on whether the enabled parameter names cover all
    ''' of them; otherwise it depends on whether the SQL's normalized signature equals the opened
    ''' report's.
    ''' </summary>
    Private Function ShouldDeferVdmParameterValuesToOpenedReport(context As ReportBuilderRequestContext,
                                                                 pendingRunSql As String,
                                                                 sqlToValidate As String) As Boolean
        If context Is Nothing OrElse
           Not context.OpenedReportUsesAdvancedQuery OrElse
           Not context.OpenedReportHasEnabledParameters OrElse
           String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) OrElse
           String.IsNullOrWhiteSpace(sqlToValidate) OrElse
           Not String.IsNullOrWhiteSpace(pendingRunSql) Then
            Return False
        End If

        Dim parameters = ExtractVdmParameterPlaceholders(sqlToValidate)
        If parameters.Count > 0 Then
            Return ReportBuilderVdmParameterCoverage.CoversAllPlaceholders(parameters, context.OpenedReportEnabledParameterNames)
        End If

        Return String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sqlToValidate),
                             ConnectionKnowledgeStore.NormalizeExampleSqlSignature(context.CurrentOpenedReportSql),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares after trimming and ignoring case, so " Advanced Query Editor " matches; a null
    ''' context gives an empty source and returns false.
    ''' </summary>
    Private Shared Function IsAdvancedQueryEditorSqlSource(context As ReportBuilderRequestContext) As Boolean
        Return String.Equals((If(context?.CurrentOpenedReportSqlSource, "")).Trim(),
                             "advanced query editor",
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only the text before the first colon is compared. Example: "saved-example: Sales" gives
    ''' "saved-example", which returns true, while "saved-examples" returns false.
    ''' </summary>
    Private Shared Function IsSavedExampleSqlSource(context As ReportBuilderRequestContext) As Boolean
        Dim source As String = (If(context?.CurrentOpenedReportSqlSource, "")).Trim()
        If String.IsNullOrWhiteSpace(source) Then
            Return False
        End If
        Dim separatorIndex As Integer = source.IndexOf(":"c)
        Dim sourceKind As String = If(separatorIndex >= 0, source.Substring(0, separatorIndex), source)
        Return String.Equals(sourceKind.Trim(),
                             "saved-example",
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Requires that the previous assistant message reads as a review-only retrieval, and that
    ''' either the edit kind is run_existing or the query action is run_opened_report.
    ''' </summary>
    Private Shared Function IsChatImportedSavedExampleRun(context As ReportBuilderRequestContext,
                                                          sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        If Not LooksLikeRetrievedSavedExampleReview(context.PriorAssistantMessage) Then
            Return False
        End If

        Dim editKind = (If(context.CurrentSqlEditKind, "")).Trim()
        Dim queryAction = (If(context.QueryAction, "")).Trim()
        Return String.Equals(editKind, "run_existing", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(queryAction, "run_opened_report", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' When the artifact has BaseSql, the answer comes from the artifact alone: its signature must
    ''' match and its disposition must be empty, retrieved, review_only or run_requested. QueueRun
    ''' writes run_requested, so running the same example again still counts as original. Without
    ''' BaseSql, it falls back to the callback check or the chat-import check.
    ''' </summary>
    Private Function IsOriginalSavedExampleRun(context As ReportBuilderRequestContext,
                                               sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If
        Dim artifact = context.WorkingContext?.ActiveQueryArtifact
        If artifact IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(artifact.BaseSql) Then
            Dim matchesBase = String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(artifact.BaseSql),
                                            ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql),
                                            StringComparison.OrdinalIgnoreCase)
            Dim disposition = (If(artifact.LastDisposition, "")).Trim()
            Return matchesBase AndAlso
                   (String.IsNullOrWhiteSpace(disposition) OrElse
                    String.Equals(disposition, "retrieved", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(disposition, "review_only", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(disposition, "run_requested", StringComparison.OrdinalIgnoreCase))
        End If

        Return IsLastRetrievedSavedExampleSql(context, sql) OrElse
               IsChatImportedSavedExampleRun(context, sql)
    End Function

    ''' <summary>
    ''' Matches either the full fixed phrase, or both fragments anywhere in the text, ignoring case;
    ''' an empty or Nothing message returns false.
    ''' </summary>
    Private Shared Function LooksLikeRetrievedSavedExampleReview(message As String) As Boolean
        Dim text = If(message, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Return text.IndexOf("Retrieved the stored example report SQL for review only",
                            StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               (text.IndexOf("I pulled the saved",
                             StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                text.IndexOf("for review only",
                             StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' Fills in the retrieved-example fields only when none are recorded yet, which keeps an
    ''' existing retrieval intact. The run-requested flag is set in every case where a snapshot is
    ''' found.
    ''' </summary>
    Private Shared Sub EnsureChatImportedSavedExampleParameterState(context As ReportBuilderRequestContext,
                                                                    sql As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        Dim snapshot As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, snapshot) OrElse snapshot Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(snapshot.LastRetrievedSavedExampleSql) Then
            snapshot.LastRetrievedSavedExampleSourceKind = "example_report"
            snapshot.LastRetrievedSavedExampleName = ExtractImportedViewName(context.PriorAssistantMessage)
            snapshot.LastRetrievedSavedExampleSql = sql.Trim()
            ' Starts an empty, case-insensitive map of parameter values, so later lookups by
            ' parameter name ignore case.
            snapshot.PendingRetrievedSavedExampleParameterValues = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        End If
        snapshot.PendingRetrievedSavedExampleRunRequested = True
        BuilderChatContextRegistry.Upsert(snapshot)
    End Sub

    ''' <summary>
    ''' Returns the trimmed text between the prefix and the next period, or to the end of the text.
    ''' Example: "Imported VDM view: Sales Summary. Done" gives "Sales Summary"; a missing prefix
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function ExtractImportedViewName(message As String) As String
        Dim text = If(message, "")
        Dim prefix = "Imported VDM view:"
        Dim index = text.IndexOf(prefix, StringComparison.OrdinalIgnoreCase)
        If index < 0 Then
            Return ""
        End If

        Dim valueStart = index + prefix.Length
        Dim valueEnd = text.IndexOf("."c, valueStart)
        If valueEnd < 0 Then
            valueEnd = text.Length
        End If
        Return text.Substring(valueStart, valueEnd - valueStart).Trim()
    End Function

    ''' <summary>
    ''' Builds the capture for an approved unbounded run. The user request and its revision come
    ''' from the pending unbounded request stored in the snapshot, while the approval fields come
    ''' from the latest user message.
    ''' </summary>
    Private Sub RegisterPendingSuccessfulQueryCaptureForApprovedRun(context As ReportBuilderRequestContext,
                                                                    sqlToApplyBeforeRun As String,
                                                                    sqlToValidate As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If
        Dim snapshot As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, snapshot) OrElse snapshot Is Nothing Then
            Return
        End If

        Dim captureSql As String = (If(sqlToApplyBeforeRun, "")).Trim()
        If String.IsNullOrWhiteSpace(captureSql) Then
            captureSql = (If(sqlToValidate, "")).Trim()
        End If
        ' Read-only detection is checked again here, and a capture is not registered for SQL that
        ' fails it; a missing callback also makes this check fail.
        If Not LooksLikeReadOnlySql(captureSql) Then
            Return
        End If

        Dim userRequest As String = (If(snapshot.PendingUnboundedUserRequest, "")).Trim()
        If String.IsNullOrWhiteSpace(userRequest) Then
            ' Falls back to the effective task request when the snapshot holds no pending
            ' unbounded request text.
            userRequest = BuildEffectiveTaskRequest(context)
        End If
        Dim explanation As String = (If(snapshot.PendingUnboundedExplanation, "")).Trim()
        If String.IsNullOrWhiteSpace(explanation) Then
            explanation = "The generated SQL was approved to run as a full unfiltered result set."
        End If

        Dim capture = New ReportBuilderSuccessfulQueryCapture() With {
            .ChatId = context.ChatId,
            .ConversationInstanceId = (If(snapshot.ConversationInstanceId, "")).Trim(),
            .UserRequest = userRequest,
            .UserRequestRevision = snapshot.PendingUnboundedUserRequestRevision,
            .ApprovalUserRequest = (If(context.LatestUserMessage, "")).Trim(),
            .ApprovalUserRequestRevision = snapshot.LatestUserRequestRevision,
            .Explanation = explanation,
            .Sql = captureSql
        }
        ' The capture is stored per chat id; the logged signature lets log entries be matched to
        ' the queued SQL without comparing raw text.
        ReportBuilderPendingSuccessfulQueryRegistry.Upsert(context.ChatId, capture)
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.successful_query_capture_registered_for_run",
                                   New With {
                                       .mode = "approved_pending_unbounded_sql",
                                       .user_request = capture.UserRequest,
                                       .approval_user_request = capture.ApprovalUserRequest,
                                       .sql_signature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(capture.Sql)
                                   },
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' The saved-example variant takes the user request from the effective task request, falling
    ''' back to the latest message, and uses the latest request revision for both revision fields.
    ''' </summary>
    Private Sub RegisterPendingSuccessfulQueryCaptureForSavedExampleRun(context As ReportBuilderRequestContext,
                                                                        sqlToApplyBeforeRun As String,
                                                                        sqlToValidate As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If
        Dim snapshot As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, snapshot) OrElse snapshot Is Nothing Then
            Return
        End If

        Dim captureSql As String = (If(sqlToApplyBeforeRun, "")).Trim()
        If String.IsNullOrWhiteSpace(captureSql) Then
            captureSql = (If(sqlToValidate, "")).Trim()
        End If
        If Not LooksLikeReadOnlySql(captureSql) Then
            Return
        End If

        Dim userRequest As String = BuildEffectiveTaskRequest(context)
        If String.IsNullOrWhiteSpace(userRequest) Then
            userRequest = (If(context.LatestUserMessage, "")).Trim()
        End If
        ' The source name is taken from the active artifact when present; an empty name keeps the
        ' generic explanation.
        Dim sourceName As String = If(snapshot.WorkingContext?.ActiveQueryArtifact?.SourceName, "").Trim()
        Dim explanation As String = "The saved-example-derived SQL was run through VDM."
        If Not String.IsNullOrWhiteSpace(sourceName) Then
            explanation = $"The saved-example-derived SQL from {sourceName} was run through VDM."
        End If

        Dim capture = New ReportBuilderSuccessfulQueryCapture() With {
            .ChatId = context.ChatId,
            .ConversationInstanceId = (If(snapshot.ConversationInstanceId, "")).Trim(),
            .UserRequest = userRequest,
            .UserRequestRevision = snapshot.LatestUserRequestRevision,
            .ApprovalUserRequest = (If(context.LatestUserMessage, "")).Trim(),
            .ApprovalUserRequestRevision = snapshot.LatestUserRequestRevision,
            .Explanation = explanation,
            .Sql = captureSql
        }
        ReportBuilderPendingSuccessfulQueryRegistry.Upsert(context.ChatId, capture)
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.successful_query_capture_registered_for_run",
                                   New With {
                                       .mode = "saved_example_derived_sql",
                                       .user_request = capture.UserRequest,
                                       .approval_user_request = capture.ApprovalUserRequest,
                                       .sql_signature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(capture.Sql)
                                   },
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' A missing callback makes every SQL count as not read-only, which turns off each read-only
    ''' branch in TryBuildResponse.
    ''' </summary>
    Private Function LooksLikeReadOnlySql(sql As String) As Boolean
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso
               _callbacks.LooksLikeReadOnlySql.Invoke(sql)
    End Function

    ''' <summary>
    ''' Returns the pending unbounded SQL trimmed, or an empty string when the callback is missing
    ''' or returns Nothing.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then
            Return ""
        End If
        Return (If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), "")).Trim()
    End Function

    ''' <summary>
    ''' Returns the last applied conversation SQL trimmed, or an empty string when the callback is
    ''' missing or returns Nothing.
    ''' </summary>
    Private Function ResolveLastAppliedConversationSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveLastAppliedConversationSql Is Nothing Then
            Return ""
        End If
        Return (If(_callbacks.ResolveLastAppliedConversationSql.Invoke(context), "")).Trim()
    End Function

    Private Function IsLastRetrievedSavedExampleSql(context As ReportBuilderRequestContext,
                                                    sql As String) As Boolean
        Return _callbacks.IsLastRetrievedSavedExampleSql IsNot Nothing AndAlso
               _callbacks.IsLastRetrievedSavedExampleSql.Invoke(context, sql)
    End Function

    ''' <summary>
    ''' A missing callback returns the SQL unchanged apart from trimming, so the signature
    ''' comparison in TryBuildResponse then finds no change.
    ''' </summary>
    Private Function ApplySuppliedVdmParameterValues(context As ReportBuilderRequestContext,
                                                     sql As String) As String
        If _callbacks.ApplySuppliedVdmParameterValues Is Nothing Then
            Return (If(sql, "")).Trim()
        End If
        Return (If(_callbacks.ApplySuppliedVdmParameterValues.Invoke(context, sql), "")).Trim()
    End Function

    ''' <summary>
    ''' Never returns Nothing, so callers can read Count directly.
    ''' </summary>
    Private Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        If _callbacks.ExtractVdmParameterPlaceholders Is Nothing Then
            Return New List(Of String)()
        End If
        Return If(_callbacks.ExtractVdmParameterPlaceholders.Invoke(sql), New List(Of String)())
    End Function

    ''' <summary>
    ''' Falls back to a fixed sentence when the callback is missing.
    ''' </summary>
    Private Function BuildVdmParameterValueRequest(parameters As IReadOnlyList(Of String),
                                                   actionText As String) As String
        If _callbacks.BuildVdmParameterValueRequest Is Nothing Then
            Return "I preserved the VDM parameter placeholders in the SQL for the normal VDM runtime path."
        End If
        Return _callbacks.BuildVdmParameterValueRequest.Invoke(parameters, actionText)
    End Function

    ''' <summary>
    ''' The fallback applies only when primary is Nothing; an empty primary string is returned as
    ''' is.
    ''' </summary>
    Private Function NormalizeSummary(primary As String,
                                      fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Return If(primary, fallback)
        End If
        Return _callbacks.NormalizeSummary.Invoke(primary, fallback)
    End Function

    ''' <summary>
    ''' Without the callback, the context's EffectiveUserRequest is used, trimmed, with a null
    ''' context giving an empty string.
    ''' </summary>
    Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then
            Return (If(context?.EffectiveUserRequest, "")).Trim()
        End If
        Return (If(_callbacks.BuildEffectiveTaskRequest.Invoke(context), "")).Trim()
    End Function

    ''' <summary>
    ''' Returns Nothing when the callback is missing. TryBuildResponse then returns Nothing even
    ''' after a run has been queued, so callers cannot rely on Nothing to mean that no run was
    ''' requested.
    ''' </summary>
    Private Function BuildContractResponse(contract As ReportBuilderAssistantPayload,
                                           responseId As String,
                                           context As ReportBuilderRequestContext) As ChatResponse
        If _callbacks.BuildContractResponse Is Nothing Then
            Return Nothing
        End If
        Return _callbacks.BuildContractResponse.Invoke(contract, responseId, context)
    End Function

End Class
