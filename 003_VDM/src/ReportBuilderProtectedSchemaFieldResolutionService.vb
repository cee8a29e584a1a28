' Finds which schema columns a report request's lookup terms refer to, by gathering scored matches
' from several sources and reducing them to a ranked list with one entry per column.
' ResolveProtectedSchemaFieldMatches first tries exact identifiers in column descriptions and
' returns those alone when they cover every required term. Otherwise it merges locally scored
' candidates, multi-term matches, schema-index hits and columns reached through aliases in the
' current SQL, then finalizes them. The current SQL and its projections come from callbacks given
' at construction, and a missing callback yields empty input, so that source adds nothing. Under
' Option Compare Text, string = and Select Case comparisons in this file ignore case.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderProtectedSchemaFieldResolutionService

    ''' <summary>
    ''' Never Nothing after construction, because a null argument is replaced by an empty callbacks
    ''' object. The wrappers at the end of the class therefore only need to check each individual
    ''' delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderProtectedSchemaFieldResolutionCallbacks
    ''' <summary>
    ''' Upper bound given to Take in both finalize methods. Take returns nothing for a count below
    ''' one, so zero or a negative value makes every finalized list empty.
    ''' </summary>
    Private ReadOnly _maxFinalMatches As Integer

    Friend Sub New(callbacks As ReportBuilderProtectedSchemaFieldResolutionCallbacks, maxFinalMatches As Integer)
        _callbacks = If(callbacks, New ReportBuilderProtectedSchemaFieldResolutionCallbacks())
        _maxFinalMatches = maxFinalMatches
    End Sub

    ''' <summary>
    ''' Delegates to the shared matching service, so instance callers get the same scoring as the
    ''' shared path. ResolveProtectedSchemaFieldMatches keeps this result only when its confidence
    ''' is at least 55.
    ''' </summary>
    Friend Function BuildLocalSchemaLookupMatch(candidate As SchemaLookupCandidate, lookupTerms As List(Of SchemaLookupTerm), connectionName As String) As SchemaLookupResolvedMatch
        Return ReportBuilderSchemaLookupMatchingService.BuildLocalSchemaLookupMatch(candidate, lookupTerms, connectionName)
    End Function

    Friend Function ResolveFacsDescriptionFieldCodeMatches(connectionName As String,
                                                           descriptionProfile As SchemaLookupTextProfile,
                                                           lookupTerms As List(Of SchemaLookupTerm),
                                                           Optional forceFacsFieldLookup As Boolean = False) As List(Of String)
        ' Pass-through that forwards forceFacsFieldLookup unchanged; when the caller omits the
        ' flag, the default is False.
        Return ReportBuilderSchemaLookupMatchingService.ResolveFacsDescriptionFieldCodeMatches(connectionName,
                                                                                              descriptionProfile,
                                                                                              lookupTerms,
                                                                                              forceFacsFieldLookup)
    End Function

    Friend Function IsFacsSchemaProfile(connectionName As String) As Boolean
        Return ReportBuilderSchemaLookupMatchingService.IsFacsSchemaProfile(connectionName)
    End Function

    ''' <summary>
    ''' True when the shared service already treats the connection as a FACS profile. Otherwise the
    ''' request text must contain FACS, whitespace and then one of the listed field words. "list
    ''' FACS field codes" matches, but "FACSIMILE" and a lone "FACS" do not, because the pattern
    ''' needs the whitespace and a listed word between word boundaries.
    ''' </summary>
    Friend Function IsFacsFieldLookup(connectionName As String, effectiveTaskRequest As String) As Boolean
        If IsFacsSchemaProfile(connectionName) Then
            Return True
        End If

        ' Nothing is replaced by an empty string before the regex runs, so a null request simply
        ' fails to match.
        Return Regex.IsMatch(If(effectiveTaskRequest, ""),
                             "\bFACS\s+(?:field|fields|field\s+codes?|codes?|mnemonics?)\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Tests the effective task request first and then the latest user message, so a FACS mention
    ''' in either text is enough. A null context becomes an empty connection name and an empty
    ''' message, which leaves only the regex on the task request able to return True.
    ''' </summary>
    Friend Function IsFacsFieldLookup(context As ReportBuilderRequestContext, effectiveTaskRequest As String) As Boolean
        If IsFacsFieldLookup(If(context?.ConnectionName, ""), effectiveTaskRequest) Then
            Return True
        End If

        Return IsFacsFieldLookup(If(context?.ConnectionName, ""), If(context?.LatestUserMessage, ""))
    End Function

    ''' <summary>
    ''' The four structural modes return False before the request is even looked at. After that, a
    ''' blank request returns False, and "concept" mode returns True. Any other mode, including an
    ''' empty one, depends only on columnSelectionMode: a plan with no mode and " Matching_Terms "
    ''' gives True once trimmed and compared without case. A null plan gives False.
    ''' </summary>
    Friend Function ShouldResolveProtectedSchemaFields(effectiveTaskRequest As String, retrievalPlan As SchemaLookupRetrievalPlanPayload) As Boolean
        Dim retrievalMode = If(retrievalPlan?.retrievalMode, "").Trim()

        If String.Equals(retrievalMode, "table_inventory", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(retrievalMode, "relationships", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(retrievalMode, "table_columns", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(retrievalMode, "table_and_relationships", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(effectiveTaskRequest) Then
            Return False
        End If

        If String.Equals(retrievalMode, "concept", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(If(retrievalPlan?.columnSelectionMode, "").Trim(), "matching_terms", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns an empty list when there are no candidates or no lookup terms. Every other path ends
    ''' in FinalizeSchemaLookupMatches, so callers always get ranked matches, one per column, capped
    ''' at the configured maximum.
    ''' </summary>
    Friend Function ResolveProtectedSchemaFieldMatches(context As ReportBuilderRequestContext,
                                                       catalog As ReportBuilderSchemaCatalog,
                                                       candidates As List(Of SchemaLookupCandidate),
                                                       lookupTerms As List(Of SchemaLookupTerm),
                                                       effectiveTaskRequest As String) As List(Of SchemaLookupResolvedMatch)
        Dim matches As New List(Of SchemaLookupResolvedMatch)()

        If candidates Is Nothing OrElse candidates.Count = 0 OrElse
           lookupTerms Is Nothing OrElse lookupTerms.Count = 0 Then
            Return matches
        End If

        ' Fast path: when exact description identifiers alone cover every required term, the index
        ' query and the current-SQL parsing are skipped entirely. With no required terms the
        ' coverage check is False, so the full merge below runs.
        Dim exactDescriptionMatches = ResolveExactDescriptionSchemaLookupMatches(candidates, lookupTerms)
        If HasCompleteRequiredTermCoverage(exactDescriptionMatches, lookupTerms) Then
            Return FinalizeSchemaLookupMatches(exactDescriptionMatches)
        End If

        ' Local scores below 55 are dropped here, before merging. A null context falls back to an
        ' empty connection name, both for this call and for the multi-required call below.
        matches.AddRange(candidates.Select(Function(candidate) BuildLocalSchemaLookupMatch(candidate, lookupTerms, If(context?.ConnectionName, ""))) _
                                            .Where(Function(match) match IsNot Nothing AndAlso match.Confidence >= 55))

        matches.AddRange(ReportBuilderSchemaLookupMatchingService.BuildMultiRequiredSchemaLookupMatches(candidates, lookupTerms, If(context?.ConnectionName, "")))
        matches.AddRange(ResolveIndexedSchemaColumnMatches(context, candidates, lookupTerms))
        matches.AddRange(ResolveCurrentSqlAliasSchemaLookupMatches(context, catalog, lookupTerms))
        ' Sources are appended in a fixed order, and that order decides ties. Finalization uses a
        ' stable sort and keeps the first match within each column group. For example, an exact
        ' description match at 100 that was added last loses to an earlier 100 for the same table
        ' and column.
        matches.AddRange(exactDescriptionMatches)
        Return FinalizeSchemaLookupMatches(matches)
    End Function

    ''' <summary>
    ''' True only when at least one required term exists and each required term is covered by some
    ''' match, as judged by the shared service. For example, with required A and B and optional C,
    ''' matches covering A and C give False.
    ''' </summary>
    Private Shared Function HasCompleteRequiredTermCoverage(matches As List(Of SchemaLookupResolvedMatch),
                                                            lookupTerms As List(Of SchemaLookupTerm)) As Boolean
        If matches Is Nothing OrElse matches.Count = 0 OrElse lookupTerms Is Nothing Then
            Return False
        End If

        Dim requiredTerms = lookupTerms.Where(Function(term) term IsNot Nothing AndAlso term.Required).ToList()
        Return requiredTerms.Count > 0 AndAlso requiredTerms.All(Function(term) matches.Any(Function(match) ReportBuilderSchemaLookupMatchingService.SchemaResolvedMatchCoversTerm(match, term)))
    End Function

    ''' <summary>
    ''' Groups by "table|column" without regard to case, so Orders.Total and ORDERS.total merge into
    ''' one entry. Each group keeps its highest confidence, and the first added wins a tie. The
    ''' survivors are then sorted by confidence descending, then by table and column ascending, and
    ''' capped. With Orders.Total at 70, orders.total at 95 and Customers.Name at 95, the result is
    ''' Customers.Name and then orders.total, because "C" sorts before "o".
    ''' </summary>
    Friend Function FinalizeSchemaLookupMatches(matches As List(Of SchemaLookupResolvedMatch)) As List(Of SchemaLookupResolvedMatch)
        If matches Is Nothing OrElse matches.Count = 0 Then
            Return New List(Of SchemaLookupResolvedMatch)()
        End If

        Return matches _
            .GroupBy(Function(match) $"{match.Candidate.TableName}|{match.Candidate.ColumnName}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.OrderByDescending(Function(match) match.Confidence).First()) _
            .OrderByDescending(Function(match) match.Confidence) _
            .ThenBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .Take(_maxFinalMatches) _
            .ToList()
    End Function

    ''' <summary>
    ''' Same grouping as FinalizeSchemaLookupMatches, but source priority outranks confidence both
    ''' within a group and in the final order. For example, a current_sql_physical_schema match at
    ''' 96 beats a description_metadata match at 100 for the same column, because priority 4 is
    ''' higher than 2.
    ''' </summary>
    Friend Function FinalizeFacsSchemaLookupMatches(matches As List(Of SchemaLookupResolvedMatch)) As List(Of SchemaLookupResolvedMatch)
        If matches Is Nothing OrElse matches.Count = 0 Then
            Return New List(Of SchemaLookupResolvedMatch)()
        End If

        Return matches _
            .GroupBy(Function(match) $"{match.Candidate.TableName}|{match.Candidate.ColumnName}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group)
                        Return group _
                            .OrderByDescending(Function(match) ResolveFacsSchemaMatchPriority(match)) _
                            .ThenByDescending(Function(match) match.Confidence) _
                            .First()
                    End Function) _
            .OrderByDescending(Function(match) ResolveFacsSchemaMatchPriority(match)) _
            .ThenByDescending(Function(match) match.Confidence) _
            .ThenBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .Take(_maxFinalMatches) _
            .ToList()
    End Function

    ''' <summary>
    ''' Gives the same result as the general exact-description pass; the connection name does not
    ''' affect it.
    ''' </summary>
    Friend Function ResolveFacsDescriptionSchemaLookupMatches(candidates As List(Of SchemaLookupCandidate),
                                                              lookupTerms As List(Of SchemaLookupTerm),
                                                              connectionName As String) As List(Of SchemaLookupResolvedMatch)
        Return ResolveExactDescriptionSchemaLookupMatches(candidates, lookupTerms)
    End Function

    ''' <summary>
    ''' Considers only required terms. A term qualifies only when at least one of its Variants is a
    ''' compact identifier according to the shared service; the Term text itself is not tested, so a
    ''' term without variants is skipped. A candidate can be added once for each qualifying term,
    ''' and finalization later collapses those duplicates.
    ''' </summary>
    Friend Function ResolveExactDescriptionSchemaLookupMatches(candidates As List(Of SchemaLookupCandidate),
                                                               lookupTerms As List(Of SchemaLookupTerm)) As List(Of SchemaLookupResolvedMatch)
        Dim matches As New List(Of SchemaLookupResolvedMatch)()

        If candidates Is Nothing OrElse lookupTerms Is Nothing Then
            Return matches
        End If

        For Each lookupTerm In lookupTerms.Where(Function(term) term IsNot Nothing AndAlso term.Required)
            Dim sourceVariants = If(lookupTerm.Variants, New List(Of String)())
            If Not sourceVariants.Any(Function(value) ReportBuilderSchemaLookupMatchingService.IsCompactSchemaIdentifierTerm(value)) Then
                Continue For
            End If

            ' Each term is rewrapped as a single required description-scope term. This makes the
            ' shared matcher read only the description text, whatever scope the original term had.
            Dim exactDescriptionTerms As New List(Of SchemaLookupTerm) From {
                New SchemaLookupTerm With {
                    .Term = lookupTerm.Term,
                    .Variants = lookupTerm.Variants,
                    .MatchScope = "description",
                    .Required = True
                }
            }

            For Each candidate In candidates
                ' A candidate with no description cannot yield an exact description identifier, so
                ' it is skipped before a text profile is built.
                If candidate Is Nothing OrElse String.IsNullOrWhiteSpace(candidate.Description) Then
                    Continue For
                End If

                Dim profile = ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(candidate.Description)
                Dim exactIdentifiers = ReportBuilderSchemaLookupMatchingService.ResolveExactDescriptionIdentifierMatches(profile, exactDescriptionTerms)

                If exactIdentifiers.Count = 0 Then
                    Continue For
                End If

                ' When several identifiers hit, they are joined with ", " into both the reason and
                ' MatchedTerm, and the match still carries a fixed confidence of 100.
                Dim exactIdentifierText = String.Join(", ", exactIdentifiers)

                matches.Add(New SchemaLookupResolvedMatch With {
                    .Candidate = candidate,
                    .Confidence = 100,
                    .Reason = $"Exact identifier matched schema description metadata: {exactIdentifierText}",
                    .Source = "description_metadata",
                    .MatchType = "description_identifier",
                    .MatchedTerm = exactIdentifierText
                })
            Next
        Next

        Return matches
    End Function

    Private Shared Function IsGenericFacsLookupTerm(lookupTerm As SchemaLookupTerm) As Boolean
        If lookupTerm Is Nothing Then
            Return True
        End If

        Dim tokens As New List(Of String)

        If Not String.IsNullOrWhiteSpace(lookupTerm.Term) Then
            tokens.Add(lookupTerm.Term)
        End If

        For Each [variant] In If(lookupTerm.Variants, New List(Of String)())
            If Not String.IsNullOrWhiteSpace([variant]) Then
                tokens.Add([variant])
            End If
        Next

        If tokens.Count = 0 Then
            Return True
        End If

        Dim normalizedValues = tokens _
            .Select(Function(value) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .ToList()

        Return normalizedValues.Where(Function(value) Not IsGenericFacsLookupToken(value)).ToList().Count = 0
    End Function

    Private Shared Function IsGenericFacsLookupToken(value As String) As Boolean
        Select Case If(value, "").Trim().ToUpperInvariant()
            Case "FACS", "FAC", "FIELD", "FIELDS", "FIELDNAME", "FIELDNAMES",
                 "CODE", "CODES", "FAX", "FAXNUMBER", "FAXNO", "FACSIMILE", "FACSIMILENUMBER",
                 "NUMBER", "NAME", "SQL", "TABLE", "COLUMN", "CLIENTNOTES", "CLIENTNOTE"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function HasSufficientFacsFastPathCoverage(matches As List(Of SchemaLookupResolvedMatch),
                                                              lookupTerms As List(Of SchemaLookupTerm)) As Boolean
        If matches Is Nothing OrElse matches.Count = 0 OrElse lookupTerms Is Nothing OrElse lookupTerms.Count = 0 Then
            Return False
        End If

        Dim requiredTerms = lookupTerms _
            .Where(Function(term) term IsNot Nothing AndAlso term.Required AndAlso Not IsGenericFacsLookupTerm(term)) _
            .ToList()
        If requiredTerms.Count = 0 Then
            Return False
        End If

        Dim strongMatches = matches _
            .Where(Function(match) match IsNot Nothing AndAlso match.Candidate IsNot Nothing AndAlso match.Confidence >= 90) _
            .ToList()
        If strongMatches.Count = 0 Then
            Return False
        End If

        Return requiredTerms.All(Function(term) strongMatches.Any(Function(match) FacsFastPathMatchCoversTerm(match, term)))
    End Function

    Private Shared Function FacsFastPathMatchCoversTerm(match As SchemaLookupResolvedMatch, lookupTerm As SchemaLookupTerm) As Boolean
        If match Is Nothing OrElse lookupTerm Is Nothing Then
            Return False
        End If

        Dim valueSet = BuildNormalizedSchemaValueSet((If(lookupTerm.Variants, New List(Of String)())).Concat(New String() {lookupTerm.Term}))
        If valueSet.Count = 0 Then
            Return False
        End If

        Dim matchTokens = BuildNormalizedSchemaValueSet(New String() {
            If(match.MatchedTerm, ""),
            If(match.Candidate?.ColumnName, ""),
            If(match.Candidate?.TableName, "")
        })

        Return matchTokens.Any(Function(value) valueSet.Contains(value))
    End Function

    Private Shared Function BuildNormalizedSchemaValueSet(values As IEnumerable(Of String)) As HashSet(Of String)
        Dim valueSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If values Is Nothing Then
            Return valueSet
        End If

        For Each value In values
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            AddNormalizedSchemaValue(valueSet, value)
            For Each token As Match In Regex.Matches(value, "[A-Za-z][A-Za-z0-9_]*|\d+")
                AddNormalizedSchemaValue(valueSet, token.Value)
            Next
        Next

        Return valueSet
    End Function

    Private Shared Sub AddNormalizedSchemaValue(values As HashSet(Of String), rawValue As String)
        If values Is Nothing OrElse String.IsNullOrWhiteSpace(rawValue) Then
            Return
        End If

        Dim normalizedValue = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(rawValue)
        If Not String.IsNullOrWhiteSpace(normalizedValue) Then
            values.Add(normalizedValue)
        End If

        Dim compactValue = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupSeparatorless(rawValue)
        If Not String.IsNullOrWhiteSpace(compactValue) Then
            values.Add(compactValue)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the alias path, no lookup terms are involved: every alias.column reference in the
    ''' current SQL becomes a match, provided its alias was bound in a FROM or JOIN and its column
    ''' exists in the catalog. A missing current SQL, a null catalog or no alias bindings all return
    ''' an empty list.
    ''' </summary>
    Friend Function ResolveCurrentSqlPhysicalSchemaLookupMatches(context As ReportBuilderRequestContext,
                                                                 catalog As ReportBuilderSchemaCatalog) As List(Of SchemaLookupResolvedMatch)
        Dim matches As New List(Of SchemaLookupResolvedMatch)
        Dim currentSql = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(currentSql) OrElse catalog Is Nothing Then
            Return matches
        End If

        Dim aliasMap = ExtractSqlTableAliasMap(currentSql)
        If aliasMap.Count = 0 Then
            Return matches
        End If

        ' The pattern also matches schema-qualified table names. In "FROM dbo.Orders o",
        ' "dbo.Orders" is read as alias dbo and column Orders; it is dropped at the alias-map
        ' check unless the query binds an alias named dbo. A column referenced several times
        ' yields several matches, and finalization merges them.
        For Each match As Match In Regex.Matches(currentSql,
                                                 "(?<alias>[A-Za-z_][A-Za-z0-9_]*)\s*\.\s*(?:\[(?<bracket>[^\]]+)\]|(?<plain>[A-Za-z_][A-Za-z0-9_]*))",
                                                 RegexOptions.IgnoreCase)
            Dim aliasName = match.Groups("alias").Value.Trim()
            Dim columnName = (If(match.Groups("bracket").Success, match.Groups("bracket").Value, match.Groups("plain").Value)).Trim()

            If String.IsNullOrWhiteSpace(aliasName) OrElse String.IsNullOrWhiteSpace(columnName) Then
                Continue For
            End If

            Dim tableKey = ""
            If Not aliasMap.TryGetValue(aliasName, tableKey) Then
                Continue For
            End If

            Dim catalogColumn = FindCatalogColumn(catalog, tableKey, columnName)
            If catalogColumn Is Nothing Then
                Continue For
            End If

            ' The CURRENT_SQL_PHYSICAL row id prefix and the current_sql_physical_schema source
            ' keep these matches apart from alias matches; that source gets the top FACS priority.
            ' Confidence is 100 when the catalog column has a description and 96 otherwise.
            matches.Add(New SchemaLookupResolvedMatch With {
                .Candidate = New SchemaLookupCandidate With {
                    .RowId = $"CURRENT_SQL_PHYSICAL:{tableKey}.{catalogColumn.Name}",
                    .TableName = tableKey,
                    .ColumnName = catalogColumn.Name,
                    .DataType = If(catalogColumn.DataType, ""),
                    .Description = If(catalogColumn.Description, "")
                },
                .Confidence = If(String.IsNullOrWhiteSpace(catalogColumn.Description), 96, 100),
                .Reason = $"Current SQL physical column resolved against live schema: {aliasName}.{columnName} -> {tableKey}.{catalogColumn.Name}",
                .Source = "current_sql_physical_schema",
                .MatchType = "current_sql_physical_column",
                .MatchedTerm = $"{aliasName}.{columnName}"
            })
        Next

        Return matches
    End Function

    ''' <summary>
    ''' Queries the schema column index once for every term value and keeps only hits that
    ''' correspond to a supplied candidate. Index hits never create new candidates. Candidates that
    ''' repeat a table and column collapse to the first one seen. A null context, blank connection
    ''' name, or null candidate or term list returns an empty list.
    ''' </summary>
    Friend Function ResolveIndexedSchemaColumnMatches(context As ReportBuilderRequestContext,
                                                      candidates As List(Of SchemaLookupCandidate),
                                                      lookupTerms As List(Of SchemaLookupTerm)) As List(Of SchemaLookupResolvedMatch)
        Dim matches As New List(Of SchemaLookupResolvedMatch)()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) OrElse candidates Is Nothing OrElse lookupTerms Is Nothing Then
            Return matches
        End If

        Dim candidateLookup = candidates _
            .Where(Function(candidate) candidate IsNot Nothing) _
            .GroupBy(Function(candidate) $"{candidate.TableName}|{candidate.ColumnName}", StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.OrdinalIgnoreCase)

        ' Terms scoped to table_name are left out of both the batch query and the per-term pass,
        ' so they never produce index matches.
        Dim indexedSearchTerms = lookupTerms _
            .Where(Function(term) term IsNot Nothing AndAlso ShouldSearchSchemaColumnIndexForScope(term.MatchScope)) _
            .ToList()
        Dim allSearchValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each lookupTerm In indexedSearchTerms
            If Not String.IsNullOrWhiteSpace(lookupTerm.Term) Then
                allSearchValues.Add(lookupTerm.Term)
            End If

            For Each [variant] In If(lookupTerm.Variants, New List(Of String)())
                If Not String.IsNullOrWhiteSpace([variant]) Then
                    allSearchValues.Add([variant])
                End If
            Next
        Next

        ' A single batch call serves all terms. Its results are then looked up per term by the
        ' exact search value string that produced them.
        Dim batchIndexMatches = KnowledgeRetrievalIndexService.SelectRelevantSchemaColumnsBatch(context.ConnectionName, allSearchValues, 25)

        For Each lookupTerm In indexedSearchTerms
            ' Values are gathered again for each term, so every match records that term's
            ' MatchClass and the specific value that hit. A value shared by two terms therefore
            ' produces a match for each term.
            Dim searchValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If Not String.IsNullOrWhiteSpace(lookupTerm.Term) Then
                searchValues.Add(lookupTerm.Term)
            End If

            For Each [variant] In If(lookupTerm.Variants, New List(Of String)())
                If Not String.IsNullOrWhiteSpace([variant]) Then
                    searchValues.Add([variant])
                End If
            Next

            For Each searchValue In searchValues
                Dim indexMatches As List(Of KnowledgeSchemaColumnSearchResult) = Nothing
                If Not batchIndexMatches.TryGetValue(searchValue, indexMatches) Then
                    Continue For
                End If

                For Each indexMatch In indexMatches
                    ' AndAlso binds tighter than OrElse, so a hit is skipped when it is null, or
                    ' when its score is below 55 and its type is not exact_description_token. An
                    ' exact description token at score 42 is kept.
                    If indexMatch Is Nothing OrElse indexMatch.Score < 55 AndAlso Not String.Equals(indexMatch.MatchType, "exact_description_token", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    If Not SchemaColumnIndexMatchAllowedForScope(lookupTerm.MatchScope, indexMatch.MatchType) Then
                        Continue For
                    End If

                    ' Built without changing case, but the candidate dictionary ignores case, so
                    ' an index table key differing only in case still finds its candidate.
                    Dim candidateKey = $"{indexMatch.TableKey}|{indexMatch.ColumnName}"
                    Dim candidate As SchemaLookupCandidate = Nothing
                    If Not candidateLookup.TryGetValue(candidateKey, candidate) Then
                        Continue For
                    End If

                    ' Confidence is clamped into the range 55 to 100. A kept exact description
                    ' token scored 42 becomes 55, and a score of 130 becomes 100.
                    matches.Add(New SchemaLookupResolvedMatch With {
                        .Candidate = candidate,
                        .Confidence = Math.Max(55, Math.Min(100, CInt(indexMatch.Score))),
                        .Reason = $"SQLite schema index match: {indexMatch.MatchType}; term `{searchValue}`; tokens {String.Join(", ", indexMatch.MatchedTokens.Take(8))}",
                        .Source = "sqlite_schema_index",
                        .MatchType = indexMatch.MatchType,
                        .MatchedTerm = searchValue,
                        .MatchClass = lookupTerm.MatchClass
                    })
                Next
            Next
        Next

        Return matches
    End Function

    ''' <summary>
    ''' Every scope except normalized "table_name" is searched, including empty and unrecognized
    ''' scopes.
    ''' </summary>
    Friend Shared Function ShouldSearchSchemaColumnIndexForScope(matchScope As String) As Boolean
        Return ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(matchScope) <> "table_name"
    End Function

    ''' <summary>
    ''' column_name accepts only the three column match types, and description accepts only the two
    ''' description-token types. "any", and every other scope including an empty one, accepts all
    ''' match types. For example, scope "description" with match type "column_token" gives False,
    ''' and that index hit is dropped.
    ''' </summary>
    Friend Shared Function SchemaColumnIndexMatchAllowedForScope(matchScope As String, matchType As String) As Boolean
        Dim normalizedScope = ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(matchScope)
        Dim normalizedMatchType = If(matchType, "").Trim()

        Select Case normalizedScope
            Case "column_name"
                Return String.Equals(normalizedMatchType, "exact_normalized_column", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(normalizedMatchType, "partial_normalized_column", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(normalizedMatchType, "column_token", StringComparison.OrdinalIgnoreCase)
            Case "description"
                Return String.Equals(normalizedMatchType, "description_token", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(normalizedMatchType, "exact_description_token", StringComparison.OrdinalIgnoreCase)
            Case "any"
                Return True
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Uses the current SQL's output column aliases. When a projection's alias matches a lookup
    ''' term, the first alias.column reference in its expression is resolved through the FROM/JOIN
    ''' alias map and checked against the catalog. Given "SELECT ISNULL(o.Total, 0) AS [Order Total]
    ''' FROM Orders o", a term the shared matcher scores above zero against "Order Total" yields
    ''' Orders.Total at confidence 98, with MatchedTerm set to "Order Total".
    ''' </summary>
    Friend Function ResolveCurrentSqlAliasSchemaLookupMatches(context As ReportBuilderRequestContext,
                                                              catalog As ReportBuilderSchemaCatalog,
                                                              lookupTerms As List(Of SchemaLookupTerm)) As List(Of SchemaLookupResolvedMatch)
        Dim matches As New List(Of SchemaLookupResolvedMatch)
        Dim currentSql = ResolveCurrentSqlForModification(context)
        If String.IsNullOrWhiteSpace(currentSql) OrElse catalog Is Nothing OrElse lookupTerms Is Nothing OrElse lookupTerms.Count = 0 Then
            Return matches
        End If

        ' Terms are filtered before the SQL is parsed, so no regex work happens when no term has a
        ' scope that can be compared against aliases.
        Dim aliasComparableTerms = lookupTerms.Where(Function(term) term IsNot Nothing AndAlso IsCurrentSqlAliasComparableScope(term.MatchScope)).ToList()
        If aliasComparableTerms.Count = 0 Then
            Return matches
        End If

        Dim aliasMap = ExtractSqlTableAliasMap(currentSql)
        If aliasMap.Count = 0 Then
            Return matches
        End If

        ' The projection callback returns an empty list when none was supplied, and then this loop
        ' adds nothing.
        For Each projection In ExtractSqlProjections(currentSql)
            If projection Is Nothing OrElse String.IsNullOrWhiteSpace(projection.AliasName) OrElse Not SchemaLookupAliasMatchesTerms(projection.AliasName, aliasComparableTerms) Then
                Continue For
            End If

            ' Only the first alias.column reference in the expression is used. For example,
            ' ISNULL(o.Total, 0) maps to o.Total. An unbracketed name stops at the first
            ' character that is not a letter, digit or underscore.
            Dim expressionMatch = Regex.Match(If(projection.Expression, ""),
                                              "(?<alias>[A-Za-z_][A-Za-z0-9_]*)\s*\.\s*(?:\[(?<bracket>[^\]]+)\]|(?<plain>[A-Za-z_][A-Za-z0-9_]*))",
                                              RegexOptions.IgnoreCase)
            If Not expressionMatch.Success Then
                Continue For
            End If

            Dim sourceAlias = expressionMatch.Groups("alias").Value.Trim()
            Dim columnName = (If(expressionMatch.Groups("bracket").Success,
                                expressionMatch.Groups("bracket").Value,
                                expressionMatch.Groups("plain").Value)).Trim()

            If String.IsNullOrWhiteSpace(sourceAlias) OrElse String.IsNullOrWhiteSpace(columnName) Then
                Continue For
            End If

            Dim tableKey = ""
            If Not aliasMap.TryGetValue(sourceAlias, tableKey) Then
                Continue For
            End If

            Dim catalogColumn = FindCatalogColumn(catalog, tableKey, columnName)
            If catalogColumn Is Nothing Then
                Continue For
            End If

            matches.Add(New SchemaLookupResolvedMatch With {
                .Candidate = New SchemaLookupCandidate With {
                    .RowId = $"CURRENT_SQL:{tableKey}.{catalogColumn.Name}",
                    .TableName = tableKey,
                    .ColumnName = catalogColumn.Name,
                    .DataType = If(catalogColumn.DataType, ""),
                    .Description = If(catalogColumn.Description, "")
                },
                .Confidence = 98,
                .Reason = $"Current SQL alias mapping validated against live schema: [{projection.AliasName}] -> {tableKey}.{catalogColumn.Name}",
                .Source = "current_sql_schema_validated",
                .MatchType = "current_sql_alias",
                .MatchedTerm = projection.AliasName
            })
        Next

        Return matches
    End Function

    ''' <summary>
    ''' Only "any" and "column_name" qualify. Description, table_name and unknown scopes are
    ''' excluded here, whereas the index scope filter lets unknown scopes through.
    ''' </summary>
    Private Shared Function IsCurrentSqlAliasComparableScope(matchScope As String) As Boolean
        Select Case ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(matchScope)
            Case "any", "column_name"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Builds the alias text profile once and returns True at the first term with a positive match
    ''' strength against it. A null or empty term list returns False.
    ''' </summary>
    Friend Function SchemaLookupAliasMatchesTerms(aliasName As String,
                                                  lookupTerms As List(Of SchemaLookupTerm)) As Boolean
        Dim aliasProfile = ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(aliasName)
        For Each lookupTerm In If(lookupTerms, New List(Of SchemaLookupTerm)())
            If lookupTerm Is Nothing Then
                Continue For
            End If

            If ReportBuilderSchemaLookupMatchingService.ResolveSchemaTermMatchStrength(lookupTerm, aliasProfile) > 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reads FROM and JOIN clauses: a table name of up to three dot-separated parts, each bracketed
    ''' or plain, then an optional AS and an alias that must not be one of the listed keywords.
    ''' "FROM [dbo].[Order Items] AS oi JOIN Customers c" maps oi to "dbo.Order Items" and c to
    ''' "Customers". "FROM Orders WHERE" adds nothing, because WHERE is rejected as an alias. A
    ''' parenthesized subquery after FROM does not match.
    ''' </summary>
    Friend Function ExtractSqlTableAliasMap(sql As String) As Dictionary(Of String, String)
        Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each match As Match In Regex.Matches(If(sql, ""),
                                                 "\b(?:FROM|JOIN)\s+" &
                                                 "(?<table>(?:\[[^\]]+\]|[A-Za-z0-9_]+)(?:\s*\.\s*(?:\[[^\]]+\]|[A-Za-z0-9_]+)){0,2})" &
                                                 "\s+(?:AS\s+)?(?!(?:WHERE|JOIN|INNER|LEFT|RIGHT|FULL|CROSS|OUTER|ON|GROUP|ORDER|HAVING|UNION|EXCEPT|INTERSECT|WITH|OPTION|APPLY|PIVOT|UNPIVOT|FOR|SELECT)\b)(?<alias>[A-Za-z_][A-Za-z0-9_]*)\b",
                                                 RegexOptions.IgnoreCase)
            Dim tableKey = NormalizeSqlTableIdentifier(match.Groups("table").Value)
            Dim aliasName = match.Groups("alias").Value.Trim()

            If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(aliasName) Then
                Continue For
            End If

            ' Alias keys ignore case, and the last binding of a repeated alias wins.
            map(aliasName) = tableKey
        Next

        Return map
    End Function

    ''' <summary>
    ''' Removes every square bracket and collapses whitespace around dots, while keeping spaces
    ''' inside names. For example, "[dbo] . [Order Items]" becomes "dbo.Order Items".
    ''' </summary>
    Friend Function NormalizeSqlTableIdentifier(value As String) As String
        Return Regex.Replace(If(value, "").Replace("[", "").Replace("]", ""), "\s*\.\s*", ".").Trim()
    End Function

    ''' <summary>
    ''' The table key must equal a catalog table's Key exactly apart from case, so "dbo.Orders" does
    ''' not find a table keyed "Orders". Column names are compared after identifier normalization on
    ''' both sides, and the first matching column wins. A missing catalog, table list or table
    ''' returns Nothing.
    ''' </summary>
    Friend Function FindCatalogColumn(catalog As ReportBuilderSchemaCatalog,
                                      tableKey As String,
                                      columnName As String) As ReportBuilderSchemaColumnMetadata
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then
            Return Nothing
        End If

        Dim normalizedColumn = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
        Dim catalogTable = catalog.Tables _
            .FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key, tableKey, StringComparison.OrdinalIgnoreCase))

        If catalogTable Is Nothing Then
            Return Nothing
        End If

        Return (If(catalogTable.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())) _
            .FirstOrDefault(Function(column) column IsNot Nothing AndAlso
                                             String.Equals(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(column.Name),
                                                           normalizedColumn,
                                                           StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Does nothing without a context. Otherwise it logs one event that summarizes schema size,
    ''' candidates, lookup terms, required-term coverage and every match, with the chat id,
    ''' connection name and report-builder chat type.
    ''' </summary>
    Friend Sub LogProtectedSchemaFieldResolution(context As ReportBuilderRequestContext,
                                                 catalog As ReportBuilderSchemaCatalog,
                                                 effectiveTaskRequest As String,
                                                 candidates As List(Of SchemaLookupCandidate),
                                                 lookupTerms As List(Of SchemaLookupTerm),
                                                 matches As List(Of SchemaLookupResolvedMatch))
        If context Is Nothing Then
            Return
        End If

        ' Covered and uncovered lists use the same coverage test as the fast path, trimmed and
        ' de-duplicated by text without case. A required term with blank text counts in
        ' requiredTermCount but appears in neither list, so it cannot make allRequiredTermsCovered
        ' false.
        Dim requiredTerms = If(lookupTerms, New List(Of SchemaLookupTerm)()).Where(Function(term) term IsNot Nothing AndAlso term.Required).ToList()
        Dim coveredRequiredTerms = requiredTerms _
            .Where(Function(term) If(matches, New List(Of SchemaLookupResolvedMatch)()).Any(Function(match) ReportBuilderSchemaLookupMatchingService.SchemaResolvedMatchCoversTerm(match, term))) _
            .Select(Function(term) If(term.Term, "").Trim()) _
            .Where(Function(term) Not String.IsNullOrWhiteSpace(term)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        Dim uncoveredRequiredTerms = requiredTerms _
            .Where(Function(term) Not If(matches, New List(Of SchemaLookupResolvedMatch)()).Any(Function(match) ReportBuilderSchemaLookupMatchingService.SchemaResolvedMatchCoversTerm(match, term))) _
            .Select(Function(term) If(term.Term, "").Trim()) _
            .Where(Function(term) Not String.IsNullOrWhiteSpace(term)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        ' embeddingFallbackUsed is inferred only from a match reason that contains the word
        ' "embedding". The index and current-SQL counts are keyed on the Source strings assigned
        ' in this class.
        BridgitChatLogger.LogEvent(context.ChatId,
                                   "reportbuilder.protected_schema_field_resolution",
                                   New With {
                                       .connectionName = context.ConnectionName,
                                       .schemaFingerprint = If(catalog?.SchemaFingerprint, ""),
                                       .effectiveTaskRequest = If(effectiveTaskRequest, ""),
                                       .schemaTableCount = If(catalog?.Tables?.Count, 0),
                                       .schemaColumnCount = If(catalog Is Nothing, 0, If(catalog.Tables?.Sum(Function(table) If(table?.Columns?.Count, 0)), 0)),
                                       .candidateColumnCount = If(candidates?.Count, 0),
                                       .candidateDescribedColumnCount = If(candidates, New List(Of SchemaLookupCandidate)()).AsEnumerable().Count(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Description)),
                                       .lookupTerms = If(lookupTerms, New List(Of SchemaLookupTerm)()).Select(Function(term) New With {
                                           .Term = If(term?.Term, ""),
                                           .Variants = If(term?.Variants, New List(Of String)()),
                                           .MatchScope = If(term?.MatchScope, ""),
                                           .Required = If(term?.Required, False)
                                       }).ToList(),
                                       .matchCount = If(matches, New List(Of SchemaLookupResolvedMatch)()).Count,
                                       .sqliteIndexMatchCount = If(matches, New List(Of SchemaLookupResolvedMatch)()).AsEnumerable().Count(Function(match) String.Equals(match.Source, "sqlite_schema_index", StringComparison.OrdinalIgnoreCase)),
                                       .currentSqlValidatedMatchCount = If(matches, New List(Of SchemaLookupResolvedMatch)()).AsEnumerable().Count(Function(match) String.Equals(match.Source, "current_sql_schema_validated", StringComparison.OrdinalIgnoreCase)),
                                       .embeddingFallbackUsed = If(matches, New List(Of SchemaLookupResolvedMatch)()).Any(Function(match) If(match.Reason, "").IndexOf("embedding", StringComparison.OrdinalIgnoreCase) >= 0),
                                       .requiredTermCount = requiredTerms.Count,
                                       .coveredRequiredTerms = coveredRequiredTerms,
                                       .uncoveredRequiredTerms = uncoveredRequiredTerms,
                                       .allRequiredTermsCovered = uncoveredRequiredTerms.Count = 0,
                                       .matches = If(matches, New List(Of SchemaLookupResolvedMatch)()).Select(Function(match) New With {
                                           .TableName = If(match?.Candidate?.TableName, ""),
                                           .ColumnName = If(match?.Candidate?.ColumnName, ""),
                                           .DataType = If(match?.Candidate?.DataType, ""),
                                           .Confidence = If(match?.Confidence, 0),
                                           .Source = If(match?.Source, ""),
                                           .MatchType = If(match?.MatchType, ""),
                                           .MatchedTerm = If(match?.MatchedTerm, ""),
                                           .Reason = If(match?.Reason, "").Trim()
                                       }).ToList()
                                   },
                                   context.ConnectionName,
                                   BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Ranks matches by source: physical current-SQL columns get 4, alias-validated current-SQL
    ''' columns 3, and either description-metadata source 2. Index hits, local matches, unknown
    ''' sources and a null match all get 1.
    ''' </summary>
    Friend Function ResolveFacsSchemaMatchPriority(match As SchemaLookupResolvedMatch) As Integer
        Dim source = If(match?.Source, "")
        If String.Equals(source, "current_sql_physical_schema", StringComparison.OrdinalIgnoreCase) Then
            Return 4
        ElseIf String.Equals(source, "current_sql_schema_validated", StringComparison.OrdinalIgnoreCase) Then
            Return 3
        ElseIf String.Equals(source, "facs_description_metadata", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(source, "description_metadata", StringComparison.OrdinalIgnoreCase) Then
            Return 2
        Else
            Return 1
        End If
    End Function

    Private Function ExtractSchemaObjectLookupHints(value As String) As HashSet(Of String)
        If _callbacks.ExtractSchemaObjectLookupHints Is Nothing Then
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If

        Return _callbacks.ExtractSchemaObjectLookupHints.Invoke(value)
    End Function

    ''' <summary>
    ''' Supplies the projections used by the alias resolver. Without a callback it returns an empty
    ''' list, so no alias matches are produced.
    ''' </summary>
    Private Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        If _callbacks.ExtractSqlProjections Is Nothing Then
            Return New List(Of SqlProjectionInfo)()
        End If

        Return _callbacks.ExtractSqlProjections.Invoke(sql)
    End Function

    ''' <summary>
    ''' Without a callback it returns an empty string, which makes both current-SQL resolvers return
    ''' no matches.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then
            Return ""
        End If

        Return _callbacks.ResolveCurrentSqlForModification.Invoke(context)
    End Function

    Private Function TrimForPrompt(text As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Return ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(text, maxLength)
        End If

        Return _callbacks.TrimForPrompt.Invoke(text, maxLength)
    End Function

End Class
