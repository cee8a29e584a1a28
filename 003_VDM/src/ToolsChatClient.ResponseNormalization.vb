Option Compare Text

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

Partial Public NotInheritable Class ToolsChatClient
    Inherits DelegatingChatClient
    'This is pretty much a decorator that wraps the inner chat client with additional functionality.

    Private Async Function NormalizeVisualizeDesignerResponseAsync(
            chatId As String,
            response As ChatResponse,
            repairClient As IChatClient,
            effectiveMessages As IEnumerable(Of ChatMessage),
            options As ChatOptions,
            cancellationToken As Threading.CancellationToken,
            Optional repairAttempt As Integer = 0,
            Optional previousRepairScore As Integer = Integer.MaxValue,
            Optional plannedRevision As String = "",
            Optional capabilitySelection As VisualizeDesignerCapabilitySelection = Nothing,
            Optional contextExpansionCount As Integer = 0,
            Optional contextExpansionExhausted As Boolean = False,
            Optional requestId As String = "") As Task(Of ChatResponse)

        ' A blank chat id or a missing response passes straight through, with no logging or
        ' progress, because every event and progress update below is keyed by the chat id.
        If String.IsNullOrWhiteSpace(chatId) OrElse response Is Nothing Then Return response

        ' The callback lets the parser report that it had to repair the raw text before it could
        ' read a contract; each such note is logged against this chat.
        Dim result = VisualizeDesignerAssistantContract.Parse(
            response.Text,
            Sub(message) BridgitChatLogger.LogEvent(chatId, "visualize.contract.repair_normalized", message, "", "VisualizeDesigner"))

        ' An unparseable reply is still returned unchanged; the user only sees a blocked progress
        ' state and the failure is logged.
        If result Is Nothing Then
            Dim progressMessage = "The Visualize Designer response format was invalid."
            BridgitChatLogger.LogEvent(chatId, "visualize.contract.invalid", progressMessage, "", "VisualizeDesigner")
            VisualizeDesignerProgressUpdate.Publish(chatId, progressMessage, "blocked", requestId)
            Return response
        End If

        Dim contract = result.Contract
        ' Diagnostics, the no-action decision and validation all judge against the latest genuine
        ' user text, not against the marker messages the host injects during expansion and repair.
        Dim canonicalUserRequest = GetCanonicalVisualizeDesignerUserRequest(effectiveMessages)
        BridgitChatLogger.LogEvent(
            chatId,
            "visualize.contract.parsed",
            VisualizeDesignerAssistantContract.BuildDiagnostic(contract, canonicalUserRequest, plannedRevision, capabilitySelection),
            "",
            "VisualizeDesigner")

        ' Captured by the success lambda below. It is raised only there, so every failure path
        ' further down still passes 0 to the progress and auto-stop calls.
        Dim progressPercent = 0
        ' Shared success path: copies the contract's progress into the captured variable, logs,
        ' records capability telemetry and returns the response with the contract's action
        ' metadata applied. The improvement message is published only when shouldPublish is True,
        ' which happens on the no-action route; after a validator success the caller passes False.
        Dim executeAchievedResult = Function(shouldPublish As Boolean) As ChatResponse
                                        progressPercent = contract.progressPercent
                                        BridgitChatLogger.LogEvent(chatId, "visualize.contract.validated", "Validated designer action: " & contract.action, "", "VisualizeDesigner")
                                        VisualizeDesignerCapabilityTelemetry.TryRecordSuccess(chatId, capabilitySelection)
                                        BridgitChatLogger.LogEvent(chatId, "visualize.retry.loop_succeeded", "Designer request reached a successful validator outcome.", "", "VisualizeDesigner")
                                        If shouldPublish Then VisualizeDesignerProgressUpdate.Publish(chatId, VisualizeDesignerCorrectionService.FormatImprovementMessage(contract, repairAttempt), "active", requestId, progressPercent)
                                        Return VisualizeDesignerResponseVerifier.ApplyActionMetadata(response, contract)
                                    End Function

        ' Stand-down keeps the model's reply as it is and only marks progress as blocked with a
        ' request for more guidance.
        Dim standDownResult = Function() As ChatResponse
                                  BridgitChatLogger.LogEvent(chatId, "visualize.contract.stand_down", "Designer request stood down safely.", "", "VisualizeDesigner")
                                  VisualizeDesignerProgressUpdate.Publish(chatId, "I need a little more guidance to make Bridgit safer.", "blocked", requestId)
                                  Return response
                              End Function

        ' A no-action contract counts as success when the canonical request says the result is
        ' already achieved; otherwise the flow stands down.
        If TypeOf contract Is VisualizeDesignerNoActionContract Then
            If VisualizeDesignerAssistantContract.ShouldExecuteAchievedResult(canonicalUserRequest) Then
                Return executeAchievedResult(True)
            End If

            Return standDownResult()
        End If

        ' For a clarification the reply text itself is published as the blocked progress message,
        ' so the question reaches the user while the flow waits for an answer.
        If TypeOf contract Is VisualizeDesignerClarificationContract Then
            VisualizeDesignerProgressUpdate.Publish(chatId, response.Text, "blocked", requestId)
            Return response
        End If

        ' The model asked for more context. The selection is widened, then three guards run in
        ' order (expansion limit, unchanged selection, missing context message), and each one
        ' stops with an internal auto-agent stop. Only after all three pass is the repair client
        ' called again.
        If TypeOf contract Is VisualizeDesignerCapabilityRequestContract Then
            Dim capabilityRequest = DirectCast(contract, VisualizeDesignerCapabilityRequestContract)
            Dim nextSelection = ExpandVisualizeDesignerCapabilitySelection(capabilitySelection, capabilityRequest)
            BridgitChatLogger.LogEvent(
                chatId,
                "visualize.context.expand_requested",
                $"Designer requested broader context - request: '{Left(canonicalUserRequest, 220)}' - selection: {VisualizeDesignerAssistantContract.BuildDiagnostic(Nothing, canonicalUserRequest, plannedRevision, nextSelection)} - reason: {Left(capabilityRequest.reason, 220)}",
                "",
                "VisualizeDesigner")

            ' Checked before the equivalence test, so reaching the limit blocks even a selection
            ' that would change. Each recursive round adds one to contextExpansionCount, so a
            ' single original reply causes at most as many extra model calls as the limit.
            If contextExpansionCount >= VisualizeDesignerContextExpansionLimit Then
                VisualizeDesignerProgressUpdate.Publish(chatId, "I can see the design changes are possible, but I do not have the right open control context yet. I stopped safely instead of guessing.", "blocked", requestId)
                BridgitChatLogger.LogEvent(chatId, "visualize.context.expand_blocked_limit", capabilityRequest.reason, "", "VisualizeDesigner")
                Return VisualizeDesignerResponseVerifier.WithInternalAutoAgentStop(response, "Context broadening limit reached.")
            End If

            ' When merging the request added no ids and no flags, a new call would send the same
            ' context again, so the loop stops here instead.
            If AreVisualizeDesignerSelectionsEquivalent(capabilitySelection, nextSelection) Then
                VisualizeDesignerProgressUpdate.Publish(chatId, "I can see the missing detail is available, but I could not expand the context request safely.", "blocked", requestId)
                BridgitChatLogger.LogEvent(chatId, "visualize.context.expand_blocked_no_change", capabilityRequest.reason, "", "VisualizeDesigner")
                Return VisualizeDesignerResponseVerifier.WithInternalAutoAgentStop(response, "Context broadening selection did not change.")
            End If

            ' The message list is rebuilt for the widened selection. If no context message comes
            ' out of that, the request cannot be honoured and sending it would only repeat the
            ' previous prompt.
            Dim scopedMessages = VisualizeDesignerContextAssembler.ApplySelection(effectiveMessages, chatId, nextSelection, canonicalUserRequest)
            If VisualizeDesignerPromptEnvelope.FindContextMessage(scopedMessages) Is Nothing Then
                VisualizeDesignerProgressUpdate.Publish(chatId, "I can see the missing detail is available, but I could not open the needed context safely.", "blocked", requestId)
                BridgitChatLogger.LogEvent(chatId, "visualize.context.expand_blocked_no_context", capabilityRequest.reason, "", "VisualizeDesigner")
                Return VisualizeDesignerResponseVerifier.WithInternalAutoAgentStop(response, "Context broadening did not produce requested context.")
            End If

            VisualizeDesignerProgressUpdate.Publish(
                chatId,
                "I need a little more of the dashboard context to choose the right change.",
                "active",
                requestId)
            ' The follow-up goes to the repair client with the rescoped messages and the same
            ' options.
            Dim expandedResponse = Await repairClient.GetResponseAsync(scopedMessages, options, cancellationToken).ConfigureAwait(True)
            ' The recursion keeps repairAttempt, previousRepairScore, plannedRevision and the
            ' exhausted flag. It passes the scoped messages and the new selection so the next
            ' round builds on the widened context, and adds one to the expansion count.
            Return Await NormalizeVisualizeDesignerResponseAsync(chatId, expandedResponse, repairClient, scopedMessages, options, cancellationToken, repairAttempt, previousRepairScore, plannedRevision, nextSelection, contextExpansionCount + 1, contextExpansionExhausted, requestId).ConfigureAwait(True)
        End If

        Dim selectedCapabilities As VisualizeDesignerCapabilitySelection = Nothing
        Dim contextBlocks As List(Of VisualizeDesignerContextBlock) = Nothing
        ' Fills the stored capability selection and context blocks for this chat. Only the
        ' selection and the found flag are used below.
        Dim hasContextSnapshot = VisualizeDesignerContextStore.TryGet(chatId, selectedCapabilities, contextBlocks)
        ' The fourth argument is True while expansion is not marked exhausted. Once exhausted, it
        ' is True only when a stored snapshot holds the complete catalog selection. Example:
        ' exhausted with a snapshot holding a partial selection gives False.
        Dim validationContext = VisualizeDesignerValidationContext.Create(chatId, canonicalUserRequest, plannedRevision, Not contextExpansionExhausted OrElse (hasContextSnapshot AndAlso IsCompleteVisualizeDesignerSelection(selectedCapabilities)), contextExpansionCount, hasContextSnapshot)
        Dim validation = Await VisualizeDesignerContractValidator.ValidateAsync(contract, validationContext, cancellationToken).ConfigureAwait(True)
        ' A validator success goes through the shared success path without publishing the
        ' improvement message.
        If validation.IsSuccess Then
            Return executeAchievedResult(False)
        End If

        ' The issue count comes from the sentence count of the failure reason, with a minimum of
        ' 1, so even an empty reason scores as one gap.
        Dim validationIssueCount = CountVisualizeDesignerValidationIssues(validation.Reason)
        ' The score weighs the issue count together with the contract's legacy draft text and the
        ' reply text against the canonical request. It is compared with previousRepairScore, which
        ' starts at Integer.MaxValue, so the first attempt has nothing to compare against.
        Dim repairScore = VisualizeDesignerCorrectionService.ScoreCorrection(validationIssueCount, $"{contract.legacyDraftText} {response.Text}", canonicalUserRequest)
        Dim reviewReport = VisualizeDesignerCorrectionService.BuildRepairReviewReport(repairAttempt, repairScore, previousRepairScore, validation.Reason)
        BridgitChatLogger.LogEvent(
            chatId,
            "visualize.validation.rejected",
            $"{validationIssueCount} validation gap(s): {validation.Reason}",
            "",
            "VisualizeDesigner")
        BridgitChatLogger.LogEvent(chatId, "visualize.correction.score", reviewReport, "", "VisualizeDesigner")

        ' This branch only publishes and logs. Execution then falls through to the same auto-stop
        ' return that every validation failure reaches.
        If VisualizeDesignerCorrectionService.ShouldRejectCorrection(repairAttempt, previousRepairScore, repairScore) Then
            VisualizeDesignerProgressUpdate.Publish(chatId, "I stopped this safely because a new correction did not improve the result.", "blocked", requestId, progressPercent)
            BridgitChatLogger.LogEvent(chatId, "visualize.correction.rejected_tracking_only", "New correction was rejected because it did not improve the score.", "", "VisualizeDesigner")
        End If

        BridgitChatLogger.LogEvent(chatId, "visualize.retry.loop_failed", $"Designer request failed validation after repair {repairAttempt}.", "", "VisualizeDesigner")
        ' Every validation failure ends here, with the validator's reason handed to the auto-stop
        ' service and progressPercent still at 0.
        Return VisualizeDesignerAutoAgentStopService.Apply(chatId, response, InternalAutoAgentStopReason.RepairValidationFailed, requestId, progressPercent, validation.Reason)
    End Function

    ''' <summary>
    ''' Walks the messages newest first and returns the first user message whose trimmed text does
    ''' not start with one of the three host marker prefixes. Example: [user "make the bars blue",
    ''' user "[Host validation feedback] …"] gives "make the bars blue". A null list, or no
    ''' qualifying message, gives "". The prefix checks are ordinal, so they are case-sensitive
    ''' despite Option Compare Text.
    ''' </summary>
    Private Shared Function GetCanonicalVisualizeDesignerUserRequest(messages As IEnumerable(Of ChatMessage)) As String
        For Each message In If(messages, Enumerable.Empty(Of ChatMessage)()).Reverse()
            If message Is Nothing OrElse message.Role <> ChatRole.User Then Continue For

            Dim text = (If(message.Text, "")).Trim()
            If text.StartsWith("[Local context expansion]", StringComparison.Ordinal) OrElse
               text.StartsWith("[Local context exhausted]", StringComparison.Ordinal) OrElse
               text.StartsWith("[Host validation feedback]", StringComparison.Ordinal) Then Continue For

            Return text
        Next

        Return ""
    End Function

    Private Shared Function ExpandVisualizeDesignerCapabilitySelection(current As VisualizeDesignerCapabilitySelection, contract As VisualizeDesignerAssistantContract) As VisualizeDesignerCapabilitySelection
        ' Builds a new selection from the current one. ToList gives a separate id list, so adding
        ' ids below leaves the current selection's list as it was. The rationale comes from the
        ' contract's stand-down reason, with a fixed fallback text.
        Dim nextSelection As New VisualizeDesignerCapabilitySelection() With {
            .capabilityIds = If(current?.capabilityIds, New List(Of String)()).ToList(),
            .includeFullDashboardXml = current?.includeFullDashboardXml.GetValueOrDefault(False),
            .includeNativeCommands = current?.includeNativeCommands.GetValueOrDefault(False),
            .includeKnowledgeExamples = current?.includeKnowledgeExamples.GetValueOrDefault(False),
            .rationale = If(contract?.standDownReason, "Local planner requested additional context.")
        }

        ' Requested ids are appended only when absent, compared case-insensitively, so existing
        ' order is kept and new ids go at the end. Example: current {"Charts"} plus requested
        ' {"charts", "Filters"} gives {"Charts", "Filters"}.
        For Each capabilityId In If(contract?.requestedCapabilityIds, New List(Of String)())
            If Not nextSelection.capabilityIds.Contains(capabilityId, StringComparer.OrdinalIgnoreCase) Then
                nextSelection.capabilityIds.Add(capabilityId)
            End If
        Next

        ' Flags can only be switched on: a request that omits a flag never turns off one already
        ' set. With a null contract, each check reads as False.
        If contract?.requestFullDashboardXml Then nextSelection.includeFullDashboardXml = True
        If contract?.requestNativeCommands Then nextSelection.includeNativeCommands = True
        If contract?.requestKnowledgeExamples Then nextSelection.includeKnowledgeExamples = True

        ' The merged selection is passed through catalog normalization before it is compared or
        ' applied.
        Return VisualizeDesignerCapabilityCatalog.Default.NormalizeSelection(nextSelection)
    End Function

    ''' <summary>
    ''' Two selections are equivalent when their id sets match, ignoring case and order, and all
    ''' three flags match, with a missing selection or flag read as False. Example: {"A", "b"}
    ''' equals {"B", "a"}, and null equals an empty selection with no flags set.
    ''' </summary>
    Private Shared Function AreVisualizeDesignerSelectionsEquivalent(left As VisualizeDesignerCapabilitySelection, right As VisualizeDesignerCapabilitySelection) As Boolean
        Dim leftIds As New HashSet(Of String)(If(left?.capabilityIds, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
        Dim rightIds As New HashSet(Of String)(If(right?.capabilityIds, New List(Of String)()), StringComparer.OrdinalIgnoreCase)

        Return leftIds.SetEquals(rightIds) AndAlso
            (If(left?.includeFullDashboardXml, False) = If(right?.includeFullDashboardXml, False)) AndAlso
            (If(left?.includeNativeCommands, False) = If(right?.includeNativeCommands, False)) AndAlso
            (If(left?.includeKnowledgeExamples, False) = If(right?.includeKnowledgeExamples, False))
    End Function

    ''' <summary>
    ''' Normalizes the given selection and compares it with the catalog's complete selection under
    ''' the same equivalence rules.
    ''' </summary>
    Private Shared Function IsCompleteVisualizeDesignerSelection(selection As VisualizeDesignerCapabilitySelection) As Boolean
        Dim normalized = VisualizeDesignerCapabilityCatalog.Default.NormalizeSelection(selection)
        Dim complete = VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection()
        Return AreVisualizeDesignerSelectionsEquivalent(normalized, complete)
    End Function

    ''' <summary>
    ''' Drops only system messages whose text starts with the live-context heading. Null entries and
    ''' messages of every other role are kept in their original order.
    ''' </summary>
    Private Shared Function StripVisualizeDesignerContextMessages(messages As IEnumerable(Of ChatMessage)) As IEnumerable(Of ChatMessage)
        Return If(messages, Enumerable.Empty(Of ChatMessage)()).Where(
            Function(message) message Is Nothing OrElse
                message.Role <> ChatRole.System OrElse
                Not (If(message.Text, "")).StartsWith("# Live Visualize Designer Context", StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Counts issues by splitting the reason on ". ". Example: "Missing id. Bad color." splits into
    ''' "Missing id" and "Bad color." and gives 2. A blank reason gives 1.
    ''' </summary>
    Private Shared Function CountVisualizeDesignerValidationIssues(errorMessage As String) As Integer
        Dim normalized = (If(errorMessage, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return 1
        Return Math.Max(1, normalized.Split({". "}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Function

    ''' <summary>
    ''' Checks a report viewer reply in two stages: first, a create intent must have produced at
    ''' least one tool output; second, the verifier must accept the reply against the snapshot and
    ''' those outputs. Either failure replaces the reply text.
    ''' </summary>
    Private Async Function NormalizeReportViewerResponseAsync(chatId As String, response As ChatResponse,
                                                             latestVisibleUserText As String,
                                                             cancellationToken As Threading.CancellationToken,
                                                             Optional snapshot As ReportViewerRequestSnapshot = Nothing,
                                                             Optional progressRequestId As String = "",
                                                             Optional startedAtUtc As DateTime = Nothing) As Task(Of ChatResponse)
        If String.IsNullOrWhiteSpace(chatId) OrElse response Is Nothing Then Return response

        ' Defaults: an empty snapshot, a trimmed progress id, and the current UTC time when no
        ' start time was given (Nothing for a DateTime is MinValue).
        snapshot = If(snapshot, ReportViewerRequestSnapshot.CreateDefault())
        progressRequestId = If(progressRequestId, "").Trim()
        If startedAtUtc = DateTime.MinValue Then startedAtUtc = DateTime.UtcNow

        ' The tool outputs registered for this chat are counted for the start log and then handed
        ' to the verifier.
        Dim toolOutputs = ReportViewerToolOutputRegistry.Clone(chatId)
        BridgitChatLogger.LogEvent(chatId, "reportviewer.validation.started", $"Outputs: {toolOutputs.Count}. Intent: {snapshot.DominantAction}", "", "ReportViewer")
        VisualizeDesignerProgressUpdate.Publish(chatId, "I'm checking that answer against the known report data...", "active", progressRequestId)

        ' A create intent with no tool output means no designer command ran. The reply is replaced
        ' with a retry message before verification is even tried.
        If snapshot.DominantAction = ReportViewerRequestAction.Create AndAlso Not toolOutputs.Any() Then
            BridgitChatLogger.LogEvent(chatId, "reportviewer.command.missing", "Attempted to create a report without a tool command.", "", "ReportViewer")
            VisualizeDesignerProgressUpdate.Publish(chatId, "I didn't manage to open the Visualize Designer to create the report. Please try again.", "blocked", progressRequestId)
            Return CreateChatResponseWithText(response, "I didn't manage to open the Visualize Designer to create the report. Please try again.")
        End If

        Dim verification = ReportViewerResponseVerifier.Verify(response, snapshot, toolOutputs)
        ' On a failed verification the user sees a blocked progress message and a fixed unverified
        ' reply instead of the model's text.
        If Not verification.IsVerified Then
            BridgitChatLogger.LogEvent(chatId, "reportviewer.verification.rejected", verification.Reason, "", "ReportViewer")
            VisualizeDesignerProgressUpdate.Publish(chatId, "I couldn't verify that report answer, so I stopped before sharing an unreliable result.", "blocked", progressRequestId)
            Return CreateUnverifiedViewerResponse(response)
        End If

        BridgitChatLogger.LogEvent(chatId, "reportviewer.verification.succeeded", "Response verification passed.", "", "ReportViewer")
        VisualizeDesignerProgressUpdate.Publish(chatId, "I've double-checked the report data.", "completed", progressRequestId)
        Return response
    End Function

    ''' <summary>
    ''' Replaces the text and sets fresh metadata: status not verified, an empty evidence list, a
    ''' missing-evidence note and a flag that inspection is required. This dictionary is the only
    ''' AdditionalProperties on the new response.
    ''' </summary>
    Private Shared Function CreateUnverifiedViewerResponse(response As ChatResponse) As ChatResponse
        Dim unverifiedResponse = CreateChatResponseWithText(response, "I could not verify that detail from the current report context.")
        unverifiedResponse.AdditionalProperties = New AdditionalPropertiesDictionary() From {
            {"verificationStatus", "not_verified"},
            {"evidenceSources", New List(Of String)()},
            {"missingEvidence", "The report response could not be verified."},
            {"reportViewerInspectionRequired", True}
        }
        Return unverifiedResponse
    End Function

    ''' <summary>
    ''' When the voice-owned review state applies, the visible text becomes a short passive notice
    ''' and only the original length is logged. In every other case the reply is returned unchanged.
    ''' </summary>
    Private Function NormalizeReportBuilderVisibleResponse(chatId As String,
                                                           response As ChatResponse,
                                                           contract As ReportBuilderAssistantContract) As ChatResponse
        If String.IsNullOrWhiteSpace(chatId) OrElse response Is Nothing Then Return response

        Dim consumedMode As String = Nothing
        ' The consume call is one-shot: once a pending mode is found, it clears that state
        ' whatever the outcome, so a later reply in the same chat returns here unchanged.
        If Not TryConsumeVoiceOwnedVisibleResponse(chatId, contract, consumedMode) Then Return response

        Dim visibleText = "Bridgit is reviewing what you pasted."
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.voice_owned_visible_response_passive",
            New With {.Mode = consumedMode, .VisibleText = visibleText, .Chars = (If(response.Text, "")).Length},
            "",
            "ReportBuilder")

        Return CreateChatResponseWithText(response, visibleText)
    End Function

    ''' <summary>
    ''' Returns True only when a pending mode exists, its timestamp is not more than 15 minutes old,
    ''' the mode is review_first, its revision is nonzero and equal to the latest user revision, and
    ''' the contract has no SQL and an intent of answer. The early returns (blank chat id, no
    ''' context, blank mode) leave the context untouched. Every later path clears the pending state
    ''' and writes the context back.
    ''' </summary>
    Private Shared Function TryConsumeVoiceOwnedVisibleResponse(chatId As String,
                                                                contract As ReportBuilderAssistantContract,
                                                                ByRef mode As String) As Boolean
        mode = ""
        If String.IsNullOrWhiteSpace(chatId) Then Return False

        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return False

        Dim pendingMode = (If(context.PendingVoiceOwnedVisibleResponseMode, "")).Trim()
        If String.IsNullOrWhiteSpace(pendingMode) Then Return False

        Dim skipReason = ""
        ' Age is checked only when a creation time is stored, so a pending mode without a
        ' timestamp never expires. Example: created 16 minutes ago gives TotalMinutes of 16, which
        ' is over 15, so the reason becomes expired.
        If context.PendingVoiceOwnedVisibleResponseCreatedAtUtc IsNot Nothing AndAlso context.PendingVoiceOwnedVisibleResponseCreatedAtUtc IsNot Nothing Then
            Dim age = DateTime.UtcNow - CType(context.PendingVoiceOwnedVisibleResponseCreatedAtUtc, DateTime)
            If age.TotalMinutes > 15 Then
                skipReason = "expired"
            End If
        End If

        If Not skipReason = "expired" Then
            Dim passive = False
            ' The checks run in order and the first one that fails sets the reason. A revision of
            ' 0 is treated as never recorded and counts as stale.
            If Not String.Equals(pendingMode, "review_first", StringComparison.OrdinalIgnoreCase) Then
                skipReason = "unsupported_mode"
            ElseIf context.PendingVoiceOwnedVisibleResponseRequestRevision = 0 OrElse
                   context.PendingVoiceOwnedVisibleResponseRequestRevision <> context.LatestUserRequestRevision Then
                skipReason = "stale_request_revision"
            ElseIf contract Is Nothing Then
                skipReason = "missing_contract"
            ElseIf Not String.IsNullOrWhiteSpace(contract.sql) Then
                skipReason = "sql_present"
            ElseIf Not String.Equals((If(contract.intent, "")).Trim(), "answer", StringComparison.OrdinalIgnoreCase) Then
                skipReason = "intent_not_answer"
            Else
                passive = True
                skipReason = "voice_owned_review_first"
            End If

            ' The pending state is cleared and persisted before returning, so the same pending
            ' mode is never applied twice.
            mode = pendingMode
            ClearPendingVoiceOwnedVisibleResponse(context)
            BuilderChatContextRegistry.Upsert(context)

            ' Only the non-passive outcome is logged here; the caller logs the passive outcome
            ' with the replacement text.
            If Not passive Then
                BridgitChatLogger.LogEvent(
                    chatId,
                    "reportbuilder.voice_owned_visible_response_not_passive",
                    New With {.Mode = pendingMode, .Reason = skipReason, .Revision = context.LatestUserRequestRevision},
                    "",
                    "ReportBuilder")
            End If

            Return passive
        End If

        ' An expired entry is consumed the same way, with "expired" as the logged reason.
        mode = pendingMode
        ClearPendingVoiceOwnedVisibleResponse(context)
        BuilderChatContextRegistry.Upsert(context)
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.voice_owned_visible_response_not_passive",
            New With {.Mode = pendingMode, .Reason = skipReason, .Revision = context.LatestUserRequestRevision},
            "",
            "ReportBuilder")
        Return False
    End Function

    ''' <summary>
    ''' Builds a new response with a single assistant message holding the text, or "" for null. It
    ''' carries over the id, conversation, model, creation time, finish reason, usage and raw
    ''' representation. Any other messages and AdditionalProperties of the source are not copied.
    ''' The source must not be null, because its members are read directly.
    ''' </summary>
    Private Shared Function CreateChatResponseWithText(source As ChatResponse, text As String) As ChatResponse
        Dim replacement As New ChatResponse(New ChatMessage(ChatRole.Assistant, If(text, ""))) With {
            .ResponseId = source.ResponseId,
            .ConversationId = source.ConversationId,
            .ModelId = source.ModelId,
            .CreatedAt = source.CreatedAt,
            .FinishReason = source.FinishReason,
            .Usage = source.Usage,
            .RawRepresentation = source.RawRepresentation
        }

        Return replacement
    End Function

    ''' <summary>
    ''' Stores the latest workflow result in the builder context, clears the in-flight markers,
    ''' persists the context and then notifies the voice workflow registry. Nothing happens without
    ''' a chat id, a registered context or some non-blank result text.
    ''' </summary>
    Private Shared Sub CaptureLastReportBuilderWorkflowResult(chatId As String,
                                                              response As ChatResponse,
                                                              contract As ReportBuilderAssistantContract)
        If String.IsNullOrWhiteSpace(chatId) Then Return

        Dim context As BuilderChatContext = Nothing
        If Not BuilderChatContextRegistry.TryGet(chatId, context) OrElse context Is Nothing Then Return

        ' Blank reply text falls back to the markdown built from the contract. When both are
        ' blank, no result is recorded.
        Dim resultText = (If(response?.Text, "")).Trim()
        If String.IsNullOrWhiteSpace(resultText) AndAlso contract IsNot Nothing Then
            resultText = BuildReportBuilderDisplayMarkdown(contract, context).Trim()
        End If

        If String.IsNullOrWhiteSpace(resultText) Then Return

        ' Must be computed before the revision is overwritten below. It is True only when the
        ' previous result belonged to the same user request revision, so that run's status fields
        ' are forwarded. Example: last result revision 3 and latest revision 4 gives False, so
        ' status kind, message, error, run id and parameter names go out empty.
        Dim shouldPreserveWorkflowStatus = context.LastWorkflowResultUserRequestRevision = context.LatestUserRequestRevision
        context.LastWorkflowResultUserRequest = (If(context.LatestUserRequest, "")).Trim()
        context.LastWorkflowResultUserRequestRevision = context.LatestUserRequestRevision
        context.LastWorkflowResultText = resultText
        context.LastWorkflowResultSql = (If(contract?.sql, "")).Trim()
        context.LastWorkflowResultDisposition = ResolveWorkflowResultDisposition(contract)
        context.LastWorkflowResultUpdatedAtUtc = DateTime.UtcNow
        context.LastWorkflowRequiresUserAction = IsReportBuilderWorkflowResultWaitingOnUser(context, contract)
        ' Recording a result ends the in-flight phase, so all three in-flight markers are reset
        ' together.
        context.WorkflowResultInFlight = False
        context.WorkflowResultInFlightUserRequestRevision = 0
        context.WorkflowResultInFlightStartedAtUtc = Nothing
        BuilderChatContextRegistry.Upsert(context)
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.voice_workflow_result_context_updated",
            $"Request='{context.LastWorkflowResultUserRequest}'; Revision={context.LastWorkflowResultUserRequestRevision}; Disposition={context.LastWorkflowResultDisposition}; ResultChars={context.LastWorkflowResultText.Length}; SqlChars={context.LastWorkflowResultSql.Length}; HasSql={Not String.IsNullOrWhiteSpace(context.LastWorkflowResultSql)}",
            "",
            "")
        ReportBuilderVoiceWorkflowContextRegistry.TryNotify(chatId, New ReportBuilderVoiceWorkflowContextUpdate() With {
            .ChatId = chatId,
            .UserRequest = context.LastWorkflowResultUserRequest,
            .UserRequestRevision = context.LastWorkflowResultUserRequestRevision,
            .ResultText = context.LastWorkflowResultText,
            .Sql = context.LastWorkflowResultSql,
            .Disposition = context.LastWorkflowResultDisposition,
            .StatusKind = If(shouldPreserveWorkflowStatus, context.LastWorkflowStatusKind, ""),
            .StatusMessage = If(shouldPreserveWorkflowStatus, context.LastWorkflowStatusMessage, ""),
            .ErrorText = If(shouldPreserveWorkflowStatus, context.LastWorkflowErrorText, ""),
            .RunId = If(shouldPreserveWorkflowStatus, context.LastWorkflowRunId, ""),
            .ParameterNames = If(shouldPreserveWorkflowStatus, context.LastWorkflowParameterNames, New List(Of String)()),
            .RequiresUserAction = context.LastWorkflowRequiresUserAction,
            .OpenedReportHasEnabledParameters = context.OpenedReportHasEnabledParameters,
            .OpenedReportEnabledParameterNames = context.OpenedReportEnabledParameterNames,
            .UpdatedAtUtc = context.LastWorkflowResultUpdatedAtUtc
        })
    End Sub

    ''' <summary>
    ''' Precedence is sqlDisposition, then intent, then "query" when SQL is present, otherwise
    ''' "answer". Example: blank disposition, blank intent and sql "SELECT 1" gives "query". A null
    ''' contract gives "".
    ''' </summary>
    Private Shared Function ResolveWorkflowResultDisposition(contract As ReportBuilderAssistantContract) As String
        If contract Is Nothing Then Return ""

        Dim sqlDisposition = (If(contract.sqlDisposition, "")).Trim()
        If Not String.IsNullOrWhiteSpace(sqlDisposition) Then Return sqlDisposition

        Dim intent = (If(contract.intent, "")).Trim()
        If Not String.IsNullOrWhiteSpace(intent) Then Return intent

        If Not String.IsNullOrWhiteSpace(contract.sql) Then Return "query"
        Return "answer"
    End Function

    ''' <summary>
    ''' A null contract gives False even when a clarification question is pending in the context.
    ''' </summary>
    Private Shared Function IsReportBuilderWorkflowResultWaitingOnUser(context As BuilderChatContext,
                                                                       contract As ReportBuilderAssistantContract) As Boolean
        If contract Is Nothing Then Return False

        Return IsReportBuilderWorkflowResultWaitingOnUser(
            If(contract.sqlDisposition, ""),
            If(context?.PendingQueryClarificationQuestion, ""))
    End Function

    ''' <summary>
    ''' The result counts as waiting on the user when the disposition is "clarification" (trimmed,
    ''' any case) or any clarification question is still pending.
    ''' </summary>
    Friend Shared Function IsReportBuilderWorkflowResultWaitingOnUser(sqlDisposition As String,
                                                                      pendingQueryClarificationQuestion As String) As Boolean
        Return String.Equals((If(sqlDisposition, "")).Trim(), "clarification", StringComparison.OrdinalIgnoreCase) OrElse
               Not String.IsNullOrWhiteSpace(pendingQueryClarificationQuestion)
    End Function
    ''' <summary>
    ''' Every failure gives Nothing: blank text, no extractable JSON, or any exception during
    ''' deserialization.
    ''' </summary>
    Private Shared Function ParseReportBuilderContract(text As String) As ReportBuilderAssistantContract

        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim jsonText As String = Nothing
        If Not TryExtractReportBuilderJson(text, jsonText) Then Return Nothing

        Try
            Return JsonSerializer.Deserialize(Of ReportBuilderAssistantContract)(jsonText, ReportBuilderJsonOptions)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries three steps in order: unwrap a full markdown fence, accept the whole text as an
    ''' object, or slice from the first opening brace to the last closing brace. Each accepted
    ''' candidate must contain the "intent" key text.
    ''' </summary>
    Private Shared Function TryExtractReportBuilderJson(text As String, ByRef jsonText As String) As Boolean
        jsonText = Nothing
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim candidate = text.Trim()

        ' Strip full markdown fence if the model emitted one.
        If candidate.StartsWith("```", StringComparison.Ordinal) Then
            ' (?is) makes the match case-insensitive and lets . cross newlines. The optional json
            ' tag is skipped, and the greedy group runs from the first opening brace to the last
            ' closing brace before the closing fence. When it does not match, the fenced text
            ' falls through to the brace slicing below.
            Dim fenceMatch = Regex.Match(
        candidate,
        "(?is)^```(?:json)?\s*(\{.*\})\s*```$")
            If fenceMatch.Success Then
                candidate = fenceMatch.Groups(1).Value.Trim()
            End If
        End If

        ' Fast path: already a pure JSON object.
        If candidate.StartsWith("{"c) AndAlso candidate.EndsWith("}"c) Then
            ' An object without the "intent" key text is rejected outright. It does not fall
            ' through to slicing, so the method reports no JSON even though braces are present.
            If candidate.IndexOf("""intent""", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return False
            End If
            jsonText = candidate
            Return True
        End If

        ' Fallback: extract the largest brace slice and trim any markdown crud/filler around it.
        Dim firstBrace = candidate.IndexOf("{"c)
        Dim lastBrace = candidate.LastIndexOf("}"c)

        ' Example: Here it is: {"intent":"answer"} done. slices to {"intent":"answer"}. Text with
        ' no opening brace, or a closing brace before the first opening brace, fails this check.
        If firstBrace >= 0 AndAlso lastBrace > firstBrace Then
            Dim sliced = candidate.Substring(firstBrace, lastBrace - firstBrace + 1).Trim()
            If sliced.StartsWith("{"c) AndAlso sliced.EndsWith("}"c) Then
                If sliced.IndexOf("""intent""", StringComparison.OrdinalIgnoreCase) < 0 Then
                    Return False
                End If
                jsonText = sliced
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds the user-facing text as sections joined by blank lines. A query intent with SQL has
    ''' its own layout; every other contract shows the answer, then warnings, with the explanation
    ''' used only when nothing else was added.
    ''' </summary>
    Private Shared Function BuildReportBuilderDisplayMarkdown(contract As ReportBuilderAssistantContract,
                                               Optional context As BuilderChatContext = Nothing) As String
        If contract Is Nothing Then Return ""

        Dim intentText = (If(contract.intent, "")).Trim().ToLowerInvariant()

        Dim answer = CleanupReportBuilderDisplayText(If(contract.answer, ""))
        Dim sql = (If(contract.sql, "")).Trim()
        Dim explanation = CleanupReportBuilderDisplayText(If(contract.explanation, ""))
        Dim warnings = NormalizeReportBuilderDisplayList(contract.semanticWarnings)

        ' Recommendation wording in the answer is normalized only when no SQL is present.
        If String.IsNullOrWhiteSpace(sql) Then
            answer = NormalizeSchemaCandidateRecommendationLanguage(answer)
        End If

        Dim sections As New List(Of String)

        ' Query layout in order: failed-run summary, warnings, then either the repair summary
        ' (returned immediately) or the answer and explanation, depending on the parameter-value
        ' and preview-only checks.
        If intentText = "query" AndAlso Not String.IsNullOrWhiteSpace(sql) Then
            explanation = CleanupReportBuilderQueryExplanation(explanation)
            Dim isRepairAfterFailedRun = IsRepairAfterFailedRunContext(context)
            Dim failureSummary = BuildReportBuilderFailedRunDisplaySummary(context)
            If Not String.IsNullOrWhiteSpace(failureSummary) Then
                sections.Add(failureSummary)
            End If

            ' The answer is shown in this branch only for a parameter-value request or a
            ' preview-only disposition. Preview-only also hides the explanation.
            Dim answerOnly = LooksLikeVdmParameterValueRequest(answer, sql)

            Dim previewOnly = ShouldPreferReportBuilderAnswerForPreviewOnly(contract.sqlDisposition, answer)
            If warnings.Count > 0 Then
                sections.Add("Review before running:" & vbCrLf & String.Join(vbCrLf, warnings.Select(Function(item) $"- {item}").ToArray()))
            End If

            ' After a failed run only the failure summary, the warnings and one repair summary are
            ' shown. The answer and explanation never appear as separate sections here.
            If isRepairAfterFailedRun Then
                Dim repairSummary = BuildReportBuilderRepairDisplaySummary(answer, explanation)
                If Not String.IsNullOrWhiteSpace(repairSummary) Then
                    sections.Add(repairSummary)
                End If
                Return String.Join(vbCrLf & vbCrLf, sections)
            End If

            If answerOnly OrElse previewOnly Then
                If Not String.IsNullOrWhiteSpace(answer) Then
                    sections.Add(answer)
                End If
            End If

            If Not previewOnly AndAlso Not String.IsNullOrWhiteSpace(explanation) Then
                sections.Add(explanation)
            End If

            ' Fallback so a query reply is not left empty when no other section was added but an
            ' answer exists.
            If sections.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(answer) Then
                sections.Add(answer)
            End If

            Return String.Join(vbCrLf & vbCrLf, sections)
        End If

        If Not String.IsNullOrWhiteSpace(answer) Then
            sections.Add(answer)
        End If

        If warnings.Count > 0 Then
            sections.Add("Review before running:" & vbCrLf & String.Join(vbCrLf, warnings.Select(Function(item) $"- {item}").ToArray()))
        End If

        ' The explanation appears only when neither the answer nor the warnings added a section.
        If sections.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(explanation) Then
            sections.Add(explanation)
        End If

        Return String.Join(vbCrLf & vbCrLf, sections)
    End Function

    ''' <summary>
    ''' True only for a contract whose disposition is "superseded" (trimmed, any case). A null
    ''' contract gives False.
    ''' </summary>
    Private Shared Function IsSupersededReportBuilderContract(contract As ReportBuilderAssistantContract) As Boolean
        Return contract IsNot Nothing AndAlso String.Equals((If(contract.sqlDisposition, "")).Trim(), "superseded", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Prefers the stored run_failed status message unless that same message is already visible.
    ''' Otherwise it summarizes the last error text, or the pending repair feedback when that is
    ''' blank. If the summary is empty, it uses a generic failure sentence.
    ''' </summary>
    Private Shared Function BuildReportBuilderFailedRunDisplaySummary(context As BuilderChatContext) As String
        If context Is Nothing OrElse Not IsRepairAfterFailedRunContext(context) Then Return ""

        Dim failureStatusMessage = CleanupReportBuilderDisplayText(If(context.LastWorkflowStatusMessage, ""))
        If String.Equals((If(context.LastWorkflowStatusKind, "")).Trim(), "run_failed", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(failureStatusMessage) Then
            ' Returns nothing here rather than falling through, so a failure message the user
            ' already saw is not shown twice.
            If IsReportBuilderWorkflowStatusAlreadyVisible(context, failureStatusMessage) Then
                Return ""
            End If
            Return failureStatusMessage
        End If

        Dim errorText = (If(context.LastWorkflowErrorText, "")).Trim()
        If String.IsNullOrWhiteSpace(errorText) Then
            errorText = (If(context.PendingRepairFeedback, "")).Trim()
        End If

        Dim summary = SummarizeReportBuilderDisplayError(errorText)
        If String.IsNullOrWhiteSpace(summary) Then
            Return "The previous report run failed while executing the SQL."
        End If

        Return "The previous report run failed. Database error: " & summary
    End Function

    ''' <summary>
    ''' A failure status counts as already visible when the last visible kind is run_failed, the run
    ''' ids do not conflict (a blank id on either side counts as no conflict) and the cleaned
    ''' visible message equals the status message exactly.
    ''' </summary>
    Private Shared Function IsReportBuilderWorkflowStatusAlreadyVisible(context As BuilderChatContext, statusMessage As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(statusMessage) Then Return False
        If Not String.Equals((If(context.LastVisibleWorkflowStatusKind, "")).Trim(), "run_failed", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim statusRunId = (If(context.LastWorkflowRunId, "")).Trim()
        Dim visibleRunId = (If(context.LastVisibleWorkflowRunId, "")).Trim()
        If Not String.IsNullOrWhiteSpace(statusRunId) AndAlso
           Not String.IsNullOrWhiteSpace(visibleRunId) AndAlso
           Not String.Equals(statusRunId, visibleRunId, StringComparison.Ordinal) Then
            Return False
        End If

        Return String.Equals(
            CleanupReportBuilderDisplayText(If(context.LastVisibleWorkflowStatusMessage, "")),
            statusMessage.Trim(),
            StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Uses the cleaned answer when it passes the usefulness check, then the cleaned explanation,
    ''' and otherwise a fixed sentence, so the repair section is never empty.
    ''' </summary>
    Private Shared Function BuildReportBuilderRepairDisplaySummary(answer As String, explanation As String) As String
        Dim candidate = CleanupReportBuilderDisplayText(answer)
        If IsReportBuilderRepairDisplaySummaryUseful(candidate) Then
            Return candidate
        End If

        Dim alternate = CleanupReportBuilderDisplayText(explanation)
        If IsReportBuilderRepairDisplaySummaryUseful(alternate) Then
            Return alternate
        End If

        Return "I prepared a revised SQL version for review."
    End Function

End Class
