' Turns a free-text report request into concept sets, then shapes the table selection plan from
' them. ExtractSchemaRequestConcepts runs a fixed sequence of regex- and vocabulary-driven passes.
' Together they fill the subject, output, filter, measure, sort and domain token sets, along with
' phrase-level field concepts and token owners. On the plan side, ExpandValidatedJoinPaths links
' each pair of selected tables through breadth-first join paths in the catalog's join graph, and
' AddSelectedTable records or upgrades one decision per table key. AddBlockedTables then lists
' every catalog table not in SelectedTables at call time, so tables selected after it runs would
' also appear as blocked.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Links the selected tables by adding every edge on a shortest join path between each pair. It
    ''' also adds each table those edges touch, so intermediate bridge tables become selected too.
    ''' </summary>
    Private Shared Sub ExpandValidatedJoinPaths(
        semanticCatalog As SchemaSemanticCatalog,
        plan As SchemaSelectionPlan)

        ' A single table, or none, forms no pair, so there is nothing to join.
        If semanticCatalog Is Nothing OrElse plan Is Nothing OrElse plan.SelectedTables.Count < 2 Then
            Return
        End If

        ' Seeded with the edges already in the plan so that an edge found again on a new path is
        ' not appended a second time.
        Dim seenJoins As HashSet(Of String) = New HashSet(Of String)(
            plan.JoinPathsAdded.Select(Function(edge) BuildJoinEdgeKey(edge.FromTable, edge.FromColumn, edge.ToTable, edge.ToColumn)),
            StringComparer.OrdinalIgnoreCase)

        ' Takes a snapshot because AddSelectedTable inserts into SelectedTables inside the loop,
        ' and changing a dictionary while enumerating it would throw. Tables pulled in by paths
        ' are therefore not paired themselves in this pass.
        Dim selectedTables As List(Of String) = plan.SelectedTables.Keys.ToList

        ' Visits each unordered pair once: with 3 selected tables this runs 3 searches, (0,1),
        ' (0,2) and (1,2).
        For leftIndex As Integer = 0 To selectedTables.Count - 2
            For rightIndex As Integer = leftIndex + 1 To selectedTables.Count - 1
                ' Comes back empty when the two tables are not connected, so such a pair adds
                ' nothing.
                Dim path As List(Of SchemaJoinEdge) = FindShortestJoinPath(semanticCatalog, selectedTables(leftIndex), selectedTables(rightIndex))
                For Each edge As SchemaJoinEdge In path
                    Dim edgeKey As String = BuildJoinEdgeKey(edge.FromTable, edge.FromColumn, edge.ToTable, edge.ToColumn)
                    ' HashSet.Add returns False for a key already present, which is what keeps
                    ' JoinPathsAdded free of duplicates.
                    If seenJoins.Add(edgeKey) Then
                        plan.JoinPathsAdded.Add(edge)
                    End If
                    ' Runs even for edges already seen. AddSelectedTable only replaces an existing
                    ' decision on strictly higher confidence, so repeated calls cannot lower one.
                    AddSelectedTable(plan, semanticCatalog, edge.FromTable, edge.FromColumn, Nothing, "validated_join_path", edge.Confidence)
                    AddSelectedTable(plan, semanticCatalog, edge.ToTable, edge.ToColumn, Nothing, "validated_join_path", edge.Confidence)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Breadth-first search over the join graph, treating each edge as usable in either direction.
    ''' Returns the edges from fromTable to toTable with the fewest hops, or an empty list.
    ''' </summary>
    Private Shared Function FindShortestJoinPath(
        semanticCatalog As SchemaSemanticCatalog,
        fromTable As String,
        toTable As String) As List(Of SchemaJoinEdge)

        Dim path As New List(Of SchemaJoinEdge)
        ' Identical tables, compared case-insensitively, need no join.
        If semanticCatalog Is Nothing OrElse String.Equals(fromTable, toTable, StringComparison.OrdinalIgnoreCase) Then
            Return path
        End If

        Dim queue As New Queue(Of String)
        ' Tables are marked visited when enqueued, not when dequeued, so each table gets exactly
        ' one predecessor edge.
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim predecessor As New Dictionary(Of String, SchemaJoinEdge)(StringComparer.OrdinalIgnoreCase)

        queue.Enqueue(fromTable)
        visited.Add(fromTable)

        While queue.Count > 0
            Dim current As String = queue.Dequeue
            Dim edges As List(Of SchemaJoinEdge) = Nothing
            ' A table with no entry or a null list in JoinEdgesByTable is a dead end, and the
            ' search moves on.
            If Not semanticCatalog.JoinEdgesByTable.TryGetValue(current, edges) OrElse edges Is Nothing Then Continue While

            ' Higher-confidence edges claim unvisited neighbours first, so among equally short
            ' routes the search favours stronger edges at each step.
            For Each edge In edges.OrderByDescending(Function(item) item.Confidence)
                ' An edge may be stored with current on either end; the opposite end is the
                ' neighbour.
                Dim nextTable As String = If(
                    String.Equals(edge.FromTable, current, StringComparison.OrdinalIgnoreCase),
                    edge.ToTable,
                    edge.FromTable)

                If visited.Contains(nextTable) Then Continue For
                visited.Add(nextTable)
                predecessor(nextTable) = edge

                ' Stops as soon as the target is discovered rather than dequeued; in breadth-first
                ' order this is already a fewest-edge path.
                If String.Equals(nextTable, toTable, StringComparison.OrdinalIgnoreCase) Then
                    Dim reversed As New List(Of SchemaJoinEdge)
                    Dim cursor As String = toTable
                    ' Walks back from toTable until reaching fromTable, which never gets a
                    ' predecessor because it was visited first. Example: edges A-B and B-C give
                    ' predecessor(C)=B-C and predecessor(B)=A-B, and the walk yields [A-B, B-C].
                    ' Edges keep their stored orientation, not the travel direction.
                    While predecessor.ContainsKey(cursor)
                        Dim previousEdge As SchemaJoinEdge = predecessor(cursor)
                        reversed.Insert(0, previousEdge)
                        cursor = If(
                            String.Equals(previousEdge.FromTable, cursor, StringComparison.OrdinalIgnoreCase),
                            previousEdge.ToTable,
                            previousEdge.FromTable)
                    End While
                    Return reversed
                End If

                queue.Enqueue(nextTable)
            Next
        End While

        ' Reached only when the queue empties without finding toTable, meaning the tables are
        ' unconnected.
        Return path
    End Function

    ''' <summary>
    ''' Records a zero-confidence decision for each catalog table left out of the plan. A blocked
    ''' role the request did not ask for is labelled distinctly; any other omitted table is
    ''' "not_required".
    ''' </summary>
    Private Shared Sub AddBlockedTables(
        semanticCatalog As SchemaSemanticCatalog,
        plan As SchemaSelectionPlan)

        If semanticCatalog Is Nothing OrElse plan Is Nothing Then Return

        For Each table In semanticCatalog.Tables.Values
            If table Is Nothing OrElse table.Metadata Is Nothing Then Continue For
            If plan.SelectedTables.ContainsKey(table.Metadata.Key) Then Continue For

            Dim blockedReason As String
            If IsBlockedTableRole(table.Role) AndAlso
                Not IsSpecializedDomainRequested(table.Role, plan.RequestedConcepts) Then
                blockedReason = "blocked_role_not_requested"
            Else
                blockedReason = "not_required"
            End If

            plan.BlockedTables.Add(New SchemaSelectionDecision With {
                .TableKey = table.Metadata.Key,
                .TableRole = table.Role,
                .Reason = blockedReason,
                .Confidence = 0
            })
        Next
    End Sub

    ''' <summary>
    ''' Records why a table was chosen, keyed by table key. Keys not present in the catalog are
    ''' ignored, and for a table already chosen only a strictly higher confidence replaces the
    ''' recorded reason, column and tokens.
    ''' </summary>
    Private Shared Sub AddSelectedTable(
        plan As SchemaSelectionPlan,
        semanticCatalog As SchemaSemanticCatalog,
        tableKey As String,
        columnName As String,
        matchedTokens As IEnumerable(Of String),
        reason As String,
        confidence As Integer,
        Optional sourcePhrase As String = "")

        If plan Is Nothing OrElse semanticCatalog Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) Then Return

        Dim semanticTable As SchemaSemanticTable = Nothing
        If Not semanticCatalog.Tables.TryGetValue(tableKey, semanticTable) Then Return

        Dim existingDecision As SchemaSelectionDecision = Nothing
        ' On equal confidence the first decision wins. TableRole is not rewritten because it
        ' belongs to the same catalog table.
        If plan.SelectedTables.TryGetValue(tableKey, existingDecision) Then
            If confidence > existingDecision.Confidence Then
                existingDecision.Reason = reason
                existingDecision.ColumnName = If(columnName, "")
                existingDecision.ColumnRole = ResolveSchemaColumnRole(semanticTable, columnName)
                ' A null token list becomes empty, and duplicates that differ only by case are
                ' dropped.
                existingDecision.MatchedTokens = If(matchedTokens, Enumerable.Empty(Of String)()) _
                    .Distinct(StringComparer.OrdinalIgnoreCase).ToList
                existingDecision.Confidence = confidence
                existingDecision.SourcePhrase = If(sourcePhrase, "")
            End If
            Return
        End If

        plan.SelectedTables(tableKey) = New SchemaSelectionDecision With {
            .TableKey = tableKey,
            .ColumnName = If(columnName, ""),
            .TableRole = semanticTable.Role,
            .ColumnRole = ResolveSchemaColumnRole(semanticTable, columnName),
            .Reason = reason,
            .MatchedTokens = If(matchedTokens, Enumerable.Empty(Of String)()) _
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList,
            .Confidence = confidence,
            .SourcePhrase = If(sourcePhrase, "")
        }
    End Sub

    ''' <summary>
    ''' Finds the first column whose metadata name matches case-insensitively. Returns Unknown for a
    ''' null table, a blank name, no match, or columns with no metadata.
    ''' </summary>
    Private Shared Function ResolveSchemaColumnRole(
        table As SchemaSemanticTable,
        columnName As String) As SchemaColumnRole

        If table Is Nothing OrElse String.IsNullOrWhiteSpace(columnName) Then Return SchemaColumnRole.Unknown
        Dim column As SchemaSemanticColumn =
            table.Columns.FirstOrDefault(Function(item) String.Equals(item.Metadata?.Name, columnName, StringComparison.OrdinalIgnoreCase))
        Return If(column Is Nothing, SchemaColumnRole.Unknown, column.Role)
    End Function

    ''' <summary>
    ''' Builds the concept sets for one request. Each helper adds to shared sets, so the order
    ''' matters: AddPrimarySubjectFieldOwnership tests whether a field is already in OutputTokens,
    ''' so it sees only what earlier passes added.
    ''' </summary>
    Private Shared Function ExtractSchemaRequestConcepts(
        latestRequest As String,
        vocabulary As Dictionary(Of String, HashSet(Of String))) As SchemaRequestConcepts

        Dim concepts As New SchemaRequestConcepts
        ' A null request is treated as empty text; the helper passes return early on blank text.
        Dim text As String = If(latestRequest, "")
        concepts.IsSchemaQuestion = ShouldUseBroadSchemaCatalog(text)
        concepts.IsFilterOnlyRevision = IsFilterOnlySchemaRevision(text)

        For Each subject As String In ExtractRequestSubjectTokens(text, vocabulary)
            concepts.SubjectTokens.Add(subject)
        Next

        For Each token As String In ExtractRequestedFieldTokens(text, vocabulary)
            concepts.OutputTokens.Add(token)
        Next

        AddPhraseFieldConcepts(text, concepts, vocabulary)
        AddAnchoredFieldConcepts(text, concepts, vocabulary)
        AddPrimarySubjectFieldOwnership(text, concepts, vocabulary)
        AddTableSubjectSignals(text, concepts, vocabulary)

        For Each token As String In ExtractFilterTokens(text, vocabulary)
            concepts.FilterTokens.Add(token)
        Next

        ' A temporal cue turns every variant of "date" into a filter token. "listed" is added only
        ' when that word also appears on its own.
        If ContainsTemporalSchemaCue(text) Then
            For Each dateVariant As String In GetSemanticVariants("date", vocabulary)
                concepts.FilterTokens.Add(dateVariant)
            Next

            If Regex.IsMatch(text, "\blisted\b", RegexOptions.IgnoreCase) Then
                concepts.FilterTokens.Add("listed")
            End If
        End If

        ' Each normalized token is checked twice. Measure tokens expand to their variants in both
        ' the measure and output sets, and specialized domain tokens are always recorded as direct
        ' domain tokens.
        For Each parsedToken As String In ExtractSearchTokens(text)
            Dim token As String = NormalizeIdentifier(parsedToken)
            If IsMeasureRequestToken(token) Then
                For Each measureVariant As String In GetSemanticVariants(token, vocabulary)
                    concepts.MeasureTokens.Add(measureVariant)
                    concepts.OutputTokens.Add(measureVariant)
                Next
            End If

            If IsSpecializedDomainToken(token) Then
                concepts.DirectDomainTokens.Add(token)
                ' The filter-word test scans the whole request, not text near the token, so any
                ' filter word anywhere makes every domain token a filter.
                If Regex.IsMatch(text, "\b(?:filter|where|only|contains|containing|like)\b", RegexOptions.IgnoreCase) Then
                    concepts.FilterTokens.Add(token)
                End If
            End If
        Next

        AddComparisonFilterConcepts(text, concepts, vocabulary)
        AddSortFieldConcepts(text, concepts, vocabulary)

        Return concepts
    End Function

    ''' <summary>
    ''' Three regex passes over the request. "entity field" pairs become output concepts owned by
    ''' the entity, and words after filter keywords become filter concepts. Operands of SQL-style
    ''' comparisons also become filter concepts, with measure words also recorded as measure
    ''' concepts.
    ''' </summary>
    Private Shared Sub AddPhraseFieldConcepts(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        Dim outputPatterns As String() = {
            "\b(?<entity>[A-Za-z][A-Za-z0-9_]*)\s+(?<field>number|num|name|state|address|addr|date|listed|balance|amount|status|disposition|code)\b"
        }

        For Each outputPattern As String In outputPatterns
            For Each requestMatch As Match In Regex.Matches(text, outputPattern, RegexOptions.IgnoreCase)
                ' For "customer name" the field group is "name", and the owner variants come from
                ' "customer".
                Dim phrase As String = If(requestMatch.Groups("field").Success, requestMatch.Groups("field").Value, requestMatch.Value)
                Dim ownerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                If requestMatch.Groups("entity").Success Then
                    AddOwnerVariants(ownerTokens, requestMatch.Groups("entity").Value, vocabulary)
                Else
                    Dim parsedTokens As List(Of String) = ExtractSearchTokens(phrase).ToList
                    If parsedTokens.Count > 1 Then
                        AddOwnerVariants(ownerTokens, parsedTokens(0), vocabulary)
                    End If
                End If

                AddFieldConcept(concepts.OutputConcepts, phrase, ownerTokens, "requested_output_owner", vocabulary)
            Next
        Next

        ' Captures up to four words after a filter keyword, e.g. "filtered by status code"
        ' captures "status code". AddFieldConcept then drops stop words and workflow-only words.
        Dim filterPattern As String = "\b(?:where|filter(?:ed)?(?:\s+(?:by|to|on))?|only|contains|containing|like|greater\s+than|less\s+than|over|under|above|below|equal(?:s)?(?:\s+to)?)\s+(?<field>[A-Za-z][A-Za-z0-9_]*(?:\s+[A-Za-z][A-Za-z0-9_]*){0,3})"
        For Each requestMatch As Match In Regex.Matches(text, filterPattern, RegexOptions.IgnoreCase)
            Dim phrase As String = requestMatch.Groups("field").Value
            AddFieldConcept(concepts.FilterConcepts, phrase, Nothing, "requested_filter_owner", vocabulary)
            For Each token As String In ExtractSearchTokens(phrase)
                If IsSpecializedDomainToken(token) Then
                    concepts.DirectDomainTokens.Add(token)
                End If
                If IsMeasureRequestToken(token) Then
                    AddFieldConcept(concepts.MeasureConcepts, phrase, Nothing, "requested_measure_filter_owner", vocabulary)
                End If
            Next
        Next

        ' Captures up to three words before an operator that is followed by a quoted string or a
        ' number. For "balance >= 100" the phrase is "balance".
        Dim sqlComparisonPattern As String = "\b(?<field>[A-Za-z][A-Za-z0-9_]*(?:\s+[A-Za-z][A-Za-z0-9_]*){0,2})\s*(?:=|<>|>=|<=|>|<)\s*(?:'[^']*'|\d+(?:\.\d+)?)"
        For Each requestMatch As Match In Regex.Matches(text, sqlComparisonPattern, RegexOptions.IgnoreCase)
            Dim phrase As String = requestMatch.Groups("field").Value
            AddFieldConcept(concepts.FilterConcepts, phrase, Nothing, "requested_filter_owner", vocabulary)
            For Each token As String In ExtractSearchTokens(phrase)
                If IsMeasureRequestToken(token) Then
                    AddFieldConcept(concepts.MeasureConcepts, phrase, Nothing, "requested_measure_filter_owner", vocabulary)
                End If

                If IsSpecializedDomainToken(token) Then
                    concepts.DirectDomainTokens.Add(token)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Captures up to four words after "sort" or "order", optionally followed by "by", and strips
    ''' direction words. "first" and "last" are kept when followed by "name", so "sort by last name
    ''' descending" yields "last name".
    ''' </summary>
    Private Shared Sub AddSortFieldConcepts(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        Dim sortPattern As String = "\b(?:sort|order)(?:\s+by)?\s+(?<field>[A-Za-z][A-Za-z0-9_]*(?:\s+[A-Za-z][A-Za-z0-9_]*){0,3})"
        For Each requestMatch As Match In Regex.Matches(text, sortPattern, RegexOptions.IgnoreCase)
            Dim phrase As String = Regex.Replace(
                requestMatch.Groups("field").Value,
                "\b(?:asc|ascending|desc|descending|lowest|highest|(?:first|last)(?!\s+name\b))\b",
                "",
                RegexOptions.IgnoreCase).Trim

            ' A phrase made only of direction words, e.g. "order by desc", leaves nothing to sort
            ' on.
            If String.IsNullOrWhiteSpace(phrase) Then Continue For
            AddFieldConcept(concepts.SortConcepts, phrase, Nothing, "requested_sort_owner", vocabulary)
            For Each token As String In ExtractSearchTokens(phrase)
                For Each [variant] As String In GetSemanticVariants(token, vocabulary)
                    concepts.SortTokens.Add([variant])
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds one field concept per distinct set of vocabulary variants; stop words and workflow-only
    ''' words do not count. A phrase with no remaining tokens adds nothing.
    ''' </summary>
    Private Shared Sub AddFieldConcept(
        target As List(Of SchemaFieldConcept),
        phrase As String,
        ownerTokens As IEnumerable(Of String),
        reason As String,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If target Is Nothing OrElse String.IsNullOrWhiteSpace(phrase) Then Return

        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each parsedToken As String In ExtractSearchTokens(phrase)
            If IsWorkflowOnlyToken(parsedToken) OrElse CommonSchemaStopWords.Contains(parsedToken) Then Continue For
            For Each [variant] As String In GetSemanticVariants(parsedToken, vocabulary)
                tokens.Add([variant])
            Next
        Next

        If tokens.Count = 0 Then Return

        Dim normalizedOwnerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If ownerTokens IsNot Nothing Then
            For Each ownerToken As String In ownerTokens
                AddOwnerVariants(normalizedOwnerTokens, ownerToken, vocabulary)
            Next
        End If

        ' The key is the sorted variant set joined by spaces. Because word order does not matter,
        ' "name customer" and "customer name" give the same key and only the first is kept.
        Dim conceptKey As String = String.Join(" ", tokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase))
        If target.FirstOrDefault(Function(concept) String.Equals(concept.Phrase, conceptKey, StringComparison.OrdinalIgnoreCase)) IsNot Nothing Then Return

        ' DisplayPhrase keeps the trimmed original wording, while Phrase holds the normalized key
        ' used for de-duplication.
        target.Add(New SchemaFieldConcept With {
            .Phrase = conceptKey,
            .DisplayPhrase = If(phrase, "").Trim,
            .Tokens = tokens,
            .OwnerTokens = normalizedOwnerTokens,
            .Reason = If(reason, "")
        })
    End Sub

    ''' <summary>
    ''' Normalizes an owner word and adds its vocabulary variants, skipping the word or any variant
    ''' that is a common stop word.
    ''' </summary>
    Private Shared Sub AddOwnerVariants(
        target As HashSet(Of String),
        value As String,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return

        Dim ownerToken As String = NormalizeIdentifier(value)
        If String.IsNullOrWhiteSpace(ownerToken) OrElse CommonSchemaStopWords.Contains(ownerToken) Then Return

        For Each [variant] In GetSemanticVariants(ownerToken, vocabulary)
            If CommonSchemaStopWords.Contains([variant]) Then Continue For
            target.Add([variant])
        Next
    End Sub

    ''' <summary>
    ''' Handles "entity field" pairs such as "customer status". Adds the entity and its variants as
    ''' subjects, and adds the field's variants as output tokens owned by that entity. Date, listed,
    ''' status and disposition fields also become owned filter tokens.
    ''' </summary>
    Private Shared Sub AddAnchoredFieldConcepts(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        For Each requestMatch As Match In Regex.Matches(
            text,
            "\b(?<entity>[A-Za-z][A-Za-z0-9_]*)\s+(?<field>number|num|name|state|address|addr|date|listed|balance|amount|status|disposition|code)\b",
            RegexOptions.IgnoreCase)

            Dim entity As String = NormalizeIdentifier(requestMatch.Groups("entity").Value)
            Dim field As String = NormalizeIdentifier(requestMatch.Groups("field").Value)
            If String.IsNullOrWhiteSpace(entity) OrElse CommonSchemaStopWords.Contains(entity) Then Continue For

            concepts.SubjectTokens.Add(entity)
            Dim ownerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ownerTokens.Add(entity)
            ' Unlike AddOwnerVariants, the normalized entity itself is always kept as an owner.
            ' Only the variants are screened for stop words.
            For Each entityVariant In GetSemanticVariants(entity, vocabulary)
                If CommonSchemaStopWords.Contains(entityVariant) Then Continue For
                concepts.SubjectTokens.Add(entityVariant)
                ownerTokens.Add(entityVariant)
            Next

            For Each fieldVariant In GetSemanticVariants(field, vocabulary)
                concepts.OutputTokens.Add(fieldVariant)
                AddConceptOwner(concepts.OutputTokenOwners, fieldVariant, ownerTokens)
                ' Called once per field variant with the same phrase, so after the first call
                ' AddFieldConcept finds the existing key and returns.
                AddFieldConcept(concepts.OutputConcepts, $"{entity} {field}", ownerTokens, "requested_output_owner", vocabulary)
                If fieldVariant.Equals("date", StringComparison.OrdinalIgnoreCase) OrElse
                    fieldVariant.Equals("listed", StringComparison.OrdinalIgnoreCase) OrElse
                    fieldVariant.Equals("status", StringComparison.OrdinalIgnoreCase) OrElse
                    fieldVariant.Equals("disposition", StringComparison.OrdinalIgnoreCase) Then
                    concepts.FilterTokens.Add(fieldVariant)
                    AddConceptOwner(concepts.FilterTokenOwners, fieldVariant, ownerTokens)
                    If IsSpecializedDomainToken(fieldVariant) Then
                        concepts.DirectDomainTokens.Add(fieldVariant)
                    End If
                End If

                If IsMeasureRequestToken(fieldVariant) Then
                    concepts.MeasureTokens.Add(fieldVariant)
                    AddFieldConcept(concepts.MeasureConcepts, $"{entity} {field}", ownerTokens, "requested_measure_filter_owner", vocabulary)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Uses only the first "entity details/profile/summary/list" match in the request. Its entity
    ''' becomes the owner of name and address-style output fields.
    ''' </summary>
    Private Shared Sub AddPrimarySubjectFieldOwnership(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))

        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        Dim subjectPattern As String =
            "\b(?<entity>[A-Za-z][A-Za-z0-9_]*)\s+(?:demographic|detail|details|profile|summary|listing|list)\b"
        Dim subjectMatch As Match = Regex.Match(text, subjectPattern, RegexOptions.IgnoreCase)
        If Not subjectMatch.Success Then Return

        Dim primaryOwnerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim entity As String = NormalizeIdentifier(subjectMatch.Groups("entity").Value)
        ' A stop-word entity, e.g. "the" in "the summary", yields no primary owner.
        If String.IsNullOrWhiteSpace(entity) OrElse CommonSchemaStopWords.Contains(entity) Then Return

        primaryOwnerTokens.Add(entity)
        For Each [variant] In GetSemanticVariants(entity, vocabulary)
            primaryOwnerTokens.Add([variant])
            concepts.SubjectTokens.Add([variant])
        Next

        Dim addressSensitiveFields As String() = {
            "address", "name", "names", "first", "last", "firstname", "lastname",
            "city", "state", "zip", "postal"
        }

        For Each fieldText As String In addressSensitiveFields
            ' Tests for the word standing alone between non-identifier characters: "first" does
            ' not match inside "firstname", while "firstname" matches itself.
            Dim explicit As Boolean = Regex.IsMatch(
                text,
                $"(?<![A-Za-z0-9_]){Regex.Escape(fieldText)}(?![A-Za-z0-9_])",
                RegexOptions.IgnoreCase)

            For Each [variant] In GetSemanticVariants(fieldText, vocabulary)
                ' A variant is owned by the primary subject when its word appears in the request,
                ' or when an earlier pass already requested it as output.
                If explicit OrElse concepts.OutputTokens.Contains([variant]) Then
                    concepts.OutputTokens.Add([variant])
                    AddConceptOwner(concepts.OutputTokenOwners, [variant], primaryOwnerTokens)
                End If
            Next
        Next
    End Sub

End Class
