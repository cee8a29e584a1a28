' Picks the schema tables and columns that must be forced into the report context, based on the
' wording of the user's request. There are two sources. Dotted table.column mentions in the
' request become decisions at confidence 120. Saved SQL sources judged relevant to the request
' first yield tables. Then, only inside those tables, they yield projected columns whose name or
' output alias the request mentions, at confidence 110. The column step takes the table step's
' result as input, so the table step must run first. Results are deduplicated ignoring case: by
' table key, or by table key and column name.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Private Shared Function SelectExplicitQualifiedColumnMatches(
        catalog As ReportBuilderSchemaCatalog,
        latestRequest As String,
        Optional suppressedIdentifiers As HashSet(Of String) = Nothing
    ) As List(Of SchemaSelectionDecision)

        Dim matches As New List(Of SchemaSelectionDecision)()
        ' A missing catalog, an empty catalog or a blank request yields an empty list rather than
        ' an error.
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 OrElse String.IsNullOrWhiteSpace(latestRequest) Then
            Return matches
        End If

        ' Matches two or three dotted segments. For example, "sum Orders.Total by
        ' dbo.Orders.Region" yields "Orders.Total" and "dbo.Orders.Region". After the first
        ' character of a segment, $ and # are allowed.
        For Each identifierMatch As Match In Regex.Matches(latestRequest, "\b(?<identifier>[A-Za-z_][A-Za-z0-9_$#]*(?:\.[A-Za-z_][A-Za-z0-9_$#]*){1,2})\b")
            Dim qualifiedIdentifier As String = If(identifierMatch.Groups("identifier").Value, "").Trim()
            If String.IsNullOrWhiteSpace(qualifiedIdentifier) Then
                Continue For
            End If

            Dim parts() As String = qualifiedIdentifier.
                Split({"."c}, StringSplitOptions.None).
                Select(Function(part) If(part, "").Trim()).
                Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
                ToArray()
            ' A table part and a column part are both needed, so a lone segment is skipped.
            If parts.Length < 2 Then
                Continue For
            End If

            ' The last segment is the column and the rest is the table request. For
            ' "dbo.Orders.Region", the column is "Region" and the table request is "dbo.Orders",
            ' which ResolveCatalogTable then looks up.
            Dim columnName As String = parts(parts.Length - 1)
            Dim tableRequest As String = String.Join(".", parts.Take(parts.Length - 1))
            Dim table As ReportBuilderSchemaTableMetadata = ResolveCatalogTable(catalog, tableRequest)
            If table Is Nothing OrElse table.Columns Is Nothing Then
                Continue For
            End If

            Dim normalizedColumnName As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
            If String.IsNullOrWhiteSpace(normalizedColumnName) Then
                Continue For
            End If

            ' Suppression is checked before the column lookup. A suppressed mention is dropped
            ' even when the column exists.
            If IsSuppressedQualifiedColumn(table.Key, columnName, qualifiedIdentifier, suppressedIdentifiers) Then
                Continue For
            End If

            ' Columns are compared by their normalized token on both sides. A spelling that
            ' differs only in ways NormalizeIdentifierToken removes still finds the column.
            Dim column As ReportBuilderSchemaColumnMetadata = table.Columns.
                FirstOrDefault(Function(item)
                                   Return item IsNot Nothing AndAlso
                                       ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item.Name) = normalizedColumnName
                               End Function)
            If column Is Nothing Then
                Continue For
            End If

            ' Explicit request mentions carry confidence 120, above the 110 given to columns taken
            ' from saved SQL.
            matches.Add(BuildForcedColumnDecision(
                table,
                column,
                qualifiedIdentifier,
                "explicit_qualified_column_name",
                120))
        Next

        ' Repeated mentions of the same table and column collapse into one decision.
        ' OrderByDescending is stable, and every decision here has confidence 120, so the first
        ' mention in the request is kept.
        Return matches.
            GroupBy(Function(item) $"{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()).
            ToList()
    End Function

    ''' <summary>
    ''' Three forms are tested against the suppression set: the bare column, the identifier as
    ''' typed, and the catalog table key joined to the column. Every form is normalized before
    ''' lookup, so set entries only match if they were stored in normalized form. A normalized bare
    ''' column name suppresses that column in every table.
    ''' </summary>
    Private Shared Function IsSuppressedQualifiedColumn(
        tableKey As String,
        columnName As String,
        qualifiedIdentifier As String,
        suppressedIdentifiers As HashSet(Of String)
    ) As Boolean
        ' With no suppression set, or an empty one, nothing is suppressed.
        If suppressedIdentifiers Is Nothing OrElse suppressedIdentifiers.Count = 0 Then
            Return False
        End If

        Dim normalizedColumn As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
        If Not String.IsNullOrWhiteSpace(normalizedColumn) AndAlso suppressedIdentifiers.Contains(normalizedColumn) Then
            Return True
        End If

        Dim normalizedFullIdentifier As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(qualifiedIdentifier)
        If Not String.IsNullOrWhiteSpace(normalizedFullIdentifier) AndAlso suppressedIdentifiers.Contains(normalizedFullIdentifier) Then
            Return True
        End If

        ' The table-key form catches a suppression written against the catalog key even when the
        ' user typed a shorter or different table prefix.
        If Not String.IsNullOrWhiteSpace(tableKey) AndAlso Not String.IsNullOrWhiteSpace(columnName) Then
            Dim normalizedQualifiedTableColumn As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier($"{tableKey}.{columnName}")
            If Not String.IsNullOrWhiteSpace(normalizedQualifiedTableColumn) AndAlso suppressedIdentifiers.Contains(normalizedQualifiedTableColumn) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tables come from each relevant saved SQL source, first from its pattern signature and then
    ''' from its SQL text. The list keeps first-seen order.
    ''' </summary>
    Private Shared Function SelectKnowledgeForcedTableMatches(
        catalog As ReportBuilderSchemaCatalog,
        profile As ConnectionKnowledgeProfile,
        requestText As String
    ) As List(Of ReportBuilderSchemaTableMetadata)

        Dim matches As New List(Of ReportBuilderSchemaTableMetadata)()
        If catalog Is Nothing OrElse profile Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return matches
        End If

        Dim seenTableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each sqlSource In SelectRelevantSqlKnowledgeSources(profile, requestText)
            Dim tableIdentifiers As New List(Of String)(ExtractPatternSignatureTableIdentifiers(sqlSource.PatternSignature))
            tableIdentifiers.AddRange(ExtractSqlSourceTableIdentifiers(sqlSource.Sql))

            For Each tableIdentifier In tableIdentifiers
                Dim table As ReportBuilderSchemaTableMetadata = ResolveCatalogTable(catalog, tableIdentifier)
                ' HashSet.Add returns False for a key already seen. A table named by several
                ' sources, or twice in one source, is added once, at its first position.
                If table IsNot Nothing AndAlso seenTableKeys.Add(table.Key) Then
                    matches.Add(table)
                End If
            Next
        Next

        Return matches
    End Function

    Private Shared Function SelectKnowledgeForcedColumnMatches(
        catalog As ReportBuilderSchemaCatalog,
        profile As ConnectionKnowledgeProfile,
        requestText As String,
        knowledgeForcedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        relationshipHintIdentifiers As HashSet(Of String)
    ) As List(Of SchemaSelectionDecision)

        Dim matches As New List(Of SchemaSelectionDecision)()
        If catalog Is Nothing OrElse profile Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return matches
        End If

        ' Only tables produced by the knowledge-table step can receive forced columns. If there
        ' are none, the method returns before any SQL is parsed.
        Dim knowledgeTableKeys As HashSet(Of String) =
            New HashSet(Of String)(
                (If(knowledgeForcedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
                    .Where(Function(table) table IsNot Nothing) _
                    .Select(Function(table) table.Key)),
                StringComparer.OrdinalIgnoreCase)
        If knowledgeTableKeys.Count = 0 Then
            Return matches
        End If

        For Each sqlSource In SelectRelevantSqlKnowledgeSources(profile, requestText)
            ' Aliases are resolved per source, because the same alias can name different tables in
            ' different saved queries.
            Dim aliasMap As Dictionary(Of String, ReportBuilderSchemaTableMetadata) = BuildSqlSourceAliasMap(catalog, sqlSource.Sql)
            ' Identifiers that are relationship hints are removed. They then no longer count as
            ' explicit mentions, so they cannot force an output column.
            Dim explicitRequestIdentifiers As HashSet(Of String) = ExtractExplicitRequestIdentifierCandidates(requestText)
            For Each relationIdentifier In If(relationshipHintIdentifiers, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                explicitRequestIdentifiers.Remove(relationIdentifier)
            Next
            ' Usage of the tuple: Item1 is a table name or alias, Item2 is the source column, and
            ' Item3 is the output alias. A projection is kept when the request names either its
            ' column or its alias.
            Dim projectedReferences As List(Of (String, String, String)) = ExtractSqlSelectProjectionReferences(sqlSource.Sql) _
                .Where(Function(reference)
                           Return explicitRequestIdentifiers.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(reference.Item2)) OrElse
                               explicitRequestIdentifiers.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(reference.Item3))
                       End Function) _
                .ToList()

            For Each projectedReference In projectedReferences
                Dim table As ReportBuilderSchemaTableMetadata = Nothing
                ' The alias map is tried first. If it has no entry, Item1 is treated as a table
                ' name and resolved directly against the catalog.
                If Not aliasMap.TryGetValue(projectedReference.Item1, table) OrElse table Is Nothing Then
                    table = ResolveCatalogTable(catalog, projectedReference.Item1)
                End If

                If table Is Nothing OrElse Not knowledgeTableKeys.Contains(table.Key) Then
                    Continue For
                End If

                Dim normalizedColumnName As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(projectedReference.Item2)
                Dim column As ReportBuilderSchemaColumnMetadata = table.Columns _
                    .FirstOrDefault(Function(item)
                                        Return item IsNot Nothing AndAlso
                                            ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item.Name) = normalizedColumnName
                                    End Function)
                If column Is Nothing Then
                    Continue For
                End If

                ' The output alias is preferred as the identifier text. The column's own name is
                ' used only when the projection has no alias.
                Dim identifierText As String = If(String.IsNullOrWhiteSpace(projectedReference.Item3), column.Name, projectedReference.Item3)
                matches.Add(BuildForcedColumnDecision(
                    table,
                    column,
                    identifierText,
                    "saved_example_sql_output_alias",
                    110))
            Next
        Next

        ' All decisions here share confidence 110, so the first one found per table and column
        ' wins. The total is then capped at BroadTableLimit.
        Return matches.
            GroupBy(Function(decision) $"{decision.TableKey}|{decision.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            Take(BroadTableLimit).
            ToList()
    End Function

    ''' <summary>
    ''' Filters candidate dependency tables from saved SQL for a focused plan. Each table key
    ''' appears once in the result, and candidates with blank keys are dropped.
    ''' </summary>
    Private Shared Function SelectKnowledgeSqlDependencyTablesForFocusedPlan(
        requestText As String,
        candidateTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        forcedOwnerTables As IEnumerable(Of ReportBuilderSchemaTableMetadata)
    ) As List(Of ReportBuilderSchemaTableMetadata)

        Dim candidateTableList As List(Of ReportBuilderSchemaTableMetadata) =
            (If(candidateTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
                .Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key))).
                ToList()
        If candidateTableList.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' When the request explicitly asks to build on saved examples, every candidate is kept,
        ' only deduplicated.
        If RequestExplicitlyReliesOnSavedSqlKnowledge(requestText) Then
            Return candidateTableList.
                GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                ToList()
        End If

        Dim ownerTableKeys As HashSet(Of String) =
            New HashSet(Of String)(
                (If(forcedOwnerTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
                    .Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)) _
                    .Select(Function(table) table.Key)),
                StringComparer.OrdinalIgnoreCase)
        ' Otherwise only candidates that are also forced owner tables survive. With no owners, the
        ' result is empty.
        If ownerTableKeys.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        Return candidateTableList.
            Where(Function(table) ownerTableKeys.Contains(table.Key)).
            GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Three case-insensitive checks run in order, and any hit returns True. A blank or null
    ''' request returns False.
    ''' </summary>
    Private Shared Function RequestExplicitlyReliesOnSavedSqlKnowledge(requestText As String) As Boolean
        Dim safeRequestText As String = If(requestText, "")
        If String.IsNullOrWhiteSpace(safeRequestText) Then
            Return False
        End If

        ' The "/examples" command counts only at the start of the text or after whitespace, so
        ' "path/examples" does not match.
        If Regex.IsMatch(safeRequestText, "(?:^|\s)/examples\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' Set phrases such as "saved report" or "stored queries" count wherever they appear in the
        ' request.
        If Regex.IsMatch(
            safeRequestText,
            "\b(?:saved\s+example|saved\s+reports?|example\s+reports?|successful\s+quer(?:y|ies)|stored\s+quer(?:y|ies)|saved\s+quer(?:y|ies)|past\s+successful)\b",
            RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' A bare "example" counts only after a lead-in verb with an optional article. For example,
        ' "based on the example" returns True, while "for example, show sales" reaches this check
        ' and returns False.
        Return Regex.IsMatch(
            safeRequestText,
            "\b(?:start\s+from|based\s+on|adapt(?:ing)?|use)\s+(?:the\s+|this\s+|that\s+|a\s+|an\s+)?(?:saved\s+example|saved\s+reports?|example\s+reports?|successful\s+quer(?:y|ies)|stored\s+quer(?:y|ies)|saved\s+quer(?:y|ies)|past\s+successful|example)\b",
            RegexOptions.IgnoreCase)
    End Function

End Class
