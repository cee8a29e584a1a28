' Runs one chat turn for the Bridgit assistant and routes it by chat type: ReportBuilder turns go
' to a discovery step or a dedicated orchestrator, and all other turns go to a prepared request
' sent through a designer client. Before either route, a turn may be refused when the report
' viewer is unavailable or a non-retrieval schema refresh is running. During the turn the code
' reports progress to the viewer and designer registries, logs each stage and, on success, commits
' the sanitized conversation to ChatTurnState under the response id. Cancellation and errors are
' handled per chat type. Finished-report-designer failures are published to their registry after
' the Try block rather than returned directly.
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Entry point for a turn. The result is a ChatResponse that may carry a friendly error text
    ''' instead of an exception, except where the handlers rethrow cancellation.
    ''' </summary>
    Public Overrides Async Function GetResponseAsync(
        messages As IEnumerable(Of ChatMessage),
        Optional options As ChatOptions = Nothing,
        Optional cancellationToken As CancellationToken = Nothing
    ) As Task(Of ChatResponse)
        ' The chat id and scoped settings key every registry and log call below. scopedSettings
        ' may be Nothing, so each chat-type test below must tolerate a missing value.
        Dim requestChatId = ResolveChatId(messages)
        Dim scopedSettings = ResolveScopedSettings(requestChatId)
        ' The turn scope stays open for the whole method. It falls back to the Bridgit chat type
        ' when no settings exist. It receives the text of the last user message, or Nothing when
        ' messages is Nothing or holds no user message.
        Using DesignerVoiceWorkflowQueue.BeginTurn(requestChatId, If(scopedSettings Is Nothing, BridgitChatType.Bridgit, scopedSettings.ChatType), messages?.LastOrDefault(Function(message) message.Role = ChatRole.User)?.Text)
            Dim requestStartedUtc = DateTime.UtcNow
            Dim finishedDesignerRequestException As Exception = Nothing
            ' Each designer request id is an empty string when the chat type does not match. Later
            ' calls that pick an id by chat type therefore pass "" for the unused kind.
            Dim finishedDesignerRequestId = If(IsFinishedReportDesignerChatType(scopedSettings), FinishedReportDesignerBridgitRegistry.BeginRequest(requestChatId), "")
            Dim visualizeDesignerRequestId = If(IsVisualizeDesignerChatType(scopedSettings), VisualizeDesignerBridgitRegistry.BeginRequest(requestChatId), "")
            ' viewerRequestSnapshot stays Nothing for non-viewer chats. Several later steps branch
            ' on that, including how turn state is committed.
            Dim viewerRequestSnapshot = If(IsViewerChatType(scopedSettings), ReportViewerVoiceContextRegistry.Capture(requestChatId), Nothing)
            ' The "N" format gives 32 hex digits without hyphens. This id ties together all the
            ' thinking-status updates of this turn.
            Dim viewerStatusRequestId = Guid.NewGuid().ToString("N")
            ' The linked source cancels when either the caller's token or the viewer snapshot's
            ' token cancels. Every awaited step below uses this combined token.
            Using requestCancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, If(viewerRequestSnapshot Is Nothing, CancellationToken.None, viewerRequestSnapshot.CancellationToken))
                Dim lifecycleCancellationToken = requestCancellation.Token
                BridgitTextLog.LogTurnStarted(requestChatId, scopedSettings, messages)
                If IsVisualizeDesignerChatType(scopedSettings) Then
                    ' Progress is reported first so the visualization UI shows activity before any
                    ' checks or model calls run.
                    Await VisualizeDesignerBridgitRegistry.ReportProgressAsync(requestChatId, "Bridgit is reviewing your request and current visualization...", visualizeDesignerRequestId).ConfigureAwait(False)
                End If
                ' The blocked path returns before the Try block. None of the catch or Finally
                ' cleanup runs, and no turn state is committed.
                If ShouldBlockViewerReportTurn(messages, requestChatId, scopedSettings) Then
                    Dim blockedResponse = CreateErrorResponse(ReportViewerVoiceContextRegistry.GetUnavailableMessage(requestChatId))
                    BridgitChatLogger.LogEvent(requestChatId, "reportviewer.processing_turn_blocked", New With {.Message = blockedResponse.Text}, Nothing, ResolveLogMode(scopedSettings))
                    BridgitTextLog.LogTurnCompleted(requestChatId, ResolveLogMode(scopedSettings), blockedResponse.ResponseId, blockedResponse.Text, requestStartedUtc, BridgitTokenUsageExtractor.FromChatResponse(blockedResponse))
                    Return blockedResponse
                End If
                Dim schemaRefreshJob = TryGetActiveSchemaRefreshForChat(requestChatId, scopedSettings)
                ' Only a schema refresh that is not a retrieval-index refresh refuses the turn. A
                ' retrieval-index refresh lets the turn continue with an indexing notice.
                If schemaRefreshJob IsNot Nothing AndAlso Not schemaRefreshJob.IsRetrievalIndexRefresh Then
                    Dim busyResponse = CreateErrorResponse(BuildSchemaRefreshUnavailableMessage(schemaRefreshJob))
                    BridgitTextLog.LogTurnCompleted(requestChatId, ResolveLogMode(scopedSettings), busyResponse.ResponseId, busyResponse.Text, requestStartedUtc, BridgitTokenUsageExtractor.FromChatResponse(busyResponse))
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        ' The progress text is cleared here explicitly because this return happens
                        ' before the Try block, whose Finally would otherwise clear it.
                        Await VisualizeDesignerBridgitRegistry.ReportProgressAsync(requestChatId, "", visualizeDesignerRequestId).ConfigureAwait(False)
                    End If
                    Return busyResponse
                End If
                ' Remains True only when the active refresh is a retrieval-index refresh. It then
                ' selects the notice text for the ReportBuilder status and the extra log event.
                Dim retrievalIndexingNoticeActive = schemaRefreshJob IsNot Nothing AndAlso schemaRefreshJob.IsRetrievalIndexRefresh
                If scopedSettings IsNot Nothing AndAlso scopedSettings.ChatType = BridgitChatType.ReportBuilder Then
                    ReportBuilderStatusRegistry.TrySet(requestChatId, If(retrievalIndexingNoticeActive, RetrievalIndexingNotice, "Preparing ReportBuilder response..."))
                End If
                BridgitChatLogger.LogEvent(requestChatId, "chat.request_received", New With {.Settings = BridgitChatLogger.DescribeSettings(scopedSettings), .Messages = BridgitChatLogger.DescribeMessages(messages)}, "", "")
                If retrievalIndexingNoticeActive Then
                    BridgitChatLogger.LogEvent(requestChatId, "chat.retrieval_indexing_notice", New With {.Notice = RetrievalIndexingNotice, .ConnectionName = schemaRefreshJob.ConnectionName, .StatusText = schemaRefreshJob.StatusText, .DetailText = schemaRefreshJob.DetailText}, "", "")
                End If

                Try
                    Dim request As PreparedChatRequest = Nothing
                    Dim response As ChatResponse = Nothing
                    Dim visualizePlanningStages As IReadOnlyList(Of VisualizeDesignerPlanningStage) = Nothing
                    Dim visualizeSelection As VisualizeDesignerCapabilitySelection = Nothing
                    Dim designerClient As IChatClient = Nothing
                    Dim viewerReportProcessingTurn = False
                    ' This check runs inside the Try block, so a cancellation before any work is
                    ' handled by the OperationCanceledException handler below.
                    lifecycleCancellationToken.ThrowIfCancellationRequested()
                    ' A viewer chat whose context could not be captured is treated as cancelled.
                    ' For that chat type the handler clears ReportBuilder state and rethrows.
                    If IsViewerChatType(scopedSettings) AndAlso viewerRequestSnapshot Is Nothing Then
                        Throw New OperationCanceledException("The report viewer is no longer active.", lifecycleCancellationToken)
                    End If
                    Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, "Bridgit is preparing the report and your request...", requestStartedUtc, True).ConfigureAwait(False)
                    ' The ReportBuilder route is self-contained: every path inside it returns or
                    ' throws. It never reaches the shared normalization steps that follow.
                    If scopedSettings IsNot Nothing AndAlso scopedSettings.ChatType = BridgitChatType.ReportBuilder Then
                        BridgitTextLog.LogRouteSelected(requestChatId, "reportbuilder", "", "")
                        ' A null messages argument becomes an empty list, so the discovery and
                        ' attachment helpers always get a concrete list.
                        Dim reportBuilderMessages = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
                        Dim discoveryTurn = Await Me.TryCreateReportDiscoveryTurnAsync(requestChatId, reportBuilderMessages, scopedSettings, lifecycleCancellationToken).ConfigureAwait(False)
                        ' A discovery turn that produced its own response ends the turn here. The
                        ' conversation is committed only when both the chat id and the response id
                        ' are non-blank.
                        If discoveryTurn IsNot Nothing AndAlso discoveryTurn.Response IsNot Nothing Then
                            Dim discoveryResponse = discoveryTurn.Response
                            ClearReportBuilderStatus(requestChatId)
                            If Not String.IsNullOrWhiteSpace(requestChatId) AndAlso Not String.IsNullOrWhiteSpace(discoveryResponse.ResponseId) Then
                                Dim discoveryCommittedMessages = SanitizeReportBuilderMessages(reportBuilderMessages, scopedSettings).ToList()
                                ChatTurnState.SetLastTurnState(requestChatId, discoveryResponse.ResponseId, BuildCommittedSessionMessages(discoveryCommittedMessages, discoveryResponse))
                            End If
                            BridgitChatLogger.LogEvent(requestChatId, "chat.response_completed", New With {.Mode = "reportbuilder-discovery", .Response = BridgitChatLogger.DescribeResponse(discoveryResponse)}, "", "")
                            BridgitTextLog.LogTurnCompleted(requestChatId, "reportbuilder-discovery", discoveryResponse.ResponseId, discoveryResponse.Text, requestStartedUtc, BridgitTokenUsageExtractor.FromChatResponse(discoveryResponse))
                            Return discoveryResponse
                        End If
                        ' Handoff messages from discovery replace the original messages for the
                        ' rest of this route, including the messages later sanitized and
                        ' committed.
                        If discoveryTurn IsNot Nothing AndAlso discoveryTurn.HandoffMessages IsNot Nothing AndAlso discoveryTurn.HandoffMessages.Count > 0 Then
                            reportBuilderMessages = discoveryTurn.HandoffMessages.ToList()
                            ReportBuilderStatusRegistry.TrySet(requestChatId, "Building shaped report request...")
                        End If
                        Dim hasDataUriAttachment = LatestUserMessageHasDataUriAttachment(reportBuilderMessages)
                        Dim uploadedFileIds As New List(Of String)()
                        Dim uploadedFileExtracts As New List(Of ReportBuilderUploadedFileExtract)()
                        ' Attachment upload runs only when the latest user message carries a
                        ' data-URI attachment. Otherwise the id and extract lists stay empty.
                        If hasDataUriAttachment Then
                            Dim preparedUpload = Await Me.PrepareDataUriAttachmentsAsync(reportBuilderMessages, True, lifecycleCancellationToken, False).ConfigureAwait(False)
                            uploadedFileIds = preparedUpload.FileIds
                            uploadedFileExtracts = preparedUpload.Extracts
                        End If

                        Dim reportBuilderRequestMessages As IEnumerable(Of ChatMessage) = ApplyPendingVoicePasteTaskToMessages(requestChatId, reportBuilderMessages, scopedSettings)
                        ' The immediate-answer instruction is prepended only when at least one
                        ' file id was produced, not merely when an attachment was present.
                        If uploadedFileIds.Count > 0 Then
                            reportBuilderRequestMessages = PrependUploadedFileImmediateAnswerInstruction(reportBuilderRequestMessages).ToList()
                        End If

                        BridgitChatLogger.LogEvent(
                            requestChatId,
                            "reportbuilder.uploaded_files_prepared",
                            New With {
                                .HasAttachment = hasDataUriAttachment,
                                .FileIds = uploadedFileIds,
                                .ExtractCount = uploadedFileExtracts.Count,
                                .ExpectedOutputAliasCount = uploadedFileExtracts.SelectMany(Function(item) If(item.ExpectedOutputAliases, New List(Of String)())).Distinct(StringComparer.OrdinalIgnoreCase).Count()},
                            "",
                            "")

                        ' The uploaded-file scope wraps capture, the orchestrator call and
                        ' normalization, so code reading ReportBuilderUploadedFileContext during
                        ' them sees these file ids.
                        Using ReportBuilderUploadedFileContext.BeginScope(uploadedFileIds)
                            CaptureLatestReportBuilderUserRequest(requestChatId, reportBuilderRequestMessages, scopedSettings)
                            MarkReportBuilderWorkflowInFlight(requestChatId)
                            CaptureReportBuilderUploadedExtracts(requestChatId, uploadedFileExtracts)
                            Dim reportBuilderClient = New ReportBuilderOpenAiOrchestrator(Me.ResolveEffectiveApiKey())
                            ' The orchestrator receives the request messages, which may include
                            ' the voice-paste task and the upload instruction. The committed
                            ' session below uses the sanitized reportBuilderMessages instead.
                            Dim latestResponse = Await reportBuilderClient.GenerateResponseAsync(requestChatId, reportBuilderRequestMessages, lifecycleCancellationToken).ConfigureAwait(False)
                            Dim reportBuilderContract = ParseReportBuilderContract(latestResponse.Text)
                            ' A superseded contract returns a response with empty text. It commits
                            ' no turn state and writes no turn-completed entry, only a suppression
                            ' event.
                            If IsSupersededReportBuilderContract(reportBuilderContract) Then
                                Dim internalResponse = CreateChatResponseWithText(latestResponse, "")
                                ClearReportBuilderStatus(requestChatId)
                                BridgitChatLogger.LogEvent(requestChatId, "reportbuilder.superseded_response_suppressed", New With {.ResponseId = If(latestResponse.ResponseId, ""), .SqlDisposition = If(reportBuilderContract?.sqlDisposition, "")}, "", "ReportBuilder")
                                Return internalResponse
                            End If
                            ' The raw response is described before normalization. This lets the
                            ' completion event log the raw, captured-result and visible forms side
                            ' by side.
                            Dim reportBuilderRequestLog = BridgitChatLogger.DescribeResponse(latestResponse)
                            ' The SQL apply is queued from the unnormalized response. Capture of
                            ' the workflow result then uses the first normalization, and the
                            ' visible normalization comes last. Reordering these steps changes
                            ' what each one sees.
                            Await Me.TryQueueReportBuilderSqlApplyAsync(requestChatId, latestResponse).ConfigureAwait(False)
                            latestResponse = Me.NormalizeReportBuilderResponse(requestChatId, latestResponse)
                            Dim resultResponse As ChatResponse = latestResponse
                            CaptureLastReportBuilderWorkflowResult(requestChatId, resultResponse, reportBuilderContract)
                            latestResponse = Me.NormalizeReportBuilderVisibleResponse(requestChatId, resultResponse, reportBuilderContract)
                            ClearReportBuilderStatus(requestChatId)
                            If Not String.IsNullOrWhiteSpace(requestChatId) AndAlso Not String.IsNullOrWhiteSpace(latestResponse.ResponseId) Then
                                Dim reportBuilderCommittedMessages = SanitizeReportBuilderMessages(reportBuilderMessages, scopedSettings).ToList()
                                ChatTurnState.SetLastTurnState(requestChatId, latestResponse.ResponseId, BuildCommittedSessionMessages(reportBuilderCommittedMessages, latestResponse))
                            End If
                            BridgitChatLogger.LogEvent(requestChatId, "chat.response_completed", New With {.Mode = "reportbuilder", .Request = reportBuilderRequestLog, .Result = BridgitChatLogger.DescribeResponse(resultResponse), .Response = BridgitChatLogger.DescribeResponse(latestResponse)}, "", "")
                            BridgitTextLog.LogTurnCompleted(requestChatId, "reportbuilder", latestResponse.ResponseId, latestResponse.Text, requestStartedUtc, BridgitTokenUsageExtractor.FromChatResponse(latestResponse))
                            ' The queued opened-report run is dispatched only after the turn has
                            ' been logged as completed.
                            Me.DispatchQueuedOpenedReportRunAfterResponse(requestChatId)
                            If viewerReportProcessingTurn AndAlso Not lifecycleCancellationToken.IsCancellationRequested Then
                                Me.DispatchQueuedVoiceWorkflowAfterResponse(requestChatId)
                            End If
                            Return latestResponse
                        End Using
                    End If
                    ' Local orchestration first selects capabilities and then builds planning
                    ' stages from them. Both values feed the branch that follows.
                    If IsVisualizeDesignerChatType(scopedSettings) AndAlso scopedSettings.UseLocalOrchestration Then
                        BridgitTextLog.LogRouteSelected(requestChatId, "visualize-designer-local-orchestrator", "", "")
                        visualizeSelection = Await Me.SelectVisualizeDesignerCapabilitiesAsync(requestChatId, messages, lifecycleCancellationToken).ConfigureAwait(False)
                        visualizePlanningStages = Me.BuildVisualizeDesignerPlanningStages(requestChatId, scopedSettings, messages, visualizeSelection)
                    Else
                        BridgitTextLog.LogRouteSelected(requestChatId, "standard", "", "")
                    End If
                    ' A staged plan is used only with two or more stages. With zero or one stage
                    ' the single-request path runs, though visualizeSelection is still passed to
                    ' request preparation.
                    If visualizePlanningStages IsNot Nothing AndAlso visualizePlanningStages.Count > 1 Then
                        Dim stagedPlan = Await Me.GenerateStagedVisualizeDesignerPlanAsync(messages, options, lifecycleCancellationToken, visualizeSelection, visualizePlanningStages, visualizeDesignerRequestId).ConfigureAwait(False)
                        request = stagedPlan.Prepared
                        response = stagedPlan.Response
                        ' The designer client is chosen by chat type: the finished-report id and
                        ' revision for that designer, otherwise the visualize id and state
                        ' revision.
                        designerClient = Me.ResolveDesignerClient(request.ChatId, If(IsFinishedReportDesignerChatType(scopedSettings), finishedDesignerRequestId, visualizeDesignerRequestId), If(IsFinishedReportDesignerChatType(scopedSettings), request.FinishedReportDesignerRevision, request.VisualizeDesignerStateRevision))
                    Else
                        If IsFinishedReportDesignerChatType(scopedSettings) Then
                            Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(requestChatId, "Reading the current report and your references...", finishedDesignerRequestId).ConfigureAwait(False)
                        End If
                        ' The fourth argument is False on the first attempt and True on the retry
                        ' below. The retry also carries over the first request's
                        ' ViewerReportProcessingTurn.
                        request = Await Me.PrepareRequestAsync(messages, options, lifecycleCancellationToken, False, visualizeSelection, viewerRequestSnapshot, False).ConfigureAwait(False)
                        designerClient = Me.ResolveDesignerClient(request.ChatId, If(IsFinishedReportDesignerChatType(scopedSettings), finishedDesignerRequestId, visualizeDesignerRequestId), If(IsFinishedReportDesignerChatType(scopedSettings), request.FinishedReportDesignerRevision, request.VisualizeDesignerStateRevision))
                        Dim primaryException As Exception = Nothing
                        If IsFinishedReportDesignerChatType(scopedSettings) Then
                            Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(requestChatId, "Reviewing the report and your request...", finishedDesignerRequestId).ConfigureAwait(False)
                        End If
                        ' The status text depends on whether request preparation classified this
                        ' as a report-processing turn rather than a question.
                        Dim statusMessage = If(request.ViewerReportProcessingTurn, "Bridgit is analyzing the report...", "Bridgit is reviewing your question and the report...")
                        Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, statusMessage, requestStartedUtc, False).ConfigureAwait(False)

                        Try
                            response = Await designerClient.GetResponseAsync(request.EffectiveMessages, request.Options, lifecycleCancellationToken).ConfigureAwait(False)
                            BridgitChatLogger.RecordChatResponseUsage(request.ChatId, response, "chat_provider_response", "chat")
                        Catch ex As Exception When request.UsedPreviousResponseId AndAlso IsPreviousResponseUnavailable(ex)
                            primaryException = ex
                        End Try

                        ' The retry happens once. Clearing ChatTurnState forces the rebuilt
                        ' request to send the full session. A second failure is not caught here
                        ' and reaches the outer handlers.
                        If primaryException IsNot Nothing Then
                            Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, "Bridgit is restoring the conversation and retrying your request...", requestStartedUtc, False).ConfigureAwait(False)
                            BridgitChatLogger.LogEvent(request.ChatId, "chat.previous_response_unavailable_retry", New With {.Message = primaryException.Message}, "", "")
                            ChatTurnState.Clear(request.ChatId)
                            request = Await Me.PrepareRequestAsync(messages, options, lifecycleCancellationToken, True, visualizeSelection, viewerRequestSnapshot, request.ViewerReportProcessingTurn).ConfigureAwait(False)
                            designerClient = Me.ResolveDesignerClient(request.ChatId, If(IsFinishedReportDesignerChatType(scopedSettings), finishedDesignerRequestId, visualizeDesignerRequestId), If(IsFinishedReportDesignerChatType(scopedSettings), request.FinishedReportDesignerRevision, request.VisualizeDesignerStateRevision))
                            Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, "Bridgit is reviewing the report again...", requestStartedUtc, False).ConfigureAwait(False)
                            response = Await designerClient.GetResponseAsync(request.EffectiveMessages, request.Options, lifecycleCancellationToken).ConfigureAwait(False)
                            BridgitChatLogger.RecordChatResponseUsage(request.ChatId, response, "chat_provider_response", "chat")
                        End If
                    End If

                    ' Cancellation and supersession are rechecked after the model call and before
                    ' any normalization. A stale response is then neither normalized nor
                    ' published.
                    lifecycleCancellationToken.ThrowIfCancellationRequested()
                    viewerRequestSnapshot?.ThrowIfSuperseded()
                    Await AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, "Bridgit is preparing your answer...", requestStartedUtc, False).ConfigureAwait(False)
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        response = Await Me.NormalizeVisualizeDesignerResponseAsync(
                            request.ChatId,
                            response,
                            designerClient,
                            request.EffectiveMessages,
                            request.Options,
                            lifecycleCancellationToken,
                            0,
                            Integer.MaxValue,
                            request.VisualizeDesignerStateRevision,
                            request.VisualizeDesignerSelection,
                            0,
                            False,
                            visualizeDesignerRequestId).ConfigureAwait(False)
                    ElseIf IsFinishedReportDesignerChatType(scopedSettings) Then
                        ' The finished-report request id is stored on the request before
                        ' normalization, because that normalizer receives only the request object.
                        request.FinishedReportDesignerRequestId = finishedDesignerRequestId
                        response = Await Me.NormalizeFinishedReportDesignerResponseAsync(
                            request,
                            response,
                            designerClient,
                            lifecycleCancellationToken).ConfigureAwait(False)
                    ElseIf request.ViewerReportProcessingTurn Then
                        ' A truncated answer (finish reason Length) or blank text marks the viewer
                        ' context failed and returns a replacement message. This return skips
                        ' turn-state commit, though the Finally still runs.
                        If response.FinishReason = ChatFinishReason.Length OrElse String.IsNullOrWhiteSpace(response.Text) Then
                            ReportViewerVoiceContextRegistry.MarkFailed(request.ChatId, "The report analysis did not finish.", viewerRequestSnapshot)
                            Return CreateChatResponseWithText(response, "The report analysis did not finish. Please try the analysis again.")
                        End If
                        ' A successful analysis is stored as ready, and the voice runtime is
                        ' notified so it can use the new report context.
                        ReportViewerVoiceContextRegistry.MarkReady(request.ChatId, response.Text, viewerRequestSnapshot)
                        Await AiChatWebViewEnhancements.NotifyReportViewerVoiceRuntimeContextAsync(request.ChatId).ConfigureAwait(False)
                    Else
                        response = Await Me.NormalizeReportViewerResponseAsync(request.ChatId, response, request.LatestVisibleUserText, lifecycleCancellationToken, viewerRequestSnapshot, viewerStatusRequestId, requestStartedUtc).ConfigureAwait(False)
                    End If
                    ' The SQL apply queue and ReportBuilder normalization also run on
                    ' non-ReportBuilder routes, after the route-specific normalization.
                    Await Me.TryQueueReportBuilderSqlApplyAsync(request.ChatId, response).ConfigureAwait(False)
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        ' The visualize request is checked for currency once after normalization
                        ' and again just before returning.
                        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(requestChatId, visualizeDesignerRequestId, lifecycleCancellationToken)
                    End If
                    response = Me.NormalizeReportBuilderResponse(request.ChatId, response)
                    ClearReportBuilderStatus(request.ChatId)
                    ' When the request was rebased on a canonical checkpoint, the checkpoint is
                    ' marked consumed with its timestamp. This happens before turn state is
                    ' committed.
                    If request.UsedCanonicalVisualizeRebase Then
                        VisualizeDesignerConversationCheckpointRegistry.MarkConsumed(request.ChatId, request.CanonicalVisualizeCheckpointUpdatedAtUtc)
                    End If
                    If Not String.IsNullOrWhiteSpace(request.ChatId) AndAlso Not String.IsNullOrWhiteSpace(response.ResponseId) Then
                        ' Without a viewer snapshot the turn state is committed directly. With
                        ' one, the commit goes through TryPublish as a callback, and a failed
                        ' publish then calls ThrowIfSuperseded.
                        If viewerRequestSnapshot Is Nothing Then
                            ChatTurnState.SetLastTurnState(request.ChatId, response.ResponseId, BuildCommittedSessionMessages(request.SessionMessages, response))
                        Else
                            ' The flag is True only if the key exists and its value equals a boxed
                            ' Boolean True. A string "true" would not count.
                            Dim hasInspectionRequirement = response.AdditionalProperties IsNot Nothing AndAlso response.AdditionalProperties.ContainsKey("reportViewerInspectionRequired") AndAlso Object.Equals(response.AdditionalProperties("reportViewerInspectionRequired"), True)
                            If Not ReportViewerVoiceContextRegistry.TryPublish(
                                viewerRequestSnapshot,
                                Sub()
                                    ChatTurnState.SetLastTurnState(request.ChatId, response.ResponseId, BuildCommittedSessionMessages(request.SessionMessages, response), hasInspectionRequirement)
                                End Sub) Then
                                viewerRequestSnapshot.ThrowIfSuperseded()
                            End If
                        End If
                    End If
                    BridgitChatLogger.LogEvent(request.ChatId, "chat.response_completed", New With {.Mode = "standard", .Response = BridgitChatLogger.DescribeResponse(response)}, "", "")
                    BridgitTextLog.LogTurnCompleted(request.ChatId, "standard", response.ResponseId, response.Text, requestStartedUtc, BridgitTokenUsageExtractor.FromChatResponse(response))
                    ' These checks run after logging. A turn superseded at this late point is
                    ' still logged as completed but is surfaced to the caller as an exception.
                    lifecycleCancellationToken.ThrowIfCancellationRequested()
                    viewerRequestSnapshot?.ThrowIfSuperseded()
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(requestChatId, visualizeDesignerRequestId, lifecycleCancellationToken)
                    End If
                    Return response
                Catch ex As OperationCanceledException
                    If IsFinishedReportDesignerChatType(scopedSettings) Then
                        DesignerVoiceWorkflowQueue.Remove(requestChatId)
                        finishedDesignerRequestException = ex
                    ElseIf IsVisualizeDesignerChatType(scopedSettings) Then
                        DesignerVoiceWorkflowQueue.Remove(requestChatId)
                        Throw
                    Else
                        ' For other chat types, the ReportBuilder in-flight flag and status are
                        ' cleared before rethrowing, so a cancelled ReportBuilder turn does not
                        ' stay marked active.
                        ClearReportBuilderWorkflowInFlight(requestChatId)
                        ClearReportBuilderStatus(requestChatId)
                        Throw
                    End If
                Catch ex As Exception
                    ' If this call throws, that exception leaves the handler and the rest of the
                    ' cleanup and logging below is skipped.
                    viewerRequestSnapshot?.ThrowIfSuperseded()
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(requestChatId, visualizeDesignerRequestId, lifecycleCancellationToken)
                    End If
                    ' The viewer context is marked failed only for a viewer turn whose latest user
                    ' message carries a data-URI attachment.
                    If viewerRequestSnapshot IsNot Nothing AndAlso LatestUserMessageHasDataUriAttachment(messages) Then
                        ReportViewerVoiceContextRegistry.MarkFailed(requestChatId, "The report analysis could not be completed.", viewerRequestSnapshot)
                    End If
                    ClearReportBuilderWorkflowInFlight(requestChatId)
                    ClearReportBuilderStatus(requestChatId)
                    If IsFinishedReportDesignerChatType(scopedSettings) Then
                        finishedDesignerRequestException = ex
                    End If
                    BridgitChatLogger.LogEvent(requestChatId, "chat.response_error", New With {.Message = ex.Message, .Details = GlobalVars.GetExceptionDetails(ex)}, "", "")
                    BridgitTextLog.LogTurnFailed(requestChatId, ResolveLogMode(scopedSettings), ex, requestStartedUtc)
                    ' Besides the chat logs, the error details are written to the application log
                    ' against the currently selected connection.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, String.Format("Error sending chat message: {0}", GlobalVars.GetExceptionDetails(ex)), False, "", "Error", 6007, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    ' Every chat type except the finished-report designer gets a friendly error
                    ' response instead of an exception. The finished-report designer falls through
                    ' to the publishing step after the Try block.
                    If Not IsFinishedReportDesignerChatType(scopedSettings) Then
                        Return CreateErrorResponse(GetFriendlyErrorMessage(ex))
                    End If
                Finally
                    ' The Finally clears the viewer thinking status and the visualize progress
                    ' text on every exit from the Try block. Neither call is awaited, so the
                    ' Finally does not wait for them.
                    AiChatWebViewEnhancements.SetReportViewerThinkingStatusAsync(viewerRequestSnapshot, viewerStatusRequestId, "", requestStartedUtc, False)
                    If IsVisualizeDesignerChatType(scopedSettings) Then
                        VisualizeDesignerBridgitRegistry.ReportProgressAsync(requestChatId, "", visualizeDesignerRequestId)
                    End If
                End Try

                ' A finished-report failure is published as an apply result carrying an error
                ' message. Cancellation gets a fixed message telling the user to check the draft.
                If finishedDesignerRequestException IsNot Nothing Then
                    Await FinishedReportDesignerBridgitRegistry.PublishAsync(requestChatId, Nothing, New FinishedReportDesignerApplyResult With {.ErrorMessage = If(TypeOf finishedDesignerRequestException Is OperationCanceledException, "Report design cancelled. Check the current Designer draft before continuing.", finishedDesignerRequestException.Message)}, finishedDesignerRequestId).ConfigureAwait(False)
                    If TypeOf finishedDesignerRequestException Is OperationCanceledException Then
                        ' ExceptionDispatchInfo rethrows the stored cancellation with its original
                        ' stack trace, so the caller still sees an OperationCanceledException.
                        System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(finishedDesignerRequestException).Throw()
                    End If
                    ' Non-cancellation failures of the finished-report designer are returned as a
                    ' friendly error response after publishing.
                    Return CreateErrorResponse(GetFriendlyErrorMessage(finishedDesignerRequestException))
                End If
                Return Nothing
            End Using
        End Using
    End Function

End Class
