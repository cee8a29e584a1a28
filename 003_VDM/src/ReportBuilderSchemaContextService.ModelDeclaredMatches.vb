' Finds catalog tables and columns named by free text: declared table lists, the latest request,
' and the fields, filters, outputs, joins and SQL dependencies in model-declared evidence needs.
' Each text is turned into identifier candidates by ExtractExplicitRequestIdentifierCandidates and
' collected into case-insensitive sets. Relationship hints and suppressed identifiers are removed
' before any table or column is tested. Both column paths pass through
' FilterAmbiguousUnqualifiedColumnMatches and are then sorted by confidence, table key and column
' name. ApplyPlannerRequiredSqlTables writes matched table keys into the result's required and
' forced lists without adding duplicates that differ only in case.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Returns the catalog tables named by any declared entry, sorted by key so repeated calls give
    ''' the same order.
    ''' </summary>
    Private Shared Function SelectModelDeclaredTableMatches(catalog As ReportBuilderSchemaCatalog,
                                                            declaredTables As IEnumerable(Of String)) As List(Of ReportBuilderSchemaTableMetadata)
        ' A missing catalog, an empty table list or no declared entries all give an empty list
        ' rather than Nothing.
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 OrElse declaredTables Is Nothing Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' Case-insensitive, so "Orders" and "orders" from different entries collapse to one
        ' identifier.
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each declaredTable As String In declaredTables
            For Each identifier As String In ExtractExplicitRequestIdentifierCandidates(declaredTable)
                identifiers.Add(identifier)
            Next
        Next

        ' If no entry yields an identifier, the table scan is skipped.
        If identifiers.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' A table qualifies when any one of its key, table name, display name or source name
        ' matches, so an entry written with a display name still finds the table.
        Return catalog.Tables.
            Where(Function(table) IdentifierMatchesSchemaIdentifierSet(table.Key, identifiers) OrElse
                                       IdentifierMatchesSchemaIdentifierSet(table.TableName, identifiers) OrElse
                                       IdentifierMatchesSchemaIdentifierSet(table.DisplayName, identifiers) OrElse
                                       IdentifierMatchesSchemaIdentifierSet(table.SourceName, identifiers)).
            OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Builds column matches for identifiers written explicitly in the latest request. A column is
    ''' matched only when ResolveExplicitColumnMatch returns a decision for it.
    ''' </summary>
    Private Shared Function SelectForcedColumnMatches(catalog As ReportBuilderSchemaCatalog,
                                                      latestRequest As String,
                                                      relationshipHintIdentifiers As HashSet(Of String),
                                                      Optional suppressedIdentifiers As HashSet(Of String) = Nothing) As List(Of SchemaSelectionDecision)
        Dim matches As New List(Of SchemaSelectionDecision)()
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            Return matches
        End If

        If String.IsNullOrWhiteSpace(latestRequest) Then
            Return matches
        End If

        Dim requestIdentifiers As HashSet(Of String) =
                ExtractExplicitRequestIdentifierCandidates(latestRequest)
        ' Identifiers that only name a relationship are taken out, so a joining word in the
        ' request does not force a column of that name. A null hint set removes nothing.
        For Each relationshipHintIdentifier As String In If(relationshipHintIdentifiers, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
            requestIdentifiers.Remove(relationshipHintIdentifier)
        Next
        RemoveSuppressedIdentifiers(requestIdentifiers, suppressedIdentifiers)
        ' Once hints and suppressed identifiers are removed, there may be nothing left to match,
        ' and then no column is forced.
        If requestIdentifiers.Count = 0 Then
            Return matches
        End If

        ' Null tables, tables with no column list and null columns are skipped, not treated as
        ' errors.
        For Each table In catalog.Tables.Where(Function(item) item IsNot Nothing AndAlso item.Columns IsNot Nothing)
            For Each column In table.Columns.Where(Function(item) item IsNot Nothing)
                Dim forcedMatch As SchemaSelectionDecision =
                        ResolveExplicitColumnMatch(table, column, requestIdentifiers)
                If forcedMatch IsNot Nothing Then
                    matches.Add(forcedMatch)
                End If
            Next
        Next

        ' Ambiguous phrases are dropped first; the sort then puts the highest confidence first,
        ' with table key and column name deciding ties.
        Return FilterAmbiguousUnqualifiedColumnMatches(matches, AmbiguousUnqualifiedColumnMatchTableLimit). _
            OrderByDescending(Function(item) item.Confidence). _
            ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase). _
            ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase). _
            ToList()
    End Function

    ''' <summary>
    ''' Matches columns against identifiers taken from the model's declared evidence needs, leaving
    ''' out suppressed identifiers.
    ''' </summary>
    Private Shared Function SelectModelDeclaredColumnMatches(catalog As ReportBuilderSchemaCatalog,
                                                             evidenceNeeds As ReportBuilderEvidenceNeeds,
                                                             suppressedIdentifiers As HashSet(Of String)) As List(Of SchemaSelectionDecision)
        Dim schemaEvidenceIdentifiers As HashSet(Of String) =
                BuildModelDeclaredSchemaEvidenceIdentifiers(evidenceNeeds)
        RemoveSuppressedIdentifiers(schemaEvidenceIdentifiers, suppressedIdentifiers)

        Dim matches As New List(Of SchemaSelectionDecision)()
        ' The identifier set is never Nothing here, because
        ' BuildModelDeclaredSchemaEvidenceIdentifiers always returns a set, so only its count is
        ' checked.
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse schemaEvidenceIdentifiers.Count = 0 Then
            Return matches
        End If

        For Each table In catalog.Tables.Where(Function(item) item IsNot Nothing AndAlso item.Columns IsNot Nothing)
            For Each column In table.Columns.Where(Function(item) item IsNot Nothing)
                Dim columnMatch As SchemaSelectionDecision =
                        ResolveModelDeclaredColumnMatch(table, column, schemaEvidenceIdentifiers)
                If columnMatch IsNot Nothing Then
                    matches.Add(columnMatch)
                End If
            Next
        Next

        Dim filteredMatches As List(Of SchemaSelectionDecision) =
                FilterAmbiguousUnqualifiedColumnMatches(matches, AmbiguousUnqualifiedColumnMatchTableLimit)

        ' One decision is kept per table and column. For example, orders.total matched at 0.6 and
        ' at 0.9 is kept once, at 0.9. On equal confidence the earlier match wins, because
        ' OrderByDescending keeps the input order.
        Return filteredMatches.
            GroupBy(Function(match) $"{match.TableKey}|{match.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(match) match.Confidence).First()).
            OrderByDescending(Function(match) match.Confidence).
            ThenBy(Function(match) match.TableKey, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(match) match.ColumnName, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Drops every match for a source phrase that hits columns in more distinct tables than the
    ''' limit. An unqualified word found in many tables is too vague to pick one.
    ''' </summary>
    Private Shared Function FilterAmbiguousUnqualifiedColumnMatches(matches As IEnumerable(Of SchemaSelectionDecision),
                                                                    maxDistinctTablesPerToken As Integer) As List(Of SchemaSelectionDecision)
        Dim candidateMatches As IEnumerable(Of SchemaSelectionDecision) = matches
        If matches Is Nothing Then
            candidateMatches = Enumerable.Empty(Of SchemaSelectionDecision)()
        End If

        ' Matches lacking a table key or column name are discarded before grouping. A null input
        ' sequence is treated as empty.
        Dim sourceMatches As List(Of SchemaSelectionDecision) =
                candidateMatches.
                    Where(Function(match) match IsNot Nothing AndAlso
                                          Not String.IsNullOrWhiteSpace(match.TableKey) AndAlso
                                          Not String.IsNullOrWhiteSpace(match.ColumnName)).
                    ToList()
        ' A limit of zero or less turns off the ambiguity filter, and the cleaned matches are
        ' returned unchanged.
        If sourceMatches.Count = 0 OrElse maxDistinctTablesPerToken <= 0 Then
            Return sourceMatches
        End If

        Dim filteredMatches As New List(Of SchemaSelectionDecision)()
        ' Phrases are grouped after normalization, so spelling variants that NormalizeIdentifier
        ' maps to the same value count as one phrase.
        For Each tokenGroup As IGrouping(Of String, SchemaSelectionDecision) In
                sourceMatches.GroupBy(Function(match) NormalizeIdentifier(If(match.SourcePhrase, "")), StringComparer.OrdinalIgnoreCase)

            ' Matches with no source phrase cannot be judged ambiguous and are always kept.
            If String.IsNullOrWhiteSpace(tokenGroup.Key) Then
                filteredMatches.AddRange(tokenGroup)
                Continue For
            End If

            ' Several columns in one table count once. With a limit of 2, "status" found in
            ' orders, invoices and shipments gives 3 and the whole group is dropped. Found only in
            ' orders and invoices, it gives 2 and the group is kept.
            Dim distinctTableCount As Integer =
                    tokenGroup.
                        Select(Function(match) match.TableKey).
                        Distinct(StringComparer.OrdinalIgnoreCase).
                        Count()
            If distinctTableCount <= maxDistinctTablesPerToken Then
                filteredMatches.AddRange(tokenGroup)
            End If
        Next

        Return filteredMatches
    End Function

    ''' <summary>
    ''' Merges identifiers from all five evidence lists into one case-insensitive set. A null list
    ''' is read as empty, and a null needs object gives an empty set.
    ''' </summary>
    Private Shared Function BuildModelDeclaredSchemaEvidenceIdentifiers(evidenceNeeds As ReportBuilderEvidenceNeeds) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If evidenceNeeds Is Nothing Then
            Return identifiers
        End If

        For Each field As String In If(evidenceNeeds.Fields, New List(Of String)())
            AddModelDeclaredSchemaEvidenceIdentifiers(identifiers, field)
        Next
        For Each filter As String In If(evidenceNeeds.Filters, New List(Of String)())
            AddModelDeclaredSchemaEvidenceIdentifiers(identifiers, filter)
        Next
        For Each output As String In If(evidenceNeeds.Outputs, New List(Of String)())
            AddModelDeclaredSchemaEvidenceIdentifiers(identifiers, output)
        Next
        For Each join As String In If(evidenceNeeds.Joins, New List(Of String)())
            AddModelDeclaredSchemaEvidenceIdentifiers(identifiers, join)
        Next
        For Each currentSqlDependency As String In If(evidenceNeeds.CurrentSqlDependencies, New List(Of String)())
            AddModelDeclaredSchemaEvidenceIdentifiers(identifiers, currentSqlDependency)
        Next

        Return identifiers
    End Function

    Private Shared Sub AddModelDeclaredSchemaEvidenceIdentifiers(target As HashSet(Of String), value As String)
        ' Knowledge evidence directives are not schema references, so they add no identifiers.
        ' Blank values are skipped the same way.
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) OrElse
           ReportBuilderKnowledgeEvidenceContractService.IsKnowledgeEvidenceDirective(value) Then
            Return
        End If

        For Each identifier As String In ExtractExplicitRequestIdentifierCandidates(value)
            target.Add(identifier)
        Next
    End Sub

    ''' <summary>
    ''' Runs the same extraction for evaluation callers by placing the values in Joins, a list the
    ''' builder reads like the other four. The result is sorted case-insensitively so outputs can be
    ''' compared.
    ''' </summary>
    Friend Shared Function BuildModelDeclaredSchemaEvidenceIdentifiersForEvaluation(values As IEnumerable(Of String)) As List(Of String)
        Return BuildModelDeclaredSchemaEvidenceIdentifiers(
            New ReportBuilderEvidenceNeeds() With {
                .Joins = If(values, Enumerable.Empty(Of String)()).ToList()
            }).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Adds every catalog table matched by the planner's table names to both RequiredTableMatches
    ''' and ForcedTableMatches of the result.
    ''' </summary>
    Friend Shared Sub ApplyPlannerRequiredSqlTables(schemaResult As ReportBuilderSchemaContextResult,
                                                    plannerEvidenceTables As IEnumerable(Of String))
        If schemaResult Is Nothing OrElse
           schemaResult.Catalog Is Nothing OrElse
           plannerEvidenceTables Is Nothing Then
            Return
        End If

        Dim matchedTables As List(Of ReportBuilderSchemaTableMetadata) =
            SelectModelDeclaredTableMatches(schemaResult.Catalog, plannerEvidenceTables)
        For Each matchedTable As ReportBuilderSchemaTableMetadata In matchedTables
            ' Keys are trimmed before comparing, and blank keys are skipped so no empty entry is
            ' added.
            Dim tableKey As String = If(matchedTable?.Key, "").Trim()
            If String.IsNullOrWhiteSpace(tableKey) Then
                Continue For
            End If

            ' The check ignores case, so a key already listed in different casing is not added
            ' again. The two lists are checked separately, so a key present in only one of them is
            ' added to the other.
            If Not schemaResult.RequiredTableMatches.Contains(tableKey, StringComparer.OrdinalIgnoreCase) Then
                schemaResult.RequiredTableMatches.Add(tableKey)
            End If

            If Not schemaResult.ForcedTableMatches.Contains(tableKey, StringComparer.OrdinalIgnoreCase) Then
                schemaResult.ForcedTableMatches.Add(tableKey)
            End If
        Next
    End Sub

End Class
