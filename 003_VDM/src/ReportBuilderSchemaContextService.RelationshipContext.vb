' Builds a plain-text summary of how a set of selected schema tables relate to one another, for
' use as planning context, and fits such a summary into a character budget. The builder collapses
' duplicate tables, then gathers four kinds of evidence: knowledge-profile join rules, catalog
' join edges, shared identifier column groups and primary keys. It writes that evidence as
' sections in a fixed order that matches the grounding order it states. It returns an empty string
' for a null table list, for fewer than two distinct tables unless forced, or when no evidence is
' found. The budget function keeps the text whole, replaces it with a short note, or drops it, and
' never cuts it partway.
Imports System.Text

Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    Private Shared Function BuildSelectedTableRelationshipContext(
        selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        semanticCatalog As SchemaSemanticCatalog,
        Optional forceInclude As Boolean = False,
        Optional profile As ConnectionKnowledgeProfile = Nothing) As String

        If selectedTables Is Nothing Then
            Return ""
        End If

        ' Tables with null or blank keys are dropped, and keys that differ only in case collapse
        ' to the first occurrence, so "dbo.A" and "DBO.A" count as one table.
        Dim materialTables = selectedTables _
            .Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)) _
            .GroupBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()
        If materialTables.Count < 2 AndAlso Not forceInclude Then
            Return ""
        End If

        Dim selectedTableKeys As New HashSet(Of String)(
            materialTables.Select(Function(table) table.Key),
            StringComparer.OrdinalIgnoreCase)
        ' Two key sets are kept: raw keys match catalog edges directly, while saved rules are
        ' matched after both sides pass through NormalizeCompositeIdentifier.
        Dim selectedEntityKeys As New HashSet(Of String)(
            materialTables.Select(Function(table) ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(table.Key)),
            StringComparer.OrdinalIgnoreCase)
        ' A null profile yields no rules; a rule survives only when both its ends are selected,
        ' preferred rules sort first, and blank or case-insensitively duplicate join statements
        ' are removed.
        Dim knowledgeJoins = If(profile?.JoinRules, New List(Of KnowledgeJoinRule)) _
            .Where(Function(rule) selectedEntityKeys.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(rule.FromTable)) AndAlso
                                  selectedEntityKeys.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(rule.ToTable))) _
            .OrderByDescending(Function(rule) rule.IsPreferred) _
            .ThenBy(Function(rule) rule.FromTable, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(rule) ConnectionKnowledgeStore.BuildJoinStatement(rule)) _
            .Where(Function(statement) Not String.IsNullOrWhiteSpace(statement)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        ' The limit comes from the profile or the default limits and is clamped at zero, so with a
        ' limit of 3 and five matching rules only the first three in preferred order remain.
        Dim joinRuleLimit As Integer = Math.Max(0, If(profile?.ContextLimits,
                                                      ConnectionKnowledgeStore.CreateDefaultContextLimits()).MaxJoinRules)
        knowledgeJoins = knowledgeJoins.Take(joinRuleLimit).ToList()
        ' Both ends must be selected tables; the ordering by source priority, confidence and names
        ' decides which edges survive the Take(12) caps below.
        Dim sameKeyJoins = If(semanticCatalog?.JoinEdges, New List(Of SchemaJoinEdge)) _
            .Where(Function(edge) selectedTableKeys.Contains(edge.FromTable) AndAlso
                                  selectedTableKeys.Contains(edge.ToTable)) _
            .OrderByDescending(Function(edge) EdgeSourcePriority(edge.Source)) _
            .ThenByDescending(Function(edge) edge.Confidence) _
            .ThenBy(Function(edge) edge.FromTable, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(edge) edge.ToTable, StringComparer.OrdinalIgnoreCase) _
            .ToList()
        Dim savedRuleJoins = sameKeyJoins _
            .Where(Function(edge) IsSavedJoinRuleEdge(edge)) _
            .Take(12) _
            .ToList()
        Dim inferredJoins = sameKeyJoins _
            .Where(Function(edge) IsInferredSameKeyEdge(edge)) _
            .Take(12) _
            .ToList()
        ' At most ten shared-key groups are reported.
        Dim sameKeyGroups = BuildSelectedSharedKeyGroups(materialTables) _
            .Take(10) _
            .ToList()
        ' Tables with no primary-key columns are left out; the remaining names are deduplicated
        ' and sorted case-insensitively.
        Dim primaryKeysByTable = materialTables _
            .Select(Function(table) New With {
                .TableKey = table.Key,
                .PrimaryKeys = (If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)) _
                    .Where(Function(column) column IsNot Nothing AndAlso column.IsPrimaryKey) _
                    .Select(Function(column) column.Name) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase) _
                    .ToList())}) _
            .Where(Function(item) item.PrimaryKeys.Count > 0) _
            .ToList()
        ' The saved-rule and inferred lists are subsets of sameKeyJoins, so checking sameKeyJoins
        ' covers them.
        If sameKeyJoins.Count = 0 AndAlso
           knowledgeJoins.Count = 0 AndAlso
           sameKeyGroups.Count = 0 AndAlso
           primaryKeysByTable.Count = 0 Then
            Return ""
        End If

        Dim context As New StringBuilder()
        context.AppendLine("Selected-table relationship context for planning only:")
        context.AppendLine("- Protected join grounding order: enabled saved join rules, verified provider/catalog primary keys, selected-table shared identifier columns, then lower-confidence inferred same-key edges. Ask for relationship clarification only when this ordered evidence is absent or conflicting.")
        context.AppendLine("- Enabled saved join rules among selected tables:")
        ' With a profile, its rules take the place of catalog saved-rule edges, and a zero limit
        ' is reported explicitly; a profile with a positive limit but no matching rules falls
        ' through to "none". Catalog saved-rule edges are listed only when there is no profile.
        If profile IsNot Nothing AndAlso knowledgeJoins.Count > 0 Then
            For Each savedJoin In knowledgeJoins
                context.AppendLine($"  - {savedJoin} (source: enabled saved join rule)")
            Next
        ElseIf profile IsNot Nothing AndAlso joinRuleLimit = 0 Then
            context.AppendLine("  - not included because the saved join-rule context limit is zero")
        ElseIf profile Is Nothing AndAlso savedRuleJoins.Count > 0 Then
            For Each edge In savedRuleJoins
                context.AppendLine($"  - {edge.FromTable}.{edge.FromColumn} = {edge.ToTable}.{edge.ToColumn} (source: {edge.Source}; confidence: {edge.Confidence})")
            Next
        Else
            context.AppendLine("  - none in selected table set")
        End If
        context.AppendLine("- Provider/catalog primary keys on selected tables:")
        If primaryKeysByTable.Count = 0 Then
            context.AppendLine("  - none reported by provider/catalog metadata")
        Else
            For Each entry In primaryKeysByTable
                context.AppendLine($"  - {entry.TableKey}: {String.Join(", ", entry.PrimaryKeys)} (source: provider/catalog primary key; confidence: 100)")
            Next
        End If
        context.AppendLine("- Selected-table shared identifier columns:")
        If sameKeyGroups.Count = 0 Then
            context.AppendLine("  - none detected across selected tables")
        Else
            For Each group In sameKeyGroups
                ' Groups that include a primary key are reported at confidence 85, others at 70.
                context.AppendLine($"  - {group.ColumnName}: {String.Join(", ", group.Members)} (source: shared identifier column; confidence: {If(group.HasPrimaryKey, 85, 70)}; includes primary key: {group.HasPrimaryKey.ToString().ToLowerInvariant()})")
            Next
        End If
        context.AppendLine("- Inferred same-key edges among selected tables:")
        If inferredJoins.Count = 0 Then
            context.AppendLine("  - none inferred")
        Else
            For Each edge In inferredJoins
                ' Displayed confidence is capped at 50, so an inferred edge scored 80 appears as
                ' 50.
                context.AppendLine($"  - {edge.FromTable}.{edge.FromColumn} = {edge.ToTable}.{edge.ToColumn} (source: {edge.Source}; confidence: {Math.Min(edge.Confidence, 50)})")
            Next
        End If

        ' Edges that are neither saved-rule nor inferred edges, up to twelve, get their own
        ' section only when at least one exists.
        Dim deterministicJoins = sameKeyJoins _
            .Where(Function(edge) Not IsSavedJoinRuleEdge(edge) AndAlso Not IsInferredSameKeyEdge(edge)) _
            .Take(12) _
            .ToList()
        If deterministicJoins.Count > 0 Then
            context.AppendLine("- Additional verified relationship evidence:")
            For Each edge In deterministicJoins
                context.AppendLine($"  - {edge.FromTable}.{edge.FromColumn} = {edge.ToTable}.{edge.ToColumn} (source: {edge.Source}; confidence: {edge.Confidence})")
            Next
        End If

        ' Trim drops the trailing line break left by the last AppendLine.
        Return context.ToString().Trim()
    End Function

    ''' <summary>
    ''' All-or-nothing fitting: context that fits is returned unchanged, and anything longer is
    ''' replaced, not truncated.
    ''' </summary>
    Private Shared Function FitRelationshipContextToBudget(context As String, availableCharacters As Integer) As String
        If String.IsNullOrWhiteSpace(context) OrElse availableCharacters <= 0 Then
            Return ""
        End If
        If context.Length <= availableCharacters Then
            Return context
        End If
        Dim note = "Relationship context was omitted to preserve the schema payload budget; request targeted relationship evidence when needed."
        ' When even the fixed note is longer than the budget, nothing is returned.
        Return If(note.Length <= availableCharacters, note, "")
    End Function
End Class
