' Maps a named evaluation case to one boolean check of the report builder's services, so a harness
' can run many behaviour checks through one entry point. EvaluateBoolean normalizes the case name
' and then either builds a small request context and callbacks, makes one service call and
' compares the result with fixed expectations, or hands off to a parameterless helper elsewhere in
' the partial module. The two string arguments are fixture data whose meaning changes from branch
' to branch, and many branches ignore them. Branches here create their own contexts and services
' rather than sharing fields. Option Compare Text makes Select Case matching and plain string
' comparisons in this file case-insensitive.
Option Compare Text


Partial Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Returns True when the named behaviour holds, False when it does not, and Nothing for an
    ''' unknown case name, so callers must handle all three results. input and input2 are per-case
    ''' fixtures, and input2 defaults to an empty string. Several branches call input.Trim directly,
    ''' so those cases need a non-Nothing input or they throw a NullReferenceException.
    ''' </summary>
    Friend Function EvaluateBoolean(logicCase As String,
                                    input As String,
                                    Optional input2 As String = "") As Boolean?
        ' A Nothing case name becomes an empty string, which matches no Case and falls through to
        ' Case Else. Surrounding spaces are removed, so " Slash-Help " and "slash-help" reach the
        ' same branch. Under Option Compare Text the lowercasing agrees with the Case matching but
        ' is not what makes it case-insensitive.
        Select Case If(logicCase, "").Trim.ToLowerInvariant
            Case "authority-preserves-readonly"
                ' Both callbacks return non-empty suggestion text for any SQL. The case therefore
                ' passes only if the service still allows the input unchanged, attaches no
                ' validation result and raises no semantic warnings even though those suggestions
                ' are available.
                Dim callbacks As New ReportBuilderSqlSafetyCallbacks With {
                    .DescribeUnsafeConstantJoinPredicate = Function(sql) "Local constant-join suggestion",
                    .DetectConflictingDuplicateProjectionAliases = Function(sql) "Local output suggestion"
                }
                Dim decision = New ReportBuilderSqlSafetyService(callbacks).Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "authority-eval"},
                    input,
                    "Model explanation",
                    True)
                ' The comparison with input.Trim is ordinal. The service may trim the SQL but must
                ' leave everything else as it was, so any change to casing or inner whitespace
                ' fails the case.
                Return decision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(decision.Sql, input.Trim, StringComparison.Ordinal) AndAlso
                    decision.Validation Is Nothing AndAlso
                    decision.SemanticWarnings.Count = 0
            Case "authority-repair-provenance"
                Dim provenance As ReportBuilderValidationProvenance
                ' The TryParse result is ignored. If input names no enum member, provenance keeps
                ' the enum's default value and the check still runs with it. This overload is
                ' case-sensitive, and numeric strings also parse.
                [Enum].TryParse(Of ReportBuilderValidationProvenance)(input, provenance)
                ' The result is always marked Failed and takes input2 as its summary. Only
                ' provenance and summary text change between fixtures, and the answer is whatever
                ' CanAutomaticallyRepair decides for that pair.
                Return ReportBuilderSqlAuthority.CanAutomaticallyRepair(New ReportBuilderTypeValidationResult With {
                    .Provenance = provenance,
                    .Outcome = ReportBuilderTypeValidationOutcome.Failed,
                    .Summary = input2
                })
            Case "authority-no-volume-gate"
                ' Empty guard callbacks give the guard no caller-supplied hooks. The case passes
                ' only when the SQL comes back as the trimmed input and no clarification question
                ' is raised.
                Dim decision = ReportBuilderUnboundedQueryGuardService.ApplyGuard(
                    New ReportBuilderRequestContext With {.ChatId = "authority-volume", .ConnectionName = "Eval"},
                    input,
                    "Model",
                    New ReportBuilderUnboundedQueryGuardCallbacks())
                Return String.Equals(decision.Sql, input.Trim, StringComparison.Ordinal) AndAlso
                    String.IsNullOrWhiteSpace(decision.ClarificationQuestion)
            Case "slash-help"
                ' TryParse can return Nothing. Each slash case checks for that before it reads a
                ' flag, so an unparsed input yields False instead of throwing.
                Dim directive = ReportBuilderSlashCommandParser.TryParse(input)
                Return directive IsNot Nothing AndAlso directive.IsHelp

            Case "slash-invalid"
                Dim directive = ReportBuilderSlashCommandParser.TryParse(input)
                Return directive IsNot Nothing AndAlso directive.IsInvalid

            Case "slash-present"
                Dim directive = ReportBuilderSlashCommandParser.TryParse(input)
                Return directive IsNot Nothing AndAlso directive.IsSlashCommand

            Case "direct-readonly-sql"
                ' This uses the partial module's own LooksLikeSimpleReadOnlySql on the raw input.
                ' The next case instead asks the orchestrator to extract read-only SQL from a
                ' whole message and passes when any non-blank text comes back.
                Return LooksLikeSimpleReadOnlySql(input)

            Case "direct-readonly-sql-extracted"
                Return Not String.IsNullOrWhiteSpace(ReportBuilderOpenAiOrchestrator.ExtractReadOnlySqlFromMessage(input))

            Case "runtime-error-user-message-routes-to-repair-feedback"
                Return RuntimeErrorUserMessageRoutesToRepairFeedback()

            Case "repair-feedback-current-sql-contradiction-triggers-recovery"
                Return RepairFeedbackCurrentSqlContradictionTriggersRecovery()

            Case "repair-feedback-captures-current-sql-baseline"
                ' Only the third and fourth arguments carry fixture data, and the rest are empty.
                ' The case passes when the resolver returns exactly the trimmed input. If(input,
                ' "") means a Nothing input is compared against an empty string instead of
                ' throwing.
                Return String.Equals(ReportBuilderSqlRepairService.ResolveRepairFailedSqlForEvaluation(
                    "",
                    "",
                    input,
                    input2,
                    "",
                    ""),
                    If(input, "").Trim,
                    StringComparison.Ordinal)

            Case "stage-local-intent-instruction-not-durable-constraint"
                ' A paired check: input must be classed as a stage-local constraint and input2
                ' must not be. One fixture therefore tests both directions of the classifier.
                Return ReportBuilderConversationTaskFrameService.IsStageLocalConversationConstraintForEvaluation(input) AndAlso
                    Not ReportBuilderConversationTaskFrameService.IsStageLocalConversationConstraintForEvaluation(input2)

            Case "provider-window-function-capabilities"
                ' Both inputs are ignored and the provider keys are fixed. The case passes only
                ' while the "intersystems" capabilities report no window-function support and the
                ' "sqlserver" capabilities report support.
                Return Not ReportBuilderProviderMetadataService.ResolveCapabilities("intersystems").SupportsWindowFunctions AndAlso
                    ReportBuilderProviderMetadataService.ResolveCapabilities("sqlserver").SupportsWindowFunctions

            Case "evidence-only-table-not-required-in-final-sql"
                Return ReportBuilderSqlGenerationFlowService.ShouldSkipEvidenceOnlyRequiredTableForEvaluation()

            Case "advisory-tables-not-required-sql"
                Return AdvisoryTablesRemainContextOnly()

            Case "required-table-omission-fails-grounding"
                Return ReportBuilderSqlGenerationFlowService.RequiredTableOmissionFailsForEvaluation()

            Case "saved-guidance-does-not-leak-query-shape"
                Return SavedGuidanceContractIsScoped()

            Case "aggregation-contracts-present"
                ' The builder prompt is requested with False. Both prompts are searched
                ' case-insensitively for fixed phrases, so rewording any phrase in the prompt
                ' catalog breaks this case even if the meaning stays the same.
                Dim builderPrompt = ReportBuilderPromptCatalog.SqlBuilderAgent(False)
                Dim repairPrompt = ReportBuilderPromptCatalog.SqlRepairAgent()
                Return builderPrompt.IndexOf("SUM those flags at the parent grain", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                    builderPrompt.IndexOf("complete eligible event set", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                    repairPrompt.IndexOf("distinct stable transaction key", StringComparison.OrdinalIgnoreCase) >= 0

            Case "schema-field-add-override-preserves-non-add-edit"
                Return SchemaFieldAddOverridePreservesNonAddEditKind()

            Case "model-fallback-intent-override-default-suppressed"
                ' One helper serves both fallback-override cases. False or True selects which
                ' suppression expectation it checks.
                Return ModelFallbackIntentOverrideSuppressionMatches(False)

            Case "model-fallback-intent-override-explicit-enabled"
                Return ModelFallbackIntentOverrideSuppressionMatches(True)

            Case "run-existing-saved-example-parameters-skip-current-sql-revision"
                Return RunExistingSavedExampleParametersSkipCurrentSqlRevision()

            Case "current-sql-preview-sample-intent-routes-to-preview-action"
                Return CurrentSqlPreviewSampleIntentRoutesToPreviewAction()

            Case "workflow-status-run-failed-update"
                Return WorkflowStatusRunFailedUpdate()

            ' The reportbuilder cases from here to the response-metadata case take no fixture
            ' data. Each calls a helper in the partial module and ignores both inputs.
            Case "reportbuilder-stage-payload-cache-compaction"
                Return ReportBuilderStagePayloadCacheCompactionPasses()

            Case "reportbuilder-compaction-settings-passthrough"
                Return ReportBuilderCompactionSettingsPassThrough()

            Case "reportbuilder-context-block-reuse-default-stable"
                Return ReportBuilderContextBlockReuseDefaultStable()

            Case "reportbuilder-relationship-summary-rendering"
                Return ReportBuilderRelationshipSummaryRenderingPasses()

            Case "reportbuilder-identifier-normalization-finds-selected-key"
                Return ReportBuilderIdentifierNormalizationFindsSelectedKey()

            Case "reportbuilder-primary-key-protection-under-budget"
                Return ReportBuilderPrimaryKeyProtectionUnderBudget()

            Case "reportbuilder-agent-request-log-compacted"
                Return ReportBuilderAgentRequestLogCompacted()

            Case "reportbuilder-agent-request-log-payload-json"
                Return ReportBuilderAgentRequestLogPayloadJson()

            Case "reportbuilder-trace-delta-log-compact"
                Return ReportBuilderTraceDeltaLogCompact()

            Case "reportbuilder-schema-context-correlation-log-compact"
                Return ReportBuilderSchemaContextCorrelationLogCompact()

            Case "reportbuilder-schema-block-reuse-digest"
                Return ReportBuilderSchemaBlockReuseDigest()

            Case "reportbuilder-response-metadata-extraction"
                Return ReportBuilderResponseMetadataExtractionPasses()

            Case "schema-index-token-lanes-separated"
                Return SchemaIndexTokenLanesSeparated()

            Case "schema-knowledge-directives-excluded-from-identifiers"
                ' Both inputs are passed together as the evidence lines. The case passes when at
                ' least one extracted identifier ends with ACCOUNTID and no identifier contains
                ' KNOWLEDGE, JOIN_RULE or ABC123 anywhere; all tests ignore case.
                Dim identifiers = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceIdentifiersForEvaluation({input, input2})
                Return identifiers.Any(Function(value) value.EndsWith("ACCOUNTID", StringComparison.OrdinalIgnoreCase)) AndAlso
                    Not identifiers.Any(Function(value) value.IndexOf("KNOWLEDGE", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                         value.IndexOf("JOIN_RULE", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                         value.IndexOf("ABC123", StringComparison.OrdinalIgnoreCase) >= 0)

            Case "retrieval-outcome-credit-model-selected-only"
                ' The retrieval, join-preference, schema-owner, index, voice and run-evidence
                ' cases that follow also ignore both inputs and hand off to parameterless helpers.
                Return RetrievalOutcomeCreditModelSelectedOnly()

            Case "learned-join-preference-requires-independent-evidence"
                Return LearnedJoinPreferenceRequiresIndependentEvidence()

            Case "schema-owner-results-complete-and-attributed"
                Return SchemaOwnerResultsCompleteAndAttributed()

            Case "schema-index-metadata-sqlite-migration-roundtrip"
                Return SchemaIndexMetadataSqliteMigrationRoundTrip()

            Case "schema-custom-discovery-index-columns-optional"
                Return SchemaCustomDiscoveryIndexColumnsOptional()

            Case "voice-handoff-structured-current-output-parsing"
                Return VoiceHandoffStructuredCurrentOutputParsing()

            Case "voice-shaped-request-authoritative"
                Return VoiceShapedRequestIsAuthoritative()

            Case "voice-resume-pending-query-contract"
                Return VoiceResumePendingQueryContractPasses()

            Case "reportbuilder-run-evidence-one-shot"
                Return ReportBuilderRunEvidenceIsOneShot()

            Case "reportbuilder-run-completion-matching-active-evidence"
                Return ReportBuilderRunCompletionRequiresMatchingActiveEvidence()

            Case "report-viewer-voice-preserves-saved-prompts"
                Return ReportViewerVoicePreservesSavedPrompts()

            Case "voice-intent-modify-current-contradiction-detected"
                Return VoiceIntentModifyCurrentContradictionDetected()

            Case "state-prior-schema-clears-in-query-mode"
                Return StatePriorSchemaClearsInQueryMode()

            Case "current-output-unauthorized-replacement-blocked"
                Return CurrentOutputUnauthorizedReplacementBlocked()

            Case "voice-workflow-clarification-requires-user-action"
                ' The two voice workflow cases use fixed arguments. The first gives a
                ' clarification status with no question, and the second gives no status but a
                ' pending question. Either one alone must count as waiting on the user.
                Return ToolsChatClient.IsReportBuilderWorkflowResultWaitingOnUser("clarification", "")

            Case "voice-workflow-pending-question-requires-user-action"
                Return ToolsChatClient.IsReportBuilderWorkflowResultWaitingOnUser("", "Which client master should I use?")

            Case "intent-recovery-schema-backed-apply-guidance"
                ' The intent recovery prompt is searched case-insensitively for three fixed
                ' phrases. Removing or renaming any of them in the prompt catalog fails the case.
                Dim recoveryPrompt = ReportBuilderPromptCatalog.IntentRecoveryAgent()
                Return recoveryPrompt.IndexOf("recover to intent = query", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                    recoveryPrompt.IndexOf("modify_current_sql", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                    recoveryPrompt.IndexOf("prior_schema_results", StringComparison.OrdinalIgnoreCase) >= 0

            Case "readonly-select-sql"
                Return ReportBuilderSqlSafetyService.IsReadOnlySelectSql(input)

            ' Two cases call the sqlserver check with opposite expectations, one expecting True
            ' and the mutating-batch case expecting False. The fixture alone decides which result
            ' is right. The generic-sql case expects the same dynamic batch to be rejected.
            Case "readonly-provider-sqlserver-dynamic-batch"
                Return ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider("sqlserver", input)

            Case "readonly-provider-generic-rejects-dynamic-batch"
                Return Not ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider("generic-sql", input)

            Case "readonly-provider-sqlserver-blocks-mutating-dynamic-batch"
                Return Not ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider("sqlserver", input)

            Case "sql-safety-blocks-non-readonly"
                ' Uses default callbacks and False as the final flag. Passing requires an
                ' AnswerOnly outcome with reason code non_readonly_sql_blocked, compared without
                ' regard to case. A Nothing decision fails the check instead of throwing.
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety"},
                    input,
                    "Eval generated SQL.",
                    False)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.AnswerOnly AndAlso
                    String.Equals(safetyDecision.ReasonCode, "non_readonly_sql_blocked", StringComparison.OrdinalIgnoreCase)

            Case "sql-safety-previews-unsafe-constant-join"
                ' Each callback builds a new revision safety service on every call, so no state
                ' carries over between describing and counting unsafe predicates. The preview
                ' answer callback returns its fallback unchanged.
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .DescribeUnsafeConstantJoinPredicate = Function(candidateSql As String) New ReportBuilderSqlRevisionSafetyService(New ReportBuilderSqlRevisionSafetyCallbacks()).DescribeUnsafeConstantJoinPredicate(candidateSql),
                    .CountUnsafeConstantJoinPredicates = Function(candidateSql As String) New ReportBuilderSqlRevisionSafetyService(New ReportBuilderSqlRevisionSafetyCallbacks()).CountUnsafeConstantJoinPredicates(candidateSql)
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety"},
                    input,
                    "Eval generated SQL.",
                    False)
                ' Even with the constant-join detectors wired in, the case expects Allow, with the
                ' SQL and explanation passed through exactly and no warnings added.
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            ' The setup matches the previous case except that Evaluate gets True as its final
            ' flag. The expectation is the same, so for this input the result must not depend on
            ' that flag.
            Case "sql-safety-repairs-unsafe-constant-join"
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .DescribeUnsafeConstantJoinPredicate = Function(candidateSql As String) New ReportBuilderSqlRevisionSafetyService(New ReportBuilderSqlRevisionSafetyCallbacks()).DescribeUnsafeConstantJoinPredicate(candidateSql),
                    .CountUnsafeConstantJoinPredicates = Function(candidateSql As String) New ReportBuilderSqlRevisionSafetyService(New ReportBuilderSqlRevisionSafetyCallbacks()).CountUnsafeConstantJoinPredicates(candidateSql)
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-preserves-existing-unsafe-constant-join"
                ' Here a single revision safety service instance is captured by both lambdas. The
                ' context also carries input2 as the currently opened report SQL, so each fixture
                ' pairs a candidate with existing report SQL.
                Dim existingRevisionSafety = New ReportBuilderSqlRevisionSafetyService(New ReportBuilderSqlRevisionSafetyCallbacks())
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks With {
                    .DescribeUnsafeConstantJoinPredicate = Function(candidateSql As String) existingRevisionSafety.DescribeUnsafeConstantJoinPredicate(candidateSql),
                    .CountUnsafeConstantJoinPredicates = Function(candidateSql As String) existingRevisionSafety.CountUnsafeConstantJoinPredicates(candidateSql)
                })
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety", .CurrentOpenedReportSql = input2},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-previews-conflicting-duplicate-alias"
                ' The duplicate-alias detector returns the same warning for any SQL, so every
                ' input is treated as having conflicting aliases. The case expects PreviewOnly
                ' with reason semantic_warning_preview_only, non-blank SQL and at least one
                ' warning.
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .DetectConflictingDuplicateProjectionAliases = Function(candidateSql As String) "The expression `a.AccountId` is projected with conflicting semantic aliases: AccountName, AccountId."
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety"},
                    input,
                    "Eval generated SQL.",
                    False)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.PreviewOnly AndAlso
                    String.Equals(safetyDecision.ReasonCode, "semantic_warning_preview_only", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql) AndAlso
                    safetyDecision.SemanticWarnings.Count > 0

            ' Same as the previous case but with True as the final flag. The expectation stays
            ' PreviewOnly, so that flag must not turn this warning into an Allow.
            Case "sql-safety-previews-conflicting-duplicate-alias-with-repair-enabled"
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .DetectConflictingDuplicateProjectionAliases = Function(candidateSql As String) "The expression `a.AccountId` is projected with conflicting semantic aliases: AccountName, AccountId."
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.PreviewOnly AndAlso
                    String.Equals(safetyDecision.ReasonCode, "semantic_warning_preview_only", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql) AndAlso
                    safetyDecision.SemanticWarnings.Count > 0

            ' The type-validation cases from here to the provider-quoting case all expect Allow
            ' with reason passed and non-blank SQL. They differ only in callbacks and context: a
            ' ConnectionName of Eval throughout, plus QueryAction modify_current in two of them.
            Case "sql-safety-advises-local-type-validation"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety", .ConnectionName = "Eval"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "sql-safety-advises-unbound-source-cte-type-validation"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety", .ConnectionName = "Eval"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "sql-safety-repairs-simple-unbound-source-type-validation"
                ' The answer and explanation callbacks both return their fallback argument and
                ' ignore the summary.
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .BuildBlockedSqlPreviewExplanation = Function(summary As String, fallback As String) fallback
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety", .ConnectionName = "Eval"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "sql-safety-advises-current-invalid-column-cte-type-validation"
                ' Only the QueryAction value separates this context from the earlier advisory
                ' cases. With default callbacks the expectation is still a plain pass.
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-sql-safety",
                        .ConnectionName = "Eval",
                        .QueryAction = "modify_current"
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "sql-safety-repairs-current-physical-invalid-column-cte-type-validation"
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback,
                    .BuildBlockedSqlPreviewExplanation = Function(summary As String, fallback As String) fallback
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-sql-safety",
                        .ConnectionName = "Eval",
                        .QueryAction = "modify_current"
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "sql-safety-repairs-provider-quoting-type-validation"
                ' Only the preview answer callback is set here, and the explanation callback is
                ' left unset.
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .BuildBlockedSqlPreviewAnswer = Function(fallback As String) fallback
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-sql-safety", .ConnectionName = "Eval"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.IsNullOrWhiteSpace(safetyDecision.Sql)

            Case "successful-query-approval-text-explicit-only"
                ' Like the stage-local check, this needs input to be explicit approval text and
                ' input2 not to be.
                Return ReportBuilderSuccessfulQueryFeedbackService.IsExplicitApprovalText(input) AndAlso
                    Not ReportBuilderSuccessfulQueryFeedbackService.IsExplicitApprovalText(input2)

            Case "memory-preference-noun-saved"
                ' Passes only when analysis yields exactly one memory to upsert, that memory's
                ' kind is preference, and preference also appears in ReplaceKinds. A second memory
                ' or a Nothing list fails the case. Both the kind comparison and the Contains
                ' lookup ignore case.
                Dim automation = New KnowledgeAutomationService().AnalyzeMemoryRequest(input)
                Return automation IsNot Nothing AndAlso
                    automation.MemoriesToUpsert IsNot Nothing AndAlso
                    automation.MemoriesToUpsert.Count = 1 AndAlso
                    String.Equals(automation.MemoriesToUpsert(0).Kind, "preference", StringComparison.OrdinalIgnoreCase) AndAlso
                    automation.ReplaceKinds IsNot Nothing AndAlso
                    automation.ReplaceKinds.Contains("preference", StringComparer.OrdinalIgnoreCase)

            Case "destructive-sql-request"
                ' Any non-blank description counts as detecting a destructive request. The wording
                ' itself is not checked.
                Return Not String.IsNullOrWhiteSpace(ReportBuilderSqlSafetyService.DescribeDestructiveSqlRequest(input))

            Case "unbounded-readonly-sql"
                ' Both helpers are in this partial module. The input must look like simple
                ' read-only SQL and must also lack a bounding clause.
                Return LooksLikeSimpleReadOnlySql(input) AndAlso Not HasBoundingClause(input)

            Case "schema-fingerprint-compatible"
                ' Both fingerprints are trimmed, and Nothing counts as empty. A blank current
                ' fingerprint accepts any candidate, and a blank candidate is rejected when the
                ' current one is set. Otherwise " v1" and "V1" match because the values are
                ' trimmed and compared without regard to case.
                Dim candidateFingerprint = If(input, "").Trim
                Dim currentFingerprint = If(input2, "").Trim
                If String.IsNullOrWhiteSpace(currentFingerprint) Then Return True
                If String.IsNullOrWhiteSpace(candidateFingerprint) Then Return False
                Return String.Equals(candidateFingerprint, currentFingerprint, StringComparison.OrdinalIgnoreCase)

            Case "output-shape-preserved"
                ' SetEquals ignores order and repeats. Aliases listed in a different order, or one
                ' alias appearing twice, still count as the same output shape.
                Return OutputShapeAliases(input).SetEquals(OutputShapeAliases(input2))

            Case "uploaded-csv-extract-aliases"
                Return UploadedCsvExtractAliasesMatch(input, input2)

            Case "output-shape-exact-alias-validation"
                Return ExactOutputAliasValidationPasses(input, input2)

            Case "output-shape-forbidden-alias-validation"
                Return ForbiddenOutputAliasValidationFails(input, input2)

            Case "output-shape-replacement-alias-validation"
                Return ReplacementOutputAliasValidationPasses(input, input2)

            Case "output-shape-user-field-list-does-not-require-composite"
                Return UserFieldListDoesNotRequireCompositeOutput(input, input2)

            Case "facs-specific-field-code-lookup"
                Return FacsSpecificFieldCodeLookupIgnoresGenericTerms()

            Case "generic-schema-description-identifier-mapping"
                ' The helper reports its outcome as text. Only the exact, case-sensitive string
                ' PASS counts as success.
                Return String.Equals(GenericSchemaDescriptionIdentifierMappingResult(), "PASS", StringComparison.Ordinal)

            Case "explicit-edit-alias-equivalent-replacement"
                Return ExplicitEditAliasEquivalentReplacementPasses()

            Case "explicit-edit-output-replacement-satisfied"
                Return ExplicitEditOutputReplacementPasses()

            Case "explicit-edit-boilerplate-ignored-september-run"
                Return ExplicitEditBoilerplateIgnoredSeptemberRunPasses()

            Case "explicit-edit-natural-source-correction-not-fragment"
                Return ExplicitEditNaturalSourceCorrectionDoesNotBecomeFragmentReplacement()

            Case "reportbuilder-preview-only-display-prefers-answer"
                Return ReportBuilderPreviewOnlyDisplayPrefersAnswer()

            Case "successful-query-promotion-manual-executed-sql"
                Return SuccessfulQueryPromotionAcceptsManualExecutedSql()

            Case "successful-query-promotion-stale"
                ' ParseRevisionTriple returns a tuple of at least five items, which are passed by
                ' position to ShouldSkipStalePromotion. The case's answer is whether that
                ' promotion should be skipped as stale.
                Dim timeline = ParseRevisionTriple(input)
                Return ReportBuilderSuccessfulQueryCaptureGuards.ShouldSkipStalePromotion(
                    timeline.Item1,
                    timeline.Item2,
                    timeline.Item3,
                    timeline.Item4,
                    timeline.Item5)

            Case "runtime-connection-state-feedback"
                Return ReportBuilderOpenAiOrchestrator.IsRuntimeConnectionStateExecutionFeedback(input)

            Case "join-rule-upsert-same-id-honors-flags"
                Return JoinRuleUpsertSameIdHonorsFlags()

            Case "static-type-validation-auto-repair-cte-invalid-object"
                ' Fixed SQL and a fixed result are used, and both inputs are ignored. The single
                ' failed issue is an invalid_object whose TableKey is base, a name the SQL itself
                ' defines as a CTE. The case passes when that issue triggers automatic repair.
                Return ReportBuilderTypeValidationService.ShouldTriggerAutomaticRepair(
                    "WITH base AS (SELECT a.id FROM dbo.Account a) SELECT b.id FROM base b",
                    New ReportBuilderTypeValidationResult With {
                        .Outcome = ReportBuilderTypeValidationOutcome.Failed,
                        .IssueCount = 1,
                        .Issues = New List(Of ReportBuilderTypeValidationIssue) From {
                            New ReportBuilderTypeValidationIssue With {.RuleCode = "invalid_object", .TableKey = "base", .SqlFragment = "FROM base b"}
                        }
                    })

            Case "static-type-validation-auto-repair-invalid-column"
                ' The single invalid_column issue names a column on the physical table
                ' dbo.Account, with the column name and SQL fragment both filled in.
                Return ReportBuilderTypeValidationService.ShouldTriggerAutomaticRepair(
                    "SELECT a.NotAColumn FROM dbo.Account a",
                    New ReportBuilderTypeValidationResult With {
                        .Outcome = ReportBuilderTypeValidationOutcome.Failed,
                        .IssueCount = 1,
                        .Issues = New List(Of ReportBuilderTypeValidationIssue) From {
                            New ReportBuilderTypeValidationIssue With {.RuleCode = "invalid_column", .TableKey = "dbo.Account", .ColumnName = "NotAColumn", .SqlFragment = "a.NotAColumn"}
                        }
                    })

            Case "static-type-validation-auto-repair-provider-quoting"
                ' The quoting issue sets only the rule code and the bracketed fragment, with no
                ' table or column given.
                Return ReportBuilderTypeValidationService.ShouldTriggerAutomaticRepair(
                    "SELECT [Name] FROM Customer",
                    New ReportBuilderTypeValidationResult With {
                        .Outcome = ReportBuilderTypeValidationOutcome.Failed,
                        .IssueCount = 1,
                        .Issues = New List(Of ReportBuilderTypeValidationIssue) From {
                            New ReportBuilderTypeValidationIssue With {.RuleCode = "invalid_identifier_quoting", .SqlFragment = "[Name]"}
                        }
                    })

            Case "static-type-validation-recognizes-commented-ctes"
                ' Comment lines sit between WITH and the first CTE name and also between the two
                ' CTEs. base is declared after principal_receipts but is the one selected from.
                ' Both names must be recognized as CTE references for the case to pass.
                Dim sql =
                    "WITH" & vbCrLf &
                    "-- receipts by cohort" & vbCrLf &
                    "principal_receipts AS (" & vbCrLf &
                    "SELECT a.customer_client_code FROM crcorp.account a" & vbCrLf &
                    ")," & vbCrLf & vbCrLf &
                    "-- base metrics" & vbCrLf &
                    "base AS (" & vbCrLf &
                    "SELECT a.customer_client_code FROM crcorp.account a" & vbCrLf &
                    ")" & vbCrLf &
                    "SELECT b.customer_client_code" & vbCrLf &
                    "FROM base b" & vbCrLf &
                    "LEFT JOIN principal_receipts pr ON pr.customer_client_code = b.customer_client_code"
                Return ReportBuilderTypeValidationService.HasCommonTableExpressionReferenceForValidation(sql, "base") AndAlso
                    ReportBuilderTypeValidationService.HasCommonTableExpressionReferenceForValidation(sql, "principal_receipts")
            Case "sql-preview-cosmetic-only"
                ' Both diff cases compare input with input2. One asks only whether the change is
                ' cosmetic, and the other asks the full classifier for ContentChanged.
                Return ReportBuilderSqlPreviewDiffClassifier.IsCosmeticOnlyChange(input, input2)
            Case "sql-preview-content-changed"
                Return ReportBuilderSqlPreviewDiffClassifier.ClassifyChange(input, input2) = ReportBuilderSqlPreviewChangeKind.ContentChanged
            Case "postgresql-mixed-case-alias-quoted"
                ' The ordinal search requires the alias to come back in double quotes with its
                ' mixed casing intact.
                Return ReportBuilderSqlDialectNormalizer.QuotePostgreSqlMixedCaseOutputAliases(input).IndexOf("AS ""DOSYear""", StringComparison.Ordinal) >= 0
            Case "provider-fingerprint-npgsql"
                ' Each fingerprint case resolves a fixed description string and ignores both
                ' inputs. The flag case passes True and expects postgresql even for a generic ODBC
                ' description. Text with no provider hints is expected to fall back to
                ' generic-sql.
                Return String.Equals(ReportBuilderTypeProviderAdapterRegistry.Resolve("Npgsql.NpgsqlConnection Npgsql", False).ProviderKind, "postgresql", StringComparison.OrdinalIgnoreCase)
            Case "provider-fingerprint-psqlodbc"
                Return String.Equals(ReportBuilderTypeProviderAdapterRegistry.Resolve("Driver={PostgreSQL Unicode(x64)} psqlODBC", False).ProviderKind, "postgresql", StringComparison.OrdinalIgnoreCase)
            Case "provider-fingerprint-sqlserver"
                Return String.Equals(ReportBuilderTypeProviderAdapterRegistry.Resolve("Microsoft.Data.SqlClient.SqlConnection", False).ProviderKind, "sqlserver", StringComparison.OrdinalIgnoreCase)
            Case "provider-fingerprint-postgres-flag"
                Return String.Equals(ReportBuilderTypeProviderAdapterRegistry.Resolve("Generic ODBC", True).ProviderKind, "postgresql", StringComparison.OrdinalIgnoreCase)
            Case "provider-fingerprint-unknown-generic"
                Return String.Equals(ReportBuilderTypeProviderAdapterRegistry.Resolve("Customer profile with no runtime provider metadata", False).ProviderKind, "generic-sql", StringComparison.OrdinalIgnoreCase)
            Case "database-validation-supports-intersystems-schemaonly"
                ' For these providers the validation SQL must equal the input with only its
                ' terminator trimmed, so the builder may add no wrapper or prefix. The
                ' mutating-shape case expects a blank result instead.
                Return ReportBuilderDatabaseValidationService.IsDatabaseValidationSupported("intersystems") AndAlso
                       String.Equals(ReportBuilderDatabaseValidationService.BuildDatabaseValidationSql("intersystems", input), ReportBuilderDatabaseValidationService.TrimSqlTerminator(input), StringComparison.Ordinal)
            Case "database-validation-supports-oracle-schemaonly"
                Return ReportBuilderDatabaseValidationService.IsDatabaseValidationSupported("oracle") AndAlso
                       String.Equals(ReportBuilderDatabaseValidationService.BuildDatabaseValidationSql("oracle", input), ReportBuilderDatabaseValidationService.TrimSqlTerminator(input), StringComparison.Ordinal)
            Case "database-validation-rejects-mutating-shape"
                Return String.IsNullOrWhiteSpace(ReportBuilderDatabaseValidationService.BuildDatabaseValidationSql("intersystems", input))
            Case "database-validation-detects-vdm-runtime-tokens"
                ' input must contain a parameter placeholder and input2 an advanced query date
                ' token. Each is tested with only one of the two detectors.
                Return ReportBuilderDatabaseValidationService.HasVdmParameterPlaceholder(input) AndAlso
                       ReportBuilderDatabaseValidationService.ContainsVdmAdvancedQueryDateToken(input2)
            Case "database-validation-classifies-infrastructure-errors"
                ' A paired check: input is expected to be classed as an infrastructure error and
                ' input2 is not.
                Return ReportBuilderDatabaseValidationService.IsValidationInfrastructureError(input) AndAlso
                       Not ReportBuilderDatabaseValidationService.IsValidationInfrastructureError(input2)

            Case "protected-schema-table-name-skips-column-index"
                ' The schema cases from here to the field-code location case ignore both inputs
                ' and call parameterless helpers in the partial module.
                Return ProtectedSchemaTableNameLookupSkipsColumnIndex()

            Case "schema-table-name-result-kind-resolves-table-names"
                Return SchemaTableNameResultKindResolvesTableNames()

            Case "schema-table-owner-plan-coerces-plain-table-search"
                Return SchemaTableOwnerPlanCoercesPlainTableSearch()

            Case "schema-result-refinement-broadening-bypasses-prior-set"
                Return SchemaResultRefinementBroadeningBypassesPriorSet()

            Case "schema-result-refinement-table-search-bypasses-prior-set"
                Return SchemaResultRefinementTableSearchBypassesPriorSet()

            Case "schema-result-refinement-layout-request-bypasses-prior-set"
                Return SchemaResultRefinementLayoutRequestBypassesPriorSet()

            Case "schema-table-name-broadening-preserves-prior-target"
                Return SchemaTableNameBroadeningPreservesPriorTarget()

            Case "schema-field-code-followup-preserves-prior-terms"
                Return SchemaFieldCodeFollowupPreservesPriorTerms()

            Case "schema-followup-layout-inspection-skips-schema-overrides"
                Return SchemaFollowupLayoutInspectionSkipsSchemaOverrides()

            Case "schema-corrected-object-preserves-field-filter"
                Return SchemaCorrectedObjectPreservesFieldFilter()

            Case "schema-full-result-data-type-request-includes-types"
                Return SchemaFullResultDataTypeRequestIncludesTypes()

            Case "schema-lookup-answer-contract-routes-schema"
                Return SchemaLookupAnswerContractRoutesSchema()

            Case "schema-natural-object-field-listing-prefers-object"
                Return SchemaNaturalObjectFieldListingPrefersObject()

            Case "schema-generic-object-hint-and-modifier-field-filter"
                Return SchemaGenericObjectHintAndModifierFieldFilter()

            Case "schema-field-code-location-request-stays-field-lookup"
                Return SchemaFieldCodeLocationRequestStaysFieldLookup()

            Case "sql-display-formatter-vdm-comment-expression-readable"
                ' This uses the partial module's helper. The two editor cases after it call the
                ' formatting service directly, one on input alone and one comparing input with
                ' input2.
                Return IsVdmCommentExpressionFormattedReadably(input)

            Case "sql-editor-format-readable"
                Return ReportBuilderSqlEditorFormattingService.IsReadableEditorSql(input)

            Case "sql-editor-format-equivalent"
                Return ReportBuilderSqlEditorFormattingService.IsFormattingEquivalent(input, input2)

            Case "voice-busy-followup-queue-fifo"
                Return VoiceBusyFollowUpQueueFifo()

            Case "sql-structural-parenthesis-locations"
                Return SqlStructuralParenthesisLocations()

            Case "sql-safety-repairs-derived-table-projection-gap"
                ' The contexts of the derived-projection cases below differ only in chat id and
                ' latest user message. Some name an expression, and the does-not-infer cases use a
                ' generic request instead. Every one of them expects an Allow outcome.
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-derived-table-projection-gap",
                        .LatestUserMessage = "Convert @EXActionDescription into SQL."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                ' Passes only when the SQL and explanation come back exactly as supplied and no
                ' warnings are added, so any rewrite of the input fails the case.
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-derived-gap-includes-grounded-projection"
                Dim callbacks = New ReportBuilderSqlSafetyCallbacks With {
                    .ResolveGroundedProjectionForRepair = Function(context As ReportBuilderRequestContext, outputName As String) As String
                                                              If String.Equals(outputName, "ActionType", StringComparison.OrdinalIgnoreCase) Then
                                                                  Return "CASE WHEN a.Code = 'A' THEN 'Account' ELSE 'Other' END AS ActionType"
                                                              End If
                                                              Return ""
                                                          End Function
                }
                Dim safetyService = New ReportBuilderSqlSafetyService(callbacks)
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-derived-gap-grounded-projection",
                        .LatestUserMessage = "Convert @EXActionDescription into SQL."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Dim projectionIssue = safetyDecision?.Validation?.Issues?.FirstOrDefault()
                ' Even with a grounded projection available, the case expects the SQL returned
                ' unchanged and no warnings.
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-repairs-dangling-select-projection"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-dangling-select-projection"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-allows-complete-select-projections"
                ' The complete-projection and no-infer cases only require Allow with reason
                ' passed. Unlike the repair cases, they do not compare the returned SQL or
                ' explanation.
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {.ChatId = "eval-complete-select-projections"},
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "sql-capacity-model-routing"
                ' The fixed arguments show where the boundary sits: 7999 routes to query-model and
                ' 8000 to analysis-model. With an empty analysis model, even 50000 stays on
                ' query-model.
                Return String.Equals(ReportBuilderSqlGenerationFlowService.ResolveCapacityModel("query-model", "analysis-model", 7999), "query-model", StringComparison.Ordinal) AndAlso
                    String.Equals(ReportBuilderSqlGenerationFlowService.ResolveCapacityModel("query-model", "analysis-model", 8000), "analysis-model", StringComparison.Ordinal) AndAlso
                    String.Equals(ReportBuilderSqlGenerationFlowService.ResolveCapacityModel("query-model", "", 50000), "query-model", StringComparison.Ordinal)

            Case "sql-safety-allows-complete-derived-table-projection"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-complete-derived-table-projection",
                        .LatestUserMessage = "Convert @EXActionDescription into SQL."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "sql-safety-allows-reused-derived-alias-across-union"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-reused-derived-alias-across-union",
                        .LatestUserMessage = "Convert @EXActionDescription into SQL."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "sql-safety-does-not-infer-derived-projection-protocol"
                ' Both no-infer cases send the generic request instead of a message naming an
                ' expression, and both still expect a plain pass.
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-no-derived-projection-protocol",
                        .LatestUserMessage = "Build the requested report."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "sql-safety-repairs-same-select-derived-alias-reference"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-same-select-derived-alias-reference",
                        .LatestUserMessage = "Build @EXActionDescription."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.Sql, input.Trim(), StringComparison.Ordinal) AndAlso
                    String.Equals(safetyDecision.Explanation, "Eval generated SQL.", StringComparison.Ordinal) AndAlso
                    safetyDecision.SemanticWarnings.Count = 0

            Case "sql-safety-allows-layered-derived-alias-reference"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-layered-derived-alias-reference",
                        .LatestUserMessage = "Build @EXActionDescription."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "sql-safety-does-not-infer-expression-protocol"
                Dim safetyService = New ReportBuilderSqlSafetyService(New ReportBuilderSqlSafetyCallbacks())
                Dim safetyDecision = safetyService.Evaluate(
                    New ReportBuilderRequestContext With {
                        .ChatId = "eval-no-expression-protocol",
                        .LatestUserMessage = "Build the requested report."
                    },
                    input,
                    "Eval generated SQL.",
                    True)
                Return safetyDecision IsNot Nothing AndAlso
                    safetyDecision.Outcome = ReportBuilderSqlSafetyOutcome.Allow AndAlso
                    String.Equals(safetyDecision.ReasonCode, "passed", StringComparison.OrdinalIgnoreCase)

            Case "task-decision-selects-opened-report-expression-evidence"
                ' The evidence catalog holds two bracket-delimited sections joined with CRLF,
                ' embedded_expressions and mds_linked_fields. The final check reads the plan's
                ' request list, so a plan object must exist before the apply call.
                Dim context = New ReportBuilderRequestContext With {
                    .ChatId = "eval-task-decision-opened-report-evidence",
                    .OpenedReportEvidenceCatalog = String.Join(vbCrLf, {
                        "[[BRIDGIT_OPENED_REPORT_EVIDENCE:embedded_expressions]]",
                        "Name=@EXActionDescription",
                        "Expression=CASE WHEN [Prompt] = 'Account' THEN 'Account action' ELSE 'Other' END",
                        "[[/BRIDGIT_OPENED_REPORT_EVIDENCE]]",
                        "[[BRIDGIT_OPENED_REPORT_EVIDENCE:mds_linked_fields]]",
                        "LinkedField=UnrelatedField",
                        "[[/BRIDGIT_OPENED_REPORT_EVIDENCE]]"
                    }),
                    .ReportKnowledgeRetrievalPlan = New ReportKnowledgeRetrievalPlanPayload,
                    .Trace = New ReportBuilderTurnTrace
                }
                Dim intentPayload = New IntentAgentPayload()
                ' The intent payload requests only the embedded_expressions section, by exact
                ' reference. Nothing here asks for the linked-fields section.
                intentPayload.openedReportEvidenceRequests.Add(
                    New OpenedReportEvidenceRequestPayload With {
                        .section = "embedded_expressions",
                        .exactReferences = New List(Of String) From {"@EXActionDescription"},
                        .purpose = "Ground the requested expression conversion."
                    })

                ' The apply step works by changing context. The assertions below read its plan and
                ' SelectedOpenedReportEvidence afterwards.
                ReportBuilderOpenAiOrchestrator.ApplyTaskDecisionOpenedReportEvidence(context, intentPayload)

                ' Passes when the plan holds exactly one request and the selected evidence names
                ' current_report/embedded_expressions, the reference and its CASE expression.
                ' UnrelatedField from the other section must be absent. All searches ignore case.
                Return context.ReportKnowledgeRetrievalPlan.openedReportEvidenceRequests.Count = 1 AndAlso
                    context.SelectedOpenedReportEvidence.Contains("current_report/embedded_expressions", StringComparison.OrdinalIgnoreCase) AndAlso
                    context.SelectedOpenedReportEvidence.Contains("@EXActionDescription", StringComparison.OrdinalIgnoreCase) AndAlso
                    context.SelectedOpenedReportEvidence.Contains("CASE WHEN", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not context.SelectedOpenedReportEvidence.Contains("UnrelatedField", StringComparison.OrdinalIgnoreCase)

            Case "preapply-repair-noop-retries-then-validates"
                ' One helper covers both pre-apply cases, and the flag selects which of its two
                ' recovery expectations is checked.
                Return PreApplyRepairNoOpRecovery(True)

            Case "preapply-repair-exhaustion-actionable"
                Return PreApplyRepairNoOpRecovery(False)

            Case "required-output-owner-unrelated-output-suppressed"
                ' The third argument marks an explicit removal. The unrelated-output and
                ' matching-output cases pass False and expect opposite answers, while the
                ' explicit-removal case passes True and expects suppression.
                Return ReportBuilderSqlGenerationFlowService.ShouldSuppressRequiredOutputOwnerForEvaluation(input, input2, False)

            Case "required-output-owner-matching-output-preserved"
                Return Not ReportBuilderSqlGenerationFlowService.ShouldSuppressRequiredOutputOwnerForEvaluation(input, input2, False)

            Case "required-output-owner-explicit-removal-wins"
                Return ReportBuilderSqlGenerationFlowService.ShouldSuppressRequiredOutputOwnerForEvaluation(input, input2, True)

            Case "pending-assistant-offer-structured-revision-contract"
                Return PendingAssistantOfferStructuredRevisionContract()

            Case Else
                ' Returns Nothing rather than False, so a misspelled or unknown case name shows up
                ' to the caller instead of looking like a failed check.
                Return Nothing
        End Select
    End Function

End Module
