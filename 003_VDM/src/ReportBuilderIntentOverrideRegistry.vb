''' <summary>
''' Holds a fixed, case-insensitive catalog of intent override definitions, keyed by reason code.
''' Each definition carries a kind, descriptive text, allowed payload fields, an eval coverage tag,
''' an owner category, a removal condition and a set of expected intent-contract values. The catalog
''' is built once, when the shared field is first initialized, by chaining Define (trims text and
''' derives owner and removal text from the kind), Expect (attaches the expected values) and Add
''' (stores by code, later entries replacing earlier ones). Callers read it through Definitions,
''' Resolve, BuildAuditRows and ValidateCoverageTags. Resolve never fails on an unknown non-blank
''' code; it returns a fresh unregistered placeholder that is never stored.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentOverrideRegistry
    ''' <summary>
    ''' Filled by BuildDefinitions the first time the class is used, before any shared member runs;
    ''' nothing in this class adds or removes entries afterwards, so every reader sees the same set
    ''' of codes.
    ''' </summary>
    Private Shared ReadOnly _definitions As Dictionary(Of String, ReportBuilderIntentOverrideDefinition) = BuildDefinitions()

    ''' <summary>
    ''' Builds a new list on each call, ordered by reason code ignoring case, so the order does not
    ''' depend on dictionary insertion order; e.g. 'local_blank_current_sql_build_contract' sorts
    ''' before 'local_corrected_schema_object'.
    ''' </summary>
    Friend Shared Function Definitions() As IReadOnlyList(Of ReportBuilderIntentOverrideDefinition)
        Return _definitions.Values.OrderBy(Function(definition) definition.ReasonCode, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Looks up one reason code and always gives a definition for non-blank input, falling back to
    ''' a placeholder for codes not in the catalog.
    ''' </summary>
    Friend Shared Function Resolve(reasonCode As String) As ReportBuilderIntentOverrideDefinition
        ' Null becomes empty and surrounding spaces are removed, so '
        ' LOCAL_PENDING_UNBOUNDED_ROUTING ' still finds the registered entry through the
        ' dictionary's case-insensitive comparer.
        Dim key As String = (If(reasonCode, "")).Trim()
        ' Blank or whitespace input returns Nothing rather than a placeholder, so callers must
        ' handle Nothing for blank codes but will not get it for any non-blank code.
        If String.IsNullOrWhiteSpace(key) Then
            Return Nothing
        End If

        Dim definition As ReportBuilderIntentOverrideDefinition = Nothing
        ' A registered code returns the stored catalog entry itself, whatever casing the caller
        ' used.
        If _definitions.TryGetValue(key, definition) Then
            Return definition
        End If

        ' An unknown code gets a newly built placeholder on every call, keeping the trimmed code
        ' in the caller's casing, kind LegacyInference, a blank coverage tag and IsRegistered
        ' False. It is never added to _definitions, so it never shows up in Definitions,
        ' BuildAuditRows or ValidateCoverageTags. Its owner category 'unregistered' is written
        ' here directly, not produced by ResolveOwnerCategory.
        Return New ReportBuilderIntentOverrideDefinition() With {
            .ReasonCode = key,
            .Kind = ReportBuilderIntentOverrideKind.LegacyInference,
            .Description = "Unregistered local intent override reason code; treat as a governance coverage gap.",
            .RequiredContextState = "unknown",
            .EvalCoverageTag = "",
            .OwnerCategory = "unregistered",
            .PlannedRemovalCondition = "Register the override with an owner category, coverage tag, and explicit removal condition or remove the local override.",
            .IsRegistered = False
        }
    End Function

    ''' <summary>
    ''' Produces one flat row per registered definition in the sorted order from Definitions,
    ''' turning Kind into its enum name and copying AllowedPayloadFields into a new list through
    ''' ToList, so adding to a row's list does not change the catalog entry's list.
    ''' </summary>
    Friend Shared Function BuildAuditRows() As IReadOnlyList(Of ReportBuilderIntentOverrideAuditRow)
        Dim allDefinitions As IReadOnlyList(Of ReportBuilderIntentOverrideDefinition) = Definitions()
        ' HasCoverageTag is derived from EvalCoverageTag being non-blank, while RequiresCoverage
        ' is True on every row, so a row with HasCoverageTag False marks a coverage gap. The seven
        ' Expected values pass through unchanged, with Nullable Booleans kept as Nothing where no
        ' value was given.
        Return allDefinitions.Select(Function(definition) New ReportBuilderIntentOverrideAuditRow() With {
            .ReasonCode = definition.ReasonCode,
            .Kind = definition.Kind.ToString(),
            .Description = definition.Description,
            .AllowedPayloadFields = definition.AllowedPayloadFields.ToList(),
            .RequiredContextState = definition.RequiredContextState,
            .EvalCoverageTag = definition.EvalCoverageTag,
            .OwnerCategory = definition.OwnerCategory,
            .PlannedRemovalCondition = definition.PlannedRemovalCondition,
            .HasCoverageTag = Not String.IsNullOrWhiteSpace(definition.EvalCoverageTag),
            .RequiresCoverage = True,
            .ExpectedPendingStateTarget = definition.ExpectedPendingStateTarget,
            .ExpectedIsReplyToPendingQuestion = definition.ExpectedIsReplyToPendingQuestion,
            .ExpectedRequiresSchemaLookup = definition.ExpectedRequiresSchemaLookup,
            .ExpectedUserCorrectionTarget = definition.ExpectedUserCorrectionTarget,
            .ExpectedSavedExampleReferenceKind = definition.ExpectedSavedExampleReferenceKind,
            .ExpectedCurrentSqlEditKind = definition.ExpectedCurrentSqlEditKind,
            .ExpectedSafetyDecisionIntent = definition.ExpectedSafetyDecisionIntent
        }).ToList()
    End Function

    ''' <summary>
    ''' Runs four independent checks over the registered definitions and returns one message per
    ''' failing definition per check; an empty list means every check passed. Messages are grouped
    ''' by check in the order coverage, owner, removal plan, shim, and within each group follow the
    ''' reason-code order of Definitions.
    ''' </summary>
    Friend Shared Function ValidateCoverageTags() As IReadOnlyList(Of String)
        Dim allDefinitions As IReadOnlyList(Of ReportBuilderIntentOverrideDefinition) = Definitions()
        ' Blank or whitespace tags count as missing; every Define call in this class passes a
        ' non-blank tag, including the interpolated slash-command tags.
        Dim missingCoverage As IEnumerable(Of String) = allDefinitions _
            .Where(Function(definition) String.IsNullOrWhiteSpace(definition.EvalCoverageTag)) _
            .Select(Function(definition) $"Intent override '{definition.ReasonCode}' has no eval coverage tag.")

        ' Define fills OwnerCategory from ResolveOwnerCategory, which returns non-blank text for
        ' every kind, so this group is empty unless an owner category is cleared after
        ' construction.
        Dim missingOwners As IEnumerable(Of String) = allDefinitions _
            .Where(Function(definition) String.IsNullOrWhiteSpace(definition.OwnerCategory)) _
            .Select(Function(definition) $"Intent override '{definition.ReasonCode}' has no owner category.")

        ' Likewise, ResolvePlannedRemovalCondition returns non-blank text on every branch, so
        ' entries built by Define pass this check as constructed.
        Dim missingRemovalPlans As IEnumerable(Of String) = allDefinitions _
            .Where(Function(definition) String.IsNullOrWhiteSpace(definition.PlannedRemovalCondition)) _
            .Select(Function(definition) $"Intent override '{definition.ReasonCode}' has no planned removal condition.")

        ' ResolveOwnerCategory never returns 'temporary_semantic_shim', so this matches only an
        ' owner category set outside Define; any match also fails the removal-plan check above,
        ' giving that definition two messages.
        Dim temporaryShimsWithoutPlan As IEnumerable(Of String) = allDefinitions _
            .Where(Function(definition) _
                String.Equals(definition.OwnerCategory, "temporary_semantic_shim", StringComparison.OrdinalIgnoreCase) _
                AndAlso String.IsNullOrWhiteSpace(definition.PlannedRemovalCondition)) _
            .Select(Function(definition) $"Intent override '{definition.ReasonCode}' is a temporary semantic shim with no planned removal condition.")

        ' Concat keeps the group order, and ToList runs the lazy Where and Select lambdas now,
        ' against the definitions as they are at this call.
        Return missingCoverage.Concat(missingOwners).Concat(missingRemovalPlans).Concat(temporaryShimsWithoutPlan).ToList()
    End Function

    ''' <summary>
    ''' Builds the catalog with the explicit entries first and the generated slash-command entries
    ''' last. Because Add overwrites, a later entry whose reason code matches an earlier one in any
    ''' casing would silently replace it.
    ''' </summary>
    Private Shared Function BuildDefinitions() As Dictionary(Of String, ReportBuilderIntentOverrideDefinition)
        ' OrdinalIgnoreCase makes Resolve's lookup and Add's overwrite rule treat 'Local_X' and
        ' 'local_x' as the same code.
        Dim registry As Dictionary(Of String, ReportBuilderIntentOverrideDefinition) =
            New Dictionary(Of String, ReportBuilderIntentOverrideDefinition)(StringComparer.OrdinalIgnoreCase)

        ' Each entry reads inside out: Define takes reason code, kind, description, required
        ' context, coverage tag and the allowed payload fields as a ParamArray. The values after
        ' it go to Expect in the order pendingStateTarget, isReplyToPendingQuestion,
        ' requiresSchemaLookup, userCorrectionTarget, savedExampleReferenceKind,
        ' currentSqlEditKind, safetyDecisionIntent. Here that gives pending target 'none', reply
        ' False, lookup False and blank values for the rest.
        Add(registry, Expect(Define("local_terminal_feedback_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Corrects terminal feedback and promotion responses into answer-only routing.",
                                      "No pending unbounded SQL or planner clarification.",
                                      "intent-override-terminal-feedback",
                                      "intent", "openedReportAction", "queryAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "clarificationQuestion", "effectiveUserRequest", "summary"),
                                "none",
                                False,
                                False,
                                "",
                                "",
                                "",
                                ""))

        ' Traced through Expect: ExpectedPendingStateTarget 'pending_unbounded_sql',
        ' ExpectedIsReplyToPendingQuestion True, ExpectedRequiresSchemaLookup False and
        ' ExpectedSafetyDecisionIntent 'run_full'. As a StateCorrection it gets owner
        ' 'state_validator' and the state-validation removal text.
        Add(registry, Expect(Define("local_pending_unbounded_full_run_decision",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Maps a short pending unbounded approval into a full-run decision.",
                                      "Pending unbounded SQL exists.",
                                      "intent-override-pending-unbounded-full-run",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary"),
                                "pending_unbounded_sql",
                                True,
                                False,
                                "",
                                "",
                                "",
                                "run_full"))

        ' The sixth and seventh expectation values set ExpectedCurrentSqlEditKind to 'add_filter'
        ' and ExpectedSafetyDecisionIntent to 'add_filters', each stored exactly as written after
        ' trimming.
        Add(registry, Expect(Define("local_pending_unbounded_filter_reply",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Maps an Intent Agent add-filters safety decision into pending unbounded SQL filter routing.",
                                      "Pending unbounded SQL exists and the Intent Agent set safetyDecisionIntent=add_filters.",
                                      "intent-override-pending-unbounded-filter-reply",
                                      "intent", "queryAction", "pendingUnboundedAction", "clarificationQuestion", "effectiveUserRequest", "summary"),
                                "pending_unbounded_sql",
                                True,
                                False,
                                "",
                                "",
                                "add_filter",
                                "add_filters"))

        ' Same expectations as the routing entry further down (pending_unbounded_sql, reply True,
        ' lookup False); the entries differ in code, text and allowed fields.
        Add(registry, Expect(Define("local_pending_unbounded_ambiguous_affirmation",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Converts an ambiguous affirmative after an unbounded-query safety prompt into a clarification.",
                                      "Pending unbounded SQL exists and prior assistant offered filter/sample choices.",
                                      "intent-override-pending-unbounded-ambiguous-affirmation",
                                      "intent", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "summary"),
                                "pending_unbounded_sql",
                                True,
                                False,
                                "",
                                "",
                                "",
                                ""))

        ' Only the safety decision intent 'decline' separates this entry's expectations from the
        ' ambiguous-affirmation entry above, which shares the pending target and both Boolean
        ' flags.
        Add(registry, Expect(Define("local_pending_unbounded_decline",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Treats an explicit decline of filter/sample mitigations as approval to run the pending unbounded SQL.",
                                      "Pending unbounded SQL exists and prior assistant offered filter/sample choices.",
                                      "intent-override-pending-unbounded-decline",
                                      "intent", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "effectiveUserRequest", "summary"),
                                "pending_unbounded_sql",
                                True,
                                False,
                                "",
                                "",
                                "",
                                "decline"))

        ' Has the shortest field list among the pending-unbounded entries: only intent,
        ' queryAction, clarificationQuestion and effectiveUserRequest are allowed.
        Add(registry, Expect(Define("local_pending_unbounded_routing",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Normalizes Intent Agent pending-unbounded actions into executable query routing.",
                                      "Pending unbounded SQL exists.",
                                      "intent-override-pending-unbounded-routing",
                                      "intent", "queryAction", "clarificationQuestion", "effectiveUserRequest"),
                                "pending_unbounded_sql",
                                True,
                                False,
                                "",
                                "",
                                "",
                                ""))

        ' The only entry whose expected pending target is 'pending_query_clarification'.
        Add(registry, Expect(Define("local_pending_query_clarification_routing",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Resumes a pending planner clarification after the user supplies the missing detail.",
                                      "Pending query clarification exists and matches the prior assistant message.",
                                      "intent-override-pending-query-clarification",
                                      "intent", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "effectiveUserRequest", "summary"),
                                "pending_query_clarification",
                                True,
                                False,
                                "",
                                "",
                                "",
                                ""))

        ' Passing Nothing for requiresSchemaLookup leaves that Nullable(Of Boolean) expectation
        ' without a value, which is not the same as an explicit False; audit rows carry it through
        ' as an empty ExpectedRequiresSchemaLookup.
        Add(registry, Expect(Define("local_pending_assistant_offer_acceptance",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Repairs contradictory top-level routing after the Intent Agent structurally accepts a pending current-SQL revision offer.",
                                      "A pending current-SQL offer and current SQL exist, and the Intent Agent selected modify_current_sql, revise, a concrete edit kind, and a reply to the pending question.",
                                      "intent-override-pending-assistant-offer-acceptance",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "userCorrectionTarget", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "effectiveUserRequest", "summary"),
                                "none",
                                True,
                                Nothing,
                                "",
                                "",
                                "",
                                ""))

        ' The ModelFallback kind gives owner 'quarantined_model_fallback' and removal text quoting
        ' 'local_corrected_schema_object'. The reply flag is left unset, while lookup is True and
        ' the correction target is 'schema_object'.
        Add(registry, Expect(Define("local_corrected_schema_object",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Routes a corrected table/object reference back to schema lookup when prior schema results exist.",
                                      "Complete prior schema result set exists.",
                                      "intent-override-corrected-schema-object",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary"),
                                "prior_schema_results",
                                Nothing,
                                True,
                                "schema_object",
                                "",
                                "",
                                ""))

        ' Requires schema lookup with pending target 'none' and the reply flag unset; the other
        ' string expectations stay blank.
        Add(registry, Expect(Define("local_table_field_schema_question",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Routes field/column inventory questions for a named schema object to schema lookup.",
                                      "No higher-priority memory, feedback, or opened-report action.",
                                      "intent-override-table-field-schema-question",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                True,
                                "",
                                "",
                                "",
                                ""))

        ' Both Boolean expectations are Nothing here, so only the pending target
        ' 'prior_schema_results' is set.
        Add(registry, Expect(Define("local_schema_result_set_refinement",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Keeps a follow-up refinement of prior schema lookup results in the schema workflow, either by filtering retained results locally or by performing a fresh schema lookup when needed.",
                                      "Complete prior schema result set exists.",
                                      "intent-override-schema-result-refinement",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "effectiveUserRequest", "summary"),
                                "prior_schema_results",
                                Nothing,
                                Nothing,
                                "",
                                "",
                                "",
                                ""))

        ' This entry and the next store identical expectation values (prior_schema_results, lookup
        ' True, 'schema_object', edit kind 'none'). They differ in code, description, coverage tag
        ' and allowed fields, where only the next entry also permits effectiveUserRequest.
        Add(registry, Expect(Define("local_schema_object_inventory_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Repairs a contradictory Intent Agent payload that identifies a schema-object request against prior schema results while also asking to modify current SQL.",
                                      "Intent contract has pendingStateTarget=prior_schema_results, requiresSchemaLookup=true, userCorrectionTarget=schema_object, queryAction=modify_current, and currentSqlEditKind=none.",
                                      "intent-override-schema-object-inventory-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "summary"),
                                "prior_schema_results",
                                Nothing,
                                True,
                                "schema_object",
                                "",
                                "none",
                                ""))

        Add(registry, Expect(Define("local_schema_lookup_answer_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Repairs a contradictory Intent Agent payload that requests live schema lookup for a schema object while labeling the turn answer-only.",
                                      "Intent contract has pendingStateTarget=prior_schema_results, requiresSchemaLookup=true, userCorrectionTarget=schema_object, intent=answer, queryAction=none, and currentSqlEditKind=none.",
                                      "intent-override-schema-lookup-answer-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "effectiveUserRequest", "summary"),
                                "prior_schema_results",
                                Nothing,
                                True,
                                "schema_object",
                                "",
                                "none",
                                ""))

        ' The pending target is given as an empty string, so ExpectedPendingStateTarget stays
        ' empty, unlike the literal 'none' other entries pass.
        Add(registry, Expect(Define("local_schema_answer_side_question_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Repairs a contradictory Intent Agent payload that needs live schema context for an answer-side question while also selecting SQL generation.",
                                      "Intent contract requires schema lookup and carries answer, schema, or prior-schema side-question signals without executable query output.",
                                      "intent-override-schema-answer-side-question-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "currentSqlEditKind", "userCorrectionTarget", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary"),
                                "",
                                Nothing,
                                True,
                                "schema_object",
                                "",
                                "",
                                ""))

        ' Requires schema lookup with every string expectation blank, including the pending
        ' target.
        Add(registry, Expect(Define("local_blank_current_sql_build_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Repairs a contradictory Intent Agent payload that tries to validate or modify opened-report SQL when no opened-report SQL exists for a schema-grounded query build.",
                                      "No current opened report SQL exists, requiresSchemaLookup=true, queryAction=modify_current, openedReportAction=validate_schema, and schema/example build evidence is present.",
                                      "intent-override-blank-current-sql-build-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "currentSqlEditKind", "userCorrectionTarget", "clarificationQuestion", "effectiveUserRequest", "summary"),
                                "",
                                Nothing,
                                True,
                                "",
                                "",
                                "",
                                ""))

        ' A current-SQL correction without schema lookup: requiresSchemaLookup is an explicit
        ' False and userCorrectionTarget is 'current_sql'.
        Add(registry, Expect(Define("local_latest_filter_override",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Treats a concrete latest-turn filter instruction as a current SQL modification.",
                                      "Current SQL is available and no pending clarification/unbounded decision exists.",
                                      "intent-override-latest-turn-filter",
                                      "intent", "openedReportAction", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                False,
                                "current_sql",
                                "",
                                "",
                                ""))

        ' Has the same allowed field list as the previous entry; its expectations differ only by
        ' requiring schema lookup and setting currentSqlEditKind to 'add_column'.
        Add(registry, Expect(Define("local_schema_field_add_override",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Treats a schema-grounded field add request as a current SQL modification.",
                                      "Current SQL is available and no pending clarification/unbounded decision exists.",
                                      "intent-override-schema-field-add",
                                      "intent", "openedReportAction", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                True,
                                "current_sql",
                                "",
                                "add_column",
                                ""))

        ' Targets current SQL while leaving both Boolean expectations unset.
        Add(registry, Expect(Define("local_field_origin_challenge_answer",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Detects field-origin and invalid-field challenge questions that the Intent Agent should route to answer-only handling instead of current SQL mutation.",
                                      "Latest turn asks where a field came from or states that a field is not real.",
                                      "intent-override-field-origin-challenge",
                                      "intent", "openedReportAction", "queryAction", "pendingUnboundedAction", "previewRowCount", "clarificationQuestion", "followUpMode", "latestTurnDisposition", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                Nothing,
                                "current_sql",
                                "",
                                "",
                                ""))

        ' savedExampleReferenceKind is the fifth expectation value, 'numbered_selection' here and
        ' 'collective_reference' in the next entry; both expect target 'saved_example_selection',
        ' reply True and no schema lookup.
        Add(registry, Expect(Define("local_saved_example_number_reference",
                                      ReportBuilderIntentOverrideKind.StateCorrection,
                                      "Routes a numeric follow-up selection to saved-example retrieval.",
                                      "Prior assistant or state exposed numbered saved example references.",
                                      "intent-override-saved-example-number-reference",
                                      "intent", "queryAction", "openedReportAction", "savedExampleMode", "savedExampleSearchText", "pendingUnboundedAction", "memoryAction", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest"),
                                "saved_example_selection",
                                True,
                                False,
                                "",
                                "numbered_selection",
                                "",
                                ""))

        Add(registry, Expect(Define("local_saved_example_collective_filter",
                                      ReportBuilderIntentOverrideKind.ModelFallback,
                                      "Routes collective filter references over recent saved examples back to saved-example retrieval.",
                                      "Recent saved example references exist.",
                                      "intent-override-saved-example-collective-filter",
                                      "intent", "queryAction", "openedReportAction", "savedExampleMode", "savedExampleSearchText", "pendingUnboundedAction", "previewRowCount", "memoryAction", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest"),
                                "saved_example_selection",
                                True,
                                False,
                                "",
                                "collective_reference",
                                "",
                                ""))

        ' Define sorts the field list ignoring case, so 'clarificationQuestion', passed last, is
        ' stored first, ahead of 'currentSqlEditKind'.
        Add(registry, Expect(Define("local_saved_example_mode_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Routes saved-example mode contracts to saved-example retrieval when another query action conflicts.",
                                      "Intent Agent supplied a savedExampleMode with saved-example evidence.",
                                      "intent-override-saved-example-mode-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "pendingStateTarget", "isReplyToPendingQuestion", "requiresSchemaLookup", "userCorrectionTarget", "savedExampleMode", "currentSqlEditKind", "safetyDecisionIntent", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary", "clarificationQuestion"),
                                "",
                                Nothing,
                                False,
                                "",
                                "",
                                "",
                                ""))

        ' Expects a current-SQL correction target with both Booleans unset and a blank pending
        ' target.
        Add(registry, Expect(Define("local_saved_example_current_sql_contract",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Routes saved-example guidance back to current SQL modification when the contract targets current SQL.",
                                      "Current SQL exists and the Intent Agent marked the latest turn as a current SQL correction.",
                                      "intent-override-saved-example-current-sql-contract",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "userCorrectionTarget", "savedExampleMode", "savedExampleSearchText", "safetyDecisionIntent", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary", "clarificationQuestion"),
                                "",
                                Nothing,
                                Nothing,
                                "current_sql",
                                "",
                                "",
                                ""))

        ' This code and the next extend 'local_slash_command_run' with extra text, so they do not
        ' collide with the generated 'local_slash_command_run' entry that AddSlashDefinitions adds
        ' afterwards.
        Add(registry, Expect(Define("local_slash_command_run_after_current_sql_revision",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Preserves a current-SQL revision when an explicit /run request also asks to change the current SQL, so the revision is applied before execution.",
                                      "Valid /run slash command exists, current SQL is available, and the Intent Agent payload targets a current SQL edit.",
                                      "intent-override-slash-run-after-current-sql-revision",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "latestTurnDisposition", "latestTurnActionEvidence", "requiresSchemaLookup", "userCorrectionTarget", "currentSqlEditKind", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                Nothing,
                                "current_sql",
                                "",
                                "",
                                ""))

        ' Unlike the previous entry, it expects no correction target and leaves the target blank,
        ' and its field list allows savedExampleMode and savedExampleSearchText but not
        ' requiresSchemaLookup.
        Add(registry, Expect(Define("local_slash_command_run_current_sql",
                                      ReportBuilderIntentOverrideKind.ContractRepair,
                                      "Routes structured voice /run requests for latest visible SQL to the current-SQL run path.",
                                      "Valid /run slash command targets the latest visible chat SQL from a structured voice handoff.",
                                      "intent-override-slash-run-current-sql",
                                      "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "savedExampleMode", "savedExampleSearchText", "latestTurnDisposition", "latestTurnActionEvidence", "userCorrectionTarget", "currentSqlEditKind", "effectiveUserRequest", "summary"),
                                "none",
                                Nothing,
                                Nothing,
                                "",
                                "",
                                "",
                                ""))

        ' Runs after the explicit entries, so a generated code equal to an explicit one would
        ' replace it; none of the nine generated codes matches an explicit code above.
        AddSlashDefinitions(registry)

        Return registry
    End Function

    ''' <summary>
    ''' Generates one ContractRepair entry per command, each with the same required context, the
    ''' same payload field list and pending target 'none' with every other expectation blank or
    ''' unset. For example, 'run' yields code 'local_slash_command_run', tag
    ''' 'intent-override-slash-run' and a description naming '/run'.
    ''' </summary>
    Private Shared Sub AddSlashDefinitions(registry As Dictionary(Of String, ReportBuilderIntentOverrideDefinition))
        ' A command string is inserted verbatim into the reason code, description and tag, so
        ' adding one here adds exactly one catalog entry, and a repeated command would replace its
        ' first entry.
        Dim commands As String() = {"schema", "query", "modify", "run", "sample", "full", "filter", "examples", "explain"}
        For Each command As String In commands
            ' Each command in the array is distinct, so the nine generated entries do not
            ' overwrite each other; all get owner 'contract_validator' from their kind.
            Add(registry, Expect(Define($"local_slash_command_{command}",
                                          ReportBuilderIntentOverrideKind.ContractRepair,
                                          $"Applies the explicit /{command} slash command contract after Intent Agent routing.",
                                          "Valid ReportBuilder slash command exists.",
                                          $"intent-override-slash-{command}",
                                          "intent", "queryAction", "openedReportAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "latestTurnDisposition", "latestTurnActionEvidence", "effectiveUserRequest", "summary", "savedExampleMode", "savedExampleSearchText"),
                                    "none",
                                    Nothing,
                                    Nothing,
                                    "",
                                    "",
                                    "",
                                    ""))
        Next

    End Sub

    ''' <summary>
    ''' Attaches the expected intent-contract values to a definition and returns the same
    ''' definition, which lets it be nested between Define and Add. String values are null-safe and
    ''' trimmed, while the Booleans keep Nothing distinct from False.
    ''' </summary>
    Private Shared Function Expect(definition As ReportBuilderIntentOverrideDefinition,
                                   Optional pendingStateTarget As String = "",
                                   Optional isReplyToPendingQuestion As Nullable(Of Boolean) = Nothing,
                                   Optional requiresSchemaLookup As Nullable(Of Boolean) = Nothing,
                                   Optional userCorrectionTarget As String = "",
                                   Optional savedExampleReferenceKind As String = "",
                                   Optional currentSqlEditKind As String = "",
                                   Optional safetyDecisionIntent As String = "") As ReportBuilderIntentOverrideDefinition
        ' A Nothing definition passes through as Nothing, which Add then ignores.
        If definition Is Nothing Then
            Return Nothing
        End If

        definition.ExpectedPendingStateTarget = (If(pendingStateTarget, "")).Trim()
        definition.ExpectedIsReplyToPendingQuestion = isReplyToPendingQuestion
        definition.ExpectedRequiresSchemaLookup = requiresSchemaLookup
        definition.ExpectedUserCorrectionTarget = (If(userCorrectionTarget, "")).Trim()
        definition.ExpectedSavedExampleReferenceKind = (If(savedExampleReferenceKind, "")).Trim()
        definition.ExpectedCurrentSqlEditKind = (If(currentSqlEditKind, "")).Trim()
        definition.ExpectedSafetyDecisionIntent = (If(safetyDecisionIntent, "")).Trim()
        Return definition
    End Function

    ''' <summary>
    ''' Builds a definition from trimmed text and derives OwnerCategory and PlannedRemovalCondition
    ''' from the kind rather than taking them as arguments, so each entry it makes has non-blank
    ''' values for both. IsRegistered and the Expected values are not set here; Expect fills the
    ''' latter.
    ''' </summary>
    Private Shared Function Define(reasonCode As String,
                                    kind As ReportBuilderIntentOverrideKind,
                                    description As String,
                                    requiredContextState As String,
                                    evalCoverageTag As String,
                                    ParamArray allowedPayloadFields As String()) As ReportBuilderIntentOverrideDefinition
        ' A null reason code becomes empty, which later makes Add drop the definition.
        Dim definition As New ReportBuilderIntentOverrideDefinition() With {
            .ReasonCode = (If(reasonCode, "")).Trim(),
            .Kind = kind,
            .Description = (If(description, "")).Trim(),
            .RequiredContextState = (If(requiredContextState, "")).Trim(),
            .EvalCoverageTag = (If(evalCoverageTag, "")).Trim(),
            .OwnerCategory = ResolveOwnerCategory(kind),
            .PlannedRemovalCondition = ResolvePlannedRemovalCondition(reasonCode, kind)
        }
        ' Blank names are dropped, duplicates differing only in case collapse to their first
        ' occurrence, and the result is sorted ignoring case; e.g. 'summary', 'Intent', 'intent',
        ' ' ' gives 'Intent', 'summary'. Names are not trimmed, so ' intent' and 'intent' stay
        ' separate.
        definition.AllowedPayloadFields = (allowedPayloadFields _
            .Where(Function(field) Not String.IsNullOrWhiteSpace(field)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(field) field, StringComparer.OrdinalIgnoreCase) _
            .ToList())
        Return definition
    End Function

    ''' <summary>
    ''' Maps each kind to the owner category reported in audit rows and checked by
    ''' ValidateCoverageTags; any kind value other than the three named falls to
    ''' 'legacy_unregistered'.
    ''' </summary>
    Private Shared Function ResolveOwnerCategory(kind As ReportBuilderIntentOverrideKind) As String
        Select Case kind
            Case ReportBuilderIntentOverrideKind.ContractRepair
                Return "contract_validator"
            Case ReportBuilderIntentOverrideKind.StateCorrection
                Return "state_validator"
            Case ReportBuilderIntentOverrideKind.ModelFallback
                Return "quarantined_model_fallback"
            Case Else
                Return "legacy_unregistered"
        End Select
    End Function

    ''' <summary>
    ''' Chooses the removal condition text by kind; only the ModelFallback text embeds the trimmed
    ''' reason code, so 'local_latest_filter_override' produces text quoting that code.
    ''' </summary>
    Private Shared Function ResolvePlannedRemovalCondition(reasonCode As String, kind As ReportBuilderIntentOverrideKind) As String
        Select Case kind
            Case ReportBuilderIntentOverrideKind.ModelFallback
                Return $"Audit-only legacy definition for '{(If(reasonCode, "")).Trim()}'; runtime activation is prohibited because the Intent Agent owns semantic routing."
            Case ReportBuilderIntentOverrideKind.ContractRepair
                Return "Retain as deterministic contract validation unless the upstream schema makes this contradiction impossible."
            Case ReportBuilderIntentOverrideKind.StateCorrection
                Return "Retain as deterministic state validation unless the state transition contract fully owns this recovery path."
            Case Else
                Return "Register or remove this legacy inference."
        End Select
    End Function

    ''' <summary>
    ''' Stores by ReasonCode through the indexer, so a duplicate code replaces the earlier entry
    ''' instead of throwing as Dictionary.Add would; a Nothing definition or one with a blank code
    ''' is skipped without error.
    ''' </summary>
    Private Shared Sub Add(registry As Dictionary(Of String, ReportBuilderIntentOverrideDefinition), definition As ReportBuilderIntentOverrideDefinition)
        If definition Is Nothing OrElse String.IsNullOrWhiteSpace(definition.ReasonCode) Then
            Return
        End If

        registry(definition.ReasonCode) = definition
    End Sub

End Class
