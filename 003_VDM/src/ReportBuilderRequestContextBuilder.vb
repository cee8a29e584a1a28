' Builds a per-turn ReportBuilderRequestContext from a chat id, the chat's messages and optional
' hooks. It first copies stored chat state from BuilderChatContextRegistry. It then walks the
' messages in order, so each later message overwrites the latest-request and repair fields set by
' earlier ones. System text becomes either the system prompt or a parsed report-context block, and
' user and assistant text becomes prefixed history lines. Hidden-marker user messages are sorted
' into voice workflow handoffs, suppressed runtime feedback or repair feedback, with hooks
' deciding the ambiguous cases. After the loop it derives the transcript, prior messages and slash
' command, re-applies stored report context, runs the remaining hooks and initializes the trace.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.AI

''' <summary>
''' Only Build is an instance member; every helper is Shared and uses no state beyond the two marker
''' constants.
''' </summary>
Friend NotInheritable Class ReportBuilderRequestContextBuilder

    ''' <summary>
    ''' A user message containing this exact text (ordinal, case-sensitive) is handled as internal
    ''' feedback rather than typed input, and the marker is removed before the body is parsed.
    ''' </summary>
    Private Const HiddenFeedbackMarker As String = "[[REPORTBUILDER_INTERNAL_REVIEW]]"
    ''' <summary>
    ''' The feedback body counts as a voice handoff if it contains this marker anywhere, or if its
    ''' text starts with "Voice-mode workflow handoff." once both markers are removed.
    ''' </summary>
    Private Const VoiceWorkflowHandoffMarker As String = "[[REPORTBUILDER_VOICE_WORKFLOW_HANDOFF]]"

    ''' <summary>
    ''' Every property has a non-Nothing default, so consumers never get Nothing when a contract
    ''' line is absent. LegacyRequestText is everything after "Workflow request:", while
    ''' WorkflowRequest is that text cut before any "Original spoken user request:" section.
    ''' </summary>
    Private NotInheritable Class VoiceWorkflowHandoffParseResult
        Public Property LegacyRequestText As String = ""
        Public Property WorkflowRequest As String = ""
        Public Property OriginalSpokenUserRequest As String = ""
        Public Property WorkflowAction As String = "none"
        Public Property CurrentOutputReferences As List(Of String) = New List(Of String)()
        Public Property HandoffKind As String = ""
        Public Property RunTarget As String = ""
        Public Property ContextDependency As String = ""
    End Class

    ''' <summary>
    ''' Registry values are copied before messages are read, so message-derived values override
    ''' stored ones. A Nothing chatId becomes "". hooks may be Nothing, and each hook delegate is
    ''' checked on its own before it is invoked.
    ''' </summary>
    Friend Function Build(chatId As String,
                          messages As IEnumerable(Of ChatMessage),
                          hooks As ReportBuilderRequestContextBuilderHooks) As ReportBuilderRequestContext

        Dim context As New ReportBuilderRequestContext() With {
            .ChatId = If(chatId, "")
        }

        Dim builderContext As BuilderChatContext = Nothing
        ' When the registry has no non-null entry, the context keeps its defaults and
        ' builderContext stays Nothing; later steps cope with that through ?. and explicit Nothing
        ' checks.
        If BuilderChatContextRegistry.TryGet(chatId, builderContext) AndAlso builderContext IsNot Nothing Then
            context.WorkspaceId = If(builderContext.WorkspaceId, "")
            context.ConnectionName = If(builderContext.ConnectionName, "")
            context.ViewName = If(builderContext.ViewName, "")
            context.CurrentOpenedReportSql = If(builderContext.CurrentReportQuerySql, "")
            context.CurrentOpenedReportSqlSource = If(builderContext.CurrentReportQuerySqlSource, "")
            context.OpenedReportEvidenceCatalog = If(builderContext.OpenedReportEvidenceCatalog, "")
            context.OpenedReportUsesAdvancedQuery = builderContext.OpenedReportUsesAdvancedQuery
            context.OpenedReportHasEnabledParameters = builderContext.OpenedReportHasEnabledParameters
            ' Nothing lists and objects are swapped for fresh instances here and at the
            ' working-context and conversation-state copies, so later code can use them without
            ' null checks.
            context.OpenedReportEnabledParameterNames = If(builderContext.OpenedReportEnabledParameterNames, New List(Of String)())
            context.OpenedReportRunMode = If(builderContext.OpenedReportRunMode, "")
            context.ReportBuilderComposerOptionsAvailable = builderContext.ReportBuilderComposerOptionsAvailable
            context.ReportBuilderAutoRunEnabled = builderContext.ReportBuilderAutoRunEnabled
            context.ReportBuilderPreviewChangesEnabled = builderContext.ReportBuilderPreviewChangesEnabled
            context.LastResultObservation = builderContext.LastResultObservation
            context.PendingWorkspaceHandoff = builderContext.PendingWorkspaceHandoff
            context.WorkingContext = If(builderContext.WorkingContext, New ReportBuilderWorkingContext())
            context.ConversationState = If(builderContext.ConversationState, New ReportBuilderConversationTaskFrame())
            context.PendingQueryClarificationQuestion = If(builderContext.PendingQueryClarificationQuestion, "")
            context.PendingQueryClarificationEffectiveRequest = If(builderContext.PendingQueryClarificationEffectiveRequest, "")
            context.PendingQueryClarificationAction = If(builderContext.PendingQueryClarificationAction, "")
            context.PendingQueryClarificationPlannerSummary = If(builderContext.PendingQueryClarificationPlannerSummary, "")
            context.PendingAssistantOfferAction = If(builderContext.PendingAssistantOfferAction, "")
            context.PendingAssistantOfferTarget = If(builderContext.PendingAssistantOfferTarget, "")
            context.PendingAssistantOfferEffectiveRequest = If(builderContext.PendingAssistantOfferEffectiveRequest, "")
            context.PendingAssistantOfferSourceUserRequestRevision = builderContext.PendingAssistantOfferSourceUserRequestRevision
            context.RepairChainId = If(builderContext.PendingRepairChainId, "")
            context.RepairSourceConversationInstanceId = If(builderContext.PendingRepairConversationInstanceId, "")
            context.RepairSourceUserRequestRevision = builderContext.PendingRepairSourceUserRequestRevision
            context.RepairAutomaticAttemptCount = builderContext.PendingRepairAutomaticAttemptCount
            ' Always cleared for a new turn, whatever the stored state holds.
            context.RepairContinuationChoiceRequired = False
            ' Sets only the revision and availability flags of the envelope; ApplyTurnEnvelope
            ' later never overwrites those three fields.
            ApplyTurnEnvelopeRuntimeContext(context, builderContext)
        End If

        Dim systemMessages As New List(Of String)()
        Dim historyParts As New List(Of String)()

        If messages IsNot Nothing Then
            For Each message As ChatMessage In messages
                If message Is Nothing Then Continue For

                Dim content As String = If(message.Text, "").Trim()
                ' A blank user message clears the latest request and all repair and suppression
                ' state, so a blank final user turn leaves no stale request from earlier turns.
                ' Blank system and assistant messages are simply skipped.
                If String.IsNullOrWhiteSpace(content) Then
                    If message.Role = ChatRole.User Then
                        context.LatestUserMessage = ""
                        context.IsVoiceWorkflowHandoff = False
                        context.IsRepairFeedback = False
                        context.RepairFeedback = ""
                        context.RepairAttemptCount = 0
                        context.SuppressedRuntimeRepairFeedback = False
                        context.SuppressedRuntimeRepairFeedbackSummary = ""
                        context.ContinueAfterSuppressedRuntimeRepairFeedback = False
                    End If

                    Continue For
                End If

                Select Case message.Role
                    Case ChatRole.System
                        ' System messages that begin with the chat-id tag are dropped entirely;
                        ' they neither join the system prompt nor supply report context.
                        If content.StartsWith("[[BRIDGIT_CHAT_ID:", StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If

                        ' A system message containing "Current opened report context:" is used as
                        ' report context instead of joining SystemPrompt. Any text before that
                        ' marker is discarded.
                        Dim currentContextBlock As String = ExtractCurrentReportContextFromSystemMessage(content)
                        If Not String.IsNullOrWhiteSpace(currentContextBlock) Then
                            ApplyCurrentReportContext(context, currentContextBlock)
                        Else
                            systemMessages.Add(content)
                        End If

                    Case ChatRole.User
                        ' Every user message clears the suppression flags, so only the last user
                        ' message's suppression survives the loop.
                        context.SuppressedRuntimeRepairFeedback = False
                        context.SuppressedRuntimeRepairFeedbackSummary = ""
                        context.ContinueAfterSuppressedRuntimeRepairFeedback = False
                        ' Hidden feedback takes one of three paths: voice handoff, suppressed
                        ' runtime feedback or repair feedback. Only the voice path updates
                        ' LatestUserMessage and adds a history line; the other two leave the
                        ' previous typed request as the latest one.
                        If content.Contains(HiddenFeedbackMarker, StringComparison.Ordinal) Then
                            Dim feedbackBody As String = content.Replace(HiddenFeedbackMarker, "").Trim()
                            Dim voiceWorkflowParsed As VoiceWorkflowHandoffParseResult = Nothing
                            ' For a handoff, LatestUserMessage and the history line use the
                            ' workflow request without its spoken section. The envelope's original
                            ' text prefers the spoken request and falls back to the workflow
                            ' request when none was given.
                            If TryParseVoiceWorkflowHandoff(feedbackBody, voiceWorkflowParsed) Then
                                context.LatestUserMessage = voiceWorkflowParsed.WorkflowRequest
                                context.IsVoiceWorkflowHandoff = True
                                context.IsRepairFeedback = False
                                context.RepairFeedback = ""
                                context.RepairAttemptCount = 0
                                ApplyTurnEnvelope(context,
                                                  "voice",
                                                  "voice_workflow_handoff",
                                                  If(String.IsNullOrWhiteSpace(voiceWorkflowParsed.OriginalSpokenUserRequest), voiceWorkflowParsed.WorkflowRequest, voiceWorkflowParsed.OriginalSpokenUserRequest),
                                                  voiceWorkflowParsed.WorkflowRequest,
                                                  voiceWorkflowParsed.OriginalSpokenUserRequest,
                                                  voiceWorkflowParsed.WorkflowAction,
                                                  voiceWorkflowParsed.CurrentOutputReferences,
                                                  voiceWorkflowParsed.HandoffKind,
                                                  voiceWorkflowParsed.RunTarget,
                                                  voiceWorkflowParsed.ContextDependency)
                                historyParts.Add($"User: {voiceWorkflowParsed.WorkflowRequest}")
                            ElseIf hooks IsNot Nothing AndAlso
                                   hooks.ShouldSuppressRuntimeRepairFeedback IsNot Nothing AndAlso
                                   hooks.ShouldSuppressRuntimeRepairFeedback.Invoke(context, feedbackBody, builderContext) Then
                                ' The hook receives the context, so it may write its own summary;
                                ' the default sentence is used only when it left the summary
                                ' blank. The envelope keeps whatever an earlier message set.
                                context.IsRepairFeedback = False
                                context.RepairFeedback = ""
                                context.RepairAttemptCount = 0
                                context.SuppressedRuntimeRepairFeedback = True
                                If String.IsNullOrWhiteSpace(context.SuppressedRuntimeRepairFeedbackSummary) Then
                                    context.SuppressedRuntimeRepairFeedbackSummary = "Runtime execution feedback was not routed to SQL repair."
                                End If
                            Else
                                ' RepairAttemptCount counts consecutive feedback messages, because
                                ' every ordinary typed message resets it to 0. For example typed,
                                ' feedback, feedback gives 2. RepairFeedback holds only the body
                                ' read by ReadFeedbackBody, while the envelope keeps the full body
                                ' under the "system" mode.
                                context.IsRepairFeedback = True
                                context.RepairAttemptCount += 1
                                context.RepairFeedback = ReportBuilderRuntimeRepairFeedbackService.ReadFeedbackBody(feedbackBody)
                                ApplyTurnEnvelope(context, "system", "repair_feedback", feedbackBody, feedbackBody, "")
                            End If
                        ElseIf hooks IsNot Nothing AndAlso
                               hooks.ShouldTreatUserMessageAsRuntimeRepairFeedback IsNot Nothing AndAlso
                               hooks.ShouldTreatUserMessageAsRuntimeRepairFeedback.Invoke(context, content, builderContext) Then
                            ' Typed text that the hook classes as runtime feedback becomes the
                            ' latest message and counts as a repair attempt, but like hidden
                            ' feedback it is not added to the history.
                            context.LatestUserMessage = content
                            context.IsVoiceWorkflowHandoff = False
                            context.IsRepairFeedback = True
                            context.RepairAttemptCount += 1
                            context.RepairFeedback = content
                            ApplyTurnEnvelope(context, "typed", "repair_feedback", content, content, "")
                        Else
                            ' Plain typed input resets repair state. Only this branch and the
                            ' voice handoff branch add "User:" lines, which the prior-message
                            ' helpers depend on.
                            context.LatestUserMessage = content
                            context.IsVoiceWorkflowHandoff = False
                            context.IsRepairFeedback = False
                            context.RepairFeedback = ""
                            context.RepairAttemptCount = 0
                            ApplyTurnEnvelope(context, "typed", "user_message", content, content, "")
                            historyParts.Add($"User: {content}")
                        End If

                    Case ChatRole.Assistant
                        ' Assistant messages only feed the history; they change no context state.
                        historyParts.Add($"Assistant: {content}")
                End Select
            Next
        End If

        ' Retained system messages are joined with a blank line between them.
        context.SystemPrompt = String.Join(vbCrLf & vbCrLf, systemMessages).Trim()
        ' These three values come only from the history lines, so feedback turns never show up in
        ' the transcript or as prior messages.
        context.ConversationTranscript = BuildBudgetedConversationTranscript(historyParts)
        context.PriorAssistantMessage = GetPriorAssistantMessage(historyParts)
        context.PriorSubstantiveUserMessage = GetPriorSubstantiveUserMessage(historyParts)

        ' Parsed from the final LatestUserMessage, which may be a voice workflow request or typed
        ' repair text as well as ordinary input.
        context.SlashCommand = ReportBuilderSlashCommandParser.TryParse(context.LatestUserMessage)

        ' Applied after the loop, so the stored report context overrides any block taken from a
        ' system message. Only fields whose labels appear are replaced, apart from
        ' CurrentReportContext itself.
        If Not String.IsNullOrWhiteSpace(builderContext?.CurrentReportContext) Then
            ApplyCurrentReportContext(context, builderContext.CurrentReportContext)
        End If

        ' Set only on non-repair turns that have a latest request while a rejected SQL correction
        ' is still stored.
        If Not context.IsRepairFeedback AndAlso
           builderContext IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(builderContext.PendingCorrectionRejectedSql) AndAlso
           Not String.IsNullOrWhiteSpace(context.LatestUserMessage) Then
            context.PendingRejectedSqlCorrectionExists = True
        End If

        ' Intent routing is restored only on repair turns.
        If context.IsRepairFeedback Then
            hooks?.RestoreIntentRouting?.Invoke(context, builderContext)
        End If

        ' Runs before HasCurrentSql is evaluated; without a HasCurrentSql hook, hasCurrentSql
        ' stays False.
        hooks?.EnsureWorkingContext?.Invoke(context)

        Dim hasCurrentSql As Boolean = False
        If hooks?.HasCurrentSql IsNot Nothing Then
            hasCurrentSql = hooks.HasCurrentSql.Invoke(context)
        End If

        ' The trace is initialized from the final state; report-context availability here means
        ' that CurrentReportContext is nonblank after both apply passes.
        ReportBuilderTraceCollector.Initialize(
            context.Trace,
            context.ChatId,
            context.ConnectionName,
            context.ViewName,
            context.LatestUserMessage,
            context.PriorSubstantiveUserMessage,
            context.PriorAssistantMessage,
            Not String.IsNullOrWhiteSpace(context.CurrentReportContext),
            hasCurrentSql,
            context.IsRepairFeedback,
            If(context.SlashCommand?.CommandName, ""),
            context.TurnEnvelope)

        Return context
    End Function

    ''' <summary>
    ''' A current report counts as available when stored context text, stored SQL or the
    ''' advanced-query flag is present. A visible result counts as available when either the last
    ''' workflow result text or its SQL is nonblank.
    ''' </summary>
    Private Shared Sub ApplyTurnEnvelopeRuntimeContext(context As ReportBuilderRequestContext, builderContext As BuilderChatContext)
        If context Is Nothing OrElse builderContext Is Nothing Then Return

        context.TurnEnvelope.UserRequestRevision = builderContext.LatestUserRequestRevision
        context.TurnEnvelope.CurrentReportAvailable =
            Not String.IsNullOrWhiteSpace(builderContext.CurrentReportContext) OrElse
            Not String.IsNullOrWhiteSpace(builderContext.CurrentReportQuerySql) OrElse
            builderContext.OpenedReportUsesAdvancedQuery
        context.TurnEnvelope.LatestVisibleResultAvailable =
            Not String.IsNullOrWhiteSpace(builderContext.LastWorkflowResultText) OrElse
            Not String.IsNullOrWhiteSpace(builderContext.LastWorkflowResultSql)
    End Sub

    ''' <summary>
    ''' Overwrites all the turn fields, so the last qualifying message wins. Values are trimmed, and
    ''' the action, handoff kind, run target and dependency are lowercased. Only Nothing maps the
    ''' action to "none"; an empty string from a missing contract line stays empty. References drop
    ''' blanks and are de-duplicated case-insensitively, keeping the first spelling.
    ''' </summary>
    Private Shared Sub ApplyTurnEnvelope(context As ReportBuilderRequestContext,
                                         interactionMode As String,
                                         inputKind As String,
                                         originalUserText As String,
                                         effectiveUserRequest As String,
                                         originalSpokenUserRequest As String,
                                         Optional workflowAction As String = "none",
                                         Optional currentOutputReferences As IEnumerable(Of String) = Nothing,
                                         Optional handoffKind As String = "",
                                         Optional runTarget As String = "",
                                         Optional contextDependency As String = "")
        If context Is Nothing Then Return

        context.TurnEnvelope.InteractionMode = If(interactionMode, "").Trim()
        context.TurnEnvelope.InputKind = If(inputKind, "").Trim()
        context.TurnEnvelope.OriginalUserText = If(originalUserText, "").Trim()
        context.TurnEnvelope.EffectiveUserRequest = If(effectiveUserRequest, "").Trim()
        context.TurnEnvelope.OriginalSpokenUserRequest = If(originalSpokenUserRequest, "").Trim()
        context.TurnEnvelope.WorkflowAction = If(workflowAction, "none").Trim().ToLowerInvariant()
        context.TurnEnvelope.CurrentOutputReferences = If(currentOutputReferences, Enumerable.Empty(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        context.TurnEnvelope.HandoffKind = If(handoffKind, "").Trim().ToLowerInvariant()
        context.TurnEnvelope.RunTarget = If(runTarget, "").Trim().ToLowerInvariant()
        context.TurnEnvelope.ContextDependency = If(contextDependency, "").Trim().ToLowerInvariant()
    End Sub

    ''' <summary>
    ''' Returns the text from the marker to the end, minus one trailing ``` fence. For example
    ''' "Intro Current opened report context:\n- Query source: x\n```" gives "Current opened report
    ''' context:\n- Query source: x". Without the marker it returns "".
    ''' </summary>
    Private Shared Function ExtractCurrentReportContextFromSystemMessage(text As String) As String
        Dim content As String = If(text, "").Trim()
        If String.IsNullOrWhiteSpace(content) Then
            Return ""
        End If

        Dim markerIndex As Integer = content.IndexOf("Current opened report context:", StringComparison.OrdinalIgnoreCase)
        If markerIndex < 0 Then
            Return ""
        End If

        Dim result As String = content.Substring(markerIndex).Trim()
        If result.EndsWith("```", StringComparison.Ordinal) Then
            result = result.Substring(0, result.Length - 3).Trim()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Yields the full legacy request text, including any "Original spoken user request:" section,
    ''' and fails when the handoff cannot be parsed or that text is blank.
    ''' </summary>
    Private Shared Function TryExtractVoiceWorkflowRequest(text As String, ByRef request As String) As Boolean
        Dim parsed As VoiceWorkflowHandoffParseResult = Nothing
        If Not TryParseVoiceWorkflowHandoff(text, parsed) Then
            request = ""
            Return False
        End If

        request = parsed.LegacyRequestText
        Return Not String.IsNullOrWhiteSpace(request)
    End Function

    ''' <summary>
    ''' The request text is split at the first "Original spoken user request:". For example "Show
    ''' sales\nOriginal spoken user request: show me sales" gives the workflow "Show sales" and the
    ''' spoken text "show me sales". Contract lines are searched in the whole input, not just the
    ''' request. parsed is still assigned when the result is False because the workflow part is
    ''' blank.
    ''' </summary>
    Private Shared Function TryParseVoiceWorkflowHandoff(text As String,
                                                         ByRef parsed As VoiceWorkflowHandoffParseResult) As Boolean
        parsed = Nothing

        Dim legacyRequestText As String = Nothing
        If Not TryExtractVoiceWorkflowRequestText(text, legacyRequestText) Then
            Return False
        End If

        Dim workflowRequest As String = legacyRequestText
        Dim originalSpokenUserRequest As String = ""
        Dim spokenMarker As Integer = legacyRequestText.IndexOf("Original spoken user request:", StringComparison.OrdinalIgnoreCase)
        If spokenMarker >= 0 Then
            workflowRequest = legacyRequestText.Substring(0, spokenMarker).Trim()
            originalSpokenUserRequest = legacyRequestText.Substring(spokenMarker + "Original spoken user request:".Length).Trim()
        End If

        parsed = New VoiceWorkflowHandoffParseResult() With {
            .LegacyRequestText = legacyRequestText,
            .WorkflowRequest = workflowRequest,
            .OriginalSpokenUserRequest = originalSpokenUserRequest,
            .WorkflowAction = ExtractVoiceWorkflowContractLine(text, "Workflow action:"),
            .CurrentOutputReferences = ParseVoiceWorkflowCurrentOutputReferences(ExtractVoiceWorkflowContractLine(text, "Current output references JSON:")),
            .HandoffKind = ExtractVoiceWorkflowContractLine(text, "Handoff kind:"),
            .RunTarget = ExtractVoiceWorkflowContractLine(text, "Run target:"),
            .ContextDependency = ExtractVoiceWorkflowContractLine(text, "Context dependency:")
        }
        Return Not String.IsNullOrWhiteSpace(parsed.WorkflowRequest)
    End Function

    ''' <summary>
    ''' Finds the first case-insensitive match of the label anywhere in the text and returns the
    ''' rest of that line, up to CR or LF. For example "Run target: Current\r\n" gives "Current". A
    ''' missing label gives "". Case is kept here and lowercased later by ApplyTurnEnvelope.
    ''' </summary>
    Private Shared Function ExtractVoiceWorkflowContractLine(text As String, label As String) As String
        Dim content As String = If(text, "")
        Dim labelIndex As Integer = content.IndexOf(label, StringComparison.OrdinalIgnoreCase)
        If labelIndex < 0 Then Return ""

        Dim valueStart As Integer = labelIndex + label.Length
        Dim lineEnd As Integer = content.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, valueStart)
        If lineEnd < 0 Then lineEnd = content.Length
        Return content.Substring(valueStart, lineEnd - valueStart).Trim()
    End Function

    ''' <summary>
    ''' Expects a JSON array of strings. Invalid JSON, a non-array value or a non-string element
    ''' ends in the catch and gives an empty list, and "null" also gives an empty list. Items are
    ''' trimmed, blanks removed and duplicates dropped case-insensitively, so ["A"," a ",""] gives
    ''' ["A"].
    ''' </summary>
    Private Shared Function ParseVoiceWorkflowCurrentOutputReferences(value As String) As List(Of String)
        If String.IsNullOrWhiteSpace(value) Then
            Return New List(Of String)()
        End If

        Try
            Dim parsed As List(Of String) = JsonSerializer.Deserialize(Of List(Of String))(value)
            If parsed Is Nothing Then
                parsed = New List(Of String)()
            End If
            Return parsed _
                .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                .Select(Function(item) item.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
        Catch
            Return New List(Of String)()
        End Try
    End Function

    Private Shared Function TryExtractVoiceWorkflowRequestText(text As String, ByRef request As String) As Boolean
        request = ""

        Dim content As String = If(text, "").Trim()
        If String.IsNullOrWhiteSpace(content) Then
            Return False
        End If

        Dim normalized As String = content _
            .Replace(HiddenFeedbackMarker, "") _
            .Replace(VoiceWorkflowHandoffMarker, "") _
            .Trim()
        ' The marker test uses the raw content, while the prefix test and the extraction use the
        ' text with both markers removed.
        If Not content.Contains(VoiceWorkflowHandoffMarker, StringComparison.Ordinal) AndAlso
           Not normalized.StartsWith("Voice-mode workflow handoff.", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim requestMarker As Integer = normalized.IndexOf("Workflow request:", StringComparison.OrdinalIgnoreCase)
        If requestMarker < 0 Then
            Return False
        End If

        ' Takes everything after the first "Workflow request:", then strips a leading ``` fence
        ' with an optional "text" tag and a trailing fence. For example "Workflow
        ' request:\n```text\nShow totals\n```" gives "Show totals".
        request = normalized.Substring(requestMarker + "Workflow request:".Length).Trim()
        If request.StartsWith("```", StringComparison.Ordinal) Then
            request = request.Substring(3).Trim()
            If request.StartsWith("text", StringComparison.OrdinalIgnoreCase) Then
                request = request.Substring(4).Trim()
            End If
        End If

        If request.EndsWith("```", StringComparison.Ordinal) Then
            request = request.Substring(0, request.Length - 3).Trim()
        End If

        Return Not String.IsNullOrWhiteSpace(request)
    End Function

    ''' <summary>
    ''' Each field is replaced only when its "- Label: value" line exists and parses, so absent
    ''' lines keep the registry or earlier values. Booleans use Boolean.TryParse, so "true" or
    ''' "False" are accepted and "yes" is ignored.
    ''' </summary>
    Private Shared Sub ApplyCurrentReportContext(context As ReportBuilderRequestContext, currentReportContext As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(currentReportContext) Then Return

        Dim querySource As String
        Dim usesAdvancedQuery As Boolean
        Dim hasEnabledParameters As Boolean

        context.CurrentReportContext = currentReportContext.Trim()

        querySource = ExtractCurrentReportLineValue(currentReportContext, "Query source")
        If Not String.IsNullOrWhiteSpace(querySource) Then
            context.CurrentOpenedReportSqlSource = querySource.Trim()
        End If

        If TryParseCurrentReportBoolean(currentReportContext,
                                        "Opened report uses advanced query",
                                        usesAdvancedQuery) Then
            context.OpenedReportUsesAdvancedQuery = usesAdvancedQuery
        End If

        If TryParseCurrentReportBoolean(currentReportContext,
                                        "Opened report has enabled parameters",
                                        hasEnabledParameters) Then
            context.OpenedReportHasEnabledParameters = hasEnabledParameters
        End If

        Dim enabledParameterNames As String = ExtractCurrentReportLineValue(currentReportContext,
                                                                            "Opened report enabled parameter names")
        If Not String.IsNullOrWhiteSpace(enabledParameterNames) Then
            ' "(none)" explicitly clears the list. Otherwise the names are split on commas,
            ' trimmed and de-duplicated case-insensitively, so "a, B, b" gives ["a","B"].
            If String.Equals(enabledParameterNames, "(none)", StringComparison.OrdinalIgnoreCase) Then
                context.OpenedReportEnabledParameterNames = New List(Of String)()
            Else
                context.OpenedReportEnabledParameterNames = enabledParameterNames _
                    .Split(","c) _
                    .Select(Function(item) item.Trim()) _
                    .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .ToList()
            End If
        End If

        Dim runMode As String = ExtractCurrentReportLineValue(currentReportContext, "Opened report run mode")
        If Not String.IsNullOrWhiteSpace(runMode) Then
            context.OpenedReportRunMode = runMode
        End If

        ' The lazy match stops at the first closing fence after the ```sql block that follows
        ' "Current report query:"; stored SQL is kept when there is no such block.
        Dim match As Match = Regex.Match(
            currentReportContext,
            "Current report query:\s*```sql\s*(?<sql>[\s\S]*?)\s*```",
            RegexOptions.IgnoreCase)

        If match.Success Then
            context.CurrentOpenedReportSql = match.Groups("sql").Value.Trim()
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the line is missing or the value is not a Boolean, leaving value unset
    ''' for the caller to ignore.
    ''' </summary>
    Private Shared Function TryParseCurrentReportBoolean(text As String,
                                                         label As String,
                                                         ByRef value As Boolean) As Boolean
        Dim rawValue As String = ExtractCurrentReportLineValue(text, label)
        If String.IsNullOrWhiteSpace(rawValue) Then Return False
        Return Boolean.TryParse(rawValue.Trim(), value)
    End Function

    ''' <summary>
    ''' Multiline and case-insensitive: the label must start a line after optional spaces and a "-"
    ''' bullet, and the first match wins. For example "  - Opened report run mode: manual " gives
    ''' "manual". The label is regex-escaped, so the characters in it match literally.
    ''' </summary>
    Private Shared Function ExtractCurrentReportLineValue(text As String, label As String) As String
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(label) Then Return ""

        Dim match As Match = Regex.Match(
            text,
            $"(?im)^\s*-\s*{Regex.Escape(label)}\s*:\s*(?<value>.+?)\s*$")

        If Not match.Success Then Return ""
        Return match.Groups("value").Value.Trim()
    End Function

    ''' <summary>
    ''' Every nonblank history line is kept in order, trimmed and joined with CRLF; an empty history
    ''' gives "".
    ''' </summary>
    Private Shared Function BuildBudgetedConversationTranscript(historyParts As IEnumerable(Of String)) As String
        If historyParts Is Nothing Then Return ""

        Dim parts As List(Of String) = historyParts _
            .Select(Function(item) If(item, "").Trim()) _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
            .ToList()

        If parts.Count = 0 Then
            Return ""
        End If

        Return String.Join(vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' Returns the newest "Assistant: " line without its prefix, or "" when there is none.
    ''' </summary>
    Private Shared Function GetPriorAssistantMessage(historyParts As IEnumerable(Of String)) As String
        If historyParts Is Nothing Then Return ""

        For Each item As String In historyParts.Reverse()
            If item Is Nothing Then Continue For

            If item.StartsWith("Assistant: ", StringComparison.Ordinal) Then
                Return item.Substring("Assistant: ".Length).Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' The newest nonblank user line is skipped as the current turn, and the first earlier
    ''' substantive one is returned. For example "hello", "build a sales report", "thanks" gives
    ''' "build a sales report". When the current turn was feedback, which has no history line, the
    ''' skipped line is actually the last typed request.
    ''' </summary>
    Private Shared Function GetPriorSubstantiveUserMessage(historyParts As IEnumerable(Of String)) As String
        If historyParts Is Nothing Then Return ""

        Dim skippedLatestUser As Boolean = False

        For Each item As String In historyParts.Reverse()
            If item Is Nothing Then Continue For
            If Not item.StartsWith("User: ", StringComparison.Ordinal) Then Continue For

            Dim candidate As String = item.Substring("User: ".Length).Trim()
            If String.IsNullOrWhiteSpace(candidate) Then
                Continue For
            End If

            If Not skippedLatestUser Then
                skippedLatestUser = True
                Continue For
            End If

            If Not IsSubstantiveUserMessage(candidate) Then
                Continue For
            End If

            Return candidate
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Lowercases the text, turns punctuation other than apostrophes into spaces and collapses
    ''' whitespace, then rejects exact greetings or acknowledgements. For example "Thank you!"
    ''' becomes "thank you" and is rejected, while "thanks, now add region" passes. Text made only
    ''' of punctuation is also rejected.
    ''' </summary>
    Private Shared Function IsSubstantiveUserMessage(content As String) As Boolean
        Dim normalized As String = If(content, "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return False

        normalized = Regex.Replace(normalized, "[^\p{L}\p{N}\s']", " ")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return False

        Return Not Regex.IsMatch(
            normalized,
            "^(?:hi|hello|hey|good morning|morning|good afternoon|good evening|thanks|thank you|ok|okay|sounds good)$",
            RegexOptions.IgnoreCase)
    End Function

End Class
