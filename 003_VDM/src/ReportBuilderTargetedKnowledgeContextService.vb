' Builds the saved-knowledge text that goes to one report builder stage. It loads the connection's
' knowledge profile and takes ranked candidates from a selection the callbacks supply. Each lane
' is then filtered and capped: join rules, repair lessons, example reports, successful queries
' (with their join-skeleton and summary offshoots) and memories. The rendered sections are joined
' with blank lines. Most policy and rendering goes through delegates on the callbacks object in
' _callbacks, and each private wrapper falls back to empty text, a new object or a
' rendering-service call when its delegate is missing or returns Nothing. Besides the text, Build
' fills an evidence plan, an omitted-item list and a section map, which feed the trace service,
' the outcome tracker and chat-log events; under Option Compare Text the plain = string
' comparisons are case-insensitive.
Option Compare Text

Friend NotInheritable Class ReportBuilderTargetedKnowledgeContextService
    ''' <summary>
    ''' Set once in the constructor and never Nothing after it, but any single delegate on it may be
    ''' Nothing, which is why every wrapper below tests its own delegate before calling it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderTargetedKnowledgeContextCallbacks

    Friend Sub New(callbacks As ReportBuilderTargetedKnowledgeContextCallbacks)
        ' A Nothing argument becomes a default callbacks object, so the wrappers can always
        ' dereference _callbacks and only need to test the individual delegates.
        _callbacks = If(callbacks, New ReportBuilderTargetedKnowledgeContextCallbacks())
    End Sub

    ''' <summary>
    ''' Returns the knowledge payload for one stage, or an empty string when there is no connection
    ''' name, no stored profile, or any failure inside the Try. stageName drives the policy, the
    ''' example render mode and the SQL Builder suppression check; the default empty name matches
    ''' neither of the stage names tested in this class.
    ''' </summary>
    Friend Function Build(context As ReportBuilderRequestContext,
                          Optional stageName As String = "") As String
        ' context must not be Nothing: this dereference runs before the Try, so a null reference
        ' here propagates to the caller instead of being logged and turned into an empty string.
        If String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return ""
        End If

        Try
            ' A fresh store is created for the connection on every call and the profile is
            ' reloaded; with no profile, nothing at all is sent, not even the coordination block.
            Dim knowledgeStore As New ConnectionKnowledgeStore(context.ConnectionName)
            Dim profile As ConnectionKnowledgeProfile = knowledgeStore.LoadProfile()
            If profile Is Nothing Then
                Return ""
            End If

            ' Never Nothing: a missing delegate or a Nothing result both become a newly
            ' constructed selection.
            Dim knowledgeSelection As KnowledgeRetrievalSelection = EnsureKnowledgeSelection(context)
            Dim policy As KnowledgeContextPolicy = BuildKnowledgeContextPolicy(stageName)
            ' The suppression flag is only ever turned on here, for the SQL Builder Agent stage
            ' name compared ignoring case, and only when the callback reports that the current SQL
            ' revision should not see examples; every other stage keeps whatever the built policy
            ' says.
            If String.Equals(stageName, "SQL Builder Agent", StringComparison.OrdinalIgnoreCase) AndAlso
               ShouldSuppressExamplesForCurrentSqlRevision(context, knowledgeSelection) Then
                policy.SuppressExamplesForCurrentSqlRevision = True
            End If
            ' The optimizer callback may swap the policy; a Nothing result keeps the policy built
            ' above, so later reads of policy.IsRepairStage and the example flags never see
            ' Nothing.
            policy = ApplyPayloadOptimizerKnowledgePolicy(context, stageName, policy, knowledgeSelection)
            ' Plan object that every lane below adds included and excluded items to; its contents
            ' feed the decision log and the trace recorded just before the return.
            Dim knowledgeEvidencePlan = ReportBuilderContextSelectionContractService.BuildForContext(context, stageName, Nothing, Nothing)
            Dim payloadSections As New List(Of String)
            ' Keyed by section name ignoring case; the indexer overwrites, so each key holds one
            ' value. These maps only feed logging and tracking, while the returned text comes from
            ' payloadSections.
            Dim sentSections As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim selectionSources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Accumulates, across all lanes, every candidate that was not sent, each with a reason
            ' code; a non-empty list also triggers the expansion log event.
            Dim omittedKnowledge As New List(Of Object)
            ' Per-lane caps come from the profile, or from the store's defaults when the profile
            ' has no limits of its own.
            Dim limits As KnowledgeContextLimits =
                If(profile.ContextLimits, ConnectionKnowledgeStore.CreateDefaultContextLimits())

            Dim knowledgeCoordination As ReportKnowledgeAgentPayload = context.ReportKnowledgeCoordination
            If knowledgeCoordination IsNot Nothing Then
                ' Missing coordination fields are written as none, primary, an empty reason and an
                ' empty reference list, so the block always carries all four key lines plus the
                ' instruction line.
                Dim coordinationBlock As String = String.Join(vbCrLf, {
                    "MODEL-OWNED REPORT KNOWLEDGE COORDINATION",
                    $"- knowledgeRole={If(knowledgeCoordination.knowledgeRole, "none")}",
                    $"- schemaRole={If(knowledgeCoordination.schemaRole, "primary")}",
                    $"- reason={If(knowledgeCoordination.reason, "")}",
                    $"- selectedKnowledgeReferences={String.Join(", ", If(knowledgeCoordination.selectedKnowledgeReferences, New List(Of String)))}",
                    "- Preserve this model decision when synthesizing the answer or planning SQL. Schema validates or expands selected proven knowledge according to schemaRole; it must not silently replace a primary knowledge match."
                }).Trim()
                payloadSections.Add(coordinationBlock)
                sentSections("report_knowledge_coordination") = coordinationBlock
            End If

            ' The guidance goes in as three separate sections (heading, instruction, text), so
            ' each ends up separated by a blank line in the output; only the guidance text itself
            ' is recorded in sentSections.
            Dim profileGuidance As String = BuildProfileGuidanceContext(profile)
            If Not String.IsNullOrWhiteSpace(profileGuidance) Then
                payloadSections.Add("CURRENT EDIT KNOWLEDGE PIPELINE INSTRUCTIONS")
                payloadSections.Add("Treat this profile guidance as the current authoritative Edit Knowledge contract for this turn.")
                payloadSections.Add(profileGuidance)
                sentSections("profile_guidance") = profileGuidance
            End If
            ' The manifest is rendered from the whole selection, before any lane gating or caps
            ' below are applied.
            Dim knowledgeCandidateBlock As String = ReportBuilderKnowledgeEvidenceContractService.BuildCandidateManifest(knowledgeSelection)
            If Not String.IsNullOrWhiteSpace(knowledgeCandidateBlock) Then
                payloadSections.Add("EXPANDABLE KNOWLEDGE CANDIDATES")
                payloadSections.Add(knowledgeCandidateBlock)
                sentSections("knowledge_candidate_manifest") = knowledgeCandidateBlock
            End If

            Dim joinSelectionSource As String = ""
            ' joinSelectionSource, handed to SelectForLane, is the value later compared with
            ' model_selected_candidate to mark this lane required_evidence or advisory, and it
            ' labels the section's source in the logs.
            Dim selectedJoinRules = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(knowledgeSelection.JoinRules, context.DeclaredEvidenceNeeds, "join_rule", limits.MaxJoinRules, joinSelectionSource)
            ' Join rules survive only when the model declared join_rule evidence or
            ' RequiresJoinKnowledge finds a multi-table need; otherwise the lane is emptied, so no
            ' join rules are sent and every candidate is traced as omitted.
            If Not ReportBuilderKnowledgeEvidenceContractService.HasModelSelection(context.DeclaredEvidenceNeeds, "join_rule") AndAlso Not RequiresJoinKnowledge(context) Then
                selectedJoinRules.Clear()
            End If
            ' The cap runs after gating, so a cleared lane stays empty; when trimming is needed,
            ' the items kept are the first ones in list order.
            selectedJoinRules = ApplyRankedLimit(selectedJoinRules, limits.MaxJoinRules, "join_rule", context, stageName)
            ' Omitted items are the lane's original candidates minus those still selected after
            ' gating and capping, all traced under one reason code.
            ReportBuilderKnowledgeTraceService.AddOmittedKnowledge(omittedKnowledge, "join_rule", knowledgeSelection.JoinRules, selectedJoinRules, "candidate_not_selected_for_payload")
            ' Under Option Compare Text this = ignores case; only a model_selected_candidate
            ' source makes the lane required_evidence, and any other source, including an empty
            ' one, is advisory.
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "join_rule", selectedJoinRules, joinSelectionSource, "join rules", If(joinSelectionSource = "model_selected_candidate", "required_evidence", "advisory"))
            ReportBuilderContextSelectionContractService.AddRankedExcluded(knowledgeEvidencePlan, "join_rule", knowledgeSelection.JoinRules, selectedJoinRules, "candidate_not_selected_for_payload", "join rules")
            Dim joinRuleContext As String = BuildSelectedJoinRuleContext(selectedJoinRules)
            If Not String.IsNullOrWhiteSpace(joinRuleContext) Then
                payloadSections.Add("AUTHORITATIVE JOIN RULES")
                payloadSections.Add(joinRuleContext)
                sentSections("join_rules") = joinRuleContext
                selectionSources("join_rules") = joinSelectionSource
            End If

            Dim repairLessonSelectionSource As String = ""
            Dim selectedRepairLessons = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(knowledgeSelection.RepairLessons, context.DeclaredEvidenceNeeds, "repair_lesson", limits.MaxRepairLessons, repairLessonSelectionSource)
            ' Same gate as join rules: repair lessons are kept only when the model asked for them
            ' or HasRepairKnowledgeNeed sees a repair stage, repair feedback, a prior attempt or a
            ' declared repair need.
            If Not ReportBuilderKnowledgeEvidenceContractService.HasModelSelection(context.DeclaredEvidenceNeeds, "repair_lesson") AndAlso Not HasRepairKnowledgeNeed(context, policy) Then
                selectedRepairLessons.Clear()
            End If
            selectedRepairLessons = ApplyRankedLimit(selectedRepairLessons, limits.MaxRepairLessons, "repair_lesson", context, stageName)
            ReportBuilderKnowledgeTraceService.AddOmittedKnowledge(omittedKnowledge, "repair_lesson", knowledgeSelection.RepairLessons, selectedRepairLessons, "candidate_not_selected_for_payload")
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "repair_lesson", selectedRepairLessons, repairLessonSelectionSource, "repair lessons", If(repairLessonSelectionSource = "model_selected_candidate", "required_evidence", "advisory"))
            ReportBuilderContextSelectionContractService.AddRankedExcluded(knowledgeEvidencePlan, "repair_lesson", knowledgeSelection.RepairLessons, selectedRepairLessons, "candidate_not_selected_for_payload", "repair lessons")
            Dim repairLessonContext As String = BuildSelectedRepairLessonContext(selectedRepairLessons)
            If Not String.IsNullOrWhiteSpace(repairLessonContext) Then
                payloadSections.Add("LEARNED REPAIR LESSONS")
                payloadSections.Add(repairLessonContext)
                sentSections("repair_lessons") = repairLessonContext
                selectionSources("repair_lessons") = repairLessonSelectionSource
            End If

            Dim exampleReportSelectionSource As String = ""
            ' With suppression on, SelectForLane receives an empty list, so no example can be
            ' chosen even if the model declared one; a Nothing lane is also passed as an empty
            ' list.
            Dim selectedExampleReports = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(If(policy.SuppressExamplesForCurrentSqlRevision, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)), If(knowledgeSelection.ExampleReports, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)))), context.DeclaredEvidenceNeeds, "example_report", limits.MaxExampleReports, exampleReportSelectionSource)
            selectedExampleReports = ApplyRankedLimit(selectedExampleReports, limits.MaxExampleReports, "example_report", context, stageName)
            ' Suppressed examples get their own reason code, so the trace shows that the whole
            ' lane was withheld rather than that candidates lost on ranking.
            ReportBuilderKnowledgeTraceService.AddOmittedKnowledge(omittedKnowledge, "example_report", knowledgeSelection.ExampleReports, selectedExampleReports, If(policy.SuppressExamplesForCurrentSqlRevision, "suppressed_for_current_sql_revision", "candidate_not_selected_for_payload"))
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "example_report", selectedExampleReports, exampleReportSelectionSource, "saved examples", If(exampleReportSelectionSource = "model_selected_candidate", "required_evidence", "advisory"))
            ReportBuilderContextSelectionContractService.AddRankedExcluded(knowledgeEvidencePlan, "example_report", knowledgeSelection.ExampleReports, selectedExampleReports, If(policy.SuppressExamplesForCurrentSqlRevision, "suppressed_for_current_sql_revision", "candidate_not_selected_for_payload"), "saved examples")
            ' The example text is rendered here but appended later, after the join evidence
            ' section; layout scope is resolved from the latest and the prior substantive user
            ' messages, each falling back to empty.
            Dim exampleReportContext As String = BuildExplicitExampleContext(
                selectedExampleReports.Select(Function(item) item.Item).ToList(),
                ReportBuilderImportedLayoutContextHelper.ResolveLayoutScope(If(context?.LatestUserMessage, ""), If(context?.PriorSubstantiveUserMessage, "")),
                ResolveExampleRenderMode(stageName, policy))

            Dim successfulQuerySelectionSource As String = ""
            ' Successful queries have no need gate; they are only selected and capped.
            Dim selectedSuccessfulQueries = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(knowledgeSelection.SuccessfulQueries, context.DeclaredEvidenceNeeds, "successful_query", limits.MaxSuccessfulQueries, successfulQuerySelectionSource)
            selectedSuccessfulQueries = ApplyRankedLimit(selectedSuccessfulQueries, limits.MaxSuccessfulQueries, "successful_query", context, stageName)
            ' Join skeleton support is drawn from the ranked successful queries not already
            ' selected (matched by trace id, ignoring case) that carry a non-blank
            ' JoinSkeletonSignature; the result is empty whenever RequiresJoinKnowledge is false.
            Dim joinSkeletonSupport = If(knowledgeSelection.SuccessfulQueries, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)))
            joinSkeletonSupport = joinSkeletonSupport.
                Where(Function(item) Not selectedSuccessfulQueries.Any(Function(selected) String.Equals(ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(selected), ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item), StringComparison.OrdinalIgnoreCase))).
                Where(Function(item) RequiresJoinKnowledge(context) AndAlso Not String.IsNullOrWhiteSpace(If(item?.Item?.JoinSkeletonSignature, ""))).
                ToList()
            ' Capped by MaxJoinEvidence, a separate limit from MaxSuccessfulQueries, so skeleton
            ' evidence does not reduce the full-query budget.
            joinSkeletonSupport = ApplyRankedLimit(joinSkeletonSupport, limits.MaxJoinEvidence, "join_skeleton", context, stageName)
            ' Trace ids of queries already shown in full or as join evidence; blank ids are left
            ' out, so a candidate with a blank id is never removed from the summary pool by this
            ' set.
            Dim fullExampleConcepts = selectedSuccessfulQueries.
                Concat(joinSkeletonSupport).
                Select(Function(item) ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item)).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim summaryCandidates = If(knowledgeSelection.SuccessfulQueries, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)))
            ' Summaries take the remaining candidates and keep one per SQL shape: grouping by
            ' shape signature, ignoring case, keeps the earliest item of each group in list order.
            ' Example: candidates A, B, C where A is selected in full and B and C share a
            ' signature; only B becomes a summary, and C is traced as omitted.
            Dim summarySignatures = summaryCandidates.
                Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing).
                Where(Function(item) Not fullExampleConcepts.Contains(ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item))).
                GroupBy(Function(item) BuildSuccessfulQueryShapeSignature(item.Item), StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                ToList()
            Dim selectedSuccessfulQuerySummaries =
                summarySignatures.ToList()
            ' The summary cap applies after de-duplication, so the limit counts distinct shapes
            ' rather than raw candidates.
            selectedSuccessfulQuerySummaries = ApplyRankedLimit(selectedSuccessfulQuerySummaries, limits.MaxSuccessfulQuerySummaries, "successful_query_summary", context, stageName)
            ' Everything from this lane that reached the payload in any form; only candidates
            ' outside all three groups, such as C in the example above, are traced as omitted or
            ' excluded.
            Dim allSuccessfulQueryCandidates =
                selectedSuccessfulQueries.Concat(joinSkeletonSupport).Concat(selectedSuccessfulQuerySummaries).ToList()
            ReportBuilderKnowledgeTraceService.AddOmittedKnowledge(omittedKnowledge, "successful_query", knowledgeSelection.SuccessfulQueries, allSuccessfulQueryCandidates, "candidate_not_selected_for_payload_or_duplicate_sql_shape")
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "successful_query", selectedSuccessfulQueries, successfulQuerySelectionSource, "successful queries", If(successfulQuerySelectionSource = "model_selected_candidate", "required_evidence", "advisory"))
            ' Join skeletons and summaries get fixed source labels and dispositions (relevant,
            ' optional) instead of the lane's selection source, so they never count as required
            ' evidence.
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "join_skeleton", joinSkeletonSupport, "current_sql_or_join_need_match", "join skeletons", "relevant")
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "successful_query_summary", selectedSuccessfulQuerySummaries, "duplicate_sql_shape_deduped_to_summary", "successful query summaries", "optional")
            ReportBuilderContextSelectionContractService.AddRankedExcluded(knowledgeEvidencePlan, "successful_query", knowledgeSelection.SuccessfulQueries, allSuccessfulQueryCandidates, "candidate_not_selected_for_payload_or_duplicate_sql_shape", "successful queries")
            ' Sections are appended in a fixed order: full queries, summaries, join evidence, then
            ' examples and memories.
            Dim successfulQueryContext As String = BuildSelectedSuccessfulQueryContext(selectedSuccessfulQueries)
            If Not String.IsNullOrWhiteSpace(successfulQueryContext) Then
                payloadSections.Add("SUCCESSFUL QUERY PATTERNS")
                payloadSections.Add(successfulQueryContext)
                sentSections("successful_queries") = successfulQueryContext
                selectionSources("successful_queries") = successfulQuerySelectionSource
            End If
            Dim successfulQuerySummaryContext As String = BuildSelectedSuccessfulQuerySummaryContext(selectedSuccessfulQuerySummaries)
            If Not String.IsNullOrWhiteSpace(successfulQuerySummaryContext) Then
                payloadSections.Add("RELATED SUCCESSFUL QUERY SUMMARIES")
                payloadSections.Add(successfulQuerySummaryContext)
                sentSections("successful_query_summaries") = successfulQuerySummaryContext
                ' Summary and skeleton sections record fixed source labels, because they are
                ' derived from the lane rather than chosen by SelectForLane.
                selectionSources("successful_query_summaries") = "summary_advisory"
            End If
            Dim joinSkeletonContext As String = BuildSelectedJoinSkeletonSupportContext(joinSkeletonSupport)
            If Not String.IsNullOrWhiteSpace(joinSkeletonContext) Then
                payloadSections.Add("VALIDATED JOIN EVIDENCE")
                payloadSections.Add(joinSkeletonContext)
                sentSections("join_skeleton_support") = joinSkeletonContext
                selectionSources("join_skeleton_support") = "structural_support"
            End If

            If Not String.IsNullOrWhiteSpace(exampleReportContext) Then
                ' The heading marks examples as required evidence only when the model selected
                ' them, compared ignoring case; otherwise they are presented as saved examples.
                payloadSections.Add(If(String.Equals(exampleReportSelectionSource, "model_selected_candidate", StringComparison.OrdinalIgnoreCase), "MODEL-SELECTED REQUIRED EXAMPLE REPORT EVIDENCE", "SAVED KNOWLEDGE EXAMPLES"))
                payloadSections.Add(exampleReportContext)
                sentSections("example_reports") = exampleReportContext
                selectionSources("example_reports") = exampleReportSelectionSource
            End If

            Dim memorySelectionSource As String = ""
            ' Memories, like successful queries, have no need gate: only selection and the
            ' MaxMemories cap decide what is sent.
            Dim selectedMemories = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(knowledgeSelection.Memories, context.DeclaredEvidenceNeeds, "memory", limits.MaxMemories, memorySelectionSource)
            selectedMemories = ApplyRankedLimit(selectedMemories, limits.MaxMemories, "memory", context, stageName)
            ReportBuilderKnowledgeTraceService.AddOmittedKnowledge(omittedKnowledge, "memory", knowledgeSelection.Memories, selectedMemories, "candidate_not_selected_for_payload")
            ReportBuilderContextSelectionContractService.AddRankedIncluded(knowledgeEvidencePlan, "memory", selectedMemories, memorySelectionSource, "memories", If(memorySelectionSource = "model_selected_candidate", "required_evidence", "advisory"))
            ReportBuilderContextSelectionContractService.AddRankedExcluded(knowledgeEvidencePlan, "memory", knowledgeSelection.Memories, selectedMemories, "candidate_not_selected_for_payload", "memories")
            Dim memoryContext As String = BuildSelectedMemoryContext(selectedMemories)
            If Not String.IsNullOrWhiteSpace(memoryContext) Then
                payloadSections.Add("SAVED MEMORY CONTEXT")
                payloadSections.Add(memoryContext)
                sentSections("memories") = memoryContext
                selectionSources("memories") = memorySelectionSource
            End If

            ' Resolves to the instance overload, which adds the effective-request callback before
            ' delegating to the Shared overload.
            LogKnowledgeContextSent(
                context,
                stageName,
                sentSections,
                selectedJoinRules,
                selectedRepairLessons,
                selectedSuccessfulQueries,
                joinSkeletonSupport,
                selectedSuccessfulQuerySummaries,
                selectedExampleReports,
                selectedMemories,
                omittedKnowledge,
                selectionSources)
            ' Emitted only when some candidate was dropped; needsRetrievalSubstepCount falls back
            ' to 0 when the plan, its coverage or the list is missing.
            If omittedKnowledge.Count > 0 Then
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.retrieval_expansion_available",
                    New With {
                        .stage = If(stageName, "").Trim(),
                        .omittedCount = omittedKnowledge.Count,
                        .needsRetrievalSubstepCount = If(knowledgeEvidencePlan?.Coverage?.NeedsRetrievalSubstep?.Count, 0)
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            End If
            ' Summarises the plan: items whose reason code is model_selected_candidate are listed,
            ' advisory items are counted, and the declared expansion requests are listed with
            ' their lane and query.
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.knowledge_evidence_decision",
                New With {
                    .stage = If(stageName, "").Trim(),
                    .decision = "model_evidence_contract_with_ranked_advisory_fallback",
                    .modelSelectedEvidence = (From item In knowledgeEvidencePlan.IncludedItems Where String.Equals(item.ReasonCode, "model_selected_candidate", StringComparison.OrdinalIgnoreCase) Select item.SourceLane, item.ItemId, item.ItemName).ToList(),
                    .advisoryCount = (Aggregate item In knowledgeEvidencePlan.IncludedItems Where String.Equals(item.Disposition, "advisory", StringComparison.OrdinalIgnoreCase) Into Count()),
                    .expansionApplied = context.KnowledgeRetrievalExpansionApplied,
                    .expansionRequests = (From item In ReportBuilderKnowledgeEvidenceContractService.GetExpansionRequests(context.DeclaredEvidenceNeeds) Select item.Lane, item.Query).ToList()
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
            ' Recorded after every lane has added its included and excluded items, so the trace
            ' holds the complete plan.
            ReportBuilderContextSelectionContractService.RecordTrace(context, knowledgeEvidencePlan)

            ' Sections are separated by one blank line and the whole text is trimmed; with no
            ' sections the result is an empty string.
            Return String.Join(vbCrLf & vbCrLf, payloadSections).Trim()
        Catch ex As Exception
            ' The failure is logged and swallowed, so the stage proceeds with no knowledge for
            ' this turn instead of failing.
            LogKnowledgeContextBuildFailed(context, stageName, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when the declared needs name a non-blank join or more than one distinct table,
    ''' otherwise when the current SQL references more than one distinct table. Example: Tables =
    ''' {"Orders", "orders", ""} counts as one table, so the decision falls through to the SQL
    ''' check.
    ''' </summary>
    Private Shared Function RequiresJoinKnowledge(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False
        Dim declaredNeeds = context.DeclaredEvidenceNeeds
        If declaredNeeds IsNot Nothing Then
            If declaredNeeds.Joins IsNot Nothing AndAlso declaredNeeds.Joins.Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then
                Return True
            End If
            If declaredNeeds.Tables IsNot Nothing AndAlso declaredNeeds.Tables.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1 Then
                Return True
            End If
        End If

        ' SQL is chosen in order: the opened report's SQL, then the last applied SQL, then the
        ' last generated SQL; the first non-blank one wins.
        Dim sql As String = If(context.CurrentOpenedReportSql, "").Trim()
        If String.IsNullOrWhiteSpace(sql) AndAlso context.WorkingContext?.CurrentSqlState IsNot Nothing Then
            sql = If(context.WorkingContext.CurrentSqlState.LastAppliedSql, "").Trim()
            If String.IsNullOrWhiteSpace(sql) Then
                sql = If(context.WorkingContext.CurrentSqlState.LastGeneratedSql, "").Trim()
            End If
        End If

        ' Extracted table names are compared ignoring case after blanks are dropped; zero or one
        ' distinct table gives False.
        Dim sourceTables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(sql)
        Return sourceTables.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1
    End Function

    ''' <summary>
    ''' Checks in order: a repair-stage policy, then repair feedback or any earlier repair attempt,
    ''' then any non-blank declared repair need. A Nothing context still returns True when the
    ''' policy marks a repair stage.
    ''' </summary>
    Private Shared Function HasRepairKnowledgeNeed(context As ReportBuilderRequestContext, policy As KnowledgeContextPolicy) As Boolean
        If policy IsNot Nothing AndAlso policy.IsRepairStage Then Return True
        If context Is Nothing Then Return False
        If context.IsRepairFeedback OrElse context.RepairAttemptCount > 0 Then Return True

        If context.DeclaredEvidenceNeeds?.RepairNeeds IsNot Nothing Then
            Return context.DeclaredEvidenceNeeds.RepairNeeds.
                Any(Function(value) Not String.IsNullOrWhiteSpace(value))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Errors raised while logging are swallowed, so the Catch in Build always reaches its
    ''' empty-string return.
    ''' </summary>
    Private Shared Sub LogKnowledgeContextBuildFailed(context As ReportBuilderRequestContext, stageName As String, ex As Exception)
        If context Is Nothing OrElse ex Is Nothing Then Return
        Try
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.knowledge_context_build_failed",
                New With {
                    .stage = If(stageName, "").Trim(),
                    .exceptionType = ex.GetType().FullName,
                    .message = ex.Message
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing list becomes an empty list, and a negative limit is treated as zero. When the
    ''' count fits, the same list instance is returned and nothing is logged. Example: 7 items with
    ''' limit 5 logs selectedCount 7, limit 5, droppedCount 2 and returns the first five items.
    ''' </summary>
    Private Shared Function ApplyRankedLimit(Of T)(items As List(Of KnowledgeRetrievalRankedItem(Of T)),
                                                   maxItems As Integer,
                                                   candidateKind As String,
                                                   context As ReportBuilderRequestContext,
                                                   stageName As String) As List(Of KnowledgeRetrievalRankedItem(Of T))
        Dim safeItems = If(items, New List(Of KnowledgeRetrievalRankedItem(Of T)))
        Dim limit = Math.Max(0, maxItems)
        If safeItems.Count <= limit Then Return safeItems
        LogProfileLimitApplied(context, stageName, candidateKind, safeItems.Count, limit)
        Return safeItems.Take(limit).ToList()
    End Function

    Private Shared Sub LogProfileLimitApplied(context As ReportBuilderRequestContext,
                                              stageName As String,
                                              candidateKind As String,
                                              selectedCount As Integer,
                                              limit As Integer)
        ' Without a chat id the limit is still applied in ApplyRankedLimit; only this log event is
        ' skipped.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return
        Try
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.knowledge_context_profile_limit_applied",
                New With {
                    .stage = If(stageName, "").Trim(),
                    .candidateKind = If(candidateKind, "").Trim(),
                    .selectedCount = selectedCount,
                    .limit = limit,
                    .droppedCount = Math.Max(0, selectedCount - limit)
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When no section was sent, this returns early: neither the outcome tracker nor any log event
    ''' runs. Otherwise the outcome is captured first, then the sent event and, if any apply, the
    ''' repair-reuse event are logged.
    ''' </summary>
    Private Shared Sub LogKnowledgeContextSent(context As ReportBuilderRequestContext,
                                               stageName As String,
                                               sentSections As IDictionary(Of String, String),
                                               selectedJoinRules As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)),
                                               selectedRepairLessons As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)),
                                               selectedSuccessfulQueries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                               selectedJoinSkeletonSupport As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                               selectedSuccessfulQuerySummaries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                               selectedExampleReports As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
                                               selectedMemories As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)),
                                               omittedKnowledge As IEnumerable(Of Object),
                                               selectionSources As IDictionary(Of String, String),
                                               buildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String))
        If context Is Nothing Then Return

        Dim safeSections = If(sentSections, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        ' length measures the raw section value while content holds the trimmed text, so the two
        ' can differ by surrounding whitespace.
        Dim sectionMetrics = safeSections.
            Select(Function(section) New With {section.Key, .length = If(section.Value, "").Length, .content = If(section.Value, "").Trim()}).
            ToList()

        If sectionMetrics.Count = 0 Then Return

        ' With no callback the effective request is empty, and it is still passed to the tracker
        ' and written to the log.
        Dim effectiveRequest = If(buildEffectiveTaskRequest Is Nothing, "", buildEffectiveTaskRequest(context))
        ReportBuilderKnowledgeOutcomeTracker.CaptureContext(
            context,
            stageName,
            effectiveRequest,
            selectedJoinRules,
            selectedRepairLessons,
            selectedSuccessfulQueries,
            selectedJoinSkeletonSupport,
            selectedSuccessfulQuerySummaries,
            selectedExampleReports,
            selectedMemories,
            omittedKnowledge,
            selectionSources)

        ' selectionMode is a fixed label; the actual per-section sources travel separately in
        ' selectionSources to the tracker.
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.knowledge_context_sent",
            New With {
                .stage = If(stageName, "").Trim(),
                .effectiveRequest = effectiveRequest,
                .selectionMode = "model_selected_only",
                .sections = sectionMetrics,
                .selected = New With {
                    .joinRules = (If(selectedJoinRules, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeJoinRuleTrace(item)).ToList(),
                    .repairLessons = (If(selectedRepairLessons, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeRepairLessonTrace(item)).ToList(),
                    .successfulQueries = (If(selectedSuccessfulQueries, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeSuccessfulQueryTrace(item)).ToList(),
                    .joinSkeletonSupport = (If(selectedJoinSkeletonSupport, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeJoinSkeletonSupportTrace(item)).ToList(),
                    .successfulQuerySummaries = (If(selectedSuccessfulQuerySummaries, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeSuccessfulQueryTrace(item)).ToList(),
                    .exampleReports = (If(selectedExampleReports, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeExampleReportTrace(item)).ToList(),
                    .memories = (If(selectedMemories, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)))).Select(Function(item) ReportBuilderKnowledgeTraceService.DescribeMemoryTrace(item)).ToList()
                },
                .omitted = (If(omittedKnowledge, Enumerable.Empty(Of Object))).ToList()
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())

        ' Only selected lessons that are present and have no DisabledAtUtc value count as reused;
        ' when none remain, no reuse event is written.
        Dim selectedRepairMetrics = (If(selectedRepairLessons, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)))).
            Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso Not item.Item.DisabledAtUtc.HasValue).
            ToList()
        If selectedRepairMetrics.Count > 0 Then
            BridgitChatLogger.LogEvent(
                context.ChatId,
                "reportbuilder.repair_lesson_reused",
                New With {
                    .stage = If(stageName, "").Trim(),
                    .lessons = selectedRepairMetrics.
                        Select(Function(item) New With {item.Item.Id, item.Item.LessonKind, item.Item.AffectedTable, item.Item.AffectedColumn, item.Item.EvidenceCount, item.Item.ConfidenceScore, item.Score}).
                        ToList()
                },
                context.ConnectionName,
                BridgitChatType.ReportBuilder.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Supplies _callbacks.BuildEffectiveTaskRequest, which may be Nothing; the Shared overload
    ''' then uses an empty effective request.
    ''' </summary>
    Private Sub LogKnowledgeContextSent(context As ReportBuilderRequestContext,
                                        stageName As String,
                                        sentSections As IDictionary(Of String, String),
                                        selectedJoinRules As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)),
                                        selectedRepairLessons As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)),
                                        selectedSuccessfulQueries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                        selectedJoinSkeletonSupport As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                        selectedSuccessfulQuerySummaries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
                                        selectedExampleReports As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
                                        selectedMemories As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)),
                                        omittedKnowledge As IEnumerable(Of Object),
                                        selectionSources As IDictionary(Of String, String))
        LogKnowledgeContextSent(
            context,
            stageName,
            sentSections,
            selectedJoinRules,
            selectedRepairLessons,
            selectedSuccessfulQueries,
            selectedJoinSkeletonSupport,
            selectedSuccessfulQuerySummaries,
            selectedExampleReports,
            selectedMemories,
            omittedKnowledge,
            selectionSources,
            _callbacks.BuildEffectiveTaskRequest)
    End Sub

    ''' <summary>
    ''' Never returns Nothing: the optimizer's result is used, else the incoming policy, else a new
    ''' default policy.
    ''' </summary>
    Private Function ApplyPayloadOptimizerKnowledgePolicy(context As ReportBuilderRequestContext,
                                                          stageName As String,
                                                          policy As KnowledgeContextPolicy,
                                                          knowledgeSelection As KnowledgeRetrievalSelection) As KnowledgeContextPolicy
        If _callbacks.ApplyPayloadOptimizerKnowledgePolicy Is Nothing Then
            Return If(policy, New KnowledgeContextPolicy())
        End If

        Return If(If(_callbacks.ApplyPayloadOptimizerKnowledgePolicy(context, stageName, policy, knowledgeSelection), policy),
                  New KnowledgeContextPolicy())
    End Function

    ''' <summary>
    ''' Without a delegate, or when it returns Nothing, the example text is empty and Build leaves
    ''' out the example section.
    ''' </summary>
    Private Function BuildExplicitExampleContext(examples As IEnumerable(Of KnowledgeExampleReport),
                                                 layoutScope As ReportBuilderImportedLayoutScope,
                                                 renderMode As ReportBuilderExampleRenderMode) As String
        If _callbacks.BuildExplicitExampleContext Is Nothing Then Return ""
        Return If(_callbacks.BuildExplicitExampleContext(examples, layoutScope, renderMode), "")
    End Function

    ''' <summary>
    ''' Never Nothing: a missing delegate or a Nothing result both give a default policy, so Build
    ''' can set its flags directly.
    ''' </summary>
    Private Function BuildKnowledgeContextPolicy(stageName As String) As KnowledgeContextPolicy
        If _callbacks.BuildKnowledgeContextPolicy Is Nothing Then
            Return New KnowledgeContextPolicy()
        End If

        Return If(_callbacks.BuildKnowledgeContextPolicy(stageName), New KnowledgeContextPolicy())
    End Function

    ''' <summary>
    ''' Unlike the other render wrappers, a missing delegate falls back to the rendering service
    ''' instead of empty text; a delegate that returns Nothing still yields empty text.
    ''' </summary>
    Private Function BuildProfileGuidanceContext(profile As ConnectionKnowledgeProfile) As String
        If _callbacks.BuildProfileGuidanceContext Is Nothing Then
            Return ReportBuilderKnowledgeContextRenderingService.BuildProfileGuidanceContext(profile)
        End If

        Return If(_callbacks.BuildProfileGuidanceContext(profile), "")
    End Function

    ''' <summary>
    ''' A missing delegate or a Nothing result gives empty text, which makes Build skip the join
    ''' rule section and its sentSections entry.
    ''' </summary>
    Private Function BuildSelectedJoinRuleContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))) As String
        If _callbacks.BuildSelectedJoinRuleContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedJoinRuleContext(items), "")
    End Function

    ''' <summary>
    ''' Empty text here drops the memory section, though the selected memories are still passed to
    ''' logging and the outcome tracker.
    ''' </summary>
    Private Function BuildSelectedMemoryContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))) As String
        If _callbacks.BuildSelectedMemoryContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedMemoryContext(items), "")
    End Function

    ''' <summary>
    ''' Empty text drops the repair lesson section; the selected lessons still reach the reuse log
    ''' event.
    ''' </summary>
    Private Function BuildSelectedRepairLessonContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))) As String
        If _callbacks.BuildSelectedRepairLessonContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedRepairLessonContext(items), "")
    End Function

    ''' <summary>
    ''' Precedence: the compact-examples flag wins over everything, then a repair stage and the
    ''' planner or SQL Builder stages get full reuse, and any other stage gets compact guidance.
    ''' Example: SQL Builder Agent with the compact flag set renders GuidanceCompact.
    ''' </summary>
    Private Shared Function ResolveExampleRenderMode(stageName As String, policy As KnowledgeContextPolicy) As ReportBuilderExampleRenderMode
        If policy IsNot Nothing AndAlso policy.CompactExamplesForCurrentSqlRevision Then
            Return ReportBuilderExampleRenderMode.GuidanceCompact
        End If

        If policy IsNot Nothing AndAlso policy.IsRepairStage Then
            Return ReportBuilderExampleRenderMode.DirectReuseFull
        End If

        If String.Equals(stageName, "Query Planner Agent", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(stageName, "SQL Builder Agent", StringComparison.OrdinalIgnoreCase) Then
            Return ReportBuilderExampleRenderMode.DirectReuseFull
        End If

        Return ReportBuilderExampleRenderMode.GuidanceCompact
    End Function

    ''' <summary>
    ''' Empty text drops the full successful-query section while its selected items stay in the plan
    ''' and logs.
    ''' </summary>
    Private Function BuildSelectedSuccessfulQueryContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If _callbacks.BuildSelectedSuccessfulQueryContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedSuccessfulQueryContext(items), "")
    End Function

    ''' <summary>
    ''' Empty text drops the summary section; the de-duplicated summaries are still recorded as
    ''' included in the plan.
    ''' </summary>
    Private Function BuildSelectedSuccessfulQuerySummaryContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If _callbacks.BuildSelectedSuccessfulQuerySummaryContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedSuccessfulQuerySummaryContext(items), "")
    End Function

    ''' <summary>
    ''' Empty text drops the join evidence section even when skeleton candidates were chosen.
    ''' </summary>
    Private Function BuildSelectedJoinSkeletonSupportContext(items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If _callbacks.BuildSelectedJoinSkeletonSupportContext Is Nothing Then
            Return ""
        End If

        Return If(_callbacks.BuildSelectedJoinSkeletonSupportContext(items), "")
    End Function

    ''' <summary>
    ''' A callback that returns Nothing maps to empty text, so all such queries share one signature
    ''' and collapse into a single summary group.
    ''' </summary>
    Private Function BuildSuccessfulQueryShapeSignature(query As KnowledgeSuccessfulQuery) As String
        If _callbacks.BuildSuccessfulQueryShapeSignature Is Nothing Then
            Return ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryShapeSignature(query)
        End If

        Return If(_callbacks.BuildSuccessfulQueryShapeSignature(query), "")
    End Function

    ''' <summary>
    ''' The selection is requested with the whole request context; a missing delegate yields a newly
    ''' constructed selection.
    ''' </summary>
    Private Function EnsureKnowledgeSelection(context As ReportBuilderRequestContext) As KnowledgeRetrievalSelection
        If _callbacks.EnsureKnowledgeSelection Is Nothing Then
            Return New KnowledgeRetrievalSelection()
        End If

        Return If(_callbacks.EnsureKnowledgeSelection(context), New KnowledgeRetrievalSelection())
    End Function

    ''' <summary>
    ''' With no delegate every example report counts as relevant.
    ''' </summary>
    Private Function IsExampleReportRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
                                                    context As ReportBuilderRequestContext,
                                                    policy As KnowledgeContextPolicy) As Boolean
        Return _callbacks.IsExampleReportRelevantToStage Is Nothing OrElse
               _callbacks.IsExampleReportRelevantToStage(item, context, policy)
    End Function

    ''' <summary>
    ''' Opposite default to the sibling checks: with no delegate no join skeleton item counts as
    ''' relevant.
    ''' </summary>
    Private Function IsJoinSkeletonSupportRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
                                                          context As ReportBuilderRequestContext,
                                                          policy As KnowledgeContextPolicy) As Boolean
        Return _callbacks.IsJoinSkeletonSupportRelevantToStage IsNot Nothing AndAlso
            _callbacks.IsJoinSkeletonSupportRelevantToStage(item, context, policy)
    End Function

    ''' <summary>
    ''' With no delegate every memory counts as relevant.
    ''' </summary>
    Private Function IsMemoryRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory),
                                             context As ReportBuilderRequestContext,
                                             policy As KnowledgeContextPolicy) As Boolean
        Return _callbacks.IsMemoryRelevantToStage Is Nothing OrElse
               _callbacks.IsMemoryRelevantToStage(item, context, policy)
    End Function

    ''' <summary>
    ''' With no delegate every repair lesson counts as relevant; this check alone also receives the
    ''' stage name.
    ''' </summary>
    Private Function IsRepairLessonRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson),
                                                   context As ReportBuilderRequestContext,
                                                   stageName As String,
                                                   policy As KnowledgeContextPolicy) As Boolean
        Return _callbacks.IsRepairLessonRelevantToStage Is Nothing OrElse
               _callbacks.IsRepairLessonRelevantToStage(item, context, stageName, policy)
    End Function

    ''' <summary>
    ''' With no delegate every successful query counts as relevant.
    ''' </summary>
    Private Function IsSuccessfulQueryRelevantToStage(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
                                                      context As ReportBuilderRequestContext,
                                                      policy As KnowledgeContextPolicy) As Boolean
        Return _callbacks.IsSuccessfulQueryRelevantToStage Is Nothing OrElse
               _callbacks.IsSuccessfulQueryRelevantToStage(item, context, policy)
    End Function

    ''' <summary>
    ''' With no delegate examples are never suppressed, so the SQL Builder suppression in Build
    ''' needs this callback.
    ''' </summary>
    Private Function ShouldSuppressExamplesForCurrentSqlRevision(context As ReportBuilderRequestContext,
                                                                  knowledgeSelection As KnowledgeRetrievalSelection) As Boolean
        Return _callbacks.ShouldSuppressExamplesForCurrentSqlRevision IsNot Nothing AndAlso
               _callbacks.ShouldSuppressExamplesForCurrentSqlRevision(context, knowledgeSelection)
    End Function
End Class
