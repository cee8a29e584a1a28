' Ranks schema tables against the latest user request so that focused SQL generation only
' considers tables that clearly match it. RankFocusedTables pulls subject, requested-field and
' filter tokens from the request once. It scores each table on overall text, weak-only matches,
' column coverage and subject anchoring, then gives it a selection reason, a priority and a
' rejection reason. BuildSchemaSelectionTrace takes that ranking, along with forced tables and the
' final selected keys, and records why each table was kept or dropped. All token sets ignore case,
' and Option Compare Text makes plain string comparisons such as Select Case text-based.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    'Focused extraction keeps SELECT table selection bounded to strongly matching schema objects.
    Private Shared Function RankFocusedTables(
        tables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        latestRequest As String,
        requestText As String,
        forcedTableKeys As HashSet(Of String)
    ) As List(Of RankedSchemaTable)
        ' A null input gives an empty list instead of an exception, so callers can iterate the
        ' result without checking.
        If tables Is Nothing Then
            Return New List(Of RankedSchemaTable)
        End If

        ' These token sets come from latestRequest only, while ScoreSchemaTable below receives
        ' requestText, so overall score and field or subject matching can be based on different
        ' text.
        Dim subjectTokens = ExtractRequestSubjectTokens(latestRequest)
        Dim requestedFieldTokens = ExtractRequestedFieldTokens(latestRequest)
        Dim requestedFilterTokens = ExtractFilterTokens(latestRequest)

        ' The filter after projection keeps any table with at least one positive signal, so tables
        ' with an empty selection reason (priority 0) still survive and sort last, behind all
        ' reasoned tables, ordered by coverage, score and then key.
        Return tables _
            .Where(Function(table)
                       ' Tables without a usable key are dropped, because the key is the final
                       ' sort tiebreaker and the identifier written into the selection trace.
                       If table Is Nothing OrElse String.IsNullOrWhiteSpace(table.Key) Then
                           Return False
                       End If

                       Return True
                   End Function) _
            .Select(Function(table)
                        Dim score = ScoreSchemaTable(table, requestText)
                        Dim weakOnlyScore = ScoreWeakOnlySchemaMatch(table)
                        Dim requestedFieldScore = ScoreTableRequestedFieldCoverage(table, requestedFieldTokens, requestedFilterTokens)
                        Dim hasSubjectAnchor = HasTableSubjectAnchor(table, subjectTokens)
                        ' The reason decides the priority used as the primary sort key, so it
                        ' outranks raw scores: a table with priority 40 and score 1 sorts ahead of
                        ' one with priority 30 and score 50.
                        Dim selectionReason = ResolveFocusedSelectionReason(table, hasSubjectAnchor, requestedFieldScore, requestedFieldTokens, requestedFilterTokens, latestRequest, score)
                        Dim selectionPriority = ResolveFocusedSelectionPriority(selectionReason)
                        ' The rejection reason is computed for every table, including ones that
                        ' end up selected; BuildSchemaSelectionTrace only reads it for tables
                        ' outside the selected key set.
                        Return New RankedSchemaTable() With {
                            .Table = table,
                            .Score = score,
                            .WeakOnlyScore = weakOnlyScore,
                            .RequestedFieldScore = requestedFieldScore,
                            .HasSubjectAnchor = hasSubjectAnchor,
                            .SelectionReason = selectionReason,
                            .SelectionPriority = selectionPriority,
                            .RejectionReason = ResolveFocusedRejectionReason(table, latestRequest, score, weakOnlyScore, requestedFieldScore, hasSubjectAnchor)
                        }
                    End Function) _
            .Where(Function(item) item.Score > 0 OrElse item.HasSubjectAnchor OrElse item.RequestedFieldScore > 0) _
            .OrderByDescending(Function(item) item.SelectionPriority) _
            .ThenByDescending(Function(item) item.RequestedFieldScore) _
            .ThenByDescending(Function(item) item.Score) _
            .ThenBy(Function(item) item.Table.Key, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Checks run in order and the first match wins; an empty string means the table has no
    ''' positive reason and gets priority 0.
    ''' </summary>
    Private Shared Function ResolveFocusedSelectionReason(table As ReportBuilderSchemaTableMetadata,
                                                          hasSubjectAnchor As Boolean,
                                                          requestedFieldScore As Integer,
                                                          requestedFieldTokens As HashSet(Of String),
                                                          requestedFilterTokens As HashSet(Of String),
                                                          latestRequest As String,
                                                          score As Integer) As String
        If table Is Nothing Then
            Return ""
        End If

        ' Distinctive coverage ignores generic field tokens, so only specific column words count
        ' toward the sibling and filter-revision exemptions below.
        Dim hasDistinctiveFieldCoverage = HasDistinctiveRequestedFieldCoverage(table, requestedFieldTokens)
        Dim hasDistinctiveFilterCoverage = requestedFilterTokens IsNot Nothing AndAlso
                                           requestedFilterTokens.Count > 0 AndAlso
                                           HasDistinctiveRequestedFieldCoverage(table, requestedFilterTokens)
        ' Audit, history, stats and similar tables are suppressed unless the request names that
        ' kind of table or one of their columns covers a distinctive requested field or filter
        ' token.
        If IsSiblingSchemaTable(table) AndAlso
           Not HasSiblingTableRequested(latestRequest) AndAlso
           Not hasDistinctiveFieldCoverage AndAlso
           Not hasDistinctiveFilterCoverage Then
            Return ""
        End If

        ' For a request that only adjusts filters, a table needs distinctive coverage to be kept,
        ' so removing a filter does not pull in tables matched only by subject.
        If IsFilterOnlySchemaRevision(latestRequest) AndAlso
            Not hasDistinctiveFilterCoverage AndAlso
            Not hasDistinctiveFieldCoverage Then
            Return ""
        End If

        ' Example: a table anchored on the request subject with requestedFieldScore 3 gets
        ' "subject_and_requested_fields" (priority 40), unless it is an unrequested sibling table
        ' with no distinctive coverage.
        If hasSubjectAnchor AndAlso requestedFieldScore > 0 Then
            If IsSiblingSchemaTable(table) AndAlso
               Not HasSiblingTableRequested(latestRequest) AndAlso
               Not hasDistinctiveFieldCoverage AndAlso
               Not hasDistinctiveFilterCoverage Then
                Return ""
            End If

            Return "subject_and_requested_fields"
        End If

        If hasSubjectAnchor Then
            ' A subject anchor that rests only on broad entity words, with no specific subject
            ' token matching the table, is not enough by itself.
            If IsBroadEntityOnlySubjectMatch(table, latestRequest) Then
                Return ""
            End If

            Return "subject_entity_match"
        End If

        ' Field coverage alone needs at least two matching column tokens plus one distinctive hit;
        ' a single generic overlap scoring 1 does not qualify.
        If requestedFieldScore >= 2 AndAlso hasDistinctiveFieldCoverage Then
            Return "requested_field_filter_coverage"
        End If

        ' A weaker field score is accepted when the request has filter tokens that a column
        ' matches distinctively.
        If requestedFieldScore > 0 AndAlso hasDistinctiveFilterCoverage Then
            Return "requested_filter_coverage"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Reasons are trimmed and lowercased before matching, so padding or casing differences still
    ''' map; unknown, empty or null reasons map to 0.
    ''' </summary>
    Private Shared Function ResolveFocusedSelectionPriority(reason As String) As Integer
        Select Case (If(reason, "")).Trim().ToLowerInvariant()
            Case "subject_and_requested_fields"
                Return 40
            Case "requested_field_filter_coverage", "requested_filter_coverage"
                Return 30
            Case "subject_entity_match"
                Return 20
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Any additive wording vetoes the filter-only case. Example: "remove the status filter"
    ''' returns True, while "add a status filter" returns False because "add" matches first.
    ''' </summary>
    Private Shared Function IsFilterOnlySchemaRevision(latestRequest As String) As Boolean
        Dim requestText = If(latestRequest, "")
        If String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If

        If Regex.IsMatch(requestText, "\b(?:add|include|append|also show|with)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' Both patterns must match: a removal or filter verb, and a word naming a filter target;
        ' "filter" and "where" satisfy both alone.
        Return Regex.IsMatch(requestText, "\b(?:filter|where|remove|clear|delete|drop)\b", RegexOptions.IgnoreCase) AndAlso
               Regex.IsMatch(requestText, "\b(?:filter|where|criteria|condition|date|listed|state|status)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The key and description are normalized together. Audit, logging, history, stats and
    ''' statistics match anywhere, while status and master only count at the end of the normalized
    ''' text.
    ''' </summary>
    Private Shared Function IsSiblingSchemaTable(table As ReportBuilderSchemaTableMetadata) As Boolean
        If table Is Nothing Then
            Return False
        End If

        Dim normalizedTable = NormalizeIdentifier(String.Format("{0} {1}", table.Key, table.Description))
        Return Regex.IsMatch(normalizedTable, "(audit|logging|history|stats|statistics|status|master)$", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(normalizedTable, "(audit|logging|history|stats|statistics)", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function HasSiblingTableRequested(latestRequest As String) As Boolean
        Dim normalizedRequest = NormalizeIdentifier(If(latestRequest, ""))
        If String.IsNullOrWhiteSpace(normalizedRequest) Then
            Return False
        End If

        ' The pattern has no anchors or word boundaries, so it matches these words anywhere in the
        ' normalized request, including inside longer words.
        Return Regex.IsMatch(normalizedRequest, "(audit|log|logging|history|stats|statistics|status|disposition)", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' A null table counts as a broad match. A request with no subject tokens never counts as
    ''' broad. A request whose subject tokens are all broad entity words always counts as broad.
    ''' </summary>
    Private Shared Function IsBroadEntityOnlySubjectMatch(table As ReportBuilderSchemaTableMetadata,
                                                          latestRequest As String) As Boolean
        If table Is Nothing Then
            Return True
        End If

        Dim requestSubjectTokens = ExtractRequestSubjectTokens(latestRequest)
        If requestSubjectTokens.Count = 0 Then
            Return False
        End If

        Dim specificSubjectTokens = New HashSet(Of String)(
            requestSubjectTokens.Where(Function(token) Not GetBroadEntitySubjectTokens().Contains(token)),
            StringComparer.OrdinalIgnoreCase)
        If specificSubjectTokens.Count = 0 Then
            Return True
        End If

        Dim tableTokens = ExtractSearchTokens(String.Format("{0} {1}", table.Key, table.Description))
        If table.Aliases IsNot Nothing Then
            For Each alias_ In table.Aliases
                tableTokens.AddRange(ExtractSearchTokens(alias_))
            Next
        End If

        ' The match is broad when no semantic variant of any key, description or alias token
        ' equals a specific, non-broad subject token from the request.
        Return Not tableTokens _
            .SelectMany(Function(token) GetSemanticVariants(token, Nothing)) _
            .Any(Function(token) specificSubjectTokens.Contains(token))
    End Function

    ''' <summary>
    ''' Conditions are tested in order and the first match is returned; an empty result is later
    ''' reported by the trace as "over_focused_schema_budget" if the table was not selected.
    ''' </summary>
    Private Shared Function ResolveFocusedRejectionReason(table As ReportBuilderSchemaTableMetadata,
                                                          latestRequest As String,
                                                          score As Integer,
                                                          weakOnlyScore As Integer,
                                                          requestedFieldScore As Integer,
                                                          hasSubjectAnchor As Boolean) As String
        ' No overlap at all; the ranking filter drops such tables, so this reason is only visible
        ' if the method is used outside that pipeline.
        If score <= 0 AndAlso requestedFieldScore <= 0 AndAlso Not hasSubjectAnchor Then
            Return "no_request_overlap"
        End If

        ' The field and filter token sets are rebuilt from the request here rather than passed in.
        ' This mirrors the sibling rule in ResolveFocusedSelectionReason, where an empty filter
        ' set also yields no distinctive coverage.
        If table IsNot Nothing AndAlso
           IsSiblingSchemaTable(table) AndAlso
           Not HasSiblingTableRequested(latestRequest) AndAlso
           Not HasDistinctiveRequestedFieldCoverage(table, ExtractRequestedFieldTokens(latestRequest)) AndAlso
           Not HasDistinctiveRequestedFieldCoverage(table, ExtractFilterTokens(latestRequest)) Then
            Return "sibling_table_not_requested"
        End If

        If hasSubjectAnchor AndAlso
           requestedFieldScore <= 0 AndAlso
           IsBroadEntityOnlySubjectMatch(table, latestRequest) Then
            Return "weak_entity_family_only"
        End If

        ' The table matched only through weak common keys and has no subject or column support.
        If weakOnlyScore > 0 AndAlso requestedFieldScore <= 0 AndAlso Not hasSubjectAnchor Then
            Return "weak_common_key_only"
        End If

        ' This is reached when the overall score is positive but neither a subject anchor nor
        ' column coverage supports it.
        If Not hasSubjectAnchor AndAlso requestedFieldScore <= 0 Then
            Return "no_subject_or_requested_field_overlap"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The trace lists forced tables first, then each ranked table under selected or rejected
    ''' according to selectedTableKeys. Entries are anonymous objects, so selected and rejected
    ''' entries can carry different fields.
    ''' </summary>
    Private Shared Function BuildSchemaSelectionTrace(rankedTables As IEnumerable(Of RankedSchemaTable),
                                                       forcedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
                                                       currentSqlTableKeys As HashSet(Of String),
                                                       latestRequest As String,
                                                       selectedTableKeys As HashSet(Of String)) As SchemaSelectionTrace
        Dim trace As New SchemaSelectionTrace()
        ' The token lists are sorted case-insensitively so the trace is stable from run to run,
        ' whatever the order of the hash sets.
        trace.SubjectTokens = ExtractRequestSubjectTokens(latestRequest).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
        trace.RequestedFieldTokens = ExtractRequestedFieldTokens(latestRequest).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
        trace.FilterTokens = ExtractFilterTokens(latestRequest).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()

        ' Forced tables bypass ranking, so they are recorded with zero scores and a reason showing
        ' whether they were already in the current SQL.
        For Each table In If(forcedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)())
            If table Is Nothing Then Continue For
            trace.SelectedTables.Add(New With {
                .Table = table.Key,
                .Reason = If(currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(table.Key), "current_sql_table", "explicit_table_match"),
                .Score = 0,
                .RequestedFieldScore = 0})
        Next

        For Each rankedItem In If(rankedTables, Enumerable.Empty(Of RankedSchemaTable)())
            If rankedItem Is Nothing OrElse rankedItem.Table Is Nothing Then Continue For

            ' When selectedTableKeys is Nothing, every ranked table is recorded as rejected.
            If selectedTableKeys IsNot Nothing AndAlso selectedTableKeys.Contains(rankedItem.Table.Key) Then
                trace.SelectedTables.Add(New With {
                    .Table = rankedItem.Table.Key,
                    .Reason = rankedItem.SelectionReason,
                    .Score = rankedItem.Score,
                    .RequestedFieldScore = rankedItem.RequestedFieldScore,
                    .HasSubjectAnchor = rankedItem.HasSubjectAnchor})
            Else
                ' A ranked table with no rejection reason was a valid candidate that was not
                ' selected, which the trace attributes to the focused schema limit.
                Dim rejectionReason = If(String.IsNullOrWhiteSpace(rankedItem.RejectionReason), "over_focused_schema_budget", rankedItem.RejectionReason)
                trace.RejectedTables.Add(New With {
                    .Table = rankedItem.Table.Key,
                    .Reason = rejectionReason,
                    .Score = rankedItem.Score,
                    .RequestedFieldScore = rankedItem.RequestedFieldScore,
                    .WeakOnlyScore = rankedItem.WeakOnlyScore,
                    .HasSubjectAnchor = rankedItem.HasSubjectAnchor})
            End If
        Next

        Return trace
    End Function

    'Request tokens become table-focusing anchors used to decide which tables qualify.
    Private Shared Function ExtractRequestSubjectTokens(latestRequest As String,
                                                        Optional vocabulary As Dictionary(Of String, HashSet(Of String)) = Nothing) As HashSet(Of String)
        ' Tokens that look like fields or modifiers are skipped, and each remaining token is
        ' expanded to its semantic variants so table names using synonyms can still anchor.
        Dim subjectTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each token In ExtractSearchTokens(latestRequest)
            If IsLikelyFieldOrModifierToken(token) Then Continue For

            For Each [variant] In GetSemanticVariants(token, vocabulary)
                subjectTokens.Add([variant])
            Next
        Next

        Return subjectTokens
    End Function

    Private Shared Function ExtractRequestedFieldTokens(latestRequest As String,
                                                        Optional vocabulary As Dictionary(Of String, HashSet(Of String)) = Nothing) As HashSet(Of String)
        Dim fieldTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each token In ExtractSearchTokens(latestRequest)
            ' Workflow words, weak schema words and likely subject tokens are excluded, so the set
            ' holds only the column-like words the user asked for.
            If IsWorkflowOnlyToken(token) OrElse GetWeakSchemaMatchTokens().Contains(token) OrElse IsLikelySubjectToken(token) Then Continue For

            For Each [variant] In GetSemanticVariants(token, vocabulary)
                fieldTokens.Add([variant])
            Next
        Next

        ' A request that names no fields but has a temporal cue falls back to the variants of
        ' "date", so date columns can still earn coverage.
        If fieldTokens.Count = 0 AndAlso ContainsTemporalSchemaCue(latestRequest) Then
            For Each [variant] In GetSemanticVariants("date", vocabulary)
                fieldTokens.Add([variant])
            Next
        End If

        Return fieldTokens
    End Function

    Private Shared Function ExtractFilterTokens(latestRequest As String,
                                                Optional vocabulary As Dictionary(Of String, HashSet(Of String)) = Nothing) As HashSet(Of String)
        Dim filterTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim requestText = If(latestRequest, "")
        If String.IsNullOrWhiteSpace(requestText) Then Return filterTokens

        ' Filter tokens are only collected when the request has comparison or filter wording; even
        ' then only measure or specialized domain tokens are kept, after stop words are removed.
        If Regex.IsMatch(requestText, "\b(?:filter|where|between|greater|less|equal|after|before|since|through|contains|containing|like|over|under|above|below)\b", RegexOptions.IgnoreCase) Then
            For Each token In ExtractSearchTokens(requestText)
                If IsWorkflowOnlyToken(token) OrElse CommonSchemaStopWords.Contains(token) Then
                    Continue For
                End If

                If IsMeasureRequestToken(token) OrElse IsSpecializedDomainToken(token) Then
                    For Each [variant] In GetSemanticVariants(token, vocabulary)
                        filterTokens.Add([variant])
                    Next
                End If
            Next
        End If

        Return filterTokens
    End Function

    Private Shared Function ScoreTableRequestedFieldCoverage(table As ReportBuilderSchemaTableMetadata,
                                                             requestedFieldTokens As HashSet(Of String),
                                                             requestedFilterTokens As HashSet(Of String)) As Integer
        ' A table without column metadata scores 0, which leaves it to overall score or subject
        ' anchoring to pass the ranking filter.
        If table Is Nothing OrElse table.Columns Is Nothing Then Return 0

        Dim score = 0

        For Each column In table.Columns
            If column Is Nothing Then Continue For

            Dim columnTokens = ExtractColumnMatchTokens(column)
            ' Overlap is counted per column and summed. Example: requested tokens {amount} and two
            ' columns that each yield "amount" give 2; a token also present in the filter set adds
            ' again for each such column.
            score += columnTokens.Intersect(If(requestedFieldTokens, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)), StringComparer.OrdinalIgnoreCase).Count()

            If requestedFilterTokens IsNot Nothing AndAlso requestedFilterTokens.Count > 0 Then
                score += columnTokens.Intersect(requestedFilterTokens, StringComparer.OrdinalIgnoreCase).Count()
            End If
        Next

        Return score
    End Function

    Private Shared Function HasDistinctiveRequestedFieldCoverage(table As ReportBuilderSchemaTableMetadata,
                                                                 requestedTokens As HashSet(Of String)) As Boolean
        If table Is Nothing OrElse table.Columns Is Nothing OrElse requestedTokens Is Nothing OrElse requestedTokens.Count = 0 Then
            Return False
        End If

        ' Generic field tokens are removed first; if nothing distinctive remains, the table cannot
        ' have distinctive coverage.
        Dim distinctiveTokens = New HashSet(Of String)(
            requestedTokens.Where(Function(token) Not GetGenericFieldCoverageTokens().Contains(token)),
            StringComparer.OrdinalIgnoreCase)
        If distinctiveTokens.Count = 0 Then
            Return False
        End If

        For Each column In table.Columns
            If column Is Nothing Then Continue For
            ' Returns on the first column that shares any distinctive token; later columns are not
            ' inspected.
            If ExtractColumnMatchTokens(column).Intersect(distinctiveTokens, StringComparer.OrdinalIgnoreCase).Any() Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function ExtractColumnMatchTokens(column As ReportBuilderSchemaColumnMetadata) As HashSet(Of String)
        Dim columnTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If column Is Nothing Then Return columnTokens

        ' Column name and description are tokenized together and expanded to semantic variants, so
        ' request synonyms meet column synonyms on both sides.
        For Each token In ExtractSearchTokens(String.Format("{0} {1}", column.Name, column.Description))
            For Each [variant] In GetSemanticVariants(token, Nothing)
                columnTokens.Add([variant])
            Next
        Next

        Return columnTokens
    End Function

    'Table subject anchoring uses strong semantic matches to confirm request relevance.
    Private Shared Function HasTableSubjectAnchor(table As ReportBuilderSchemaTableMetadata,
                                                  requestedSubjectTokens As HashSet(Of String)) As Boolean
        If table Is Nothing OrElse requestedSubjectTokens Is Nothing OrElse requestedSubjectTokens.Count = 0 Then
            Return False
        End If

        ' Key, description and every alias are pooled, so a match through an alias alone is enough
        ' to anchor the table.
        Dim tableTokens = ExtractSearchTokens(String.Format("{0} {1}", table.Key, table.Description))
        If table.Aliases IsNot Nothing Then
            For Each alias_ In table.Aliases
                tableTokens.AddRange(ExtractSearchTokens(alias_))
            Next
        End If

        For Each tableToken In tableTokens
            For Each tableVariant In GetSemanticVariants(tableToken, Nothing)
                ' Any single table-token variant present in the request subject set anchors the
                ' table; no count or strength threshold applies.
                If requestedSubjectTokens.Contains(tableVariant) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function
End Class
