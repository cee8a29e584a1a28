' Sizes and traces the schema context used for report building. A broad or focused budget of
' tables, columns per table, total columns and prompt characters is built from the constants.
' Profile limits can only tighten it. A focused budget can grow up to the adaptive ceilings when a
' request demands more structure, and an optional payload optimizer can replace any of its fields
' with positive values. Trace helpers keep the highest-confidence selection decision per column,
' map reason codes onto source lanes and build matched-need text. Omitted tables and columns are
' recorded in deduplicated diagnostic lists. Option Compare Text makes plain string comparisons
' such as value = "" ignore case.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Baseline budgets: the broad profile allows twice as many tables and a larger total column
    ''' and character allowance than the focused profile, while both allow 24 columns per table.
    ''' </summary>
    Private Const BroadTableLimit As Integer = 48
    Private Const FocusedTableLimit As Integer = 24
    Private Const BroadColumnLimitPerTable As Integer = 24
    Private Const FocusedColumnLimitPerTable As Integer = 24
    Private Const BroadSchemaPromptTargetChars As Integer = 60000
    Private Const FocusedSchemaPromptTargetChars As Integer = 45000
    Private Const BroadTotalColumnLimit As Integer = 800
    Private Const FocusedTotalColumnLimit As Integer = 450
    ''' <summary>
    ''' Ceilings for the adaptive growth of a focused budget; ResolveAdaptiveSchemaContextBudget
    ''' clamps every widened value to these.
    ''' </summary>
    Private Const FocusedAdaptiveTableLimit As Integer = 36
    Private Const FocusedAdaptiveColumnLimitPerTable As Integer = 32
    Private Const FocusedAdaptiveSchemaPromptTargetChars As Integer = 60000
    Private Const FocusedAdaptiveTotalColumnLimit As Integer = 700
    Private Const AmbiguousUnqualifiedColumnMatchTableLimit As Integer = 25

    ''' <summary>
    ''' Tokens are either identifiers that start with a letter or bare digit runs, so "top 10
    ''' stores" yields "top", "10" and "stores", while "order_date2024" stays one token.
    ''' </summary>
    Private Shared ReadOnly IdentifierTokenPattern As New Regex("[A-Za-z][A-Za-z0-9_]*|\d+", RegexOptions.Compiled)

    ''' <summary>
    ''' Lookups ignore case, so "Table" and "TABLE" are both treated as stop words.
    ''' </summary>
    Private Shared ReadOnly CommonSchemaStopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "about", "add", "added", "adding", "adds", "and", "available", "build", "but", "column", "columns", "connection",
        "create", "data", "database", "description", "descriptions", "does", "dont", "field", "fields", "find", "for", "from",
        "generate", "give", "help", "instead", "likely", "metadata", "most", "need", "only", "or", "over", "please", "profile",
        "query", "report", "schema", "show", "simple", "sql", "start", "store", "stores", "table", "tables", "tell", "that",
        "the", "this", "type", "using", "what", "which", "with", "year", "yet"
    }

    ''' <summary>
    ''' Shared across all callers and keyed without regard to case: cached catalog entries, lazily
    ''' started catalog loads and diagnostic text. Wrapping each load in a Lazy lets concurrent
    ''' requests for one key share a single task.
    ''' </summary>
    Private Shared ReadOnly CatalogCache As New ConcurrentDictionary(Of String, CachedCatalogEntry)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly CatalogLoads As New ConcurrentDictionary(Of String, Lazy(Of Task(Of ReportBuilderSchemaCatalog)))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly CatalogDiagnostics As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns Nothing for a missing contract. Otherwise it returns the same contract object, which
    ''' gains schema coverage only when a result is supplied.
    ''' </summary>
    Private Shared Function ApplySchemaContextSelection(contract As ReportBuilderContextSelectionContract, result As ReportBuilderSchemaContextResult) As ReportBuilderContextSelectionContract
        If contract Is Nothing Then Return Nothing

        If result IsNot Nothing Then
            ReportBuilderContextSelectionContractService.ApplySchemaCoverage(contract, result)
        End If

        Return contract
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no ambient dependency scope or no optimizer;
    ''' ApplySchemaOptimizationDecision then keeps the baseline budget unchanged.
    ''' </summary>
    Private Shared Function ResolveSchemaOptimizationDecision(context As ReportBuilderRequestContext,
                                                              connectionName As String,
                                                              latestRequest As String,
                                                              catalog As ReportBuilderSchemaCatalog,
                                                              budget As SchemaContextBudget,
                                                              selectedTableCandidates As IList(Of ReportBuilderSchemaTableMetadata),
                                                              protectedTargetTableKeys As HashSet(Of String),
                                                              currentSqlTableKeys As HashSet(Of String),
                                                              workingContext As ReportBuilderWorkingContext,
                                                              includePriorSchemaResultSet As Boolean) As ReportBuilderPayloadOptimizationDecision
        Dim dependencies = ReportBuilderPipelineDependencyScope.Current
        If dependencies Is Nothing OrElse dependencies.PayloadOptimizer Is Nothing Then Return Nothing

        ' Uses the scope's feature flags when set and otherwise reads them from the environment.
        Dim flags = If(dependencies.FeatureFlags, ReportBuilderFeatureFlags.FromEnvironment())
        Dim lastValidationOutcome = If(context?.WorkingContext?.ValidationEvidence?.LastOutcome, "")
        ' A prior schema result set counts only when the caller opted in and the working context's
        ' last result set has at least one column.
        Dim hasPriorSchemaResultSet = includePriorSchemaResultSet AndAlso
                                      workingContext IsNot Nothing AndAlso
                                      workingContext.LastSchemaResultSet IsNot Nothing AndAlso
                                      workingContext.LastSchemaResultSet.Columns IsNot Nothing AndAlso
                                      workingContext.LastSchemaResultSet.Columns.Count > 0
        ' Null strings become empty strings and missing collections or budgets become zero counts
        ' and limits, so the optimizer never receives null scalar inputs.
        Dim input As New ReportBuilderPayloadOptimizationInput With {
            .StageName = "Schema Context",
            .ConnectionName = If(connectionName, "").Trim(),
            .LatestUserRequest = If(latestRequest, "").Trim(),
            .QueryAction = If(context?.QueryAction, ""),
            .ProviderKind = If(catalog?.ProviderKind, ""),
            .SchemaFingerprint = If(catalog?.SchemaFingerprint, ""),
            .HasCurrentSql = currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Count > 0,
            .IsRepairFeedback = If(context?.IsRepairFeedback, False),
            .HasPriorSchemaResultSet = hasPriorSchemaResultSet,
            .LastValidationOutcome = lastValidationOutcome,
            .CandidateTableCount = If(selectedTableCandidates Is Nothing, 0, selectedTableCandidates.Count),
            .RequiredTableCount = If(protectedTargetTableKeys Is Nothing, 0, protectedTargetTableKeys.Count),
            .BaselineBudget = New ReportBuilderPayloadBudgetTrace With {
                .SchemaTableLimit = If(budget Is Nothing, 0, budget.TableLimit),
                .SchemaColumnLimitPerTable = If(budget Is Nothing, 0, budget.ColumnLimitPerTable),
                .SchemaTotalColumnLimit = If(budget Is Nothing, 0, budget.TotalColumnLimit),
                .SchemaPromptTargetCharacters = If(budget Is Nothing, 0, budget.PromptTargetCharacters)
            }
        }

        Return dependencies.PayloadOptimizer.Decide(input, flags)
    End Function

    ''' <summary>
    ''' Each field takes the optimizer's value only when that value is positive, and zero or
    ''' negative keeps the baseline. For example, an optimized table limit of 0 with a column limit
    ''' of 40 keeps 24 tables and uses 40 columns per table.
    ''' </summary>
    Private Shared Function ApplySchemaOptimizationDecision(budget As SchemaContextBudget,
                                                            decision As ReportBuilderPayloadOptimizationDecision) As SchemaContextBudget
        If budget Is Nothing OrElse decision Is Nothing OrElse decision.OptimizedBudget Is Nothing Then Return budget

        Dim optimizedBudget = decision.OptimizedBudget
        ' The profile name gains "_optimizer_expanded" only when the decision lists a "schema"
        ' lane, compared ignoring case. A positive optimizer value can also shrink a limit without
        ' renaming the profile.
        Return New SchemaContextBudget With {
            .ProfileName = If(decision.ExpandedLanes.Contains("schema", StringComparer.OrdinalIgnoreCase),
                              $"{budget.ProfileName}_optimizer_expanded",
                              budget.ProfileName),
            .TableLimit = If(optimizedBudget.SchemaTableLimit > 0, optimizedBudget.SchemaTableLimit, budget.TableLimit),
            .ColumnLimitPerTable = If(optimizedBudget.SchemaColumnLimitPerTable > 0, optimizedBudget.SchemaColumnLimitPerTable, budget.ColumnLimitPerTable),
            .TotalColumnLimit = If(optimizedBudget.SchemaTotalColumnLimit > 0, optimizedBudget.SchemaTotalColumnLimit, budget.TotalColumnLimit),
            .PromptTargetCharacters = If(optimizedBudget.SchemaPromptTargetCharacters > 0, optimizedBudget.SchemaPromptTargetCharacters, budget.PromptTargetCharacters)
        }
    End Function

    ''' <summary>
    ''' Profile limits can only lower a budget. A positive limit is combined with Math.Min, and a
    ''' zero or negative limit leaves that field alone. When no limits are given, the connection
    ''' store's defaults apply.
    ''' </summary>
    Private Shared Function ApplyProfileSchemaLimits(budget As SchemaContextBudget,
                                                     limits As KnowledgeContextLimits,
                                                     source As String) As SchemaContextBudget
        If budget Is Nothing Then Return budget

        Dim activeLimits = If(limits, ConnectionKnowledgeStore.CreateDefaultContextLimits())
        Dim profileTableLimit = If(activeLimits.MaxSchemaTables > 0, Math.Min(budget.TableLimit, activeLimits.MaxSchemaTables), budget.TableLimit)
        Dim profileColumnLimit = If(activeLimits.MaxFieldsPerTable > 0, Math.Min(budget.ColumnLimitPerTable, activeLimits.MaxFieldsPerTable), budget.ColumnLimitPerTable)
        Dim profileTotalColumnLimit = If(activeLimits.MaxTotalSchemaFields > 0, Math.Min(budget.TotalColumnLimit, activeLimits.MaxTotalSchemaFields), budget.TotalColumnLimit)
        Dim profilePromptTargetCharacters = If(activeLimits.MaxSchemaPromptCharacters > 0, Math.Min(budget.PromptTargetCharacters, activeLimits.MaxSchemaPromptCharacters), budget.PromptTargetCharacters)
        ' The name is suffixed only when some field actually dropped. With a broad budget of 48
        ' tables and MaxSchemaTables 30, the table limit becomes 30 and the name becomes
        ' "broad_profile_limited_<source>". A profile maximum of 60 leaves 48 and keeps "broad".
        Dim wasLimitedByProfile = profileTableLimit < budget.TableLimit OrElse
                                  profileColumnLimit < budget.ColumnLimitPerTable OrElse
                                  profileTotalColumnLimit < budget.TotalColumnLimit OrElse
                                  profilePromptTargetCharacters < budget.PromptTargetCharacters

        Return New SchemaContextBudget With {
            .ProfileName = If(wasLimitedByProfile,
                              $"{budget.ProfileName}_profile_limited_{If(source, "").Trim()}",
                              budget.ProfileName),
            .TableLimit = profileTableLimit,
            .ColumnLimitPerTable = profileColumnLimit,
            .TotalColumnLimit = profileTotalColumnLimit,
            .PromptTargetCharacters = profilePromptTargetCharacters
        }
    End Function

    ''' <summary>
    ''' Each call returns a new budget object, so later steps can build modified copies without
    ''' altering shared state.
    ''' </summary>
    Private Shared Function CreateSchemaContextBudget(broadMode As Boolean) As SchemaContextBudget
        If broadMode Then
            Return New SchemaContextBudget With {
                .ProfileName = "broad",
                .TableLimit = BroadTableLimit,
                .ColumnLimitPerTable = BroadColumnLimitPerTable,
                .TotalColumnLimit = BroadTotalColumnLimit,
                .PromptTargetCharacters = BroadSchemaPromptTargetChars
            }
        End If

        Return New SchemaContextBudget With {
            .ProfileName = "focused",
            .TableLimit = FocusedTableLimit,
            .ColumnLimitPerTable = FocusedColumnLimitPerTable,
            .TotalColumnLimit = FocusedTotalColumnLimit,
            .PromptTargetCharacters = FocusedSchemaPromptTargetChars
        }
    End Function

    ''' <summary>
    ''' Only focused budgets are widened; broad mode and a missing budget come back unchanged. This
    ''' method reads protectedTargetTableKeys.Count directly, so it expects that set to be non-null,
    ''' possibly empty.
    ''' </summary>
    Private Shared Function ResolveAdaptiveSchemaContextBudget(broadMode As Boolean,
                                                               currentBudget As SchemaContextBudget,
                                                               selectedTableCandidates As IList(Of ReportBuilderSchemaTableMetadata),
                                                               requiredOwnerDecisions As IEnumerable(Of SchemaSelectionDecision),
                                                               forcedColumnNamesByTable As Dictionary(Of String, HashSet(Of String)),
                                                               protectedTargetTableKeys As HashSet(Of String),
                                                               currentSqlTableKeys As HashSet(Of String)) As SchemaContextBudget
        If broadMode OrElse currentBudget Is Nothing Then Return currentBudget

        ' Owner decisions are used only for their count, which reserves 8 columns each toward the
        ' total column limit.
        Dim decisions = If(requiredOwnerDecisions, Enumerable.Empty(Of SchemaSelectionDecision)()) _
            .Where(Function(decision) decision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decision.TableKey)) _
            .ToList()
        Dim requiredTableCount = protectedTargetTableKeys.Count
        Dim forcedColumnCount = 0
        Dim maxForcedColumnsForSingleTable = 0
        ' Sums the forced columns across tables and tracks the largest single-table count; null
        ' sets count as zero.
        For Each forcedEntry In If(forcedColumnNamesByTable, New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase))
            Dim forcedColumnCountForTable = If(forcedEntry.Value Is Nothing, 0, forcedEntry.Value.Count)
            forcedColumnCount += forcedColumnCountForTable
            maxForcedColumnsForSingleTable = Math.Max(maxForcedColumnsForSingleTable, forcedColumnCountForTable)
        Next

        Dim candidateTableCount = If(selectedTableCandidates Is Nothing, 0, selectedTableCandidates.Count)
        Dim currentSqlTableCount = If(currentSqlTableKeys Is Nothing, 0, currentSqlTableKeys.Count)
        ' Structural demand means required tables, forced columns or tables from the current SQL.
        ' Without it, a large candidate list alone does not raise the table limit.
        Dim hasStructuralSchemaDemand = requiredTableCount > 0 OrElse forcedColumnCount > 0 OrElse currentSqlTableCount > 0
        Dim resolvedTableLimit = currentBudget.TableLimit
        ' Worked example with the focused budget of 24 tables: 26 required tables give 30. With
        ' structural demand, 40 candidates give Math.Min(40, 36) = 36. Three current-SQL tables
        ' give Math.Min(3 + 26 + 4, 36) = 33, which does not beat 36.
        If requiredTableCount > currentBudget.TableLimit Then
            resolvedTableLimit = Math.Max(resolvedTableLimit, requiredTableCount + 4)
        End If
        If hasStructuralSchemaDemand AndAlso candidateTableCount > currentBudget.TableLimit Then
            resolvedTableLimit = Math.Max(resolvedTableLimit, Math.Min(candidateTableCount, FocusedAdaptiveTableLimit))
        End If
        If currentSqlTableCount > 0 Then
            resolvedTableLimit = Math.Max(resolvedTableLimit, Math.Min(currentSqlTableCount + requiredTableCount + 4, FocusedAdaptiveTableLimit))
        End If

        ' The per-table limit leaves 8 spare columns beyond the largest forced set but never
        ' exceeds 32. A table with 20 forced columns gives Math.Max(24, 28) = 28.
        Dim resolvedColumnPerTable = Math.Max(currentBudget.ColumnLimitPerTable, maxForcedColumnsForSingleTable + 8)
        resolvedColumnPerTable = Math.Min(resolvedColumnPerTable, FocusedAdaptiveColumnLimitPerTable)
        ' The total column limit is at least the forced columns plus the larger of 8 per owner
        ' decision and 80. With 50 forced columns and 5 decisions that is 50 + 80 = 130, which is
        ' below 450, so 450 stays, capped at 700.
        Dim resolvedTotalColumns = Math.Max(currentBudget.TotalColumnLimit, forcedColumnCount + Math.Max(decisions.Count * 8, 80))
        resolvedTotalColumns = Math.Min(resolvedTotalColumns, FocusedAdaptiveTotalColumnLimit)
        Dim resolvedPromptChars = currentBudget.PromptTargetCharacters
        ' Any widened limit raises the prompt target to the adaptive 60000 characters so the
        ' larger schema has room.
        If resolvedTableLimit > currentBudget.TableLimit OrElse
           resolvedColumnPerTable > currentBudget.ColumnLimitPerTable OrElse
           resolvedTotalColumns > currentBudget.TotalColumnLimit Then
            resolvedPromptChars = FocusedAdaptiveSchemaPromptTargetChars
        End If
        ' The profile is renamed "focused_adaptive" when the prompt target or table limit grew.
        ' Column growth alone also raises the prompt target, so it renames the profile too
        ' whenever the current target is below 60000.
        Dim resolvedProfileName = If(resolvedPromptChars > currentBudget.PromptTargetCharacters OrElse
                                     resolvedTableLimit > currentBudget.TableLimit,
                                     "focused_adaptive",
                                     currentBudget.ProfileName)

        Return New SchemaContextBudget With {
            .ProfileName = resolvedProfileName,
            .TableLimit = Math.Min(resolvedTableLimit, FocusedAdaptiveTableLimit),
            .ColumnLimitPerTable = resolvedColumnPerTable,
            .TotalColumnLimit = resolvedTotalColumns,
            .PromptTargetCharacters = resolvedPromptChars
        }
    End Function

    ''' <summary>
    ''' Blank keys are ignored, and a key already present in any letter case is not added again.
    ''' </summary>
    Private Shared Sub AddOmittedTableDiagnostic(omittedTables As IList(Of String),
                                                 tableKey As String)
        If omittedTables Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) Then Return
        If omittedTables.Any(Function(value) value.Equals(tableKey, StringComparison.OrdinalIgnoreCase)) Then Return
        omittedTables.Add(tableKey)
    End Sub

    ''' <summary>
    ''' Entries take the form "tableKey.column" with the column trimmed. Blank columns are skipped,
    ''' and duplicates are rejected ignoring case, including duplicates within the same call.
    ''' </summary>
    Private Shared Sub AddOmittedColumnDiagnostics(omittedColumns As IList(Of String),
                                                   tableKey As String,
                                                   columnNames As IEnumerable(Of String))
        If omittedColumns Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) OrElse columnNames Is Nothing Then Return

        For Each columnName In columnNames
            Dim omittedColumn = If(columnName, "").Trim()
            If omittedColumn = "" Then Continue For
            Dim omittedEntry = $"{tableKey}.{omittedColumn}"
            If omittedColumns.Any(Function(value) value.Equals(omittedEntry, StringComparison.OrdinalIgnoreCase)) Then Continue For
            omittedColumns.Add(omittedEntry)
        Next
    End Sub

    ''' <summary>
    ''' SQL from the opened report always wins. The free-text report context is consulted only when
    ''' there is no request context at all, so a context whose SQL is blank yields "" even if
    ''' currentReportContext holds SQL.
    ''' </summary>
    Private Shared Function ResolveCurrentSqlSchemaSelectionText(context As ReportBuilderRequestContext,
                                                                 currentReportContext As String) As String
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            Return context.CurrentOpenedReportSql.Trim()
        End If

        If context Is Nothing AndAlso LooksLikeSqlQueryText(currentReportContext) Then
            Return currentReportContext.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The pattern ignores case and lets "." span line breaks, so "select id" followed by "from t"
    ''' on the next line matches. Text where FROM appears only before SELECT does not match.
    ''' </summary>
    Private Shared Function LooksLikeSqlQueryText(value As String) As Boolean
        Dim normalizedValue = If(value, "").Trim()
        If normalizedValue = "" Then Return False
        Return Regex.IsMatch(normalizedValue, "(?is)\bSELECT\b.+\bFROM\b")
    End Function

    ''' <summary>
    ''' Mutates the given decisions in place: each gets the trimmed reason, and its confidence is
    ''' raised to at least the given value but never lowered. A decision at 40 retagged with 70
    ''' becomes 70, while one at 90 stays 90. Null entries are dropped from the returned list.
    ''' </summary>
    Private Shared Function RetagSchemaSelectionDecisions(decisions As IEnumerable(Of SchemaSelectionDecision),
                                                          reason As String,
                                                          confidence As Integer) As List(Of SchemaSelectionDecision)
        Dim updatedDecisions As New List(Of SchemaSelectionDecision)
        For Each decision In If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)())
            If decision Is Nothing Then Continue For
            decision.Reason = If(reason, "").Trim()
            decision.Confidence = Math.Max(decision.Confidence, confidence)
            updatedDecisions.Add(decision)
        Next
        Return updatedDecisions
    End Function

    ''' <summary>
    ''' Keyed by trimmed "table|column" and ignoring case. When a column has several decisions, the
    ''' one with strictly higher confidence replaces the stored one, so on ties the first decision
    ''' seen is kept.
    ''' </summary>
    Private Shared Function BuildColumnSelectionDecisionMap(decisions As IEnumerable(Of SchemaSelectionDecision)) _
        As Dictionary(Of String, SchemaSelectionDecision)
        Dim result As New Dictionary(Of String, SchemaSelectionDecision)(StringComparer.OrdinalIgnoreCase)

        For Each decision In If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)())
            If decision Is Nothing OrElse
               String.IsNullOrWhiteSpace(decision.TableKey) OrElse
               String.IsNullOrWhiteSpace(decision.ColumnName) Then
                Continue For
            End If

            Dim decisionKey = BuildTableColumnKey(decision.TableKey, decision.ColumnName)
            Dim existingDecision As SchemaSelectionDecision = Nothing
            ' TryGetValue failing short-circuits the OrElse, so existingDecision is compared only
            ' when an entry already exists.
            If Not result.TryGetValue(decisionKey, existingDecision) OrElse decision.Confidence > existingDecision.Confidence Then
                result(decisionKey) = decision
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Looks up a column's decision through the same key builder as the map, so trimming and case
    ''' differences still match. Missing or blank inputs return Nothing.
    ''' </summary>
    Private Shared Function ResolveColumnTraceDecision(decisionsByColumn As Dictionary(Of String, SchemaSelectionDecision),
                                                       tableKey As String,
                                                       columnName As String) As SchemaSelectionDecision
        If decisionsByColumn Is Nothing OrElse
           String.IsNullOrWhiteSpace(tableKey) OrElse
           String.IsNullOrWhiteSpace(columnName) Then
            Return Nothing
        End If

        Dim decision As SchemaSelectionDecision = Nothing
        If decisionsByColumn.TryGetValue(BuildTableColumnKey(tableKey, columnName), decision) Then
            Return decision
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Null parts become empty strings, so a missing column name still yields a key such as
    ''' "orders|".
    ''' </summary>
    Private Shared Function BuildTableColumnKey(tableKey As String,
                                                columnName As String) As String
        Return $"{If(tableKey, "").Trim()}|{If(columnName, "").Trim()}"
    End Function

    ''' <summary>
    ''' Tables present in the plan's selected set delegate to the plan-aware resolver. Any other
    ''' emitted table gets a synthesized decision instead.
    ''' </summary>
    Private Shared Function ResolveSelectedTableTraceDecision(selectionPlan As SchemaSelectionPlan,
                                                              tableKey As String,
                                                              currentSqlTableKeys As HashSet(Of String),
                                                              tableHasTargetColumns As Boolean) As SchemaSelectionDecision
        If selectionPlan IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tableKey) Then
            Dim resolvedDecision As SchemaSelectionDecision = Nothing
            If selectionPlan.SelectedTables.TryGetValue(tableKey, resolvedDecision) Then
                Return ResolveTraceDecisionForSelectedTable(selectionPlan, resolvedDecision)
            End If
        End If

        ' A current-SQL table keeps that reason even when it has target columns, but its
        ' confidence still follows tableHasTargetColumns: 100 with target columns, otherwise 50.
        Dim reason = If(currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(tableKey),
                        "current_sql_table",
                        If(tableHasTargetColumns, "schema_prompt_emitted_required", "schema_prompt_emitted"))
        Return New SchemaSelectionDecision With {
            .TableKey = If(tableKey, "").Trim(),
            .Reason = reason,
            .Confidence = If(tableHasTargetColumns, 100, 50)
        }
    End Function

    ''' <summary>
    ''' Priority: the decision's own reason, then "primary_key_context" for key columns, then the
    ''' generic selection reason.
    ''' </summary>
    Private Shared Function ResolveColumnReasonCode(decision As SchemaSelectionDecision,
                                                    column As ReportBuilderSchemaColumnMetadata) As String
        If decision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decision.Reason) Then
            Return decision.Reason
        End If
        If column IsNot Nothing AndAlso column.IsPrimaryKey Then
            Return "primary_key_context"
        End If
        Return "schema_relevance_selected"
    End Function

    ''' <summary>
    ''' Reasons are trimmed and lower-cased before matching, so "Join_Path_Added " maps to
    ''' "required_join_bridge". Unknown or empty reasons fall into "schema_table".
    ''' </summary>
    Private Shared Function ResolveSchemaSourceLane(reason As String) As String
        Select Case If(reason, "").Trim().ToLowerInvariant()
            Case "current_sql_table", "current_sql_dependency"
                Return "current_sql_dependency"
            Case "model_declared_evidence_table",
                 "model_declared_evidence_column_name",
                 "model_declared_evidence_column_description"
                Return "model_declared_evidence"
            Case "requested_output_owner",
                 "requested_filter_owner",
                 "requested_measure_owner",
                 "requested_measure_filter_owner",
                 "requested_sort_owner"
                Return "local_inferred_candidate"
            Case "saved_example_sql_output_alias",
                 "selected_example_projection",
                 "successful_query_projection"
                Return "selected_example_or_successful_query"
            Case "validated_join_path",
                 "join_path_added",
                 "knowledge_sql_dependency_table",
                 "primary_key_context",
                 "relationship_hint"
                Return "required_join_bridge"
            Case "explicit_table",
                 "explicit_table_match",
                 "explicit_column_name",
                 "explicit_qualified_column"
                Return "explicit_user_schema_reference"
            Case "working_context_table",
                 "working_context_column",
                 "active_schema_state",
                 "prior_schema_result"
                Return "active_workflow_state"
            Case "weak_generic_match"
                Return "weak_generic_match"
            Case Else
                Return "schema_table"
        End Select
    End Function

    ''' <summary>
    ''' Combines the source phrase with matched tokens, skipping case-insensitive duplicates.
    ''' SourcePhrase "total sales" with tokens "sales" and "Total sales" gives "total sales, sales".
    ''' Without phrase or tokens it falls back to "table.column", and then to the trimmed fallback
    ''' text.
    ''' </summary>
    Private Shared Function ResolveSchemaMatchedNeed(decision As SchemaSelectionDecision,
                                                    fallback As String) As String
        If decision Is Nothing Then Return If(fallback, "").Trim()

        Dim values As New List(Of String)
        If Not String.IsNullOrWhiteSpace(decision.SourcePhrase) Then
            values.Add(decision.SourcePhrase.Trim())
        End If
        For Each matchedToken In If(decision.MatchedTokens, New List(Of String)())
            If Not String.IsNullOrWhiteSpace(matchedToken) AndAlso
               Not values.Contains(matchedToken, StringComparer.OrdinalIgnoreCase) Then
                values.Add(matchedToken.Trim())
            End If
        Next

        If values.Count > 0 Then Return String.Join(", ", values)
        If Not String.IsNullOrWhiteSpace(decision.ColumnName) Then
            Return $"{decision.TableKey}.{decision.ColumnName}"
        End If
        Return If(fallback, "").Trim()
    End Function

End Class
