' Builds a diagnostic trace of how a schema selection plan picked, joined, blocked or rejected
' tables, copying each part of the plan into sorted or ordered lists of anonymous objects.
' BuildNecessitySelectionTrace is the entry point. For each selected table it calls
' ResolveTraceDecisionForSelectedTable to find the output or filter owner decision that best
' explains that table, and that method ranks candidates with ScoreTraceDecision.
' RequestAddsFieldsOrJoins is a separate keyword test on the request text and is not called by the
' other methods shown. No state is shared; every result is computed from the arguments.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Private Shared Function BuildNecessitySelectionTrace(
        ByVal plan As SchemaSelectionPlan,
        ByVal semanticCatalog As SchemaSemanticCatalog,
        ByVal forcedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
        ByVal currentSqlTableKeys As HashSet(Of String),
        ByVal latestRequest As String) As SchemaSelectionTrace
        Dim trace As SchemaSelectionTrace = New SchemaSelectionTrace()
        ' Request tokens are extracted before the plan check, so a trace built from a null plan
        ' still carries subject, field and filter tokens. Each list is sorted ordinal-ignore-case,
        ' so its order does not depend on the order of extraction.
        trace.SubjectTokens = ExtractRequestSubjectTokens(latestRequest, Nothing).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
        trace.RequestedFieldTokens = ExtractRequestedFieldTokens(latestRequest, Nothing).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
        trace.FilterTokens = ExtractFilterTokens(latestRequest, Nothing).OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
        ' With no plan, the returned trace holds only the three request token lists set above.
        If plan Is Nothing Then
            Return trace
        End If

        ' Snapshot of the plan's requested concepts. Every token list is re-sorted
        ' case-insensitively, while the output and filter concepts keep the plan's order and only
        ' their inner token lists are sorted.
        trace.RequestedConcepts = New With {
            .SubjectTokens = plan.RequestedConcepts.SubjectTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .OutputTokens = plan.RequestedConcepts.OutputTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .FilterTokens = plan.RequestedConcepts.FilterTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .MeasureTokens = plan.RequestedConcepts.MeasureTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .SortTokens = plan.RequestedConcepts.SortTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .TableSubjectSignals = plan.RequestedConcepts.TableSubjectSignals.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .OutputConcepts = plan.RequestedConcepts.OutputConcepts.Select(
                Function(item)
                    Return New With {
                        .Phrase = item.Phrase,
                        .DisplayPhrase = item.DisplayPhrase,
                        .Tokens = item.Tokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
                        .OwnerTokens = item.OwnerTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
                    }
                End Function).ToList(),
            .FilterConcepts = plan.RequestedConcepts.FilterConcepts.Select(
                Function(item)
                    Return New With {
                        .Phrase = item.Phrase,
                        .DisplayPhrase = item.DisplayPhrase,
                        .Tokens = item.Tokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
                        .OwnerTokens = item.OwnerTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList()
                    }
                End Function).ToList(),
            .DirectDomainTokens = plan.RequestedConcepts.DirectDomainTokens.OrderBy(Function(token) token, StringComparer.OrdinalIgnoreCase).ToList(),
            .IsFilterOnlyRevision = plan.RequestedConcepts.IsFilterOnlyRevision,
            .IsSchemaQuestion = plan.RequestedConcepts.IsSchemaQuestion
        }

        ' Forced column matches are copied field for field, in plan order.
        For Each item In plan.ForcedColumnMatches
            trace.ForcedColumnMatches.Add(New With {
                .TableKey = item.TableKey,
                .ColumnName = item.ColumnName,
                .Reason = item.Reason,
                .MatchedTokens = item.MatchedTokens,
                .SourcePhrase = item.SourcePhrase,
                .Confidence = item.Confidence
            })
        Next

        ' Relationship hints are copied without a table key; only the column, reason, tokens,
        ' phrase and confidence are kept.
        For Each item In plan.RelationshipHints
            trace.RelationshipHints.Add(New With {
                .ColumnName = item.ColumnName,
                .Reason = item.Reason,
                .MatchedTokens = item.MatchedTokens,
                .SourcePhrase = item.SourcePhrase,
                .Confidence = item.Confidence
            })
        Next

        ' Each resolved output owner is recorded twice: once as a target field match with its
        ' reason and source phrase, and once as an owner entry whose role enums are rendered as
        ' strings.
        For Each item In plan.ResolvedOutputOwners
            trace.TargetFieldMatches.Add(New With {
                .TableKey = item.TableKey,
                .ColumnName = item.ColumnName,
                .Reason = item.Reason,
                .MatchedTokens = item.MatchedTokens,
                .SourcePhrase = item.SourcePhrase,
                .Confidence = item.Confidence
            })
            trace.ResolvedOutputOwners.Add(New With {
                .TableKey = item.TableKey,
                .ColumnName = item.ColumnName,
                .TableRole = item.TableRole.ToString(),
                .ColumnRole = item.ColumnRole.ToString(),
                .MatchedTokens = item.MatchedTokens,
                .Confidence = item.Confidence
            })
        Next

        For Each item In plan.ResolvedFilterOwners
            trace.ResolvedFilterOwners.Add(New With {
                .TableKey = item.TableKey,
                .ColumnName = item.ColumnName,
                .TableRole = item.TableRole.ToString(),
                .ColumnRole = item.ColumnRole.ToString(),
                .MatchedTokens = item.MatchedTokens,
                .Confidence = item.Confidence
            })
        Next

        ' Selected tables are listed highest confidence first. OrderByDescending is stable, so
        ' equal confidences keep the dictionary's enumeration order.
        For Each item In plan.SelectedTables.Values.OrderByDescending(Function(entry) entry.Confidence)
            ' The reason, roles, column and tokens come from the best supporting owner decision
            ' for the table, but the Confidence written below stays the selected entry's own
            ' value.
            Dim normalizedDecision As SchemaSelectionDecision = ResolveTraceDecisionForSelectedTable(plan, item)
            trace.SelectedTables.Add(New With {
                .TableKey = item.TableKey,
                .Reason = normalizedDecision.Reason,
                .TableRole = normalizedDecision.TableRole.ToString(),
                .ColumnName = normalizedDecision.ColumnName,
                .ColumnRole = normalizedDecision.ColumnRole.ToString(),
                .MatchedTokens = normalizedDecision.MatchedTokens,
                .SourcePhrase = normalizedDecision.SourcePhrase,
                .Confidence = item.Confidence
            })
        Next

        For Each joinEdge In plan.JoinPathsAdded
            trace.JoinPathsAdded.Add(New With {
                .FromTable = joinEdge.FromTable,
                .FromColumn = joinEdge.FromColumn,
                .ToTable = joinEdge.ToTable,
                .ToColumn = joinEdge.ToColumn,
                .Source = joinEdge.Source,
                .Confidence = joinEdge.Confidence
            })
            ' Join paths are also appended to SelectedTables as pseudo-rows with no roles, placed
            ' after every real table whatever their confidence. For example, an edge
            ' Orders.CustomerId to Customers.Id gives the key "Orders -> Customers" and the column
            ' "Orders.CustomerId = Customers.Id".
            trace.SelectedTables.Add(New With {
                .TableKey = $"{joinEdge.FromTable} -> {joinEdge.ToTable}",
                .Reason = "join_path_added",
                .ColumnName = $"{joinEdge.FromTable}.{joinEdge.FromColumn} = {joinEdge.ToTable}.{joinEdge.ToColumn}",
                .SourcePhrase = joinEdge.Source,
                .Confidence = joinEdge.Confidence
            })
            trace.SecondaryRelationshipColumns.Add(New With {
                .FromTable = joinEdge.FromTable,
                .FromColumn = joinEdge.FromColumn,
                .ToTable = joinEdge.ToTable,
                .ToColumn = joinEdge.ToColumn,
                .Source = joinEdge.Source,
                .Confidence = joinEdge.Confidence
            })
        Next

        ' Blocked tables go into BlockedTables without a confidence and into RejectedTables with
        ' one. The ambiguous owners below are added to RejectedTables after them.
        For Each item In plan.BlockedTables
            trace.BlockedTables.Add(New With {
                .TableKey = item.TableKey,
                .Reason = item.Reason,
                .TableRole = item.TableRole.ToString()
            })
            trace.RejectedTables.Add(New With {
                .TableKey = item.TableKey,
                .Reason = item.Reason,
                .TableRole = item.TableRole.ToString(),
                .Confidence = item.Confidence
            })
        Next

        For Each item In plan.AmbiguousOwners
            trace.RejectedTables.Add(New With {
                .TableKey = item.TableKey,
                .Reason = item.Reason,
                .ColumnName = item.ColumnName,
                .TableRole = item.TableRole.ToString(),
                .ColumnRole = item.ColumnRole.ToString(),
                .MatchedTokens = item.MatchedTokens,
                .Confidence = item.Confidence
            })
        Next

        Return trace
    End Function

    ''' <summary>
    ''' Returns the selected decision unchanged when the plan, the decision or its table key is
    ''' missing, or when no output or filter owner shares that key (compared case-insensitively).
    ''' Otherwise candidates are ranked by score, then by higher confidence, then by column name A
    ''' to Z, so ties resolve the same way on every call.
    ''' </summary>
    Private Shared Function ResolveTraceDecisionForSelectedTable(
        ByVal plan As SchemaSelectionPlan,
        ByVal selectedDecision As SchemaSelectionDecision) As SchemaSelectionDecision
        If plan Is Nothing OrElse selectedDecision Is Nothing OrElse String.IsNullOrWhiteSpace(selectedDecision.TableKey) Then
            Return selectedDecision
        End If

        Dim supportingDecisions As List(Of SchemaSelectionDecision) = plan.ResolvedOutputOwners.
            Concat(plan.ResolvedFilterOwners).
            Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.TableKey, selectedDecision.TableKey, StringComparison.OrdinalIgnoreCase)).
            ToList()

        If supportingDecisions.Count = 0 Then
            Return selectedDecision
        End If

        Return supportingDecisions.
            OrderByDescending(Function(item) ScoreTraceDecision(item, selectedDecision)).
            ThenByDescending(Function(item) item.Confidence).
            ThenBy(Function(item) item.ColumnName, StringComparer.OrdinalIgnoreCase).
            First()
    End Function

    ''' <summary>
    ''' Scores how well a candidate describes itself: +20 if its reason equals the selected reason,
    ''' +100 for each distinct column-name token found in its matched tokens, +40 for each
    ''' source-phrase token that is also a column-name token, and +5 for a non-blank column. Suppose
    ''' the column yields {customer, name}, the matched tokens contain "name", the source phrase
    ''' yields {name} and the reasons match: the score is 100 + 40 + 20 + 5 = 165.
    ''' </summary>
    Private Shared Function ScoreTraceDecision(
        ByVal candidate As SchemaSelectionDecision,
        ByVal selectedDecision As SchemaSelectionDecision) As Integer
        If candidate Is Nothing Then
            Return 0
        End If

        Dim score As Integer = 0
        If selectedDecision IsNot Nothing AndAlso String.Equals(candidate.Reason, selectedDecision.Reason, StringComparison.OrdinalIgnoreCase) Then
            score += 20
        End If

        ' These tokens come from the candidate's own column name. An empty or blank column gives
        ' no tokens, so both overlap terms then add nothing.
        Dim selectedTokens As List(Of String) = ExtractSearchTokens(candidate.ColumnName)
        If selectedTokens.Count > 0 AndAlso candidate.MatchedTokens IsNot Nothing Then
            score += selectedTokens.Intersect(candidate.MatchedTokens, StringComparer.OrdinalIgnoreCase).Count() * 100
        End If

        If Not String.IsNullOrWhiteSpace(candidate.SourcePhrase) Then
            Dim sourceTokens As List(Of String) = ExtractSearchTokens(candidate.SourcePhrase)
            ' Intersect counts distinct tokens, so a word repeated in the phrase scores only once.
            score += sourceTokens.Intersect(selectedTokens, StringComparer.OrdinalIgnoreCase).Count() * 40
        End If

        If Not String.IsNullOrWhiteSpace(candidate.ColumnName) Then
            score += 5
        End If

        Return score
    End Function

    ''' <summary>
    ''' True when the request contains a whole-word additive cue (add, include, append, bring in,
    ''' also show, with). A null or blank request gives False. The removal test runs first and wins:
    ''' "remove the filter and add region" gives False, while "sales with region" gives True.
    ''' </summary>
    Private Shared Function RequestAddsFieldsOrJoins(ByVal latestRequest As String) As Boolean
        Dim request As String = If(latestRequest, String.Empty)
        If String.IsNullOrWhiteSpace(request) Then
            Return False
        End If

        ' Without the Singleline option, ".*" does not cross line breaks, so the removal verb and
        ' the filter word must sit on the same line, with the verb first, for this branch to
        ' apply.
        If System.Text.RegularExpressions.Regex.IsMatch(
            request,
            "\b(?:remove|clear|delete|drop)\b.*\b(?:filter|where|criteria|condition)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return System.Text.RegularExpressions.Regex.IsMatch(
            request,
            "\b(?:add|include|append|bring in|also show|with)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

End Class
