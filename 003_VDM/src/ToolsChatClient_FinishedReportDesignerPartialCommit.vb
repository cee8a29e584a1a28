' Handles three follow-ups to an assistant reply. For report-builder chats, it records the
' generated SQL in the shared per-chat builder context, queues a capture of the successful query,
' and then previews the SQL, runs it or applies it. It also turns data-URI attachments in user
' messages into hosted file ids, reusing cached ids so the same bytes are not uploaded twice, and
' uploads raw bytes through the OpenAI file client. For the finished report designer, it commits a
' partial result, publishes it and builds the reply text. Option Compare Text makes every `=` and
' `<>` string comparison in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports OpenAI.Files

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

        ''' <summary>
        ''' Does nothing unless the chat id is set, a response exists, the scoped settings say
        ''' ReportBuilder and SQL can be pulled from the response. Otherwise it updates the chat
        ''' context and stores a successful-query capture. Preview-type dispositions stop after
        ''' previewing. Otherwise it either dispatches a run or applies the SQL through the apply
        ''' registry.
        ''' </summary>
        Private Async Function TryQueueReportBuilderSqlApplyAsync(chatId As String, assistantResponse As ChatResponse) As Task

            If String.IsNullOrWhiteSpace(chatId) OrElse assistantResponse Is Nothing Then Return

            Dim settings As BridgeitSettings = ResolveScopedSettings(chatId)
            ' Settings are resolved per chat id, so another chat type with the same client never
            ' reaches the SQL handling below.
            If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return

            ' The contract may be Nothing when the text does not parse, so every later use goes
            ' through `?.` and falls back to an empty string.
            Dim contract As ReportBuilderAssistantContract = ParseReportBuilderContract(assistantResponse.Text)
            Dim sql As String = Nothing
            ' When no SQL is found, the method returns before any context state is touched.
            If Not TryExtractSqlFromResponse(assistantResponse, sql) Then Return
            ' A missing or blank disposition becomes "", which counts as an apply rather than a
            ' preview.
            Dim responseKind As String = If(contract?.sqlDisposition, "").Trim()
            ' Comparison is ordinal and case-insensitive, so "Preview_Only" or "BLOCKED" also
            ' select the non-applying path.
            Dim isPreviewOnly As Boolean = String.Equals(responseKind, "preview_only", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(responseKind, "blocked", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(responseKind, "review_only", StringComparison.OrdinalIgnoreCase)
            ' These defaults hold when no builder context is registered: the capture then gets an
            ' empty conversation id and revision 0, and no run is attempted.
            Dim currentTurnUserRequest As String = ""
            Dim userRequestRevision As Long = 0L
            Dim conversationInstanceId As String = ""
            Dim shouldRunCurrentSqlRevision As Boolean = False
            Dim chatCtx As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(chatId, chatCtx) AndAlso chatCtx IsNot Nothing Then
                currentTurnUserRequest = If(chatCtx.LatestUserRequest, "").Trim()
                userRequestRevision = chatCtx.LatestUserRequestRevision
                conversationInstanceId = If(chatCtx.ConversationInstanceId, "").Trim()
                ' This is evaluated before the pending-run flag is cleared and before any context
                ' field below is overwritten, so it sees the context as it stood before this
                ' reply.
                shouldRunCurrentSqlRevision = ShouldRunCurrentSqlRevisionAfterApply(chatCtx, userRequestRevision, sql)
                ' A pending run request is consumed only when it belongs to the current
                ' user-request revision. A request left from an older revision stays set.
                If chatCtx.PendingCurrentSqlRevisionRunRequested AndAlso
                   chatCtx.PendingCurrentSqlRevisionRunRequestRevision = userRequestRevision Then
                    chatCtx.PendingCurrentSqlRevisionRunRequested = False
                    chatCtx.PendingCurrentSqlRevisionRunRequestRevision = 0L
                End If
                ' When this SQL has the same normalized signature as the pending unbounded SQL, it
                ' is attributed to the request that produced that pending SQL. Both values must be
                ' non-blank to qualify.
                If Not String.IsNullOrWhiteSpace(chatCtx.PendingUnboundedSql) AndAlso
                   Not String.IsNullOrWhiteSpace(chatCtx.PendingUnboundedUserRequest) AndAlso
                   String.Equals(ConnectionKnowledgeStore.NormalizeExampleSqlSignature(chatCtx.PendingUnboundedSql),
                                 ConnectionKnowledgeStore.NormalizeExampleSqlSignature(sql),
                                 StringComparison.OrdinalIgnoreCase) Then
                    currentTurnUserRequest = chatCtx.PendingUnboundedUserRequest.Trim()
                End If
                ' The generated SQL is always recorded, including for previews. LastAppliedSql
                ' below changes only on the apply path.
                chatCtx.LastGeneratedSql = sql
                chatCtx.LastGeneratedExplanation = If(contract?.explanation, "")
                ' The nested state objects are created lazily so that the assignments that follow
                ' cannot hit Nothing.
                If chatCtx.WorkingContext Is Nothing Then chatCtx.WorkingContext = New ReportBuilderWorkingContext()
                If chatCtx.WorkingContext.CurrentSqlState Is Nothing Then chatCtx.WorkingContext.CurrentSqlState = New ReportBuilderCurrentSqlState()
                If chatCtx.WorkingContext.ActiveQueryArtifact Is Nothing Then chatCtx.WorkingContext.ActiveQueryArtifact = New ReportBuilderActiveQueryArtifact()
                chatCtx.WorkingContext.CurrentSqlState.LastGeneratedSql = sql
                If Not isPreviewOnly Then
                    chatCtx.WorkingContext.CurrentSqlState.LastAppliedSql = sql
                End If
                chatCtx.WorkingContext.CurrentSqlState.UpdatedAtUtc = DateTime.UtcNow
                ' The artifact is tagged with the disposition for previews and with "apply"
                ' otherwise.
                TrackActiveQueryArtifactFromAppliedSql(chatCtx,
                                                       sql,
                                                       If(isPreviewOnly, responseKind, "apply"))
                ' The pending unbounded SQL is cleared only after its user request was read above.
                ' Reversing these steps would lose that attribution.
                ReportBuilderStateLifecycleService.ClearPendingUnboundedSql(Nothing,
                                                                           chatCtx,
                                                                           "reportbuilder_sql_applied")
                ' Any outstanding assistant offer is discarded because new SQL supersedes it.
                chatCtx.PendingAssistantOfferAction = ""
                chatCtx.PendingAssistantOfferTarget = ""
                chatCtx.PendingAssistantOfferEffectiveRequest = ""
                chatCtx.PendingAssistantOfferSourceUserRequestRevision = 0
                chatCtx.PendingAssistantOfferCreatedAtUtc = Nothing
                ' The mutated context is written back so that later turns read the updated state.
                BuilderChatContextRegistry.Upsert(chatCtx)
            End If
            ' LastEffectiveUserRequest, when non-blank, takes precedence over the current-turn
            ' request for the stored capture. The logs still use the current-turn request.
            Dim successfulQueryRequest As String = currentTurnUserRequest
            If chatCtx IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(chatCtx.LastEffectiveUserRequest) Then
                successfulQueryRequest = chatCtx.LastEffectiveUserRequest.Trim()
            End If

            Dim successfulQuery As New ReportBuilderSuccessfulQueryCapture With {
                .ChatId = chatId,
                .ConversationInstanceId = conversationInstanceId,
                .UserRequest = successfulQueryRequest,
                .UserRequestRevision = userRequestRevision,
                    .Explanation = If(contract?.explanation, ""),
                    .KnowledgeTitle = If(contract?.successfulQueryTitle, ""),
                    .KnowledgeDescription = If(contract?.successfulQueryDescription, ""),
                    .KnowledgeSearchPhrases = NormalizeReportBuilderKnowledgePhrases(contract?.successfulQuerySearchPhrases),
                    .KnowledgeOutputSummary = If(contract?.successfulQueryOutputSummary, ""),
                    .KnowledgeFilterSummary = If(contract?.successfulQueryFilterSummary, ""),
                    .Sql = sql
                }

            ' Only "preview_only" keeps a capture for later. "blocked" and "review_only" are
            ' logged and previewed without storing one. Every preview path returns before running
            ' or applying.
            If isPreviewOnly Then
                If Not String.Equals(responseKind, "blocked", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(responseKind, "review_only", StringComparison.OrdinalIgnoreCase) Then
                    ReportBuilderPendingSuccessfulQueryRegistry.Upsert(chatId, successfulQuery)
                End If

                BridgitChatLogger.LogEvent(chatId,
                                      "reportbuilder.sql_previewed_not_run",
                                      New With {
                                          .UserRequest = currentTurnUserRequest,
                                          .Explanation = If(contract?.explanation, ""),
                                          .ResponseKind = responseKind,
                                          .Sql = sql
                                      },
                                      "",
                                      "")
                ReportBuilderSqlPreviewRegistry.TryPreview(chatId, sql)
                Return
            End If

            ' On the apply path the capture is always stored before any run or apply is attempted.
            ReportBuilderPendingSuccessfulQueryRegistry.Upsert(chatId, successfulQuery)

            BridgitChatLogger.LogEvent(chatId,
                                  "reportbuilder.sql_applied",
                                  New With {
                                      .UserRequest = currentTurnUserRequest,
                                      .Explanation = If(contract?.explanation, ""),
                                      .Sql = sql
                                  },
                                  "",
                                  "")

            ' A successful dispatch returns here, so the SQL is not also applied through the apply
            ' registry. A failed dispatch publishes run_failed and then falls through to the
            ' normal apply.
            If shouldRunCurrentSqlRevision Then
                Dim runDispatched As Boolean = ReportBuilderOpenedReportRunRegistry.TryRun(chatId, sql)
                ' The status code, message, error text and both failure flags all derive from
                ' runDispatched. For example, false yields "run_failed", a non-empty error and
                ' both flags True.
                ReportBuilderWorkflowStatusService.PublishStatus(
                    chatId,
                    If(runDispatched, "run_dispatched", "run_failed"),
                    If(runDispatched,
                       "The revised SQL was applied and its run was dispatched to VDM. Wait for the app's next run status before saying it completed.",
                       "The revised SQL was applied, but the run could not be dispatched to VDM."),
                    sql,
                    If(runDispatched, "", "The revised SQL run could not be dispatched to VDM."),
                    "",
                    Nothing,
                    Not runDispatched,
                    If(runDispatched, "run_dispatched", "run_failed"),
                    currentTurnUserRequest,
                    userRequestRevision,
                    "",
                    Not runDispatched,
                    Nothing)
                BridgitChatLogger.LogEvent(chatId,
                                           "reportbuilder.current_sql_revision_run_after_apply",
                                           New With {
                                               .RunDispatched = runDispatched,
                                               .UserRequest = currentTurnUserRequest,
                                               .UserRequestRevision = userRequestRevision
                                           },
                                           "",
                                           "")
                If runDispatched Then
                    Return
                End If
            End If

            ' This is reached when no run was due or when the run could not be dispatched.
            Await ReportBuilderSqlApplyRegistry.TryApplyAsync(chatId, sql).ConfigureAwait(False)

        End Function

        ''' <summary>
        ''' Walks every user message, never only the last one. Each data-URI content that parses and
        ''' gets a usable file name receives a hosted file id, either from the cache or from a fresh
        ''' upload. Ids from the latest user message are also listed as current-turn ids, and
        ''' extracts are added when includeExtracts is True.
        ''' </summary>
        Private Async Function TryCreatePreparedUploadsAsync(chatMessages As IEnumerable(Of ChatMessage),
                                                             includeExtracts As Boolean,
                                                             cancellationToken As CancellationToken,
                                                             includeImages As Boolean) As Task(Of PreparedUploadResult)

            Dim result As New PreparedUploadResult()
            ' The index advances for every parsed attachment before the name is resolved, so an
            ' attachment skipped for a blank name still uses up a number.
            Dim uploadIndex As Integer = 0

            Dim messages As List(Of ChatMessage) = chatMessages.ToList()
            ' The current turn is matched by reference against this message, so only attachments
            ' of the last user message land in CurrentTurnFileIds.
            Dim currentTurnMessage As ChatMessage = messages.LastOrDefault(Function(message) message IsNot Nothing AndAlso message.Role = ChatRole.User)
            For Each chatMsg As ChatMessage In messages
                If chatMsg Is Nothing OrElse chatMsg.Contents Is Nothing OrElse chatMsg.Role <> ChatRole.User Then Continue For

                For Each content As AIContent In chatMsg.Contents
                    If content Is Nothing Then Continue For

                    Dim dataUri As String = Nothing
                    If Not TryGetDataUriFromContent(content, dataUri) Then Continue For

                    Dim mime As String = Nothing
                    Dim bytes As Byte() = Nothing
                    If Not TryParseDataUri(dataUri, mime, bytes) Then Continue For
                    ' When includeImages is True, content with an image/ MIME type is passed over
                    ' here and gets no file id.
                    If includeImages AndAlso mime.StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then Continue For

                    uploadIndex += 1
                    Dim uploadFileName As String = ResolveOpenAiUploadFileName(content, dataUri, mime, bytes, uploadIndex)
                    If String.IsNullOrWhiteSpace(uploadFileName) Then Continue For

                    ' The key combines name, MIME type and bytes, so identical content under a
                    ' different resolved name gets its own upload.
                    Dim cacheKey As String = MakeCacheKey(uploadFileName, mime, bytes)
                    Dim existingFileId As String = Nothing
                    If TryGetCachedFileId(cacheKey, existingFileId) Then
                        result.FileIds.Add(existingFileId)
                        ' HostedFiles is keyed by the content object itself. A later assignment
                        ' for the same object overwrites the earlier id.
                        result.HostedFiles(content) = existingFileId
                        If ReferenceEquals(chatMsg, currentTurnMessage) Then
                            result.CurrentTurnFileIds.Add(existingFileId)
                        End If

                        ' A cache hit still extracts from the local bytes, so extracts do not
                        ' depend on whether an upload happened.
                        If Not includeExtracts Then Continue For

                        Dim existingExtract As ReportBuilderUploadedFileExtract = ReportBuilderUploadedFileExtractionService.TryExtract(uploadFileName, mime, bytes)
                        If existingExtract IsNot Nothing Then
                            result.Extracts.Add(existingExtract)
                        End If

                        Continue For
                    End If

                    ' The upload goes through the injected boundary delegate rather than calling
                    ' the file client directly.
                    Dim fileId As String = Await _boundaries.UploadFileAsync.Invoke(
                    uploadFileName,
                    bytes,
                    cancellationToken).ConfigureAwait(False)
                    ' A cancellation that arrives after the upload finishes throws here, before
                    ' the id is cached or recorded.
                    cancellationToken.ThrowIfCancellationRequested()

                    SetCachedFileId(cacheKey, fileId)
                    result.FileIds.Add(fileId)
                    result.HostedFiles(content) = fileId
                    If ReferenceEquals(chatMsg, currentTurnMessage) Then
                        result.CurrentTurnFileIds.Add(fileId)
                    End If

                    If includeExtracts Then
                        Dim extract As ReportBuilderUploadedFileExtract = ReportBuilderUploadedFileExtractionService.TryExtract(uploadFileName, mime, bytes)
                        If extract IsNot Nothing Then
                            result.Extracts.Add(extract)
                        End If
                    End If
                Next
            Next

            Return result
        End Function

        ''' <summary>
        ''' Wraps the bytes in a read-only stream and uploads them with the Assistants purpose. It
        ''' returns the id of the created file, and the stream is disposed once the await completes.
        ''' </summary>
        Private Async Function UploadHistoryFileAsync(fileName As String,
                                                  bytes As Byte(),
                                                  cancellationToken As CancellationToken) As Task(Of String)

            Using ms As New MemoryStream(bytes, writable:=False)
                Dim create = Await CreateFileClient().
                UploadFileAsync(ms, fileName, FileUploadPurpose.Assistants, cancellationToken).
                ConfigureAwait(False)
                Return create.Value.Id
            End Using
        End Function

        ''' <summary>
        ''' Marks the designer contract as incomplete and reports progress. It then commits the
        ''' partial instruction, cleans up designer state, publishes the outcome with the contract
        ''' and logs it. On success the reply combines status text and the answer. On failure the
        ''' reply is only the error message.
        ''' </summary>
        Private Shared Async Function CommitFinishedReportDesignerPartialAsync(request As PreparedChatRequest,
                                                                               response As ChatResponse,
                                                                               contract As FinishedReportDesignerAssistantContract,
                                                                               partialInstruction As String,
                                                                               deferredAnswer As String,
                                                                               cancellationToken As CancellationToken) As Task(Of ChatResponse)

            ' This is set before publishing so that the published contract never signals
            ' completion for a partial commit.
            contract.workflowComplete = False
            Await FinishedReportDesignerBridgitRegistry.ReportProgressAsync(request.ChatId,
                                                                           "Bridgit is applying the checked portion of your report and retaining the remaining requirements...",
                                                                           request.FinishedReportDesignerRequestId).ConfigureAwait(False)

            Dim applyResult As FinishedReportDesignerApplyResult = Await FinishedReportDesignerBridgitRegistry.CommitAsync(
                    request.ChatId,
                    partialInstruction,
                    cancellationToken,
                    request.FinishedReportDesignerRequestId).ConfigureAwait(False)

            ' The checkpoint is cleared whatever the outcome, but the recovery draft only after a
            ' successful commit.
            FinishedReportDesignerBridgitRegistry.ClearCheckpoint(request.ChatId, request.FinishedReportDesignerRequestId)
            If applyResult.Success Then
                FinishedReportDesignerBridgitRegistry.ClearRecoveryDraft(request.ChatId, request.FinishedReportDesignerRequestId, "")
            End If

            If applyResult.Success Then
                Dim remainingWorkText As String =
                    If(contract.responseKind = "clarify",
                       "The remaining design details still need your clarification.",
                       "The remaining requirements and checks are not complete.")
                ' With PageCount 3 this reads "(3 page(s) with the current query data)", followed
                ' by the remaining-work sentence.
                applyResult.StatusMarkdown = $"The checked portion is now editable in the Designer ({applyResult.PageCount} page(s) with the current query data). {remainingWorkText} Use Preview to view it or Save to keep it."

                If Not String.IsNullOrWhiteSpace(deferredAnswer) Then
                    ' A non-blank deferred answer is appended after a blank line, and only on
                    ' success.
                    applyResult.StatusMarkdown &= vbCrLf & vbCrLf & deferredAnswer
                End If
            End If

            Await FinishedReportDesignerBridgitRegistry.PublishAsync(
                    request.ChatId,
                    contract,
                    applyResult,
                    request.FinishedReportDesignerRequestId).ConfigureAwait(False)

            BridgitChatLogger.LogEvent(request.ChatId, "finished_report_designer.partial_host_result", New With {
            .Success = applyResult.Success,
            .StaleState = applyResult.StaleState,
            .PageCount = applyResult.PageCount,
            .AppliedOperationCount = applyResult.AppliedOperationCount,
            .ErrorMessage = applyResult.ErrorMessage,
            .HasDeferredAnswer = Not String.IsNullOrWhiteSpace(deferredAnswer)
        }, "", BridgitChatType.FRDesigner.ToString())

            ' On failure the status and contract answer are dropped, and the reply carries only
            ' the error message.
            If Not applyResult.Success Then
                Return CreateChatResponseWithText(response, applyResult.ErrorMessage)
            End If

            ' Blank parts are filtered out before joining, so an empty answer leaves just the
            ' status with no trailing blank lines.
            Return CreateChatResponseWithText(response,
                                              String.Join(vbCrLf & vbCrLf,
                                                          {applyResult.StatusMarkdown, contract.answer}.
                                                          Where(Function(part) Not String.IsNullOrWhiteSpace(part))))
        End Function


    End Class
