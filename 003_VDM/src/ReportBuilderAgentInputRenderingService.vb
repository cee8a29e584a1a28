' Builds the plain-text prompt inputs for each ReportBuilder agent stage: query summary,
' discovery, intent, intent recovery, answer, memory answer, planner and SQL repair. It also
' builds one local revision plan without any model call. Each builder assembles a List(Of String)
' of labeled sections and joins it with CRLF, so empty strings become blank separator lines.
' Context-dependent pieces come from optional delegates in the shared _callbacks object; every
' private wrapper checks its delegate and falls back to an empty string, False, "none", Nothing or
' a local default. Chat-scoped state is also read from two static registries keyed by ChatId.
' BuildIntentRecoveryInput embeds the complete BuildIntentInput output; otherwise the builders are
' independent and can be called in any order after construction.
Imports System.Text.Json

Friend NotInheritable Class ReportBuilderAgentInputRenderingService
    ''' <summary>
    ''' Holds every optional rendering delegate. The field itself is never Nothing after
    ''' construction, but any delegate inside it may be, which is why each wrapper below tests its
    ''' delegate before invoking it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderAgentInputRenderingCallbacks

    Public Sub New(callbacks As ReportBuilderAgentInputRenderingCallbacks)
        ' A Nothing argument is replaced by a fresh callbacks instance, so later member access on
        ' _callbacks needs no null check of its own.
        _callbacks = If(callbacks, New ReportBuilderAgentInputRenderingCallbacks())
    End Sub

    ''' <summary>
    ''' Produces three labeled sections: latest request, prior request and applied SQL. A section
    ''' header is written even when its value is empty. For example, with a null context and sql
    ''' "SELECT 1", the two request lines are blank and the text ends with "Applied SQL:" followed
    ''' by "SELECT 1".
    ''' </summary>
    Friend Function BuildQuerySummaryInput(context As ReportBuilderRequestContext, sql As String) As String
        Dim parts As New List(Of String)
        parts.Add("Latest user request:")
        ' If(context?.X, "") turns both a null context and a null property into "" before Trim, so
        ' no NullReferenceException is possible here.
        parts.Add((If(context?.LatestUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Prior user request or report context:")
        parts.Add((If(context?.PriorSubstantiveUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Applied SQL:")
        parts.Add((If(sql, "")).Trim())
        ' The final Trim removes the trailing CRLF that an empty last value would leave, so a
        ' blank sql ends the text at "Applied SQL:".
        Return String.Join(vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' Order is fixed goal text, the three conversation slots, and runtime context with all four
    ''' flags on. Then come optional blocks (workspace handoff, task frame, report summary, working
    ''' context), each preceded by a blank line only when it has content. A fixed discipline block
    ''' closes the text.
    ''' </summary>
    Friend Function BuildReportDiscoveryInput(context As ReportBuilderRequestContext) As String
        Dim parts As New List(Of String)
        parts.Add("Discovery goal:")
        parts.Add("Help Bridgit shape the user's report request before routing to downstream ReportBuilder agents.")
        parts.Add("")
        parts.Add("Latest user request:")
        parts.Add((If(context?.LatestUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Prior substantive user request:")
        parts.Add((If(context?.PriorSubstantiveUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Most recent assistant message:")
        parts.Add((If(context?.PriorAssistantMessage, "")).Trim())
        parts.Add("")
        ' Positional arguments map to includeKnowledge, includeSystemPrompt, includeCurrentReport
        ' and includeConversationBridge. When no runtime callback is set, this adds an empty line
        ' that the surrounding blank lines absorb.
        parts.Add(BuildRuntimeContext(context, True, True, True, True, "Report Discovery Agent"))
        ' The ?. check short-circuits for a null context, so inside the block context is known to
        ' be non-null.
        If context?.PendingWorkspaceHandoff IsNot Nothing Then
            parts.Add("")
            parts.Add(context.PendingWorkspaceHandoff.BuildPromptSummary())
        End If

        Dim taskFramePrompt As String = BuildConversationTaskFramePrompt(context)
        If Not String.IsNullOrWhiteSpace(taskFramePrompt) Then
            parts.Add("")
            parts.Add(taskFramePrompt)
        End If

        ' includeCodeBlocks:=True keeps fenced blocks in the discovery summary, unlike the intent
        ' input, which strips them and shows current SQL in its own fence.
        Dim currentReportSummary As String = BuildCompactCurrentReportSummary(If(context?.CurrentReportContext, ""), includeCodeBlocks:=True)
        If Not String.IsNullOrWhiteSpace(currentReportSummary) Then
            parts.Add("")
            parts.Add("Short current report summary:")
            parts.Add(currentReportSummary)
        End If

        Dim workingContextPrompt As String = BuildWorkingContextPrompt(context, "Report Discovery Agent")
        If Not String.IsNullOrWhiteSpace(workingContextPrompt) Then
            parts.Add("")
            parts.Add(workingContextPrompt)
        End If

        parts.Add("")
        parts.Add("Discovery handoff discipline:")
        parts.Add("- Ask one natural follow-up only when the answer would materially change the report.")
        parts.Add("- Otherwise produce a self-contained effectiveUserRequest for the existing Intent Agent and ReportBuilder workflow.")
        parts.Add("- Preserve user-provided report details exactly; do not convert the handoff into SQL.")
        parts.Add("- Keep userFacingReply business-friendly and avoid internal prompt, trace, agent, and SQL narration.")
        Return String.Join(vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' All pending-state values are resolved first, because they feed both the flag lines and the
    ''' optional blocks further down. The text then runs through identity, conversation, flags,
    ''' pending states, optional observation and host status, task frame, the fixed contract, slash
    ''' help, optional voice and slash directive blocks, summary, working context, current SQL,
    ''' clarification, rejected correction and saved examples. The unbounded-query modal block is
    ''' appended last.
    ''' </summary>
    Friend Function BuildIntentInput(context As ReportBuilderRequestContext) As String
        Dim pendingSql As String = ResolvePendingUnboundedRunSql(context)
        Dim approvedUnboundedSql As String = ResolveApprovedUnboundedSql(context)
        Dim pendingClarification As String = (If(context?.PendingQueryClarificationQuestion, "")).Trim()
        Dim pendingRejectedCorrectionContext As BuilderChatContext = ResolvePendingRejectedSqlCorrectionContext(context)
        Dim hasPendingRejectedCorrection As Boolean = pendingRejectedCorrectionContext IsNot Nothing
        Dim currentModificationSql As String = ResolveCurrentSqlForModification(context)
        ' hasCurrentSql is True only when the read-only check callback exists and approves the
        ' resolved SQL. Without that callback the routing SQL fence below is never emitted.
        Dim hasCurrentSql As Boolean = LooksLikeReadOnlySql(currentModificationSql)
        Dim latestSuccessfulQueryCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        ' The AndAlso chain calls TryPeek only for a non-blank ChatId. A capture counts only with
        ' at least one result row and a validation timestamp. For example, a capture with
        ' ResultRowCount 0 yields False even though the registry returned one.
        Dim hasPendingSuccessfulQuerySaveFeedback As Boolean =
            context IsNot Nothing AndAlso
            Not String.IsNullOrWhiteSpace(context.ChatId) AndAlso
            ReportBuilderPendingSuccessfulQueryRegistry.TryPeek(context.ChatId, latestSuccessfulQueryCapture) AndAlso
            latestSuccessfulQueryCapture IsNot Nothing AndAlso
            latestSuccessfulQueryCapture.ResultRowCount > 0 AndAlso
            latestSuccessfulQueryCapture.ValidatedAtUtc.HasValue
        Dim hasActiveSavedExampleList As Boolean = HasActiveSavedExampleSelectionContext(context)
        Dim parts As New List(Of String)
        ' Header values are trimmed, and a null context still prints the labels with empty values,
        ' e.g. "Connection profile: ".
        parts.Add($"Connection profile: {(If(context?.ConnectionName, "")).Trim()}")
        parts.Add($"Active report/view: {(If(context?.ViewName, "")).Trim()}")
        parts.Add($"Bridgit workspace: {(If(context?.WorkspaceId, "")).Trim()}")
        parts.Add("")
        parts.Add("Latest user request:")
        parts.Add((If(context?.LatestUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Prior substantive user request:")
        parts.Add((If(context?.PriorSubstantiveUserMessage, "")).Trim())
        parts.Add("")
        parts.Add("Most recent assistant message:")
        parts.Add((If(context?.PriorAssistantMessage, "")).Trim())
        parts.Add("")
        parts.Add("Current opened report flags:")
        ' Boolean values interpolate as "True" or "False", which is the literal text the intent
        ' model receives for each flag.
        parts.Add($"- hasSql: {hasCurrentSql}")
        parts.Add($"- sqlSource: {ResolveCurrentSqlSourceLabel(context)}")
        ' context?.Flag yields a nullable Boolean. If(..., False) maps both a null context and a
        ' missing value to False.
        parts.Add($"- usesAdvancedQuery: {If(context?.OpenedReportUsesAdvancedQuery, False)}")
        parts.Add($"- hasEnabledParameters: {If(context?.OpenedReportHasEnabledParameters, False)}")
        ' A missing or empty parameter-name list renders "(none)"; otherwise the names are joined
        ' with ", ", e.g. {"StartDate","EndDate"} gives "StartDate, EndDate".
        parts.Add($"- enabledParameterNames: {If(If(context?.OpenedReportEnabledParameterNames, New List(Of String)()).Count = 0, "(none)", String.Join(", ", If(context?.OpenedReportEnabledParameterNames, New List(Of String)())))}")
        parts.Add($"- runMode: {(If(context?.OpenedReportRunMode, "")).Trim()}")
        parts.Add($"- composerOptionsAvailable: {If(context?.ReportBuilderComposerOptionsAvailable, False)}")
        parts.Add($"- autoRunEnabled: {If(context?.ReportBuilderAutoRunEnabled, False)}")
        parts.Add($"- previewChangesEnabled: {If(context?.ReportBuilderPreviewChangesEnabled, False)}")
        parts.Add("")
        parts.Add("Pending states:")
        parts.Add($"- pendingUnboundedSqlExists: {Not String.IsNullOrWhiteSpace(pendingSql)}")
        parts.Add($"- approvedUnboundedSqlExists: {Not String.IsNullOrWhiteSpace(approvedUnboundedSql)}")
        ' True only when approved unbounded SQL and the opened report SQL are both non-blank. The
        ' two texts are not compared with each other.
        parts.Add($"- approvedUnboundedAppliesToCurrentSql: {(Not String.IsNullOrWhiteSpace(approvedUnboundedSql) AndAlso Not String.IsNullOrWhiteSpace(context?.CurrentOpenedReportSql))}")
        parts.Add($"- pendingQueryClarificationExists: {Not String.IsNullOrWhiteSpace(pendingClarification)}")
        parts.Add($"- pendingSuccessfulQuerySaveFeedbackExists: {hasPendingSuccessfulQuerySaveFeedback}")
        parts.Add($"- pendingRejectedQueryCorrectionExists: {hasPendingRejectedCorrection}")
        parts.Add($"- savedExamplesListExists: {hasActiveSavedExampleList}")
        ' The observation summary is followed by a currency line from IsCurrentForSql: no value
        ' gives "unknown", True gives "current", False gives "stale". Only the stale case adds the
        ' extra rerun instruction.
        If context?.LastResultObservation IsNot Nothing Then
            parts.Add("")
            parts.Add(context.LastResultObservation.BuildPromptSummary(40))
            Dim observationCurrency As Boolean? = BridgitResultObservationService.IsCurrentForSql(context.LastResultObservation, context.CurrentOpenedReportSql)
            parts.Add($"- Observation currency for current SQL: {If(Not observationCurrency.HasValue, "unknown", If(observationCurrency.Value, "current", "stale"))}")
            If observationCurrency.HasValue AndAlso Not observationCurrency.Value Then
                parts.Add("- Route questions about current result characteristics with the understanding that the available observation is stale and a new run is required before making current-result claims.")
            End If
        End If

        ' Host workflow status is appended directly, without the blank separator line that the
        ' other optional sections add first.
        Dim hostWorkflowStatus As String = BuildHostWorkflowStatusContext(context)
        If Not String.IsNullOrWhiteSpace(hostWorkflowStatus) Then
            parts.Add(hostWorkflowStatus)
        End If

        Dim taskFramePrompt As String = BuildConversationTaskFramePrompt(context)
        If Not String.IsNullOrWhiteSpace(taskFramePrompt) Then
            parts.Add("")
            parts.Add(taskFramePrompt)
        End If

        ' The intent diagnostic contract is constant text, emitted identically on every call
        ' regardless of context.
        parts.Add("")
        parts.Add("Intent diagnostic contract:")
        parts.Add("- pendingStateTarget values: none, pending_unbounded_sql, pending_query_clarification, saved_example_selection, prior_schema_results.")
        parts.Add("- isReplyToPendingQuestion should reflect whether the latest turn answers active modal state.")
        parts.Add("- requiresSchemaLookup should be true when the next stage needs live schema grounding.")
        parts.Add("- userCorrectionTarget values: none, schema_object, current_sql, saved_example, parameter_value.")
        parts.Add("- savedExampleReferenceKind values: none, numbered_selection, collective_reference, search_request.")
        parts.Add("- savedExampleDisposition values: none, review_only, apply_sql, adapt_as_guidance, run_existing. Use it to choose what happens after a saved example is retrieved.")
        parts.Add("- savedExampleSourceKind values: all, example_report, successful_query. Use successful_query when the user asks to count, list, or inspect Successful Queries specifically; use example_report when they ask for Example Reports specifically; use all when both or neither source type is explicitly scoped.")
        parts.Add("- For saved-example search requests, set savedExampleMode=search and put the model-normalized business topic, exact requested name, and useful semantic alternatives in savedExampleSearchText. Preserve user-visible words as words; do not collapse a natural-language title into an underscored identifier unless the user actually supplied that identifier.")
        parts.Add("- For saved-example search requests, prefer a broad first-pass semantic search over a single exact-name lookup when the user says related to, broadly, might be called, or similar uncertainty.")
        parts.Add("- currentSqlEditKind values: none, add_filter, remove_filter, add_column, remove_column, change_sort, change_grouping, format, run_existing.")
        parts.Add("- Use currentSqlEditKind=remove_column when the latest request removes an output column, SELECT projection, calculated field, metadata note column, or displayed field from current SQL. Do not use remove_filter unless the request removes WHERE criteria.")
        parts.Add("- currentSqlEditKind=format means the user explicitly asked to reformat, pretty-print, clean up, beautify, or improve readability of the current SQL without changing result shape.")
        parts.Add("- safetyDecisionIntent values: none, preview_sample, add_filters, run_full, decline.")
        parts.Add("- stateAction values: standalone, continue_task, answer_side_question, resume_pending, switch_task, close_pending.")
        parts.Add("- Use answer_side_question when the user asks a side question that should not discard the active objective or pending clarification.")
        parts.Add("- Use resume_pending when the user answers any active pending state, even if the immediately prior assistant message was a side answer.")
        parts.Add("- Use switch_task only when the latest request clearly starts a different objective.")
        parts.Add("- schemaMappingActions should list explicit latest-turn replacement/removal decisions for prior resolved schema mappings. Use action=replace or action=remove, and use sourceLabel from the working context mapping being superseded.")
        ' The slash-command inventory is added to every intent input, whether or not the user
        ' typed a slash command. The directive section below appears only for an actual parsed
        ' command.
        AppendAvailableSlashCommandContext(parts)
        ' The voice block requires a non-null context flagged as a voice handoff. Missing envelope
        ' fields render as "none" for workflowAction and as empty text for the others.
        If context IsNot Nothing AndAlso
           context.IsVoiceWorkflowHandoff Then
            parts.Add("")
            parts.Add("Voice workflow handoff routing:")
            parts.Add($"- workflowAction: {If(context.TurnEnvelope?.WorkflowAction, "none")}")
            parts.Add($"- handoffKind: {If(context.TurnEnvelope?.HandoffKind, "")}")
            parts.Add($"- runTarget: {If(context.TurnEnvelope?.RunTarget, "")}")
            parts.Add($"- contextDependency: {If(context.TurnEnvelope?.ContextDependency, "")}")
            ' OrElse short-circuits, so Count is read only when the reference list exists. A
            ' missing or empty list renders "(none)".
            parts.Add($"- currentOutputReferences: {If(context.TurnEnvelope?.CurrentOutputReferences Is Nothing OrElse context.TurnEnvelope.CurrentOutputReferences.Count = 0, "(none)", String.Join(", ", context.TurnEnvelope.CurrentOutputReferences))}")
            parts.Add("- The latest user request is the shaped voice workflow request. Treat it as authoritative over prior chat run commands and over the raw spoken transcript.")
            parts.Add("- Treat workflowAction and currentOutputReferences as structured model evidence, not prose to reinterpret. When workflowAction=modify_current_query and current SQL exists, route queryAction=modify_current and include every currentOutputReference in evidenceCurrentSqlDependencies.")
            parts.Add("- When workflowAction=resume_pending_query, require pendingQueryClarificationExists=true, set isReplyToPendingQuestion=true and stateAction=resume_pending, restore the stored pending queryAction, and merge the shaped latest answer into the pending effective request. This is a continuation before current SQL exists, not modify_current and not a separate new task.")
            parts.Add("- Do not change a referenced current output to another physical schema field unless the latest user request explicitly asks for replacement and schemaMappingActions records action=replace.")
            parts.Add("- Do not infer a /run command from a voice handoff unless the ReportBuilder slash command directive section above is present.")
            parts.Add("- If the shaped voice request says Voice-directed pasted input task and Paste handling mode: review_first, route it as a review/answer turn only: intent=answer, queryAction=none, openedReportAction=none, pendingUnboundedAction=none, memoryAction=none, workflowPath=answer, latestTurnDisposition=answer_request, and requiresSchemaLookup=false. Do not start schema lookup, SQL generation, report modification, or run routing from the pasted content unless the user asks for that action in a later turn.")
            parts.Add("- If the shaped voice request says Voice-directed pasted input task and Paste handling mode: action_request, route from the voice model's spoken task plus the pasted content as the explicit report action request.")
            parts.Add("- If the shaped voice request asks to revise, update, add, remove, change, fix, or otherwise alter the current query/report SQL, route queryAction=modify_current, workflowPath=modify_current_sql, userGoal=revise, and userCorrectionTarget=current_sql.")
            parts.Add("- If that same revision request also asks to run or execute after the change is done, keep queryAction=modify_current and set openedReportAction=run as the post-apply run signal. Do not collapse it to run_opened_report or run_current_sql.")
        End If

        ' The directive is emitted only for a parsed slash command. argumentText appears only when
        ' non-blank, and previewRowCount only when positive.
        If context IsNot Nothing AndAlso
           context.SlashCommand IsNot Nothing AndAlso
           context.SlashCommand.IsSlashCommand Then
            parts.Add("")
            parts.Add("ReportBuilder slash command directive:")
            ' The command name is trimmed and prefixed with "/", so a null name renders just "/".
            parts.Add($"- command: /{If(context.SlashCommand.CommandName, "").Trim()}")
            parts.Add($"- known: {context.SlashCommand.IsKnownCommand}")
            parts.Add($"- valid: {context.SlashCommand.IsValid}")
            parts.Add($"- normalizedAction: {If(context.SlashCommand.NormalizedAction, "").Trim()}")
            If Not String.IsNullOrWhiteSpace(context.SlashCommand.ArgumentText) Then
                parts.Add($"- argumentText: {context.SlashCommand.ArgumentText.Trim()}")
            End If

            If context.SlashCommand.PreviewRowCount > 0 Then
                parts.Add($"- previewRowCount: {context.SlashCommand.PreviewRowCount}")
            End If

            parts.Add("- Treat this directive as explicit latest-turn routing evidence. Do not treat the slash command token itself as part of the business request.")
            ' Matching is trimmed and case-insensitive, so "Memory" and " memory " both add the
            ' memoryAction note.
            If String.Equals(If(context.SlashCommand.CommandName, "").Trim(), "memory", StringComparison.OrdinalIgnoreCase) Then
                parts.Add("- For /memory, choose memoryAction from the full latest request and argument text, not from normalizedAction alone.")
            End If
        End If

        ' Fenced code is stripped from this summary because current SQL, when read-only, is shown
        ' separately in its own fence further down.
        Dim currentReportSummary As String = BuildCompactCurrentReportSummary(If(context?.CurrentReportContext, ""), includeCodeBlocks:=False)
        If Not String.IsNullOrWhiteSpace(currentReportSummary) Then
            parts.Add("")
            parts.Add("Short current report summary:")
            parts.Add(currentReportSummary)
        End If

        Dim workingContextPrompt As String = BuildWorkingContextPrompt(context, "Intent Agent")
        If Not String.IsNullOrWhiteSpace(workingContextPrompt) Then
            parts.Add("")
            parts.Add(workingContextPrompt)
        End If

        ' Uses the same text that was tested by LooksLikeReadOnlySql, so the fenced SQL is exactly
        ' what set hasSql to True.
        If hasCurrentSql Then
            parts.Add("")
            parts.Add("Current SQL context for routing:")
            parts.Add("```sql")
            parts.Add(currentModificationSql)
            parts.Add("```")
        End If

        ' pendingClarification was read through context?., so a non-blank value implies context is
        ' non-null, and the direct context accesses in this block cannot fail on a null context.
        If Not String.IsNullOrWhiteSpace(pendingClarification) Then
            parts.Add("")
            parts.Add("Pending query clarification state:")
            parts.Add("- A previous Query Planner Agent turn asked this blocking clarification while building or modifying a report query.")
            parts.Add("- This is modal handoff state: if the latest user reply directly answers the prior assistant question, resume the pending query action instead of routing as schema or answer.")
            parts.Add("- Merge the user's clarification into effectiveUserRequest so downstream planner and SQL builder stages receive a self-contained query request.")
            parts.Add($"- pendingQueryAction: {(If(context.PendingQueryClarificationAction, "")).Trim()}")
            parts.Add("Pending effective query request:")
            parts.Add((If(context.PendingQueryClarificationEffectiveRequest, "")).Trim())
            ' The planner summary line pair is optional and appears only when the stored summary
            ' is non-blank.
            If Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationPlannerSummary) Then
                parts.Add("Pending planner summary:")
                parts.Add(context.PendingQueryClarificationPlannerSummary.Trim())
            End If

            parts.Add("Pending clarification question:")
            parts.Add(pendingClarification)
        End If

        ' hasPendingRejectedCorrection is True only when the resolver returned an object, so the
        ' correction fields below are read from a non-null context object.
        If hasPendingRejectedCorrection Then
            parts.Add("")
            parts.Add("Pending rejected-query correction state:")
            parts.Add("- The user clicked thumbs down on the latest validated ReportBuilder SQL.")
            parts.Add("- Decide whether the latest message supplies actionable correction feedback, cancels the accidental rejection, or starts/continues another task.")
            parts.Add("- Set rejectedQueryFeedbackAction=repair only when the latest message gives a substantive change, defect, or correction for the rejected SQL.")
            parts.Add("- Set rejectedQueryFeedbackAction=cancel when the latest message says or implies the thumbs-down was accidental, the query was acceptable, or no correction is being supplied.")
            parts.Add("- Set rejectedQueryFeedbackAction=none when the latest message is unrelated to that rejected SQL and route the turn normally.")
            parts.Add("Original rejected query request:")
            parts.Add((If(pendingRejectedCorrectionContext.PendingCorrectionOriginalRequest, "")).Trim())
            parts.Add("Rejected SQL under review:")
            parts.Add("```sql")
            parts.Add((If(pendingRejectedCorrectionContext.PendingCorrectionRejectedSql, "")).Trim())
            parts.Add("```")
        End If

        ' The summary comes from a callback and is "" without one. The numbered-selection
        ' instructions are added only alongside a non-empty list.
        Dim lastSavedExampleSummary As String = BuildLastSavedExampleReferenceSummary(context)
        If Not String.IsNullOrWhiteSpace(lastSavedExampleSummary) Then
            parts.Add("")
            parts.Add("Last shown saved examples:")
            parts.Add(lastSavedExampleSummary)
            parts.Add("- If the latest request naturally refers to one of these numbers or says that numbered item looks good, retrieve that saved example SQL for review when the user asks to pull, use, show, select, load, query, or review it.")
            parts.Add("- Resolve descriptive references such as 'the February one' semantically against these visible titles. Put each selected item in evidenceSelectedExamples using the exact visible 'number: title' text. For a retrieve_saved_example turn against this list, return an exact visible reference or ask a clarification; do not leave the selection empty and continue retrieval. When an ordinal conflicts with a specific visible title, prefer the specific title evidence.")
        End If

        ' Everything so far forms the shared context. It is trimmed and returned unchanged when no
        ' pending unbounded SQL exists.
        Dim sharedContext As String = String.Join(vbCrLf, parts).Trim()
        If String.IsNullOrWhiteSpace(pendingSql) Then
            Return sharedContext
        End If

        ' The modal block reads context directly, so it relies on context being non-null whenever
        ' the pending-SQL callback returns text. The leading "" entry supplies the blank line that
        ' separates this block from the shared context.
        Dim modalParts As New List(Of String) From {
            "",
            "Pending unbounded query state:",
            "- A previously generated query is awaiting user direction because it has no top-level filter criteria or row limit.",
            "- This is a modal state: resolve it before normal answer handling unless the latest user request clearly starts an unrelated task.",
            "- Valid decisions are: add filters first, preview a limited sample, or run the full unfiltered SQL.",
            "- If the reply declines the suggested filter/sample mitigations, treat that as choosing to run the full unfiltered SQL.",
            "- If the user replies with only a bare affirmative to a multiple-option safety question, ask which option they want.",
            "- For run-full approval, return intent=query, queryAction=run_current_sql, pendingUnboundedAction=run_full.",
            $"- Opened report uses Advanced Query: {context.OpenedReportUsesAdvancedQuery}",
            $"- Opened report run mode: {(If(context.OpenedReportRunMode, "")).Trim()}",
            "Pending SQL:",
            "```sql",
            pendingSql,
            "```"
        }
        ' Joining the trimmed shared context and the modal text with CRLF, where the modal text
        ' begins with an empty line, yields exactly one blank line between them. The outer Trim
        ' then drops any trailing whitespace.
        Return String.Join(vbCrLf, {sharedContext, String.Join(vbCrLf, modalParts)}).Trim()
    End Function

    ''' <summary>
    ''' Embeds the full BuildIntentInput text under "Latest routing context". Every section of the
    ''' intent input therefore appears inside the recovery prompt, preceded by the trigger details
    ''' and the original payload as JSON.
    ''' </summary>
    Friend Function BuildIntentRecoveryInput(context As ReportBuilderRequestContext,
                                             triggerReasonCode As String,
                                             triggerSummary As String,
                                             originalPayload As IntentAgentPayload,
                                             resolvedIntent As String,
                                             routingOverrideReason As String) As String
        ' "{}" remains the rendered payload whenever serialization throws. The empty Catch
        ' discards any exception so an unserializable payload cannot stop the prompt from being
        ' built.
        Dim serializedOriginal As String = "{}"
        Try
            ' Indented output keeps the payload readable inside the ```json fence. A Nothing
            ' payload serializes as the JSON literal null.
            serializedOriginal = JsonSerializer.Serialize(originalPayload, New JsonSerializerOptions With {.WriteIndented = True})
        Catch
        End Try

        Dim parts As New List(Of String) From {
            "Recovery trigger:",
            $"- reasonCode: {(If(triggerReasonCode, "")).Trim()}",
            $"- summary: {(If(triggerSummary, "")).Trim()}",
            "",
            "Original normalized routing:",
            $"- resolvedIntent: {(If(resolvedIntent, "")).Trim()}",
            $"- routingOverrideReason: {(If(routingOverrideReason, "")).Trim()}",
            "```json",
            serializedOriginal,
            "```",
            "",
            "Latest routing context:",
            BuildIntentInput(context)
        }

        ' Working context is requested under the "Intent Recovery Agent" stage name and added
        ' after the embedded intent text, which carries its own working context under the "Intent
        ' Agent" stage name.
        Dim workingContextPrompt As String = BuildWorkingContextPrompt(context, "Intent Recovery Agent")
        If Not String.IsNullOrWhiteSpace(workingContextPrompt) Then
            parts.Add("")
            parts.Add(workingContextPrompt)
        End If

        parts.Add("")
        parts.Add("Recovery discipline:")
        parts.Add("- Choose continue_original when the original route is safe and coherent.")
        parts.Add("- Choose use_recovered_intent only when the route must be corrected before workflow execution.")
        parts.Add("- Choose ask_clarification only when one user answer is necessary to avoid guessing.")
        parts.Add("- Choose answer_only only when no ReportBuilder workflow mutation should happen.")
        parts.Add("- If the latest request asks to apply, add, join, remove, revise, or update the current report/query using a prior schema result, recover to query + modify_current_sql instead of schema_lookup.")
        parts.Add("- Do not generate SQL or approve execution; return routing fields only.")
        Return String.Join(vbCrLf, parts).Trim()
    End Function

    ''' <summary>
    ''' Optionally drops fenced code, then keeps only trimmed, non-blank lines that start with "- "
    ''' or contain "SQL" or "Query" in any case. For example, "Report: Sales", "- Rows: 10", "Uses
    ''' SQL view" becomes "- Rows: 10" and "Uses SQL view". If nothing matches, the possibly
    ''' code-stripped text is returned whole. Nothing or blank input returns "".
    ''' </summary>
    Friend Function BuildCompactCurrentReportSummary(currentReportContext As String, Optional includeCodeBlocks As Boolean = True) As String
        Dim result As String
        Dim summaryContext As String = (If(currentReportContext, "")).Trim()
        If String.IsNullOrWhiteSpace(summaryContext) Then
            result = ""
        Else
            If Not includeCodeBlocks Then
                Dim withoutCode As New List(Of String)
                Dim inCodeBlock As Boolean = False
                ' CRLF is listed before LF so a Windows line break is not split into two lines.
                For Each line In summaryContext.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                    ' Each fence line flips the in-block flag and is itself dropped. TrimStart
                    ' lets indented fences and fences with a language tag count, and an unclosed
                    ' fence drops every following line.
                    If line.TrimStart().StartsWith("```", StringComparison.Ordinal) Then
                        inCodeBlock = Not inCodeBlock
                    ElseIf Not inCodeBlock Then
                        withoutCode.Add(line)
                    End If
                Next
                summaryContext = String.Join(vbCrLf, withoutCode).Trim()
            End If

            Dim lines = summaryContext _
                .Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None) _
                .Select(Function(line) line.Trim()) _
                .Where(Function(line) Not String.IsNullOrWhiteSpace(line)) _
                .Where(Function(line) line.StartsWith("- ", StringComparison.Ordinal) OrElse
                                      line.IndexOf("SQL", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                      line.IndexOf("Query", StringComparison.OrdinalIgnoreCase) >= 0) _
                .ToList()
            ' When the filter keeps no line, the whole summary is returned rather than an empty
            ' string, so a plain report description still reaches the prompt.
            If lines.Count = 0 Then
                result = summaryContext
            Else
                result = String.Join(vbCrLf, lines)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Picks one of three guidance texts. Without schema it uses the direct-answer text. With
    ''' schema it uses the ambiguous-discovery text when RequestKind, trimmed, equals
    ''' "ambiguous_information" in any case, and the schema-oriented text otherwise.
    ''' </summary>
    Friend Function BuildAnswerInput(context As ReportBuilderRequestContext,
                                     intentSummary As String,
                                     schemaSummary As String,
                                     usesSchema As Boolean) As String
        Dim effectiveRequest As String = BuildEffectiveTaskRequest(context)
        Dim modeGuidance As String = If(usesSchema,
            If(String.Equals((If(context?.RequestKind, "")).Trim(), "ambiguous_information", StringComparison.OrdinalIgnoreCase),
                "The latest request is ambiguous information discovery, not an explicit schema request. Synthesize Example Reports, Successful Queries, saved guidance, current context, and live schema holistically. Use schema details internally without naming tables, fields, identifiers, or schema alternatives in the answer. Describe the strongest saved match by business purpose and ask one focused business clarification only if the intended result remains unresolved.",
                "The latest request is schema-oriented. Answer from the supplied local knowledge, current report context, and live schema context."),
            "The latest request should be answered directly without executable SQL, grounded in retrieved local knowledge first.")
        Dim parts As New List(Of String) From {
            modeGuidance,
            $"Request kind: {If(context?.RequestKind, "other")}",
            $"Intent summary: {NormalizeSummary(intentSummary, "No intent summary was provided.")}",
            $"Effective task request: {effectiveRequest}",
            "",
            BuildRuntimeContext(context,
                                ShouldIncludeAnswerKnowledgeContext(context, intentSummary, usesSchema),
                                includeSystemPrompt:=True,
                                includeCurrentReport:=True,
                                includeConversationBridge:=True,
                                stageName:=If(usesSchema, "Schema Answer Agent", "Answer Agent"))
        }

        Dim hostWorkflowStatus As String = BuildHostWorkflowStatusContext(context)
        ' As in the intent input, host status is appended without a preceding blank line.
        If Not String.IsNullOrWhiteSpace(hostWorkflowStatus) Then parts.Add(hostWorkflowStatus)

        ' The scope contract only makes sense alongside live schema results, so it is limited to
        ' schema-backed answers.
        If usesSchema Then
            parts.Add("")
            parts.Add("Schema retrieval scope contract:")
            parts.Add("- Treat each live schema context block's delivery mode and scope notes as authoritative for how exhaustive that result is.")
            parts.Add("- Focused, token-ranked, selected, compacted, or prompt-budget-limited schema blocks may omit real tables or columns outside the selected subset.")
            parts.Add("- When the user insists an object, field, alias, or concept exists but it is not present in a limited result, say the current lookup did not surface it and route the next step toward a broader or more exact local schema lookup.")
            parts.Add("- Only treat absence as authoritative for the scope explicitly marked full, complete, or exact in the live schema context.")
        End If
        AppendAvailableSlashCommandContext(parts)
        ' The schema summary is added only when usesSchema is True and the summary is non-blank.
        ' It comes after the slash-command inventory.
        If usesSchema AndAlso Not String.IsNullOrWhiteSpace(schemaSummary) Then
            parts.Add("")
            parts.Add("Live schema context:")
            parts.Add(schemaSummary.Trim())
        End If
        ' Explain context is added only when the explain-command check returns True and its
        ' builder produces non-blank text.
        If IsExplainSlashCommand(context) Then
            Dim reportOrQueryContext As String = BuildExplainCurrentReportOrQueryContext(context)
            If Not String.IsNullOrWhiteSpace(reportOrQueryContext) Then
                parts.Add("")
                parts.Add(reportOrQueryContext)
            End If
        End If

        ' Unlike most other builders, this result is not trimmed, so any leading or trailing
        ' whitespace from the guidance or runtime context is kept.
        Return String.Join(vbCrLf, parts)
    End Function

    ''' <summary>
    ''' Runtime context is built with only the conversation bridge enabled: no knowledge, system
    ''' prompt or current report. Retrieved memory is appended only when non-blank.
    ''' </summary>
    Friend Function BuildMemoryAnswerInput(context As ReportBuilderRequestContext, memoryContext As String) As String
        Dim parts As New List(Of String) From {
            BuildRuntimeContext(context, False, includeSystemPrompt:=False, includeCurrentReport:=False, includeConversationBridge:=True, stageName:="Memory Answer Agent")
        }

        If Not String.IsNullOrWhiteSpace(memoryContext) Then
            parts.Add("")
            parts.Add("Retrieved saved memory context:")
            parts.Add(memoryContext.Trim())
        End If

        Return String.Join(vbCrLf, parts)
    End Function

    ''' <summary>
    ''' Fixed grounding rules come first, then runtime context with all flags on, then optional
    ''' schema. The continuity contract is added only when ResolvePlannerCurrentOutputReferences
    ''' returns at least one reference.
    ''' </summary>
    Friend Function BuildPlannerInput(context As ReportBuilderRequestContext,
                                      intentSummary As String,
                                      schemaSummary As String) As String
        Dim parts As New List(Of String) From {
            $"Intent summary: {NormalizeSummary(intentSummary, "No intent summary was provided.")}",
            "",
            "Planner grounding contract:",
            "- When live schema, saved examples, successful-query patterns, or validated join evidence cover the requested fields/tables and provide a plausible join path, produce a plan for SQL generation and leave clarificationQuestion empty.",
            "- Do not ask the user to confirm a saved join path solely because no separate authoritative join-rule record is present; use the supplied saved example/query SQL as join evidence unless mappings conflict.",
            "- Use exact schema definitions to ground identifiers. Locally inferred output owners and relationship candidates are advisory; select the requested meaning using current SQL, user instructions, and model-selected saved patterns. Inspect exact definitions with the evidence tools when a mapping remains uncertain.",
            "- When the latest request explicitly lists output columns, treat that list as the complete requested output shape. Joined tables may be required only for join/filter constraints; do not invent additional descriptive or display columns from joined tables unless the user explicitly asks for those display values.",
            "- When the user names lookup/entity tables for joins but explicitly lists only key/code output columns from the base table, plan the requested joins and base columns without asking which display or description columns to return from the joined tables.",
            "- When the latest request asks to apply, add, or change a concrete filter or predicate in current SQL, plan the explicit SQL predicate even if current joins or existing logic already imply the same result. Do not treat a concrete filter-change request as a no-op unless adding the predicate would be invalid.",
            "- For add-column or revise-output requests against current SQL or a selected saved example, normalize the user's field wording and candidate ColumnName values by ignoring spaces, punctuation, and underscores. Exact normalized matches on tables already used by the current SQL or selected example outrank description, abbreviation, or semantically related alternatives from the same or other tables; use them without clarification when they satisfy all requested fields.",
            "- When an add-column request targets a field from a detail table that the current SQL already summarizes in a subquery, preserve the current result grain. Plan the new field inside that existing summarized subquery with a provider-safe aggregate instead of asking a grain clarification, unless the user asks for detail rows or a different rollup.",
            "- Ask a clarification for requested fields only when exact same-table mappings are absent or multiple conflicting exact mappings remain after considering the current SQL/table family.",
            "- If a saved example's SELECT list conflicts with required live-schema output owners, preserve the useful join skeleton and adapt the projections to the required live-schema columns.",
            "- Treat filter constants, row limits, positive/negative predicates, and provider/dialect labels as query constraints, not missing schema fields.",
            "- For queryAction=modify_current, populate currentOutputDecisions for every explicitly referenced current output. Use retain, group, aggregate, remove, or replace; include its resolved physical sourceTableKey/sourceColumnName and latest-turn evidence.",
            "- Changing grain may remove an unreferenced detail output while retaining its physical column as a join dependency. Do not invent a replacement for it.",
            "- Use replace only when the Intent contract contains an explicit schemaMappingActions replace for that output; otherwise preserve its current physical lineage.",
            "",
            BuildRuntimeContext(context, True, True, True, True, "Query Planner Agent")
        }
        If Not String.IsNullOrWhiteSpace(schemaSummary) Then
            parts.Add("")
            parts.Add("Live focused schema context:")
            parts.Add(schemaSummary.Trim())
        End If
        Dim currentOutputReferences As List(Of String) = ResolvePlannerCurrentOutputReferences(context)
        If currentOutputReferences.Count > 0 Then
            parts.Add("")
            parts.Add("Current-output continuity contract:")
            parts.Add($"- referenced current outputs: {String.Join(", ", currentOutputReferences)}")
            parts.Add("- Return one currentOutputDecisions item for every referenced output.")
            parts.Add("- Preserve the current physical source lineage for retain, group, aggregate, or remove. Use replace only with an explicit Intent schemaMappingActions replace, except that an explicitly requested Advanced Query @EX grid-expression rewrite may replace that expression placeholder with grounded SQL logic.")
            parts.Add("- For an @EX grid-expression rewrite, treat quoted and unquoted placeholder forms as the same current output, preserve the output identity by aliasing the SQL expression without the @EX prefix, and ground the expression in the selected report's embedded-expression definition and live physical dependencies.")
        End If
        Return String.Join(vbCrLf, parts)
    End Function

    ''' <summary>
    ''' Starts from the latest turn's output references, then adds each declared current-SQL
    ''' dependency that matches an existing projection and is not yet listed. For example, envelope
    ''' {"Total"}, projections {"Total","Region"} and dependencies {"Region","Cost"} yield
    ''' {"Total","Region"}, assuming normalization leaves those names unchanged. Cost is skipped
    ''' because it matches no projection. A null context returns an empty list.
    ''' </summary>
    Private Shared Function ResolvePlannerCurrentOutputReferences(context As ReportBuilderRequestContext) As List(Of String)
        If context Is Nothing Then Return New List(Of String)

        ' Blank entries are removed before normalization, and duplicates are removed by
        ' case-insensitive equality of the normalized text.
        Dim latestTurnReferences As List(Of String) =
            If(context.TurnEnvelope?.CurrentOutputReferences, New List(Of String)) _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Select(Function(value) ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(value)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
        ' Projections are only used for membership tests, so they are normalized but not
        ' deduplicated.
        Dim currentSqlProjections As List(Of String) =
            If(context.WorkingContext?.CurrentSqlState?.CurrentQueryProjections, New List(Of String)) _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Select(Function(value) ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(value)) _
                .ToList()

        ' A missing dependency list gives an empty loop, leaving the latest-turn references as the
        ' result.
        For Each currentOutput In If(context.DeclaredEvidenceNeeds?.CurrentSqlDependencies, New List(Of String))
            Dim normalized As String =
                ReportBuilderCurrentOutputContinuityContractService.NormalizeCurrentOutputReference(currentOutput)
            ' Both tests use CurrentOutputReferencesMatch rather than plain string equality, so
            ' what counts as a match is decided by that service.
            If currentSqlProjections.Any(Function(value) ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(value, normalized)) AndAlso
                    Not latestTurnReferences.Any(Function(existing) ReportBuilderCurrentOutputContinuityContractService.CurrentOutputReferencesMatch(existing, normalized)) Then
                ' Adding inside the loop means a later dependency matching one just added is
                ' skipped, so repeated dependencies collapse to one entry.
                latestTurnReferences.Add(normalized)
            End If
        Next

        Return latestTurnReferences
    End Function

    ''' <summary>
    ''' Builds a planner payload locally without invoking any agent. The strategy texts are fixed,
    ''' and only the summary varies, taken from intentSummary or a fixed fallback.
    ''' </summary>
    Friend Function BuildCurrentSqlRevisionPlan(context As ReportBuilderRequestContext,
                                                intentSummary As String) As QueryPlannerAgentPayload
        Dim plan As New QueryPlannerAgentPayload With {
            .summary = NormalizeSummary(intentSummary, "Modify the current validated SQL according to the latest user request."),
            .joinStrategy = "Preserve the current FROM/JOIN skeleton unless the live schema or validation feedback proves a referenced object is invalid.",
            .filterStrategy = "Apply only the latest requested filter, ordering, or column-level adjustment to the current SQL.",
            .outputShape = "Preserve the current output shape unless the latest request explicitly changes columns, aliases, or ordering."
        }

        plan.evidenceCurrentSqlDependencies = New List(Of String) From {
            "current SQL tables",
            "current SQL aliases",
            "current SQL projections",
            "validation feedback"
        }
        ' context?.IsRepairFeedback = True evaluates to Nothing for a null context, which If
        ' treats as False, giving an empty repair-needs list.
        plan.evidenceRepairNeeds = If(context?.IsRepairFeedback = True,
                                      New List(Of String) From {"repair feedback", "failed SQL"},
                                      New List(Of String)())

        ' An explicit empty clarificationQuestion marks the plan as ready for SQL generation
        ' without asking the user anything.
        plan.clarificationQuestion = ""
        Return plan
    End Function

    ''' <summary>
    ''' Reads context.RepairFeedback, QueryAction and related fields directly, so a non-null context
    ''' is required. Feedback leads the text, followed by repair rules, the original routing,
    ''' runtime context, and optional continuation and schema blocks.
    ''' </summary>
    Friend Function BuildRepairInput(context As ReportBuilderRequestContext,
                                     schemaSummary As String) As String
        Dim parts As New List(Of String) From {
            "Validation and runtime feedback:",
            context.RepairFeedback,
            "",
            "Repair discipline: preserve the failed SQL's unchanged text, casing, comments, aliases, projection order, clause order, and line breaks wherever possible. Repair only the invalid fragment unless the validation feedback proves a broader rewrite is required.",
            "If repair feedback came from database execution, preserve the active saved example's provider/dialect patterns, table labels, correlated subquery aliases, embedded expression behavior, and calculated-field intent before changing SQL shape.",
            "When grid-level or embedded expressions are being moved into SQL, treat the saved example SQL plus embedded-expression context as binding evidence and resolve expression dependencies against selected report-output aliases, derived projections, and subquery outputs before physical schema columns. Do not replace a provider-specific aliasing pattern with a generic schema-qualified rewrite unless the error text specifically requires that.",
            "If the failing field is a calculated expression dependency, SELECT alias, or derived report-output field, repair by changing the expression scope with a derived query or provider-supported CTE instead of qualifying that alias against a physical table.",
            "When a converted expression depends on a SELECT-list alias, another local expression, or a derived/subquery output, same-SELECT repair is invalid; keep the existing query as an inner scope and compute the converted expression in the outer scope.",
            "When validation reports a derived-table projection gap, treat the named derived alias and missing fields as a binding boundary checklist. For each missing field, first restore its exact grounded projection from the current SQL or selected saved example into the inner SELECT; do not invent a physical column or remove a retained outer output.",
            "Prefer derived-table wrapping when the active provider scope does not explicitly support CTEs, including Cache or older InterSystems SQL connections.",
            "Do not force a fixed derived-table alias; choose a scope/alias that fits the current SQL while preserving joins, filters, parameters, and unrelated projections.",
            "",
            $"Resolved routing from the original user turn: queryAction={(If(context.QueryAction, "")).Trim()}; pendingUnboundedAction={(If(context.PendingUnboundedAction, "")).Trim()}; effectiveUserRequest={(If(context.EffectiveUserRequest, "")).Trim()}",
            "",
            BuildRuntimeContext(context, True, True, True, True, "SQL Repair Agent")
        }

        ' When a continuation choice is required, this block asks for a clarification instead of
        ' new SQL.
        If context IsNot Nothing AndAlso context.RepairContinuationChoiceRequired Then
            parts.Add("")
            parts.Add("Repair continuation contract:")
            parts.Add("- The requested SQL shape has already failed after one automatic repair. Do not return another SQL revision in this turn.")
            parts.Add("- Return a concise clarificationQuestion that offers both viable continuations: keep repairing the requested shape, or use a simpler semantically equivalent result shape.")
            parts.Add("- Describe the simpler alternative from the current objective and failed SQL without assuming the user will choose it.")
            parts.Add("- Leave sql empty. The user's next answer will be interpreted by the Intent Agent.")
        End If

        If Not String.IsNullOrWhiteSpace(schemaSummary) Then
            parts.Add("")
            parts.Add("Live focused schema context:")
            parts.Add(schemaSummary.Trim())
        End If

        Return String.Join(vbCrLf, parts)
    End Function

    ''' <summary>
    ''' True only when a context with a non-blank connection name is present.
    ''' </summary>
    Private Function ShouldIncludeAnswerKnowledgeContext(context As ReportBuilderRequestContext,
                                                         intentSummary As String,
                                                         usesSchema As Boolean) As Boolean
        Return context IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(context.ConnectionName)
    End Function

    ''' <summary>
    ''' Shared by the intent and answer inputs. Appends the parser's help markdown plus two usage
    ''' rules, and a Nothing list is ignored.
    ''' </summary>
    Private Shared Sub AppendAvailableSlashCommandContext(parts As List(Of String))
        If parts Is Nothing Then Return
        parts.Add("")
        parts.Add(ReportBuilderSlashCommandParser.BuildHelpMarkdown())
        parts.Add("- Use this inventory when the user asks what slash commands are available or asks how to use slash commands.")
        parts.Add("- Do not apply slash-command routing unless the input contains a structured slash command directive.")
    End Sub

    ''' <summary>
    ''' Returns "" when no task-frame callback is set, and callers skip the section on blank text.
    ''' </summary>
    Private Function BuildConversationTaskFramePrompt(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildConversationTaskFramePrompt Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildConversationTaskFramePrompt.Invoke(context)
    End Function

    ''' <summary>
    ''' Without a callback, the effective request falls back to the context's own
    ''' EffectiveUserRequest, trimmed, or "" for a null context.
    ''' </summary>
    Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then
            Return (If(context?.EffectiveUserRequest, "")).Trim()
        End If

        Return _callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

    ''' <summary>
    ''' Returns "" without a callback, which makes BuildAnswerInput skip the explain section.
    ''' </summary>
    Private Function BuildExplainCurrentReportOrQueryContext(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildExplainCurrentReportOrQueryContext Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildExplainCurrentReportOrQueryContext.Invoke(context)
    End Function

    Private Function BuildLastSavedExampleReferenceSummary(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildLastSavedExampleReferenceSummary Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildLastSavedExampleReferenceSummary.Invoke(context)
    End Function

    ''' <summary>
    ''' Looks up the chat context in BuilderChatContextRegistry by ChatId. Returns "" unless an
    ''' entry exists with a non-blank LastWorkflowStatusKind. The update time uses the "O"
    ''' round-trip format, and the other fields are printed as stored.
    ''' </summary>
    Private Shared Function BuildHostWorkflowStatusContext(context As ReportBuilderRequestContext) As String
        Dim chatContext As BuilderChatContext = Nothing
        If context Is Nothing OrElse
           String.IsNullOrWhiteSpace(context.ChatId) OrElse
           Not BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) OrElse
           chatContext Is Nothing OrElse
           String.IsNullOrWhiteSpace(chatContext.LastWorkflowStatusKind) Then
            Return ""
        End If

        Return String.Join(vbCrLf, {
            "Host-confirmed latest workflow status:",
            $"- status: {chatContext.LastWorkflowStatusKind}; runId: {chatContext.LastWorkflowRunId}",
            $"- updatedAtUtc: {chatContext.LastWorkflowResultUpdatedAtUtc:O}",
            $"- message: {chatContext.LastWorkflowStatusMessage}",
            "- A dispatched run is not completed. A request to watch it does not authorize another execution; wait for a matching host completion or failure."
        })
    End Function

    ''' <summary>
    ''' Pure pass-through. Several callers pass the four Booleans positionally, so their order here
    ''' (knowledge, system prompt, current report, conversation bridge) must stay in step with those
    ''' calls.
    ''' </summary>
    Private Function BuildRuntimeContext(context As ReportBuilderRequestContext,
                                         includeKnowledge As Boolean,
                                         includeSystemPrompt As Boolean,
                                         includeCurrentReport As Boolean,
                                         includeConversationBridge As Boolean,
                                         stageName As String) As String
        If _callbacks.BuildRuntimeContext Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildRuntimeContext.Invoke(context,
                                                     includeKnowledge,
                                                     includeSystemPrompt,
                                                     includeCurrentReport,
                                                     includeConversationBridge,
                                                     stageName)
    End Function

    ''' <summary>
    ''' Returns "" without a callback. The stage name lets the callback tailor working context per
    ''' agent.
    ''' </summary>
    Private Function BuildWorkingContextPrompt(context As ReportBuilderRequestContext, stageName As String) As String
        If _callbacks.BuildWorkingContextPrompt Is Nothing Then
            Return ""
        End If

        Return _callbacks.BuildWorkingContextPrompt.Invoke(context, stageName)
    End Function

    ''' <summary>
    ''' False when no callback is set, which prints savedExamplesListExists: False.
    ''' </summary>
    Private Function HasActiveSavedExampleSelectionContext(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasActiveSavedExampleSelectionContext IsNot Nothing AndAlso
               _callbacks.HasActiveSavedExampleSelectionContext.Invoke(context)
    End Function

    ''' <summary>
    ''' False without a callback, so explain context is never added.
    ''' </summary>
    Private Function IsExplainSlashCommand(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.IsExplainSlashCommand IsNot Nothing AndAlso
               _callbacks.IsExplainSlashCommand.Invoke(context)
    End Function

    ''' <summary>
    ''' False without a callback, so the intent input never shows a current SQL fence or hasSql:
    ''' True.
    ''' </summary>
    Private Function LooksLikeReadOnlySql(sql As String) As Boolean
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso
               _callbacks.LooksLikeReadOnlySql.Invoke(sql)
    End Function

    ''' <summary>
    ''' A Nothing or blank primary yields the fallback; for example, a primary of "  " gives the
    ''' fallback. This applies only when no NormalizeSummary callback is set.
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        ' With a callback, trimming and fallback handling are entirely up to the callback.
        If _callbacks.NormalizeSummary Is Nothing Then
            If String.IsNullOrWhiteSpace(primary) Then Return (If(fallback, "")).Trim()
            Return primary.Trim()
        End If

        Return _callbacks.NormalizeSummary.Invoke(primary, fallback)
    End Function

    ''' <summary>
    ''' "" without a callback, which makes both approved-unbounded flags False.
    ''' </summary>
    Private Function ResolveApprovedUnboundedSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveApprovedUnboundedSql Is Nothing Then
            Return ""
        End If

        Return _callbacks.ResolveApprovedUnboundedSql.Invoke(context)
    End Function

    ''' <summary>
    ''' "" without a callback. This text is both the input to the read-only check and the SQL shown
    ''' for routing.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then
            Return ""
        End If

        Return _callbacks.ResolveCurrentSqlForModification.Invoke(context)
    End Function

    ''' <summary>
    ''' "none" is the label printed for sqlSource when no callback is set.
    ''' </summary>
    Private Function ResolveCurrentSqlSourceLabel(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlSourceLabel Is Nothing Then
            Return "none"
        End If

        Return _callbacks.ResolveCurrentSqlSourceLabel.Invoke(context)
    End Function

    ''' <summary>
    ''' Nothing without a callback, so the rejected-correction block is omitted.
    ''' </summary>
    Private Function ResolvePendingRejectedSqlCorrectionContext(context As ReportBuilderRequestContext) As BuilderChatContext
        If _callbacks.ResolvePendingRejectedSqlCorrectionContext Is Nothing Then
            Return Nothing
        End If

        Return _callbacks.ResolvePendingRejectedSqlCorrectionContext.Invoke(context)
    End Function

    ''' <summary>
    ''' "" without a callback, so BuildIntentInput returns the shared context with no modal block.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then
            Return ""
        End If

        Return _callbacks.ResolvePendingUnboundedRunSql.Invoke(context)
    End Function

    ''' <summary>
    ''' Without a callback, trimming falls back to the shared static implementation in
    ''' ReportBuilderKnowledgeContextRenderingService.
    ''' </summary>
    Private Function TrimForPrompt(text As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Return ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(text, maxLength)
        End If

        Return _callbacks.TrimForPrompt.Invoke(text, maxLength)
    End Function
End Class
