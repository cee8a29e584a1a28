' Decides which remembered schema mappings and table scopes stay relevant for the current
' report-builder turn, and builds a text summary of the schema evidence the model asked for. Key
' sets built from the current SQL state's tables and projections feed the two relevance checks.
' Those checks try current-query matches first, then prior-result matches, then
' reference-identifier matches. The evidence helpers flatten the model's evidence arrays, index
' lookup matches by token, add matches from selected table columns, and render requested, matched
' and missing identifiers as CRLF-joined lines. Every member is shared and none keeps state
' between calls.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    ''' <summary>
    ''' Collects the current query's table names into a case-insensitive set, both trimmed as
    ''' written and through AddNormalizedSchemaStateReference. A missing context, SQL state or table
    ''' list yields an empty set, never null.
    ''' </summary>
    Private Shared Function BuildCurrentSqlTableKeySet(workingContext As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If workingContext?.CurrentSqlState?.CurrentQueryTables Is Nothing Then Return keys

        For Each tableName In workingContext.CurrentSqlState.CurrentQueryTables
            ' Blank entries are skipped so an empty key never enters the set.
            If String.IsNullOrWhiteSpace(tableName) Then Continue For
            keys.Add(tableName.Trim())
            AddNormalizedSchemaStateReference(keys, tableName)
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Uses the same null handling as the table set; each projection adds whatever identifiers
    ''' AddSchemaStateReferenceIdentifiers extracts into a case-insensitive set.
    ''' </summary>
    Private Shared Function BuildCurrentSqlProjectionIdentifierSet(workingContext As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If workingContext?.CurrentSqlState?.CurrentQueryProjections Is Nothing Then Return keys

        For Each projection In workingContext.CurrentSqlState.CurrentQueryProjections
            AddSchemaStateReferenceIdentifiers(keys, projection)
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Tests run from strongest to weakest evidence and return on the first hit: current SQL
    ''' tables, current projections, prior result set, then reference identifiers. For example,
    ''' table "dbo.Orders" with column "Total" is kept at once if the current table set holds
    ''' "dbo.Orders".
    ''' </summary>
    Private Shared Function IsWorkingSchemaMappingRelevantToCurrentTurn(
        mapping As ReportBuilderResolvedSchemaMapping,
        considerActiveState As Boolean,
        includePriorSchemaResultSet As Boolean,
        priorSchemaResultSet As ReportBuilderSchemaResultSet,
        referenceIdentifiers As HashSet(Of String),
        currentSqlTables As HashSet(Of String),
        currentSqlProjectionIdentifiers As HashSet(Of String)) As Boolean
        If mapping Is Nothing Then Return False

        Dim tableKey = (If(mapping.TableKey, "")).Trim()
        Dim columnName = (If(mapping.ColumnName, "")).Trim()
        ' A mapping that lacks a table or a column is never relevant, whatever the other inputs
        ' say.
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False

        ' Contains uses the set's own comparer, so case is ignored only when the caller built the
        ' set that way, as BuildCurrentSqlTableKeySet does.
        If currentSqlTables IsNot Nothing AndAlso currentSqlTables.Contains(tableKey) Then
            Return True
        End If

        ' Both the bare column and the qualified form are normalized and tried, e.g. "Total" and
        ' "dbo.Orders.Total".
        If currentSqlProjectionIdentifiers IsNot Nothing AndAlso
           (currentSqlProjectionIdentifiers.Contains(NormalizeIdentifier(columnName)) OrElse
            currentSqlProjectionIdentifiers.Contains(NormalizeIdentifier($"{tableKey}.{columnName}"))) Then
            Return True
        End If

        ' When the prior result set is included, any mapping produced by schema lookup is kept
        ' even if that set's columns don't list it.
        If includePriorSchemaResultSet AndAlso IsSchemaLookupSourceStage(mapping.SourceStage) Then
            Return True
        End If

        If includePriorSchemaResultSet AndAlso IsSchemaMappingInPriorResultSet(mapping, priorSchemaResultSet) Then
            Return True
        End If

        ' Every check below needs reference identifiers, so a null or empty set ends the test as
        ' not relevant.
        If referenceIdentifiers Is Nothing OrElse referenceIdentifiers.Count = 0 Then Return False

        Dim userLabel = (If(mapping.UserLabel, "")).Trim()
        If Not String.IsNullOrWhiteSpace(userLabel) AndAlso referenceIdentifiers.Contains(NormalizeIdentifier(userLabel)) Then
            Return True
        End If

        If referenceIdentifiers.Contains(NormalizeIdentifier(columnName)) OrElse
           referenceIdentifiers.Contains(NormalizeIdentifier($"{tableKey}.{columnName}")) Then
            Return True
        End If

        ' A match on the table name alone counts only when active state is considered and the
        ' mapping did not come from schema lookup. Lookup-sourced mappings therefore need a label
        ' or column match.
        Return considerActiveState AndAlso Not IsSchemaLookupSourceStage(mapping.SourceStage) AndAlso
               referenceIdentifiers.Contains(NormalizeIdentifier(tableKey))
    End Function

    ''' <summary>
    ''' Compares the trimmed table and column, ignoring case, against each prior column and skips
    ''' null or blank columns. A null result set or column list means no match.
    ''' </summary>
    Private Shared Function IsSchemaMappingInPriorResultSet(
        mapping As ReportBuilderResolvedSchemaMapping,
        priorSchemaResultSet As ReportBuilderSchemaResultSet) As Boolean
        If mapping Is Nothing OrElse priorSchemaResultSet?.Columns Is Nothing Then Return False

        Dim tableKey = (If(mapping.TableKey, "")).Trim()
        Dim columnName = (If(mapping.ColumnName, "")).Trim()
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False

        Return priorSchemaResultSet.Columns.Any(
            Function(column) column IsNot Nothing AndAlso
                             Not String.IsNullOrWhiteSpace(column.TableKey) AndAlso
                             Not String.IsNullOrWhiteSpace(column.ColumnName) AndAlso
                             String.Equals(column.TableKey.Trim(), tableKey, StringComparison.OrdinalIgnoreCase) AndAlso
                             String.Equals(column.ColumnName.Trim(), columnName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Follows the same order as the mapping check but for whole tables: current SQL tables, then
    ''' the full key, then the short name. For "dbo.Orders" that is "dbo.Orders" and then "Orders".
    ''' </summary>
    Private Shared Function IsWorkingTableScopeRelevantToCurrentTurn(
        scope As ReportBuilderResolvedTableScope,
        considerActiveState As Boolean,
        referenceIdentifiers As HashSet(Of String),
        currentSqlTables As HashSet(Of String)) As Boolean
        If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then Return False

        Dim tableKey = scope.TableKey.Trim()
        If currentSqlTables IsNot Nothing AndAlso currentSqlTables.Contains(tableKey) Then
            Return True
        End If

        If referenceIdentifiers Is Nothing OrElse referenceIdentifiers.Count = 0 Then Return False

        If referenceIdentifiers.Contains(NormalizeIdentifier(tableKey)) Then
            Return True
        End If

        ' Splitting on dots keeps the last segment, so a key without a dot is simply tested again
        ' as itself.
        Dim shortName = tableKey.Split("."c).LastOrDefault()
        If Not String.IsNullOrWhiteSpace(shortName) AndAlso referenceIdentifiers.Contains(NormalizeIdentifier(shortName)) Then
            Return True
        End If

        ' Reaching here means references exist but none named this table; the scope is still kept
        ' when active state counts and it did not come from schema lookup.
        Return considerActiveState AndAlso Not IsSchemaLookupSourceStage(scope.SourceStage)
    End Function

    ''' <summary>
    ''' Builds an identity key of the form "label|table|column". The label goes through
    ''' NormalizeIdentifier, but table and column are only trimmed, so keys that differ in table or
    ''' column case stay distinct. A null mapping gives an empty string.
    ''' </summary>
    Private Shared Function BuildSchemaMappingKey(mapping As ReportBuilderResolvedSchemaMapping) As String
        If mapping Is Nothing Then Return ""
        Return $"{NormalizeIdentifier(mapping.UserLabel)}|{(If(mapping.TableKey, "")).Trim()}|{(If(mapping.ColumnName, "")).Trim()}"
    End Function

    Private Shared Function IsSchemaLookupSourceStage(sourceStage As String) _
        As Boolean
        ' The prefix test runs after trimming and ignores case, so "Schema_Lookup_retry" counts
        ' while a null or blank stage does not.
        Return (If(sourceStage, "")).Trim().StartsWith("schema_lookup", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Emits one structured event with the selection counts and routing context. Null strings are
    ''' logged as empty, and nothing is logged without a chat id or a selection.
    ''' </summary>
    Private Shared Sub LogSchemaStateRelevanceDecision(
        context As ReportBuilderRequestContext,
        selection As ActiveWorkingSchemaStateSelection,
        includePriorSchemaResultSet As Boolean,
        consideredActiveState As Boolean)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) OrElse selection Is Nothing Then Return
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.schema_state_relevance_decision", New With {
                .include_prior_schema_result_set = includePriorSchemaResultSet,
                .considered_active_state = consideredActiveState,
                .selected_mapping_count = selection.MappingKeys.Count,
                .selected_table_count = selection.TableKeys.Count,
                .omitted_mapping_count = selection.OmittedMappingCount,
                .omitted_table_scope_count = selection.OmittedTableScopeCount,
                .query_action = (If(context.QueryAction, "")).Trim(),
                .current_sql_edit_kind = (If(context.CurrentSqlEditKind, "")).Trim(),
                .pending_state_target = (If(context.Trace?.Routing?.PendingStateTarget, "")).Trim(),
                .reason = (If(selection.Reason, "")).Trim()
            }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' True when at least one of the six arrays holds a non-blank value; the Tables array counts
    ''' here.
    ''' </summary>
    Private Shared Function HasModelDeclaredSchemaEvidence(evidenceNeeds As ReportBuilderEvidenceNeeds) As Boolean
        If evidenceNeeds Is Nothing Then Return False

        Return HasAnyEvidenceValues(evidenceNeeds.Fields) OrElse
               HasAnyEvidenceValues(evidenceNeeds.Tables) OrElse
               HasAnyEvidenceValues(evidenceNeeds.Filters) OrElse
               HasAnyEvidenceValues(evidenceNeeds.Outputs) OrElse
               HasAnyEvidenceValues(evidenceNeeds.Joins) OrElse
               HasAnyEvidenceValues(evidenceNeeds.CurrentSqlDependencies)
    End Function

    Private Shared Function HasAnyEvidenceValues(values As IEnumerable(Of String)) As Boolean
        Return values IsNot Nothing AndAlso values.Any(Function(value) Not String.IsNullOrWhiteSpace(value))
    End Function

    ''' <summary>
    ''' Joins the remaining values with spaces, treating null arrays as empty. The Tables array is
    ''' not part of this text, and values flagged by IsAdvancedQueryExpressionReference are dropped.
    ''' </summary>
    Private Shared Function BuildModelDeclaredSchemaEvidenceText(evidenceNeeds As ReportBuilderEvidenceNeeds) As String
        If evidenceNeeds Is Nothing Then Return ""

        Return String.Join(" ",
                           {evidenceNeeds.Fields,
                            evidenceNeeds.Filters,
                            evidenceNeeds.Outputs,
                            evidenceNeeds.Joins,
                            evidenceNeeds.CurrentSqlDependencies}.
                               SelectMany(Function(values) If(values, New List(Of String))).
                               Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso
                                                    Not ReportBuilderCurrentOutputContinuityContractService.IsAdvancedQueryExpressionReference(value))).
                        Trim()
    End Function
    ''' <summary>
    ''' Returns an empty string when nothing was declared, so callers can omit the section.
    ''' Otherwise it lists the requested identifiers, their local table.column matches, and those
    ''' with no key in the match index.
    ''' </summary>
    Private Shared Function BuildModelDeclaredSchemaEvidenceLookupSummary(
        evidenceNeeds As ReportBuilderEvidenceNeeds,
        modelEvidenceMatches As IEnumerable(Of SchemaSelectionDecision),
        Optional selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata) = Nothing) As String
        If evidenceNeeds Is Nothing OrElse Not HasModelDeclaredSchemaEvidence(evidenceNeeds) Then Return ""

        Dim requestedIdentifiers = BuildModelDeclaredSchemaEvidenceIdentifiers(evidenceNeeds)
        ' Keys ignore case, and AddEvidenceLookupMatch files each matched token under every lookup
        ' key derived from it, so one decision can appear under several keys.
        Dim matchesByToken As New Dictionary(Of String, List(Of SchemaSelectionDecision))(StringComparer.OrdinalIgnoreCase)

        For Each match In If(modelEvidenceMatches, Enumerable.Empty(Of SchemaSelectionDecision)())
            If match Is Nothing Then Continue For
            For Each matchedToken In If(match.MatchedTokens, New List(Of String))
                AddEvidenceLookupMatch(matchesByToken, matchedToken, match)
            Next
        Next

        ' Selected-table matches must be merged before rendering, so their column hits appear as
        ' local matches and take those identifiers out of the missing list.
        AddSelectedTableEvidenceMatches(matchesByToken, requestedIdentifiers, selectedTables)

        Dim lines As New List(Of String) From {
            "Model-declared schema evidence lookup:",
            "- Source: Intent Agent evidence arrays; local schema catalog was queried for these exact identifiers before broad schema expansion."
        }

        If requestedIdentifiers.Count > 0 Then
            lines.Add("- Requested schema identifiers: " &
                      String.Join(", ", requestedIdentifiers.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)))
        End If

        Dim matchedLines As New List(Of String)
        ' Identifiers are sorted case-insensitively for stable output; an identifier whose matches
        ' all lack a table or column gets no line.
        For Each identifier In requestedIdentifiers.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)
            Dim matches = ResolveEvidenceLookupMatches(matchesByToken, identifier)

            Dim matchLabels = matches.
                    Where(Function(match) match IsNot Nothing AndAlso
                                      Not String.IsNullOrWhiteSpace(match.TableKey) AndAlso
                                      Not String.IsNullOrWhiteSpace(match.ColumnName)).
                    Select(Function(match) $"{match.TableKey}.{match.ColumnName}").
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).
                    ToList()
            If matchLabels.Count > 0 Then
                matchedLines.Add("  - " & identifier & ": " & String.Join(", ", matchLabels))
            End If
        Next

        If matchedLines.Count > 0 Then
            lines.Add("- Local matches:")
            lines.AddRange(matchedLines)
        End If

        ' An identifier counts as missing when its exact text, compared ignoring case, is not a
        ' key of the index; ResolveEvidenceLookupMatches plays no part in this test.
        Dim missingIdentifiers = requestedIdentifiers.
            Where(Function(identifier) Not matchesByToken.ContainsKey(identifier)).
            OrderBy(Function(identifier) identifier, StringComparer.OrdinalIgnoreCase).
            ToList()
        If missingIdentifiers.Count > 0 Then
            lines.Add("- Not found in local schema lookup: " & String.Join(", ", missingIdentifiers))
        End If

        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Lists are created on demand, one per lookup key. Within a key, a decision whose table and
    ''' column already match an entry under SchemaMappingReferenceMatches is not added again.
    ''' </summary>
    Private Shared Sub AddEvidenceLookupMatch(
        matchesByToken As Dictionary(Of String, List(Of SchemaSelectionDecision)),
        token As String,
        match As SchemaSelectionDecision)
        If matchesByToken Is Nothing OrElse String.IsNullOrWhiteSpace(token) OrElse match Is Nothing Then Return

        For Each key In BuildEvidenceLookupKeys(token)
            Dim matches As List(Of SchemaSelectionDecision) = Nothing
            If Not matchesByToken.TryGetValue(key, matches) Then
                matches = New List(Of SchemaSelectionDecision)
                matchesByToken(key) = matches
            End If
            If Not matches.Any(Function(existing) SchemaMappingReferenceMatches(existing, match.TableKey, match.ColumnName)) Then
                matches.Add(match)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cross-checks each requested identifier against every named column of every selected table
    ''' with a key, and files each overlap as a new decision.
    ''' </summary>
    Private Shared Sub AddSelectedTableEvidenceMatches(
        matchesByToken As Dictionary(Of String, List(Of SchemaSelectionDecision)),
        requestedIdentifiers As IEnumerable(Of String),
        selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata))
        If matchesByToken Is Nothing OrElse requestedIdentifiers Is Nothing OrElse selectedTables Is Nothing Then Return

        ' Each requested identifier's keys are computed once, before the column loops; identifiers
        ' that yield no keys cannot match and are dropped.
        Dim requestedKeySets = requestedIdentifiers.
            Where(Function(identifier) Not String.IsNullOrWhiteSpace(identifier)).
            Select(Function(identifier) New With {.Display = identifier.Trim(), .Keys = BuildEvidenceLookupKeys(identifier)}).
            Where(Function(item) item.Keys.Count > 0).
            ToList()
        If requestedKeySets.Count = 0 Then Return

        For Each table In selectedTables.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key))
            For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)).
                Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name))

                ' Column keys come from NormalizedName when present, otherwise from Name, and
                ' Name's keys are always added, so either spelling can match.
                Dim columnKeys = BuildEvidenceLookupKeys(If(String.IsNullOrWhiteSpace(column.NormalizedName), column.Name, column.NormalizedName))
                columnKeys.UnionWith(BuildEvidenceLookupKeys(column.Name))
                If columnKeys.Count = 0 Then Continue For

                For Each requested In requestedKeySets
                    If requested.Keys.Overlaps(columnKeys) Then
                        ' The new decision is filed under the requested display text. Primary keys
                        ' get the Identifier role and confidence 100; other columns get
                        ' ClassifyColumnRole and confidence 90.
                        AddEvidenceLookupMatch(matchesByToken, requested.Display, New SchemaSelectionDecision With {
                            .TableKey = table.Key,
                            .ColumnName = column.Name,
                            .ColumnRole = If(column.IsPrimaryKey, SchemaColumnRole.Identifier, ClassifyColumnRole(column)),
                            .Reason = "selected_table_column_match",
                            .MatchedTokens = New List(Of String) From {requested.Display, column.Name, column.NormalizedName},
                            .Confidence = If(column.IsPrimaryKey, 100, 90),
                            .SourcePhrase = requested.Display
                        })
                    End If
                Next
            Next
        Next
    End Sub

End Class
