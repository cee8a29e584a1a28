' Re-baselines a report-building conversation's working context after the intent agent responds,
' and assembles the text and evidence plans that the intent agent consumes. Schema-mapping actions
' from the agent mark matching resolved mappings as replaced or removed. Table scopes that were
' backed only by those superseded mappings are then demoted, and the updated working context is
' written back to the chat registry. The knowledge helpers parse "knowledge:<lane>:<id>"
' references to decide which saved examples and evidence lanes the downstream retrieval plan and
' coordination payload carry. Option Compare Text makes plain "=" string comparisons
' case-insensitive; most checks here also pass explicit OrdinalIgnoreCase comparers.
Option Compare Text

Imports System.Text.Json

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

#Region "Agent 6 - Intent Re-baselining Helpers"

    ''' <summary>
    ''' Applies the agent's replace/remove actions to the working context's resolved mappings.
    ''' Nothing is persisted or logged unless at least one mapping actually changed.
    ''' </summary>
    Private Shared Sub ApplyIntentSchemaMappingActions(context As ReportBuilderRequestContext, payload As IntentAgentPayload)
        If context Is Nothing OrElse payload Is Nothing Then
            Return
        End If

        ' Stores a null-free copy of the actions with every text field defaulted to "", whether or
        ' not any mapping later matches.
        context.IntentSchemaMappingActions = If(payload.schemaMappingActions, New List(Of SchemaMappingActionPayload)()) _
            .Where(Function(item) item IsNot Nothing) _
            .Select(Function(item) New SchemaMappingActionPayload With {
                .action = If(item.action, ""),
                .sourceLabel = If(item.sourceLabel, ""),
                .targetLabel = If(item.targetLabel, ""),
                .targetTableKey = If(item.targetTableKey, ""),
                .targetColumnName = If(item.targetColumnName, ""),
                .reason = If(item.reason, "")
            }) _
            .ToList()

        ' When the payload list is Nothing, the copy is empty and this return is taken, so the
        ' loop below never enumerates a null list.
        If context.IntentSchemaMappingActions.Count = 0 Then
            Return
        End If

        EnsureWorkingContext(context)

        Dim mappings = context.WorkingContext.ResolvedSchemaMappings
        If mappings Is Nothing OrElse mappings.Count = 0 Then
            Return
        End If

        Dim changed As Boolean = False
        ' Walks the original payload list rather than the sanitized copy, so null entries and null
        ' fields are still guarded inside the loop.
        For Each action In payload.schemaMappingActions
            If action Is Nothing Then
                Continue For
            End If

            Dim normalizedAction = (If(action.action, "")).Trim().ToLowerInvariant()
            ' Only "replace" and "remove" are acted on. Any other verb, such as "add", is kept in
            ' the copied list but changes no mapping.
            If Not String.Equals(normalizedAction, "replace", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(normalizedAction, "remove", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' The source label is normalized with the same token helper that
            ' SchemaMappingMatchesActionSource applies to each candidate, so both sides are
            ' compared in the same form.
            Dim normalizedSourceLabel = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken((If(action.sourceLabel, "")).Trim())
            If String.IsNullOrWhiteSpace(normalizedSourceLabel) Then
                Continue For
            End If

            ' One label can match several mappings, for example the same column reached through
            ' two user labels, and each match is superseded.
            Dim matches = mappings _
                .Where(Function(item) SchemaMappingMatchesActionSource(item, normalizedSourceLabel)) _
                .ToList()

            If matches.Count = 0 Then
                Continue For
            End If

            For Each mapping In matches
                ' Mappings are marked rather than deleted. Any status other than blank or "active"
                ' makes IsActiveSchemaMapping return false, which drives the reconciliation below.
                mapping.MappingStatus = If(String.Equals(normalizedAction, "replace", StringComparison.OrdinalIgnoreCase), "replaced", "removed")
                mapping.SupersededByLabel = If(action.targetLabel, "").Trim()
                mapping.SupersededByTableKey = If(action.targetTableKey, "").Trim()
                mapping.SupersededByColumnName = If(action.targetColumnName, "").Trim()
                mapping.SupersededReason = If(action.reason, "").Trim()
                mapping.UpdatedAtUtc = DateTime.UtcNow
                changed = True
            Next
        Next

        ' Table scopes are reconciled before persisting, so the registry never receives mappings
        ' that are superseded while their orphaned scopes are still left active.
        If changed Then
            ReconcileTableScopeStatuses(context.WorkingContext)
            PersistWorkingContext(context)
            LogWorkingContextUpdated(context, "intent_schema_mapping_actions")
        End If
    End Sub

    ''' <summary>
    ''' A blank or missing status counts as active, so mappings created before statuses existed stay
    ''' in effect. A null mapping is also reported as active.
    ''' </summary>
    Private Shared Function IsActiveSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping) As Boolean
        Dim normalizedStatus = If(mapping?.MappingStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(normalizedStatus) OrElse String.Equals(normalizedStatus, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares the normalized source label against the user label, normalized label, column name
    ''' and, when both parts exist, "TableKey.ColumnName". Each candidate is tried in token form and
    ''' composite form, and the first equal form wins.
    ''' </summary>
    Private Shared Function SchemaMappingMatchesActionSource(mapping As ReportBuilderResolvedSchemaMapping, normalizedSourceLabel As String) As Boolean
        If mapping Is Nothing OrElse String.IsNullOrWhiteSpace(normalizedSourceLabel) Then
            Return False
        End If

        Dim candidates As New List(Of String) From {
            mapping.UserLabel,
            mapping.NormalizedLabel,
            mapping.ColumnName
        }

        ' The qualified form lets an action target "orders.total" even when several tables share a
        ' column named "total".
        If Not String.IsNullOrWhiteSpace(mapping.TableKey) AndAlso Not String.IsNullOrWhiteSpace(mapping.ColumnName) Then
            candidates.Add($"{mapping.TableKey}.{mapping.ColumnName}")
        End If

        For Each candidate In candidates
            Dim normalizedCandidate = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(candidate)
            If Not String.IsNullOrWhiteSpace(normalizedCandidate) AndAlso String.Equals(normalizedCandidate, normalizedSourceLabel, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            Dim compositeCandidate = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(candidate)
            If Not String.IsNullOrWhiteSpace(compositeCandidate) AndAlso String.Equals(compositeCandidate, normalizedSourceLabel, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Uses the same rule as IsActiveSchemaMapping: a blank or null status means active.
    ''' </summary>
    Private Shared Function IsActiveTableScope(scope As ReportBuilderResolvedTableScope) As Boolean
        Dim normalizedStatus = If(scope?.ScopeStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(normalizedStatus) OrElse String.Equals(normalizedStatus, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Recomputes scope statuses from four case-insensitive sets of trimmed table keys: tables with
    ''' active mappings, tables with superseded mappings, tables present in active columns of the
    ''' last schema result, and tables in the current SQL.
    ''' </summary>
    Private Shared Sub ReconcileTableScopeStatuses(working As ReportBuilderWorkingContext)
        If working Is Nothing OrElse working.ResolvedTableScope Is Nothing Then
            Return
        End If

        Dim activeMappingTables As HashSet(Of String) =
            New HashSet(Of String)((If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()) _
                .Where(Function(item) item IsNot Nothing AndAlso IsActiveSchemaMapping(item) AndAlso Not String.IsNullOrWhiteSpace(item.TableKey)) _
                .Select(Function(item) item.TableKey.Trim())), StringComparer.OrdinalIgnoreCase)

        Dim supersededMappingTables As HashSet(Of String) =
            New HashSet(Of String)((If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()) _
                .Where(Function(item) item IsNot Nothing AndAlso Not IsActiveSchemaMapping(item) AndAlso Not String.IsNullOrWhiteSpace(item.TableKey)) _
                .Select(Function(item) item.TableKey.Trim())), StringComparer.OrdinalIgnoreCase)

        Dim activeSchemaTables As HashSet(Of String) =
            New HashSet(Of String)((If(working.LastSchemaResultSet?.Columns, New List(Of ReportBuilderSchemaResultColumn)()) _
                .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso IsActiveSchemaResultColumn(working, item)) _
                .Select(Function(item) item.TableKey.Trim())), StringComparer.OrdinalIgnoreCase)

        Dim currentQueryTables As HashSet(Of String) =
            New HashSet(Of String)((If(working.CurrentSqlState?.CurrentQueryTables, New List(Of String)()) _
                .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                .Select(Function(item) item.Trim())), StringComparer.OrdinalIgnoreCase)

        ' Example: if the only mapping on table "orders" was removed, and "orders" appears in no
        ' active mapping, schema column or current query, its scope becomes "replaced". If the
        ' current SQL still uses "orders", the scope keeps its status.
        For Each scope In working.ResolvedTableScope
            If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then
                Continue For
            End If

            Dim normalizedTableKey = scope.TableKey.Trim()
            If supersededMappingTables.Contains(normalizedTableKey) AndAlso
               Not activeMappingTables.Contains(normalizedTableKey) AndAlso
               Not activeSchemaTables.Contains(normalizedTableKey) AndAlso
               Not currentQueryTables.Contains(normalizedTableKey) Then
                scope.ScopeStatus = "replaced"
                ' An existing reason is preserved, so only the first demotion writes this default.
                ' UpdatedAtUtc is refreshed on every reconcile that matches the scope.
                If String.IsNullOrWhiteSpace(scope.SourceReason) Then
                    scope.SourceReason = "table scope only came from superseded schema mapping"
                End If
                scope.UpdatedAtUtc = DateTime.UtcNow
                Continue For
            End If

            ' Demotion is one-way here. Scopes already replaced are never reactivated, and active
            ' scopes with a blank status get the explicit value "active".
            If IsActiveTableScope(scope) Then
                scope.ScopeStatus = If(String.IsNullOrWhiteSpace(scope.ScopeStatus), "active", scope.ScopeStatus)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Null inputs count as active. Otherwise a column is excluded as soon as any non-active
    ''' mapping matches it, even if an active mapping also matches it.
    ''' </summary>
    Private Shared Function IsActiveSchemaResultColumn(working As ReportBuilderWorkingContext, column As ReportBuilderSchemaResultColumn) As Boolean
        If working Is Nothing OrElse column Is Nothing Then
            Return True
        End If

        Return Not (If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)())) _
            .Any(Function(item) item IsNot Nothing AndAlso
                 column.Matches(item) AndAlso
                 Not IsActiveSchemaMapping(item))
    End Function

#End Region

#Region "Agent 2 - Query Summary"

    ''' <summary>
    ''' Writes the working context back only when the registry already holds a chat context for this
    ''' ChatId. A request without a ChatId, or a chat not yet registered, is left unpersisted.
    ''' </summary>
    Private Shared Sub PersistWorkingContext(context As ReportBuilderRequestContext)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return
        End If

        EnsureWorkingContext(context)
        Dim chatContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso chatContext IsNot Nothing Then
            chatContext.WorkingContext = context.WorkingContext
            BuilderChatContextRegistry.Upsert(chatContext)
        End If
    End Sub

    ''' <summary>
    ''' Returns the supplied fallback unchanged. Neither context nor any other input affects the
    ''' result.
    ''' </summary>
    Private Shared Function BuildAppliedQueryExplanation(context As ReportBuilderRequestContext, fallback As String) As String
        Return fallback
    End Function

    ''' <summary>
    ''' Completes with the fallback text. The SQL and the cancellation token are not read.
    ''' </summary>
    Private Async Function BuildQueryResponseExplanationAsync(context As ReportBuilderRequestContext,
                                                              sql As String,
                                                              fallback As String,
                                                              cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of String)
        Return fallback
    End Function

    Friend Shared Function BuildQuerySummaryBootstrap() As String
        Return ReportBuilderPromptCatalog.QuerySummaryAgent()
    End Function

    Friend Shared Function BuildSuccessfulQuerySummaryBootstrap() As String
        Return ReportBuilderPromptCatalog.SuccessfulQuerySummaryAgent()
    End Function

    ''' <summary>
    ''' Delegates directly to AgentInputs, with no extra sections appended, unlike BuildIntentInput
    ''' below.
    ''' </summary>
    Private Shared Function BuildQuerySummaryInput(context As ReportBuilderRequestContext, sql As String) As String
        Return AgentInputs.BuildQuerySummaryInput(context, sql)
    End Function

#End Region

#Region "Agent 3 - Intent"

    Friend Shared Function BuildIntentBootstrap() As String
        Return ReportBuilderPromptCatalog.IntentAgent()
    End Function

    Friend Shared Function BuildPendingUnboundedIntentRepairBootstrap() As String
        Return ReportBuilderPromptCatalog.PendingUnboundedIntentRepairAgent()
    End Function

    ''' <summary>
    ''' Builds the intent agent's prompt input by appending optional sections separated by blank
    ''' lines, trimming after each join. The order is: base input, retrieval-plan context, requested
    ''' opened-report evidence, the evidence manifest (simplified workflow only), then the knowledge
    ''' candidate manifest with routing rules.
    ''' </summary>
    Private Shared Function BuildIntentInput(context As ReportBuilderRequestContext) As String
        Dim baseInput = AgentInputs.BuildIntentInput(context)
        Dim knowledgeRetrievalPlanContext = BuildReportKnowledgeRetrievalPlanContext(context?.ReportKnowledgeRetrievalPlan)
        If Not String.IsNullOrWhiteSpace(knowledgeRetrievalPlanContext) Then
            baseInput = String.Join(vbCrLf & vbCrLf,
                baseInput,
                knowledgeRetrievalPlanContext).Trim()
        End If

        ' Evidence the model already requested is placed ahead of the candidate manifest and is
        ' labelled as overriding older saved knowledge.
        If Not String.IsNullOrWhiteSpace(context?.SelectedOpenedReportEvidence) Then
            baseInput = String.Join(vbCrLf & vbCrLf,
                baseInput,
                "MODEL-REQUESTED OPENED REPORT EVIDENCE",
                context.SelectedOpenedReportEvidence,
                "Use this exact current-report evidence as more authoritative than older saved knowledge when they conflict.").Trim()
        End If

        ' The opened-report manifest lists what can be requested. It is added only under the
        ' simplified workflow, where the intent agent itself returns openedReportEvidenceRequests.
        If IsSimplifiedWorkflowEnabled() Then
            If Not String.IsNullOrWhiteSpace(context?.OpenedReportEvidenceCatalog) Then
                baseInput = String.Join(vbCrLf & vbCrLf,
                    baseInput,
                    ReportBuilderOpenedReportEvidenceService.BuildManifest(context.OpenedReportEvidenceCatalog),
                    "Return exact openedReportEvidenceRequests for downstream work; do not infer unavailable report details from the manifest.").Trim()
            End If
        End If

        ' EnsureKnowledgeSelection may create the selection on the context as a side effect. When
        ' the resulting manifest is blank, the routing instructions are omitted as well.
        Dim knowledgeSelection = EnsureKnowledgeSelection(context)
        Dim knowledgeCandidateManifest = ReportBuilderKnowledgeEvidenceContractService.BuildCandidateManifest(knowledgeSelection)
        If String.IsNullOrWhiteSpace(knowledgeCandidateManifest) Then
            Return baseInput
        End If

        Return String.Join(vbCrLf & vbCrLf,
            baseInput,
            knowledgeCandidateManifest,
            "Knowledge evidence routing:",
            "- Select exact candidate references only when their summaries and provenance support the latest request.",
            "- Put example_report or successful_query references in evidenceSelectedExamples, join_rule references in evidenceJoins, repair_lesson references in evidenceRepairNeeds, and memory references in evidenceCurrentSqlDependencies.",
            "- If the manifest is insufficient, request one broader pass with expand:<lane>:<plain-language search need> in the matching evidence array. Do not conclude that knowledge is absent from an initial candidate list.").Trim()
    End Function

    ''' <summary>
    ''' Returns false when no dependency scope or feature flags are present, so the simplified path
    ''' must be switched on explicitly.
    ''' </summary>
    Private Shared Function IsSimplifiedWorkflowEnabled() As Boolean
        Dim dependencies = ReportBuilderPipelineDependencyScope.Current
        Return dependencies IsNot Nothing AndAlso
               dependencies.FeatureFlags IsNot Nothing AndAlso
               dependencies.FeatureFlags.EnableSimplifiedWorkflow
    End Function

    ''' <summary>
    ''' Returns a fixed plan with schema role "primary". The context argument is not consulted.
    ''' </summary>
    Private Shared Function BuildSimplifiedTaskDecisionRetrievalPlan(
        context As ReportBuilderRequestContext) As ReportKnowledgeRetrievalPlanPayload

        Return New ReportKnowledgeRetrievalPlanPayload With {
            .schemaRole = "primary",
            .reason = "The Intent Agent receives current SQL, compact report context, the ranked knowledge candidate manifest, and the opened-report evidence catalog, then declares exact downstream evidence needs in its structured result."
        }
    End Function

    ''' <summary>
    ''' Merges opened-report evidence requests from the intent decision with those already on the
    ''' retrieval plan, decision requests first. It then selects the matching evidence text for
    ''' later prompts. It does nothing when there is no catalog to select from.
    ''' </summary>
    Friend Shared Sub ApplyTaskDecisionOpenedReportEvidence(
        context As ReportBuilderRequestContext,
        decision As IntentAgentPayload)

        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.OpenedReportEvidenceCatalog) Then
            Return
        End If

        Dim requests = ReportBuilderOpenedReportEvidenceService.NormalizeRequests(
            (If(decision?.openedReportEvidenceRequests, New List(Of OpenedReportEvidenceRequestPayload)())).Concat(
                If(context.ReportKnowledgeRetrievalPlan?.openedReportEvidenceRequests, New List(Of OpenedReportEvidenceRequestPayload)())))

        ' Creates a plan if none exists yet, so the normalized requests always have somewhere to
        ' be stored for tracing.
        If context.ReportKnowledgeRetrievalPlan Is Nothing Then
            context.ReportKnowledgeRetrievalPlan = New ReportKnowledgeRetrievalPlanPayload()
        End If

        context.ReportKnowledgeRetrievalPlan.openedReportEvidenceRequests = requests
        context.SelectedOpenedReportEvidence = ReportBuilderOpenedReportEvidenceService.SelectEvidence(
            context.OpenedReportEvidenceCatalog,
            requests)

        ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(
            context.Trace,
            context.ReportKnowledgeRetrievalPlan,
            "task_decision",
            "The Intent Agent selected exact current-report evidence for downstream work without a separate retrieval-planning handoff.")
    End Sub

    ''' <summary>
    ''' Derives the knowledge coordination payload and the retrieval plan directly from the intent
    ''' decision, replacing the plan's search list with one search per distinct lane of the selected
    ''' references.
    ''' </summary>
    Private Shared Sub ApplyTaskDecisionKnowledgeCoordination(
        context As ReportBuilderRequestContext,
        intentPayload As IntentAgentPayload,
        resolvedIntent As String)

        If context Is Nothing Then
            Return
        End If

        Dim knowledgeSelection = EnsureKnowledgeSelection(context)
        Dim selectedReferences As New List(Of String)()
        Dim intentPrimaryReference = If(intentPayload?.savedExamplePrimaryReference, "").Trim()
        ' Exact-retrieval mode, meaning action "retrieve_saved_example", mode "retrieve" and a
        ' valid primary reference, narrows the selection to that single example and ignores the
        ' other selected examples.
        If String.Equals(If(intentPayload?.queryAction, "").Trim(), "retrieve_saved_example", System.StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(If(intentPayload?.savedExampleMode, "").Trim(), "retrieve", System.StringComparison.OrdinalIgnoreCase) AndAlso
           IsSavedExampleKnowledgeReference(intentPrimaryReference) Then
            selectedReferences.Add(intentPrimaryReference)
        Else
            selectedReferences.AddRange(If(intentPayload?.evidenceSelectedExamples, New List(Of String)()))
            ' Inserting the primary reference at index 0 puts it first. Distinct keeps the first
            ' occurrence, so a duplicate later in the list does not move it.
            If IsSavedExampleKnowledgeReference(intentPrimaryReference) Then
                selectedReferences.Insert(0, intentPrimaryReference)
            End If
        End If
        Dim selectedKnowledgeReferences = ReportBuilderKnowledgeEvidenceContractService.FilterReportKnowledgeReferences(
            knowledgeSelection,
            selectedReferences.Distinct(System.StringComparer.OrdinalIgnoreCase))
        ' Example: with one surviving reference and sourceReferences containing "live_schema", the
        ' role is "validate", meaning knowledge leads and the live schema checks it. With no
        ' surviving references, the role is always "primary".
        Dim schemaRole = If(selectedKnowledgeReferences.Count > 0 AndAlso
                            If(intentPayload?.sourceReferences, New List(Of String)()).Contains("live_schema", System.StringComparer.OrdinalIgnoreCase),
                            "validate",
                            "primary")
        Dim coordination As New ReportKnowledgeAgentPayload With {
            .knowledgeRole = If(selectedKnowledgeReferences.Count > 0, "primary", "none"),
            .selectedKnowledgeReferences = selectedKnowledgeReferences,
            .schemaRole = schemaRole,
            .reason = $"Task Decision selected evidence for the resolved {If(resolvedIntent, "")} workflow without a second semantic handoff."
        }

        Dim retrievalPlan = If(context.ReportKnowledgeRetrievalPlan, New ReportKnowledgeRetrievalPlanPayload())
        retrievalPlan.schemaRole = schemaRole
        ' Prior searches are discarded. Two references such as "knowledge:join_rule:7" and
        ' "knowledge:join_rule:9" produce a single join_rule search, because the lane names are
        ' made distinct.
        retrievalPlan.searches.Clear()
        For Each lane In selectedKnowledgeReferences _
            .Select(AddressOf ResolveKnowledgeLaneFromReference) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Distinct(System.StringComparer.OrdinalIgnoreCase)

            retrievalPlan.searches.Add(New ReportKnowledgeLaneSearchPayload With {
                .lane = lane,
                .searchText = If(intentPayload?.effectiveUserRequest, ""),
                .purpose = "Task Decision selected this evidence lane."
            })
        Next

        context.ReportKnowledgeRetrievalPlan = retrievalPlan
        context.ReportKnowledgeCoordination = coordination
        ReportBuilderTraceCollector.RecordKnowledgeRetrievalPlan(context.Trace, retrievalPlan, "task_decision", "")
        ReportBuilderTraceCollector.RecordKnowledgeCoordination(context.Trace, coordination, "task_decision", "")
    End Sub

    ''' <summary>
    ''' In exact-retrieval mode, overwrites DeclaredEvidenceNeeds.SelectedExamples with just the
    ''' primary reference. In every other case the declared needs are left untouched.
    ''' </summary>
    Private Shared Sub ApplySavedExamplePrimaryReference(context As ReportBuilderRequestContext, decision As IntentAgentPayload)
        If context Is Nothing OrElse decision Is Nothing Then
            Return
        End If

        Dim queryAction = (If(decision.queryAction, "")).Trim()
        If Not System.String.Equals(queryAction, "retrieve_saved_example", System.StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If Not System.String.Equals((If(decision.savedExampleMode, "")).Trim(), "retrieve", System.StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim savedExamplePrimaryReference = (If(decision.savedExamplePrimaryReference, "")).Trim()
        If Not IsSavedExampleKnowledgeReference(savedExamplePrimaryReference) Then
            Return
        End If

        If context.DeclaredEvidenceNeeds Is Nothing Then
            context.DeclaredEvidenceNeeds = New ReportBuilderEvidenceNeeds()
        End If

        context.DeclaredEvidenceNeeds.SelectedExamples = New List(Of String) From {
            savedExamplePrimaryReference
        }
    End Sub

    ''' <summary>
    ''' Accepts "knowledge:example_report:&lt;id&gt;" or "knowledge:successful_query:&lt;id&gt;",
    ''' optionally followed by "|..." text that is ignored. Example: "knowledge:example_report:42|x"
    ''' passes. An id that itself contains ":" yields four parts and is rejected.
    ''' </summary>
    Private Shared Function IsSavedExampleKnowledgeReference(reference As String) As Boolean
        Dim parts = (If(reference, "")).Split("|"c)(0).Split(":"c)
        If parts.Length <> 3 Then
            Return False
        End If

        If Not System.String.Equals(parts(0).Trim(), "knowledge", System.StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return (System.String.Equals(parts(1).Trim(), "example_report", System.StringComparison.OrdinalIgnoreCase) _
                OrElse System.String.Equals(parts(1).Trim(), "successful_query", System.StringComparison.OrdinalIgnoreCase)) _
            AndAlso Not System.String.IsNullOrWhiteSpace(parts(2))
    End Function

    ''' <summary>
    ''' Returns the lowercased lane for the five known lanes and "" otherwise. Unlike
    ''' IsSavedExampleKnowledgeReference, extra ":" segments are allowed and the "knowledge" prefix
    ''' is compared without trimming.
    ''' </summary>
    Private Shared Function ResolveKnowledgeLaneFromReference(reference As String) As String
        Dim parts = (If(reference, "")).Split("|"c)(0).Split(":"c)
        If parts.Length < 3 OrElse Not System.String.Equals(parts(0), "knowledge", System.StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        Select Case parts(1).Trim().ToLowerInvariant()
            Case "example_report", "successful_query", "join_rule", "repair_lesson", "memory"
                Return parts(1).Trim().ToLowerInvariant()
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Completes immediately without reading or changing the context.
    ''' </summary>
    Private Async Function CoordinateReportKnowledgeAsync(
        context As ReportBuilderRequestContext,
        intentPayload As IntentAgentPayload,
        resolvedIntent As String,
        cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task

        Return
    End Function

#End Region

End Class
