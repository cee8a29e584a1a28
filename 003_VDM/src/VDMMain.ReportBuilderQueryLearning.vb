' Turns a Report Builder query that ran and returned rows into saved connection knowledge, and
' records rejected or failed queries as learning candidates. CaptureReportBuilderSuccessfulQuery
' is the hub: it checks the capture against the chat's live context in BuilderChatContextRegistry
' and refuses stale captures. It then loads the connection's knowledge profile, upserts the query,
' any repair lesson, the learned joins, the example report, the learning candidate and the
' outcomes, and saves the profile once. The feedback-bar methods post themselves back to the UI
' thread before touching controls, and the status method hands back a task that stays pending
' until a later status call completes or clears it.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports Microsoft.Data.SqlClient
Imports System.CodeDom
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports VDM

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost


    ''' <summary>
    ''' Returns True only after the profile is saved and the promotion is logged; every early exit
    ''' returns False. resultRowCount is taken apart from capture.ResultRowCount, so a caller can
    ''' promote using a fresh count, while the stale-promotion guard further down still reads the
    ''' count stored on the capture.
    ''' </summary>
    Private Function CaptureReportBuilderSuccessfulQuery(capture As ReportBuilderSuccessfulQueryCapture, resultRowCount As Integer) As Boolean
        If capture Is Nothing OrElse String.IsNullOrWhiteSpace(capture.Sql) Then Return False

        ' A run that returns zero rows (or a negative count) is never promoted. For example, a
        ' count of 0 logs a "zero_result_execution" skip and returns False before any store is
        ' opened.
        If resultRowCount <= 0 Then
            BridgitChatLogger.LogEvent(
                capture.ChatId,
                "reportbuilder.knowledge_promotion_skipped",
                New With {.reason = "zero_result_execution", .resultRowCount = resultRowCount},
                ResolveReportBuilderValidationConnectionName(capture.ChatId),
                BridgitChatType.ReportBuilder.ToString())
            Return False
        End If

        ' Uses the chat's validation connection first and the app-wide selected connection second.
        ' When both are blank the method returns False without logging, because there is no store
        ' to write to.
        Dim connectionName = ResolveReportBuilderValidationConnectionName(capture.ChatId)
        If String.IsNullOrWhiteSpace(connectionName) Then connectionName = GlobalVars.AppConnections.SelectedConnection
        If String.IsNullOrWhiteSpace(connectionName) Then Return False

        Try
            Dim automationService As New KnowledgeAutomationService()
            Dim projectedColumns = ExtractReportBuilderProjectedColumns(capture.Sql)
            ' If the capture carries no request text, the latest request recorded for the chat in
            ' the registry is used instead. Blank is still possible when the chat is unknown.
            Dim effectiveUserRequest = If(capture.UserRequest, "").Trim()
            If String.IsNullOrWhiteSpace(effectiveUserRequest) AndAlso Not String.IsNullOrWhiteSpace(capture.ChatId) Then
                Dim captureContext As BuilderChatContext = Nothing
                If BuilderChatContextRegistry.TryGet(capture.ChatId, captureContext) AndAlso captureContext IsNot Nothing Then
                    effectiveUserRequest = If(captureContext.LatestUserRequest, "").Trim()
                End If
            End If
            Dim providerInfo As ReportBuilderProviderInfo = Nothing
            Dim schemaFingerprint = ""
            ' The return value is ignored. If this leaves providerInfo unset, provider info is
            ' resolved directly, and schemaFingerprint stays empty unless this call fills it.
            ' Every record built below stamps both values, so a promotion proceeds even without a
            ' fingerprint.
            ReportBuilderSchemaFingerprintService.TryBuildFingerprint(connectionName, providerInfo, schemaFingerprint)
            If providerInfo Is Nothing Then
                providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
            End If
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()
            ' A second registry read, separate from the one above, so the stale checks and the
            ' repair data below act on one context object. It stays Nothing for a blank or unknown
            ' chat id, which turns off every check that depends on it.
            Dim pendingContext As BuilderChatContext = Nothing
            If Not String.IsNullOrWhiteSpace(capture.ChatId) Then
                BuilderChatContextRegistry.TryGet(capture.ChatId, pendingContext)
            End If

            ' A capture from an earlier conversation instance of the same chat is dropped. Both
            ' instance ids are logged so a mismatch can be traced.
            If pendingContext IsNot Nothing AndAlso
               Not ReportBuilderConversationMatches(capture.ConversationInstanceId, pendingContext.ConversationInstanceId) Then
                BridgitChatLogger.LogEvent(
                    capture.ChatId,
                    "reportbuilder.knowledge_promotion_skipped",
                    New With {.reason = "stale_conversation_capture",
                              .captureConversationInstanceId = If(capture.ConversationInstanceId, ""),
                              .registryConversationInstanceId = If(pendingContext.ConversationInstanceId, ""),
                              .captureRequest = If(capture.UserRequest, ""),
                              .activeRequest = If(pendingContext.LatestUserRequest, "")},
                    connectionName,
                    BridgitChatType.ReportBuilder.ToString())
                Return False
            End If
            ' The final flag is True only when the capture both returned rows and carries a
            ' validation time. The guard compares the capture's request revisions with the
            ' registry's latest revision to decide whether a newer request has replaced this one.
            If pendingContext IsNot Nothing AndAlso
               ReportBuilderSuccessfulQueryCaptureGuards.ShouldSkipStalePromotion(
                    capture.UserRequestRevision,
                    pendingContext.LatestUserRequestRevision,
                    capture.ApprovalUserRequestRevision,
                    pendingContext.LatestUserRequest,
                    capture.ResultRowCount > 0 AndAlso capture.ValidatedAtUtc.HasValue) Then
                BridgitChatLogger.LogEvent(
                    capture.ChatId,
                    "reportbuilder.knowledge_promotion_skipped",
                    New With {.reason = "stale_successful_query_capture",
                              .captureRequest = If(capture.UserRequest, ""),
                              .captureRevision = capture.UserRequestRevision,
                              .captureApprovalRequest = If(capture.ApprovalUserRequest, ""),
                              .captureApprovalRevision = capture.ApprovalUserRequestRevision,
                              .activeRevision = pendingContext.LatestUserRequestRevision,
                              .activeRequest = If(pendingContext.LatestUserRequest, "")},
                    connectionName,
                    BridgitChatType.ReportBuilder.ToString())
                Return False
            End If
            ' Picks the fullest request wording to store. Example: capture text "sales by region",
            ' registry LastEffectiveUserRequest "sales by region and month", capture revision 3,
            ' registry revision 3. There is no newer revision and the registry text is longer, so
            ' the longer text wins. With registry revision 5, hasNewUserRevision is True and the
            ' capture text is kept unless it is blank.
            If pendingContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pendingContext.LastEffectiveUserRequest) Then
                Dim latestEffectiveUserRequest = pendingContext.LastEffectiveUserRequest.Trim()
                Dim hasNewUserRevision = capture.UserRequestRevision > 0 AndAlso pendingContext.LatestUserRequestRevision > capture.UserRequestRevision
                If String.IsNullOrWhiteSpace(effectiveUserRequest) OrElse
                   (Not hasNewUserRevision AndAlso
                    (latestEffectiveUserRequest.Length > effectiveUserRequest.Length OrElse
                     String.Equals(effectiveUserRequest, If(pendingContext.LatestUserRequest, "").Trim(), StringComparison.OrdinalIgnoreCase))) Then
                    effectiveUserRequest = latestEffectiveUserRequest
                End If
            End If
            ' A repair chain exists only while the context still holds the SQL that failed before
            ' this successful run. That state is cleared near the end, after the save.
            Dim hasRepairChain = pendingContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pendingContext.PendingRepairFailedSql)
            Dim savedRepairLesson As KnowledgeRepairLesson = Nothing

            ' The lesson is stamped with this validated run and its row count, so it is only saved
            ' as proven by real execution. The saved lesson's Id becomes the query's RepairLineage
            ' and the learning candidate's target.
            If hasRepairChain Then
                Dim repairLesson = BuildReportBuilderRepairLesson(pendingContext, connectionName, effectiveUserRequest, capture.Sql, providerInfo, schemaFingerprint)
                repairLesson.ValidationSource = "validated_execution"
                repairLesson.ValidatedAtUtc = Date.UtcNow
                repairLesson.ValidationResultRowCount = resultRowCount
                savedRepairLesson = ConnectionKnowledgeStore.UpsertRepairLesson(profile.RepairLessons, repairLesson)
            End If

            ' OutputShapeSignature starts empty because its builder takes the finished record.
            ' Parameters and variable filters are read from the Report Builder's current state at
            ' the time of this call, not from the capture.
            Dim savedQuery As New KnowledgeSuccessfulQuery With {
                .Title = If(capture.KnowledgeTitle, "").Trim(),
                .UserRequest = effectiveUserRequest,
                .RequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(effectiveUserRequest),
                .ProviderKind = If(providerInfo?.ProviderKind, "").Trim(),
                .ProviderVersion = If(providerInfo?.ProviderVersion, "").Trim(),
                .SchemaFingerprint = schemaFingerprint,
                .OutputShapeSignature = "",
                .JoinSkeletonSignature = ConnectionKnowledgeStore.BuildSuccessfulQueryJoinSkeletonSignature(capture.Sql),
                .ValidationSource = "validated_execution",
                .ResultRowCount = resultRowCount,
                .ConfidenceScore = 1.0,
                .RepairLineage = If(savedRepairLesson?.Id, ""),
                .Description = ResolveReportBuilderSuccessfulQueryKnowledgeDescription(capture, effectiveUserRequest, projectedColumns, automationService),
                .SearchPhrases = ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(capture.KnowledgeSearchPhrases),
                .OutputSummary = If(capture.KnowledgeOutputSummary, "").Trim(),
                .FilterSummary = If(capture.KnowledgeFilterSummary, "").Trim(),
                .Explanation = If(capture.Explanation, "").Trim(),
                .Sql = capture.Sql.Trim(),
                .ResultColumns = projectedColumns,
                .Parameters = CaptureCurrentReportBuilderKnowledgeParameters(),
                .VariableFilters = CaptureCurrentReportBuilderKnowledgeVariableFilters()
            }
            ' Must run after the initializer, since the signature is built from the other fields
            ' of savedQuery.
            savedQuery.OutputShapeSignature = ConnectionKnowledgeStore.BuildSuccessfulQueryShapeSignature(savedQuery)
            ' Math.Max keeps the attempt count at least 1 whenever a repair chain exists, even if
            ' the context's counter was never raised. A plain approval records 0 attempts and no
            ' issue summary.
            savedQuery.ValidationHistory.Add(New KnowledgeSuccessfulQueryValidationEvent With {
                .ValidatedAtUtc = Date.UtcNow,
                .ValidationSource = "validated_execution",
                .ProviderKind = savedQuery.ProviderKind,
                .ProviderVersion = savedQuery.ProviderVersion,
                .SchemaFingerprint = savedQuery.SchemaFingerprint,
                .Outcome = "passed",
                .IssueSummary = If(hasRepairChain, If(pendingContext?.PendingRepairFeedback, "").Trim(), ""),
                .RepairAttemptCount = If(hasRepairChain, Math.Max(1, pendingContext.PendingRepairAttemptCount), 0),
                .ResultRowCount = resultRowCount
            })

            ' The upserted record, not savedQuery, is carried forward, so the join learning, the
            ' example report sync, the refresh job and the log all see what the profile now holds.
            Dim promotedQuery = ConnectionKnowledgeStore.UpsertSuccessfulQuery(profile.SuccessfulQueries, savedQuery)
            Dim savedJoinMemoryCount = ConnectionKnowledgeStore.RecordLearnedJoinsFromSuccessfulQuery(profile, promotedQuery)
            Dim savedExampleReport = ConnectionKnowledgeStore.SyncPromotedExampleReport(profile.ExampleReports, promotedQuery)
            ' The example report link is written onto the entry inside profile.SuccessfulQueries,
            ' found by a case-insensitive Id match, because that list is what SaveProfile writes.
            ' promotedQuery is then re-cloned from that entry so it also carries the report id and
            ' name. If no entry matches, the link is not recorded.
            If savedExampleReport IsNot Nothing Then
                Dim savedQueryIndex = profile.SuccessfulQueries.FindIndex(Function(item) item IsNot Nothing AndAlso
                                                                                         String.Equals(item.Id, promotedQuery.Id, StringComparison.OrdinalIgnoreCase))
                If savedQueryIndex >= 0 Then
                    profile.SuccessfulQueries(savedQueryIndex).PromotedExampleReportId = savedExampleReport.Id
                    profile.SuccessfulQueries(savedQueryIndex).PromotedExampleReportName = savedExampleReport.Name
                    promotedQuery = ConnectionKnowledgeStore.CloneSuccessfulQuery(profile.SuccessfulQueries(savedQueryIndex))
                End If
            End If
            Dim savedLearningCandidate As KnowledgeLearningCandidate = Nothing
            ' A learning candidate is only added for a repair that produced a saved lesson. Plain
            ' approvals add none.
            If savedRepairLesson IsNot Nothing Then
                savedLearningCandidate = ConnectionKnowledgeStore.UpsertLearningCandidate(
                    profile.LearningCandidates,
                    BuildReportBuilderRepairLearningCandidate(
                        pendingContext,
                        connectionName,
                        effectiveUserRequest,
                        capture.Sql,
                        providerInfo,
                        schemaFingerprint,
                        savedRepairLesson))
            End If
            ' Repaired queries are recorded as "repair_success" with weight 0.85 and the validator
            ' feedback as the note. Approvals without a repair use "approved_success" with weight
            ' 1.0 and a fixed note. The returned count is used only for logging.
            Dim savedOutcomeCount = ReportBuilderKnowledgeOutcomeTracker.ApplyOutcomeToProfile(
                profile,
                capture.ChatId,
                If(capture.ConversationInstanceId, ""),
                If(providerInfo?.ProviderKind, ""),
                If(providerInfo?.ProviderVersion, ""),
                schemaFingerprint,
                If(hasRepairChain, "repair_success", "approved_success"),
                If(hasRepairChain, 0.85, 1.0),
                If(hasRepairChain, If(pendingContext?.PendingRepairFeedback, ""), "Approved after validated execution with returned rows."),
                resultRowCount,
                connectionName,
                capture.UserRequestRevision)
            ' The second argument to SaveProfile is True only when no request text was resolved. A
            ' schema refresh job is started only when there is request text to tie it to.
            Dim hasActionableRequest = Not String.IsNullOrWhiteSpace(effectiveUserRequest)

            ' All profile changes above happen in memory and are written by this one call. An
            ' exception anywhere before it leaves the stored profile untouched.
            store.SaveProfile(profile, Not hasActionableRequest)
            If hasActionableRequest Then
                KnowledgeSchemaRefreshJobManager.StartOrGetValidatedSuccessfulQueryRefresh(connectionName, effectiveUserRequest, promotedQuery)
            End If

            BridgitChatLogger.LogEvent(
                capture.ChatId,
                "reportbuilder.knowledge_promoted",
                New With {.queryId = promotedQuery.Id,
                          .requestSignature = promotedQuery.RequestSignature,
                          .providerKind = promotedQuery.ProviderKind,
                          .providerVersion = promotedQuery.ProviderVersion,
                          .schemaFingerprint = promotedQuery.SchemaFingerprint,
                          .outputShapeSignature = promotedQuery.OutputShapeSignature,
                          .joinSkeletonSignature = promotedQuery.JoinSkeletonSignature,
                          .joinMemoryCount = savedJoinMemoryCount,
                          .outcomeCount = savedOutcomeCount,
                          .confidenceScore = promotedQuery.ConfidenceScore,
                          .resultRowCount = promotedQuery.ResultRowCount},
                connectionName,
                BridgitChatType.ReportBuilder.ToString())
            If savedRepairLesson IsNot Nothing Then
                BridgitChatLogger.LogEvent(
                    capture.ChatId,
                    "reportbuilder.repair_lesson_captured",
                    New With {.repairLessonId = savedRepairLesson.Id,
                              .lessonKind = savedRepairLesson.LessonKind,
                              .affectedTable = savedRepairLesson.AffectedTable,
                              .affectedColumn = savedRepairLesson.AffectedColumn,
                              .evidenceCount = savedRepairLesson.EvidenceCount,
                              .confidenceScore = savedRepairLesson.ConfidenceScore,
                              .schemaFingerprint = savedRepairLesson.SchemaFingerprint,
                              .validationSource = savedRepairLesson.ValidationSource,
                              .resultRowCount = savedRepairLesson.ValidationResultRowCount,
                              .learningCandidateId = If(savedLearningCandidate?.Id, ""),
                              .successfulQueryId = promotedQuery.Id},
                    connectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End If

            ' The registry is updated only after the save succeeds. If saving throws, the pending
            ' repair stays on the context and a later successful run can still build the lesson. A
            ' chat missing from the registry is left alone.
            If Not String.IsNullOrWhiteSpace(capture.ChatId) Then
                Dim registryContext As BuilderChatContext = Nothing
                If BuilderChatContextRegistry.TryGet(capture.ChatId, registryContext) AndAlso registryContext IsNot Nothing Then
                    registryContext.LastSuccessfulQueryId = promotedQuery.Id
                    ClearReportBuilderPendingRepair(registryContext)
                    BuilderChatContextRegistry.Upsert(registryContext)
                End If
            End If

            Return True
        Catch ex As Exception
            BridgitChatLogger.LogEvent(
                capture.ChatId,
                "reportbuilder.knowledge_promotion_failed",
                New With {.reason = "exception", .exception = ex.GetType().FullName, .message = ex.Message},
                connectionName,
                BridgitChatType.ReportBuilder.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Promotes using the row count stored on the capture itself. A Nothing capture returns False
    ''' here, before its count is read.
    ''' </summary>
    Private Function CaptureReportBuilderSuccessfulQuery(capture As ReportBuilderSuccessfulQueryCapture) As Boolean
        If capture Is Nothing Then Return False

        Return CaptureReportBuilderSuccessfulQuery(capture, capture.ResultRowCount)
    End Function

    ''' <summary>
    ''' The builder's own description wins. Otherwise the request text is joined to the description
    ''' built from the explanation and result columns. Example: request "top customers" and a
    ''' projection description "Lists Name and Total." give "top customers Lists Name and Total.". A
    ''' blank request returns the projection description alone, which may itself be blank.
    ''' </summary>
    Private Function ResolveReportBuilderSuccessfulQueryKnowledgeDescription(capture As ReportBuilderSuccessfulQueryCapture,
                                                                             effectiveUserRequest As String,
                                                                             resultColumns As IEnumerable(Of String),
                                                                             automationService As KnowledgeAutomationService) As String
        Dim builderDescription = If(capture?.KnowledgeDescription, "").Trim()
        If Not String.IsNullOrWhiteSpace(builderDescription) Then
            Return builderDescription
        End If

        Dim trimmedRequest = If(effectiveUserRequest, "").Trim()
        ' Falls back to a new KnowledgeAutomationService when none is passed.
        Dim projectionDescription = (If(automationService, New KnowledgeAutomationService())).BuildSuccessfulQueryDescription(If(capture?.Explanation, ""), resultColumns)

        If Not String.IsNullOrWhiteSpace(trimmedRequest) Then
            Return If(String.IsNullOrWhiteSpace(projectionDescription),
                      trimmedRequest,
                      String.Format("{0} {1}", trimmedRequest, projectionDescription).Trim())
        End If

        Return projectionDescription
    End Function

    ''' <summary>
    ''' Async Sub as an event-style handler, so nothing awaits it and callers cannot observe its
    ''' exceptions. The outcome action is applied before promotion, whether or not promotion later
    ''' succeeds. The bar is shown again only when promotion returns True.
    ''' </summary>
    Private Async Sub HandleReportBuilderSuccessfulQueryFeedback(action As String)
        Dim capture = Await TryResolveReportBuilderSuccessfulQueryCaptureAsync()

        ApplyReportBuilderKnowledgeOutcomeAction(capture, action)

        If Not CaptureReportBuilderSuccessfulQuery(capture) Then
            Return
        End If

        SetReportBuilderSuccessfulQueryFeedbackVisible(True)
    End Sub

    ''' <summary>
    ''' Task.Yield and the short delay let queued UI work run before focus is requested. Any failure
    ''' to focus is swallowed, so callers never see an error from this helper.
    ''' </summary>
    Private Async Function FocusBuilderChatComposerAsync() As Task
        Await Task.Yield()
        Await Task.Delay(25)

        Try
            Await AiChatWebViewEnhancements.FocusComposerAsync(builderAiChat)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Does nothing without a chat id and SQL text. The correction request falls back from the
    ''' capture text, to the context's last effective request, to its latest request.
    ''' </summary>
    Private Sub StoreReportBuilderRejectedQueryCorrection(chatId As String, capture As ReportBuilderSuccessfulQueryCapture)
        If String.IsNullOrWhiteSpace(chatId) OrElse capture Is Nothing OrElse String.IsNullOrWhiteSpace(capture.Sql) Then
            Return
        End If

        Dim context As BuilderChatContext = Nothing
        ' An unknown chat gets a new context bound to the chat's validation connection. The Upsert
        ' below then adds it to the registry.
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then
            context = New BuilderChatContext With {
                .ChatId = chatId,
                .ConnectionName = ResolveReportBuilderValidationConnectionName(chatId)
            }
        End If

        Dim correctionRequest = If(capture.UserRequest, "").Trim()
        If String.IsNullOrWhiteSpace(correctionRequest) Then
            correctionRequest = If(context.LastEffectiveUserRequest, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(correctionRequest) Then
            correctionRequest = If(context.LatestUserRequest, "").Trim()
        End If

        ' Every pending-correction field is filled before the candidate is built, because
        ' BuildReportBuilderRejectedQueryLearningCandidate reads PendingCorrectionOriginalRequest
        ' and PendingCorrectionValidationState from this context.
        context.PendingCorrectionRejectedSql = capture.Sql.Trim()
        context.PendingCorrectionOriginalRequest = correctionRequest
        context.PendingCorrectionBuilderExplanation = If(capture.Explanation, "").Trim()
        context.PendingCorrectionSqlSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(capture.Sql)
        ' "validated_execution" only when the capture has a validation time; otherwise
        ' "generated".
        context.PendingCorrectionValidationState = If(capture.ValidatedAtUtc.HasValue, "validated_execution", "generated")
        context.PendingCorrectionResultRowCount = capture.ResultRowCount
        context.PendingCorrectionCreatedAtUtc = Date.UtcNow
        BuilderChatContextRegistry.Upsert(context)
        RecordReportBuilderLearningCandidate(
            ResolveReportBuilderValidationConnectionName(chatId),
            BuildReportBuilderRejectedQueryLearningCandidate(chatId, capture, context))
    End Sub

    ''' <summary>
    ''' Async Sub that focuses the chat composer, then posts a status message asking for a corrected
    ''' request. The chat id comes from the chat control's Tag when it is a string. Any exception is
    ''' swallowed.
    ''' </summary>
    Private Async Sub PromptForReportBuilderRejectedQueryCorrection()
        Try
            Await FocusBuilderChatComposerAsync()
            AppendBuilderChatAssistantStatusMessage(TryCast(builderAiChat?.Tag, String), "correction_requested", "",
                "Thanks. Please send a corrected version of your request in this chat and I will validate it before it can become a saved training example.")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Off the UI thread the call is reposted, so every step runs on the UI thread.
    ''' </summary>
    Private Async Sub ShowReportBuilderSuccessfulQueryFeedback()
        ' When the check shows the caller is off the UI thread, the method reposts itself through
        ' the action bar and returns, so the steps below run only on the UI thread.
        If reportBuilderOverlayHost.InvokeRequired Then
            ReportBuilderSuccessfulQueryActionBar.BeginInvoke(
                New Action(AddressOf ShowReportBuilderSuccessfulQueryFeedback))
            Return
        End If

        ' Raising the dismiss token marks any earlier replay-feedback dismissal as out of date.
        _reportBuilderReplayFeedbackDismissToken += 1

        If Not reportBuilderOverlayHost.InvokeRequired Then
            SyncReportBuilderSuccessfulQueryActionBarHeight()
        End If

        ' Clears any status message first, which also completes a status task still pending from
        ' an earlier call, before the bar is shown.
        SetReportBuilderSuccessfulQueryFeedbackStatus(False, "")
        ReportBuilderSuccessfulQueryActionBar.Visible = True
        ReportBuilderSuccessfulQueryActionBar.BringToFront()
        If Not reportBuilderOverlayHost.InvokeRequired Then
            LayoutReportBuilderOverlay()
        End If
        UpdateReportBuilderHostOverlayVisibility()
    End Sub

    ''' <summary>
    ''' The returned task finishes only when a later call to this method completes or clears the
    ''' status. Callers that await it wait for the status to be replaced, not just for it to be
    ''' drawn.
    ''' </summary>
    Private Async Function SetReportBuilderSuccessfulQueryFeedbackStatusAsync(visible As Boolean,
                                                                              message As String,
                                                                              Optional mode As String = "successfulQuery") As Task
        ' Off the UI thread the call is reposted with the same three arguments and this invocation
        ' returns at once.
        If reportBuilderOverlayHost.InvokeRequired Then
            ReportBuilderSuccessfulQueryActionBar.BeginInvoke(
                New Func(Of Boolean, String, String, Task)(AddressOf SetReportBuilderSuccessfulQueryFeedbackStatusAsync),
                visible, message, mode)
            Return
        End If

        ' Completes the previous status task, if any, so whoever awaited the old message resumes
        ' before the new state is applied.
        _reportBuilderSuccessfulQueryFeedbackStatusCompletion?.TrySetResult(True)

        SyncReportBuilderSuccessfulQueryActionBarHeight()
        Dim resolvedMode = If(String.IsNullOrWhiteSpace(mode), "successfulQuery", mode.Trim())
        ReportBuilderSuccessfulQueryActionBar.Visible = visible

        ' Hiding restores the default state: label cleared, both buttons shown and enabled, and
        ' the "successfulQuery" mode applied. The stored completion is dropped after being
        ' completed above.
        If Not visible Then
            lblReportBuilderSuccessfulQueryStatus.Visible = False
            lblReportBuilderSuccessfulQueryStatus.Text = ""

            btnReportBuilderSuccessfulQueryApprove.Visible = True
            btnReportBuilderSuccessfulQueryReject.Visible = True

            btnReportBuilderSuccessfulQueryApprove.Enabled = True
            btnReportBuilderSuccessfulQueryReject.Enabled = True

            ApplyReportBuilderSuccessfulQueryActionBarMode("successfulQuery")
            UpdateReportBuilderHostOverlayVisibility()

            _reportBuilderSuccessfulQueryFeedbackStatusCompletion = Nothing
            Return
        End If

        ' RunContinuationsAsynchronously keeps an awaiting caller from running inline inside the
        ' TrySetResult call of the next status change.
        Dim completion = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        _reportBuilderSuccessfulQueryFeedbackStatusCompletion = completion

        lblReportBuilderSuccessfulQueryStatus.Text = message
        lblReportBuilderSuccessfulQueryStatus.Visible = True

        ApplyReportBuilderSuccessfulQueryActionBarMode(resolvedMode)
        ReportBuilderSuccessfulQueryActionBar.Visible = True
        ReportBuilderSuccessfulQueryActionBar.BringToFront()
        LayoutReportBuilderOverlay()
        UpdateReportBuilderHostOverlayVisibility()

        Await completion.Task
    End Function

    ''' <summary>
    ''' Despite the name, the bar is left visible. The method bumps the dismiss token, updates the
    ''' bar's chrome with the message, and applies the resolved mode, which defaults to
    ''' "successfulQuery" when the mode is blank.
    ''' </summary>
    Private Async Sub HideReportBuilderSuccessfulQueryFeedback(Optional message As String = "",
                                                               Optional mode As String = "successfulQuery")
        If reportBuilderOverlayHost.InvokeRequired Then
            ReportBuilderSuccessfulQueryActionBar.BeginInvoke(
                New Action(Of String, String)(AddressOf HideReportBuilderSuccessfulQueryFeedback),
                message, mode)
            Return
        End If

        _reportBuilderReplayFeedbackDismissToken += 1
        SyncReportBuilderSuccessfulQueryActionBarHeight()
        UpdateReportBuilderSuccessfulQueryFeedbackChrome(message)

        Dim resolvedMode = If(String.IsNullOrWhiteSpace(mode), "successfulQuery", mode.Trim())
        ReportBuilderSuccessfulQueryActionBar.Visible = True
        ApplyReportBuilderSuccessfulQueryActionBarMode(resolvedMode)
        ReportBuilderSuccessfulQueryActionBar.BringToFront()
        LayoutReportBuilderOverlay()
        UpdateReportBuilderHostOverlayVisibility()
    End Sub

    ''' <summary>
    ''' Builds a lesson from the context's pending repair data and the corrected SQL, with evidence
    ''' 1 and confidence 1.0. CreatedAtUtc keeps the repair's start time and falls back to now when
    ''' no value comes through the context.
    ''' </summary>
    Private Function BuildReportBuilderRepairLesson(context As BuilderChatContext,
                                                    connectionName As String,
                                                    userRequest As String,
                                                    correctedSql As String,
                                                    providerInfo As ReportBuilderProviderInfo,
                                                    schemaFingerprint As String) As KnowledgeRepairLesson
        Dim lesson = New KnowledgeRepairLesson With {
            .ConnectionName = If(connectionName, "").Trim(),
            .ProfileName = If(connectionName, "").Trim(),
            .CreatedAtUtc = If(context?.PendingRepairCreatedAtUtc, Date.UtcNow),
            .LastUsedAtUtc = Date.UtcNow,
            .EvidenceCount = 1,
            .LessonKind = DetermineReportBuilderRepairLessonKind(context),
            .FailedSql = If(context?.PendingRepairFailedSql, "").Trim(),
            .FailedSqlFragment = If(context?.PendingRepairIssueSqlFragment, "").Trim(),
            .CorrectedSql = If(correctedSql, "").Trim(),
            .ValidatorIssueSummary = If(context?.PendingRepairFeedback, "").Trim(),
            .AffectedTable = If(context?.PendingRepairIssueTableKey, "").Trim(),
            .AffectedColumn = If(context?.PendingRepairIssueColumnName, "").Trim(),
            .ProviderKind = If(providerInfo?.ProviderKind, "").Trim(),
            .ProviderVersion = If(providerInfo?.ProviderVersion, "").Trim(),
            .SchemaFingerprint = If(schemaFingerprint, "").Trim(),
            .SourceRequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(userRequest),
            .ConfidenceScore = 1.0
        }

        ' When the validator gave no failing fragment, one is pulled from the failed SQL around
        ' the affected column. The corrected fragment is always pulled the same way, so the two
        ' can be compared.
        If String.IsNullOrWhiteSpace(lesson.FailedSqlFragment) Then
            lesson.FailedSqlFragment = ExtractComparablePredicateFragment(lesson.FailedSql, lesson.AffectedColumn)
        End If

        lesson.CorrectedSqlFragment = ExtractComparablePredicateFragment(lesson.CorrectedSql, lesson.AffectedColumn)
        ' Guidance is built last because it is derived from the finished lesson, fragments
        ' included.
        lesson.Guidance = ConnectionKnowledgeStore.BuildRepairLessonGuidance(lesson)
        Return lesson
    End Function

    ''' <summary>
    ''' Describes a repair that was validated by real rows, so the candidate is created in the
    ''' "promoted" state and points at the saved lesson. connectionName is accepted but not read
    ''' here.
    ''' </summary>
    Private Function BuildReportBuilderRepairLearningCandidate(context As BuilderChatContext,
                                                               connectionName As String,
                                                               effectiveUserRequest As String,
                                                               correctedSql As String,
                                                               providerInfo As ReportBuilderProviderInfo,
                                                               schemaFingerprint As String,
                                                               savedRepairLesson As KnowledgeRepairLesson) As KnowledgeLearningCandidate
        Dim candidate = New KnowledgeLearningCandidate With {
            .CandidateKind = "repair_lesson",
            .State = "promoted",
            .IncidentKey = BuildReportBuilderLearningIncidentKey(context, FirstReportBuilderLearningText({If(savedRepairLesson?.FailedSql, ""), correctedSql})),
            .SourceEventType = "validated_repair_promoted",
            .SourceChatId = If(context?.ChatId, ""),
            .ConversationInstanceId = If(context?.ConversationInstanceId, ""),
            .UserRequest = If(context?.LatestUserRequest, ""),
            .EffectiveUserRequest = FirstReportBuilderLearningText({effectiveUserRequest, If(context?.LastEffectiveUserRequest, ""), If(context?.LatestUserRequest, "")}),
            .QueryAction = If(context?.LastQueryAction, ""),
            .ReasonCode = FirstReportBuilderLearningText({If(context?.PendingRepairIssueRuleCode, ""), If(savedRepairLesson?.LessonKind, "")}),
            .ValidationSource = If(savedRepairLesson?.ValidationSource, ""),
            .IssueSummary = If(savedRepairLesson?.ValidatorIssueSummary, ""),
            .FailedSql = If(savedRepairLesson?.FailedSql, If(context?.PendingRepairFailedSql, "")),
            .CorrectedSql = If(correctedSql, ""),
            .Sql = If(correctedSql, ""),
            .AssistantExplanation = If(context?.LastGeneratedExplanation, ""),
            .ProviderKind = FirstReportBuilderLearningText({If(savedRepairLesson?.ProviderKind, ""), If(providerInfo?.ProviderKind, "")}),
            .ProviderVersion = FirstReportBuilderLearningText({If(savedRepairLesson?.ProviderVersion, ""), If(providerInfo?.ProviderVersion, "")}),
            .SchemaFingerprint = FirstReportBuilderLearningText({If(savedRepairLesson?.SchemaFingerprint, ""), schemaFingerprint}),
            .ResultRowCount = If(savedRepairLesson Is Nothing, 0, savedRepairLesson.ValidationResultRowCount),
            .PromotionTargetKind = "repair_lesson",
            .PromotionTargetId = If(savedRepairLesson?.Id, ""),
            .Notes = "Promoted after repaired SQL validated and executed with returned rows.",
            .ConfidenceScore = If(savedRepairLesson Is Nothing, 0.0, savedRepairLesson.ConfidenceScore)
        }
        ' Serialized last, so the fixture reflects every field set above.
        candidate.SuggestedFixtureJson = BuildReportBuilderLearningCandidateFixtureJson(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' Records a failed validation as an "observed" candidate with low confidence, 0.35. Only the
    ''' first validation issue is used, and its rule code is listed ahead of the validation source
    ''' for ReasonCode. Provider info is resolved fresh from the connection name.
    ''' </summary>
    Private Function BuildReportBuilderPendingRepairLearningCandidate(context As BuilderChatContext,
                                                                      connectionName As String,
                                                                      sql As String,
                                                                      feedback As String,
                                                                      validationSource As String,
                                                                      typeValidation As ReportBuilderTypeValidationResult) As KnowledgeLearningCandidate
        Dim issue = (If(typeValidation?.Issues, New List(Of ReportBuilderTypeValidationIssue)())).FirstOrDefault()
        Dim providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        Dim candidate = New KnowledgeLearningCandidate With {
            .CandidateKind = "repair_lesson",
            .State = "observed",
            .IncidentKey = BuildReportBuilderLearningIncidentKey(context, sql),
            .SourceEventType = "validation_failure",
            .SourceChatId = If(context?.ChatId, ""),
            .ConversationInstanceId = If(context?.ConversationInstanceId, ""),
            .UserRequest = If(context?.LatestUserRequest, ""),
            .EffectiveUserRequest = FirstReportBuilderLearningText({If(context?.LastEffectiveUserRequest, ""), If(context?.LatestUserRequest, "")}),
            .QueryAction = If(context?.LastQueryAction, ""),
            .ReasonCode = FirstReportBuilderLearningText({If(issue?.RuleCode, ""), If(validationSource, "")}),
            .ValidationSource = If(validationSource, ""),
            .IssueSummary = FirstReportBuilderLearningText({If(typeValidation?.Summary, ""), If(feedback, "")}),
            .FailedSql = If(sql, ""),
            .AssistantExplanation = If(context?.LastGeneratedExplanation, ""),
            .ProviderKind = FirstReportBuilderLearningText({If(typeValidation?.ProviderKind, ""), If(providerInfo?.ProviderKind, "")}),
            .ProviderVersion = If(providerInfo?.ProviderVersion, ""),
            .SchemaFingerprint = If(typeValidation?.SchemaFingerprint, ""),
            .Notes = "Captured automatically when generated or repaired SQL failed runtime validation or model review feedback.",
            .ConfidenceScore = 0.35
        }
        candidate.SuggestedFixtureJson = BuildReportBuilderLearningCandidateFixtureJson(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' Gives repeated evidence for one incident a stable key. Example: chain id "abc" gives
    ''' "repair:abc". With no chain, chat "c1" and conversation "k7" give "workflow:c1|k7|" followed
    ''' by the normalized SQL signature.
    ''' </summary>
    Private Shared Function BuildReportBuilderLearningIncidentKey(context As BuilderChatContext, sql As String) As String
        Dim repairChainId = If(context?.PendingRepairChainId, "").Trim()
        If Not String.IsNullOrWhiteSpace(repairChainId) Then
            Return $"repair:{repairChainId}"
        End If

        Dim chatId = If(context?.ChatId, "").Trim()
        Dim conversationInstanceId = If(context?.ConversationInstanceId, "").Trim()
        Dim normalizedSql = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql)
        Return $"workflow:{chatId}|{conversationInstanceId}|{normalizedSql}"
    End Function

    ''' <summary>
    ''' Builds a "pending_review" candidate for a query the user rejected after it ran. The original
    ''' request recorded by StoreReportBuilderRejectedQueryCorrection is listed first for
    ''' EffectiveUserRequest.
    ''' </summary>
    Private Function BuildReportBuilderRejectedQueryLearningCandidate(chatId As String,
                                                                      capture As ReportBuilderSuccessfulQueryCapture,
                                                                      context As BuilderChatContext) As KnowledgeLearningCandidate
        Dim connectionName = ResolveReportBuilderValidationConnectionName(chatId)
        Dim providerInfo As ReportBuilderProviderInfo = Nothing
        Dim schemaFingerprint = ""
        ' Same provider and fingerprint resolution as in promotion: the fingerprint service first,
        ' then direct provider lookup if it gave no provider info.
        ReportBuilderSchemaFingerprintService.TryBuildFingerprint(connectionName, providerInfo, schemaFingerprint)
        If providerInfo Is Nothing Then
            providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        End If

        Dim candidate = New KnowledgeLearningCandidate With {
            .CandidateKind = "rejected_query",
            .State = "pending_review",
            .SourceEventType = "user_rejected_validated_query",
            .SourceChatId = If(chatId, ""),
            .ConversationInstanceId = If(capture?.ConversationInstanceId, ""),
            .UserRequest = If(capture?.UserRequest, ""),
            .EffectiveUserRequest = FirstReportBuilderLearningText({If(context?.PendingCorrectionOriginalRequest, ""), If(context?.LastEffectiveUserRequest, ""), If(capture?.UserRequest, "")}),
            .QueryAction = If(context?.LastQueryAction, ""),
            .ReasonCode = "user_rejected_validated_execution",
            .ValidationSource = If(context?.PendingCorrectionValidationState, ""),
            .IssueSummary = "The user rejected a query that had executed successfully; correction feedback is pending.",
            .Sql = If(capture?.Sql, ""),
            .AssistantExplanation = If(capture?.Explanation, ""),
            .ProviderKind = If(providerInfo?.ProviderKind, ""),
            .ProviderVersion = If(providerInfo?.ProviderVersion, ""),
            .SchemaFingerprint = schemaFingerprint,
            .ResultRowCount = If(capture Is Nothing, 0, capture.ResultRowCount),
            .Notes = "Captured from thumbs-down feedback so a corrected follow-up can become a fixture or repair lesson.",
            .ConfidenceScore = 0.5
        }
        candidate.SuggestedFixtureJson = BuildReportBuilderLearningCandidateFixtureJson(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' Does nothing for a blank connection name or a Nothing candidate. This is a separate load,
    ''' upsert and save of the profile, so it commits independently of any promotion.
    ''' </summary>
    Private Sub RecordReportBuilderLearningCandidate(connectionName As String, candidate As KnowledgeLearningCandidate)
        Dim normalizedConnectionName = If(connectionName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedConnectionName) OrElse candidate Is Nothing Then
            Return
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(normalizedConnectionName)
            Dim profile = store.LoadProfile()
            ' The log uses the upserted candidate, so its id and evidence count reflect what the
            ' profile holds after the merge.
            Dim savedCandidate = ConnectionKnowledgeStore.UpsertLearningCandidate(profile.LearningCandidates, candidate)
            store.SaveProfile(profile, False)
            BridgitChatLogger.LogEvent(
                savedCandidate.SourceChatId,
                "reportbuilder.learning_candidate_recorded",
                New With {.candidateId = savedCandidate.Id,
                          .candidateKind = savedCandidate.CandidateKind,
                          .state = savedCandidate.State,
                          .sourceEventType = savedCandidate.SourceEventType,
                          .reasonCode = savedCandidate.ReasonCode,
                          .evidenceCount = savedCandidate.EvidenceCount,
                          .promotionTargetKind = savedCandidate.PromotionTargetKind,
                          .promotionTargetId = savedCandidate.PromotionTargetId},
                normalizedConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        Catch ex As Exception
            BridgitChatLogger.LogEvent(
                If(candidate.SourceChatId, ""),
                "reportbuilder.learning_candidate_record_failed",
                New With {.candidateKind = If(candidate.CandidateKind, ""),
                          .state = If(candidate.State, ""),
                          .exception = ex.GetType().FullName,
                          .message = ex.Message},
                normalizedConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End Try
    End Sub

End Class
