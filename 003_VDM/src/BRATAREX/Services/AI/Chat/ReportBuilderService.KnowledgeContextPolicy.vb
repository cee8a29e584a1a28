' Shapes how retrieved knowledge is used at each report-builder pipeline stage. BuildPolicy turns
' a stage name into a fresh KnowledgeContextPolicy. ApplyPayloadOptimizerPolicy then asks the
' payload optimizer in the ambient dependency scope for a decision, traces and logs it, and may
' switch on example compaction. ShouldSuppressExamplesForCurrentSqlRevision compares field tokens
' from the request with tokens from the current SQL. Every request-specific lookup goes through
' optional delegates on the callbacks object, and each private wrapper returns an empty string,
' False or an empty set when its delegate is missing.
Option Compare Text

Imports BRATAREX.Classes.Chat

Namespace BRATAREX.Services.AI.Chat
Partial Public Module ReportBuilderService

    Friend NotInheritable Class ReportBuilderKnowledgeContextPolicyService

        ''' <summary>
        ''' Never Nothing after construction, but any single delegate on it may be, so every access
        ''' goes through a null-checking wrapper below.
        ''' </summary>
        Private ReadOnly _callbacks As ReportBuilderKnowledgeContextPolicyCallbacks

        Friend Sub New(callbacks As ReportBuilderKnowledgeContextPolicyCallbacks)
            ' A missing callbacks object becomes an empty one, so the class still works and each
            ' lookup yields its neutral default.
            _callbacks = If(callbacks, New ReportBuilderKnowledgeContextPolicyCallbacks())
        End Sub

        ''' <summary>
        ''' Returns a new policy on every call. The name is trimmed and null becomes empty, so an
        ''' unknown or missing stage gets the default policy.
        ''' </summary>
        Friend Function BuildPolicy(stageName As String) As KnowledgeContextPolicy
            Dim policy As New KnowledgeContextPolicy()
            Dim normalizedStageName As String = If(stageName, "").Trim()

            ' Option Compare Text makes these equality checks case-insensitive, so " sql builder
            ' agent " (after trimming) matches the builder branch.
            If normalizedStageName = "Query Planner Agent" Then
                policy.RequiresFocusedSqlOverlap = True
                policy.MinSuccessfulQueryFieldOverlap = 3
            ElseIf normalizedStageName = "SQL Builder Agent" Then
                policy.RequiresFocusedSqlOverlap = True
                policy.MinSuccessfulQueryFieldOverlap = 3
            ElseIf normalizedStageName = "SQL Repair Agent" Then
                ' Repair needs only 2 overlapping fields instead of 3, and IsRepairStage later
                ' stops example compaction.
                policy.RequiresFocusedSqlOverlap = True
                policy.IsRepairStage = True
                policy.MinSuccessfulQueryFieldOverlap = 2
            ElseIf normalizedStageName = "Schema Answer Agent" Then
                ' Only the schema-grounded flag is set here; the overlap settings keep their
                ' defaults.
                policy.RequiresSchemaGroundedKnowledge = True
            Else
                policy.RequiresFocusedSqlOverlap = False
            End If

            Return policy
        End Function

        ''' <summary>
        ''' Returns the same policy object it was given (or a new one for Nothing) and mutates it in
        ''' place; the optimizer decision itself is not returned.
        ''' </summary>
        Friend Function ApplyPayloadOptimizerPolicy(
            context As ReportBuilderRequestContext,
            stageName As String,
            policy As KnowledgeContextPolicy,
            knowledgeSelection As KnowledgeRetrievalSelection) As KnowledgeContextPolicy
            If policy Is Nothing Then policy = New KnowledgeContextPolicy()

            Dim dependencies = ReportBuilderPipelineDependencyScope.Current
            ' Worked out before the context null check; the helper returns False for a null
            ' context, so this order cannot fail.
            Dim disabledDecisionEligibleForCompaction As Boolean =
                ShouldCompactExamplesForCurrentSqlRevision(context, policy)
            ' Without a context, ambient scope or optimizer, the policy is returned untouched and
            ' nothing is traced or logged.
            If context Is Nothing OrElse dependencies Is Nothing OrElse dependencies.PayloadOptimizer Is Nothing Then
                Return policy
            End If

            ' A blank stage name is reported as "Knowledge Context", and missing feature flags are
            ' read from the environment.
            Dim decision = dependencies.PayloadOptimizer.Decide(New ReportBuilderPayloadOptimizationInput With {
                .StageName = If(String.IsNullOrWhiteSpace(stageName), "Knowledge Context", stageName),
                .ConnectionName = If(context.ConnectionName, ""),
                .LatestUserRequest = BuildEffectiveTaskRequest(context),
                .QueryAction = If(context.QueryAction, ""),
                .ProviderKind = ResolveCurrentProviderKind(context.ConnectionName),
                .SchemaFingerprint = If(context.WorkingContext?.ValidationEvidence?.LastSchemaFingerprint, ""),
                .HasCurrentSql = Not String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)),
                .IsRepairFeedback = context.IsRepairFeedback,
                .HasPriorSchemaResultSet = HasCompleteLastSchemaResultSet(context),
                .LastValidationOutcome = If(context.WorkingContext?.ValidationEvidence?.LastOutcome, ""),
                .CandidateKnowledgeCount = CountRankedKnowledge(knowledgeSelection),
                .RankedKnowledge = knowledgeSelection
            }, If(dependencies.FeatureFlags, ReportBuilderFeatureFlags.FromEnvironment()))

            If decision Is Nothing Then Return policy

            ' Every non-null decision is traced and logged, whether or not it is enabled.
            ReportBuilderTraceCollector.RecordPayloadOptimization(context.Trace, decision)
            LogPayloadOptimizerDecision(context, decision)

            ' Compaction is only switched on, never off. It needs both a disabled decision and an
            ' eligible request. The policy passed in is changed in place and also returned.
            If Not decision.Enabled Then
                If disabledDecisionEligibleForCompaction Then
                    policy.CompactExamplesForCurrentSqlRevision = True
                End If
            End If

            Return policy
        End Function

        ''' <summary>
        ''' Counts every ranked item across the five knowledge lists and treats a null list as zero.
        ''' For example, 2 join rules, 3 example reports and null for the rest gives 5.
        ''' </summary>
        Friend Function CountRankedKnowledge(selection As KnowledgeRetrievalSelection) As Integer
            If selection Is Nothing Then Return 0

            Return If(selection.JoinRules?.Count, 0) +
                If(selection.ExampleReports?.Count, 0) +
                If(selection.SuccessfulQueries?.Count, 0) +
                If(selection.RepairLessons?.Count, 0) +
                If(selection.Memories?.Count, 0)
        End Function

        ''' <summary>
        ''' A repair stage never qualifies; for any other stage the narrow current-SQL revision
        ''' callback decides.
        ''' </summary>
        Private Function ShouldCompactExamplesForCurrentSqlRevision(
            context As ReportBuilderRequestContext,
            policy As KnowledgeContextPolicy) As Boolean
            If context Is Nothing OrElse policy Is Nothing OrElse policy.IsRepairStage Then Return False

            Return ShouldUseNarrowCurrentSqlRevisionPath(context)
        End Function

        ''' <summary>
        ''' True means examples can be dropped because the request is a narrow edit of existing SQL.
        ''' The function returns True when the request has no field tokens, or when a grounded
        ''' successful query with SQL exists and the request shares a token with the current SQL.
        ''' </summary>
        Friend Function ShouldSuppressExamplesForCurrentSqlRevision(
            context As ReportBuilderRequestContext,
            knowledgeSelection As KnowledgeRetrievalSelection) As Boolean
            If context Is Nothing OrElse knowledgeSelection Is Nothing Then Return False
            If Not ShouldUseNarrowCurrentSqlRevisionPath(context) Then Return False

            ' Tokens come from the latest user message and the effective task request, joined with
            ' a space so words from the two texts do not merge.
            Dim requestedFieldTokens As HashSet(Of String) = ExtractKnowledgeFieldTokens(
                String.Join(" ", New String() {
                    If(context.LatestUserMessage, ""),
                    BuildEffectiveTaskRequest(context)
                }))
            ' A request with no recognizable fields is treated as a pure revision, so examples are
            ' suppressed.
            If requestedFieldTokens.Count = 0 Then Return True

            Dim hasRequestMatchedSuccessfulQuery As Boolean =
                (knowledgeSelection.SuccessfulQueries IsNot Nothing AndAlso knowledgeSelection.SuccessfulQueries.Any(
                Function(item) HasGroundedSuccessfulQueryMatch(item) AndAlso
                    item.Item IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(item.Item.Sql)))
            ' Without a grounded successful query that has non-blank SQL, examples are kept.
            If Not hasRequestMatchedSuccessfulQuery Then Return False

            Dim currentSqlFieldTokens As HashSet(Of String) = ExtractKnowledgeFieldTokens(ResolveCurrentSqlForModification(context))
            ' The comparison ignores case. For example, request tokens {Amount, Customer} and SQL
            ' tokens {customer, date} share "customer", so the result is True.
            Return requestedFieldTokens.Intersect(currentSqlFieldTokens, StringComparer.OrdinalIgnoreCase).Any()
        End Function

        Friend Sub LogPayloadOptimizerDecision(
            context As ReportBuilderRequestContext,
            decision As ReportBuilderPayloadOptimizationDecision)
            ' Each null string or list is replaced with an empty value, so the logged tuple has no
            ' Nothing fields.
            If context Is Nothing OrElse decision Is Nothing Then Return

            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.payload_optimizer_decision",
                (If(decision.StageName, ""),
                If(decision.PolicyName, ""),
                If(decision.ReasonCode, ""),
                If(decision.FallbackReason, ""),
                decision.ConfidenceScore,
                decision.BaselineBudget,
                decision.OptimizedBudget,
                If(decision.ExpandedLanes, New List(Of String)()),
                If(decision.ProtectedLanes, New List(Of String)()),
                If(decision.IncludedContextSources, New List(Of String)()),
                If(decision.ExcludedContextSources, New List(Of String)()),
                If(decision.ContextCompressionReason, ""),
                If(decision.ContextRelevanceSignals, New List(Of String)()),
                If(decision.RequestShapeSignature, ""),
                If(decision.PayloadDecisionSignature, "")),
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End Sub

        Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
            ' The wrappers below return "", False or an empty set when a delegate is missing,
            ' which keeps callers free of null checks.
            Return If(_callbacks.BuildEffectiveTaskRequest Is Nothing, "", _callbacks.BuildEffectiveTaskRequest(context))
        End Function

        Private Function ResolveCurrentProviderKind(connectionName As String) As String
            Return If(_callbacks.ResolveCurrentProviderKind Is Nothing, "", _callbacks.ResolveCurrentProviderKind(connectionName))
        End Function

        Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
            Return If(_callbacks.ResolveCurrentSqlForModification Is Nothing, "", _callbacks.ResolveCurrentSqlForModification(context))
        End Function

        Private Function HasCompleteLastSchemaResultSet(context As ReportBuilderRequestContext) As Boolean
            Return _callbacks.HasCompleteLastSchemaResultSet IsNot Nothing AndAlso _callbacks.HasCompleteLastSchemaResultSet(context)
        End Function

        Private Function ShouldUseNarrowCurrentSqlRevisionPath(context As ReportBuilderRequestContext) As Boolean
            Return _callbacks.ShouldUseNarrowCurrentSqlRevisionPath IsNot Nothing AndAlso _callbacks.ShouldUseNarrowCurrentSqlRevisionPath(context)
        End Function

        Private Function ExtractKnowledgeFieldTokens(value As String) As HashSet(Of String)
            ' The fallback set uses a case-insensitive comparer, matching the intersection above,
            ' and is empty, so ShouldSuppressExamplesForCurrentSqlRevision returns True at its
            ' empty-token check.
            Return If(_callbacks.ExtractKnowledgeFieldTokens Is Nothing, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), _callbacks.ExtractKnowledgeFieldTokens(value))
        End Function

        Private Function HasGroundedSuccessfulQueryMatch(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)) As Boolean
            Return _callbacks.HasGroundedSuccessfulQueryMatch IsNot Nothing AndAlso _callbacks.HasGroundedSuccessfulQueryMatch(item)
        End Function

    End Class

End Module
End Namespace
