' Applies an assistant-produced Visualize Designer contract to the dashboard through
' VisualizeDesignerBridgitRegistry, and puts most edits behind a review of rendered images by a
' second model. A native-dialog request is checked for shape and then sent straight to ApplyAsync
' without review. Any other contract goes through PrepareAsync, then the render review, then
' CommitAsync, and once preparation succeeds the candidate is discarded on every exit path. The
' review prompt combines the agent prompt, saved guidance, filtered conversation messages, the
' serialized contract and the rendered evidence, and asks for JSON matching a schema.
' GetSerializedResponseAsync can first route work context, and otherwise runs the core request
' while holding a per-chat queue lease.
Option Compare Text

Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient

    ''' <summary>
    ''' Failures come back as a VisualizeDesignerApplyResult carrying an ErrorMessage rather than as
    ''' exceptions. Cancellation is the exception: it is rethrown.
    ''' </summary>
    Private Async Function ApplyVisualizeDesignerContractAsync(chatId As String,
                                                               contract As VisualizeDesignerAssistantContract,
                                                               reviewClient As IChatClient,
                                                               reviewMessages As IEnumerable(Of ChatMessage),
                                                               cancellationToken As CancellationToken,
                                                               invocationSource As String) As Task(Of VisualizeDesignerApplyResult)

        ' The same request check runs again after each awaited registry or review call, so it is
        ' repeated every time control comes back from an await.
        VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(chatId, invocationSource, cancellationToken)

        If String.Equals(contract.interactionMode, "native_dialog", StringComparison.Ordinal) Then
            ' Under Option Compare Text these <> comparisons ignore case. A native dialog is
            ' accepted only as exactly one execute_native_command that has no newItemName,
            ' nativeCommandValue or nativeCheckState, and whose command name does not start with
            ' "Insert". Two operations, or a command named "InsertChart", are rejected here.
            If contract.responseKind <> "apply" OrElse contract.operations.Count <> 1 _
                OrElse contract.operations(0).operation <> "execute_native_command" _
                OrElse contract.operations(0).nativeCommandName.StartsWith("Insert", StringComparison.OrdinalIgnoreCase) _
                OrElse Not String.IsNullOrEmpty(contract.operations(0).newItemName) _
                OrElse Not String.IsNullOrEmpty(contract.operations(0).nativeCommandValue) _
                OrElse Not String.IsNullOrEmpty(contract.operations(0).nativeCheckState) Then
                Return New VisualizeDesignerApplyResult() With {
                    .ErrorMessage = "A requested native dialog must be represented by one execute_native_command, without other dashboard edits."
                }
            End If

            ' This path has no render review, so the registry result is returned as it is, apart
            ' from its status text.
            Dim nativeCommandResult = Await VisualizeDesignerBridgitRegistry.ApplyAsync(chatId, contract,
                cancellationToken, invocationSource).ConfigureAwait(False)
            VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(chatId, invocationSource, cancellationToken)
            If nativeCommandResult.Success Then
                ' On success this replaces any status text from the registry, because dialog
                ' choices are made by the user after the command runs.
                nativeCommandResult.StatusMarkdown =
                    "Invoked the requested native Designer command. Dialog choices follow your interaction; they were not independently reviewed by Bridgit."
            End If
            Return nativeCommandResult
        End If

        ' If preparation fails, the method returns before the Try block, so Discard is not called
        ' for that candidate.
        Dim preparedResult = Await VisualizeDesignerBridgitRegistry.PrepareAsync(chatId, contract,
            cancellationToken, invocationSource).ConfigureAwait(False)
        If Not preparedResult.Success Then
            Return preparedResult
        End If

        ' This flag marks whether CommitAsync was reached. It decides whether an exception is
        ' reported as a review failure or as a commit whose outcome is unknown.
        Dim commandStarted = False

        Try
            VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(chatId, invocationSource, cancellationToken)
            ' Without a review client or at least one rendered image, the candidate is refused
            ' rather than committed unreviewed.
            If reviewClient Is Nothing OrElse preparedResult.RenderedImages.Count = 0 Then
                Return New VisualizeDesignerApplyResult() With {
                    .ErrorMessage = "The candidate has no rendered evidence or review model. The dashboard was kept unchanged."
                }
            End If

            Dim reviewResult = Await ReviewVisualizeDesignerCandidateAsync(chatId, reviewClient, reviewMessages,
                contract, preparedResult, cancellationToken).ConfigureAwait(False)
            VisualizeDesignerBridgitRegistry.EnsureCurrentRequest(chatId, invocationSource, cancellationToken)
            ' Approval needs both conditions: approved=true with one listed issue is still
            ' rejected. The review method guarantees that issues is non-null.
            If Not reviewResult.approved OrElse reviewResult.issues.Count > 0 Then
                Return New VisualizeDesignerApplyResult() With {
                    .ErrorMessage = "Rendered dashboard review: " & String.Join(vbCrLf, reviewResult.issues) & vbCrLf & reviewResult.observations
                }
            End If

            ' The flag is set before the await, so an exception thrown from inside CommitAsync is
            ' treated as an unknown commit outcome.
            commandStarted = True
            Dim applyResult = Await VisualizeDesignerBridgitRegistry.CommitAsync(chatId, preparedResult.CandidateId,
                cancellationToken, invocationSource).ConfigureAwait(False)
            ' The reviewer's observations are appended after a blank line, and only when the
            ' commit succeeded.
            If applyResult.Success AndAlso Not String.IsNullOrWhiteSpace(reviewResult.observations) Then
                applyResult.StatusMarkdown &= vbCrLf & vbCrLf & reviewResult.observations.Trim()
            End If
            Return applyResult
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "visualize_designer.review_or_commit_exception",
                New With {.stage = If(commandStarted, "commit", "review"),
                          .candidateId = preparedResult.CandidateId,
                          .exception = ex.ToString()}, "", "")
            Return New VisualizeDesignerApplyResult() With {
                .CommitOutcomeUnknown = commandStarted,
                .ErrorMessage = If(commandStarted,
                    "Bridgit could not confirm the final dashboard state. Check the Designer before retrying; no automatic repair has been submitted.",
                    "The rendered dashboard could not complete review: " & ex.Message)
            }
        Finally
            ' This runs after a successful commit as well as after a rejection or an exception.
            VisualizeDesignerBridgitRegistry.Discard(chatId, preparedResult.CandidateId)
        End Try
    End Function

    ''' <summary>
    ''' Builds a multimodal prompt and returns the parsed review. Truncated or empty output raises
    ''' InvalidOperationException, which the caller turns into a review error.
    ''' </summary>
    Private Async Function ReviewVisualizeDesignerCandidateAsync(chatId As String,
                                                                 reviewClient As IChatClient,
                                                                 reviewMessages As IEnumerable(Of ChatMessage),
                                                                 contract As VisualizeDesignerAssistantContract,
                                                                 preparedResult As VisualizeDesignerApplyResult,
                                                                 cancellationToken As CancellationToken) As Task(Of VisualizeDesignerRenderReviewContract)

        ' The agent prompt must stay first, because its text is passed to ReviewAsync as
        ' promptMessages(0).Text.
        Dim promptMessages As New List(Of ChatMessage) From {
            New ChatMessage(ChatRole.System, ReportBuilderPromptCatalog.VisualizeDesignerRenderReviewAgent())}
        Dim scopedSettings = ResolveScopedSettings(chatId)
        ' Saved guidance is added when either prompt is non-blank, and both are joined under one
        ' heading.
        If Not String.IsNullOrWhiteSpace(scopedSettings.SystemPrompt) OrElse
           Not String.IsNullOrWhiteSpace(scopedSettings.Prompt) Then
            promptMessages.Add(New ChatMessage(ChatRole.System,
                "# Saved Visualize Designer Guidance" & vbCrLf &
                scopedSettings.SystemPrompt & vbCrLf &
                scopedSettings.Prompt))
        End If

        ' A null sequence counts as empty. User and assistant messages are kept, while system
        ' messages are kept only when they begin with the live-context heading. Other roles, such
        ' as tool messages, are dropped.
        For Each message In If(reviewMessages, Enumerable.Empty(Of ChatMessage)())
            If message IsNot Nothing AndAlso
               (message.Role = ChatRole.User OrElse message.Role = ChatRole.Assistant) Then
                promptMessages.Add(message)
            End If

            If message IsNot Nothing AndAlso message.Role = ChatRole.System Then
                If If(message.Text, "").StartsWith("# Live Visualize Designer Context", StringComparison.Ordinal) Then
                    promptMessages.Add(message)
                End If
            End If
        Next

        ' The proposed contract is given to the reviewer as an assistant turn, serialized with the
        ' shared Designer JSON options.
        promptMessages.Add(New ChatMessage(ChatRole.Assistant,
                                           JsonSerializer.Serialize(contract, VisualizeDesignerJson.Options)))

        ' One user message carries the text evidence first and then each rendered image as PNG
        ' data.
        Dim evidenceContent As New List(Of AIContent) From {New TextContent(preparedResult.RenderedEvidence)}
        For Each rendered In preparedResult.RenderedImages
            evidenceContent.Add(New DataContent(rendered, "image/png"))
        Next
        promptMessages.Add(New ChatMessage(ChatRole.User, evidenceContent))

        Dim options As New ChatOptions() With {
            .ResponseFormat = ChatResponseFormat.ForJsonSchema(
                GetType(VisualizeDesignerRenderReviewContract),
                Nothing,
                "visualize_render_review")}
        ' For the OpenAI Responses API, output storage is turned off and the token limit comes
        ' from the global VDM settings.
        options.RawRepresentationFactory = Function(unused)
                                               Return New OpenAI.Responses.CreateResponseOptions() With {
                                                   .StoredOutputEnabled = False,
                                                   .MaxOutputTokenCount = GlobalVars.VDMSettings.Bridgit_max_tokens
                                               }
                                           End Function
        ' A DesignerChainedChatClient reviews through ReviewAsync and also receives the agent
        ' prompt text. Any other client uses a plain GetResponseAsync.
        Dim designerReviewClient = TryCast(reviewClient, DesignerChainedChatClient)
        Dim reviewResponse = If(designerReviewClient Is Nothing,
            Await reviewClient.GetResponseAsync(promptMessages, options, cancellationToken).ConfigureAwait(False),
            Await designerReviewClient.ReviewAsync(promptMessages, options, promptMessages(0).Text,
                cancellationToken).ConfigureAwait(False))
        Dim reviewOutputLength = ChatFinishReason.Length
        ' A Length finish reason means the JSON may have been cut off, so it is treated as a
        ' failure instead of being parsed.
        If reviewResponse.FinishReason.HasValue AndAlso reviewResponse.FinishReason.Value = reviewOutputLength Then
            Throw New InvalidOperationException("The dashboard rendered review reached its output limit.")
        End If

        ' Invalid JSON makes the deserializer throw. A literal null produces Nothing, which is
        ' handled next.
        Dim reviewContract = JsonSerializer.Deserialize(Of VisualizeDesignerRenderReviewContract)(
            reviewResponse.Text, VisualizeDesignerJson.Options)
        If reviewContract Is Nothing Then
            Throw New InvalidOperationException("The model returned no rendered dashboard review.")
        End If

        ' Issues is normalized to an empty list so that callers can read Count without a null
        ' check.
        If reviewContract.issues Is Nothing Then reviewContract.issues = New List(Of String)()
        BridgitChatLogger.LogEvent(chatId, "visualize_designer.render_review",
            New With {.approved = reviewContract.approved,
                      .issues = reviewContract.issues,
                      .observations = reviewContract.observations,
                      .renderedImageCount = preparedResult.RenderedImages.Count}, "", BridgitChatType.VizDesigner.ToString())
        Return reviewContract
    End Function

    ''' <summary>
    ''' Serves a chat request either through work-context routing or through the core path under a
    ''' per-chat lease.
    ''' </summary>
    Private Async Function GetSerializedResponseAsync(messages As IEnumerable(Of ChatMessage),
                                                      options As ChatOptions,
                                                      cancellationToken As CancellationToken,
                                                      isInternalRequest As Boolean,
                                                      skipWorkContextRouting As Boolean) As Task(Of ChatResponse)

        ' The messages are copied to a list once, so routing, chat-id resolution and the core call
        ' all see the same snapshot.
        Dim requestMessages = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
        If Not skipWorkContextRouting Then
            ' A non-null routed response is returned directly, and no queue lease is taken.
            Dim routedResponse = Await RouteWorkContextAsync(requestMessages, cancellationToken).ConfigureAwait(False)
            If routedResponse IsNot Nothing Then
                Return routedResponse
            End If
        End If

        Dim chatId = ResolveChatId(requestMessages)
        Dim scopedSettings = ResolveScopedSettings(chatId)
        ' The chat type falls back to Bridgit when no scoped settings resolve. The lease is held
        ' until the core response completes and is released by Using, even on exceptions.
        Using requestLease = Await DesignerVoiceWorkflowQueue.EnterChatRequestAsync(chatId,
                If(scopedSettings Is Nothing, BridgitChatType.Bridgit, scopedSettings.ChatType),
                cancellationToken).ConfigureAwait(False)
            Return Await GetSerializedResponseCoreAsync(requestMessages, options, cancellationToken,
                isInternalRequest).ConfigureAwait(False)
        End Using
    End Function
End Class
