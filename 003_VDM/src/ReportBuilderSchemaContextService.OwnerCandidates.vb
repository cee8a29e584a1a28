' Scores the tables and columns of a semantic schema catalog against concepts taken from a report
' request. The results are ranked candidates for which column owns a requested output, filter,
' sort or measure, and for which tables are the request's subject. Every routine skips null tables
' and tables without metadata. It also skips tables whose role is blocked unless the request, and
' for concept searches the concept's own tokens, ask for that specialized domain. The owner
' searches return lists ordered by descending confidence with deterministic tiebreaks, so a caller
' can take the first entry as the best match. AddSubjectSignalTables writes straight into the plan
' through AddSelectedTable and skips table keys already in plan.SelectedTables, so tables chosen
' earlier keep their entries.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService

#Region "Semantic selection"

    ''' <summary>
    ''' Finds owner columns for a multi-token concept. It scores each column by how many raw concept
    ''' tokens and filtered search tokens it shares, plus domain overlap with the concept's owner
    ''' tokens, a name bonus and reason-specific role bonuses.
    ''' </summary>
    Private Shared Function FindConceptOwnerCandidates(
        semanticCatalog As SchemaSemanticCatalog,
        requestConcepts As SchemaRequestConcepts,
        concept As SchemaFieldConcept,
        reason As String) As List(Of SchemaSelectionDecision)

        Dim candidates As New List(Of SchemaSelectionDecision)()

        ' A missing catalog, a missing concept or a token-less concept yields an empty list rather
        ' than an error.
        If semanticCatalog Is Nothing OrElse concept Is Nothing OrElse concept.Tokens.Count = 0 Then
            Return candidates
        End If

        ' Search tokens drop blanks, broad entity-subject words and the generic words number, num
        ' and code, so a match has to hit a distinguishing word.
        Dim conceptTokens = concept.Tokens _
            .Where(Function(t) Not String.IsNullOrWhiteSpace(t)) _
            .Where(Function(t) Not GetBroadEntitySubjectTokens().Contains(t)) _
            .Where(Function(t) Not String.Equals(t, "number", StringComparison.OrdinalIgnoreCase) _
                              AndAlso Not String.Equals(t, "num", StringComparison.OrdinalIgnoreCase) _
                              AndAlso Not String.Equals(t, "code", StringComparison.OrdinalIgnoreCase)) _
            .ToList()

        ' If every token was generic, for example a concept of just "number", the search falls
        ' back to all raw tokens instead of matching nothing.
        If conceptTokens.Count = 0 Then
            conceptTokens = concept.Tokens.ToList()
        End If

        For Each table In semanticCatalog.Tables.Values

            If table Is Nothing OrElse table.Metadata Is Nothing Then Continue For

            ' A blocked-role table is still searched when the request asks for its domain or when
            ' the concept itself carries a specialized-domain token.
            If IsBlockedTableRole(table.Role) AndAlso
               Not IsSpecializedDomainRequested(table.Role, requestConcepts) AndAlso
               Not concept.Tokens.Any(Function(t) IsSpecializedDomainToken(t)) Then
                Continue For
            End If

            Dim tableDomainMatchCount = If(
                concept.OwnerTokens.Count = 0,
                0,
                table.DomainTokens.Intersect(concept.OwnerTokens, StringComparer.OrdinalIgnoreCase).Count())

            ' When the concept names an owner, only tables whose domain tokens include an owner
            ' token stay in the search, except Lookup tables, which stay with a domain count of
            ' zero.
            If concept.OwnerTokens.Count > 0 AndAlso
               tableDomainMatchCount = 0 AndAlso
               table.Role <> SchemaTableRole.Lookup Then
                Continue For
            End If

            For Each column In table.Columns

                If column Is Nothing OrElse column.Metadata Is Nothing Then Continue For

                Dim conceptMatchCount = column.Tokens.Intersect(concept.Tokens, StringComparer.OrdinalIgnoreCase).Count()
                Dim actualSearchMatchCount = column.Tokens.Intersect(conceptTokens, StringComparer.OrdinalIgnoreCase).Count()

                ' A column must share at least one raw token and at least one search token, so a
                ' column matching only generic words like "code" is rejected unless the fallback
                ' above applied.
                If conceptMatchCount = 0 OrElse actualSearchMatchCount = 0 Then Continue For

                ' Example: two shared raw tokens, one shared search token and one domain match
                ' give 55 + 30 + 20 + 20 = 125 before bonuses.
                Dim confidence = 55 _
                    + (conceptMatchCount * 15) _
                    + (actualSearchMatchCount * 20) _
                    + (tableDomainMatchCount * 20)

                Dim normalizedColumnName = NormalizeIdentifier(column.Metadata.Name)
                Dim normalizedPhrase = NormalizeIdentifier(concept.Phrase)

                If Not String.IsNullOrWhiteSpace(normalizedColumnName) Then
                    ' An exact match of the normalized name to the phrase, or a name containing
                    ' any search token as a substring, adds 80. This is the largest single bonus,
                    ' so named columns outrank columns that matched only by tokens.
                    If String.Equals(normalizedColumnName, normalizedPhrase, StringComparison.OrdinalIgnoreCase) _
                       OrElse conceptTokens.Any(Function(t) normalizedColumnName.Contains(t)) Then
                        confidence += 80
                    End If
                End If

                If Not Equals(column.Role, SchemaColumnRole.Unknown) Then confidence += 10

                ' The reason strings are distinct, so at most one of the following role bonuses
                ' applies to a column. Each bonus favors the column roles that suit that purpose.
                If String.Equals(reason, "requested_measure_filter_owner", StringComparison.OrdinalIgnoreCase) AndAlso
                   (column.Role = SchemaColumnRole.Measure OrElse
                    column.Role = SchemaColumnRole.Amount) Then
                    confidence += 35
                End If

                If String.Equals(reason, "requested_sort_owner", StringComparison.OrdinalIgnoreCase) AndAlso
                   (column.Role = SchemaColumnRole.Measure OrElse
                    column.Role = SchemaColumnRole.Amount OrElse
                    column.Role = SchemaColumnRole.Date) Then
                    confidence += 25
                End If

                If String.Equals(reason, "requested_filter_owner", StringComparison.OrdinalIgnoreCase) AndAlso
                   (column.Role = SchemaColumnRole.Status OrElse
                    column.Role = SchemaColumnRole.Date OrElse
                    column.Role = SchemaColumnRole.Identifier) Then
                    confidence += 20
                End If

                If String.Equals(reason, "requested_output_owner", StringComparison.OrdinalIgnoreCase) AndAlso
                   (column.Role = SchemaColumnRole.Name OrElse
                    column.Role = SchemaColumnRole.Address OrElse
                    column.Role = SchemaColumnRole.Identifier OrElse
                    column.Role = SchemaColumnRole.Status) Then
                    confidence += 15
                End If

                ' A blocked table that got through only on a specialized concept token gets +30 so
                ' it is not outranked by general tables.
                If IsBlockedTableRole(table.Role) AndAlso
                   concept.Tokens.Any(Function(t) IsSpecializedDomainToken(t)) Then
                    confidence += 30
                End If

                candidates.Add(New SchemaSelectionDecision With {
                    .TableKey = table.Metadata.Key,
                    .ColumnName = column.Metadata.Name,
                    .TableRole = table.Role,
                    .ColumnRole = column.Role,
                    .Reason = reason,
                    .MatchedTokens = concept.Tokens.OrderBy(Function(t) t, StringComparer.OrdinalIgnoreCase).ToList(),
                    .Confidence = confidence,
                    .SourcePhrase = concept.Phrase
                })

            Next

        Next

        ' Ties in confidence are broken by table role priority, then table key, then column name,
        ' so repeated runs give the same order.
        Return candidates _
            .OrderByDescending(Function(item) item.Confidence) _
            .ThenBy(Function(item) RoleSelectionPriority(item.TableRole)) _
            .ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .ToList()

    End Function

    ''' <summary>
    ''' Finds columns whose tokens contain one given token. Scoring is delegated to
    ''' ScoreOwnerCandidate, and candidates below 45 are dropped.
    ''' </summary>
    Private Shared Function FindOwnerCandidates(
        semanticCatalog As SchemaSemanticCatalog,
        concepts As SchemaRequestConcepts,
        token As String,
        reason As String) As List(Of SchemaSelectionDecision)

        Dim candidates As New List(Of SchemaSelectionDecision)()

        For Each table In semanticCatalog.Tables.Values

            If table Is Nothing OrElse table.Metadata Is Nothing Then Continue For

            If IsBlockedTableRole(table.Role) AndAlso
               Not IsSpecializedDomainRequested(table.Role, concepts) Then
                Continue For
            End If

            ' A weak token counts only in tables where IsWeakOwnerTokenAnchored confirms some
            ' other anchor from the request, so common words do not pull in unrelated tables.
            If IsWeakOwnerToken(token) AndAlso
               Not IsWeakOwnerTokenAnchored(table, concepts) Then
                Continue For
            End If

            For Each column In table.Columns

                If column Is Nothing OrElse column.Metadata Is Nothing Then Continue For
                If Not column.Tokens.Contains(token) Then Continue For

                Dim confidence = ScoreOwnerCandidate(table, column, concepts, reason, token)

                ' A score of 45 is the minimum, so a token hit alone does not guarantee a
                ' candidate.
                If confidence < 45 Then Continue For

                candidates.Add(New SchemaSelectionDecision With {
                    .TableKey = table.Metadata.Key,
                    .ColumnName = column.Metadata.Name,
                    .TableRole = table.Role,
                    .ColumnRole = column.Role,
                    .Reason = reason,
                    .MatchedTokens = New List(Of String) From {token},
                    .Confidence = confidence,
                    .SourcePhrase = token
                })
            Next

        Next

        ' Unlike the concept search, there is no role-priority tiebreak here; ties go straight to
        ' table key and then column name.
        Return candidates _
            .OrderByDescending(Function(item) item.Confidence) _
            .ThenBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase) _
            .ToList()

    End Function

    ''' <summary>
    ''' Ranks candidate subject tables by ScoreSubjectTable and keeps only those scoring above zero.
    ''' A null catalog or null concepts returns an empty list.
    ''' </summary>
    Private Shared Function ResolveSubjectTables(
        semanticCatalog As SchemaSemanticCatalog,
        concepts As SchemaRequestConcepts) As List(Of SchemaSemanticTable)

        Dim result As New List(Of SchemaSemanticTable)()

        If semanticCatalog Is Nothing OrElse concepts Is Nothing Then
            Return result
        End If

        Dim scoredTables = semanticCatalog.Tables.Values _
            .Where(Function(table) table IsNot Nothing AndAlso table.Metadata IsNot Nothing) _
            .Where(Function(table) Not IsBlockedTableRole(table.Role) OrElse
                                IsSpecializedDomainRequested(table.Role, concepts)) _
            .Select(Function(table) New With {
                .Table = table,
                .Score = ScoreSubjectTable(table, concepts)
            }) _
            .Where(Function(item) item.Score > 0) _
            .OrderByDescending(Function(item) item.Score) _
            .ThenBy(Function(item) RoleSelectionPriority(item.Table.Role)) _
            .ThenBy(Function(item) item.Table.Metadata.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(item) item.Table) _
            .ToList()

        Return scoredTables

    End Function

    ''' <summary>
    ''' Adds unselected tables whose domain matches the request's subject tokens and that show
    ''' further evidence. That evidence is table-level subject signals, column-level subject
    ''' signals, or columns matching output, filter or sort words.
    ''' </summary>
    Private Shared Sub AddSubjectSignalTables(
        semanticCatalog As SchemaSemanticCatalog,
        plan As SchemaSelectionPlan)

        If semanticCatalog Is Nothing OrElse plan Is Nothing OrElse plan.RequestedConcepts Is Nothing Then Exit Sub

        Dim requestConcepts = plan.RequestedConcepts
        ' Both subject signals and subject tokens are required; without either, nothing is added.
        If requestConcepts.TableSubjectSignals.Count = 0 OrElse requestConcepts.SubjectTokens.Count = 0 Then Exit Sub

        ' The set is case-insensitive, so repeated action words across output, filter and sort
        ' count once per column.
        Dim actionTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each token In requestConcepts.OutputTokens _
                .Concat(requestConcepts.FilterTokens) _
                .Concat(requestConcepts.SortTokens)
            If Not String.IsNullOrWhiteSpace(token) Then
                actionTokens.Add(token)
            End If
        Next

        For Each table In semanticCatalog.Tables.Values
            If table Is Nothing OrElse table.Metadata Is Nothing Then Continue For
            If plan.SelectedTables.ContainsKey(table.Metadata.Key) Then Continue For
            If IsBlockedTableRole(table.Role) AndAlso
               Not IsSpecializedDomainRequested(table.Role, requestConcepts) Then
                Continue For
            End If

            Dim subjectMatches = table.DomainTokens.Intersect(requestConcepts.SubjectTokens, StringComparer.OrdinalIgnoreCase).Count()
            ' A subject-token match in the table's domain is mandatory; the signals below only
            ' confirm it.
            If subjectMatches = 0 Then Continue For

            Dim tableSignalMatches = table.DomainTokens.Intersect(requestConcepts.TableSubjectSignals, StringComparer.OrdinalIgnoreCase).Count()
            Dim columnSignalMatches = 0
            Dim columnActionMatches = 0

            For Each column In table.Columns
                If column Is Nothing Then Continue For
                columnSignalMatches += column.Tokens.Intersect(requestConcepts.TableSubjectSignals, StringComparer.OrdinalIgnoreCase).Count()
                If actionTokens.Count > 0 Then
                    columnActionMatches += column.Tokens.Intersect(actionTokens, StringComparer.OrdinalIgnoreCase).Count()
                End If
            Next

            ' A subject match with no signal or action evidence is not enough to add the table.
            If tableSignalMatches = 0 AndAlso columnSignalMatches = 0 AndAlso columnActionMatches = 0 Then Continue For

            ' The column counts are capped at 4 so wide tables cannot dominate. Example: one
            ' subject match, no table signal, five column signals and two action hits give 35 + 12
            ' + 0 + 24 + 10 = 81.
            Dim confidence = 35 + (subjectMatches * 12) + (tableSignalMatches * 8) +
                             (Math.Min(columnSignalMatches, 4) * 6) + (Math.Min(columnActionMatches, 4) * 5)
            ' Confidence is clamped to 45–75, so the example's 81 is stored as 75 and these tables
            ' stay within a fixed band.
            AddSelectedTable(plan, semanticCatalog, table.Metadata.Key, "", requestConcepts.TableSubjectSignals,
                             "subject_table_signal", Math.Min(75, Math.Max(45, confidence)), "")
        Next

    End Sub

#End Region

End Class
