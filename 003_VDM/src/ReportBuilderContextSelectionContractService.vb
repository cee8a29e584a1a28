' Builds a per-stage record of the context items that are protected, included or excluded for a
' ReportBuilder stage, tied to the evidence needs that the intent and planner payloads declare.
' BuildForContext merges those needs, falling back to needs stored on the request context. It then
' seeds protected items from the request and its working context and sets a coverage outcome.
' Callers then add included and excluded items directly, from ranked retrieval lists or from a
' schema result, and each add re-runs AuditCoverage so Outcome follows the clarification,
' retrieval and not-found lists. BuildPromptSummary renders the stage, coverage and needs as
' prompt text, and RecordTrace passes the contract to the trace collector and the chat log.
Imports System.Text.RegularExpressions

''' <summary>
''' Stage-scoped relevance boundary for model-declared ReportBuilder context needs.
''' Deterministic code may validate coverage and record trace, but does not infer needs.
''' </summary>
Friend NotInheritable Class ReportBuilderContextSelectionContractService

    ''' <summary>
    ''' Private constructor; every member is Shared, so the class is used only through its static
    ''' calls.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Caps on how many schema mappings and table scopes are kept as protected. They apply after
    ''' sorting newest revision first, so the oldest matches are the ones dropped.
    ''' </summary>
    Private Const MaxProtectedSchemaMappings As Integer = 80
    Private Const MaxProtectedTableScopes As Integer = 40

    ''' <summary>
    ''' The needs must be on the contract before AddProtectedRuntimeItems runs, because that method
    ''' reads contract.EvidenceNeeds to build the identifiers it matches schema mappings and table
    ''' scopes against.
    ''' </summary>
    Friend Shared Function BuildForContext(context As ReportBuilderRequestContext,
                                           stageName As String,
                                           Optional intentPayload As IntentAgentPayload = Nothing,
                                           Optional plannerPayload As QueryPlannerAgentPayload = Nothing) As ReportBuilderContextSelectionContract
        Dim declaredNeeds = BuildEvidenceNeeds(intentPayload, plannerPayload)
        ' The fallback replaces the whole needs object rather than merging with it, and only when
        ' the payloads yield no non-blank value. For example, an intent payload whose lists hold
        ' only blank strings gives empty lists, so the context's stored needs are used instead.
        If Not HasEvidenceNeeds(declaredNeeds) AndAlso context IsNot Nothing AndAlso context.DeclaredEvidenceNeeds IsNot Nothing Then
            declaredNeeds = context.DeclaredEvidenceNeeds
        End If

        Dim contract As New ReportBuilderContextSelectionContract With {
            .StageName = If(stageName, "").Trim(),
            .EvidenceNeeds = declaredNeeds
        }

        ' Protected items are added before the first audit; the audit reads only the coverage
        ' lists, so it starts from "covered" unless those lists already hold entries.
        AddProtectedRuntimeItems(contract, context)
        AuditCoverage(contract)
        Return contract
    End Function

    ''' <summary>
    ''' Intent values are added before planner values, so each list keeps intent order first.
    ''' Duplicates are dropped case-insensitively, and a null payload contributes nothing because
    ''' the null-conditional yields Nothing, which AddDistinct ignores.
    ''' </summary>
    Friend Shared Function BuildEvidenceNeeds(intentPayload As IntentAgentPayload,
                                              plannerPayload As QueryPlannerAgentPayload) As ReportBuilderEvidenceNeeds
        Dim needs As New ReportBuilderEvidenceNeeds()

        AddDistinct(needs.Fields, intentPayload?.evidenceFields)
        AddDistinct(needs.Tables, intentPayload?.evidenceTables)
        AddDistinct(needs.Filters, intentPayload?.evidenceFilters)
        AddDistinct(needs.Outputs, intentPayload?.evidenceOutputs)
        AddDistinct(needs.Joins, intentPayload?.evidenceJoins)
        AddDistinct(needs.CurrentSqlDependencies, intentPayload?.evidenceCurrentSqlDependencies)
        AddDistinct(needs.SelectedExamples, intentPayload?.evidenceSelectedExamples)
        AddDistinct(needs.RepairNeeds, intentPayload?.evidenceRepairNeeds)

        AddDistinct(needs.Fields, plannerPayload?.evidenceFields)
        AddDistinct(needs.Tables, plannerPayload?.evidenceTables)
        ' Only the planner's tables also feed RequiredSqlTables; intent tables never reach that
        ' list.
        AddDistinct(needs.RequiredSqlTables, plannerPayload?.evidenceTables)
        AddDistinct(needs.Filters, plannerPayload?.evidenceFilters)
        AddDistinct(needs.Outputs, plannerPayload?.evidenceOutputs)
        AddDistinct(needs.Joins, plannerPayload?.evidenceJoins)
        AddDistinct(needs.CurrentSqlDependencies, plannerPayload?.evidenceCurrentSqlDependencies)
        AddDistinct(needs.SelectedExamples, plannerPayload?.evidenceSelectedExamples)
        AddDistinct(needs.RepairNeeds, plannerPayload?.evidenceRepairNeeds)

        Return needs
    End Function

    ''' <summary>
    ''' True when any of the nine lists holds at least one non-blank entry; a needs object with only
    ''' empty or blank lists counts as having no needs.
    ''' </summary>
    Private Shared Function HasEvidenceNeeds(needs As ReportBuilderEvidenceNeeds) As Boolean
        Return needs IsNot Nothing AndAlso (
            HasAny(needs.Fields) OrElse
            HasAny(needs.Tables) OrElse
            HasAny(needs.RequiredSqlTables) OrElse
            HasAny(needs.Filters) OrElse
            HasAny(needs.Outputs) OrElse
            HasAny(needs.Joins) OrElse
            HasAny(needs.CurrentSqlDependencies) OrElse
            HasAny(needs.SelectedExamples) OrElse
            HasAny(needs.RepairNeeds))
    End Function

    Private Shared Function HasAny(values As IEnumerable(Of String)) As Boolean
        Return values IsNot Nothing AndAlso values.Any(Function(value) Not String.IsNullOrWhiteSpace(value))
    End Function

    ''' <summary>
    ''' Appends "protected" items for the request text, workflow state, opened SQL, and the working
    ''' context's mappings, scopes, uploads, current SQL parts, saved example and validation
    ''' feedback. With no working context, only the request-level items are added.
    ''' </summary>
    Friend Shared Sub AddProtectedRuntimeItems(contract As ReportBuilderContextSelectionContract,
                                               context As ReportBuilderRequestContext)
        If contract Is Nothing OrElse context Is Nothing Then
            Return
        End If

        ' The last argument acts as a condition: AddProtected skips the item when it is False, so
        ' each request item appears only when its text is present.
        AddProtected(contract, "latest_user_request", "latest", "Latest user request", "protected_latest_user_request", "latest/effective user request", Not String.IsNullOrWhiteSpace(context.LatestUserMessage))
        AddProtected(contract, "effective_user_request", "effective", "Effective user request", "protected_effective_user_request", "latest/effective user request", Not String.IsNullOrWhiteSpace(context.EffectiveUserRequest))
        ' For example, QueryAction "edit" with a null CurrentSqlEditKind gives the name
        ' "queryAction=edit; currentSqlEditKind=". The item is added when either value is
        ' non-blank.
        AddProtected(contract, "active_workflow_state", "query_action", $"queryAction={If(context.QueryAction, "").Trim()}; currentSqlEditKind={If(context.CurrentSqlEditKind, "").Trim()}", "protected_active_workflow_state", "active workflow state", Not String.IsNullOrWhiteSpace(context.QueryAction) OrElse Not String.IsNullOrWhiteSpace(context.CurrentSqlEditKind))

        If Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            AddProtected(contract, "current_sql", "opened_report_sql", "Current opened report SQL", "protected_current_sql", "current SQL", True)
        End If

        Dim working = context.WorkingContext
        If working Is Nothing Then
            Return
        End If

        ' Reads the needs that BuildForContext set on the contract; called on a contract without
        ' needs, only request text feeds the identifier set.
        Dim declaredNeeds = contract.EvidenceNeeds
        Dim protectedSchemaReferenceIdentifiers = BuildProtectedSchemaReferenceIdentifiers(declaredNeeds, context)
        Dim currentSqlTableKeys = BuildCurrentSqlTableKeySet(working)
        ' Keeps mappings whose status is blank or "active" and that name both a table and a
        ' column, then applies the protection rules. It sorts by newest SourceRequestRevision,
        ' breaks ties by higher Confidence, and keeps at most MaxProtectedSchemaMappings.
        Dim resolvedSchemaMappings = If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()) _
            .Where(Function(item) item IsNot Nothing AndAlso
                                  IsActiveStatus(item.MappingStatus) AndAlso
                                  Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso
                                  Not String.IsNullOrWhiteSpace(item.ColumnName)) _
            .Where(Function(mapping) ShouldProtectSchemaMapping(mapping, protectedSchemaReferenceIdentifiers, currentSqlTableKeys)) _
            .OrderByDescending(Function(mapping) mapping.SourceRequestRevision) _
            .ThenByDescending(Function(mapping) mapping.Confidence) _
            .Take(MaxProtectedSchemaMappings) _
            .ToList()
        For Each mapping In resolvedSchemaMappings
            ' The item id is "table.column" and the score is the confidence floored at zero. With
            ' a blank label the name becomes "=> Orders.Total", because Trim removes only
            ' whitespace.
            AddProtected(contract, "accepted_schema_mapping", $"{mapping.TableKey}.{mapping.ColumnName}", $"{If(mapping.UserLabel, "").Trim()} => {mapping.TableKey}.{mapping.ColumnName}".Trim(), "protected_accepted_schema_mapping", "accepted schema mappings", True, Math.Max(0, mapping.Confidence))
        Next

        ' Scopes are ordered by revision alone and capped at MaxProtectedTableScopes. They share
        ' the "active_workflow_state" lane with the workflow item but use the table key as id, so
        ' they do not merge with it.
        Dim resolvedTableScopes = If(working.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)()) _
            .Where(Function(item) item IsNot Nothing AndAlso
                                  IsActiveStatus(item.ScopeStatus) AndAlso
                                  Not String.IsNullOrWhiteSpace(item.TableKey)) _
            .Where(Function(scope) ShouldProtectTableScope(scope, protectedSchemaReferenceIdentifiers, currentSqlTableKeys)) _
            .OrderByDescending(Function(scope) scope.SourceRequestRevision) _
            .Take(MaxProtectedTableScopes) _
            .ToList()
        For Each scope In resolvedTableScopes
            AddProtected(contract, "active_workflow_state", scope.TableKey, scope.TableKey, "protected_active_table_scope", "active workflow state", True)
        Next

        ' Only extracts carrying tabular text are protected. The file name serves as both id and
        ' name, so an extract with a blank file name is dropped by AddItem.
        For Each extract In If(working.UploadedFileExtracts, New List(Of ReportBuilderUploadedFileExtract)()).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TabularText))
            AddProtected(contract, "uploaded_extract", If(extract.FileName, "").Trim(), If(extract.FileName, "").Trim(), "protected_uploaded_extract", "explicit user-provided content", True)
        Next

        Dim currentSqlState = working.CurrentSqlState
        If currentSqlState IsNot Nothing Then
            ' Current SQL tables and projections go into the same "current_sql" lane as the
            ' opened-SQL item. A table and a projection with the same trimmed text merge into one
            ' item with both reason codes.
            For Each tableRef In If(currentSqlState.CurrentQueryTables, New List(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
                AddProtected(contract, "current_sql", tableRef.Trim(), tableRef.Trim(), "protected_current_sql_table", "current SQL tables", True)
            Next

            For Each projection In If(currentSqlState.CurrentQueryProjections, New List(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
                AddProtected(contract, "current_sql", projection.Trim(), projection.Trim(), "protected_current_sql_projection", "current SQL projections", True)
            Next
        End If

        Dim savedExample = working.ActiveSavedExampleArtifact
        ' The saved example qualifies when either its source name or its SQL is non-blank, but the
        ' source name alone is used as the item id and name.
        If savedExample IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(savedExample.SourceName) OrElse Not String.IsNullOrWhiteSpace(savedExample.Sql)) Then
            AddProtected(contract, "explicit_saved_example_selection", If(savedExample.SourceName, "").Trim(), If(savedExample.SourceName, "").Trim(), "protected_explicit_saved_example_selection", "explicit saved-example/schema selections", True)
        End If

        Dim validation = working.ValidationEvidence
        ' Validation feedback is protected only when a last outcome exists; individual issues are
        ' skipped otherwise.
        If validation IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validation.LastOutcome) Then
            AddProtected(contract, "validation_feedback", If(validation.LastValidationSource, "").Trim(), $"outcome={If(validation.LastOutcome, "").Trim()}", "protected_validation_feedback", "validation feedback", True)
            For Each issue In If(validation.Issues, New List(Of ReportBuilderValidationIssueEvidence)())
                ' Issue id and name combine rule, table and column. For example, RuleCode "R1",
                ' TableKey "Orders", ColumnName "Id" gives id "R1:Orders.Id" and name "R1
                ' Orders.Id".
                AddProtected(contract, "validation_feedback", $"{If(issue.RuleCode, "").Trim()}:{If(issue.TableKey, "").Trim()}.{If(issue.ColumnName, "").Trim()}", $"{If(issue.RuleCode, "").Trim()} {If(issue.TableKey, "").Trim()}.{If(issue.ColumnName, "").Trim()}".Trim(), "protected_validation_issue", "validation issues", True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' With a null contract the null-conditional passes Nothing to AddItem, which returns, and
    ''' AuditCoverage also returns, so the call does nothing.
    ''' </summary>
    Friend Shared Sub AddIncluded(contract As ReportBuilderContextSelectionContract,
                                  sourceLane As String,
                                  itemId As String,
                                  itemName As String,
                                  reasonCode As String,
                                  matchedNeed As String,
                                  score As Double,
                                  Optional disposition As String = "relevant",
                                  Optional required As Boolean = False)
        AddItem(contract?.IncludedItems, sourceLane, itemId, itemName, reasonCode, matchedNeed, score, disposition, required)
        AuditCoverage(contract)
    End Sub

    ''' <summary>
    ''' Disposition is fixed to "excluded", so an item can exist in both the included and excluded
    ''' lists without merging.
    ''' </summary>
    Friend Shared Sub AddExcluded(contract As ReportBuilderContextSelectionContract,
                                  sourceLane As String,
                                  itemId As String,
                                  itemName As String,
                                  reasonCode As String,
                                  matchedNeed As String,
                                  score As Double,
                                  Optional required As Boolean = False)
        AddItem(contract?.ExcludedItems, sourceLane, itemId, itemName, reasonCode, matchedNeed, score, "excluded", required)
        AuditCoverage(contract)
    End Sub

    ''' <summary>
    ''' Required is derived from the disposition: only "required_evidence", compared
    ''' case-insensitively, marks the items as required. A null item is passed to the trace service
    ''' for id and summary and scores 0.
    ''' </summary>
    Friend Shared Sub AddRankedIncluded(Of T)(contract As ReportBuilderContextSelectionContract,
                                              sourceLane As String,
                                              items As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
                                              reasonCode As String,
                                              matchedNeed As String,
                                              Optional disposition As String = "relevant")
        Dim required = String.Equals(disposition, "required_evidence", StringComparison.OrdinalIgnoreCase)
        For Each item In If(items, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))())
            AddIncluded(
                contract,
                sourceLane,
                ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item),
                ReportBuilderKnowledgeTraceService.GetKnowledgeTraceSummary(item),
                reasonCode,
                matchedNeed,
                If(item Is Nothing, 0.0, item.Score),
                disposition,
                required)
        Next
    End Sub

    ''' <summary>
    ''' Excludes every original item whose trace id is not among the selected ids, compared
    ''' case-insensitively. For example, originals A, B, C with B selected record A and C as
    ''' excluded. Items whose id is blank are skipped on both sides.
    ''' </summary>
    Friend Shared Sub AddRankedExcluded(Of T)(contract As ReportBuilderContextSelectionContract,
                                              sourceLane As String,
                                              originalItems As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
                                              selectedItems As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
                                              reasonCode As String,
                                              matchedNeed As String)
        Dim selectedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In If(selectedItems, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))())
            Dim selectedId = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item)
            If Not String.IsNullOrWhiteSpace(selectedId) Then selectedIds.Add(selectedId)
        Next

        For Each item In If(originalItems, Enumerable.Empty(Of KnowledgeRetrievalRankedItem(Of T))())
            Dim itemId = ReportBuilderKnowledgeTraceService.GetKnowledgeTraceId(item)
            If String.IsNullOrWhiteSpace(itemId) OrElse selectedIds.Contains(itemId) Then Continue For
            AddExcluded(contract, sourceLane, itemId,
                        ReportBuilderKnowledgeTraceService.GetKnowledgeTraceSummary(item),
                        reasonCode, matchedNeed,
                        If(item Is Nothing, 0.0, item.Score),
                        False)
        Next
    End Sub

    ''' <summary>
    ''' Each selected table becomes one included item. Blank lane, need, disposition and reason fall
    ''' back to "schema_table", the table key, "relevant" and "schema_relevance_selected".
    ''' </summary>
    Friend Shared Sub ApplySchemaCoverage(contract As ReportBuilderContextSelectionContract,
                                          schemaResult As ReportBuilderSchemaContextResult)
        If contract Is Nothing OrElse schemaResult Is Nothing Then Return

        For Each traceTable In If(schemaResult.SelectedTraceTables, New List(Of ReportBuilderSchemaTraceTable)())
            Dim lane = If(String.IsNullOrWhiteSpace(traceTable.SourceLane), "schema_table", traceTable.SourceLane)
            Dim need = If(String.IsNullOrWhiteSpace(traceTable.MatchedNeed), traceTable.TableKey, traceTable.MatchedNeed)
            Dim disposition = If(String.IsNullOrWhiteSpace(traceTable.Disposition), "relevant", traceTable.Disposition)
            AddIncluded(contract, lane, traceTable.TableKey, traceTable.TableKey,
                        If(String.IsNullOrWhiteSpace(traceTable.ReasonCode), "schema_relevance_selected", traceTable.ReasonCode),
                        need, traceTable.Confidence, disposition, traceTable.Required)
            ' Each column becomes its own included item with id "table.column". Per-column
            ' dictionaries override reason, need and lane; otherwise the column uses the default
            ' reason, "table.column" as the need and the table's lane. Columns take the table's
            ' confidence and Required flag, but their disposition is "relevant" even when the
            ' table's is not.
            For Each columnName In If(traceTable.Columns, New List(Of String)())
                Dim columnReason = If(traceTable.ColumnReasonCodes IsNot Nothing AndAlso traceTable.ColumnReasonCodes.ContainsKey(columnName),
                                      traceTable.ColumnReasonCodes(columnName), "schema_relevance_selected")
                Dim columnNeed = If(traceTable.ColumnMatchedNeeds IsNot Nothing AndAlso traceTable.ColumnMatchedNeeds.ContainsKey(columnName),
                                    traceTable.ColumnMatchedNeeds(columnName), $"{traceTable.TableKey}.{columnName}")
                Dim columnLane = If(traceTable.ColumnSourceLanes IsNot Nothing AndAlso traceTable.ColumnSourceLanes.ContainsKey(columnName),
                                    traceTable.ColumnSourceLanes(columnName), lane)
                AddIncluded(contract, columnLane, $"{traceTable.TableKey}.{columnName}", $"{traceTable.TableKey}.{columnName}", columnReason, columnNeed, traceTable.Confidence, "relevant", traceTable.Required)
            Next
        Next

        ' Omitted tables and columns are recorded as excluded with score 0 and fixed reason codes,
        ' so the trace shows what the schema stage left out.
        For Each omittedTable In If(schemaResult.OmittedTables, New List(Of String)())
            AddExcluded(contract, "schema_table", omittedTable, omittedTable, "not_stage_relevant", "schema tables/columns", 0.0)
        Next

        For Each omittedColumn In If(schemaResult.OmittedColumns, New List(Of String)())
            AddExcluded(contract, "schema_column", omittedColumn, omittedColumn, "no_declared_need_overlap", "schema tables/columns", 0.0)
        Next

        ' The gap text is added to NeedsClarification, deduplicated. Because that list is then
        ' non-empty, the audit at the end keeps the outcome at "needs_clarification" whatever the
        ' other lists hold.
        If Not String.IsNullOrWhiteSpace(schemaResult.CoverageGap) Then
            contract.Coverage.Outcome = "needs_clarification"
            AddDistinct(contract.Coverage.NeedsClarification, {schemaResult.CoverageGap})
        End If

        AuditCoverage(contract)
    End Sub

    ''' <summary>
    ''' Produces a header, a fixed instruction line and a stage/coverage line; a null Coverage
    ''' prints as "covered". The needs line is added only when some need is non-blank.
    ''' </summary>
    Friend Shared Function BuildPromptSummary(contract As ReportBuilderContextSelectionContract) As String
        If contract Is Nothing Then Return ""

        Dim lines As New List(Of String) From {
            "Context selection contract:",
            "- Protected context is never silently trimmed. If protected or relevant context cannot fit, ask a focused clarification or run an explicit retrieval substep.",
            $"- stage={If(contract.StageName, "").Trim()}; coverage={If(contract.Coverage?.Outcome, "covered")}"
        }

        Dim needSummary = BuildEvidenceNeedSummary(contract.EvidenceNeeds)
        If Not String.IsNullOrWhiteSpace(needSummary) Then
            lines.Add("- model-declared evidence needs: " & needSummary)
        End If

        ' Lines are joined with CRLF; with a null contract the result is an empty string rather
        ' than Nothing.
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Records the contract in the request trace first, then logs a
    ''' "reportbuilder.context_selection" event with a snapshot, tagged with the chat id and
    ''' connection name.
    ''' </summary>
    Friend Shared Sub RecordTrace(context As ReportBuilderRequestContext,
                                  contract As ReportBuilderContextSelectionContract)
        If context Is Nothing OrElse contract Is Nothing Then Return
        ReportBuilderTraceCollector.RecordContextSelection(context.Trace, contract)
        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.context_selection",
            ReportBuilderTraceLogSnapshotBuilder.BuildContextSelectionSnapshot(contract),
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Here "required" is a guard, not a stored choice: when False nothing is added, and every
    ''' stored protected item has disposition "protected" and Required True. Score defaults to 1.0
    ''' when not given.
    ''' </summary>
    Private Shared Sub AddProtected(contract As ReportBuilderContextSelectionContract,
                                    sourceLane As String,
                                    itemId As String,
                                    itemName As String,
                                    reasonCode As String,
                                    matchedNeed As String,
                                    required As Boolean,
                                    Optional score As Double = 1.0)
        If Not required Then Return
        AddItem(contract?.ProtectedItems, sourceLane, itemId, itemName, reasonCode, matchedNeed, score, "protected", True)
    End Sub

    ''' <summary>
    ''' The checks run in order. A table found in the current SQL is protected, and so is any
    ''' mapping not produced by a schema lookup stage. A schema lookup mapping needs its label,
    ''' column or "table.column" to match an identifier. For example, a user message "show order
    ''' total" yields "total", which matches a column named "Total".
    ''' </summary>
    Private Shared Function ShouldProtectSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping,
                                                       schemaReferenceIdentifiers As HashSet(Of String),
                                                       currentSqlTableKeys As HashSet(Of String)) As Boolean
        If mapping Is Nothing Then Return False
        Dim tableKey = If(mapping.TableKey, "").Trim()
        Dim columnName = If(mapping.ColumnName, "").Trim()
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False

        ' Table keys match the current SQL table set exactly after trimming, ignoring case, so
        ' "dbo.Orders" does not match "Orders" here.
        If currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(tableKey) Then
            Return True
        End If

        If Not IsSchemaLookupSourceStage(mapping.SourceStage) Then
            Return True
        End If

        ' With no identifiers, mappings that came from a schema lookup stage are not protected.
        If schemaReferenceIdentifiers Is Nothing OrElse schemaReferenceIdentifiers.Count = 0 Then
            Return False
        End If

        Dim userLabel = If(mapping.UserLabel, "").Trim()
        If Not String.IsNullOrWhiteSpace(userLabel) AndAlso schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(userLabel)) Then
            Return True
        End If

        Return schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(columnName)) OrElse
               schemaReferenceIdentifiers.Contains(NormalizeSchemaReference($"{tableKey}.{columnName}"))
    End Function

    ''' <summary>
    ''' Follows the same order as ShouldProtectSchemaMapping, then also tries the full key and the
    ''' segment after the last dot. For example, "dbo.Orders" is checked as "dboorders" and as
    ''' "orders".
    ''' </summary>
    Private Shared Function ShouldProtectTableScope(scope As ReportBuilderResolvedTableScope,
                                                    schemaReferenceIdentifiers As HashSet(Of String),
                                                    currentSqlTableKeys As HashSet(Of String)) As Boolean
        If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then Return False
        Dim tableKey = scope.TableKey.Trim()
        If currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(tableKey) Then
            Return True
        End If

        If Not IsSchemaLookupSourceStage(scope.SourceStage) Then
            Return True
        End If

        If schemaReferenceIdentifiers Is Nothing OrElse schemaReferenceIdentifiers.Count = 0 Then
            Return False
        End If

        If schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(tableKey)) Then
            Return True
        End If

        Dim bareTableName = tableKey.Split({"."c}, StringSplitOptions.None).LastOrDefault()
        Return Not String.IsNullOrWhiteSpace(bareTableName) AndAlso schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(bareTableName))
    End Function

    ''' <summary>
    ''' Identifiers come from the latest message, the effective request, the pending clarification
    ''' request, the routing summary, and six need lists. Selected examples, repair needs and
    ''' RequiredSqlTables are not used.
    ''' </summary>
    Private Shared Function BuildProtectedSchemaReferenceIdentifiers(needs As ReportBuilderEvidenceNeeds,
                                                                    context As ReportBuilderRequestContext) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        AddSchemaReferenceIdentifiers(identifiers, If(context?.LatestUserMessage, ""))
        AddSchemaReferenceIdentifiers(identifiers, If(context?.EffectiveUserRequest, ""))
        AddSchemaReferenceIdentifiers(identifiers, If(context?.PendingQueryClarificationEffectiveRequest, ""))
        AddSchemaReferenceIdentifiers(identifiers, If(context?.Trace?.Routing?.Summary, ""))

        If needs IsNot Nothing Then
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Fields, New List(Of String)()))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Tables, New List(Of String)()))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Filters, New List(Of String)()))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Outputs, New List(Of String)()))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Joins, New List(Of String)()))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.CurrentSqlDependencies, New List(Of String)()))
        End If

        Return identifiers
    End Function

    ''' <summary>
    ''' Trimmed current SQL table names, case-insensitive. The set is empty when any link in the
    ''' working, SQL-state or table-list chain is missing.
    ''' </summary>
    Private Shared Function BuildCurrentSqlTableKeySet(working As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If working?.CurrentSqlState?.CurrentQueryTables Is Nothing Then Return keys

        For Each tableRef In working.CurrentSqlState.CurrentQueryTables
            If Not String.IsNullOrWhiteSpace(tableRef) Then
                keys.Add(tableRef.Trim())
            End If
        Next

        Return keys
    End Function

    Private Shared Sub AddSchemaReferenceIdentifiers(target As HashSet(Of String),
                                                    values As IEnumerable(Of String))
        If target Is Nothing Then Return
        For Each value In If(values, Enumerable.Empty(Of String)())
            AddSchemaReferenceIdentifiers(target, value)
        Next
    End Sub

    ''' <summary>
    ''' Adds the normalized whole value, each dot-separated part, and each token that is a
    ''' letter-led word or a run of digits. For example, "Orders.Total_Amt &gt; 5" adds
    ''' "orderstotal_amt5", "orders", "total_amt5", "total_amt" and "5".
    ''' </summary>
    Private Shared Sub AddSchemaReferenceIdentifiers(target As HashSet(Of String),
                                                    value As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return

        Dim sourceValue = value.Trim()
        AddNormalizedSchemaReference(target, sourceValue)
        For Each part In sourceValue.Split("."c)
            AddNormalizedSchemaReference(target, part)
        Next

        For Each identifier As Match In Regex.Matches(sourceValue, "[A-Za-z][A-Za-z0-9_]*|\d+")
            AddNormalizedSchemaReference(target, identifier.Value)
        Next
    End Sub

    ''' <summary>
    ''' Values that normalize to empty, such as pure punctuation, are not added.
    ''' </summary>
    Private Shared Sub AddNormalizedSchemaReference(target As HashSet(Of String),
                                                    value As String)
        Dim normalized = NormalizeSchemaReference(value)
        If Not String.IsNullOrWhiteSpace(normalized) Then
            target.Add(normalized)
        End If
    End Sub

    ''' <summary>
    ''' Removes every character that is not an ASCII letter, digit or underscore, then lowercases.
    ''' For example, "Order Date" and "order-date" both become "orderdate", so spacing and
    ''' punctuation do not block a match.
    ''' </summary>
    Private Shared Function NormalizeSchemaReference(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' A case-insensitive prefix test after trimming, so "schema_lookup" and "Schema_Lookup_Retry"
    ''' both count; a null stage counts as not a lookup.
    ''' </summary>
    Private Shared Function IsSchemaLookupSourceStage(sourceStage As String) As Boolean
        Return (If(sourceStage, "")).Trim().StartsWith("schema_lookup", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Trims id and name, drops the item when both are blank, and fills either one from the other.
    ''' An existing item with the same lane, id and disposition, compared case-insensitively, is
    ''' merged instead of duplicated: it keeps the higher score, joins reasons and needs, and ORs
    ''' Required, while its first name is kept.
    ''' </summary>
    Private Shared Sub AddItem(target As List(Of ReportBuilderContextSelectionItem),
                               sourceLane As String,
                               itemId As String,
                               itemName As String,
                               reasonCode As String,
                               matchedNeed As String,
                               score As Double,
                               disposition As String,
                               required As Boolean)
        If target Is Nothing Then Return
        itemId = If(itemId, "").Trim()
        itemName = If(itemName, "").Trim()
        If String.IsNullOrWhiteSpace(itemId) AndAlso String.IsNullOrWhiteSpace(itemName) Then Return
        If String.IsNullOrWhiteSpace(itemId) Then itemId = itemName
        If String.IsNullOrWhiteSpace(itemName) Then itemName = itemId
        sourceLane = If(sourceLane, "").Trim()

        Dim existing = target.FirstOrDefault(Function(item) String.Equals(item.SourceLane, sourceLane, StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(item.ItemId, itemId, StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(item.Disposition, disposition, StringComparison.OrdinalIgnoreCase))
        If existing IsNot Nothing Then
            existing.Score = Math.Max(existing.Score, score)
            existing.ReasonCode = MergeReason(existing.ReasonCode, reasonCode)
            existing.MatchedNeed = MergeReason(existing.MatchedNeed, matchedNeed)
            existing.Required = existing.Required OrElse required
            Return
        End If

        target.Add(New ReportBuilderContextSelectionItem With {
            .SourceLane = sourceLane,
            .ItemId = itemId,
            .ItemName = itemName,
            .ReasonCode = If(reasonCode, "").Trim(),
            .MatchedNeed = If(matchedNeed, "").Trim(),
            .Score = score,
            .Disposition = If(disposition, "").Trim(),
            .Required = required
        })
    End Sub

    ''' <summary>
    ''' Recomputes Outcome from the lists every time, in priority order: clarification, then
    ''' retrieval substep, then not found or missing required needs, else "covered". A missing
    ''' Coverage object is created first.
    ''' </summary>
    Private Shared Sub AuditCoverage(contract As ReportBuilderContextSelectionContract)
        If contract Is Nothing Then Return
        If contract.Coverage Is Nothing Then
            contract.Coverage = New ReportBuilderContextCoverageAudit()
        End If

        If contract.Coverage.NeedsClarification.Count > 0 Then
            contract.Coverage.Outcome = "needs_clarification"
        ElseIf contract.Coverage.NeedsRetrievalSubstep.Count > 0 Then
            contract.Coverage.Outcome = "needs_retrieval_substep"
        ElseIf contract.Coverage.NotFound.Count > 0 OrElse contract.Coverage.MissingRequiredNeeds.Count > 0 Then
            contract.Coverage.Outcome = "not_found"
        Else
            contract.Coverage.Outcome = "covered"
        End If
    End Sub

    ''' <summary>
    ''' Builds "label=values" parts joined by "; ", for example "fields=Total, Date; tables=Orders".
    ''' RequiredSqlTables is not included.
    ''' </summary>
    Private Shared Function BuildEvidenceNeedSummary(needs As ReportBuilderEvidenceNeeds) As String
        If needs Is Nothing Then Return ""

        Dim parts As New List(Of String)
        AddNeedPart(parts, "fields", needs.Fields)
        AddNeedPart(parts, "tables", needs.Tables)
        AddNeedPart(parts, "filters", needs.Filters)
        AddNeedPart(parts, "outputs", needs.Outputs)
        AddNeedPart(parts, "joins", needs.Joins)
        AddNeedPart(parts, "currentSqlDependencies", needs.CurrentSqlDependencies)
        AddNeedPart(parts, "selectedExamples", needs.SelectedExamples)
        AddNeedPart(parts, "repairNeeds", needs.RepairNeeds)
        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' Values are trimmed and deduplicated case-insensitively, keeping the first spelling; a label
    ''' with no non-blank values is omitted.
    ''' </summary>
    Private Shared Sub AddNeedPart(parts As List(Of String),
                                   label As String,
                                   values As IEnumerable(Of String))
        Dim distinctValues = If(values, Enumerable.Empty(Of String)()).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Select(Function(value) value.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If distinctValues.Count > 0 Then
            parts.Add($"{label}={String.Join(", ", distinctValues)}")
        End If
    End Sub

    ''' <summary>
    ''' Writes a header with the item count, then one line per item with the score formatted to at
    ''' most three decimals; an empty or null list adds nothing.
    ''' </summary>
    Private Shared Sub AppendItemSummary(lines As List(Of String),
                                         label As String,
                                         items As IEnumerable(Of ReportBuilderContextSelectionItem))
        Dim values = If(items, Enumerable.Empty(Of ReportBuilderContextSelectionItem)()).ToList()
        If values.Count = 0 Then Return

        lines.Add($"- {label} context ({values.Count}):")
        For Each item In values
            lines.Add($"  - lane={item.SourceLane}; item={item.ItemName}; reasonCode={item.ReasonCode}; matchedNeed={item.MatchedNeed}; disposition={item.Disposition}; score={item.Score:0.###}")
        Next
    End Sub

    ''' <summary>
    ''' Keeps first-seen order and spelling, skips blank entries, and tests for duplicates
    ''' case-insensitively by scanning the list, so cost grows with its length.
    ''' </summary>
    Private Shared Sub AddDistinct(target As List(Of String),
                                   values As IEnumerable(Of String))
        If target Is Nothing OrElse values Is Nothing Then Return
        For Each value In values
            Dim normalized = If(value, "").Trim()
            If normalized.Length = 0 Then Continue For
            If Not target.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                target.Add(normalized)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares the two strings whole. "x" with "x" stays "x", and "x" with "y" becomes "x; y", but
    ''' "x; y" merged with "x" becomes "x; y; x", since "x" is not the same string as "x; y".
    ''' </summary>
    Private Shared Function MergeReason(existing As String, nextValue As String) As String
        Dim parts As New List(Of String)
        AddDistinct(parts, {existing, nextValue})
        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' A blank or missing status counts as active; any other value, such as "superseded", excludes
    ''' the entry.
    ''' </summary>
    Private Shared Function IsActiveStatus(value As String) As Boolean
        Dim normalized = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse
               String.Equals(normalized, "active", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
