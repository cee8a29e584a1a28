' Records schema lookup outcomes on the request's working context, in two forms. One is a
' LastSchemaResultSet snapshot of the columns found. The other, for query-building requests only,
' is an active table scope plus label-to-column mappings. Each Capture entry point first makes the
' working context exist through a callback. It then filters and dedupes its inputs and builds
' result columns through BuildResultColumn. It writes state through SetLastSchemaResultSet and the
' two Upsert helpers. Finally it calls the persist callback and then the update-log callback.
' Whether anything beyond the snapshot is written is decided by
' ShouldPromoteSchemaLookupToActiveState, and logged by LogSchemaLookupCapturePolicy. String
' comparisons below pass an explicit StringComparison or comparer, so Option Compare Text only
' affects plain = and <> on strings.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSchemaLookupWorkingContextService

#Region "Fields And Wiring"
    ''' <summary>
    ''' Cap on the columns kept in a match-based result set and on the matches walked during
    ''' promotion. A lookup with more qualifying columns than this is marked incomplete and is never
    ''' promoted.
    ''' </summary>
    Private Const MaxSchemaLookupFinalMatches As Integer = 250
    ''' <summary>
    ''' A promoted match also creates label mappings only at this confidence or above. Matches
    ''' scoring 50 to 54 add table scope alone.
    ''' </summary>
    Private Const MinSchemaLookupMappingConfidence As Integer = 55
    ''' <summary>
    ''' Floor for a match to enter the result set or the table scope at all. Matches below 50 only
    ''' count toward MatchedItemCount in the policy log and toward covering required terms.
    ''' </summary>
    Private Const MinSchemaLookupTableScopeConfidence As Integer = 50
    ''' <summary>
    ''' Holds optional delegates for ensuring, persisting and logging the working context. It is
    ''' never Nothing after construction, so the wrappers only test each delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSchemaLookupWorkingContextCallbacks

    Friend Sub New(callbacks As ReportBuilderSchemaLookupWorkingContextCallbacks)
        ' A missing callbacks object becomes an empty one, which turns every wrapper call into a
        ' no-op instead of a null dereference.
        _callbacks = If(callbacks, New ReportBuilderSchemaLookupWorkingContextCallbacks())
    End Sub
#End Region

#Region "Public Flow"
    ''' <summary>
    ''' Snapshots every named column of caller-chosen tables, optionally narrowed to a data-type
    ''' family read from the request text. Each kept column gets confidence 98, match type
    ''' explicit_table_column, the table key as matched term, and class exact. The set is always
    ''' stored as complete, even when the filter leaves no columns.
    ''' </summary>
    Friend Sub CaptureExplicitTableSchemaResultSet(context As ReportBuilderRequestContext,
                                                   catalog As ReportBuilderSchemaCatalog,
                                                   effectiveTaskRequest As String,
                                                   tables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
                                                   Optional columnSelectionMode As String = "")
        ' Without a context or a table list nothing is ensured, written, persisted or logged.
        If context Is Nothing OrElse tables Is Nothing Then Exit Sub

        EnsureWorkingContext(context)
        ' Empty when the request names no data-type family. For example, "list the date fields of
        ' Orders" yields "date".
        Dim requestedDataTypeFilter = ResolveRequestedSchemaDataTypeFilter(effectiveTaskRequest)
        Dim catalogColumnCount As Integer = 0
        Dim allColumns As New List(Of ReportBuilderSchemaResultColumn)()
        For Each table In tables
            If table Is Nothing OrElse String.IsNullOrWhiteSpace(table.Key) OrElse table.Columns Is Nothing Then Continue For
            For Each column In table.Columns
                If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.Name) Then Continue For
                ' Counted before the type filter, so CatalogColumnCount is the number of named
                ' columns in the given tables, not in the whole catalog.
                catalogColumnCount += 1
                If Not SchemaColumnMatchesRequestedDataType(column, requestedDataTypeFilter) Then Continue For
                allColumns.Add(BuildResultColumn(
                    table,
                    column,
                    98,
                    "explicit_table_column",
                    table.Key.Trim(),
                    If(String.IsNullOrWhiteSpace(requestedDataTypeFilter),
                       "explicit table schema lookup",
                       $"explicit table schema lookup filtered to {requestedDataTypeFilter} fields"),
                    "exact"))
            Next
        Next

        ' Scope text lists only tables that contributed a column, deduped case-insensitively in
        ' first-seen order.
        Dim tableScope = String.Join(", ", allColumns.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase))
        ' When the filter removed every column, the summary still names all given tables, so the
        ' stored basis shows what was searched.
        If String.IsNullOrWhiteSpace(tableScope) Then
            tableScope = String.Join(", ", tables.
                Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).
                Select(Function(table) table.Key.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase))
        End If

        ' For example, tables Orders and Items with filter numeric give "explicit table lookup:
        ' Orders, Items; requested data type: numeric".
        Dim searchBasis = If(String.IsNullOrWhiteSpace(requestedDataTypeFilter),
                             $"explicit table lookup: {tableScope}",
                             $"explicit table lookup: {tableScope}; requested data type: {requestedDataTypeFilter}")
        ' Four wordings: empty or not, crossed with filtered or not. An empty filtered result
        ' names the family, e.g. "explicit table lookup returned no date columns".
        Dim scopeSummary = If(allColumns.Count = 0,
                              If(String.IsNullOrWhiteSpace(requestedDataTypeFilter),
                                 "explicit table lookup returned no columns",
                                 $"explicit table lookup returned no {requestedDataTypeFilter} columns"),
                              If(String.IsNullOrWhiteSpace(requestedDataTypeFilter),
                                 "all columns from the explicitly selected table scope",
                                 $"only {requestedDataTypeFilter} columns from the explicitly selected table scope"))
        ' The previous LastSchemaResultSet is replaced outright. columnSelectionMode is stored as
        ' given, blank by default.
        SetLastSchemaResultSet(
            context,
            "schema_lookup_explicit_tables",
            effectiveTaskRequest,
            searchBasis,
            scopeSummary,
            True,
            catalogColumnCount,
            If(catalog?.SchemaFingerprint, ""),
            allColumns,
            columnSelectionMode)
        ' Persist runs before the update log, so the log follows the stored state.
        PersistWorkingContext(context)
        LogWorkingContextUpdated(context, "schema_lookup_explicit_tables")
    End Sub

    ''' <summary>
    ''' Expands matched columns to the full contents of their owner tables. CaptureWorkingContext
    ''' runs first on the raw matches, which may promote scope and mappings and may write a
    ''' match-only result set. Then, when any match has a table name, LastSchemaResultSet is
    ''' overwritten with every catalog column of each matched table.
    ''' </summary>
    Friend Sub CaptureMatchedOwnerTableSchemaResultSet(context As ReportBuilderRequestContext,
                                                       catalog As ReportBuilderSchemaCatalog,
                                                       effectiveTaskRequest As String,
                                                       matches As IEnumerable(Of SchemaLookupResolvedMatch),
                                                       lookupTerms As IEnumerable(Of SchemaLookupTerm),
                                                       catalogColumnCount As Integer)
        ' The catalog is required here because the owner tables' full column lists come only from
        ' catalog.Tables.
        If context Is Nothing OrElse catalog Is Nothing OrElse matches Is Nothing Then Exit Sub

        ' Matches without a candidate or a table name cannot name an owner table and are dropped
        ' before both passes.
        Dim matchList = matches.
            Where(Function(item) item IsNot Nothing AndAlso item.Candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Candidate.TableName)).
            ToList()
        ' With no usable matches, CaptureWorkingContext still runs on the empty list, so the
        ' capture policy is logged. It writes no result set because no column qualifies, and this
        ' method stops there.
        If matchList.Count = 0 Then
            CaptureWorkingContext(context, catalog, matchList, lookupTerms, effectiveTaskRequest, catalogColumnCount)
            Exit Sub
        End If

        ' Runs before the owner-table snapshot, so any result set it writes is replaced a few
        ' steps below while its scope and mappings remain.
        CaptureWorkingContext(context, catalog, matchList, lookupTerms, effectiveTaskRequest, catalogColumnCount)
        Dim lookupTermList = If(lookupTerms, Enumerable.Empty(Of SchemaLookupTerm)()).ToList()

        ' Keeps one representative match per table|column key, case-insensitively. Matches are
        ' ranked by the smaller priority value of their resolved class, then by higher confidence.
        ' A match whose class has a smaller priority value wins even over one with higher
        ' confidence.
        Dim exactMatchesByColumn = matchList.
            GroupBy(Function(item) $"{item.Candidate.TableName}|{item.Candidate.ColumnName}", StringComparer.OrdinalIgnoreCase).
            ToDictionary(
                Function(group) group.Key,
                Function(group) group.OrderBy(Function(item) ResolveSchemaLookupMatchClassPriority(ResolveMatchClass(item, lookupTermList))).
                    ThenByDescending(Function(item) item.Confidence).
                    First(),
                StringComparer.OrdinalIgnoreCase)
        ' Builds one summary row per owner table. MatchClass is the best-priority class among its
        ' matches. Confidence is the highest confidence of any of its matches, which need not be
        ' the match the reason comes from. Reason comes from the best-ranked match. Tables are
        ' ordered by class priority, then confidence descending, then key.
        Dim matchedTables = matchList.
            GroupBy(Function(item) item.Candidate.TableName, StringComparer.OrdinalIgnoreCase).
            Select(Function(group)
                       Return New With {
                           .TableKey = group.Key,
                           .MatchClass = group.
                               Select(Function(item) ResolveMatchClass(item, lookupTermList)).
                               OrderBy(Function(value) ResolveSchemaLookupMatchClassPriority(value)).
                               First(),
                           .Confidence = group.Max(Function(item) item.Confidence),
                           .Reason = group.
                               OrderBy(Function(item) ResolveSchemaLookupMatchClassPriority(ResolveMatchClass(item, lookupTermList))).
                               ThenByDescending(Function(item) item.Confidence).
                               Select(Function(item) If(item.Reason, "").Trim()).
                               FirstOrDefault()
                       }
                   End Function).
            OrderBy(Function(item) ResolveSchemaLookupMatchClassPriority(item.MatchClass)).
            ThenByDescending(Function(item) item.Confidence).
            ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).
            ToList()

        Dim allColumns As New List(Of ReportBuilderSchemaResultColumn)()
        For Each tableScope In matchedTables
            ' Table keys are matched case-insensitively. Tables named by matches but absent from
            ' the catalog add no columns.
            Dim table = catalog.Tables.FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key, tableScope.TableKey, StringComparison.OrdinalIgnoreCase))
            If table Is Nothing Then Continue For

            ' A catalog table with no column list contributes nothing instead of failing.
            For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())
                If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.Name) Then Continue For
                ' Uses the catalog's own table key and column name. The dictionary's
                ' case-insensitive comparer lets differently cased match names still hit.
                Dim matchKey = $"{table.Key}|{column.Name}"
                Dim exactMatch As SchemaLookupResolvedMatch = Nothing
                ' A column that was itself matched keeps that match's confidence, type, term and
                ' reason, with its class re-resolved against the lookup terms.
                If exactMatchesByColumn.TryGetValue(matchKey, exactMatch) Then
                    allColumns.Add(BuildResultColumn(
                        table,
                        column,
                        exactMatch.Confidence,
                        exactMatch.MatchType,
                        exactMatch.MatchedTerm,
                        exactMatch.Reason,
                        ResolveMatchClass(exactMatch, lookupTermList)))
                Else
                    ' Every other column inherits the table row's confidence and class, with match
                    ' type schema_content and no matched term, so callers can tell full-table
                    ' filler from real hits.
                    allColumns.Add(BuildResultColumn(
                        table,
                        column,
                        tableScope.Confidence,
                        "schema_content",
                        "",
                        $"Included as complete schema contents because this owner table matched. Table match: {tableScope.Reason}",
                        tableScope.MatchClass))
                End If
            Next
        Next

        ' Any class other than "related" counts as exact or variant, so a blank or unknown class
        ' lands in the first bucket.
        Dim exactOrVariantTableCount As Integer = matchedTables.AsEnumerable().Count(Function(item) Not String.Equals(item.MatchClass, "related", StringComparison.OrdinalIgnoreCase))
        Dim relatedTableCount As Integer = matchedTables.Count - exactOrVariantTableCount
        ' For example, three tables of which one is related give "complete metadata for 3 matched
        ' owner table(s): 2 exact/variant, 1 related".
        Dim scopeSummary = $"complete metadata for {matchedTables.Count} matched owner table(s): {exactOrVariantTableCount} exact/variant, {relatedTableCount} related"
        ' Stored as complete because the owner tables are included whole. It is not capped at
        ' MaxSchemaLookupFinalMatches.
        SetLastSchemaResultSet(
            context,
            "schema_lookup_table_owners",
            effectiveTaskRequest,
            BuildSchemaLookupSearchBasis(lookupTermList),
            scopeSummary,
            True,
            catalogColumnCount,
            If(catalog.SchemaFingerprint, ""),
            allColumns,
            "matched_owner_tables_all_columns")
        PersistWorkingContext(context)
        LogWorkingContextUpdated(context, "schema_lookup_table_owners")
    End Sub

    ''' <summary>
    ''' Marks explicitly chosen tables as active table scope, but only when the request is
    ''' query-building. Otherwise it only logs that the lookup stayed local. Duplicate keys collapse
    ''' case-insensitively, and the first table object for each key is kept.
    ''' </summary>
    Friend Sub CaptureTableScope(context As ReportBuilderRequestContext,
                                 catalog As ReportBuilderSchemaCatalog,
                                 tables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
                                 sourceStage As String)
        If context Is Nothing OrElse tables Is Nothing Then Exit Sub

        EnsureWorkingContext(context)
        ' Decided once from the request's routing, before any table is examined.
        Dim activeScopePromotion = ShouldPromoteSchemaLookupToActiveState(context)
        Dim uniqueTables = tables.
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key)).
            GroupBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
        Dim changed As Boolean = False
        If activeScopePromotion Then
            For Each table As ReportBuilderSchemaTableMetadata In uniqueTables
                ' Existing scope entries for the same key are refreshed rather than duplicated.
                UpsertWorkingTableScope(
                    context.WorkingContext,
                    table.Key,
                    sourceStage,
                    "schema lookup selected table",
                    context,
                    If(catalog?.SchemaFingerprint, ""))
                changed = True
            Next
        End If
        ' Logged whether or not anything was promoted. retainedColumnCount is 0 because this path
        ' stores no columns.
        LogSchemaLookupCapturePolicy(
            context,
            sourceStage,
            activeScopePromotion,
            uniqueTables.Count,
            0,
            If(activeScopePromotion, "promoted_active_table_scope", "retained_local_schema_lookup_only"))
        ' Persisted and logged only after at least one table was upserted. An empty table list
        ' writes nothing even when promotion applies.
        If changed Then
            PersistWorkingContext(context)
            LogWorkingContextUpdated(context, sourceStage)
        End If
    End Sub

    ''' <summary>
    ''' Core capture for resolved column matches. Matches at confidence 50 or above become deduped
    ''' result columns. The lookup counts as exhaustive when every required term is covered. Under
    ''' promotion it upserts label mappings and table scope, and it writes LastSchemaResultSet
    ''' whenever any column qualifies. catalog may be Nothing, in which case columns are built from
    ''' the match candidates alone.
    ''' </summary>
    Friend Sub CaptureWorkingContext(context As ReportBuilderRequestContext,
                                     catalog As ReportBuilderSchemaCatalog,
                                     matches As IEnumerable(Of SchemaLookupResolvedMatch),
                                     lookupTerms As IEnumerable(Of SchemaLookupTerm),
                                     Optional effectiveTaskRequest As String = "",
                                     Optional catalogColumnCount As Integer = 0)
        ' Matches with no candidate are discarded here and never counted.
        If context Is Nothing OrElse matches Is Nothing Then Exit Sub

        EnsureWorkingContext(context)
        Dim changed = False
        Dim lookupTermList = If(lookupTerms, Enumerable.Empty(Of SchemaLookupTerm)()).ToList()
        Dim resolvedMatches = matches.
            Where(Function(item) item IsNot Nothing AndAlso item.Candidate IsNot Nothing).
            ToList()
        ' Each qualifying match becomes one result column. Rows are then kept only when table and
        ' column names are non-blank, and deduped per table|column by highest confidence. They are
        ' ordered by confidence descending, then table and column name.
        Dim tableScopeColumns = resolvedMatches.
            Where(Function(match) match.Confidence >= MinSchemaLookupTableScopeConfidence).
            Select(Function(match)
                       Dim matchCandidate = match.Candidate
                       ' The table lookup falls back to an empty list when there is no catalog or
                       ' table list, leaving table as Nothing.
                       Dim table = If(catalog?.Tables, New List(Of ReportBuilderSchemaTableMetadata)()).
                           FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key, matchCandidate.TableName, StringComparison.OrdinalIgnoreCase))
                       Dim column = If(table?.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                           FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name, matchCandidate.ColumnName, StringComparison.OrdinalIgnoreCase))
                       ' When the catalog knows both table and column, the row carries full
                       ' metadata such as key, nullability and index details.
                       If table IsNot Nothing AndAlso column IsNot Nothing Then
                           Return BuildResultColumn(table, column, match.Confidence, match.MatchType, match.MatchedTerm, match.Reason, match.MatchClass)
                       End If
                       ' Otherwise the row is built from the candidate's own fields, and the key,
                       ' nullability and index properties keep their defaults.
                       Return New ReportBuilderSchemaResultColumn With {
                           .TableKey = If(matchCandidate.TableName, "").Trim(),
                           .ColumnName = If(matchCandidate.ColumnName, "").Trim(),
                           .DataType = If(matchCandidate.DataType, "").Trim(),
                           .Description = If(matchCandidate.Description, "").Trim(),
                           .Confidence = match.Confidence,
                           .MatchType = If(match.MatchType, "").Trim(),
                           .MatchedTerm = If(match.MatchedTerm, "").Trim(),
                           .SourceReason = If(match.Reason, "").Trim(),
                           .MatchClass = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(match.MatchClass)
                       }
                   End Function).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso Not String.IsNullOrWhiteSpace(item.ColumnName)).
            GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()).
            OrderByDescending(Function(item) item.Confidence).
            ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Counted before the cap, so a lookup that overflows the cap can be detected and reported.
        Dim exactColumnCount = tableScopeColumns.Count
        ' Only the top 250 rows by confidence are stored in the result set.
        Dim returnedScopeColumns = tableScopeColumns.Take(MaxSchemaLookupFinalMatches).ToList()
        ' True when every required term is covered by at least one resolved match of any
        ' confidence. With no required terms, All returns True, so the lookup counts as
        ' exhaustive.
        Dim exhaustiveLookup = lookupTermList.
            Where(Function(term) term IsNot Nothing AndAlso term.Required).
            ToList().
            All(Function(term) resolvedMatches.
                Any(Function(match) ReportBuilderSchemaLookupMatchingService.SchemaResolvedMatchCoversTerm(match, term)))
        ' All three conditions must hold. For example, 300 qualifying columns block promotion even
        ' for a query request, and the policy logs retained_local_schema_lookup_too_large.
        Dim promoteScopeToActiveState = ShouldPromoteSchemaLookupToActiveState(context) AndAlso
                                        exactColumnCount <= MaxSchemaLookupFinalMatches AndAlso
                                        exhaustiveLookup
        If promoteScopeToActiveState Then
            ' Walks the top 250 raw matches by confidence. These are not deduped per column, so a
            ' column hit twice is upserted twice. The upserts key on table, column and label, so
            ' repeats refresh one entry.
            For Each matchItem In resolvedMatches.
                Where(Function(item) item IsNot Nothing AndAlso item.Candidate IsNot Nothing AndAlso
                                     item.Confidence >= MinSchemaLookupTableScopeConfidence).
                OrderByDescending(Function(item) item.Confidence).
                Take(MaxSchemaLookupFinalMatches)
                Dim candidate = matchItem.Candidate
                ' Rows without both names cannot be mapped or scoped and are skipped.
                If String.IsNullOrWhiteSpace(candidate.TableName) OrElse String.IsNullOrWhiteSpace(candidate.ColumnName) Then
                    Continue For
                End If
                ' Matches scoring 50 to 54 skip mappings but still reach the table-scope upsert
                ' below.
                If matchItem.Confidence >= MinSchemaLookupMappingConfidence Then
                    Dim mappingLabels = ResolveSchemaLookupMappingLabels(matchItem, lookupTermList)
                    ' When no label can be derived, the column's own name becomes the label.
                    If mappingLabels.Count = 0 Then
                        mappingLabels.Add(candidate.ColumnName)
                    End If
                    For Each mappingLabel In mappingLabels
                        ' One mapping per label, so a single column can be reachable under several
                        ' user wordings.
                        UpsertWorkingSchemaMapping(
                            context.WorkingContext,
                            mappingLabel,
                            candidate.TableName,
                            candidate.ColumnName,
                            candidate.DataType,
                            candidate.Description,
                            matchItem.Confidence,
                            "schema_lookup",
                            context,
                            If(catalog?.SchemaFingerprint, ""))
                        changed = True
                    Next
                End If

                ' Runs for every walked match. The reason is overwritten each time and matches
                ' come in descending confidence, so a table's stored reason ends with its
                ' lowest-confidence walked match.
                UpsertWorkingTableScope(
                    context.WorkingContext,
                    candidate.TableName,
                    "schema_lookup",
                    $"schema lookup matched column owner; confidence={matchItem.Confidence}",
                    context,
                    If(catalog?.SchemaFingerprint, ""))
                changed = True
            Next
        End If

        ' The result set is written even when nothing is promoted. It is marked incomplete when
        ' the cap cut rows, and otherwise carries the exhaustive flag.
        If exactColumnCount > 0 Then
            Dim searchBasis = BuildSchemaLookupSearchBasis(lookupTermList)
            Dim scopeSummary = BuildSchemaLookupResultScopeSummary(tableScopeColumns)
            SetLastSchemaResultSet(context, "schema_lookup", effectiveTaskRequest, searchBasis, scopeSummary, If(exactColumnCount > MaxSchemaLookupFinalMatches, False, exhaustiveLookup), catalogColumnCount, If(catalog?.SchemaFingerprint, ""), returnedScopeColumns, "matching_terms")
            changed = True
        End If

        ' The reason code is promoted_active_schema_state, retained_local_schema_lookup_too_large
        ' when the cap was exceeded, or retained_local_schema_lookup_only.
        LogSchemaLookupCapturePolicy(
            context,
            "schema_lookup",
            promoteScopeToActiveState,
            resolvedMatches.Count,
            exactColumnCount,
            If(promoteScopeToActiveState,
               "promoted_active_schema_state",
               If(exactColumnCount > MaxSchemaLookupFinalMatches,
                  "retained_local_schema_lookup_too_large",
                  "retained_local_schema_lookup_only")))
        ' Nothing is persisted when no column qualified and nothing was promoted.
        If changed Then
            PersistWorkingContext(context)
            LogWorkingContextUpdated(context, "schema_lookup")
        End If
    End Sub
#End Region

#Region "Callback Wrappers"
    ''' <summary>
    ''' Each wrapper silently does nothing when its delegate was not supplied.
    ''' </summary>
    Private Sub EnsureWorkingContext(context As ReportBuilderRequestContext)
        If _callbacks.EnsureWorkingContext IsNot Nothing Then
            _callbacks.EnsureWorkingContext.Invoke(context)
        End If
    End Sub

    Private Sub PersistWorkingContext(context As ReportBuilderRequestContext)
        If _callbacks.PersistWorkingContext IsNot Nothing Then
            _callbacks.PersistWorkingContext.Invoke(context)
        End If
    End Sub

    Private Sub LogWorkingContextUpdated(context As ReportBuilderRequestContext, sourceStage As String)
        If _callbacks.LogWorkingContextUpdated IsNot Nothing Then
            _callbacks.LogWorkingContextUpdated.Invoke(context, sourceStage)
        End If
    End Sub
#End Region

#Region "Schema Lookup Result Details"
    ''' <summary>
    ''' Lists each distinct lookup term, adding its scope in parentheses unless the scope is blank
    ''' or "any". For example, revenue with scope any and date with scope column give "schema lookup
    ''' terms: revenue, date (column)".
    ''' </summary>
    Private Shared Function BuildSchemaLookupSearchBasis(lookupTerms As IEnumerable(Of SchemaLookupTerm)) As String
        Dim termList = If(lookupTerms, Enumerable.Empty(Of SchemaLookupTerm)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Term)).
            Select(Function(item)
                       ' Because distinctness is applied after formatting, one term with two
                       ' different scopes appears twice.
                       Dim scope = (If(item.MatchScope, "")).Trim()
                       If String.IsNullOrWhiteSpace(scope) OrElse String.Equals(scope, "any", StringComparison.OrdinalIgnoreCase) Then
                           Return item.Term.Trim()
                       End If
                       Return $"{item.Term.Trim()} ({scope})"
                   End Function).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' With no usable terms a fixed generic basis is returned instead of an empty list.
        If termList.Count = 0 Then
            Return "schema lookup result"
        End If

        Return $"schema lookup terms: {String.Join(", ", termList)}"
    End Function

    ''' <summary>
    ''' Builds one result column, turning null table, column and strings into trimmed empty strings.
    ''' Nullable metadata such as MaxLength and IsIndexed pass through as Nothing. IsPrimaryKey
    ''' defaults to False.
    ''' </summary>
    Private Shared Function BuildResultColumn(table As ReportBuilderSchemaTableMetadata,
                                              column As ReportBuilderSchemaColumnMetadata,
                                              confidence As Integer,
                                              matchType As String,
                                              matchedTerm As String,
                                              sourceReason As String,
                                              matchClass As String) As ReportBuilderSchemaResultColumn
        ' IndexNames is copied with ToList, so the result does not share the catalog column's
        ' list.
        Return New ReportBuilderSchemaResultColumn With {
            .TableKey = (If(table?.Key, "")).Trim(),
            .ColumnName = (If(column?.Name, "")).Trim(),
            .DataType = (If(column?.DataType, "")).Trim(),
            .Description = (If(column?.Description, "")).Trim(),
            .Confidence = confidence,
            .MatchType = (If(matchType, "")).Trim(),
            .MatchedTerm = (If(matchedTerm, "")).Trim(),
            .SourceReason = (If(sourceReason, "")).Trim(),
            .MatchClass = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(matchClass),
            .IsPrimaryKey = If(column?.IsPrimaryKey, False),
            .IsNullable = column?.IsNullable,
            .MaxLength = column?.MaxLength,
            .Precision = column?.Precision,
            .Scale = column?.Scale,
            .IsIndexed = column?.IsIndexed,
            .IsUnique = column?.IsUnique,
            .IndexNames = If(column?.IndexNames, New List(Of String)()).ToList()
        }
    End Function

    ''' <summary>
    ''' Only an exact class is refined. The matched term is compared with every lookup term and its
    ''' variants, and the strongest class among the terms it equals is chosen by the matching
    ''' service. What an empty candidate list yields is decided there.
    ''' </summary>
    Private Shared Function ResolveMatchClass(match As SchemaLookupResolvedMatch,
                                              terms As IEnumerable(Of SchemaLookupTerm)) As String
        Dim matchClass = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchClass(match?.MatchClass)
        ' Non-exact classes are returned as normalized, without consulting the terms.
        If Not String.Equals(matchClass, "exact", StringComparison.OrdinalIgnoreCase) Then
            Return matchClass
        End If

        Dim matchedTerm = (If(match?.MatchedTerm, "")).Trim()
        ' Term and variant comparisons are case-insensitive and exact. A matched term that merely
        ' contains a term does not count.
        Dim matchedTerms = If(terms, Enumerable.Empty(Of SchemaLookupTerm)()).
            Where(Function(term) term IsNot Nothing AndAlso
                                 (String.Equals(term.Term, matchedTerm, StringComparison.OrdinalIgnoreCase) OrElse
                                  If(term.Variants, New List(Of String)()).
                                      Any(Function(value) String.Equals(value, matchedTerm, StringComparison.OrdinalIgnoreCase)))).
            Select(Function(term) term.MatchClass).
            ToList()
        Return ReportBuilderSchemaLookupMatchingService.ResolveStrongestSchemaLookupMatchClass(matchedTerms)
    End Function

    ''' <summary>
    ''' Thin delegate to the matching service. In this file, smaller priority values sort first.
    ''' </summary>
    Private Shared Function ResolveSchemaLookupMatchClassPriority(value As String) As Integer
        Return ReportBuilderSchemaLookupMatchingService.ResolveSchemaLookupMatchClassPriority(value)
    End Function

    ''' <summary>
    ''' Names the distinct tables behind a column list, in first-seen order. The match path passes
    ''' columns sorted by confidence, so the strongest tables are listed first.
    ''' </summary>
    Private Shared Function BuildSchemaLookupResultScopeSummary(columns As IEnumerable(Of ReportBuilderSchemaResultColumn)) As String
        Dim tables = (If(columns, Enumerable.Empty(Of ReportBuilderSchemaResultColumn)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey)).
            Select(Function(item) item.TableKey.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase)).
            ToList()
        If tables.Count = 0 Then
            Return "schema lookup returned no reusable column set"
        End If

        ' At most 20 tables are named. For example, 23 tables yield the first 20 plus "; 3 more
        ' table(s) omitted".
        Dim shownTables = tables.Take(20).ToList()
        Dim omitted = tables.Count - shownTables.Count
        Dim omittedNote = If(omitted > 0, $"; {omitted} more table(s) omitted", "")
        Return $"matched columns across {tables.Count} table(s): {String.Join(", ", shownTables)}{omittedNote}"
    End Function

    ''' <summary>
    ''' Infers a data-type family from request text. The text must mention fields, columns, metadata
    ''' or schema. The family patterns are then tried in a fixed order, and the first match wins.
    ''' Each pattern accepts either "&lt;type&gt; fields/columns" or "fields/columns" followed
    ''' within 40 characters by "&lt;type&gt; type". An example of the second form is "columns with
    ''' a date data type".
    ''' </summary>
    Private Shared Function ResolveRequestedSchemaDataTypeFilter(requestText As String) As String
        Dim text = (If(requestText, "")).Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' Without a schema word, no filter is applied, so ordinary report text is never narrowed.
        If Not Regex.IsMatch(text, "\b(?:fields?|columns?|metadata|schema)\b", RegexOptions.IgnoreCase) Then
            Return ""
        End If

        ' \bdate does not match inside "datetime" because no word boundary follows "date" there.
        ' So "datetime fields" falls through to the datetime check.
        If Regex.IsMatch(text, "\b(?:date|dates)\s+(?:fields?|columns?)\b|\b(?:fields?|columns?)\b.{0,40}\b(?:date|dates)\s+(?:type|datatype|data\s+type)\b", RegexOptions.IgnoreCase) Then
            Return "date"
        End If
        If Regex.IsMatch(text, "\b(?:datetime|datetimes|timestamp|timestamps)\s+(?:fields?|columns?)\b|\b(?:fields?|columns?)\b.{0,40}\b(?:datetime|timestamp)\s+(?:type|datatype|data\s+type)\b", RegexOptions.IgnoreCase) Then
            Return "datetime"
        End If
        ' Checked before the time check. "date/time fields" also contains "time fields" and would
        ' otherwise become time. "date time fields" lands here because "date" is not directly
        ' followed by fields.
        If Regex.IsMatch(text, "\b(?:temporal|date\/time|date\s+time)\s+(?:fields?|columns?)\b", RegexOptions.IgnoreCase) Then
            Return "temporal"
        End If
        If Regex.IsMatch(text, "\b(?:time|times)\s+(?:fields?|columns?)\b|\b(?:fields?|columns?)\b.{0,40}\btime\s+(?:type|datatype|data\s+type)\b", RegexOptions.IgnoreCase) Then
            Return "time"
        End If
        ' "number fields" and "int columns" both map to numeric. The type-phrase form here omits
        ' "number".
        If Regex.IsMatch(text, "\b(?:numeric|number|decimal|integer|int)\s+(?:fields?|columns?)\b|\b(?:fields?|columns?)\b.{0,40}\b(?:numeric|decimal|integer|int)\s+(?:type|datatype|data\s+type)\b", RegexOptions.IgnoreCase) Then
            Return "numeric"
        End If
        If Regex.IsMatch(text, "\b(?:text|string|character|varchar|nvarchar)\s+(?:fields?|columns?)\b|\b(?:fields?|columns?)\b.{0,40}\b(?:text|string|varchar|nvarchar)\s+(?:type|datatype|data\s+type)\b", RegexOptions.IgnoreCase) Then
            Return "text"
        End If

        ' No recognized family means no filtering.
        Return ""
    End Function

    ''' <summary>
    ''' Decides whether a column fits a family, passing if either its logical type or its data type
    ''' matches. The data type is compared after NormalizeIdentifierToken against upper-case
    ''' substrings. Families overlap: a DATETIME or TIMESTAMP column passes date, time and temporal,
    ''' because each contains DATE or TIME.
    ''' </summary>
    Private Shared Function SchemaColumnMatchesRequestedDataType(column As ReportBuilderSchemaColumnMetadata,
                                                                 requestedDataTypeFilter As String) As Boolean
        Dim filter = (If(requestedDataTypeFilter, "")).Trim().ToLowerInvariant()
        ' An empty filter keeps every column.
        If String.IsNullOrWhiteSpace(filter) Then Return True
        If column Is Nothing Then Return False

        Dim dataType = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(column.DataType)
        Select Case filter
            Case "date"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.Date OrElse column.LogicalType = ReportBuilderLogicalTypeKind.DateTime OrElse
                       dataType.Contains("DATE") OrElse dataType.Contains("TIMESTAMP")
            Case "datetime"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.DateTime OrElse
                       dataType.Contains("DATETIME") OrElse dataType.Contains("TIMESTAMP")
            Case "time"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.Time OrElse dataType.Contains("TIME")
            Case "temporal"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.Date OrElse
                       column.LogicalType = ReportBuilderLogicalTypeKind.DateTime OrElse
                       column.LogicalType = ReportBuilderLogicalTypeKind.Time OrElse
                       dataType.Contains("DATE") OrElse dataType.Contains("TIME") OrElse dataType.Contains("TIMESTAMP")
            ' NUM covers both NUMERIC and NUMBER, and INT also catches names such as BIGINT.
            Case "numeric"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.Integer OrElse column.LogicalType = ReportBuilderLogicalTypeKind.Decimal OrElse
                       dataType.Contains("INT") OrElse dataType.Contains("NUM") OrElse dataType.Contains("DECIMAL") OrElse
                       dataType.Contains("NUMBER") OrElse dataType.Contains("FLOAT") OrElse dataType.Contains("DOUBLE")
            Case "text"
                Return column.LogicalType = ReportBuilderLogicalTypeKind.String OrElse dataType.Contains("CHAR") OrElse dataType.Contains("TEXT") OrElse dataType.Contains("STRING")
        End Select

        ' An unrecognized filter value keeps the column.
        Return True
    End Function

    ''' <summary>
    ''' Replaces the context's LastSchemaResultSet outright. Rows are deduped per case-insensitive
    ''' table|column key, keeping the highest confidence and the first such row on ties.
    ''' ReturnedColumnCount counts rows after deduplication. A negative catalog count is stored as
    ''' 0. context.WorkingContext must already exist, which the Capture methods ensure before
    ''' calling.
    ''' </summary>
    Private Shared Sub SetLastSchemaResultSet(context As ReportBuilderRequestContext,
                                              sourceStage As String,
                                              requestText As String,
                                              searchBasis As String,
                                              scopeSummary As String,
                                              complete As Boolean,
                                              catalogColumnCount As Integer,
                                              schemaFingerprint As String,
                                              columns As IEnumerable(Of ReportBuilderSchemaResultColumn),
                                              Optional columnSelectionMode As String = "")
        If context Is Nothing Then Exit Sub

        Dim dedupedColumns = (If(columns, Enumerable.Empty(Of ReportBuilderSchemaResultColumn)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso Not String.IsNullOrWhiteSpace(item.ColumnName)).
            GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First())).
            ToList()
        context.WorkingContext.LastSchemaResultSet = New ReportBuilderSchemaResultSet With {
            .SourceStage = (If(sourceStage, "")).Trim(),
            .RequestText = (If(requestText, "")).Trim(),
            .SearchBasis = (If(searchBasis, "")).Trim(),
            .ScopeSummary = (If(scopeSummary, "")).Trim(),
            .IsComplete = complete,
            .ReturnedColumnCount = dedupedColumns.Count,
            .CatalogColumnCount = Math.Max(0, catalogColumnCount),
            .SourceRequestRevision = ResolveLatestUserRequestRevision(context),
            .SchemaFingerprint = (If(schemaFingerprint, "")).Trim(),
            .ColumnSelectionMode = (If(columnSelectionMode, "")).Trim(),
            .UpdatedAtUtc = DateTime.UtcNow,
            .Columns = dedupedColumns
        }
    End Sub
#End Region

#Region "Schema Lookup Working State"
    ''' <summary>
    ''' Collects the user wordings that should map to a match. These are its matched term plus any
    ''' comma-separated tokens after "Local token match:" in its reason, up to the end of the
    ''' reason. For example, "Local token match: cust, customer id" adds cust and customer id.
    ''' Lookup terms are searched only when both sources give nothing.
    ''' </summary>
    Private Shared Function ResolveSchemaLookupMappingLabels(match As SchemaLookupResolvedMatch,
                                                             lookupTerms As List(Of SchemaLookupTerm)) As List(Of String)
        Dim labels As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(match?.MatchedTerm) Then
            labels.Add(match.MatchedTerm.Trim())
        End If

        Dim reason = If(match?.Reason, "")
        Dim localTokenPrefix = "Local token match:"
        Dim localTokenIndex = reason.IndexOf(localTokenPrefix, StringComparison.OrdinalIgnoreCase)
        If localTokenIndex >= 0 Then
            For Each tokenValue In reason.Substring(localTokenIndex + localTokenPrefix.Length).
                Trim().
                Split(","c)
                Dim normalizedToken = tokenValue.Trim()
                If Not String.IsNullOrWhiteSpace(normalizedToken) Then
                    labels.Add(normalizedToken)
                End If
            Next
        End If

        If labels.Count = 0 AndAlso lookupTerms IsNot Nothing Then
            ' Missing candidate parts interpolate as empty text.
            Dim searchableText = $"{match?.Candidate?.TableName} {match?.Candidate?.ColumnName} {match?.Candidate?.Description}"
            ' Substring test on table name, column name and description together. A term such as
            ' id matches any of them containing those letters.
            For Each term As SchemaLookupTerm In lookupTerms
                If term IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(term.Term) AndAlso
                   searchableText.IndexOf(term.Term.Trim(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                    labels.Add(term.Term.Trim())
                End If
            Next
        End If

        ' The result may be empty, and the caller then falls back to the column name.
        Return labels.
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Upserts one label-to-column mapping, identified by normalized label, table and column. An
    ''' existing entry is reactivated with its superseded fields cleared, while data type,
    ''' description, source and timestamp are overwritten. Confidence is never lowered: an entry at
    ''' 80 refreshed with 60 stays at 80.
    ''' </summary>
    Private Shared Sub UpsertWorkingSchemaMapping(working As ReportBuilderWorkingContext,
                                                  userLabel As String,
                                                  tableKey As String,
                                                  columnName As String,
                                                  dataType As String,
                                                  description As String,
                                                  confidence As Integer,
                                                  sourceStage As String,
                                                  context As ReportBuilderRequestContext,
                                                  schemaFingerprint As String)
        If working Is Nothing OrElse
           String.IsNullOrWhiteSpace(tableKey) OrElse
           String.IsNullOrWhiteSpace(columnName) Then
            Exit Sub
        End If

        ' A missing list is created so the first mapping can be stored.
        If working.ResolvedSchemaMappings Is Nothing Then
            working.ResolvedSchemaMappings = New List(Of ReportBuilderResolvedSchemaMapping)()
        End If

        ' A blank label falls back to the column name, so every mapping has a label.
        Dim normalizedLabel = If(String.IsNullOrWhiteSpace(userLabel), columnName.Trim(), userLabel.Trim())
        Dim normalizedLabelKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(normalizedLabel)
        ' Matching on the normalized label lets wordings that normalize to the same token share
        ' one entry per column.
        Dim mapping = working.ResolvedSchemaMappings.
            FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                          String.Equals(item.NormalizedLabel, normalizedLabelKey, StringComparison.OrdinalIgnoreCase) AndAlso
                                          String.Equals(item.TableKey, tableKey, StringComparison.OrdinalIgnoreCase) AndAlso
                                          String.Equals(item.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
        If mapping Is Nothing Then
            mapping = New ReportBuilderResolvedSchemaMapping()
            working.ResolvedSchemaMappings.Add(mapping)
        End If

        mapping.UserLabel = normalizedLabel
        mapping.NormalizedLabel = normalizedLabelKey
        mapping.TableKey = tableKey.Trim()
        mapping.ColumnName = columnName.Trim()
        mapping.DataType = (If(dataType, "")).Trim()
        mapping.Description = (If(description, "")).Trim()
        mapping.Confidence = Math.Max(mapping.Confidence, confidence)
        mapping.MappingStatus = "active"
        mapping.SupersededByLabel = ""
        mapping.SupersededByTableKey = ""
        mapping.SupersededByColumnName = ""
        mapping.SupersededReason = ""
        mapping.SourceStage = (If(sourceStage, "")).Trim()
        mapping.SourceRequestRevision = ResolveLatestUserRequestRevision(context)
        mapping.SchemaFingerprint = (If(schemaFingerprint, "")).Trim()
        mapping.UpdatedAtUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Upserts one active table-scope entry per table key, compared case-insensitively. Each call
    ''' overwrites stage, reason, revision, fingerprint and timestamp, so the last call for a table
    ''' decides its stored reason.
    ''' </summary>
    Private Shared Sub UpsertWorkingTableScope(working As ReportBuilderWorkingContext,
                                               tableKey As String,
                                               sourceStage As String,
                                               sourceReason As String,
                                               context As ReportBuilderRequestContext,
                                               schemaFingerprint As String)
        If working Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) Then
            Exit Sub
        End If

        ' A missing list is created so the first scope can be stored.
        If working.ResolvedTableScope Is Nothing Then
            working.ResolvedTableScope = New List(Of ReportBuilderResolvedTableScope)()
        End If

        Dim scope = working.ResolvedTableScope.
            FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                          String.Equals(item.TableKey, tableKey, StringComparison.OrdinalIgnoreCase))
        If scope Is Nothing Then
            scope = New ReportBuilderResolvedTableScope()
            working.ResolvedTableScope.Add(scope)
        End If

        scope.TableKey = tableKey.Trim()
        scope.ScopeStatus = "active"
        scope.SourceStage = (If(sourceStage, "")).Trim()
        scope.SourceReason = (If(sourceReason, "")).Trim()
        scope.SourceRequestRevision = ResolveLatestUserRequestRevision(context)
        scope.SchemaFingerprint = (If(schemaFingerprint, "")).Trim()
        scope.UpdatedAtUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Reads the chat's latest user request revision from the chat registry. It returns 0 when
    ''' there is no chat id or no registered chat.
    ''' </summary>
    Private Shared Function ResolveLatestUserRequestRevision(context As ReportBuilderRequestContext) As Long
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Return 0

        Dim registryContext As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(context.ChatId, registryContext) AndAlso registryContext IsNot Nothing Then
            Return registryContext.LatestUserRequestRevision
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Treats the request as query-building when any of four routing signals is present. These are
    ''' a query action, an SQL edit kind, a build_query or modify_current_sql workflow path, or a
    ''' resolved intent of query. Only then may lookup results become active scope and mappings.
    ''' </summary>
    Private Shared Function ShouldPromoteSchemaLookupToActiveState(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False
        ' Action and edit kind count only when set to something other than blank or "none".
        If Not IsNoneAction(If(context.QueryAction, "").Trim()) Then Return True
        If Not IsNoneAction(If(context.CurrentSqlEditKind, "").Trim()) Then Return True

        Dim workflowPath = If(context.Trace?.Routing?.WorkflowPath, "").Trim()
        If String.Equals(workflowPath, "build_query", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(workflowPath, "modify_current_sql", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(If(context.Trace?.Routing?.ResolvedIntent, "").Trim(), "query", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Blank text and "none", in any case, both mean no action.
    ''' </summary>
    Private Shared Function IsNoneAction(value As String) As Boolean
        Dim normalized As String = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes one policy event describing whether a capture was promoted and the routing signals
    ''' behind that choice. Counts are clamped at zero. Nothing is logged without a chat id.
    ''' </summary>
    Private Shared Sub LogSchemaLookupCapturePolicy(context As ReportBuilderRequestContext,
                                                    sourceStage As String,
                                                    promotedToActiveState As Boolean,
                                                    matchedItemCount As Integer,
                                                    retainedColumnCount As Integer,
                                                    reasonCode As String)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then Exit Sub

        BridgitChatLogger.LogEvent(
            context.ChatId,
            "reportbuilder.schema_lookup_capture_policy",
            New With {
                .SourceStage = If(sourceStage, "").Trim(),
                .PromotedToActiveState = promotedToActiveState,
                .MatchedItemCount = Math.Max(0, matchedItemCount),
                .RetainedColumnCount = Math.Max(0, retainedColumnCount),
                .QueryAction = If(context.QueryAction, "").Trim(),
                .CurrentSqlEditKind = If(context.CurrentSqlEditKind, "").Trim(),
                .WorkflowPath = If(context.Trace?.Routing?.WorkflowPath, "").Trim(),
                .ResolvedIntent = If(context.Trace?.Routing?.ResolvedIntent, "").Trim(),
                .ReasonCode = If(reasonCode, "").Trim()
            },
            context.ConnectionName,
            BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Collapses whitespace runs to single spaces and trims. Text over maxLength keeps its first
    ''' maxLength - 3 characters, loses any trailing space, and ends with "...". With maxLength 10,
    ''' "abcdefghijklmn" becomes "abcdefg...". maxLength must be at least 3 whenever the text is
    ''' longer, or the Substring length goes negative and throws.
    ''' </summary>
    Private Shared Function TrimForPrompt(text As String, maxLength As Integer) As String
        Dim value = Regex.Replace(If(text, ""), "\s+", " ").Trim()
        If value.Length <= maxLength Then Return value
        Return value.Substring(0, maxLength - 3).TrimEnd() & "..."
    End Function

#End Region

End Class
