' Two private async paths on this chat client. The first builds an isolated review of a rendered
' report draft from user turns, an optional voice context, the designer's serialized output and
' text evidence plus page images, then parses the schema-bound reply into a review contract. The
' second routes a conversational request among captured work contexts and returns Nothing whenever
' ordinary handling should continue. Routing depends on call order: capture a snapshot, decide
' intent, recheck that the snapshot is still current, then run the parameter workflow, clarify,
' stay or queue a switch. Option Compare Text makes string = and <> here ignore case, including
' the context id comparisons.
Option Compare Text
Imports Microsoft.Extensions.AI
Imports OpenAI.Responses
Imports System.Text.Json

Partial Public NotInheritable Class ToolsChatClient
        Inherits DelegatingChatClient

#Region "Chat contexts"

        ''' <summary>
        ''' Cap on the rendered-text excerpt: a 5000-character render sends its first 1800
        ''' characters, while a 900-character render sends all 900.
        ''' </summary>
        Private Const FinishedReportVerificationCapabilityExcerptCharacters As Integer = 1800

        ''' <summary>
        ''' Assembles one review conversation from history and the draft, sends it through the
        ''' designer chain when available, and returns a contract whose issue and missing-evidence
        ''' lists are never Nothing.
        ''' </summary>
        Private Async Function ReviewFinishedReportRenderAsync(chatClient As IChatClient, history As IEnumerable(Of ChatMessage), designerAssistant As FinishedReportDesignerAssistantContract, draft As FinishedReportDesignerApplyResult, cancellationToken As System.Threading.CancellationToken) As Task(Of FinishedReportDesignerReviewContract)
            ' Only user turns from history are kept, so earlier assistant and system messages
            ' never reach the reviewer.
            Dim reviewMessages = history.Where(Function(message) message.Role = ChatRole.User).ToList()

            ' The last snapshot-keyed message becomes a system voice context at index 0, ahead of
            ' every user turn.
            Dim voiceSnapshot = history.LastOrDefault(
                Function(message) IsFinishedReportContextMessage(message, FinishedReportSnapshotKey))
            If voiceSnapshot IsNot Nothing Then
                reviewMessages.Insert(0, New ChatMessage(ChatRole.System, FinishedReportDesignerContextService.BuildVoiceContext(voiceSnapshot.Text)))
            End If

            ' The designer output is replayed as an assistant turn so the reviewer judges it
            ' alongside the rendered result.
            reviewMessages.Add(New ChatMessage(ChatRole.Assistant, JsonSerializer.Serialize(designerAssistant, FinishedReportDesignerBridgitRegistry.JsonOptions)))

            Dim reviewInstructions = ReportBuilderPromptCatalog.FinishedReportDesignerRenderReviewAgent()
            ' Runtime issues are wrapped in an anonymous object so the JSON carries a named
            ' property rather than a bare array.
            reviewMessages.Add(New ChatMessage(ChatRole.System, reviewInstructions & vbCrLf &
                                                                 $"There are {draft.PageCount} pages; images show the first, middle, and last distinct pages." & vbCrLf &
                                                                 JsonSerializer.Serialize(New With {draft.RuntimeCompatibilityIssues}, FinishedReportDesignerBridgitRegistry.JsonOptions)))
            ' Math.Min keeps Substring in range when the text is shorter than the cap; an empty
            ' render yields an empty excerpt and a count of 0.
            Dim reviewParts As New List(Of AIContent) From {
            New TextContent("Candidate rendered text excerpt (presentation sample, not full-record evidence)" & vbCrLf &
                            draft.RenderedText.Substring(0, Math.Min(FinishedReportVerificationCapabilityExcerptCharacters, draft.RenderedText.Length)) & vbCrLf &
                            "Full rendered character count: " & draft.RenderedText.Length & vbCrLf &
                            "Preview coverage: " & JsonSerializer.Serialize(draft.PreviewCoverage))
        }
            reviewParts.Add(New TextContent("Installed host verification coverage (capabilities and limitations, not evidence that this candidate passed):" & vbCrLf &
                                             JsonSerializer.Serialize(FinishedReportDesignerValidator.DescribeVerificationCoverage())))
            reviewParts.Add(New TextContent("Independent aggregate checks against assigned query rows (unverified entries require review; do not claim every calculation was verified):" & vbCrLf &
                                             JsonSerializer.Serialize(draft.ArithmeticEvidence)))
            reviewParts.Add(New TextContent("Report script test evidence (compilation and event observations do not establish every branch or future dataset):" & vbCrLf &
                                             JsonSerializer.Serialize(draft.ScriptEvidence)))
            reviewParts.Add(New TextContent("Actual requested-format export inspection:" & vbCrLf &
                                             JsonSerializer.Serialize(draft.ExportEvidence) & vbCrLf &
                                             "Judge diagnostics against designBrief.exportTargets and presentation. Repair unintended spreadsheet fragments or pagination issues; preserve deliberate spanning headings, PDF whitespace and explicit user vision. State unverified coverage honestly."))
            reviewParts.Add(New TextContent("Candidate native layout geometry (measurements only; no query row values):" & vbCrLf &
                                             draft.LayoutGeometry))

            ' Every rendered page is attached as PNG data after all text parts, all inside one
            ' user message.
            For Each renderedPage In draft.RenderedPages
                reviewParts.Add(New DataContent(renderedPage, "image/png"))
            Next
            reviewMessages.Add(New ChatMessage(ChatRole.[User], reviewParts))

            ' The additional property marks the call as an isolated review, the schema forces JSON
            ' matching the contract, and the raw factory disables stored output and caps tokens
            ' from settings.
            Dim reviewOptions As New ChatOptions() With {
            .AdditionalProperties = New AdditionalPropertiesDictionary() From {
                {"designerIsolatedReview", True}
            },
            .ResponseFormat = ChatResponseFormat.ForJsonSchema(GetType(FinishedReportDesignerReviewContract), Nothing, "finished_report_render_review"),
            .RawRepresentationFactory = Function(unused) New CreateResponseOptions() With {.StoredOutputEnabled = False, .MaxOutputTokenCount = GlobalVars.VDMSettings.Bridgit_max_tokens}}

            ' With a designer chain the activity text is shown and ReviewAsync also receives the
            ' instructions; any other client gets a plain GetResponseAsync.
            Dim designerChain = TryCast(chatClient, DesignerChainedChatClient)

            designerChain?.SetActivityDescription(
            $"Reviewing the {draft.PageCount}-page draft for layout, calculations, and your requirements" &
            If(String.IsNullOrWhiteSpace(designerAssistant.stage), "", ": " & designerAssistant.stage), True)

            Dim response As ChatResponse
            If designerChain Is Nothing Then
                response = Await chatClient.GetResponseAsync(reviewMessages, reviewOptions, cancellationToken).ConfigureAwait(False)
            Else
                response = Await designerChain.ReviewAsync(reviewMessages, reviewOptions, reviewInstructions, cancellationToken).ConfigureAwait(False)
            End If

            ' A length-truncated reply would be incomplete JSON, so it fails here before parsing
            ' is attempted.
            If response.FinishReason = ChatFinishReason.Length Then
                Throw New InvalidOperationException("Rendered report review reached its output limit.")
            End If

            ' Deserialize yields Nothing for a JSON null; missing lists are then replaced with
            ' empty ones so the log and the returned contract never carry Nothing there.
            Dim contract = JsonSerializer.Deserialize(Of FinishedReportDesignerReviewContract)(response.Text, FinishedReportDesignerBridgitRegistry.JsonOptions)
            If contract Is Nothing Then
                Throw New InvalidOperationException("The model returned no rendered report review.")
            End If
            If contract.issues Is Nothing Then
                contract.issues = New List(Of String)()
            End If
            If contract.missingEvidence Is Nothing Then
                contract.missingEvidence = New List(Of String)()
            End If

            BridgitChatLogger.LogEvent(ResolveChatId(history), "finished_report_designer.render_review",
                                   New With {contract.approved, contract.issues, contract.observations, contract.missingEvidence, draft.PageCount, .response = BridgitChatLogger.DescribeResponse(response)}, "", BridgitChatType.FRDesigner.ToString())

            Return contract
        End Function

#Region "Bridgit conversational work context routing"

        ''' <summary>
        ''' Returns Nothing to let the request continue normally, or a WorkContextResponse once
        ''' routing has answered, switched context or failed.
        ''' </summary>
        Private Async Function RouteWorkContextAsync(messages As IEnumerable(Of ChatMessage), cancellationToken As System.Threading.CancellationToken) As Task(Of ChatResponse)
            Dim decision As BridgitWorkContextDecision = Nothing
            ' A Nothing message sequence is treated as empty, which then ends in Nothing because
            ' no user message exists.
            Dim history = If(messages, Enumerable.Empty(Of ChatMessage)()).ToList()
            Dim chatId = ResolveChatId(history)
            Dim host As IBridgitWorkContextHost = Nothing
            ' Chats without a registered host are never routed.
            If Not BridgitWorkContextRegistry.TryGet(chatId, host) Then
                Return Nothing
            End If

            Dim lastUserMessage = history.LastOrDefault(Function(message) message IsNot Nothing AndAlso message.Role = ChatRole.User)
            If lastUserMessage Is Nothing OrElse String.IsNullOrWhiteSpace(lastUserMessage.Text) Then
                Return Nothing
            End If
            ' When the registry reports a bypass for this text, routing is skipped entirely.
            If BridgitWorkContextRegistry.ConsumeBypass(chatId, lastUserMessage.Text) Then
                Return Nothing
            End If

            Dim requestText = lastUserMessage.Text
            ' Text carrying the internal marker is routed only if a voice workflow request can be
            ' extracted; that extract replaces the routed text, while the original text still goes
            ' into each response.
            If ContainsReportBuilderInternalMarker(requestText) Then
                Dim voiceRequest As String = Nothing
                If Not TryExtractReportBuilderVoiceWorkflowRequest(requestText, voiceRequest) Then
                    Return Nothing
                End If
                requestText = voiceRequest
            End If

            Dim settings = ResolveScopedSettings(chatId)
            ' Report builder slash commands are left to their own handling.
            If settings?.ChatType = BridgitChatType.ReportBuilder AndAlso ReportBuilderSlashCommandParser.TryParse(requestText).IsSlashCommand Then
                Return Nothing
            End If

            BridgitChatLogger.LogEvent(chatId, "work_context.request_started",
                                   New With {.chatType = If(settings IsNot Nothing, settings.ChatType.ToString(), "Bridgit"), cancellationToken.CanBeCanceled}, "", "")

            Dim snapshot As BridgitWorkContextSnapshot
            ' Cancellation during capture is logged with its stage and rethrown rather than
            ' answered.
            Try
                snapshot = Await host.CaptureAsync(chatId, cancellationToken).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                BridgitChatLogger.LogEvent(chatId, "work_context.cancelled", New With {.stage = "capture"}, "", "")
                Throw
            End Try

            BridgitChatLogger.LogEvent(chatId, "work_context.contexts_captured", New With {.count = If(snapshot Is Nothing, 0, snapshot.Contexts.Count)}, "", "")
            ' Without a usable snapshot there is no request id, so a fresh one is generated for
            ' the reply.
            If snapshot Is Nothing OrElse snapshot.Contexts.Count = 0 Then
                Return WorkContextResponse("I could not read the current VDM work contexts. No work was started; please retry or select a context manually.", Guid.NewGuid().ToString("N"), chatId, lastUserMessage.Text)
            End If

            Dim model = BridgitModelResolver.ResolveModel(settings)
            ' Prior user requests give the intent model conversational context; cancellation is
            ' rethrown, while any other failure becomes a reply saying nothing was started.
            Dim intent = New BridgitWorkContextIntent(New OpenAiReportBuilderAgentClient(ResolveEffectiveApiKey()))
            Try
                decision = Await intent.DecideAsync(chatId, model, requestText, snapshot, cancellationToken, BuildRoutingPriorUserRequests(history)).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                BridgitChatLogger.LogEvent(chatId, "work_context.cancelled", New With {.stage = "intent"}, "", "")
                Throw
            Catch ex As Exception
                BridgitChatLogger.LogEvent(chatId, "work_context.intent_unavailable", New With {.errorType = ex.GetType().Name}, "", "")
                Return WorkContextResponse("I could not select a VDM work context. No work was started; please retry or select the intended context manually.", snapshot.RequestId, chatId, lastUserMessage.Text)
            End Try

            ' After the awaits, a snapshot that is no longer current is reported as cancellation,
            ' so no decision is applied to a changed state.
            cancellationToken.ThrowIfCancellationRequested()
            If Not snapshot.IsCurrent.Invoke() Then
                Throw New OperationCanceledException("The work context changed.", cancellationToken)
            End If

            ' A view-parameter decision takes precedence over context selection; a host lacking
            ' the parameter interface gets a refusal reply.
            If Not String.IsNullOrWhiteSpace(decision.ViewParameterContextId) Then
                Dim parameterHost = TryCast(host, IBridgitViewParameterWorkflowHost)
                If parameterHost Is Nothing Then
                    Return WorkContextResponse("View parameter tools are unavailable in this conversation. No parameter changes were started.", snapshot.RequestId, chatId, lastUserMessage.Text)
                End If
                Dim parameterReply = Await parameterHost.RunViewParameterWorkflowAsync(snapshot, decision.ViewParameterContextId, requestText, model, ResolveEffectiveApiKey(), BuildRoutingPriorUserRequests(history), cancellationToken).ConfigureAwait(False)
                Return WorkContextResponse(parameterReply, snapshot.RequestId, chatId, lastUserMessage.Text)
            End If

            ' When no context matches the decision, its clarification is returned if present,
            ' otherwise Nothing.
            Dim target = snapshot.Contexts.FirstOrDefault(Function(context) context.Id = decision?.SelectedContextId)
            If target Is Nothing Then
                If String.IsNullOrWhiteSpace(decision.Clarification) Then
                    Return Nothing
                End If
                Return WorkContextResponse(decision.Clarification, snapshot.RequestId, chatId, lastUserMessage.Text)
            End If

            ' Choosing the already-current context cancels a pending switch elsewhere: with
            ' pending "B" and current target "A", CancelPending runs; with pending "A" it does
            ' not, and the request continues here.
            If target.IsCurrent Then
                If Not String.IsNullOrWhiteSpace(snapshot.PendingContextId) AndAlso snapshot.PendingContextId <> target.Id Then
                    host.CancelPending()
                End If
                Return Nothing
            End If

            ' The requested view file name is stored on the snapshot before the forwarded request
            ' is built and queued.
            snapshot.RequestedViewFileName = decision.ViewFileName
            Dim forwardedRequest = BuildWorkContextForwardedRequest(snapshot, target.Id, requestText, lastUserMessage.Text)
            ' If queueing fails the user is told nothing was forwarded; otherwise the registry's
            ' selection receipt is the reply.
            If Not Await host.QueueSelectionAsync(snapshot, target.Id, forwardedRequest, cancellationToken).ConfigureAwait(False) Then
                Return WorkContextResponse("Bridgit could not switch to that context. Your request was not forwarded.", snapshot.RequestId, chatId, lastUserMessage.Text)
            End If

            Return WorkContextResponse(BridgitWorkContextRegistry.SelectionReceipt(snapshot, target), snapshot.RequestId, chatId, lastUserMessage.Text)
        End Function

#End Region

#End Region

    End Class
