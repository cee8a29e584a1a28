Partial Public NotInheritable Class ToolsChatClient

    ''' <summary>How long one upload attempt may take before a second one is started.</summary>
    Private Shared ReadOnly UploadAttemptTimeout As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>
    ''' Set by a host that answers certain requests itself; while it is set, work-context routing is
    ''' left to that host.
    ''' </summary>
    Friend Property handleSpecializedExtensionRequestAsync As Func(Of IEnumerable(Of Microsoft.Extensions.AI.ChatMessage), System.Threading.CancellationToken, Task(Of Microsoft.Extensions.AI.ChatResponse))

    ''' <summary>
    ''' The designer factory and orchestrator default to the OpenAI ones. Uploads go through this
    ''' client's own upload unless the boundaries already name another.
    ''' </summary>
    Friend Sub New(inner As Microsoft.Extensions.AI.IChatClient,
                   apiKey As String,
                   chatClientFactory As IBridgitChatClientFactory,
                   visualizeDesignerOrchestrator As IVisualizeWorkflowOrchestrator,
                   boundaries As BridgitChatBoundaries)
        MyBase.New(inner)
        _apiKey = apiKey
        _chatClientFactory = If(chatClientFactory, New OpenAiBridgitChatClientFactory())
        _visualizeDesignerOrchestrator = If(visualizeDesignerOrchestrator, New VisualizeDesignerLocalOrchestrator())
        _boundaries = If(boundaries, New BridgitChatBoundaries())
        If _boundaries.UploadFileAsync Is Nothing Then _boundaries.UploadFileAsync = AddressOf UploadFileAsync
        _finishedReportGenerator = New OpenAiFinishedReportDesignGenerator()
        _finishedReportReferenceFiles = New System.Collections.Concurrent.ConcurrentDictionary(Of String, Dictionary(Of String, Byte()))(StringComparer.Ordinal)
    End Sub

    ''' <summary>
    ''' The general chat streams the model's text as it comes (after work-context routing); every
    ''' other chat answers with a contract that is checked before it is shown, so its answer is
    ''' fetched whole and replayed.
    ''' </summary>
    Public Overrides Function GetStreamingResponseAsync(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage),
                                                        Optional options As Microsoft.Extensions.AI.ChatOptions = Nothing,
                                                        Optional cancellationToken As System.Threading.CancellationToken = Nothing) As IAsyncEnumerable(Of Microsoft.Extensions.AI.ChatResponseUpdate)
        Dim settings = ResolveScopedSettings(ResolveChatId(messages))
        If settings Is Nothing OrElse settings.ChatType = BridgitChatType.Bridgit Then
            Return New WorkContextStreamingEnumerable(Me, messages, options, cancellationToken)
        End If
        Return New BufferedChatResponseEnumerable(Me, messages, options, cancellationToken)
    End Function

    ''' <summary>
    ''' The whole turn: requests the client makes for itself go to the chat's model as they are;
    ''' user turns run through the full pipeline.
    ''' </summary>
    Private Function GetSerializedResponseCoreAsync(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage),
                                                    options As Microsoft.Extensions.AI.ChatOptions,
                                                    cancellationToken As System.Threading.CancellationToken,
                                                    isInternalRequest As Boolean) As Task(Of Microsoft.Extensions.AI.ChatResponse)
        If isInternalRequest Then
            Return ResolveInnerClient(ResolveChatId(messages)).GetResponseAsync(messages, options, cancellationToken)
        End If
        Return GetResponseAsync(messages, options, cancellationToken)
    End Function

    ''' <summary>Streams the prepared request from the chat's model.</summary>
    Private Function GetPreparedStreamingResponse(prepared As PreparedChatRequest, cancellationToken As System.Threading.CancellationToken) As IAsyncEnumerable(Of Microsoft.Extensions.AI.ChatResponseUpdate)
        Return ResolveInnerClient(prepared.ChatId).GetStreamingResponseAsync(prepared.EffectiveMessages, prepared.Options, cancellationToken)
    End Function

    ''' <summary>
    ''' Fills in the provider request: the chain's earlier options, the previous response when only
    ''' the new messages are sent, whether the provider keeps the output, and compaction.
    ''' </summary>
    Private Shared Function ApplyRequestState(client As Microsoft.Extensions.AI.IChatClient,
                                              previousRawRepresentationFactory As Func(Of Microsoft.Extensions.AI.IChatClient, Object),
                                              settings As BridgeitSettings,
                                              previousResponseId As String,
                                              usedPreviousResponseId As Boolean,
                                              apiLogging As Boolean,
                                              usedPreviousResponseIdWithCurrentFiles As Boolean) As Object
        Dim responseOptions = If(TryCast(previousRawRepresentationFactory?.Invoke(client), OpenAI.Responses.CreateResponseOptions), New OpenAI.Responses.CreateResponseOptions())
        ' A previous response can be continued only when the provider kept it.
        If usedPreviousResponseId AndAlso apiLogging AndAlso Not String.IsNullOrWhiteSpace(previousResponseId) Then
            responseOptions.PreviousResponseId = previousResponseId
        End If
        responseOptions.StoredOutputEnabled = apiLogging
        BridgitCompactionSettings.ApplyToResponseOptions(responseOptions)
        Return responseOptions
    End Function

    ''' <summary>True when the latest user message carries a data URI attachment.</summary>
    Private Shared Function LatestUserMessageHasDataUriAttachment(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)) As Boolean
        Dim latest = If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).
            LastOrDefault(Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.User)
        Return HasDataUriAttachment(latest)
    End Function

    Private Shared Function HasDataUriAttachment(message As Microsoft.Extensions.AI.ChatMessage) As Boolean
        If message Is Nothing OrElse message.Contents Is Nothing Then Return False
        Dim dataUri As String = Nothing
        Return message.Contents.Any(Function(content) TryGetDataUriFromContent(content, dataUri))
    End Function

    ''' <summary>The text of the latest user message, without internal markers; "" when there is none.</summary>
    Private Shared Function GetLatestVisibleUserText(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)) As String
        For Each message In If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).Reverse()
            If message Is Nothing OrElse message.Role <> Microsoft.Extensions.AI.ChatRole.User Then Continue For
            Dim text = If(message.Text, "").Trim()
            If String.IsNullOrWhiteSpace(text) OrElse text.Contains(ReportBuilderHiddenFeedbackMarker, StringComparison.Ordinal) Then Continue For
            Return StripReportBuilderInternalMarkers(text).Trim()
        Next
        Return ""
    End Function

    ''' <summary>The text of the user's current request (the latest user message), voice workflow text included.</summary>
    Private Shared Function ExtractCurrentUserRequestText(messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)) As String
        Dim latest = If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).
            LastOrDefault(Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.User)
        Dim text = If(latest?.Text, "")
        Dim voiceRequest As String = Nothing
        If ContainsReportBuilderInternalMarker(text) AndAlso TryExtractReportBuilderVoiceWorkflowRequest(text, voiceRequest) Then Return voiceRequest
        Return StripReportBuilderInternalMarkers(text).Trim()
    End Function

    ''' <summary>
    ''' A task spoken into the ReportBuilder composer is handed to the model once, as a system note
    ''' just before the user's message; the pending task is then cleared.
    ''' </summary>
    Private Shared Function ApplyPendingVoicePasteTaskToMessages(chatId As String,
                                                                 messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage),
                                                                 settings As BridgeitSettings) As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage)
        Dim list = If(messages, Enumerable.Empty(Of Microsoft.Extensions.AI.ChatMessage)()).ToList()
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return list
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse String.IsNullOrWhiteSpace(context.PendingVoicePasteTask) Then Return list

        Dim note As New Text.StringBuilder()
        note.AppendLine("## Spoken task")
        note.AppendLine("- The user's message below was pasted from voice. Carry out this task: " & context.PendingVoicePasteTask.Trim())
        If Not String.IsNullOrWhiteSpace(context.PendingVoicePasteSpokenTranscript) Then note.AppendLine("- What the user said: " & context.PendingVoicePasteSpokenTranscript.Trim())
        If Not String.IsNullOrWhiteSpace(context.PendingVoicePasteMode) Then note.AppendLine("- Mode: " & context.PendingVoicePasteMode.Trim())
        Dim latestIndex = list.FindLastIndex(Function(message) message IsNot Nothing AndAlso message.Role = Microsoft.Extensions.AI.ChatRole.User)
        list.Insert(Math.Max(0, latestIndex), New Microsoft.Extensions.AI.ChatMessage(Microsoft.Extensions.AI.ChatRole.System, note.ToString()))

        context.PendingVoicePasteTask = ""
        context.PendingVoicePasteSpokenTranscript = ""
        context.PendingVoicePasteMode = ""
        context.PendingVoicePasteCreatedAtUtc = Nothing
        BuilderChatContextRegistry.Upsert(context)
        Return list
    End Function

    ''' <summary>Records a new ReportBuilder request, raising the request revision when its text changed.</summary>
    Private Shared Sub CaptureLatestReportBuilderUserRequest(chatId As String,
                                                            messages As IEnumerable(Of Microsoft.Extensions.AI.ChatMessage),
                                                            settings As BridgeitSettings)
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) Then Return
        Dim request = GetLatestVisibleUserText(messages)
        If String.IsNullOrWhiteSpace(request) Then Return

        context.LatestUserRequestTurnCount += 1
        If Not String.Equals(context.LatestUserRequest, request, StringComparison.Ordinal) Then
            context.LatestUserRequest = request
            context.LatestUserRequestRevision += 1
        End If
        context.LatestUserRequestUpdatedAtUtc = Date.UtcNow
        BuilderChatContextRegistry.Upsert(context)
    End Sub

    Private Shared Sub MarkReportBuilderWorkflowInFlight(chatId As String)
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) Then Return
        context.WorkflowResultInFlight = True
        context.WorkflowResultInFlightUserRequestRevision = context.LatestUserRequestRevision
        context.WorkflowResultInFlightStartedAtUtc = Date.UtcNow
        BuilderChatContextRegistry.Upsert(context)
    End Sub

    Private Shared Sub ClearReportBuilderWorkflowInFlight(chatId As String)
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse Not context.WorkflowResultInFlight Then Return
        context.WorkflowResultInFlight = False
        context.WorkflowResultInFlightStartedAtUtc = Nothing
        BuilderChatContextRegistry.Upsert(context)
    End Sub

    ''' <summary>The extracts of this turn's uploaded files become the query workflow's uploaded-file context.</summary>
    Private Shared Sub CaptureReportBuilderUploadedExtracts(chatId As String, extracts As List(Of ReportBuilderUploadedFileExtract))
        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) Then Return
        If context.WorkingContext Is Nothing Then context.WorkingContext = New ReportBuilderWorkingContext()
        context.WorkingContext.UploadedFileExtracts = If(extracts, New List(Of ReportBuilderUploadedFileExtract)()).Where(Function(item) item IsNot Nothing).ToList()
        BuilderChatContextRegistry.Upsert(context)
    End Sub

    Private Shared Sub ClearPendingVoiceOwnedVisibleResponse(context As BuilderChatContext)
        If context Is Nothing Then Return
        context.PendingVoiceOwnedVisibleResponseMode = ""
        context.PendingVoiceOwnedVisibleResponseRequestRevision = 0
        context.PendingVoiceOwnedVisibleResponseCreatedAtUtc = Nothing
    End Sub

    ''' <summary>Chats that the upload fallback named after a viewer's attachments (its report or dashboard files).</summary>
    Private Shared Function IsViewerGeneratedUploadChat(chatId As String) As Boolean
        Dim id = If(chatId, "").Trim()
        Return id.StartsWith("FRViewer_Chat", StringComparison.OrdinalIgnoreCase) OrElse
               id.StartsWith("VisualizeViewer_Chat", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Returns the id of a file already uploaded with the same name and bytes, or uploads it.</summary>
    Private Async Function GetOrUploadFileAsync(fileName As String, bytes As Byte()) As Task(Of String)
        Dim cacheKey = MakeCacheKey(fileName, "", bytes)
        Dim fileId As String = Nothing
        If TryGetCachedFileId(cacheKey, fileId) Then Return fileId
        fileId = Await UploadHistoryFileAsync(fileName, bytes, System.Threading.CancellationToken.None).ConfigureAwait(False)
        SetCachedFileId(cacheKey, fileId)
        Return fileId
    End Function

    ''' <summary>Character count of a message as sent to the provider: its text and any data it carries.</summary>
    Private Shared Function EstimateProviderContextTokens(message As Microsoft.Extensions.AI.ChatMessage) As Long
        If message Is Nothing Then Return 0
        Dim count As Long = 0
        For Each content In If(message.Contents, New List(Of Microsoft.Extensions.AI.AIContent)())
            Dim text = TryCast(content, Microsoft.Extensions.AI.TextContent)
            If text IsNot Nothing Then
                count += If(text.Text, "").Length
                Continue For
            End If
            Dim data = TryCast(content, Microsoft.Extensions.AI.DataContent)
            If data IsNot Nothing Then count += CLng(Math.Ceiling(data.Data.Length / 3.0R)) * 4
        Next
        Return count
    End Function

    ''' <summary>Asks the user to confirm the switch to the context they picked instead of the one waiting to open.</summary>
    Private Shared Function BuildWorkContextSwitchPrompt(snapshot As BridgitWorkContextSnapshot) As String
        Dim selected = snapshot.Contexts.FirstOrDefault(Function(item) String.Equals(item.Id, snapshot.SelectedContextId, StringComparison.Ordinal))
        Dim pending = snapshot.Contexts.FirstOrDefault(Function(item) String.Equals(item.Id, snapshot.PendingContextId, StringComparison.Ordinal))
        Return $"You picked {If(selected?.Label, "another window")} while {If(pending?.Label, "another window")} was waiting to open. Send your request again to continue there."
    End Function

    ''' <summary>Lists the open work contexts and asks which one the request is for.</summary>
    Private Shared Function BuildWorkContextSelectionPrompt(snapshot As BridgitWorkContextSnapshot) As String
        Dim text As New Text.StringBuilder("Which window should I use for this request?")
        text.AppendLine()
        For Each context In snapshot.Contexts
            text.AppendLine($"- {context.Label}{If(context.IsCurrent, " (current)", "")}")
        Next
        Return text.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' The finished-report checkpoint state a designer turn carries between passes: the contract
    ''' and revision it works on, what the checkpoint service handed back, and the hints and
    ''' verification requests still open.
    ''' </summary>
    Partial Private NotInheritable Class PreparedChatRequest
        Public Property FinishedReportContract As FinishedReportDesignerAssistantContract
        Public Property FinishedReportRevision As String = ""
        Public Property FinishedReportProposal As String = ""
        Public Property FinishedReportPolicy As Object
        Public Property FinishedReportAssistantHints As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public Property FinishedReportVerificationMessages As New List(Of FinishedReportDesignerVerificationMessage)()
        Public Property FinishedReportResultMessages As New List(Of String)()
        Public Property FinishedReportDefinition As String = ""

        ''' <summary>Shows a line of the designer's thinking as this request's progress in the Finished Reports Designer.</summary>
        Public Sub ThinkingCallback(status As String)
            FinishedReportDesignerBridgitRegistry.ReportProgressAsync(ChatId, status, FinishedReportDesignerRequestId)
        End Sub
    End Class

    Private NotInheritable Class ReportDiscoveryStageResult
        Public Property Payload As ReportBuilderDiscoveryPayload
        Public Property ResponseId As String = ""
        Public Property ResponseDate As DateTimeOffset?
    End Class

    ''' <summary>
    ''' Runs report discovery for a ReportBuilder turn that asks for it, or while an earlier
    ''' discovery in the chat is still open; Nothing otherwise.
    ''' </summary>
    Private Async Function RunReportDiscoveryStageAsync(chatId As String,
                                                        messages As IReadOnlyList(Of Microsoft.Extensions.AI.ChatMessage),
                                                        settings As BridgeitSettings,
                                                        cancellationToken As System.Threading.CancellationToken) As Task(Of ReportDiscoveryStageResult)
        If settings Is Nothing OrElse settings.ChatType <> BridgitChatType.ReportBuilder Then Return Nothing
        If Not HasReportDiscoveryRequest(messages) AndAlso Not IsReportDiscoveryActive(chatId) Then Return Nothing
        ReportBuilderStatusRegistry.TrySet(chatId, "Understanding your report request...")
        Dim payload = Await New ReportBuilderOpenAiOrchestrator(ResolveEffectiveApiKey()).DiscoverReportRequestAsync(chatId, messages, cancellationToken).ConfigureAwait(False)
        If payload Is Nothing Then Return Nothing
        Return New ReportDiscoveryStageResult With {
            .Payload = payload,
            .ResponseId = "discovery_" & Guid.NewGuid().ToString("N"),
            .ResponseDate = DateTimeOffset.UtcNow}
    End Function

    ''' <summary>A Finished Reports Designer request stays owned while the designer hosting the chat is open.</summary>
    Private Shared Function UseHostedReportDesignerUploads(chatId As String) As Boolean
        Dim host As IFinishedReportDesignerBridgitHost = Nothing
        Return FinishedReportDesignerBridgitRegistry.TryGetHost(chatId, host)
    End Function

    ''' <summary>A Visualize Designer request stays owned while the designer hosting the chat is open.</summary>
    Private Shared Function UseHostedVisualizeDesignerUploads(chatId As String) As Boolean
        Dim revision As DashboardStateRevision = Nothing
        Return VisualizeDesignerBridgitRegistry.TryGetStateRevision(chatId, revision)
    End Function

    ''' <summary>Shows a stage of the Visualize Designer's work as the request's progress.</summary>
    Private Shared Function PublishVisualizeSummary(chatId As String, requestId As String, stage As String) As Task
        Return VisualizeDesignerBridgitRegistry.ReportProgressAsync(chatId, stage, requestId)
    End Function

End Class
