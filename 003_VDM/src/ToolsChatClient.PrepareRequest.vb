' Turns an incoming chat turn into a PreparedChatRequest that holds the messages to send, the full
' session history and the configured ChatOptions. PrepareRequestAsync first checks for an API key
' and resolves the chat id, a saved checkpoint and per-chat settings. It then uploads data-URI
' attachments and rewrites the messages for the chat type, adding context system messages. When a
' checkpoint matches, it sends only the newly appended messages. It then picks a response schema
' and tools, wraps the raw-representation factory with request state, and logs the result.
Option Compare Text

Imports System.Threading
Imports Microsoft.Extensions.AI
Imports OpenAI.Responses

Partial Public NotInheritable Class ToolsChatClient

    Inherits DelegatingChatClient

    ''' <summary>
    ''' Steps run in a fixed order: key check, then message rewriting and uploads, then the choice
    ''' between delta and full history, then schema and tools; later steps read flags computed by
    ''' earlier ones.
    ''' </summary>
    Private Async Function PrepareRequestAsync(
            messages As IEnumerable(Of ChatMessage),
            options As ChatOptions,
            cancellationToken As CancellationToken,
            Optional forceFullHistory As Boolean = False,
            Optional visualizeDesignerSelection As VisualizeDesignerCapabilitySelection = Nothing,
            Optional viewerSnapshot As ReportViewerRequestSnapshot = Nothing,
            Optional viewerReportProcessingTurn As Boolean = False) As Task(Of PreparedChatRequest)

        ' The key is checked before any upload or logging, so a missing key fails the turn before
        ' any remote work starts.
        If String.IsNullOrWhiteSpace(ResolveEffectiveApiKey()) Then
            Throw New InvalidOperationException("Bridgit API key is missing. Add it in VDM Settings under Bridgit AI.")
        End If
        ' The caller's ChatOptions object is changed in place: tools are added, ResponseFormat may
        ' be set and RawRepresentationFactory is replaced; a Nothing argument gets a fresh
        ' instance instead.
        If options Is Nothing Then
            options = New ChatOptions()
        End If
        ' A Tools list that is Nothing is replaced with an empty list so the later Any and Add
        ' calls on it do not fail.
        If options.Tools Is Nothing Then
            options.Tools = New List(Of AITool)()
        End If

        ' Messages that are Nothing become an empty list; ToList materializes the sequence once so
        ' it can be rewritten and read several times.
        Dim incomingMessages = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
        Dim requestChatId = ResolveChatId(incomingMessages)
        Dim checkpointPrevId As String = Nothing
        Dim checkpointMessages As IReadOnlyList(Of ChatMessage) = Nothing
        ' On success the checkpoint gives the previous response id and the messages sent on the
        ' last turn; both are used later to decide whether only a delta is sent.
        Dim hasCheckpoint = ChatTurnState.TryGetLastTurnState(requestChatId, checkpointPrevId, checkpointMessages)
        ' Worked out on the raw incoming messages, before any step below rewrites attachments.
        Dim hasCurrentTurnDataUriAttachment = LatestUserMessageHasDataUriAttachment(incomingMessages)
        Dim scopedSettings = ResolveScopedSettings(requestChatId)
        If IsFinishedReportDesignerChatType(scopedSettings) Then
            incomingMessages = PrepareFinishedReportReferences(requestChatId, incomingMessages)
        End If

        ' A viewer chat captures a snapshot only when the caller did not pass one. The superseded
        ' check runs before the upload and again after it, because the upload is awaited and the
        ' snapshot may go stale meanwhile.
        If IsViewerChatType(scopedSettings) Then
            viewerSnapshot = If(viewerSnapshot, ReportViewerVoiceContextRegistry.Capture(requestChatId))
        End If
        If viewerSnapshot IsNot Nothing Then
            viewerSnapshot.ThrowIfSuperseded()
        End If

        ' The last argument is True only for the finished-report and visualize designer chat
        ' types.
        Dim preparedUpload = Await PrepareDataUriAttachmentsAsync(
            incomingMessages,
            False,
            cancellationToken,
            IsFinishedReportDesignerChatType(scopedSettings) OrElse IsVisualizeDesignerChatType(scopedSettings)).ConfigureAwait(False)
        If viewerSnapshot IsNot Nothing Then
            viewerSnapshot.ThrowIfSuperseded()
        End If
        Dim hostedInputFileIds = preparedUpload.FileIds
        ' Because of short-circuiting, ConsumeInitialAnalysis runs only when a snapshot exists and
        ' the caller did not already flag a processing turn. For example, passing
        ' viewerReportProcessingTurn = True yields True without consuming anything.
        Dim viewerInitialAnalysisProcessingTurn = viewerSnapshot IsNot Nothing AndAlso
            (viewerReportProcessingTurn OrElse
            ReportViewerVoiceContextRegistry.ConsumeInitialAnalysis(viewerSnapshot, hasCurrentTurnDataUriAttachment))

        ' effectiveMessages keeps the pending voice paste task applied but is not sanitized; it
        ' feeds the visible user text and the capture below, while prepared is the sanitized copy
        ' that is sent.
        Dim effectiveMessages = ApplyPendingVoicePasteTaskToMessages(requestChatId, incomingMessages, scopedSettings)
        Dim latestVisibleUserText = GetLatestVisibleUserText(effectiveMessages)
        Dim prepared = SanitizeReportBuilderMessages(effectiveMessages, scopedSettings).ToList()

        ' Uploaded attachments are swapped for hosted file references only for these three chat
        ' types, and only when at least one file id came back.
        If IsViewerChatType(scopedSettings) OrElse IsFinishedReportDesignerChatType(scopedSettings) OrElse IsVisualizeDesignerChatType(scopedSettings) Then
            If hostedInputFileIds.Count > 0 Then
                prepared = ReplaceViewerUploadsWithHostedFiles(prepared, preparedUpload).ToList()
            End If
        End If

        ' Viewer context is appended after the history, while the visualize contract below is
        ' inserted at index 0 so it comes before every other message.
        Dim viewerReportContext = BuildViewerReportContextSystemMessage(
            requestChatId,
            scopedSettings,
            viewerInitialAnalysisProcessingTurn,
            If(viewerSnapshot IsNot Nothing, viewerSnapshot.Context, Nothing))
        If Not String.IsNullOrWhiteSpace(viewerReportContext) Then
            prepared.Add(New ChatMessage(ChatRole.System, viewerReportContext))
        End If

        Dim visualizeDesignerContractMessage = BuildVisualizeDesignerContextSystemMessage(
            requestChatId,
            scopedSettings,
            latestVisibleUserText,
            visualizeDesignerSelection)
        If Not String.IsNullOrWhiteSpace(visualizeDesignerContractMessage) Then
            prepared.Insert(0, New ChatMessage(ChatRole.System, visualizeDesignerContractMessage))
        End If

        ' Item1 is the rewritten message list and Item2 the designer revision. The call runs for
        ' every chat type, but its timing is logged only for the finished-report designer.
        Dim finishedReportDesignerRevision = ""
        Dim chatContextPreparationStopwatch = Stopwatch.StartNew()
        Dim preparedWithChatContext = Await PrepareFinishedReportDesignerMessagesAsync(
            prepared,
            requestChatId,
            scopedSettings).ConfigureAwait(False)
        prepared = preparedWithChatContext.Item1
        finishedReportDesignerRevision = preparedWithChatContext.Item2
        If IsFinishedReportDesignerChatType(scopedSettings) Then
            BridgitChatLogger.LogEvent(
                requestChatId,
                "chat.context_preparation_timing",
                New With {.ElapsedMilliseconds = chatContextPreparationStopwatch.Elapsed.TotalMilliseconds},
                "",
                "")
        End If

        ' Built from effectiveMessages, so it sees the user's text before sanitizing.
        CaptureLatestReportBuilderUserRequest(requestChatId, effectiveMessages, scopedSettings)

        Dim requestMessages As IEnumerable(Of ChatMessage) = prepared

        Dim usedPreviousResponseId = False
        Dim usedCanonicalVisualizeRebase = False
        Dim apiLogging = scopedSettings Is Nothing OrElse scopedSettings.APILogging
        Dim canonicalVisualizeCheckpointUpdatedAtUtc As DateTime
        ' The delta path needs a non-designer chat, a checkpoint, API logging (no settings counts
        ' as on) and no forced full history. If the checkpoint has 4 messages and prepared has 6
        ' starting with them, only the 2 appended ones are sent. A failed or empty comparison
        ' keeps the full history.
        If Not IsFinishedReportDesignerChatType(scopedSettings) AndAlso
           Not IsVisualizeDesignerChatType(scopedSettings) AndAlso
           Not usedCanonicalVisualizeRebase AndAlso
           hasCheckpoint AndAlso
           apiLogging AndAlso
           Not forceFullHistory Then
            Dim appendedMessages As IReadOnlyList(Of ChatMessage) = Nothing
            If TryGetAppendedMessages(checkpointMessages, prepared, appendedMessages) AndAlso appendedMessages IsNot Nothing AndAlso appendedMessages.Count > 0 Then
                requestMessages = appendedMessages
                usedPreviousResponseId = True
            End If
        End If

        If usedPreviousResponseId AndAlso
           IsVisualizeDesignerChatType(scopedSettings) AndAlso
           Not String.IsNullOrWhiteSpace(visualizeDesignerContractMessage) Then
            Dim delta = requestMessages.ToList()
            delta.Insert(0, New ChatMessage(ChatRole.System, visualizeDesignerContractMessage))
            requestMessages = delta
        End If

        ' The naming instruction is appended as the last message on both the delta and
        ' full-history paths; ToList fixes the sequence before later prepending.
        requestMessages = requestMessages.Concat(
        {
            New ChatMessage(ChatRole.System,
            "## Assistant name" & vbCrLf & vbCrLf &
            "- Your name is Bridgit. Always spell your own name Bridgit in answers and written notes, even if the user or a voice transcript spells it differently. Preserve exact source identifiers and quoted source content.")
        }).ToList()

        ' Web tools default to on and the code interpreter to off when there are no settings; both
        ' designer chat types turn both off.
        Dim canUseWebTools As Boolean = scopedSettings Is Nothing OrElse scopedSettings.WebTools
        Dim canUseCodeInterpreter As Boolean = scopedSettings IsNot Nothing AndAlso scopedSettings.CodeInterpreter
        If IsVisualizeDesignerChatType(scopedSettings) OrElse IsFinishedReportDesignerChatType(scopedSettings) Then
            canUseWebTools = False
            canUseCodeInterpreter = False
        End If

        ' The automatic container is given every hosted input file id, not just those from the
        ' current turn.
        Dim querySource As CodeInterpreterToolContainer = Nothing
        If canUseCodeInterpreter Then
            Dim containerConfig = CodeInterpreterToolContainerConfiguration.CreateAutomaticContainerConfiguration(
                hostedInputFileIds)
            querySource = New CodeInterpreterToolContainer(containerConfig)
        End If

        ' The schema follows the chat type. A viewer initial-analysis turn, or a chat type not
        ' listed here, leaves whatever ResponseFormat the options already had.
        If scopedSettings IsNot Nothing AndAlso scopedSettings.ChatType = BridgitChatType.ReportBuilder Then
            options.ResponseFormat = ChatResponseFormat.ForJsonSchema(
                GetType(ReportBuilderAssistantContract),
                schemaName:="assistant_intent_response",
                schemaDescription:="Structured database assistant result")
        ElseIf IsVisualizeDesignerChatType(scopedSettings) Then
            options.ResponseFormat = VisualizeDesignerSchema.CreateFormat()
        ElseIf IsFinishedReportDesignerChatType(scopedSettings) Then
            options.ResponseFormat = FinishedReportDesignerSchema.CreateFormat()
        ElseIf IsViewerChatType(scopedSettings) AndAlso Not viewerInitialAnalysisProcessingTurn Then
            options.ResponseFormat = ChatResponseFormat.ForJsonSchema(
                GetType(ReportViewerAssistantContract),
                schemaName:="viewer_assistant_response",
                schemaDescription:="Structured report viewer assistant result")
        End If

        ' Tools are added by name only when missing, so options reused across turns do not collect
        ' duplicate web search or code interpreter entries.
        If canUseWebTools Then
            If Not options.Tools.Any(Function(t) t.Name = "web_search") Then
                options.Tools.Add(ResponseTool.CreateWebSearchTool().AsAITool())
            End If
        End If

        If canUseCodeInterpreter Then
            If Not options.Tools.Any(Function(t) t.Name = "code_interpreter") Then
                options.Tools.Add(ResponseTool.CreateCodeInterpreterTool(querySource).AsAITool())
            End If
        End If

        ' True only when this turn carried a data-URI attachment, the code interpreter is enabled
        ' and the upload returned current-turn file ids; it does not depend on
        ' usedPreviousResponseId.
        Dim usedPreviousResponseIdWithCurrentFiles = hasCurrentTurnDataUriAttachment AndAlso
                                                     canUseCodeInterpreter AndAlso
                                                     preparedUpload.CurrentTurnFileIds.Count > 0
        If usedPreviousResponseIdWithCurrentFiles Then
            requestMessages = PrependUploadedFileImmediateAnswerInstruction(requestMessages)
        End If

        ' The earlier factory is captured so ApplyRequestState can build on it; the lambda reads
        ' the flags and checkpoint id as they stand once preparation is done.
        Dim previousRawRepresentationFactory = options.RawRepresentationFactory
        options.RawRepresentationFactory = Function(client) ApplyRequestState(
            client,
            previousRawRepresentationFactory,
            scopedSettings,
            checkpointPrevId,
            usedPreviousResponseId,
            apiLogging,
            usedPreviousResponseIdWithCurrentFiles)
        ' The revision stays Nothing outside visualize designer chats or when the registry has
        ' none, and that becomes "" in the result.
        Dim visualizeDesignerStateRevision As DashboardStateRevision = Nothing
        If IsVisualizeDesignerChatType(scopedSettings) Then
            VisualizeDesignerBridgitRegistry.TryGetStateRevision(requestChatId, visualizeDesignerStateRevision)
        End If

        ' EffectiveMessages is what gets sent, possibly only the delta, while SessionMessages
        ' always holds the full prepared history.
        Dim preparedRequest = New PreparedChatRequest With {
            .ChatId = requestChatId,
            .EffectiveMessages = requestMessages,
            .SessionMessages = prepared,
            .Options = options,
            .ViewerReportProcessingTurn = viewerInitialAnalysisProcessingTurn,
            .ViewerSnapshot = viewerSnapshot,
            .LatestVisibleUserText = latestVisibleUserText,
            .UsedPreviousResponseId = usedPreviousResponseId,
            .VisualizeDesignerSelection = visualizeDesignerSelection,
            .VisualizeDesignerStateRevision = If(visualizeDesignerStateRevision?.Revision, ""),
            .FinishedReportDesignerRevision = finishedReportDesignerRevision,
            .UsedCanonicalVisualizeRebase = usedCanonicalVisualizeRebase,
            .CanonicalVisualizeCheckpointUpdatedAtUtc = canonicalVisualizeCheckpointUpdatedAtUtc
        }

        ' The previous response id is logged only when the delta path was taken; otherwise an
        ' empty string is recorded.
        BridgitChatLogger.LogEvent(
            requestChatId,
            "chat.request_prepared",
            New With {
                .Settings = BridgitChatLogger.DescribeSettings(scopedSettings),
                .UsedPreviousResponseId = usedPreviousResponseId,
                .UsedCanonicalVisualizeRebase = usedCanonicalVisualizeRebase,
                .PreviousResponseId = If(usedPreviousResponseId, checkpointPrevId, ""),
                .HasCurrentTurnDataUriAttachment = hasCurrentTurnDataUriAttachment,
                .ViewerInitialAnalysisProcessingTurn = viewerInitialAnalysisProcessingTurn,
                .UsedPreviousResponseIdWithCurrentFiles = usedPreviousResponseIdWithCurrentFiles,
                .HostedInputFileIds = hostedInputFileIds,
                .CurrentTurnFileIds = preparedUpload.CurrentTurnFileIds,
                .Tools = options.Tools.Select(Function(tool) tool.Name).ToList(),
                .CapabilityIds = If(visualizeDesignerSelection?.capabilityIds, New List(Of String)()),
                .StateRevision = If(visualizeDesignerStateRevision?.Revision, ""),
                .SessionMessages = BridgitChatLogger.DescribeMessages(prepared),
                .RequestMessages = BridgitChatLogger.DescribeMessages(requestMessages)
            },
            "",
            "")

        Return preparedRequest
    End Function

End Class
