' Turns schema-selection decisions, a schema catalog and a connection knowledge profile into
' lookup structures for building schema context. These are per-table forced column names,
' deduplicated evidence-to-column mappings, the catalog tables that own selected columns, and a
' capped table list for a prompt. BuildSemanticCatalog builds the vocabulary map first and reuses
' it to expand each table and column token. Once all tables are registered, it adds join edges
' from four sources in a fixed order. Each helper treats a null input collection as empty and
' skips null entries or entries with blank keys, and each set or dictionary created here compares
' strings ordinally and case-insensitively.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Both the raw and the normalized column spelling are stored, so a lookup succeeds with either
    ''' form. Example: decisions (Orders, "Order Date") and (orders, "order date") share one bucket
    ''' because keys compare case-insensitively, and the bucket holds "Order Date" plus its
    ''' normalized form.
    ''' </summary>
    Private Shared Function BuildForcedColumnNameMap(forcedColumns As IEnumerable(Of SchemaSelectionDecision)) As Dictionary(Of String, HashSet(Of String))
        Dim result As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each forcedColumn As SchemaSelectionDecision In If(forcedColumns, Enumerable.Empty(Of SchemaSelectionDecision)())
            If forcedColumn Is Nothing OrElse String.IsNullOrWhiteSpace(forcedColumn.TableKey) OrElse String.IsNullOrWhiteSpace(forcedColumn.ColumnName) Then Continue For
            Dim columnNames As HashSet(Of String) = Nothing
            If Not result.TryGetValue(forcedColumn.TableKey, columnNames) Then
                columnNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                result(forcedColumn.TableKey) = columnNames
            End If
            columnNames.Add(forcedColumn.ColumnName)
            columnNames.Add(NormalizeIdentifier(forcedColumn.ColumnName))
        Next
        Return result
    End Function

    Private Shared Function BuildEvidenceColumnMappings(decisions As IEnumerable(Of SchemaSelectionDecision), declaredIdentifiers As IEnumerable(Of String)) As List(Of ReportBuilderSchemaEvidenceColumnMapping)
        ' An empty declared-identifier set means no filtering; otherwise only evidence whose
        ' normalized form is among the declared identifiers is kept.
        Dim allowedTokens As New HashSet(Of String)((If(declaredIdentifiers, Enumerable.Empty(Of String)()).Select(Function(item) NormalizeIdentifier(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item))), StringComparer.OrdinalIgnoreCase)
        Dim result As New List(Of ReportBuilderSchemaEvidenceColumnMapping)
        For Each decision As SchemaSelectionDecision In If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)())
            If decision Is Nothing OrElse String.IsNullOrWhiteSpace(decision.TableKey) OrElse String.IsNullOrWhiteSpace(decision.ColumnName) Then Continue For
            ' A decision's evidence is its matched tokens plus its source phrase, trimmed, with
            ' blank entries and case-insensitive duplicates dropped; a null phrase becomes empty
            ' and is dropped.
            Dim evidenceTokens As IEnumerable(Of String) = If(decision.MatchedTokens, New List(Of String)()).Concat({decision.SourcePhrase}).Select(Function(item) (If(item, "")).Trim()).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase)
            For Each evidenceToken As String In evidenceTokens
                Dim normalizedEvidenceToken As String = NormalizeIdentifier(evidenceToken)
                If String.IsNullOrWhiteSpace(normalizedEvidenceToken) Then Continue For
                ' The Count check keeps every normalized token when no identifiers were declared.
                If allowedTokens.Count > 0 AndAlso Not allowedTokens.Contains(normalizedEvidenceToken) Then Continue For
                result.Add(New ReportBuilderSchemaEvidenceColumnMapping() With {.EvidenceToken = evidenceToken, .NormalizedEvidenceToken = normalizedEvidenceToken, .TableKey = decision.TableKey, .ColumnName = decision.ColumnName, .NormalizedColumnName = NormalizeIdentifier(decision.ColumnName), .Reason = decision.Reason, .Confidence = decision.Confidence})
            Next
        Next
        ' One mapping survives per normalized token, table key and column name, compared
        ' case-insensitively, and it is the one with the highest confidence. Ties keep the
        ' earliest mapping because OrderByDescending is stable. Example: token "qty" mapped to
        ' Orders.Quantity by two decisions with confidence 0.6 and 0.9 yields one mapping with
        ' 0.9. Sorting by token, then table, then column makes the output order deterministic.
        Return result.GroupBy(Function(item) String.Format("{0}|{1}|{2}", item.NormalizedEvidenceToken, item.TableKey, item.ColumnName), StringComparer.OrdinalIgnoreCase).Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()).OrderBy(Function(item) item.NormalizedEvidenceToken, StringComparer.OrdinalIgnoreCase).ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase).ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).ToList()
    End Function
    ''' <summary>
    ''' Tables come out ordered by the highest confidence seen for each table key.
    ''' </summary>
    Private Shared Function ResolveRequiredOwnerTables(catalog As ReportBuilderSchemaCatalog, decisions As IEnumerable(Of SchemaSelectionDecision)) As List(Of ReportBuilderSchemaTableMetadata)
        Dim result As New List(Of ReportBuilderSchemaTableMetadata)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return result
        Dim selectedTableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each decision As SchemaSelectionDecision In If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)()).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso Not String.IsNullOrWhiteSpace(item.ColumnName)).OrderByDescending(Function(item) item.Confidence)
            ' The first and therefore most confident decision claims a table key, so later
            ' decisions for that key are skipped even when the catalog lookup found nothing.
            If Not selectedTableKeys.Add(decision.TableKey) Then Continue For
            Dim table As ReportBuilderSchemaTableMetadata = ResolveCatalogTable(catalog, decision.TableKey)
            ' Keys that ResolveCatalogTable cannot match are dropped, so the result can be shorter
            ' than the number of distinct keys.
            If table IsNot Nothing Then result.Add(table)
        Next
        Return result
    End Function

    Private Shared Function SelectPromptTables(candidates As IEnumerable(Of ReportBuilderSchemaTableMetadata), tableLimit As Integer, currentSqlTableKeys As HashSet(Of String), protectedTargetTableKeys As HashSet(Of String)) As List(Of ReportBuilderSchemaTableMetadata)
        ' Candidates keep their incoming order, and duplicate keys collapse to their first
        ' occurrence.
        Dim orderedTables As List(Of ReportBuilderSchemaTableMetadata) = (If(candidates, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)())).Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)).GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).Select(Function(group) group.First()).ToList()
        ' A negative limit is treated as zero.
        Dim desiredLimit As Integer = Math.Max(0, tableLimit)
        Dim sqlTableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each protectedTargetKey As String In If(protectedTargetTableKeys, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
            If Not String.IsNullOrWhiteSpace(protectedTargetKey) Then sqlTableKeys.Add(protectedTargetKey)
        Next

        For Each tableKey As String In If(currentSqlTableKeys, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
            If Not String.IsNullOrWhiteSpace(tableKey) Then sqlTableKeys.Add(tableKey)
        Next

        ' With no SQL or protected keys, the result is simply the first desiredLimit candidates.
        If sqlTableKeys.Count = 0 Then
            Return orderedTables.Take(desiredLimit).ToList()
        End If

        Dim selected As New List(Of ReportBuilderSchemaTableMetadata)()
        Dim selectedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Keep the tables referenced by the SQL or protected as targets first.
        For Each table As ReportBuilderSchemaTableMetadata In orderedTables
            ' SQL and protected tables are kept even when they alone exceed the limit; a key with
            ' no matching candidate adds nothing.
            If Not sqlTableKeys.Contains(table.Key) Then Continue For
            If selectedKeys.Add(table.Key) Then selected.Add(table)
        Next

        ' Example: a limit of 5 with 2 SQL tables selected leaves 3 slots, filled by the earliest
        ' unselected candidates; with 6 SQL tables, remaining is 0 and the list stays at 6.
        Dim remaining As Integer = Math.Max(0, desiredLimit - selected.Count)
        For Each table As ReportBuilderSchemaTableMetadata In orderedTables
            If remaining <= 0 Then Exit For
            If Not selectedKeys.Contains(table.Key) Then
                selected.Add(table)
                selectedKeys.Add(table.Key)
                remaining -= 1
            End If
        Next

        Return selected
    End Function

    Private Shared Function BuildSemanticCatalog(catalog As ReportBuilderSchemaCatalog, profile As ConnectionKnowledgeProfile) As SchemaSemanticCatalog
        ' The vocabulary is built first because each token expansion below reads it.
        Dim result As New SchemaSemanticCatalog() With {.Vocabulary = BuildSchemaVocabularyMap(profile)}
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return result
        For Each table As ReportBuilderSchemaTableMetadata In catalog.Tables.Where(Function(item) item IsNot Nothing)
            Dim semanticTable As New SchemaSemanticTable() With {.Metadata = table, .Role = ClassifyTableRole(table)}
            ' A table's domain tokens come from its key and description; a null description
            ' formats as an empty string.
            For Each token As String In ExtractSearchTokens(String.Format("{0} {1}", table.Key, table.Description))
                For Each [variant] As String In GetSemanticVariants(token, result.Vocabulary)
                    semanticTable.DomainTokens.Add([variant])
                Next
            Next
            For Each column As ReportBuilderSchemaColumnMetadata In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)()).Where(Function(item) item IsNot Nothing)
                Dim semanticColumn As New SchemaSemanticColumn() With {.Metadata = column, .Role = ClassifyColumnRole(column)}
                For Each token As String In ExtractSearchTokens(String.Format("{0} {1}", column.Name, column.Description))
                    For Each [variant] As String In GetSemanticVariants(token, result.Vocabulary)
                        semanticColumn.Tokens.Add([variant])
                    Next
                Next
                semanticTable.Columns.Add(semanticColumn)
            Next
            ' Table domain tokens also take in each column token, so a table matches on the words
            ' of any of its columns.
            For Each tableToken As String In semanticTable.Columns.SelectMany(Function(column) column.Tokens).Where(Function(token) Not String.IsNullOrWhiteSpace(token))
                semanticTable.DomainTokens.Add(tableToken)
            Next
            ' Assigning by key means a later table with the same key replaces an earlier one.
            result.Tables(table.Key) = semanticTable
        Next
        ' Edges are added only after all tables are registered, in this order: saved join rules,
        ' successful queries, catalog relationships, then same-name inference.
        AddSavedJoinRuleEdges(result, profile)
        AddSuccessfulQueryJoinEdges(result, profile)
        AddCatalogRelationshipEdges(result, catalog)
        AddInferredSameNameJoinEdges(result)

        Return result
    End Function

    ''' <summary>
    ''' Builds a synonym map from the enabled vocabulary entries. Example: term T with variants V1
    ''' and V2 makes the normalized forms of T, V1 and V2 each map to a set holding all three.
    ''' </summary>
    Private Shared Function BuildSchemaVocabularyMap(profile As ConnectionKnowledgeProfile) As Dictionary(Of String, HashSet(Of String))
        Dim result As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        If profile Is Nothing OrElse profile.SchemaVocabulary Is Nothing Then Return result
        For Each entry As KnowledgeSchemaVocabularyEntry In profile.SchemaVocabulary
            If entry Is Nothing OrElse Not entry.IsEnabled Then Continue For
            Dim variants As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim term As String = NormalizeIdentifier(entry.Term)
            If Not String.IsNullOrWhiteSpace(term) Then variants.Add(term)
            For Each [variant] As String In If(entry.Variants, New List(Of String)())
                Dim normalizedVariant As String = NormalizeIdentifier([variant])
                If Not String.IsNullOrWhiteSpace(normalizedVariant) Then variants.Add(normalizedVariant)
            Next
            ' An entry whose term and variants all normalize to blank contributes nothing.
            If variants.Count = 0 Then Continue For
            For Each [variant] As String In variants
                Dim bucket As HashSet(Of String) = Nothing
                ' Buckets are shared across entries, so a word that appears in two entries maps to
                ' the union of both entries' words. Example: entries {a,b} and {b,c} give a→{a,b},
                ' b→{a,b,c} and c→{b,c}, so a does not reach c.
                If Not result.TryGetValue([variant], bucket) Then
                    bucket = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    result([variant]) = bucket
                End If
                For Each mapped As String In variants
                    bucket.Add(mapped)
                Next
            Next
        Next
        Return result
    End Function

End Class
