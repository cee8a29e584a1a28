' Turns named evaluation cases into plain strings so that logic checks can compare actual results
' with expected text. EvaluateText trims and lowercases the case name, then either calls a
' dedicated Build… summary helper or calls a service directly with the raw input strings. Unknown
' cases return an empty string, and Boolean results come back as "True" or "False" through CStr.
' PendingAssistantOfferStructuredRevisionContract and BuildPayloadOptimizerDecisionSummary each
' assemble their own request, flags and callbacks before running one service call. Option Compare
' Text makes the "=" string tests in this file case-insensitive, but Contains and String.Equals
' with an explicit StringComparison are not affected.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Checks that a bare "yes", given as a reply to a pending assistant offer, becomes the offer's
    ''' stored action and request. The result counts only if the service returns a result, switches
    ''' the intent to a query, records the override reason, copies the offer onto the request and
    ''' clears the offer.
    ''' </summary>
    Private Function PendingAssistantOfferStructuredRevisionContract() As Boolean
        ' The ClearPendingAssistantOffer lambda captures this local and sets it. The final check
        ' requires it to be True, so the service must invoke that callback during Normalize.
        Dim offerCleared = False
        ' The request carries the pending offer: action modify_current, target current_sql, and
        ' the full wording. The assertions below read QueryAction, CurrentSqlEditKind and
        ' EffectiveUserRequest back from this same object, so Normalize is expected to write into
        ' the request it is given.
        Dim request = New ReportBuilderRequestContext With {
            .ChatId = "eval-pending-assistant-offer",
            .CurrentOpenedReportSql = "SELECT a.AccountId, a.JobCode FROM dbo.Account a",
            .PendingAssistantOfferAction = "modify_current",
            .PendingAssistantOfferTarget = "current_sql",
            .PendingAssistantOfferEffectiveRequest = "Remove Job Code from the current SQL."
        }
        ' The payload says intent "answer" and effectiveUserRequest "yes". A pass therefore shows
        ' that local handling of the pending offer overrides the model's intent and replaces the
        ' one-word reply with the offer text.
        Dim payload = New IntentAgentPayload With {
            .intent = "answer",
            .queryAction = "none",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .rejectedQueryFeedbackAction = "none",
            .savedExampleMode = "none",
            .pendingStateTarget = "none",
            .isReplyToPendingQuestion = True,
            .userCorrectionTarget = "current_sql",
            .currentSqlEditKind = "remove_column",
            .followUpMode = "uses_prior_request",
            .latestTurnDisposition = "clarification_response",
            .workflowPath = "modify_current_sql",
            .userGoal = "revise",
            .stateAction = "continue_task",
            .effectiveUserRequest = "yes"
        }
        ' These callbacks only trim, lowercase or return an empty parameter list. Any change to
        ' intent or request text must therefore come from the normalization service's own rules.
        Dim callbacks = New ReportBuilderIntentNormalizationCallbacks With {
            .NormalizeIntent = Function(ctx, intent) (If(intent, "")).Trim().ToLowerInvariant(),
            .NormalizeEffectiveUserRequest = Function(ctx, userRequest) (If(userRequest, "")).Trim(),
            .NormalizeVdmParameterValues = Function(values) New List(Of VdmParameterValuePayload)(),
            .NormalizeSavedExampleMode = Function(value) (If(value, "")).Trim(),
            .ClearPendingAssistantOffer = Sub(ctx) offerCleared = True
        }
        Dim service = New ReportBuilderIntentNormalizationService(callbacks)
        ' Normalize can return Nothing, which the first check handles so the member accesses below
        ' do not throw.
        Dim actual = service.Normalize(request, payload)

        ' The comparisons ignore case, except EffectiveUserRequest, which uses Ordinal. That value
        ' must therefore match the offer wording exactly, including capitals and the final period.
        Return actual IsNot Nothing AndAlso
               String.Equals(actual.ResolvedIntent, "query", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(actual.RoutingOverrideReason, "local_pending_assistant_offer_acceptance", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(request.QueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(request.CurrentSqlEditKind, "remove_column", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(request.EffectiveUserRequest, "Remove Job Code from the current SQL.", StringComparison.Ordinal) AndAlso
               offerCleared
    End Function

    ''' <summary>
    ''' The case name is null-safe: Nothing becomes "", then it is trimmed and lowercased, so "
    ''' Slash-Command " selects "slash-command". The input and input2 arguments are passed on
    ''' untouched. Where a case passes only input, input2 is ignored.
    ''' </summary>
    Friend Function EvaluateText(logicCase As String, input As String, Optional input2 As String = "") As String
        Dim normalizedCase = (If(logicCase, "")).Trim().ToLowerInvariant()
        ' None of these six cases reads input or input2; each one returns a self-contained
        ' summary.
        If normalizedCase = "saved-example-table-usage-prefers-declared-evidence" Then
            Return BuildSavedExampleTableUsageDeclaredEvidenceSummary()
        End If

        If normalizedCase = "saved-example-conceptual-table-label-matches-terminal-identifier" Then
            Return BuildSavedExampleConceptualTableLabelSummary()
        End If

        If normalizedCase = "saved-example-mixed-category-number-selection" Then
            Return BuildSavedExampleMixedCategoryNumberSelectionSummary()
        End If

        If normalizedCase = "saved-example-model-selection-beats-number-fallback" Then
            Return BuildSavedExampleModelSelectionBeatsNumberFallbackSummary()
        End If

        If normalizedCase = "saved-example-visible-selection-state-machine" Then
            Return BuildSavedExampleVisibleSelectionStateMachineSummary()
        End If

        If normalizedCase = "generic-schema-description-identifier-mapping" Then
            Return GenericSchemaDescriptionIdentifierMappingResult()
        End If

        Select Case normalizedCase
            Case "slash-command"
                ' TryParse may return Nothing for text that is not a command. The "?." operator
                ' with If turns that into "" instead of throwing.
                Dim directive = ReportBuilderSlashCommandParser.TryParse(input)
                Return If(directive?.CommandName, "")
            Case "slash-action"
                Dim directive = ReportBuilderSlashCommandParser.TryParse(input)
                Return If(directive?.NormalizedAction, "")
            Case "slash-examples-routing-mode"
                Return BuildSlashExamplesRoutingModeSummary(input)
            Case "schema-vocabulary-normalize"
                Return NormalizeVocabularyTerm(input)
            Case "schema-vocabulary-derived-abbreviated"
                Return BuildDerivedSchemaVocabularySummary(True)
            Case "schema-vocabulary-derived-generic"
                Return BuildDerivedSchemaVocabularySummary(False)
            Case "retrieval-flags-off-reason"
                Return BuildFlaggedRetrievalReason(False)
            Case "retrieval-flags-on-reason"
                Return BuildFlaggedRetrievalReason(True)
            Case "planner-schema-gap-retry-terms"
                ' A fresh service with default callbacks is built for each call, so no state
                ' carries over between evaluations.
                Dim service = New ReportBuilderPlannerSchemaGapService(New ReportBuilderPlannerSchemaGapCallbacks())
                Dim value = service.ExtractRetryTerms(New QueryPlannerAgentPayload With {.clarificationQuestion = input})
                ' The extracted terms are joined with "|". An empty list is reported as the
                ' literal "structured_only", so "no terms" can be told apart from an empty result.
                Return If(value.Count = 0, "structured_only", String.Join("|", value))
            Case "normalize-retrieved-saved-example-sql"
                Return ReportBuilderOpenAiOrchestrator.NormalizeRetrievedSavedExampleSqlForReview(input)
            Case "knowledge-health-known-good"
                ' The four health cases share the same trailing arguments. "missing-schema"
                ' differs from "known-good" only by passing False as the first Boolean, and the
                ' other two vary only the profile, so each case isolates one change.
                Return BuildHealthIssueCodes(BuildKnownGoodHealthProfile(), True, True, 4, 0, 0, "schema-a")
            Case "knowledge-health-missing-schema"
                Return BuildHealthIssueCodes(BuildKnownGoodHealthProfile(), False, True, 4, 0, 0, "schema-a")
            Case "knowledge-health-stale-query"
                Return BuildHealthIssueCodes(BuildStaleSuccessfulQueryHealthProfile(), True, True, 4, 0, 0, "schema-a")
            Case "knowledge-health-disabled-evidence"
                Return BuildHealthIssueCodes(BuildDisabledEvidenceHealthProfile(), True, True, 4, 0, 0, "schema-a")
            Case "preview-limit"
                Return ApplyPreviewLimit(input, input2)
            Case "query-effective-request-handoff"
                Return BuildQueryEffectiveRequestHandoff(input, input2)
            Case "voice-handoff-example-run-sanitizer"
                Return BuildVoiceHandoffExampleRunSanitizerSummary()
            Case "voice-handoff-example-nonrun-sanitizer"
                Return BuildVoiceHandoffExampleNonRunSanitizerSummary()
            Case "voice-handoff-generated-run-sanitizer"
                Return BuildVoiceHandoffGeneratedRunSanitizerSummary()
            Case "voice-handoff-structured-run-target"
                Return BuildVoiceHandoffStructuredRunTargetSummary()
            Case "turn-envelope-typed-request"
                Return BuildTurnEnvelopeTypedRequestSummary()
            Case "turn-envelope-voice-handoff"
                Return BuildTurnEnvelopeVoiceHandoffSummary()
            Case "voice-handoff-latest-visible-sql-routes-current-run"
                Return BuildVoiceHandoffLatestVisibleSqlRoutesCurrentRunSummary()
            Case "voice-run-latest-visible-sql-defers-matching-parameters"
                Return BuildVoiceRunLatestVisibleSqlDefersMatchingParametersSummary()
            Case "voice-run-current-opened-report-defers-parameters"
                Return BuildVoiceRunCurrentOpenedReportDefersParametersSummary()
            Case "voice-followup-lookup-retrieves-underlying-details"
                Return BuildVoiceFollowupLookupRetrievesUnderlyingDetailsSummary()
            Case "voice-workflow-result-current-guard"
                Return BuildVoiceWorkflowResultCurrentGuardSummary()
            Case "intent-failure-answer-fallback"
                Return BuildIntentFailureAnswerFallbackSummary()
            Case "example-derived-sql-run-after-apply"
                Return BuildExampleDerivedSqlRunAfterApplySummary()
            Case "saved-example-artifact-stores-all-parameter-names"
                Return BuildSavedExampleArtifactStoresAllParameterNamesSummary()
            Case "payload-optimizer-decision"
                Return BuildPayloadOptimizerDecisionSummary(input)
            Case "knowledge-current-sql-policy"
                Return BuildKnowledgeCurrentSqlPolicySummary()
            Case "knowledge-example-relevance-count"
                Return BuildKnowledgeExampleRelevanceCountSummary()
            Case "conversation-transcript-budget"
                Return BuildConversationTranscriptBudgetSummary()
            Case "report-discovery-contract"
                Return BuildReportDiscoveryContractSummary()
            Case "local-expression-conversion-context"
                Return BuildLocalExpressionConversionContextSummary()
            Case "report-discovery-stage-callable"
                Return BuildReportDiscoveryStageCallableSummary()
            Case "report-discovery-handoff-decision"
                Return BuildReportDiscoveryHandoffDecisionSummary()
            Case "schema-search-tokens"
                ' Extracted tokens are joined with "|" in the order the service returns them, so
                ' that order is part of the expected output.
                Return String.Join("|", ReportBuilderSchemaContextService.ExtractSearchTokens(input))
            Case "learning-candidate-upsert"
                Return BuildLearningCandidateUpsertSummary()
            Case "learning-candidate-promote-successful"
                Return BuildLearningCandidateSuccessfulPromotionSummary()
            Case "learning-candidate-promote-repair"
                Return BuildLearningCandidateRepairPromotionSummary()
            Case "successful-query-saved-example-metadata"
                Return BuildSuccessfulQuerySavedExampleMetadataSummary()
            Case "saved-example-topical-search-semantic-overlap"
                Return BuildSavedExampleTopicalSearchSemanticOverlapSummary()
            Case "saved-example-promoted-successful-query-dedupe"
                Return BuildSavedExamplePromotedSuccessfulQueryDedupeSummary()
            Case "saved-example-followup-first-report-routing"
                Return BuildSavedExampleFollowupFirstReportRoutingSummary()
            Case "saved-example-corrective-number-and-retrieve-search"
                Return BuildSavedExampleCorrectiveNumberAndRetrieveSearchSummary()
            Case "saved-example-full-profile-list-search-text"
                Return BuildSavedExampleFullProfileListSearchTextSummary()
            Case "saved-example-run-confirmed-numbered-target"
                Return BuildSavedExampleRunConfirmedNumberedTargetSummary()
            Case "saved-example-category-followup-preserves-drilldown"
                Return BuildSavedExampleCategoryFollowupPreservesDrilldownSummary()
            Case "saved-example-large-search-categorized-presentation"
                Return BuildSavedExampleLargeSearchCategorizedPresentationSummary()
            Case "saved-example-active-list-semantic-selection"
                Return BuildSavedExampleActiveListSemanticSelectionSummary()
            Case "saved-example-named-starting-point-adapts"
                Return BuildSavedExampleNamedStartingPointAdaptationSummary()
            Case "saved-example-retrieval-hydrates-all-parameters"
                Return BuildSavedExampleRetrievalHydratesAllParametersSummary()
            Case "sql-preview-format-preserving-proposal"
                Return ReportBuilderSqlPreviewDiffClassifier.BuildFormatPreservingProposal(input, input2)
            Case "sql-display-formatter-preserves-line-comment-boundary"
                ' Formatter output goes through NormalizeLogicLineEndings before it is returned,
                ' so the expected text can be written with one line-ending style.
                Return NormalizeLogicLineEndings(SqlDisplayFormatter.FormatForEditor(input))
            Case "advanced-query-editor-sql-normalize"
                Return NormalizeLogicLineEndings(AdvancedQuerySqlNormalizer.NormalizeEditorSqlText(input))
            Case "sql-display-formatter-vdm-comment-expression-readable"
                ' CStr on a Boolean yields "True" or "False", which is the string the caller
                ' compares.
                Return CStr(IsVdmCommentExpressionFormattedReadably(input))
            Case "sql-editor-format-readable"
                Return CStr(ReportBuilderSqlEditorFormattingService.IsReadableEditorSql(input))
            Case "sql-editor-format-equivalent"
                Return CStr(ReportBuilderSqlEditorFormattingService.IsFormattingEquivalent(input, input2))
            Case "sql-preview-apply-explicit-format"
                ' This case and the next make the same call and differ only in the final Boolean,
                ' True here and False below, which is what separates applying an explicit format
                ' from suppressing an accidental one.
                Return ReportBuilderSqlPreviewDiffClassifier.ResolveSqlToApplyWithoutPreview(input, input2, True)
            Case "sql-preview-suppress-accidental-format"
                Return ReportBuilderSqlPreviewDiffClassifier.ResolveSqlToApplyWithoutPreview(input, input2, False)
            ' Unrecognised case names fall through to an empty string rather than raising an
            ' error.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Passes only if the formatted SQL keeps two comment texts, and starts lines with "select
    ''' case", "WHERE SubTable.AUSERID" and "ORDER BY SubTable.ADATE desc". It must also not break a
    ''' line right after 'VL' or 'RC', keep at least two block comments, and keep every line within
    ''' 220 characters.
    ''' </summary>
    Private Function IsVdmCommentExpressionFormattedReadably(sql As String) As Boolean
        Dim formatted = NormalizeLogicLineEndings(SqlDisplayFormatter.FormatForEditor(sql))
        ' OrElse short-circuits, so the whitespace test runs first and Contains is never called on
        ' Nothing. The (?im) options make the patterns case-insensitive and let "^" match at the
        ' start of every line.
        If String.IsNullOrWhiteSpace(formatted) OrElse
           Not formatted.Contains("Get the full window name", StringComparison.Ordinal) OrElse
           Not formatted.Contains("If the user hungup", StringComparison.Ordinal) OrElse
           Not Regex.IsMatch(formatted, "(?im)^\s*select\s+case\b") OrElse
           Not Regex.IsMatch(formatted, "(?im)^\s*WHERE\s+SubTable\.AUSERID\b") OrElse
           Not Regex.IsMatch(formatted, "(?im)^\s*ORDER\s+BY\s+SubTable\.ADATE\s+desc\b") Then
            Return False
        End If

        ' A line feed directly after the quoted 'VL' or 'RC' literal counts as unreadable. The
        ' check relies on line endings having been normalized to vbLf above.
        If formatted.Contains("'VL'" & vbLf, StringComparison.Ordinal) OrElse
           formatted.Contains("'RC'" & vbLf, StringComparison.Ordinal) Then
            Return False
        End If

        If Regex.Matches(formatted, "/\*").Count < 2 OrElse
           Regex.Matches(formatted, "\*/").Count < 2 Then
            Return False
        End If

        ' The text is split on vbLf only. For example, a 221-character line fails, while one of
        ' exactly 220 characters passes.
        For Each line In formatted.Split(vbLf)
            If line.Length > 220 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs the payload optimizer once for a named scenario and flattens its decision to one
    ''' pipe-separated line. The scenario name is lowercased and trimmed, and any name not listed
    ''' below uses the default Schema Context input.
    ''' </summary>
    Private Function BuildPayloadOptimizerDecisionSummary(caseName As String) As String
        Dim normalizedCase = (If(caseName, "")).Trim().ToLowerInvariant()
        ' The optimizer and outcome learning start enabled. Only the "disabled" case turns
        ' PayloadOptimizerEnabled off, so every other case measures the optimizer's own choice.
        Dim flags = New ReportBuilderFeatureFlags With {
            .UseTrustWeightedKnowledgeRanking = True,
            .PreferCuratedExamplesOverRuntimeQueries = True,
            .EnforceSchemaFingerprintCompatibility = True,
            .RestrictRepairLessonsByProviderIssueAndFingerprint = True,
            .EnableSchemaCoverageGapClarification = False,
            .PayloadOptimizerEnabled = True,
            .PayloadOptimizerLearnFromOutcomes = True,
            .PayloadOptimizerLogExcerpts = False
        }
        ' The baseline allows 5 tables at 35 columns each. That gives the 175-column total, with a
        ' 24000-character prompt target, and this is the budget the optimizer adjusts or keeps.
        Dim baseline = New ReportBuilderPayloadBudgetTrace With {
            .SchemaTableLimit = 5,
            .SchemaColumnLimitPerTable = 35,
            .SchemaTotalColumnLimit = 175,
            .SchemaPromptTargetCharacters = 24000
        }
        ' The connection name embeds the case name with spaces turned into underscores, so
        ' "learned-baseline" yields a name ending "_learned-baseline". Each scenario therefore
        ' runs under its own connection name.
        Dim input = New ReportBuilderPayloadOptimizationInput With {
            .StageName = "Schema Context",
            .ConnectionName = "AskBridgitEval_payload_optimizer_" & normalizedCase.Replace(" ", "_"),
            .LatestUserRequest = "Build a report from CustomerFact join OrderFact with StatusLookup by RegionDim.",
            .QueryAction = "build_new",
            .ProviderKind = "sqlserver",
            .SchemaFingerprint = "payload-optimizer-eval",
            .CandidateTableCount = 9,
            .RequiredTableCount = 0,
            .BaselineBudget = baseline
        }

        ' Each branch overrides only the fields it needs. Everything else keeps the defaults
        ' above, such as 9 candidate tables and the build_new action.
        Select Case normalizedCase
            Case "disabled"
                flags.PayloadOptimizerEnabled = False
            Case "learned-baseline"
                input.StageName = "Knowledge Context"
                input.LatestUserRequest = "List active account ids."
                input.CandidateTableCount = 1
                ' Seeding runs after the stage, request and table count are set, so it receives
                ' the adjusted input together with the flags.
                SeedPayloadOptimizerPositiveEvidence(input, flags)
            Case "current-sql-preserved"
                input.StageName = "Knowledge Context"
                input.LatestUserRequest = "List active account ids."
                input.QueryAction = "modify_current"
                input.CandidateTableCount = 1
                input.HasCurrentSql = True
                ' Same as "learned-baseline" except for modify_current and HasCurrentSql, so any
                ' difference in the output comes from having current SQL.
                SeedPayloadOptimizerPositiveEvidence(input, flags)
            Case "current-sql-schema-baseline"
                input.StageName = "Schema Context"
                input.LatestUserRequest = "Only records that have payments."
                input.QueryAction = "modify_current"
                ' This case is not seeded, and it raises candidates to 30 with 5 required tables,
                ' against a baseline limit of 5 tables.
                input.CandidateTableCount = 30
                input.RequiredTableCount = 5
                input.HasCurrentSql = True
            Case "repair-expanded"
                input.StageName = "Knowledge Context"
                input.LatestUserRequest = "Repair the generated query using the validation feedback."
                input.CandidateTableCount = 1
                input.IsRepairFeedback = True
                ' Repair feedback with a failed validation outcome is the only signal this case
                ' adds to a one-table Knowledge Context request.
                input.LastValidationOutcome = "failed"
            Case "example-reference-expanded"
                input.StageName = "Knowledge Context"
                input.LatestUserRequest = "Build this like the saved examples for account status summary and compare the pattern."
                input.CandidateTableCount = 1
                ' Six candidate knowledge items are supplied, along with a request that mentions
                ' saved examples.
                input.CandidateKnowledgeCount = 6
        End Select

        Dim decision = New ReportBuilderPayloadOptimizer().Decide(input, flags)
        Dim expandedLanes = String.Join(",", decision.ExpandedLanes)
        Dim protectedLanes = String.Join(",", decision.ProtectedLanes)
        ' Lane lists are joined with commas inside the pipe-separated line. An empty list or an
        ' empty fallback reason leaves nothing after its "=", for example
        ' "…|fallback=|expanded=|protected=".
        Return $"{decision.ReasonCode}|schemaTables={decision.OptimizedBudget.SchemaTableLimit}|fallback={decision.FallbackReason}|expanded={expandedLanes}|protected={protectedLanes}"
    End Function

End Module
