' Narrows schema context to what the current SQL and the latest request name explicitly.
' SelectCurrentSqlTableMatches resolves tables through the SQL's source alias map.
' SelectCurrentSqlScopedColumnMatches uses those tables, or the alias map when none are passed, to
' turn qualified column references and explicit identifiers in the SQL into column decisions at
' confidence 120, one per table and column. ProtectPrimaryKeyColumns fills a shared per-table set
' of forced column names in the form IsForcedColumnMatch tests. ExtractRelationshipHintIdentifiers
' and SelectStrictExplicitTableMatches pull identifiers out of free text.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Mutates forcedColumnNamesByTable in place. When relationshipContextRequired is set, every
    ''' selected table is protected; otherwise only tables found in the current SQL or the protected
    ''' target set are. Each primary key name is added in up to three spellings (raw,
    ''' NormalizeIdentifier, NormalizedName), so a lookup by either Name or NormalizedName finds it.
    ''' </summary>
    Private Shared Sub ProtectPrimaryKeyColumns(
        selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        forcedColumnNamesByTable As Dictionary(Of String, HashSet(Of String)),
        currentSqlTableKeys As HashSet(Of String),
        protectedTargetTableKeys As HashSet(Of String),
        relationshipContextRequired As Boolean)

        ' A null key set is not a reason to return; it just counts as containing nothing.
        If selectedTables Is Nothing OrElse forcedColumnNamesByTable Is Nothing Then Return

        For Each table In selectedTables.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key))
            Dim shouldProtect As Boolean =
                If(relationshipContextRequired,
                   True,
                   (currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(table.Key)) OrElse
                   (protectedTargetTableKeys IsNot Nothing AndAlso protectedTargetTableKeys.Contains(table.Key)))
            If Not shouldProtect Then Continue For

            Dim columnNames As HashSet(Of String) = Nothing
            ' A missing entry gets a new case-insensitive set. An existing set keeps its own
            ' comparer and earlier contents and is only added to.
            If Not forcedColumnNamesByTable.TryGetValue(table.Key, columnNames) Then
                columnNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                forcedColumnNamesByTable(table.Key) = columnNames
            End If

            ' A null Columns list is treated as empty, so a protected table without primary keys
            ' is still registered with an empty set.
            For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).
                Where(Function(item) item IsNot Nothing AndAlso item.IsPrimaryKey AndAlso Not String.IsNullOrWhiteSpace(item.Name))

                columnNames.Add(column.Name)
                columnNames.Add(NormalizeIdentifier(column.Name))
                If Not String.IsNullOrWhiteSpace(column.NormalizedName) Then
                    columnNames.Add(column.NormalizedName)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs two regex passes over free text and returns normalized identifiers of three or more
    ''' characters that are not stop words. Both passes also require
    ''' IsLikelyExplicitSchemaIdentifier to accept the raw token.
    ''' </summary>
    Private Shared Function ExtractRelationshipHintIdentifiers(value As String) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim text As String = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then Return identifiers

        ' Singleline mode lets a hint span lines. The lazy gap stops at the first connector word
        ' within 120 characters after the relationship word, and the next 160 characters are
        ' scanned for tokens. For "join orders by customer_id", "join" and "by" match and the tail
        ' " customer_id" is tokenized.
        For Each hintMatch As Match In Regex.Matches(text, "(?is)\b(?:join|joins|joined|joining|relate|relates|related|relationship|key)\b.{0,120}?\b(?:on|by|using|between|field|fields?|key|keys?)\b(?<tail>.{0,160})")
            For Each tokenMatch As Match In IdentifierTokenPattern.Matches(hintMatch.Groups("tail").Value)
                If Not IsLikelyExplicitSchemaIdentifier(tokenMatch.Value) Then Continue For

                Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(tokenMatch.Value)
                If normalized.Length < 3 OrElse CommonSchemaStopWords.Contains(normalized) Then Continue For
                identifiers.Add(normalized)
            Next
        Next

        ' Multiline mode makes ^ match each line start, and dot does not cross lines. For example,
        ' "The join is CustomerId" captures CustomerId as the identifier after "is".
        For Each idMatch As Match In Regex.Matches(text, "(?im)^\s*(?:the\s+)?join\b.*?\b(?:is|=|:)\s*(?<identifier>[A-Za-z][A-Za-z0-9_]*)")
            Dim rawIdentifier As String = idMatch.Groups("identifier").Value
            If Not IsLikelyExplicitSchemaIdentifier(rawIdentifier) Then Continue For

            Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(rawIdentifier)
            If normalized.Length < 3 OrElse CommonSchemaStopWords.Contains(normalized) Then Continue For
            identifiers.Add(normalized)
        Next

        Return identifiers
    End Function

    ''' <summary>
    ''' Returns False for an empty set. Case sensitivity follows whatever comparer the set was built
    ''' with.
    ''' </summary>
    Private Shared Function IsForcedColumnMatch(column As ReportBuilderSchemaColumnMetadata, forcedColumnNames As HashSet(Of String)) As Boolean
        If column Is Nothing OrElse forcedColumnNames Is Nothing OrElse forcedColumnNames.Count = 0 Then Return False
        Return forcedColumnNames.Contains(column.Name) OrElse forcedColumnNames.Contains(column.NormalizedName)
    End Function

    ''' <summary>
    ''' The alias map can hold several aliases for one table. Grouping by Key keeps one entry per
    ''' table, and sorting by key gives a stable order.
    ''' </summary>
    Private Shared Function SelectCurrentSqlTableMatches(
        catalog As ReportBuilderSchemaCatalog,
        currentSql As String) As List(Of ReportBuilderSchemaTableMetadata)

        If catalog Is Nothing OrElse String.IsNullOrWhiteSpace(currentSql) Then Return New List(Of ReportBuilderSchemaTableMetadata)()
        Return BuildSqlSourceAliasMap(catalog, currentSql).Values _
            .Where(Function(table) table IsNot Nothing) _
            .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Builds column decisions from the current SQL, each tagged "current_sql_dependency", with at
    ''' most one decision per table and column.
    ''' </summary>
    Private Shared Function SelectCurrentSqlScopedColumnMatches(
        catalog As ReportBuilderSchemaCatalog,
        currentSql As String,
        currentSqlTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        suppressedIdentifiers As HashSet(Of String)) As List(Of SchemaSelectionDecision)

        Dim matches As New List(Of SchemaSelectionDecision)()
        If catalog Is Nothing OrElse String.IsNullOrWhiteSpace(currentSql) Then Return matches

        Dim aliasMap As Dictionary(Of String, ReportBuilderSchemaTableMetadata) = BuildSqlSourceAliasMap(catalog, currentSql)
        Dim candidateTables As List(Of ReportBuilderSchemaTableMetadata) = If(currentSqlTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
            .Where(Function(table) table IsNot Nothing) _
            .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()

        ' Falls back to the tables found in the SQL itself when the caller supplies no candidates.
        If candidateTables.Count = 0 AndAlso aliasMap.Count > 0 Then
            candidateTables = aliasMap.Values _
                .Where(Function(table) table IsNot Nothing) _
                .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()
        End If

        If candidateTables.Count = 0 Then Return matches

        ' Registers each candidate's Key, NormalizedKey and NormalizedTailKey as extra aliases.
        ' This lets qualifiers written as full table names resolve, not only aliases that
        ' BuildSqlSourceAliasMap found.
        For Each table In candidateTables
            AddSqlAliasMapEntry(aliasMap, table.Key, table)
            AddSqlAliasMapEntry(aliasMap, table.NormalizedKey, table)
            AddSqlAliasMapEntry(aliasMap, table.NormalizedTailKey, table)
        Next

        ' Item1 is the qualifier and Item2 the column. For "o.OrderDate", with o mapped to an
        ' orders table, a decision with qualified name "o.OrderDate" and confidence 120 is added.
        ' Unresolved qualifiers, suppressed names and unknown columns are skipped.
        For Each referencePair In ExtractQualifiedSqlColumnReferences(currentSql)
            Dim resolvedTable As ReportBuilderSchemaTableMetadata = Nothing
            Dim normalizedIdentifier As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(referencePair.Item1)
            If String.IsNullOrWhiteSpace(normalizedIdentifier) OrElse Not aliasMap.TryGetValue(normalizedIdentifier, resolvedTable) OrElse resolvedTable Is Nothing Then Continue For

            Dim qualifiedName As String = $"{referencePair.Item1}.{referencePair.Item2}"
            If IsSuppressedQualifiedColumn(resolvedTable.Key, referencePair.Item2, qualifiedName, suppressedIdentifiers) Then Continue For

            Dim resolvedColumn = FindSchemaColumnByIdentifier(resolvedTable, referencePair.Item2)
            If resolvedColumn Is Nothing Then Continue For
            matches.Add(BuildForcedColumnDecision(resolvedTable, resolvedColumn, qualifiedName, "current_sql_dependency", 120))
        Next

        ' The second pass matches explicit identifiers in the SQL against every column of the
        ' candidate tables. It overwrites the reason and raises confidence to at least 120, so
        ' both passes rank alike.
        Dim explicitIdentifiers As HashSet(Of String) = ExtractExplicitRequestIdentifierCandidates(currentSql)
        RemoveSuppressedIdentifiers(explicitIdentifiers, suppressedIdentifiers)
        If explicitIdentifiers.Count > 0 Then
            For Each table In candidateTables.Where(Function(item) item.Columns IsNot Nothing)
                For Each column In table.Columns.Where(Function(item) item IsNot Nothing)
                    Dim decision As SchemaSelectionDecision = ResolveExplicitColumnMatch(table, column, explicitIdentifiers)
                    If decision Is Nothing Then Continue For
                    decision.Reason = "current_sql_dependency"
                    decision.Confidence = Math.Max(decision.Confidence, 120)
                    matches.Add(decision)
                Next
            Next
        End If

        ' Keeps the highest-confidence decision for each TableKey|ColumnName. OrderByDescending is
        ' stable, so on a tie the qualified-reference decision, which was added first, wins.
        Return matches.
            Where(Function(decision) decision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decision.TableKey) AndAlso Not String.IsNullOrWhiteSpace(decision.ColumnName)).
            GroupBy(Function(decision) $"{decision.TableKey}|{decision.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(decision) decision.Confidence).First()).
            OrderBy(Function(decision) decision.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(decision) decision.ColumnName, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Compares only against NormalizedName, case-insensitively, and returns the first hit. A
    ''' column whose NormalizedName is null never matches.
    ''' </summary>
    Private Shared Function FindSchemaColumnByIdentifier(
        table As ReportBuilderSchemaTableMetadata,
        columnIdentifier As String) As ReportBuilderSchemaColumnMetadata

        If table Is Nothing OrElse table.Columns Is Nothing OrElse String.IsNullOrWhiteSpace(columnIdentifier) Then Return Nothing
        Dim normalizedColumnIdentifier As String = NormalizeIdentifier(columnIdentifier)
        Return table.Columns.FirstOrDefault(Function(item)
                                                If item Is Nothing Then Return False
                                                Return String.Equals(item.NormalizedName, normalizedColumnIdentifier, StringComparison.OrdinalIgnoreCase)
                                            End Function)
    End Function

    ''' <summary>
    ''' Returns an empty list when the catalog has no tables, the request is blank, or no
    ''' identifiers are extracted. Otherwise it returns the matching tables sorted by key.
    ''' </summary>
    Private Shared Function SelectStrictExplicitTableMatches(catalog As ReportBuilderSchemaCatalog, latestRequest As String) As List(Of ReportBuilderSchemaTableMetadata)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 OrElse String.IsNullOrWhiteSpace(latestRequest) Then Return New List(Of ReportBuilderSchemaTableMetadata)()
        Dim explicitIdentifiers As HashSet(Of String) = ExtractExplicitRequestIdentifierCandidates(latestRequest)
        If explicitIdentifiers.Count = 0 Then Return New List(Of ReportBuilderSchemaTableMetadata)()
        Return catalog.Tables _
            .Where(Function(table) IsStrictExplicitTableMatch(table, explicitIdentifiers)) _
            .OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

End Class
