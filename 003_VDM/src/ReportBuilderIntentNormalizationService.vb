' Cleans up a structured intent payload for a report-builder request and copies the cleaned values
' onto the request context. Normalize runs fixed steps in order: contract fields are coerced to
' allowed vocabularies, a snapshot is taken, then an optional slash-command callback and a local
' pending-offer rule may rewrite the payload and return a reason code. After that the intent is
' resolved and the context is filled from the final payload. A reason the override registry
' resolves is logged with before and after snapshots and a contract-alignment check, and callbacks
' given at construction supply the remaining normalizers, each with a local fallback when absent.
Option Compare Text

Friend NotInheritable Class ReportBuilderIntentNormalizationService

    ''' <summary>
    ''' Never Nothing after construction, although any single delegate on it may be Nothing, which
    ''' is why each Invoke helper checks its own delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderIntentNormalizationCallbacks

    ''' <summary>
    ''' Each set below is the allowed vocabulary for one payload field. NormalizeEnumValue accepts a
    ''' value only when its trimmed text is a member, compared ordinally ignoring case, and
    ''' otherwise substitutes the field's fallback. Most sets contain "none" because that is the
    ''' usual fallback.
    ''' </summary>
    Private Shared ReadOnly PendingStateTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "pending_unbounded_sql", "pending_query_clarification", "saved_example_selection", "prior_schema_results"
    }

    Private Shared ReadOnly UserCorrectionTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "schema_object", "current_sql", "saved_example", "parameter_value"
    }

    Private Shared ReadOnly SavedExampleReferenceKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "numbered_selection", "collective_reference", "search_request"
    }

    Private Shared ReadOnly SavedExampleDispositions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "review_only", "apply_sql", "adapt_as_guidance", "run_existing"
    }

    ''' <summary>
    ''' Has no "none" member; NormalizeSavedExampleSourceKind uses "all" as the fallback for missing
    ''' or unknown values.
    ''' </summary>
    Private Shared ReadOnly SavedExampleSourceKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "all", "example_report", "successful_query"
    }

    Private Shared ReadOnly CurrentSqlEditKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "add_filter", "remove_filter", "add_column", "remove_column", "change_sort", "change_grouping", "format", "run_existing"
    }

    Private Shared ReadOnly SafetyDecisionIntents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "preview_sample", "add_filters", "run_full", "decline"
    }

    ''' <summary>
    ''' Every value InferWorkflowPath can return is a member here, so an inferred fallback always
    ''' survives the later re-check in ReconcileDerivedContractFields.
    ''' </summary>
    Private Shared ReadOnly WorkflowPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "answer", "schema_lookup", "build_query", "modify_current_sql", "retrieve_saved_example", "run_current_sql", "run_opened_report", "memory_action", "clarify", "blocked"
    }

    ''' <summary>
    ''' Every value InferUserGoal can return is a member here, so an inferred goal is never
    ''' discarded by the later re-check.
    ''' </summary>
    Private Shared ReadOnly UserGoals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "explore", "inspect", "build", "revise", "run", "compare", "explain", "recover", "remember", "unknown"
    }

    ''' <summary>
    ''' This field falls back to "other" rather than "none".
    ''' </summary>
    Private Shared ReadOnly RequestKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "business_data", "knowledge_catalog", "saved_report_review", "saved_report_run", "schema_metadata", "ambiguous_information", "other"
    }

    ''' <summary>
    ''' "needs_clarification" is also written by ReconcileDerivedContractFields when the workflow
    ''' path is blocked but the reason is still "none".
    ''' </summary>
    Private Shared ReadOnly BlockingReasons As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "none", "missing_state", "ambiguous_target", "unsafe_run", "stale_context", "insufficient_schema", "conflicting_knowledge", "needs_clarification"
    }

    Friend Sub New(callbacks As ReportBuilderIntentNormalizationCallbacks)
        ' Later code reads members of _callbacks without a null check because of this default; a
        ' missing delegate then triggers the local fallback in the matching Invoke helper.
        _callbacks = If(callbacks, New ReportBuilderIntentNormalizationCallbacks())
    End Sub

    ''' <summary>
    ''' Returns the resolved intent and routing-override details and leaves the payload and context
    ''' mutated. The order matters: the snapshot must follow coercion, the feedback cleanup must
    ''' precede the offer check, and the context is filled only after every payload rewrite.
    ''' </summary>
    Friend Function Normalize(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As ReportBuilderIntentNormalizationResult
        ' Runs first so the snapshot, both callbacks and the derived-field reconciliation all see
        ' values already limited to the allowed vocabularies.
        NormalizeContractFields(payload)

        Dim routingOverrideReason As String = ""
        ' Captured after coercion and before any routing rewrite, so the logged "Original" shows
        ' coerced values rather than raw payload text. Any difference from the final snapshot
        ' therefore comes from the slash-command callback and the steps after it.
        Dim originalSnapshot = CaptureSnapshot(payload)
        ' The slash-command reason has priority: it is stored first, and the derived reason below
        ' only fills in when this one is blank.
        Dim commandOverrideReason As String = InvokeString(_callbacks.NormalizeSlashCommandRouting, context, payload)
        If Not String.IsNullOrWhiteSpace(commandOverrideReason) Then
            routingOverrideReason = commandOverrideReason
        End If

        ' Must run before ReconcileDerivedContractFields, because the pending-offer check rejects
        ' any payload whose successfulQueryFeedbackAction is still set.
        NormalizeSuccessfulQueryFeedbackActionConsistency(payload)
        ' The reconciliation and its payload rewrite always run, even when the slash-command
        ' callback already gave a reason; only the returned code is ignored in that case.
        Dim derivedContractOverrideReason As String = ReconcileDerivedContractFields(context, payload)
        If String.IsNullOrWhiteSpace(routingOverrideReason) AndAlso Not String.IsNullOrWhiteSpace(derivedContractOverrideReason) Then
            routingOverrideReason = derivedContractOverrideReason
        End If

        ' Resolved after all payload rewrites, so a pending-offer acceptance that set intent to
        ' "query" is what the callback sees. With no callback the result is "answer" whatever
        ' payload.intent holds.
        Dim normalizedIntent As String = InvokeNormalizeIntent(context, If(payload?.intent, ""))
        ' Runs after the rewrites so the context receives the final values, not the model's
        ' original ones.
        ApplyContextValues(context, payload)
        ' Only a reason the registry resolves is logged. An unresolved reason is still returned in
        ' the result, just with an empty kind and coverage tag.
        Dim overrideDefinition = ReportBuilderIntentOverrideRegistry.Resolve(routingOverrideReason)
        If overrideDefinition IsNot Nothing Then
            LogOverrideApplied(context, routingOverrideReason, overrideDefinition, originalSnapshot, CaptureSnapshot(payload), normalizedIntent)
        End If

        ' SuppressedModelFallbackReasonCode is always empty in results built here.
        Return New ReportBuilderIntentNormalizationResult() With {
            .RoutingOverrideReason = routingOverrideReason,
            .RoutingOverrideKind = If(overrideDefinition Is Nothing, "", overrideDefinition.Kind.ToString()),
            .RoutingOverrideCoverageTag = If(overrideDefinition?.EvalCoverageTag, ""),
            .SuppressedModelFallbackReasonCode = "",
            .ResolvedIntent = normalizedIntent
        }
    End Function

    ''' <summary>
    ''' Nothing, whitespace and any casing of "none" count as unset, e.g. " NONE " returns True and
    ''' "run" returns False.
    ''' </summary>
    Private Shared Function IsEmptyOrNone(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Does nothing when either argument is Nothing. Otherwise every listed context field is
    ''' overwritten, with empty text when the payload value is Nothing, so no earlier value of these
    ''' fields survives the call.
    ''' </summary>
    Private Sub ApplyContextValues(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse payload Is Nothing Then
            Return
        End If

        context.QueryAction = If(payload.queryAction, "").Trim()
        context.PendingUnboundedAction = If(payload.pendingUnboundedAction, "").Trim()
        context.SafetyDecisionIntent = If(payload.safetyDecisionIntent, "").Trim()
        ' Negative counts clamp to zero, e.g. -5 becomes 0, while 25 stays 25.
        context.PreviewRowCount = Math.Max(0, payload.previewRowCount)
        context.CurrentSqlEditKind = If(payload.currentSqlEditKind, "").Trim()
        context.EffectiveUserRequest = InvokeNormalizeEffectiveUserRequest(context, payload.effectiveUserRequest)
        context.RequestKind = If(payload.requestKind, "").Trim()
        ' With no normalizer callback, the supplied parameter values are replaced by an empty list
        ' rather than passed through.
        context.SuppliedVdmParameterValues = InvokeNormalizeVdmParameterValues(payload.parameterValues)
        context.SavedExampleMode = InvokeNormalizeSavedExampleMode(payload.savedExampleMode)
        context.SavedExampleDisposition = If(payload.savedExampleDisposition, "").Trim()
        context.SavedExampleReferenceKind = If(payload.savedExampleReferenceKind, "").Trim()
        ' Applies the same "all" fallback as the contract step, so the context never receives a
        ' blank or unknown source kind.
        context.SavedExampleSourceKind = NormalizeSavedExampleSourceKind(payload.savedExampleSourceKind)
        context.SavedExampleSearchText = If(payload.savedExampleSearchText, "").Trim()
    End Sub

    ''' <summary>
    ''' With no callback the intent is always "answer"; with one, the callback alone decides.
    ''' </summary>
    Private Function InvokeNormalizeIntent(context As ReportBuilderRequestContext, intent As String) As String
        Return If(_callbacks.NormalizeIntent Is Nothing, "answer", _callbacks.NormalizeIntent.Invoke(context, intent))
    End Function

    ''' <summary>
    ''' Without a callback the fallback only trims, turning Nothing into "".
    ''' </summary>
    Private Function InvokeNormalizeEffectiveUserRequest(context As ReportBuilderRequestContext, effectiveUserRequest As String) As String
        Return If(_callbacks.NormalizeEffectiveUserRequest Is Nothing, If(effectiveUserRequest, "").Trim(), _callbacks.NormalizeEffectiveUserRequest.Invoke(context, effectiveUserRequest))
    End Function

    Private Function InvokeNormalizeVdmParameterValues(values As IEnumerable(Of VdmParameterValuePayload)) As List(Of VdmParameterValuePayload)
        Return If(_callbacks.NormalizeVdmParameterValues Is Nothing, New List(Of VdmParameterValuePayload)(), _callbacks.NormalizeVdmParameterValues.Invoke(values))
    End Function

    ''' <summary>
    ''' Without a callback the mode becomes "" whatever the payload held.
    ''' </summary>
    Private Function InvokeNormalizeSavedExampleMode(value As String) As String
        Return If(_callbacks.NormalizeSavedExampleMode Is Nothing, "", _callbacks.NormalizeSavedExampleMode.Invoke(value))
    End Function

    ''' <summary>
    ''' Turns both a missing callback and a Nothing return into "", so callers only need to test for
    ''' blank text.
    ''' </summary>
    Private Shared Function InvokeString(callback As Func(Of ReportBuilderRequestContext, IntentAgentPayload, String), context As ReportBuilderRequestContext, payload As IntentAgentPayload) As String
        Return If(callback Is Nothing, "", If(callback.Invoke(context, payload), ""))
    End Function

    ''' <summary>
    ''' A Nothing payload yields a snapshot of defaults. Otherwise each string field has Nothing
    ''' replaced by "", and both lists are copied with ToList, so later changes to the payload's
    ''' lists do not alter a snapshot already taken.
    ''' </summary>
    Private Shared Function CaptureSnapshot(payload As IntentAgentPayload) As IntentPayloadSnapshot
        If payload Is Nothing Then
            Return New IntentPayloadSnapshot()
        End If

        Return New IntentPayloadSnapshot() With {
            .Intent = If(payload.intent, ""),
            .QueryAction = If(payload.queryAction, ""),
            .OpenedReportAction = If(payload.openedReportAction, ""),
            .PendingUnboundedAction = If(payload.pendingUnboundedAction, ""),
            .MemoryAction = If(payload.memoryAction, ""),
            .SuccessfulQueryFeedbackAction = If(payload.successfulQueryFeedbackAction, ""),
            .RejectedQueryFeedbackAction = If(payload.rejectedQueryFeedbackAction, ""),
            .PendingStateTarget = If(payload.pendingStateTarget, ""),
            .IsReplyToPendingQuestion = payload.isReplyToPendingQuestion,
            .RequiresSchemaLookup = payload.requiresSchemaLookup,
            .UserCorrectionTarget = If(payload.userCorrectionTarget, ""),
            .SavedExampleReferenceKind = If(payload.savedExampleReferenceKind, ""),
            .SavedExampleDisposition = If(payload.savedExampleDisposition, ""),
            .CurrentSqlEditKind = If(payload.currentSqlEditKind, ""),
            .SafetyDecisionIntent = If(payload.safetyDecisionIntent, ""),
            .FollowUpMode = If(payload.followUpMode, ""),
            .LatestTurnDisposition = If(payload.latestTurnDisposition, ""),
            .LatestTurnActionEvidence = If(payload.latestTurnActionEvidence, ""),
            .EffectiveUserRequest = If(payload.effectiveUserRequest, ""),
            .WorkflowPath = If(payload.workflowPath, ""),
            .UserGoal = If(payload.userGoal, ""),
            .SourceReferences = (If(payload.sourceReferences, New List(Of String)())).ToList(),
            .BlockingReason = If(payload.blockingReason, ""),
            .BlockingAlternatives = (If(payload.blockingAlternatives, New List(Of String)())).ToList(),
            .SavedExampleMode = If(payload.savedExampleMode, ""),
            .SavedExampleSourceKind = If(payload.savedExampleSourceKind, ""),
            .SavedExampleSearchText = If(payload.savedExampleSearchText, ""),
            .ClarificationQuestion = If(payload.clarificationQuestion, ""),
            .Summary = If(payload.summary, ""),
            .PreviewRowCount = payload.previewRowCount
        }
    End Function

    ''' <summary>
    ''' Writes one event describing an applied override. The caller only calls it with a non-null
    ''' definition, which the Kind and AllowedPayloadFields reads rely on.
    ''' </summary>
    Private Shared Sub LogOverrideApplied(context As ReportBuilderRequestContext, reasonCode As String, definition As ReportBuilderIntentOverrideDefinition, originalSnapshot As IntentPayloadSnapshot, finalSnapshot As IntentPayloadSnapshot, resolvedIntent As String)
        ' Any exception during logging is swallowed, so a logging failure never changes the
        ' normalization result.
        Try
            BridgitChatLogger.LogEvent(If(context?.ChatId, ""), "reportbuilder.intent_override_applied", New With {
                .ReasonCode = If(reasonCode, "").Trim(),
                .Kind = definition.Kind.ToString(),
                definition.OwnerCategory,
                definition.Description,
                definition.IsRegistered,
                definition.PlannedRemovalCondition,
                .NeedsEvalCoverage = (Not definition.IsRegistered) OrElse (definition.Kind <> ReportBuilderIntentOverrideKind.LegacyInference AndAlso String.IsNullOrWhiteSpace(definition.EvalCoverageTag)),
                definition.EvalCoverageTag,
                .ContractAlignment = BuildContractAlignment(definition, originalSnapshot),
                .AllowedPayloadFields = definition.AllowedPayloadFields.ToList(),
                .Original = New With {
                    originalSnapshot.Intent,
                    originalSnapshot.QueryAction,
                    originalSnapshot.WorkflowPath,
                    originalSnapshot.UserGoal,
                    originalSnapshot.SourceReferences,
                    originalSnapshot.BlockingReason,
                    originalSnapshot.OpenedReportAction,
                    originalSnapshot.PendingUnboundedAction,
                    originalSnapshot.MemoryAction,
                    originalSnapshot.PendingStateTarget,
                    originalSnapshot.IsReplyToPendingQuestion,
                    originalSnapshot.RequiresSchemaLookup,
                    originalSnapshot.UserCorrectionTarget,
                    originalSnapshot.SavedExampleReferenceKind,
                    originalSnapshot.CurrentSqlEditKind,
                    originalSnapshot.SafetyDecisionIntent,
                    originalSnapshot.SavedExampleMode,
                    originalSnapshot.LatestTurnDisposition,
                    originalSnapshot.FollowUpMode
                },
                .Final = New With {
                    finalSnapshot.Intent,
                    .ResolvedIntent = If(resolvedIntent, ""),
                    finalSnapshot.QueryAction,
                    finalSnapshot.WorkflowPath,
                    finalSnapshot.UserGoal,
                    finalSnapshot.SourceReferences,
                    finalSnapshot.BlockingReason,
                    finalSnapshot.BlockingAlternatives,
                    finalSnapshot.OpenedReportAction,
                    finalSnapshot.PendingUnboundedAction,
                    finalSnapshot.MemoryAction,
                    finalSnapshot.PendingStateTarget,
                    finalSnapshot.IsReplyToPendingQuestion,
                    finalSnapshot.RequiresSchemaLookup,
                    finalSnapshot.UserCorrectionTarget,
                    finalSnapshot.SavedExampleReferenceKind,
                    finalSnapshot.CurrentSqlEditKind,
                    finalSnapshot.SafetyDecisionIntent,
                    finalSnapshot.SavedExampleMode,
                    finalSnapshot.LatestTurnDisposition,
                    finalSnapshot.FollowUpMode
                },
                .Context = New With {
                    .PendingUnboundedAction = If(context?.PendingUnboundedAction, ""),
                    .HasPendingQueryClarification = Not String.IsNullOrWhiteSpace(If(context?.PendingQueryClarificationQuestion, "")),
                    .PendingQueryClarificationAction = If(context?.PendingQueryClarificationAction, ""),
                    .HasLastSchemaResultSet = context?.WorkingContext?.LastSchemaResultSet IsNot Nothing,
                    .SlashCommand = If(context?.SlashCommand?.CommandName, "")
                }
            }, If(context?.ConnectionName, ""), BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Order inside matters. The workflowPath fallback is inferred from the payload as it stands at
    ''' that moment, and userGoal is inferred only after workflowPath has been coerced, so
    ''' InferUserGoal reads an allowed path.
    ''' </summary>
    Private Shared Sub NormalizeContractFields(payload As IntentAgentPayload)
        If payload Is Nothing Then
            Return
        End If

        ' Each field that fails its vocabulary gets its fallback; an allowed value is lowercased,
        ' e.g. "Pending_Unbounded_SQL" becomes "pending_unbounded_sql".
        payload.pendingStateTarget = NormalizeEnumValue(payload.pendingStateTarget, PendingStateTargets, "none")
        payload.userCorrectionTarget = NormalizeEnumValue(payload.userCorrectionTarget, UserCorrectionTargets, "none")
        payload.savedExampleReferenceKind = NormalizeEnumValue(payload.savedExampleReferenceKind, SavedExampleReferenceKinds, "none")
        payload.savedExampleDisposition = NormalizeEnumValue(payload.savedExampleDisposition, SavedExampleDispositions, "none")
        payload.savedExampleSourceKind = NormalizeSavedExampleSourceKind(payload.savedExampleSourceKind)
        payload.requestKind = NormalizeEnumValue(payload.requestKind, RequestKinds, "other")
        payload.currentSqlEditKind = NormalizeEnumValue(payload.currentSqlEditKind, CurrentSqlEditKinds, "none")
        payload.safetyDecisionIntent = NormalizeEnumValue(payload.safetyDecisionIntent, SafetyDecisionIntents, "none")
        ' InferWorkflowPath is evaluated as an argument even when the current value is allowed,
        ' and it reads blockingReason before that field is coerced below. Example: workflowPath ""
        ' with blockingReason "oops" gives "blocked", then blockingReason becomes "none".
        ' ReconcileDerivedContractFields later turns that pair into "needs_clarification".
        payload.workflowPath = NormalizeEnumValue(payload.workflowPath, WorkflowPaths, InferWorkflowPath(payload))
        payload.userGoal = NormalizeEnumValue(payload.userGoal, UserGoals, InferUserGoal(payload))
        payload.blockingReason = NormalizeEnumValue(payload.blockingReason, BlockingReasons, "none")
        ' After this the list holds only allowed, lowercased, distinct entries and is never empty.
        payload.sourceReferences = NormalizeSourceReferences(payload.sourceReferences)
        If payload.blockingAlternatives Is Nothing Then
            payload.blockingAlternatives = New List(Of String)()
        End If
    End Sub

    ''' <summary>
    ''' Re-applies the vocabularies after the slash-command callback, which receives the payload and
    ''' may have changed these fields. Here an unknown workflowPath becomes "" and an unknown
    ''' userGoal becomes "unknown", not inferred values. Returns a reason code when a local rule
    ''' rewrote the routing, otherwise "".
    ''' </summary>
    Private Function ReconcileDerivedContractFields(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As String
        If payload Is Nothing Then
            Return ""
        End If

        payload.workflowPath = NormalizeEnumValue(payload.workflowPath, WorkflowPaths, "")
        payload.userGoal = NormalizeEnumValue(payload.userGoal, UserGoals, "unknown")
        payload.sourceReferences = NormalizeSourceReferences(payload.sourceReferences)
        payload.blockingReason = NormalizeEnumValue(payload.blockingReason, BlockingReasons, "none")
        ' Keeps the rule that a blocked path always carries a concrete reason.
        If String.Equals(payload.workflowPath, "blocked", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(payload.blockingReason, "none", StringComparison.OrdinalIgnoreCase) Then
            payload.blockingReason = "needs_clarification"
        End If
        If payload.blockingAlternatives Is Nothing Then
            payload.blockingAlternatives = New List(Of String)()
        End If

        ' The acceptance check runs last so it reads the coerced workflowPath and userGoal above.
        If NormalizeStructuredPendingAssistantOfferAcceptance(context, payload) Then
            Return "local_pending_assistant_offer_acceptance"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Treats the turn as accepting the pending assistant offer to revise the current SQL only when
    ''' every gate below passes. On success it rewrites the payload into a modify-current query and
    ''' returns True; any failing gate returns False and leaves the payload untouched.
    ''' </summary>
    Private Function NormalizeStructuredPendingAssistantOfferAcceptance(context As ReportBuilderRequestContext, payload As IntentAgentPayload) As Boolean
        If context Is Nothing OrElse payload Is Nothing Then
            Return False
        End If

        ' The context must hold an offer to modify the current SQL, the request text stored with
        ' that offer, and non-blank opened-report SQL to revise.
        If Not String.Equals(If(context.PendingAssistantOfferAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(If(context.PendingAssistantOfferTarget, "").Trim(), "current_sql", StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrWhiteSpace(context.PendingAssistantOfferEffectiveRequest) OrElse String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            Return False
        End If

        ' Any other action already set means the turn is doing something else, so the offer is not
        ' applied.
        If Not IsEmptyOrNone(payload.openedReportAction) OrElse Not IsEmptyOrNone(payload.pendingUnboundedAction) OrElse Not IsEmptyOrNone(payload.memoryAction) OrElse Not IsEmptyOrNone(payload.successfulQueryFeedbackAction) OrElse Not IsEmptyOrNone(payload.rejectedQueryFeedbackAction) OrElse Not IsEmptyOrNone(payload.savedExampleMode) Then
            Return False
        End If

        Dim stateAction As String = If(payload.stateAction, "").Trim()
        ' These state actions mean the user is stepping away from the pending offer.
        If String.Equals(stateAction, "answer_side_question", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(stateAction, "switch_task", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(stateAction, "close_pending", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The payload itself must describe a reply to the pending question that revises the
        ' current SQL with a concrete edit kind.
        If Not String.Equals(If(payload.workflowPath, "").Trim(), "modify_current_sql", StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(If(payload.userGoal, "").Trim(), "revise", StringComparison.OrdinalIgnoreCase) OrElse IsEmptyOrNone(payload.currentSqlEditKind) OrElse Not payload.isReplyToPendingQuestion Then
            Return False
        End If

        Dim followUpMode As String = If(payload.followUpMode, "").Trim()
        ' Either signal of continuation is enough, e.g. followUpMode "" with stateAction
        ' "continue_task" passes, while followUpMode "new_request" with stateAction "" fails.
        If Not String.Equals(followUpMode, "accepts_assistant_offer", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(followUpMode, "uses_prior_request", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(stateAction, "resume_pending", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(stateAction, "continue_task", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Forces one consistent modify-current query. The preview count and clarification question
        ' are cleared, and the effective request is replaced by the one stored with the offer, so
        ' later steps work on what was offered.
        payload.intent = "query"
        payload.openedReportAction = "none"
        payload.queryAction = "modify_current"
        payload.pendingUnboundedAction = "none"
        payload.previewRowCount = 0
        payload.userCorrectionTarget = "current_sql"
        payload.clarificationQuestion = ""
        payload.followUpMode = "uses_prior_request"
        payload.latestTurnDisposition = "action_request"
        payload.effectiveUserRequest = context.PendingAssistantOfferEffectiveRequest.Trim()
        ' A summary already in the payload is kept; the fixed sentence only fills a blank one.
        If String.IsNullOrWhiteSpace(payload.summary) Then
            payload.summary = "The user accepted the pending assistant offer to revise the current SQL."
        End If

        ' The offer is cleared only after the payload is rewritten; when no callback is supplied
        ' the null-conditional call is skipped.
        _callbacks.ClearPendingAssistantOffer?.Invoke(context)
        Return True
    End Function

    ''' <summary>
    ''' The first matching rule wins, in this order: a real blocking reason, queryAction, an
    ''' opened-report run, a pending unbounded action, a SQL edit kind, a memory action, a schema
    ''' lookup, a clarification question, then "answer". Example: queryAction "build_new" with
    ''' memoryAction "save" returns "build_query".
    ''' </summary>
    Private Shared Function InferWorkflowPath(payload As IntentAgentPayload) As String
        If payload Is Nothing Then
            Return "answer"
        End If

        If Not String.Equals(If(payload.blockingReason, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.blockingReason, "")) Then
            Return "blocked"
        End If

        ' Lowercased so the cases match regardless of the casing the payload used; an unlisted
        ' action falls through to the later rules.
        Dim queryAction As String = If(payload.queryAction, "").Trim().ToLowerInvariant()
        Select Case queryAction
            Case "build_new"
                Return "build_query"
            Case "modify_current"
                Return "modify_current_sql"
            Case "retrieve_saved_example"
                Return "retrieve_saved_example"
            Case "run_current_sql"
                Return "run_current_sql"
            Case "run_opened_report"
                Return "run_opened_report"
        End Select

        If String.Equals(If(payload.openedReportAction, ""), "run", StringComparison.OrdinalIgnoreCase) Then
            Return "run_opened_report"
        End If

        If Not String.Equals(If(payload.pendingUnboundedAction, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.pendingUnboundedAction, "")) Then
            Return "run_current_sql"
        End If

        If Not String.Equals(If(payload.currentSqlEditKind, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.currentSqlEditKind, "")) Then
            ' Only "run_existing" counts as running; every other edit kind counts as modification.
            Return If(String.Equals(payload.currentSqlEditKind, "run_existing", StringComparison.OrdinalIgnoreCase), "run_current_sql", "modify_current_sql")
        End If

        If Not String.Equals(If(payload.memoryAction, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.memoryAction, "")) Then
            Return "memory_action"
        End If

        If payload.requiresSchemaLookup OrElse String.Equals(If(payload.intent, ""), "schema", StringComparison.OrdinalIgnoreCase) Then
            Return "schema_lookup"
        End If

        If Not String.IsNullOrWhiteSpace(If(payload.clarificationQuestion, "")) Then
            Return "clarify"
        End If

        Return "answer"
    End Function

    ''' <summary>
    ''' Precedence is: a real blocking reason, then the workflow path, then queryAction, then
    ''' pending unbounded action, edit kind, memory action, parameter values, schema signals, a
    ''' clarification question, then the turn disposition and intent. Called after workflowPath is
    ''' coerced, so "answer" is the only path that falls through the first Select. Example: path
    ''' "answer", no actions and two parameter values gives "run".
    ''' </summary>
    Private Shared Function InferUserGoal(payload As IntentAgentPayload) As String
        If payload Is Nothing Then
            Return "unknown"
        End If

        If Not String.Equals(If(payload.blockingReason, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.blockingReason, "")) Then
            Return "recover"
        End If

        Select Case (If(payload.workflowPath, "")).Trim().ToLowerInvariant()
            Case "memory_action"
                Return "remember"
            Case "retrieve_saved_example"
                Return "explore"
            Case "schema_lookup"
                Return "inspect"
            Case "build_query"
                Return "build"
            Case "modify_current_sql"
                Return "revise"
            Case "run_current_sql", "run_opened_report"
                Return "run"
            Case "clarify", "blocked"
                Return "recover"
        End Select

        Select Case (If(payload.queryAction, "")).Trim().ToLowerInvariant()
            Case "build_new"
                Return "build"
            Case "modify_current"
                Return "revise"
            Case "retrieve_saved_example"
                Return "explore"
            Case "run_current_sql", "run_opened_report"
                Return "run"
        End Select

        If Not String.Equals(If(payload.pendingUnboundedAction, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.pendingUnboundedAction, "")) Then
            Return "run"
        End If

        If Not String.Equals(If(payload.currentSqlEditKind, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.currentSqlEditKind, "")) Then
            Return If(String.Equals(payload.currentSqlEditKind, "run_existing", StringComparison.OrdinalIgnoreCase), "run", "revise")
        End If

        If Not String.Equals(If(payload.memoryAction, ""), "none", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(If(payload.memoryAction, "")) Then
            Return "remember"
        End If

        ' Supplied parameter values are read as a request to run something.
        If (If(payload.parameterValues, New List(Of VdmParameterValuePayload)())).Count > 0 Then
            Return "run"
        End If

        If payload.requiresSchemaLookup OrElse String.Equals(If(payload.pendingStateTarget, ""), "prior_schema_results", StringComparison.OrdinalIgnoreCase) Then
            Return "inspect"
        End If

        If Not String.IsNullOrWhiteSpace(If(payload.clarificationQuestion, "")) Then
            Return "recover"
        End If

        If String.Equals(If(payload.latestTurnDisposition, ""), "answer_request", StringComparison.OrdinalIgnoreCase) Then
            Return "explain"
        End If

        ' Reached only when nothing above matched; an "answer" intent maps to "explain", anything
        ' else to "unknown".
        If String.Equals(If(payload.intent, ""), "answer", StringComparison.OrdinalIgnoreCase) Then
            Return "explain"
        End If

        Return "unknown"
    End Function

    ''' <summary>
    ''' Decides whether an inferred path should replace the current one. A blank inference never
    ''' does, a blank or out-of-vocabulary current value is always replaced, equal values are kept,
    ''' and otherwise any inference except "answer" wins. Example: current "answer" with inferred
    ''' "build_query" gives True; current "build_query" with inferred "answer" gives False.
    ''' </summary>
    Private Shared Function ShouldReplaceWorkflowPath(currentValue As String, inferredValue As String) As Boolean
        Dim current = If(currentValue, "").Trim()
        Dim inferred = If(inferredValue, "").Trim()
        If String.IsNullOrWhiteSpace(inferred) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(current) OrElse Not WorkflowPaths.Contains(current) Then
            Return True
        End If

        If String.Equals(current, inferred, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return Not String.Equals(inferred, "answer", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Same pattern for goals, with "unknown" treated like blank on both sides. Once the current
    ''' goal is a real one, only action-like inferences replace it. Example: current "explore" with
    ''' inferred "run" gives True; current "run" with inferred "explain" gives False.
    ''' </summary>
    Private Shared Function ShouldReplaceUserGoal(currentValue As String, inferredValue As String) As Boolean
        Dim current = If(currentValue, "").Trim()
        Dim inferred = If(inferredValue, "").Trim()
        If String.IsNullOrWhiteSpace(inferred) OrElse String.Equals(inferred, "unknown", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(current) OrElse Not UserGoals.Contains(current) OrElse String.Equals(current, "unknown", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(current, inferred, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Select Case inferred.ToLowerInvariant()
            Case "build", "revise", "run", "remember", "recover"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Keeps allowed entries in first-seen order, lowercased and without duplicates, falling back
    ''' to a single "none". Example: [" Current_SQL ", "current_sql", "bogus"] becomes
    ''' ["current_sql"], and an empty or Nothing input becomes ["none"].
    ''' </summary>
    Private Shared Function NormalizeSourceReferences(values As IEnumerable(Of String)) As List(Of String)
        Dim allowed = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "current_report",
            "current_sql",
            "latest_visible_result",
            "saved_example",
            "live_schema",
            "schema_vocabulary",
            "successful_query",
            "profile_guidance",
            "prior_conversation",
            "user_memory",
            "none"
        }

        Dim normalized As New List(Of String)()
        For Each value As String In If(values, Array.Empty(Of String)())
            Dim candidate = If(value, "").Trim().ToLowerInvariant()
            ' Entries are already lowercased, so the duplicate check only has to compare like
            ' text. "none" is allowed alongside real references, so ["none", "live_schema"] stays
            ' as both.
            If allowed.Contains(candidate) AndAlso Not normalized.Contains(candidate, StringComparer.OrdinalIgnoreCase) Then
                normalized.Add(candidate)
            End If
        Next

        If normalized.Count = 0 Then
            normalized.Add("none")
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Adds the references implied by the context and payload, dropping a lone "none" placeholder
    ''' first. "prior_conversation" is always added, so the list always ends non-empty.
    ''' </summary>
    Private Shared Sub AugmentSourceReferences(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If payload Is Nothing Then
            Return
        End If

        ' When payload.sourceReferences is not Nothing, this is the same list instance, so the
        ' additions below change it in place.
        Dim references = If(payload.sourceReferences, New List(Of String)())
        If references.Count = 1 AndAlso String.Equals(references(0), "none", StringComparison.OrdinalIgnoreCase) Then
            references.Clear()
        End If

        AddSourceReference(references, "prior_conversation")
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.CurrentReportContext) Then
            AddSourceReference(references, "current_report")
        End If
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            AddSourceReference(references, "current_sql")
        End If
        If String.Equals(If(payload.workflowPath, ""), "modify_current_sql", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(If(payload.workflowPath, ""), "run_current_sql", StringComparison.OrdinalIgnoreCase) Then
            AddSourceReference(references, "current_sql")
        End If
        If payload.requiresSchemaLookup OrElse String.Equals(If(payload.workflowPath, ""), "schema_lookup", StringComparison.OrdinalIgnoreCase) Then
            AddSourceReference(references, "live_schema")
        End If
        If String.Equals(If(payload.workflowPath, ""), "retrieve_saved_example", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.savedExampleReferenceKind, ""), "none", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.savedExampleMode, ""), "none", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.IsNullOrWhiteSpace(If(payload.savedExampleSearchText, "")) OrElse
           (If(payload.parameterValues, New List(Of VdmParameterValuePayload)())).Count > 0 Then
            AddSourceReference(references, "saved_example")
        End If
        If String.Equals(If(payload.savedExampleSourceKind, ""), "successful_query", StringComparison.OrdinalIgnoreCase) Then
            AddSourceReference(references, "successful_query")
        End If
        If String.Equals(If(payload.workflowPath, ""), "memory_action", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(If(payload.memoryAction, ""), "none", StringComparison.OrdinalIgnoreCase) Then
            AddSourceReference(references, "user_memory")
        End If
        If references.Count = 0 Then
            references.Add("none")
        End If
        payload.sourceReferences = references
    End Sub

    ''' <summary>
    ''' Ignores a Nothing list or blank value, and skips a value already present in any casing.
    ''' </summary>
    Private Shared Sub AddSourceReference(references As List(Of String), value As String)
        If references IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value) AndAlso Not references.Contains(value, StringComparer.OrdinalIgnoreCase) Then
            references.Add(value)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a successful-query feedback action only when the latest turn is a "promotion_response"
    ''' and no query, opened-report, pending-unbounded or memory action is set; otherwise it becomes
    ''' "none". Example: feedback "promote" with queryAction "build_new" is reset to "none".
    ''' </summary>
    Private Shared Sub NormalizeSuccessfulQueryFeedbackActionConsistency(payload As IntentAgentPayload)
        If payload Is Nothing OrElse IsEmptyOrNone(payload.successfulQueryFeedbackAction) Then
            Return
        End If

        If Not String.Equals(If(payload.latestTurnDisposition, "").Trim(), "promotion_response", StringComparison.OrdinalIgnoreCase) OrElse Not IsEmptyOrNone(payload.queryAction) OrElse Not IsEmptyOrNone(payload.openedReportAction) OrElse Not IsEmptyOrNone(payload.pendingUnboundedAction) OrElse Not IsEmptyOrNone(payload.memoryAction) Then
            payload.successfulQueryFeedbackAction = "none"
        End If
    End Sub

    ''' <summary>
    ''' Example: " Run_Full " with SafetyDecisionIntents returns "run_full", while "maybe" returns
    ''' the fallback. The fallback is returned as given, without lowercasing or a membership check,
    ''' which is why an inferred value or "" can pass through.
    ''' </summary>
    Private Shared Function NormalizeEnumValue(value As String, allowedValues As HashSet(Of String), fallback As String) As String
        Dim candidate = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(candidate) OrElse allowedValues Is Nothing OrElse Not allowedValues.Contains(candidate) Then
            Return fallback
        End If

        Return candidate.ToLowerInvariant()
    End Function

    Private Shared Function NormalizeSavedExampleSourceKind(value As String) As String
        Return NormalizeEnumValue(value, SavedExampleSourceKinds, "all")
    End Function

    ''' <summary>
    ''' Counts only the fields the definition expects. Example: expected pendingStateTarget
    ''' "pending_unbounded_sql" and isReplyToPendingQuestion True against a snapshot holding "none"
    ''' and True gives 2 expected, 1 matched, not aligned, and one mismatch entry.
    ''' </summary>
    Private Shared Function BuildContractAlignment(definition As ReportBuilderIntentOverrideDefinition, snapshot As IntentPayloadSnapshot) As Object
        Dim mismatches As New List(Of Object)()
        Dim expectedFieldCount As Integer = 0
        Dim matchedFieldCount As Integer = 0

        CompareExpectedString("pendingStateTarget", definition.ExpectedPendingStateTarget, snapshot.PendingStateTarget, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedBoolean("isReplyToPendingQuestion", definition.ExpectedIsReplyToPendingQuestion, snapshot.IsReplyToPendingQuestion, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedBoolean("requiresSchemaLookup", definition.ExpectedRequiresSchemaLookup, snapshot.RequiresSchemaLookup, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedString("userCorrectionTarget", definition.ExpectedUserCorrectionTarget, snapshot.UserCorrectionTarget, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedString("savedExampleReferenceKind", definition.ExpectedSavedExampleReferenceKind, snapshot.SavedExampleReferenceKind, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedString("currentSqlEditKind", definition.ExpectedCurrentSqlEditKind, snapshot.CurrentSqlEditKind, expectedFieldCount, matchedFieldCount, mismatches)
        CompareExpectedString("safetyDecisionIntent", definition.ExpectedSafetyDecisionIntent, snapshot.SafetyDecisionIntent, expectedFieldCount, matchedFieldCount, mismatches)

        Return New With {
            .ExpectedFieldCount = expectedFieldCount,
            .MatchedFieldCount = matchedFieldCount,
            .IsAligned = expectedFieldCount > 0 AndAlso expectedFieldCount = matchedFieldCount,
            .Mismatches = mismatches
        }
    End Function

    ''' <summary>
    ''' A blank expectation is skipped entirely. Otherwise both sides are trimmed and compared
    ''' ignoring case, e.g. "Current_SQL " matches "current_sql"; a mismatch is recorded with the
    ''' trimmed values.
    ''' </summary>
    Private Shared Sub CompareExpectedString(fieldName As String,
                                             expected As String,
                                             actual As String,
                                             ByRef expectedFieldCount As Integer,
                                             ByRef matchedFieldCount As Integer,
                                             mismatches As List(Of Object))
        Dim normalizedExpected As String = If(expected, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedExpected) Then
            Return
        End If

        expectedFieldCount += 1
        Dim normalizedActual As String = If(actual, "").Trim()
        If String.Equals(normalizedExpected, normalizedActual, StringComparison.OrdinalIgnoreCase) Then
            matchedFieldCount += 1
        Else
            mismatches.Add(New With {.FieldName = fieldName, .Expected = normalizedExpected, .Actual = normalizedActual})
        End If
    End Sub

    ''' <summary>
    ''' An expectation of Nothing is skipped; True or False is counted and compared directly with
    ''' the snapshot value.
    ''' </summary>
    Private Shared Sub CompareExpectedBoolean(fieldName As String,
                                              expected As Boolean?,
                                              actual As Boolean,
                                              ByRef expectedFieldCount As Integer,
                                              ByRef matchedFieldCount As Integer,
                                              mismatches As List(Of Object))
        If Not expected.HasValue Then
            Return
        End If

        expectedFieldCount += 1
        If expected.Value = actual Then
            matchedFieldCount += 1
        Else
            mismatches.Add(New With {.FieldName = fieldName, .Expected = expected.Value, .Actual = actual})
        End If
    End Sub

    ''' <summary>
    ''' Every string defaults to "" and both lists start empty, so a snapshot taken from a Nothing
    ''' payload logs blank values instead of Nothing.
    ''' </summary>
    Private NotInheritable Class IntentPayloadSnapshot
        Friend Property Intent As String = ""
        Friend Property QueryAction As String = ""
        Friend Property OpenedReportAction As String = ""
        Friend Property PendingUnboundedAction As String = ""
        Friend Property MemoryAction As String = ""
        Friend Property SuccessfulQueryFeedbackAction As String = ""
        Friend Property RejectedQueryFeedbackAction As String = ""
        Friend Property PendingStateTarget As String = ""
        Friend Property IsReplyToPendingQuestion As Boolean
        Friend Property RequiresSchemaLookup As Boolean
        Friend Property UserCorrectionTarget As String = ""
        Friend Property SavedExampleReferenceKind As String = ""
        Friend Property SavedExampleDisposition As String = ""
        Friend Property CurrentSqlEditKind As String = ""
        Friend Property SafetyDecisionIntent As String = ""
        Friend Property FollowUpMode As String = ""
        Friend Property LatestTurnDisposition As String = ""
        Friend Property LatestTurnActionEvidence As String = ""
        Friend Property EffectiveUserRequest As String = ""
        Friend Property WorkflowPath As String = ""
        Friend Property UserGoal As String = ""
        Friend Property SourceReferences As New List(Of String)()
        Friend Property BlockingReason As String = ""
        Friend Property BlockingAlternatives As New List(Of String)()
        Friend Property SavedExampleMode As String = ""
        Friend Property SavedExampleSourceKind As String = ""
        Friend Property SavedExampleSearchText As String = ""
        Friend Property ClarificationQuestion As String = ""
        Friend Property Summary As String = ""
        Friend Property PreviewRowCount As Integer
    End Class

End Class
