' Post-processes an intent payload produced upstream. It rewrites the payload's routing fields so
' the report builder follows one consistent path, and it reports which local rule fired. Apply
' runs an ordered chain of checks against the request context and the payload. The first rule that
' matches changes the payload in place and returns a short route tag; an empty result means no
' tagged rule fired, though some branches still edit fields. Decisions that depend on state
' outside this class, such as pending unbounded SQL or saved-example selection lists, go through
' the callbacks object, and each wrapper returns a neutral value when its delegate is unset.
' NormalizeTerminalFeedback is a separate entry point that turns pure feedback turns into answer
' intents, and Option Compare Text makes plain = string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderIntentContractRoutingService
    ''' <summary>
    ''' Holds the delegates every wrapper below calls. The constructor guarantees it is never
    ''' Nothing, so the wrappers test only the individual delegate, not the container.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderIntentContractRoutingCallbacks

    Friend Sub New(callbacks As ReportBuilderIntentContractRoutingCallbacks)
        ' A missing callbacks object is replaced by a freshly constructed one, so later code can
        ' dereference _callbacks without a null check. Any delegate left unset makes its wrapper
        ' return "", False, or do nothing.
        _callbacks = If(callbacks, New ReportBuilderIntentContractRoutingCallbacks())
    End Sub

    ''' <summary>
    ''' Order matters here: earlier rules win, and later checks assume the earlier ones declined.
    ''' The payload is changed in place, and the return value only names the rule that fired. An
    ''' empty result does not mean the payload is untouched: the side-question branch edits fields
    ''' and returns "". The saved-example mode rule can also clear fields and still decline, after
    ''' which routing continues.
    ''' </summary>
    Friend Function Apply(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As String
        ' Null inputs short-circuit with no tag and no change.
        If context Is Nothing OrElse payload Is Nothing Then Return ""

        ' A fully specified model-owned build is passed through before any local override can
        ' reinterpret it. For example, intent=query, queryAction=build_new,
        ' workflowPath=build_query, userGoal=build and requestKind=business_data return "" here.
        If IsModelOwnedBuildWithSupportingKnowledge(payload) Then
            Return ""
        End If

        ' The current-SQL reading of a saved-example reference is tried before the saved-example
        ' mode rule. A turn that mentions a saved example while targeting the open SQL therefore
        ' becomes a modify_current edit rather than a retrieval.
        If NormalizeSavedExampleCurrentSqlContractRouting(context, payload) Then
            Return "local_saved_example_current_sql_contract"
        End If

        ' Reached only if the previous rule declined. It may clear the saved-example fields for a
        ' run of saved-example-derived SQL and return False, in which case the rules below see the
        ' cleaned payload.
        If NormalizeSavedExampleModeRouting(context, payload) Then
            Return "local_saved_example_mode_contract"
        End If

        ' An add-column edit that already matches the schema-lookup contract is accepted as it
        ' stands, before the preview, offer and pending-state rules can alter it.
        If IsSchemaFieldAddContractAligned(payload) Then
            Return ""
        End If

        ' Runs after the saved-example rules, so a preview request only takes this path when the
        ' payload was not rerouted to retrieval or to a current-SQL edit.
        If NormalizeCurrentSqlPreviewSampleRouting(payload) Then
            Return "local_current_sql_preview_sample_routing"
        End If

        ' Acceptance of an assistant offer to revise the current SQL is checked before any pending
        ' unbounded or clarification handling, so an accepted offer takes precedence over them.
        If NormalizePendingAssistantOfferAcceptance(context, payload) Then
            Return "local_pending_assistant_offer_acceptance"
        End If

        ' A side question suspends the query path: every action field is set to none, the preview
        ' count to 0, and the intent to answer, yet no tag is returned. NormalizeStateAction
        ' yields "" without its callback, so this branch cannot fire in that case.
        If String.Equals(NormalizeStateAction(payload.stateAction, payload), "answer_side_question", StringComparison.OrdinalIgnoreCase) Then
            payload.intent = "answer"
            payload.queryAction = "none"
            payload.openedReportAction = "none"
            payload.pendingUnboundedAction = "none"
            payload.previewRowCount = 0
            payload.clarificationQuestion = ""
            Return ""
        End If

        ' Only reached when the state action is not answer_side_question, so this rule depends on
        ' its other side-question signals such as disposition or pending target.
        If NormalizeSchemaAnswerSideQuestionContract(context, payload) Then
            Return "local_schema_answer_side_question_contract"
        End If

        ' Pending unbounded handling needs three things together: the payload targets
        ' pending_unbounded_sql, the turn replies to the pending question, and the callback can
        ' still resolve SQL to run. Without that callback the resolved SQL is "" and this block is
        ' skipped.
        If String.Equals(If(payload.pendingStateTarget, "").Trim(), "pending_unbounded_sql", StringComparison.OrdinalIgnoreCase) AndAlso
           payload.isReplyToPendingQuestion AndAlso
           Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) Then
            ' Trimmed and lower-cased, so " Run_Full " matches run_full below.
            Dim decision As String = If(payload.safetyDecisionIntent, "").Trim().ToLowerInvariant()
            If decision = "run_full" Then
                ApplyPendingUnboundedRunFullDecision(context, payload)
                Return "local_pending_unbounded_full_run_decision"
            End If
            If decision = "add_filters" Then
                ApplyPendingUnboundedAddFiltersDecision(context, payload)
                Return "local_pending_unbounded_filter_reply"
            End If
            ' Declining the offered mitigations is treated as approval to run the unfiltered
            ' query. The same run-full callback is applied, and only the summary fallback and the
            ' tag differ from the run_full case.
            If decision = "decline" Then
                ApplyPendingUnboundedRunFullDecision(context, payload)
                payload.summary = NormalizeSummary(payload.summary,
                                                   "The user declined filter or sample mitigations and approved running the pending unfiltered query.")
                Return "local_pending_unbounded_decline"
            End If
            ' With no recognised safety decision, a pendingUnboundedAction of run_full or
            ' add_filters still goes through the generic pending-unbounded callback. Any other
            ' value falls through to the rules below, without a tag.
            If String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "run_full", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(If(payload.pendingUnboundedAction, "").Trim(), "add_filters", StringComparison.OrdinalIgnoreCase) Then
                NormalizePendingUnboundedRouting(context, payload)
                Return "local_pending_unbounded_routing"
            End If
        End If

        ' Clarification replies require a stored clarification question on the context. The
        ' follow-up mode is forced to uses_prior_request before the callback runs, so the callback
        ' sees the reply as continuing the earlier request.
        If String.Equals(If(payload.pendingStateTarget, "").Trim(), "pending_query_clarification", StringComparison.OrdinalIgnoreCase) AndAlso
           payload.isReplyToPendingQuestion AndAlso
           Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then
            If Not String.Equals(If(payload.followUpMode, "").Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase) Then
                payload.followUpMode = "uses_prior_request"
            End If
            NormalizePendingQueryClarificationRouting(context, payload)
            ' A tag is returned only if the callback left a runnable query: intent query, a real
            ' queryAction, and no new clarification question. Otherwise routing falls through, and
            ' the callback's changes stay on the payload.
            If String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso
               Not IsEmptyOrNone(payload.queryAction) AndAlso
               String.IsNullOrWhiteSpace(payload.clarificationQuestion) Then
                Return "local_pending_query_clarification_routing"
            End If
        End If

        ' Replies to a saved-example selection pass through untouched in two cases: a numbered
        ' pick while a selection list is active, or any collective reference. Other reference
        ' kinds fall through.
        If String.Equals(If(payload.pendingStateTarget, "").Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) AndAlso
           payload.isReplyToPendingQuestion Then
            If String.Equals(If(payload.savedExampleReferenceKind, "").Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase) AndAlso
               HasActiveSavedExampleSelectionContext(context) Then
                Return ""
            End If

            If String.Equals(If(payload.savedExampleReferenceKind, "").Trim(), "collective_reference", StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If
        End If

        ' Filter edits, and add-column edits that need a schema lookup, on the current SQL are
        ' left to downstream handling with no local change.
        Dim correctionTarget As String = If(payload.userCorrectionTarget, "").Trim()
        Dim currentSqlEditKind As String = If(payload.currentSqlEditKind, "").Trim()
        If String.Equals(correctionTarget, "current_sql", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(currentSqlEditKind, "add_column", StringComparison.OrdinalIgnoreCase) AndAlso
               payload.requiresSchemaLookup Then
                Return ""
            End If
            If String.Equals(currentSqlEditKind, "add_filter", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(currentSqlEditKind, "remove_filter", StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If
        End If

        ' Schema lookups always end with "" unless the result-set refinement callback fires for a
        ' turn that targets prior schema results. A correction that names a schema object skips
        ' even that callback.
        If payload.requiresSchemaLookup Then
            If String.Equals(If(payload.pendingStateTarget, "").Trim(), "prior_schema_results", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(correctionTarget, "schema_object", StringComparison.OrdinalIgnoreCase) Then
                    Return ""
                End If
                If NormalizeSchemaResultSetRefinementRouting(context, payload) Then
                    Return "local_schema_result_set_refinement"
                End If
            End If

            If String.Equals(If(payload.pendingStateTarget, "").Trim(), "none", StringComparison.OrdinalIgnoreCase) AndAlso
               IsEmptyOrNone(correctionTarget) Then
            End If
            Return ""
        End If

        Return ""
    End Function

    ''' <summary>
    ''' True only when all five fields agree on a new business-data build. Comparisons trim and
    ''' ignore case, and a missing field becomes "", which makes the result False.
    ''' </summary>
    Private Shared Function IsModelOwnedBuildWithSupportingKnowledge(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        Return String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.queryAction, "").Trim(), "build_new", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.workflowPath, "").Trim(), "build_query", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.userGoal, "").Trim(), "build", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(payload.requestKind, "").Trim(), "business_data", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Matches an add-column edit of the current SQL that needs a schema lookup and is not a reply
    ''' to a pending question. Every side action (opened report, pending unbounded, memory, both
    ''' feedback actions) must be empty or none. For example, memoryAction " None " passes, while
    ''' any other non-blank value fails.
    ''' </summary>
    Private Shared Function IsSchemaFieldAddContractAligned(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False

        Return String.Equals(If(payload.intent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(If(payload.queryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) AndAlso
            (String.Equals(If(payload.pendingStateTarget, "").Trim(), "none", StringComparison.OrdinalIgnoreCase) AndAlso
             Not payload.isReplyToPendingQuestion AndAlso
             payload.requiresSchemaLookup) AndAlso
            String.Equals(If(payload.userCorrectionTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
            (String.Equals(If(payload.currentSqlEditKind, "").Trim(), "add_column", StringComparison.OrdinalIgnoreCase) AndAlso
             IsEmptyOrNone(payload.openedReportAction) AndAlso
             IsEmptyOrNone(payload.pendingUnboundedAction) AndAlso
             IsEmptyOrNone(payload.memoryAction) AndAlso
             IsEmptyOrNone(payload.successfulQueryFeedbackAction) AndAlso
             IsEmptyOrNone(payload.rejectedQueryFeedbackAction))
    End Function

    ''' <summary>
    ''' Turns a run of the current SQL into a sample preview when either the pending action or the
    ''' safety decision asks for preview_sample. Both fields are then set to preview_sample, so
    ''' later stages see one consistent choice.
    ''' </summary>
    Private Function NormalizeCurrentSqlPreviewSampleRouting(payload As IntentAgentPayload) As Boolean
        If payload Is Nothing Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim pendingAction As String = If(payload.pendingUnboundedAction, "").Trim()
        Dim decision As String = If(payload.safetyDecisionIntent, "").Trim()
        If Not String.Equals(pendingAction, "preview_sample", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(decision, "preview_sample", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        payload.intent = "query"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "preview_sample"
        payload.safetyDecisionIntent = "preview_sample"
        ' A zero or negative count falls back to 10 rows, and a positive count from the model is
        ' kept. For example, 25 stays 25, and the summary fallback then reads "a 25-row sample
        ' preview".
        If payload.previewRowCount <= 0 Then payload.previewRowCount = 10
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.latestTurnDisposition = "action_request"
        payload.summary = NormalizeSummary(payload.summary,
                                           $"The user asked for a {payload.previewRowCount}-row sample preview of the current SQL, not a full report run.")
        Return True
    End Function

    ''' <summary>
    ''' Applies only when the context holds a pending offer to modify the current SQL, together with
    ''' its effective request and an opened report SQL. The payload must also carry no competing
    ''' side action and no saved-example mode.
    ''' </summary>
    Private Function NormalizePendingAssistantOfferAcceptance(context As ReportBuilderRequestContext,
                                                              payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not String.Equals(If(context.PendingAssistantOfferAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(context.PendingAssistantOfferTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(context.PendingAssistantOfferEffectiveRequest) OrElse
           String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            Return False
        End If

        If Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.savedExampleMode) Then
            Return False
        End If

        Dim stateAction As String = NormalizeStateAction(payload.stateAction, payload)
        ' Acceptance can be signalled three ways: followUpMode accepts_assistant_offer, state
        ' action resume_pending, or a clarification_response disposition that uses the prior
        ' request.
        Dim explicitOfferFollowUp As Boolean = String.Equals(If(payload.followUpMode, "").Trim(), "accepts_assistant_offer", StringComparison.OrdinalIgnoreCase)
        Dim clarificationResume As Boolean =
            String.Equals(If(payload.latestTurnDisposition, "").Trim(), "clarification_response", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(If(payload.followUpMode, "").Trim(), "uses_prior_request", StringComparison.OrdinalIgnoreCase)
        If Not explicitOfferFollowUp AndAlso
           Not String.Equals(stateAction, "resume_pending", StringComparison.OrdinalIgnoreCase) AndAlso
           Not clarificationResume Then
            Return False
        End If
        ' Even with an acceptance signal, these state actions veto it. For example, followUpMode
        ' accepts_assistant_offer with state action switch_task returns False and leaves the offer
        ' pending.
        If String.Equals(stateAction, "answer_side_question", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(stateAction, "switch_task", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(stateAction, "close_pending", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        payload.intent = "query"
        payload.openedReportAction = "none"
        payload.queryAction = "modify_current"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.userCorrectionTarget = "current_sql"
        ' A specific edit kind chosen by the model is kept; only a blank value is normalised to
        ' none.
        If IsEmptyOrNone(payload.currentSqlEditKind) Then payload.currentSqlEditKind = "none"
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        ' The stored offer's request replaces whatever the model wrote, so the downstream edit
        ' works from the wording the assistant proposed.
        payload.effectiveUserRequest = context.PendingAssistantOfferEffectiveRequest.Trim()
        payload.summary = NormalizeSummary(payload.summary,
                                           "The user accepted the pending assistant offer to revise the current SQL.")
        ' The offer is cleared only on acceptance and only after the payload has been rewritten,
        ' so a vetoed turn leaves it on the context. With the callback unset, the offer is never
        ' cleared here.
        _callbacks.ClearPendingAssistantOffer?.Invoke(context)
        Return True
    End Function

    ''' <summary>
    ''' Reinterprets a saved-example reference as guidance for editing the open SQL. It needs opened
    ''' SQL, no side actions, a current-SQL signal (correction target current_sql or any edit kind),
    ''' and a saved-example signal (a retrieve_saved_example action or a list, search or retrieve
    ''' mode).
    ''' </summary>
    Private Function NormalizeSavedExampleCurrentSqlContractRouting(context As ReportBuilderRequestContext,
                                                                     payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then Return False
        If Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) Then
            Return False
        End If
        Dim currentSqlPathSelected As Boolean =
            String.Equals(If(payload.userCorrectionTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse
            Not IsEmptyOrNone(payload.currentSqlEditKind)
        If Not currentSqlPathSelected Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsSavedExampleMode(If(payload.savedExampleMode, "").Trim()) Then
            Return False
        End If
        ' Explicit retrievals stay retrievals, and run_existing runs or filter edits are left for
        ' the later rules in Apply.
        If IsExplicitSavedExampleRetrieval(context, payload) Then Return False
        If String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If String.Equals(If(payload.currentSqlEditKind, "").Trim(), "add_filter", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(If(payload.currentSqlEditKind, "").Trim(), "remove_filter", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        payload.intent = "query"
        payload.queryAction = "modify_current"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.userCorrectionTarget = "current_sql"
        ' Saved-example fields are reset to neutral values (mode none, source all, empty search
        ' text), so no later stage starts a retrieval from this turn.
        payload.savedExampleMode = "none"
        payload.savedExampleSourceKind = "all"
        payload.savedExampleSearchText = ""
        payload.safetyDecisionIntent = "none"
        payload.latestTurnDisposition = "action_request"
        ' Model-supplied request and evidence are kept; the latest user message is used only when
        ' they are blank.
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = If(context.LatestUserMessage, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(payload.latestTurnActionEvidence) Then
            payload.latestTurnActionEvidence = If(context.LatestUserMessage, "").Trim()
        End If
        payload.summary = NormalizeSummary(payload.summary,
                                           "The saved example reference is guidance for modifying the current SQL, not a request to apply the stored example SQL.")
        payload.clarificationQuestion = ""
        Return True
    End Function

    ''' <summary>
    ''' Forces a list, search or retrieve saved-example mode into a retrieve_saved_example query. It
    ''' declines for a pure schema lookup, an existing retrieval, a side action, pending unbounded
    ''' SQL or a safety decision, and a parameter-value correction.
    ''' </summary>
    Private Function NormalizeSavedExampleModeRouting(context As ReportBuilderRequestContext,
                                                      payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False

        Dim savedExampleMode As String = If(payload.savedExampleMode, "").Trim()
        If Not IsSavedExampleMode(savedExampleMode) Then Return False

        If String.Equals(If(payload.intent, "").Trim(), "schema", StringComparison.OrdinalIgnoreCase) AndAlso
           payload.requiresSchemaLookup AndAlso
           IsEmptyOrNone(payload.queryAction) Then
            Return False
        End If

        ' Running SQL that came from a saved example is not a new retrieval unless the latest turn
        ' asks for one explicitly. The saved-example fields are cleared and the correction target
        ' is pinned to current_sql, yet False is returned so Apply carries on with the cleaned
        ' payload.
        If String.Equals(If(payload.queryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) AndAlso
           HasActiveSavedExampleDerivedCurrentSql(context) AndAlso
           Not LatestTurnExplicitlyRequestsSavedExampleRetrieval(context, payload) Then
            payload.savedExampleMode = "none"
            payload.savedExampleSourceKind = "all"
            payload.savedExampleSearchText = ""
            payload.savedExampleReferenceKind = "none"
            payload.pendingStateTarget = "none"
            payload.userCorrectionTarget = "current_sql"
            Return False
        End If

        If String.Equals(If(payload.queryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) Then
            Return False
        End If

        If String.Equals(If(payload.pendingStateTarget, "").Trim(), "pending_unbounded_sql", StringComparison.OrdinalIgnoreCase) OrElse
           Not IsEmptyOrNone(payload.safetyDecisionIntent) Then
            Return False
        End If

        If String.Equals(If(payload.userCorrectionTarget, "").Trim(), "parameter_value", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The retrieve mode needs some concrete reference (reference kind, pending selection,
        ' saved_example correction, search text, or an active selection list), while list and
        ' search do not. For example, mode retrieve with all of these empty returns False, but
        ' mode list with the same payload is rerouted.
        Dim hasSavedExampleReference As Boolean =
            Not IsEmptyOrNone(payload.savedExampleReferenceKind) OrElse
            String.Equals(If(payload.pendingStateTarget, "").Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(If(payload.userCorrectionTarget, "").Trim(), "saved_example", StringComparison.OrdinalIgnoreCase) OrElse
            Not String.IsNullOrWhiteSpace(If(payload.savedExampleSearchText, "").Trim()) OrElse
            HasActiveSavedExampleSelectionContext(context)
        If Not hasSavedExampleReference AndAlso
           String.Equals(savedExampleMode, "retrieve", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Captured before queryAction is overwritten, because the request rewrite below depends on
        ' whether the model first chose modify_current.
        Dim originalQueryAction As String = If(payload.queryAction, "").Trim()
        payload.intent = "query"
        payload.queryAction = "retrieve_saved_example"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.requiresSchemaLookup = False
        payload.userCorrectionTarget = "none"
        payload.currentSqlEditKind = "none"
        payload.safetyDecisionIntent = "none"
        payload.latestTurnDisposition = "action_request"
        If String.IsNullOrWhiteSpace(payload.latestTurnActionEvidence) Then
            payload.latestTurnActionEvidence = If(context.LatestUserMessage, "").Trim()
        End If
        ' The effective request becomes the raw latest message in three cases: it is blank, the
        ' model first planned a current-SQL edit, or it reads like a current-query rewrite. Such
        ' wording describes an edit, not the retrieval now chosen.
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) OrElse
           String.Equals(originalQueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           LooksLikeCurrentSqlRewrite(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = If(context.LatestUserMessage, "").Trim()
        End If
        payload.summary = NormalizeSummary(payload.summary,
                                           "The intent contract identifies saved-example retrieval, so route to saved-example review instead of current SQL modification.")
        payload.clarificationQuestion = ""
        Return True
    End Function

    ''' <summary>
    ''' Turns a schema-lookup turn into a schema answer when a prior answer exists and the text does
    ''' not ask for runnable output. A prior answer is any prior assistant message, or a complete
    ''' schema result set with at least one column.
    ''' </summary>
    Private Function NormalizeSchemaAnswerSideQuestionContract(context As ReportBuilderRequestContext,
                                                               payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing OrElse Not payload.requiresSchemaLookup Then Return False
        Dim priorResultSet As ReportBuilderSchemaResultSet = context.WorkingContext?.LastSchemaResultSet
        Dim priorSchemaAnswerAvailable As Boolean =
            Not String.IsNullOrWhiteSpace(If(context.PriorAssistantMessage, "")) OrElse
            (priorResultSet IsNot Nothing AndAlso priorResultSet.IsComplete AndAlso priorResultSet.Columns IsNot Nothing AndAlso priorResultSet.Columns.Count > 0)
        If Not priorSchemaAnswerAvailable Then Return False
        If Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) Then
            Return False
        End If

        ' The four texts are joined with spaces, so the keyword test sees the user message,
        ' evidence, effective request and summary together. For example, a summary containing
        ' "generate the SQL" alone is enough to decline.
        Dim combinedRequestText As String = String.Join(" ",
                                                       If(context.LatestUserMessage, ""),
                                                       If(payload.latestTurnActionEvidence, ""),
                                                       If(payload.effectiveUserRequest, ""),
                                                       If(payload.summary, "")).Trim()
        If RequestTextAsksForExecutableQueryOutput(combinedRequestText) Then Return False

        Dim stateAction As String = NormalizeStateAction(payload.stateAction, payload)
        Dim latestTurnDisposition As String = If(payload.latestTurnDisposition, "").Trim()
        Dim pendingStateTarget As String = If(payload.pendingStateTarget, "").Trim()
        Dim correctionTarget As String = If(payload.userCorrectionTarget, "").Trim()
        ' Any one of these five signals marks a side question.
        Dim sideQuestionSignal As Boolean =
            String.Equals(stateAction, "answer_side_question", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(latestTurnDisposition, "answer_request", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(latestTurnDisposition, "schema_question", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(pendingStateTarget, "prior_schema_results", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(correctionTarget, "schema_object", StringComparison.OrdinalIgnoreCase)
        If Not sideQuestionSignal Then Return False

        ' An action_request disposition overrides the signals above unless the state action is
        ' answer_side_question or the target is prior_schema_results.
        If String.Equals(latestTurnDisposition, "action_request", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(stateAction, "answer_side_question", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(pendingStateTarget, "prior_schema_results", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Every query and edit field is set to none and the correction target pinned to
        ' schema_object, so downstream handling treats the turn as a schema answer.
        payload.intent = "schema"
        payload.queryAction = "none"
        payload.openedReportAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.currentSqlEditKind = "none"
        payload.userCorrectionTarget = "schema_object"
        payload.clarificationQuestion = ""
        ' Follow-ups to prior schema results or explicit side questions keep their link to the
        ' earlier request. Otherwise the turn is made standalone and detached from any pending
        ' state.
        If String.Equals(pendingStateTarget, "prior_schema_results", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(stateAction, "answer_side_question", StringComparison.OrdinalIgnoreCase) Then
            payload.followUpMode = "uses_prior_request"
        Else
            payload.followUpMode = "standalone"
            payload.pendingStateTarget = "none"
            payload.isReplyToPendingQuestion = False
        End If
        payload.latestTurnDisposition = "schema_question"
        If String.IsNullOrWhiteSpace(payload.latestTurnActionEvidence) Then
            payload.latestTurnActionEvidence = If(context.LatestUserMessage, "").Trim()
        End If
        If String.IsNullOrWhiteSpace(payload.effectiveUserRequest) Then
            payload.effectiveUserRequest = If(context.LatestUserMessage, "").Trim()
        End If
        payload.summary = NormalizeSummary(payload.summary,
                                           "The latest turn asks for schema-grounded answer context, not SQL generation.")
        Return True
    End Function

    ''' <summary>
    ''' Two sources can show that the current SQL came from a saved example. First, the working
    ''' context's active artifact, with non-empty SQL and an example_report or successful_query
    ''' source kind. Failing that, the opened report's SQL source prefix, matched ignoring case,
    ''' where both successful-query: and successful_query: count.
    ''' </summary>
    Private Shared Function HasActiveSavedExampleDerivedCurrentSql(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False

        Dim workingArtifact As ReportBuilderActiveQueryArtifact = context.WorkingContext?.ActiveQueryArtifact
        Dim activeSourceKind As String = If(workingArtifact?.SourceKind, "").Trim()
        If workingArtifact IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(workingArtifact.CurrentSql) AndAlso
           IsSavedExampleDerivedSourceKind(activeSourceKind) Then
            Return True
        End If

        Dim currentSqlSource As String = If(context.CurrentOpenedReportSqlSource, "").Trim()
        If Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) AndAlso
           (currentSqlSource.StartsWith("saved-example:", StringComparison.OrdinalIgnoreCase) OrElse
            currentSqlSource.StartsWith("successful-query:", StringComparison.OrdinalIgnoreCase) OrElse
            currentSqlSource.StartsWith("successful_query:", StringComparison.OrdinalIgnoreCase)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' A retrieval counts as explicit when the disposition is review_only, apply_sql or
    ''' run_existing, or the edit kind is run_existing. It also counts when the turn answers an
    ''' active selection list with a numbered or collective reference. Any queryAction other than
    ''' retrieve_saved_example returns False at once.
    ''' </summary>
    Private Function IsExplicitSavedExampleRetrieval(context As ReportBuilderRequestContext,
                                                      payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not String.Equals(If(payload.queryAction, "").Trim(), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim savedExampleDisposition As String = If(payload.savedExampleDisposition, "").Trim()
        If String.Equals(savedExampleDisposition, "review_only", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(savedExampleDisposition, "apply_sql", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(savedExampleDisposition, "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(If(payload.currentSqlEditKind, "").Trim(), "run_existing", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim referenceKind As String = If(payload.savedExampleReferenceKind, "").Trim()
        If payload.isReplyToPendingQuestion AndAlso
           String.Equals(If(payload.pendingStateTarget, "").Trim(), "saved_example_selection", StringComparison.OrdinalIgnoreCase) AndAlso
           HasActiveSavedExampleSelectionContext(context) AndAlso
           (String.Equals(referenceKind, "numbered_selection", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(referenceKind, "collective_reference", StringComparison.OrdinalIgnoreCase)) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function IsSavedExampleDerivedSourceKind(sourceKind As String) As Boolean
        Dim normalized As String = If(sourceKind, "").Trim()
        Return String.Equals(normalized, "example_report", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "successful_query", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Keyword test on the latest user message plus the action evidence. A null context or payload
    ''' contributes only empty text, and all-blank text returns False.
    ''' </summary>
    Private Shared Function LatestTurnExplicitlyRequestsSavedExampleRetrieval(context As ReportBuilderRequestContext,
                                                                              payload As IntentAgentPayload) As Boolean
        Dim requestText As String = String.Join(" ",
                                                If(context?.LatestUserMessage, ""),
                                                If(payload?.latestTurnActionEvidence, "")).Trim()
        If String.IsNullOrWhiteSpace(requestText) Then Return False

        ' Matches a retrieval verb followed within 80 characters by a saved-example noun, for
        ' example "show me the saved examples" or "load the report again".
        If Regex.IsMatch(requestText,
                         "\b(?:list|show|search|find|pull|retrieve|open|load|select|choose|get)\b.{0,80}\b(?:saved\s+)?(?:example|examples|report|reports|query|queries|option|number|#)\b",
                         RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' Otherwise it matches a noun followed by a one- or two-digit number or a number word,
        ' such as "example 3", "option #12" or "saved query two". "example 123" does not match,
        ' because no word boundary follows the first two digits.
        Return Regex.IsMatch(requestText,
                             "\b(?:saved\s+)?(?:example|report|query|option)\s+(?:#\s*)?(?:\d{1,2}|one|two|three|four|five|six|seven|eight|nine|ten|eleven|twelve|first|second|third|fourth|fifth|sixth|seventh|eighth|ninth|tenth|eleventh|twelfth)\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Only list, search and retrieve count. Callers trim first, and a blank or none value returns
    ''' False.
    ''' </summary>
    Private Shared Function IsSavedExampleMode(value As String) As Boolean
        Return String.Equals(value, "list", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "search", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "retrieve", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Both phrases must appear, in any order and any case.
    ''' </summary>
    Private Shared Function LooksLikeCurrentSqlRewrite(value As String) As Boolean
        Dim normalized As String = If(value, "").Trim()
        Return normalized.IndexOf("current query", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               normalized.IndexOf("preserve existing selected fields", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Three patterns flag a request for runnable output: a build verb near a query noun, a run or
    ''' preview verb near a query noun or pronoun, or a show or list verb near rows or results. For
    ''' example, "what columns are on the orders table" matches none, while "run it" matches the
    ''' second.
    ''' </summary>
    Private Shared Function RequestTextAsksForExecutableQueryOutput(value As String) As Boolean
        Dim normalized As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return False

        Return Regex.IsMatch(normalized, "\b(?:build|create|write|generate|make|draft)\b.{0,80}\b(?:query|sql|report|select)\b", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(normalized, "\b(?:run|execute|preview|sample)\b.{0,80}\b(?:query|sql|report|it|that|results?)\b", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(normalized, "\b(?:show|list|return|get|pull)\b.{0,60}\b(?:top|rows?|records?|results?)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Separate entry point that turns a feedback_only or promotion_response turn into a plain
    ''' answer. It declines while pending unbounded SQL or a pending clarification exists, or while
    ''' the feedback still belongs to an active task, so pending questions stay open.
    ''' </summary>
    Friend Function NormalizeTerminalFeedback(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        Dim disposition As String = If(payload.latestTurnDisposition, "").Trim()
        If Not String.Equals(disposition, "feedback_only", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(disposition, "promotion_response", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(ResolvePendingUnboundedRunSql(context)) OrElse
           Not String.IsNullOrWhiteSpace(context.PendingQueryClarificationQuestion) Then
            Return False
        End If
        If IsRecoverableActiveTaskFeedback(context, payload) Then
            Return False
        End If

        payload.intent = "answer"
        payload.openedReportAction = "none"
        payload.queryAction = "none"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.memoryAction = "none"
        payload.clarificationQuestion = ""
        ' Unlike the Apply rules, this overwrites the effective request with the latest message
        ' even when the model supplied one.
        payload.effectiveUserRequest = If(context.LatestUserMessage, "").Trim()
        payload.summary = NormalizeSummary(payload.summary,
                                           "The latest user message is terminal feedback with no requested ReportBuilder query action.")
        Return True
    End Function

    ''' <summary>
    ''' Recoverable only for feedback_only, not promotion_response, with a continue_task or
    ''' resume_pending state action and no requested action of any kind. The conversation task frame
    ''' must also still hold an objective, summary, pending state id or last request.
    ''' </summary>
    Private Function IsRecoverableActiveTaskFeedback(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then Return False
        If Not String.Equals(If(payload.latestTurnDisposition, "").Trim(), "feedback_only", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim stateAction As String = NormalizeStateAction(payload.stateAction, payload)
        If Not String.Equals(stateAction, "continue_task", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(stateAction, "resume_pending", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If Not IsEmptyOrNone(payload.queryAction) OrElse
           Not IsEmptyOrNone(payload.openedReportAction) OrElse
           Not IsEmptyOrNone(payload.pendingUnboundedAction) OrElse
           Not IsEmptyOrNone(payload.memoryAction) OrElse
           Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse
           Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) Then
            Return False
        End If

        Dim task As ReportBuilderConversationTaskFrame = context.ConversationState
        Return task IsNot Nothing AndAlso
               (Not IsEmptyOrNone(task.ActiveObjective) OrElse
                Not String.IsNullOrWhiteSpace(task.TaskSummary) OrElse
                Not String.IsNullOrWhiteSpace(task.PendingStateId) OrElse
                Not String.IsNullOrWhiteSpace(task.LastEffectiveUserRequest))
    End Function

    ''' <summary>
    ''' Returns "" when the callback is unset or returns Nothing, so every comparison against a
    ''' state action fails instead of throwing.
    ''' </summary>
    Private Function NormalizeStateAction(value As String, payload As IntentAgentPayload) As String
        If _callbacks.NormalizeStateAction Is Nothing Then Return ""
        Return If(_callbacks.NormalizeStateAction.Invoke(value, payload), "")
    End Function

    ''' <summary>
    ''' An empty result means there is no pending unbounded SQL; both Apply and
    ''' NormalizeTerminalFeedback read it that way.
    ''' </summary>
    Private Function ResolvePendingUnboundedRunSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolvePendingUnboundedRunSql Is Nothing Then Return ""
        Return If(_callbacks.ResolvePendingUnboundedRunSql.Invoke(context), "")
    End Function

    ''' <summary>
    ''' Does nothing when the callback is unset, yet Apply still returns its run-full or decline
    ''' tag.
    ''' </summary>
    Private Sub ApplyPendingUnboundedRunFullDecision(context As ReportBuilderRequestContext,
                                                     payload As IntentAgentPayload)
        _callbacks.ApplyPendingUnboundedRunFullDecision?.Invoke(context, payload)
    End Sub

    ''' <summary>
    ''' Does nothing when the callback is unset, while Apply still returns the filter-reply tag.
    ''' </summary>
    Private Sub ApplyPendingUnboundedAddFiltersDecision(context As ReportBuilderRequestContext,
                                                        payload As IntentAgentPayload)
        _callbacks.ApplyPendingUnboundedAddFiltersDecision?.Invoke(context, payload)
    End Sub

    ''' <summary>
    ''' Does nothing when the callback is unset; Apply's generic pending-unbounded tag is returned
    ''' either way.
    ''' </summary>
    Private Sub NormalizePendingUnboundedRouting(context As ReportBuilderRequestContext,
                                                 payload As IntentAgentPayload)
        _callbacks.NormalizePendingUnboundedRouting?.Invoke(context, payload)
    End Sub

    ''' <summary>
    ''' Does nothing when the callback is unset. Apply then only tags the turn if the payload was
    ''' already a runnable query.
    ''' </summary>
    Private Sub NormalizePendingQueryClarificationRouting(context As ReportBuilderRequestContext,
                                                          payload As IntentAgentPayload)
        _callbacks.NormalizePendingQueryClarificationRouting?.Invoke(context, payload)
    End Sub

    ''' <summary>
    ''' False when the callback is unset. This turns off the numbered-selection pass-through in
    ''' Apply, the explicit-selection case in IsExplicitSavedExampleRetrieval, and one of the
    ''' reference signals for retrieve mode.
    ''' </summary>
    Private Function HasActiveSavedExampleSelectionContext(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasActiveSavedExampleSelectionContext IsNot Nothing AndAlso
               _callbacks.HasActiveSavedExampleSelectionContext.Invoke(context)
    End Function

    ''' <summary>
    ''' Like the wrappers below, this returns False when the delegate is unset and otherwise passes
    ''' the delegate's result through, so False means the rule did not apply.
    ''' </summary>
    Private Function NormalizeSavedExampleNumberReferenceRouting(context As ReportBuilderRequestContext,
                                                                 payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeSavedExampleNumberReferenceRouting IsNot Nothing AndAlso
               _callbacks.NormalizeSavedExampleNumberReferenceRouting.Invoke(context, payload)
    End Function

    Private Function NormalizeSavedExampleCollectiveFilterRouting(context As ReportBuilderRequestContext,
                                                                  payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeSavedExampleCollectiveFilterRouting IsNot Nothing AndAlso
               _callbacks.NormalizeSavedExampleCollectiveFilterRouting.Invoke(context, payload)
    End Function

    Private Function NormalizeSchemaFieldAddRouting(context As ReportBuilderRequestContext,
                                                    payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeSchemaFieldAddRouting IsNot Nothing AndAlso
               _callbacks.NormalizeSchemaFieldAddRouting.Invoke(context, payload)
    End Function

    Private Function NormalizeLatestTurnFilterRouting(context As ReportBuilderRequestContext,
                                                      payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeLatestTurnFilterRouting IsNot Nothing AndAlso
               _callbacks.NormalizeLatestTurnFilterRouting.Invoke(context, payload)
    End Function

    Private Function NormalizeCorrectedSchemaObjectRouting(context As ReportBuilderRequestContext,
                                                           payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeCorrectedSchemaObjectRouting IsNot Nothing AndAlso
               _callbacks.NormalizeCorrectedSchemaObjectRouting.Invoke(context, payload)
    End Function

    ''' <summary>
    ''' Apply's only caller path is a schema lookup aimed at prior schema results; False lets Apply
    ''' return "" with no tag.
    ''' </summary>
    Private Function NormalizeSchemaResultSetRefinementRouting(context As ReportBuilderRequestContext,
                                                               payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeSchemaResultSetRefinementRouting IsNot Nothing AndAlso
               _callbacks.NormalizeSchemaResultSetRefinementRouting.Invoke(context, payload)
    End Function

    Private Function NormalizeTableFieldSchemaQuestionRouting(context As ReportBuilderRequestContext,
                                                              payload As IntentAgentPayload) As Boolean
        Return _callbacks.NormalizeTableFieldSchemaQuestionRouting IsNot Nothing AndAlso
               _callbacks.NormalizeTableFieldSchemaQuestionRouting.Invoke(context, payload)
    End Function

    ''' <summary>
    ''' Without a callback, a non-blank trimmed primary summary wins, and the trimmed fallback is
    ''' used only when the primary is blank. For example, ("  ", "X ") gives "X", and (" kept ",
    ''' "X") gives "kept".
    ''' </summary>
    Private Function NormalizeSummary(primary As String, fallback As String) As String
        If _callbacks.NormalizeSummary Is Nothing Then
            Dim value As String = If(primary, "").Trim()
            Return If(String.IsNullOrWhiteSpace(value), If(fallback, "").Trim(), value)
        End If
        Return _callbacks.NormalizeSummary.Invoke(primary, fallback)
    End Function

    ''' <summary>
    ''' Treats Nothing, empty, whitespace and "none" in any case and with padding as absent. For
    ''' example, " None " is absent, while "nonee" is not.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized As String = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
