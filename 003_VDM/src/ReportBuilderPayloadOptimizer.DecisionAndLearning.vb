' Decides, for each request stage, whether to keep or enlarge the schema payload budget sent with
' a report-builder prompt, and records how that choice turned out so later turns can learn from
' it. Decide hashes the request's stage, action, provider and key words into a shape signature,
' looks up the best learned record for that signature, and adds up a quality-risk score. At a
' score of 2 or more it raises the schema budget, or marks the knowledge lane protected outside
' schema stages. RecordOutcome later rebuilds the same shape signature from the request context,
' scores the turn, and folds that score into a per-connection record keyed by shape and decision
' hashes. LoadBestEvidence reads those records on later Decide calls, so both sides must hash
' their inputs identically.
Option Compare Text

#Region "Imports"
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
#End Region

Friend NotInheritable Class ReportBuilderPayloadOptimizer

#Region "Private Const"
    ''' <summary>
    ''' These are expansion ceilings for ExpandForQuality. They only ever raise a baseline limit up
    ''' to these values and never lower a baseline that is already larger.
    ''' </summary>
    Private Const MaxExpandedSchemaTables As Integer = 40
    Private Const MaxExpandedColumnsPerTable As Integer = 32
    Private Const MaxExpandedTotalColumns As Integer = 700
    Private Const MaxExpandedPromptCharacters As Integer = 60000
#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Both budgets start as separate copies of the baseline, so expansion changes only
    ''' OptimizedBudget and the caller's baseline object is left untouched. A null input still
    ''' yields a decision, with empty stage and signature and default budgets.
    ''' </summary>
    Friend Function Decide(
        input As ReportBuilderPayloadOptimizationInput,
        flags As ReportBuilderFeatureFlags) As ReportBuilderPayloadOptimizationDecision

        Dim decision = New ReportBuilderPayloadOptimizationDecision With {
            .Enabled = flags IsNot Nothing AndAlso flags.PayloadOptimizerEnabled,
            .StageName = If(input?.StageName, "").Trim(),
            .BaselineBudget = CloneBudget(input?.BaselineBudget),
            .OptimizedBudget = CloneBudget(input?.BaselineBudget),
            .RequestShapeSignature = BuildRequestShapeSignature(input),
            .PolicyName = "quality_first_active"
        }

        ' When the flag is off, the decision keeps the cloned baseline unchanged and
        ' ConfidenceScore is never set. The manifest is still filled so traces show which sources
        ' were present.
        If Not decision.Enabled Then
            decision.ReasonCode = "payload_optimizer_disabled"
            decision.FallbackReason = "feature_flag_disabled"
            PopulateContextManifest(input, decision, "optimizer_disabled")
            decision.PayloadDecisionSignature = BuildDecisionSignature(decision)
            Return decision
        End If

        PopulateContextManifest(input, decision, "quality_first_manifest")
        Dim evidence = LoadBestEvidence(input, decision.RequestShapeSignature)
        Dim qualityRisk = ScoreQualityRisk(input, evidence)
        ' Risk is mapped onto 0..1 by dividing by 5 and clamping. For example, risk 3 gives 0.6
        ' and risk 7 gives 1.0.
        decision.ConfidenceScore = Math.Min(1.0R, Math.Max(0.0R, qualityRisk / 5.0R))

        ' Any single strong signal crosses this threshold. Repair feedback (+3), a failed last
        ' validation (+3) or a prior schema result set (+2) is each enough on its own.
        If qualityRisk >= 2 Then
            ExpandForQuality(input, decision)
            decision.ReasonCode = If(IsSchemaStage(input), "payload_optimizer_quality_expanded", "payload_optimizer_quality_protected")
        Else
            decision.ReasonCode = "payload_optimizer_baseline_preserved"
            decision.FallbackReason = If(evidence Is Nothing, "no_positive_learning_evidence", "quality_guardrails_preserved_baseline")
        End If

        ' The signature is computed last because it hashes ReasonCode and the possibly expanded
        ' budget and lanes. Computing it earlier would give a hash that no RecordOutcome trace
        ' could match.
        decision.PayloadDecisionSignature = BuildDecisionSignature(decision)
        Return decision
    End Function

    ''' <summary>
    ''' Learning runs only when both optimizer flags are on, a decision was traced and a connection
    ''' name exists. Otherwise the call returns without touching the store.
    ''' </summary>
    Friend Sub RecordOutcome(
        context As ReportBuilderRequestContext,
        contract As ReportBuilderAssistantPayload,
        trace As ReportBuilderTurnTrace,
        flags As ReportBuilderFeatureFlags)

        If context Is Nothing OrElse trace Is Nothing OrElse trace.PayloadOptimization Is Nothing Then Return
        If flags Is Nothing OrElse Not flags.PayloadOptimizerEnabled OrElse Not flags.PayloadOptimizerLearnFromOutcomes Then Return
        If trace.PayloadOptimization.Decisions Is Nothing OrElse trace.PayloadOptimization.Decisions.Count = 0 Then Return
        If String.IsNullOrWhiteSpace(context.ConnectionName) Then Return

        ' Only the first traced decision is credited with the outcome, so later decisions in the
        ' same turn are not scored.
        Dim primaryDecision = trace.PayloadOptimization.Decisions.First()
        Dim providerKind = If(context.WorkingContext?.ValidationEvidence?.LastProviderKind, "").Trim()
        Dim schemaFingerprint = If(context.WorkingContext?.ValidationEvidence?.LastSchemaFingerprint, "").Trim()
        ' Only StageName, QueryAction, ProviderKind and LatestUserRequest feed
        ' BuildRequestShapeSignature. The other fields set here do not change the hash, but those
        ' four must match what Decide saw, or the record lands under a different signature.
        Dim telemetry = New ReportBuilderPayloadOptimizationTelemetry With {
            .RequestShapeSignature = BuildRequestShapeSignature(New ReportBuilderPayloadOptimizationInput With {
                .StageName = primaryDecision.StageName,
                .ConnectionName = context.ConnectionName,
                .LatestUserRequest = context.LatestUserMessage,
                .QueryAction = context.QueryAction,
                .ProviderKind = providerKind,
                .SchemaFingerprint = schemaFingerprint,
                .HasCurrentSql = context.Trace.Request.HasCurrentSql,
                .IsRepairFeedback = context.IsRepairFeedback,
                .HasPriorSchemaResultSet = context.WorkingContext IsNot Nothing AndAlso context.WorkingContext.LastSchemaResultSet IsNot Nothing AndAlso context.WorkingContext.LastSchemaResultSet.Columns.Count > 0,
                .LastValidationOutcome = If(context.WorkingContext?.ValidationEvidence?.LastOutcome, "")
            }),
            .PayloadDecisionSignature = BuildTraceDecisionSignature(primaryDecision),
            .OutcomeScore = ScoreOutcome(contract, trace),
            .PromptCharacters = EstimatePromptCharacters(trace),
            .ProviderKind = providerKind,
            .SchemaFingerprintHash = HashText(schemaFingerprint),
            .ReasonCode = If(primaryDecision.ReasonCode, "")
        }

        Try
            Dim knowledgeStore = New ConnectionKnowledgeStore(context.ConnectionName)
            knowledgeStore.UpdateProfile(Function(profile)
                                             If profile.PayloadOptimizationRecords Is Nothing Then
                                                 profile.PayloadOptimizationRecords = New List(Of KnowledgePayloadOptimizationRecord)()
                                             End If

                                             ' Records are keyed by the pair of shape and decision
                                             ' signatures, compared case-insensitively. A repeat
                                             ' of the same request shape with the same decision
                                             ' accumulates into one record instead of adding a new
                                             ' one.
                                             Dim record = profile.PayloadOptimizationRecords _
                                                 .FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                                                     String.Equals(item.RequestShapeSignature, telemetry.RequestShapeSignature, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                     String.Equals(item.PayloadDecisionSignature, telemetry.PayloadDecisionSignature, StringComparison.OrdinalIgnoreCase))

                                             If record Is Nothing Then
                                                 record = New KnowledgePayloadOptimizationRecord With {
                                                     .RequestShapeSignature = telemetry.RequestShapeSignature,
                                                     .PayloadDecisionSignature = telemetry.PayloadDecisionSignature,
                                                     .ProviderKind = telemetry.ProviderKind,
                                                     .SchemaFingerprintHash = telemetry.SchemaFingerprintHash
                                                 }
                                                 profile.PayloadOptimizationRecords.Add(record)
                                             End If

                                             ' OutcomeScoreTotal divided by EvidenceCount is the
                                             ' average that AverageOutcome uses when ranking
                                             ' evidence and when adding risk in ScoreQualityRisk.
                                             record.EvidenceCount += 1
                                             record.OutcomeScoreTotal += telemetry.OutcomeScore
                                             record.LastOutcomeScore = telemetry.OutcomeScore
                                             record.LastSeenAtUtc = DateTime.UtcNow
                                             record.LastReasonCode = telemetry.ReasonCode

                                             ' A score of exactly 0 updates neither the success
                                             ' nor the failure timestamp.
                                             If telemetry.OutcomeScore > 0 Then
                                                 record.LastSuccessfulAtUtc = DateTime.UtcNow
                                             End If

                                             If telemetry.OutcomeScore < 0 Then
                                                 record.LastFailureAtUtc = DateTime.UtcNow
                                             End If

                                             ' This is a running mean. Given an average of 1000
                                             ' over 2 prior samples and a new 4000, the count
                                             ' becomes 3 and the average becomes (1000*2+4000)/3 =
                                             ' 2000. A turn with no prompt-size figure still
                                             ' increments EvidenceCount but leaves the average
                                             ' unchanged.
                                             If telemetry.PromptCharacters > 0 Then
                                                 Dim previousEvidenceCount = Math.Max(0, record.EvidenceCount - 1)
                                                 record.AveragePromptCharacters = ((record.AveragePromptCharacters * previousEvidenceCount) + telemetry.PromptCharacters) / Math.Max(1, record.EvidenceCount)
                                             End If

                                             Return True
                                         End Function, False)
        Catch
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The result is an additive score whose weights come from the checks below. For example, "join
    ''' orders with customers by region" finds three distinct entity words (+2) and the word "join"
    ''' (+1), giving 3, which is enough to expand.
    ''' </summary>
    Private Shared Function ScoreQualityRisk(
        input As ReportBuilderPayloadOptimizationInput,
        evidence As KnowledgePayloadOptimizationRecord) As Integer

        Dim risk = 0
        Dim request = If(input?.LatestUserRequest, "")

        ' The request text above is read through a null-safe accessor, so computing it before this
        ' check cannot throw.
        If input Is Nothing Then Return 0
        If input.IsRepairFeedback Then risk += 3
        ' Existing SQL counts as risk only when the action is not "modify_current", which is the
        ' case IsCurrentSqlRevisionInput reports.
        If input.HasCurrentSql AndAlso Not IsCurrentSqlRevisionInput(input) Then risk += 2
        If input.HasPriorSchemaResultSet Then risk += 2
        If Not String.IsNullOrWhiteSpace(input.CoverageGap) Then risk += 3
        If String.Equals(If(input.LastValidationOutcome, ""), "failed", StringComparison.OrdinalIgnoreCase) Then risk += 3
        ' If there is no baseline budget, a fresh budget's SchemaTableLimit is used for the
        ' comparison. Negative limits are treated as 0, so any candidate table counts against
        ' them.
        If input.CandidateTableCount > Math.Max(0, If(input.BaselineBudget, New ReportBuilderPayloadBudgetTrace()).SchemaTableLimit) Then risk += 1
        If CountEntitySignals(request) >= 3 Then risk += 2
        If Regex.IsMatch(request, "\b(?:join|joins|relationship|related|lookup|description|status|history|detail|summary)\b", RegexOptions.IgnoreCase) Then risk += 1
        If Regex.IsMatch(request, "\b(?:like|similar|example|examples|saved report|saved reports|compare|pattern|reference|same as)\b", RegexOptions.IgnoreCase) Then risk += 1
        ' This check repeats the previous pattern, so a "similar/example" style request scores +2
        ' instead of +1 when knowledge candidates exist.
        If input.CandidateKnowledgeCount > 0 AndAlso Regex.IsMatch(request, "\b(?:like|similar|example|examples|saved report|saved reports|compare|pattern|reference|same as)\b", RegexOptions.IgnoreCase) Then risk += 1
        ' Learned evidence with a negative average outcome adds 3, which alone reaches the
        ' expansion threshold.
        If evidence IsNot Nothing AndAlso evidence.EvidenceCount > 0 AndAlso AverageOutcome(evidence) < 0 Then risk += 3

        Return risk
    End Function

    ''' <summary>
    ''' Mutates decision.OptimizedBudget in place. The table limit rises to the candidate count but
    ''' stays within 40. For example, a baseline of 12 with 55 candidates becomes min(40, 55) = 40,
    ''' while a baseline of 50 stays 50.
    ''' </summary>
    Private Shared Sub ExpandForQuality(
        input As ReportBuilderPayloadOptimizationInput,
        decision As ReportBuilderPayloadOptimizationDecision)

        Dim optimized = decision.OptimizedBudget
        If IsSchemaStage(input) Then
            optimized.SchemaTableLimit = Math.Max(optimized.SchemaTableLimit, Math.Min(MaxExpandedSchemaTables, Math.Max(input.CandidateTableCount, optimized.SchemaTableLimit)))
            optimized.SchemaColumnLimitPerTable = Math.Max(optimized.SchemaColumnLimitPerTable, MaxExpandedColumnsPerTable)
            optimized.SchemaTotalColumnLimit = Math.Max(optimized.SchemaTotalColumnLimit, MaxExpandedTotalColumns)
            optimized.SchemaPromptTargetCharacters = Math.Max(optimized.SchemaPromptTargetCharacters, MaxExpandedPromptCharacters)
            decision.ExpandedLanes.Add("schema")
        Else
            decision.ProtectedLanes.Add("knowledge")
        End If
    End Sub

    ''' <summary>
    ''' Every flag check sends a source to either the included or the excluded list. Relevance
    ''' signals are recorded only for non-empty values.
    ''' </summary>
    Private Shared Sub PopulateContextManifest(
        input As ReportBuilderPayloadOptimizationInput,
        decision As ReportBuilderPayloadOptimizationDecision,
        compressionReason As String)

        If decision Is Nothing Then Return
        decision.ContextCompressionReason = If(compressionReason, "").Trim()
        If input Is Nothing Then
            decision.ExcludedContextSources.Add("input:none")
            Return
        End If

        AddSource(decision, "current_sql", input.HasCurrentSql, "runtime_state")
        AddSource(decision, "prior_schema_results", input.HasPriorSchemaResultSet, "runtime_state")
        AddSource(decision, "repair_feedback", input.IsRepairFeedback, "runtime_state")
        AddSource(decision, "schema_coverage_gap", Not String.IsNullOrWhiteSpace(input.CoverageGap), "schema")
        AddSource(decision, "knowledge_candidates", input.CandidateKnowledgeCount > 0, "knowledge")
        AddSource(decision, "schema_candidates", input.CandidateTableCount > 0, "schema")

        If input.CandidateKnowledgeCount > 0 Then decision.ContextRelevanceSignals.Add($"candidateKnowledge={input.CandidateKnowledgeCount}")
        If input.CandidateTableCount > 0 Then decision.ContextRelevanceSignals.Add($"candidateTables={input.CandidateTableCount}")
        If Not String.IsNullOrWhiteSpace(input.LastValidationOutcome) Then decision.ContextRelevanceSignals.Add($"lastValidation={input.LastValidationOutcome}")
    End Sub

    ''' <summary>
    ''' Entries are stored as "lane:source", such as "runtime_state:current_sql", and duplicates are
    ''' skipped case-insensitively. Calling this twice with the same values does not grow either
    ''' list.
    ''' </summary>
    Private Shared Sub AddSource(
        decision As ReportBuilderPayloadOptimizationDecision,
        sourceName As String,
        included As Boolean,
        lane As String)

        Dim normalized = $"{lane}:{sourceName}"
        If included Then
            If Not decision.IncludedContextSources.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                decision.IncludedContextSources.Add(normalized)
            End If
        Else
            If Not decision.ExcludedContextSources.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                decision.ExcludedContextSources.Add(normalized)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records supplied on the input are searched first, and the connection store is read only when
    ''' none of them match. Among matches, the record with the most evidence wins, and the higher
    ''' average outcome breaks ties.
    ''' </summary>
    Private Shared Function LoadBestEvidence(
        input As ReportBuilderPayloadOptimizationInput,
        requestShapeSignature As String) As KnowledgePayloadOptimizationRecord

        If input Is Nothing OrElse String.IsNullOrWhiteSpace(requestShapeSignature) Then Return Nothing

        Dim best = (If(input.LearnedPayloadOptimizationRecords, Array.Empty(Of KnowledgePayloadOptimizationRecord)())) _
            .Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.RequestShapeSignature, requestShapeSignature, StringComparison.OrdinalIgnoreCase)) _
            .OrderByDescending(Function(item) item.EvidenceCount) _
            .ThenByDescending(Function(item) AverageOutcome(item)) _
            .FirstOrDefault()

        If best IsNot Nothing Then Return best
        ' A failure while loading the store is treated as having no evidence, so Decide still
        ' produces a baseline decision.
        If String.IsNullOrWhiteSpace(input.ConnectionName) Then Return Nothing

        Try
            Dim profile = New ConnectionKnowledgeStore(input.ConnectionName).LoadProfile()
            Return (If(profile?.PayloadOptimizationRecords, New List(Of KnowledgePayloadOptimizationRecord)())) _
                .Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.RequestShapeSignature, requestShapeSignature, StringComparison.OrdinalIgnoreCase)) _
                .OrderByDescending(Function(item) item.EvidenceCount) _
                .ThenByDescending(Function(item) AverageOutcome(item)) _
                .FirstOrDefault()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Token order and repeats are ignored. "Show sales by region for 2024" keeps sales, region and
    ''' 2024 ("show" and "for" are stop tokens, "by" is too short) and hashes
    ''' "stage|action|provider|2024,region,sales". Only the first 16 sorted tokens count.
    ''' </summary>
    Private Shared Function BuildRequestShapeSignature(input As ReportBuilderPayloadOptimizationInput) As String
        If input Is Nothing Then Return ""
        Dim tokens = Regex.Matches(If(input.LatestUserRequest, "").ToLowerInvariant(), "[a-z0-9_]+").Cast(Of Match)() _
            .Select(Function(match) match.Value) _
            .Where(Function(value) value.Length >= 3 AndAlso Not IsStopToken(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase) _
            .Take(16)

        Return HashText(String.Join("|", If(input.StageName, "").Trim().ToLowerInvariant(), If(input.QueryAction, "").Trim().ToLowerInvariant(), If(input.ProviderKind, "").Trim().ToLowerInvariant(), String.Join(",", tokens)))
    End Function

    ''' <summary>
    ''' The lane lists are joined in insertion order, so the same lanes added in a different order
    ''' would give a different hash.
    ''' </summary>
    Private Shared Function BuildDecisionSignature(decision As ReportBuilderPayloadOptimizationDecision) As String
        If decision Is Nothing Then Return ""
        Return HashText(String.Join("|",
            If(decision.PolicyName, ""),
            If(decision.ReasonCode, ""),
            BudgetSignature(decision.OptimizedBudget),
            String.Join(",", If(decision.ExpandedLanes, New List(Of String)())),
            String.Join(",", If(decision.ProtectedLanes, New List(Of String)()))))
    End Function

    ''' <summary>
    ''' Uses the same field order and separators as BuildDecisionSignature. A trace carrying the
    ''' same values therefore hashes identically, which is what lets RecordOutcome match the
    ''' signature that Decide produced.
    ''' </summary>
    Private Shared Function BuildTraceDecisionSignature(decision As ReportBuilderPayloadOptimizationDecisionTrace) As String
        If decision Is Nothing Then Return ""
        Return HashText(String.Join("|",
            If(decision.PolicyName, ""),
            If(decision.ReasonCode, ""),
            BudgetSignature(decision.OptimizedBudget),
            String.Join(",", If(decision.ExpandedLanes, New List(Of String)())),
            String.Join(",", If(decision.ProtectedLanes, New List(Of String)()))))
    End Function

    ''' <summary>
    ''' Any change to one of the four limits changes the decision signature, so expanded and
    ''' baseline decisions are stored as separate records.
    ''' </summary>
    Private Shared Function BudgetSignature(budget As ReportBuilderPayloadBudgetTrace) As String
        If budget Is Nothing Then Return ""
        Return $"{budget.SchemaTableLimit}:{budget.SchemaColumnLimitPerTable}:{budget.SchemaTotalColumnLimit}:{budget.SchemaPromptTargetCharacters}"
    End Function

    Private Shared Function CloneBudget(budget As ReportBuilderPayloadBudgetTrace) As ReportBuilderPayloadBudgetTrace
        If budget Is Nothing Then Return New ReportBuilderPayloadBudgetTrace()
        Return New ReportBuilderPayloadBudgetTrace With {
            .SchemaTableLimit = budget.SchemaTableLimit,
            .SchemaColumnLimitPerTable = budget.SchemaColumnLimitPerTable,
            .SchemaTotalColumnLimit = budget.SchemaTotalColumnLimit,
            .SchemaPromptTargetCharacters = budget.SchemaPromptTargetCharacters
        }
    End Function

    ''' <summary>
    ''' A case-insensitive substring match, so any stage name containing "schema" is treated as a
    ''' schema stage.
    ''' </summary>
    Private Shared Function IsSchemaStage(input As ReportBuilderPayloadOptimizationInput) As Boolean
        Return input IsNot Nothing AndAlso If(input.StageName, "").IndexOf("schema", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function IsCurrentSqlRevisionInput(input As ReportBuilderPayloadOptimizationInput) As Boolean
        Return input IsNot Nothing AndAlso input.HasCurrentSql AndAlso String.Equals(If(input.QueryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Counts distinct words that follow a linking keyword. "from orders join Orders" counts 1,
    ''' because matches are deduplicated ignoring case.
    ''' </summary>
    Private Shared Function CountEntitySignals(text As String) As Integer
        Return Regex.Matches(If(text, ""), "\b(?:from|join|with|include|add|by|per|group|where|using)\s+([A-Za-z][A-Za-z0-9_]*)", RegexOptions.IgnoreCase).
            Cast(Of Match)().
            Select(Function(match) match.Groups(1).Value).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Count()
    End Function

    Private Shared Function AverageOutcome(record As KnowledgePayloadOptimizationRecord) As Double
        If record Is Nothing OrElse record.EvidenceCount <= 0 Then Return 0
        Return record.OutcomeScoreTotal / record.EvidenceCount
    End Function

    ''' <summary>
    ''' Checks run in priority order, and any failed validation wins with -1. A passed validation
    ''' with a repair attempt scores -0.5. Passed with non-blank SQL scores 1, an "apply"
    ''' disposition scores 0.75, and anything else scores 0.
    ''' </summary>
    Private Shared Function ScoreOutcome(contract As ReportBuilderAssistantPayload, trace As ReportBuilderTurnTrace) As Double
        If trace Is Nothing Then Return 0
        If trace.Validation IsNot Nothing AndAlso
           trace.Validation.Any(Function(item) String.Equals(If(item?.Outcome, ""), "failed", StringComparison.OrdinalIgnoreCase)) Then
            Return -1
        End If
        If trace.Repair IsNot Nothing AndAlso trace.Repair.Attempted Then Return -0.5
        If trace.Validation IsNot Nothing AndAlso
           trace.Validation.Any(Function(item) String.Equals(If(item?.Outcome, ""), "passed", StringComparison.OrdinalIgnoreCase)) AndAlso
           contract IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(contract.sql) Then
            Return 1
        End If
        If trace.FinalDisposition IsNot Nothing AndAlso
           String.Equals(trace.FinalDisposition.Disposition, "apply", StringComparison.OrdinalIgnoreCase) Then
            Return 0.75
        End If
        If trace.FinalDisposition IsNot Nothing Then
            Dim _unused = String.Equals(trace.FinalDisposition.Disposition, "answer_only", StringComparison.OrdinalIgnoreCase)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The prompt size is taken only from the schema selection trace, and 0 tells RecordOutcome to
    ''' leave the average untouched.
    ''' </summary>
    Private Shared Function EstimatePromptCharacters(trace As ReportBuilderTurnTrace) As Integer
        If trace Is Nothing Then Return 0
        Return If(trace.SchemaSelection Is Nothing, 0, trace.SchemaSelection.PromptCharacterCount)
    End Function

    ''' <summary>
    ''' Returns the first 16 characters of the converted SHA-256 digest of the UTF-8 text,
    ''' lowercased. Null and empty input hash the same, so every signature and fingerprint stored
    ''' here is a short, stable key.
    ''' </summary>
    Friend Shared Function HashText(value As String) As String
        Dim source = If(value, "")
        Using sha = SHA256.Create()
            Return Net48.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(source))).Substring(0, 16).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, these = comparisons ignore case even apart from the
    ''' lowercasing above.
    ''' </summary>
    Private Shared Function IsStopToken(value As String) As Boolean
        Dim token = If(value, "").Trim().ToLowerInvariant()
        Return token = "the" OrElse
               token = "and" OrElse
               token = "for" OrElse
               token = "with" OrElse
               token = "from" OrElse
               token = "that" OrElse
               token = "this" OrElse
               token = "query" OrElse
               token = "report" OrElse
               token = "sql" OrElse
               token = "show" OrElse
               token = "give" OrElse
               token = "need" OrElse
               token = "want" OrElse
               token = "can" OrElse
               token = "you"
    End Function
#End Region

End Class
