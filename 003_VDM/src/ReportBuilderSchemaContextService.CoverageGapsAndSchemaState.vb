' Checks whether the schema slice chosen for a report request covers what that request needs, and
' picks which prior working schema state still applies to the current turn. BuildSchemaCoverageGap
' reports the first gap it finds, in a fixed order: required owner tables or columns that were not
' emitted, then model-declared evidence identifiers absent from the required decisions, then
' requested output, filter or sort concepts that no emitted table or column token satisfies.
' Concept matching compares token groups widened with semantic variants against emitted tokens
' widened the same way. BuildActiveWorkingSchemaStateSelection decides whether active state
' applies, gathers reference identifiers from the request text and evidence needs, then filters
' resolved mappings and table scopes and counts those it drops. All string comparisons here are
' case-insensitive.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Marks every candidate knowledge table that did not make the selected set as rejected. A null
    ''' trace makes this a no-op. Candidates with null or blank keys are skipped.
    ''' </summary>
    Private Shared Sub AddRejectedKnowledgeTableTrace(selectionTrace As SchemaSelectionTrace, candidateTables As IEnumerable(Of ReportBuilderSchemaTableMetadata), selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata))
        If selectionTrace Is Nothing Then
            Return
        End If

        ' Keys are matched case-insensitively. A null selectedTables counts as empty, so every
        ' valid candidate is then rejected.
        Dim selectedKeys = New HashSet(Of String)(
            If(selectedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()) _
                .Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key)) _
                .Select(Function(table) table.Key),
            StringComparer.OrdinalIgnoreCase)
        For Each table In If(candidateTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)())
            If table Is Nothing OrElse String.IsNullOrWhiteSpace(table.Key) OrElse selectedKeys.Contains(table.Key) Then
                Continue For
            End If

            ' The text fields are the same for every rejected table. Only the key varies, and the
            ' trailing score is always 0.
            selectionTrace.RejectedTables.Add((
                table.Key,
                "knowledge_pattern_table_no_declared_overlap",
                "selected_example_or_successful_query",
                "knowledge SQL table lacked declared evidence overlap",
                0))
        Next
    End Sub

    ''' <summary>
    ''' Returns "" when nothing is missing, otherwise one message for the first failing check.
    ''' Concept gaps are reported only once owners and declared evidence are fully covered. Each
    ''' message lists at most 12 distinct entries.
    ''' </summary>
    Private Shared Function BuildSchemaCoverageGap(requiredOwnerDecisions As IEnumerable(Of SchemaSelectionDecision), selectedTraceTables As IEnumerable(Of ReportBuilderSchemaTraceTable), requestedConcepts As SchemaRequestConcepts, Optional evidenceNeeds As ReportBuilderEvidenceNeeds = Nothing) As String
        Dim ownerDecisions = (If(requiredOwnerDecisions, Enumerable.Empty(Of SchemaSelectionDecision)()) _
            .Where(Function(decision) decision IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decision.TableKey)) _
            ).ToList()
        ' Columns from trace entries that share a table key are merged, so a table split across
        ' several entries counts as one emitted table.
        Dim selectedColumnsByTable = New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each traceTable In If(selectedTraceTables, Enumerable.Empty(Of ReportBuilderSchemaTraceTable)())
            If traceTable Is Nothing OrElse String.IsNullOrWhiteSpace(traceTable.TableKey) Then
                Continue For
            End If

            If Not selectedColumnsByTable.ContainsKey(traceTable.TableKey) Then
                selectedColumnsByTable(traceTable.TableKey) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If
            For Each columnName In If(traceTable.Columns, New List(Of String)())
                selectedColumnsByTable(traceTable.TableKey).Add(columnName)
            Next
        Next

        Dim missingOwners As New List(Of String)()
        For Each decision In ownerDecisions
            Dim selectedColumns As HashSet(Of String) = Nothing
            ' Example: decision Accounts.Balance with Accounts traced only with Id and Name yields
            ' "Accounts.Balance". If Accounts is absent entirely, the entry is just "Accounts". A
            ' decision with a blank column is satisfied by the table alone.
            If Not selectedColumnsByTable.TryGetValue(decision.TableKey, selectedColumns) Then
                missingOwners.Add(decision.TableKey)
            ElseIf Not String.IsNullOrWhiteSpace(decision.ColumnName) AndAlso Not selectedColumns.Contains(decision.ColumnName) Then
                missingOwners.Add($"{decision.TableKey}.{decision.ColumnName}")
            End If
        Next

        If missingOwners.Count > 0 Then
            Return "Required schema owner(s) were not emitted: " & String.Join(", ", missingOwners.Distinct(StringComparer.OrdinalIgnoreCase).Take(12))
        End If

        ' Declared evidence is checked against the owner decisions' column names and matched
        ' tokens, not against the trace tables.
        Dim missingDeclaredEvidence = BuildMissingModelDeclaredSchemaEvidence(evidenceNeeds, ownerDecisions)
        If missingDeclaredEvidence.Count > 0 Then
            Return "Model-declared schema evidence was not found locally: " & String.Join(", ", missingDeclaredEvidence.Take(12))
        End If

        Dim missingConcepts = BuildMissingSchemaCoverageConcepts(requestedConcepts, selectedTraceTables)
        If missingConcepts.Count = 0 Then
            Return ""
        End If

        Return "Requested schema concept(s) were not emitted: " & String.Join(", ", missingConcepts.Distinct(StringComparer.OrdinalIgnoreCase).Take(12))
    End Function

    ''' <summary>
    ''' Concepts are checked in output, filter, sort order. Labels are de-duplicated in the result.
    ''' </summary>
    Private Shared Function BuildMissingSchemaCoverageConcepts(requestedConcepts As SchemaRequestConcepts, selectedTraceTables As IEnumerable(Of ReportBuilderSchemaTraceTable)) As List(Of String)
        Dim missing As New List(Of String)()
        If requestedConcepts Is Nothing Then
            Return missing
        End If

        Dim emittedTokens = BuildEmittedSchemaCoverageTokens(selectedTraceTables)
        ' A null concepts object, or a selection that emitted no tokens, gives an empty list, so
        ' concept gaps are never reported against an empty selection.
        If emittedTokens.Count = 0 Then
            Return missing
        End If

        For Each concept In requestedConcepts.OutputConcepts.Concat(requestedConcepts.FilterConcepts).Concat(requestedConcepts.SortConcepts)
            If concept Is Nothing Then
                Continue For
            End If

            Dim label = BuildCoverageConceptLabel(concept)
            Dim tokenGroups = BuildCoverageConceptTokenGroups(label, concept.Tokens, concept.OwnerTokens)
            AddMissingCoverageConcept(missing, emittedTokens, label, tokenGroups)
        Next

        Return missing.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Returns the declared identifiers that are not covered by any identifier extracted from the
    ''' decisions' column names or matched tokens. When the evidence needs declare nothing, the
    ''' result is an empty list.
    ''' </summary>
    Private Shared Function BuildMissingModelDeclaredSchemaEvidence(evidenceNeeds As ReportBuilderEvidenceNeeds, requiredDecisions As IEnumerable(Of SchemaSelectionDecision)) As List(Of String)
        Dim declaredEvidence = BuildModelDeclaredSchemaEvidenceIdentifiers(evidenceNeeds)
        If declaredEvidence.Count = 0 Then
            Return New List(Of String)()
        End If

        Dim selectedEvidence As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each decision In If(requiredDecisions, Enumerable.Empty(Of SchemaSelectionDecision)())
            If decision Is Nothing Then
                Continue For
            End If

            AddEvidenceCoverageIdentifier(selectedEvidence, decision.ColumnName)
            For Each matchedToken In If(decision.MatchedTokens, New List(Of String)())
                AddEvidenceCoverageIdentifier(selectedEvidence, matchedToken)
            Next
        Next

        Return declaredEvidence.
            Where(Function(identifier) Not selectedEvidence.Contains(identifier)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Blank values add nothing. Otherwise every candidate the extractor yields for the value is
    ''' added to the target set.
    ''' </summary>
    Private Shared Sub AddEvidenceCoverageIdentifier(target As HashSet(Of String), value As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then
            Return
        End If

        For Each candidate In ExtractExplicitRequestIdentifierCandidates(value)
            target.Add(candidate)
        Next
    End Sub

    ''' <summary>
    ''' Every table key and column name is broken into search tokens, each added with its semantic
    ''' variants. Concept token groups use the same widening, so an abbreviation can meet its full
    ''' form.
    ''' </summary>
    Private Shared Function BuildEmittedSchemaCoverageTokens(selectedTraceTables As IEnumerable(Of ReportBuilderSchemaTraceTable)) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each traceTable In If(selectedTraceTables, Enumerable.Empty(Of ReportBuilderSchemaTraceTable)())
            If traceTable Is Nothing Then
                Continue For
            End If

            AddCoverageTokens(tokens, traceTable.TableKey)
            For Each columnName In If(traceTable.Columns, New List(Of String)())
                AddCoverageTokens(tokens, columnName)
            Next
        Next

        Return tokens
    End Function

    Private Shared Sub AddCoverageTokens(target As HashSet(Of String), value As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then
            Return
        End If

        For Each token In ExtractSearchTokens(value)
            target.Add(token)
            For Each [variant] In GetSemanticVariants(token, Nothing)
                target.Add([variant])
            Next
        Next
    End Sub

    ''' <summary>
    ''' Prefers DisplayPhrase with whitespace collapsed, and falls back to Phrase with underscores
    ''' turned into spaces. For example, "customer_id" becomes "customer id". A missing phrase on
    ''' both gives "".
    ''' </summary>
    Private Shared Function BuildCoverageConceptLabel(concept As SchemaFieldConcept) As String
        Dim label = If(concept?.DisplayPhrase, "").Trim()
        If Not String.IsNullOrWhiteSpace(label) Then
            label = Regex.Replace(label, "\s+", " ").Trim()
            Dim ownerTokens = If(concept?.OwnerTokens, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
            ' A bare "name" label whose owner tokens point at a first or last name is rewritten so
            ' the token-group builder picks the two-group first/last name branch. The first-name
            ' test runs first, so it wins when both sets of owner tokens overlap.
            If ownerTokens.Overlaps(BuildCoverageTokenGroup("first", "firstname", "fname", "fnm")) AndAlso Regex.IsMatch(label, "^(?:name)$", RegexOptions.IgnoreCase) Then
                Return "first name"
            End If
            If ownerTokens.Overlaps(BuildCoverageTokenGroup("last", "lastname", "lname", "lnm")) AndAlso Regex.IsMatch(label, "^(?:name)$", RegexOptions.IgnoreCase) Then
                Return "last name"
            End If

            Return label
        End If

        label = If(concept?.Phrase, "").Trim()
        If String.IsNullOrWhiteSpace(label) Then
            Return ""
        End If

        Return Regex.Replace(label.Replace("_"c, " "c), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Builds groups that must all be satisfied: any one token inside a group is enough, but every
    ''' group needs a hit. Only the first matching branch applies, and matching is by substring. For
    ''' example, "last name" yields the last and name groups, "username" yields the name group, and
    ''' "status" yields the disposition group.
    ''' </summary>
    Private Shared Function BuildCoverageConceptTokenGroups(label As String, conceptTokens As IEnumerable(Of String), ownerTokens As IEnumerable(Of String)) As List(Of HashSet(Of String))
        Dim text = Regex.Replace(If(label, ""), "\s+", " ").Trim().ToLowerInvariant()
        Dim tokenGroups As New List(Of HashSet(Of String))()
        ' Order matters here. The first/last name branches must precede the plain "name" branch,
        ' or they would never be reached.
        If text.Contains("first") AndAlso text.Contains("name") Then
            tokenGroups.Add(BuildCoverageTokenGroup("first", "firstname", "fname", "fnm"))
            tokenGroups.Add(BuildCoverageTokenGroup("name", "names", "nam", "nm"))
        ElseIf text.Contains("last") AndAlso text.Contains("name") Then
            tokenGroups.Add(BuildCoverageTokenGroup("last", "lastname", "lname", "lnm"))
            tokenGroups.Add(BuildCoverageTokenGroup("name", "names", "nam", "nm"))
        ElseIf text.Contains("address") OrElse text.Contains("addr") Then
            tokenGroups.Add(BuildCoverageTokenGroup("address", "addresses", "addr"))
        ElseIf text.Contains("number") OrElse text.Contains("num") Then
            tokenGroups.Add(BuildCoverageTokenGroup("number", "numbers", "num", "nbr", "no"))
        ElseIf text.Contains("name") Then
            tokenGroups.Add(BuildCoverageTokenGroup("name", "names", "nam", "nm"))
        ElseIf text.Contains("balance") OrElse text.Contains("bal") Then
            tokenGroups.Add(BuildCoverageTokenGroup("balance", "balances", "bal"))
        ElseIf text.Contains("disposition") OrElse text.Contains("status") Then
            tokenGroups.Add(BuildCoverageTokenGroup("disposition", "status", "disp"))
        End If

        Dim ownerTokenSet As New HashSet(Of String)(If(ownerTokens, Enumerable.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
        If ownerTokenSet.Count > 0 Then
            ' Owner tokens go in as the first group, so the concept's owner must be emitted before
            ' any field group is considered.
            tokenGroups.Insert(0, ownerTokenSet)
        End If

        ' Falls back to the concept's own tokens only when no keyword branch matched and there are
        ' no owner tokens. Workflow-only tokens and common stop words are excluded. If nothing
        ' survives, the list stays empty.
        If tokenGroups.Count = 0 Then
            Dim fallbackTokens As New HashSet(Of String)(If(conceptTokens, Enumerable.Empty(Of String)()).Where(Function(token) Not String.IsNullOrWhiteSpace(token) AndAlso Not IsWorkflowOnlyToken(token) AndAlso Not CommonSchemaStopWords.Contains(token)), StringComparer.OrdinalIgnoreCase)
            If fallbackTokens.Count > 0 Then
                tokenGroups.Add(fallbackTokens)
            End If
        End If

        Return tokenGroups
    End Function

    ''' <summary>
    ''' Each non-blank value is added together with its semantic variants, so a group matches any of
    ''' those spellings case-insensitively.
    ''' </summary>
    Private Shared Function BuildCoverageTokenGroup(ParamArray values As String()) As HashSet(Of String)
        Dim group As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each value In If(values, Array.Empty(Of String)())
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            group.Add(value)
            For Each [variant] In GetSemanticVariants(value, Nothing)
                group.Add([variant])
            Next
        Next

        Return group
    End Function

    ''' <summary>
    ''' Records the label once when any non-empty group has no token among the emitted tokens.
    ''' Example: with groups {first…} and {name…} and emitted tokens {last, name}, the first group
    ''' has no hit, so "first name" is added. With no usable groups, the concept counts as covered.
    ''' </summary>
    Private Shared Sub AddMissingCoverageConcept(missing As List(Of String), emittedTokens As HashSet(Of String), label As String, tokenGroups As List(Of HashSet(Of String)))
        If missing Is Nothing OrElse emittedTokens Is Nothing OrElse String.IsNullOrWhiteSpace(label) OrElse tokenGroups Is Nothing OrElse tokenGroups.Count = 0 Then
            Return
        End If

        For Each tokenGroup In tokenGroups
            If tokenGroup Is Nothing OrElse tokenGroup.Count = 0 Then
                Continue For
            End If

            If Not tokenGroup.Any(Function(token) emittedTokens.Contains(token)) Then
                If Not missing.Any(Function(existing) String.Equals(existing, label, StringComparison.OrdinalIgnoreCase)) Then
                    missing.Add(label)
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when some field token maps, through ownerMap, to an owner set that overlaps
    ''' ownerTokens. Any null argument gives False.
    ''' </summary>
    Private Shared Function HasOwnedCoverageConcept(ownerMap As Dictionary(Of String, HashSet(Of String)), fieldTokens As HashSet(Of String), ownerTokens As HashSet(Of String)) As Boolean
        If ownerMap Is Nothing OrElse fieldTokens Is Nothing OrElse ownerTokens Is Nothing Then
            Return False
        End If

        For Each token In fieldTokens
            Dim mappedOwners As HashSet(Of String) = Nothing
            If ownerMap.TryGetValue(token, mappedOwners) AndAlso mappedOwners IsNot Nothing AndAlso mappedOwners.Overlaps(ownerTokens) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Active state applies when a report's SQL is open, when the action is modify_current or
    ''' run_current_sql, when the edit kind is anything other than blank or "none", or when this
    ''' turn answers a pending query clarification. A null context returns False.
    ''' </summary>
    Private Shared Function ShouldIncludeActiveWorkingSchemaState(context As ReportBuilderRequestContext, evidenceNeeds As ReportBuilderEvidenceNeeds, includePriorSchemaResultSet As Boolean) As Boolean
        If context Is Nothing Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) Then
            Return True
        End If

        If String.Equals(If(context.QueryAction, "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(If(context.QueryAction, "").Trim(), "run_current_sql", StringComparison.OrdinalIgnoreCase) OrElse
           Not IsNoneSchemaRoutingValue(context.CurrentSqlEditKind) Then
            Return True
        End If

        Dim pendingState = If(context.Trace?.Routing?.PendingStateTarget, "").Trim()
        Dim replyToPending = context.Trace?.Routing IsNot Nothing AndAlso context.Trace.Routing.IsReplyToPendingQuestion
        ' Both conditions are needed: the pending target must be a query clarification, and
        ' routing must mark this message as the reply to it.
        If String.Equals(pendingState, "pending_query_clarification", StringComparison.OrdinalIgnoreCase) AndAlso replyToPending Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Blank values and "none", after trimming and in any case, count as no edit routing.
    ''' </summary>
    Private Shared Function IsNoneSchemaRoutingValue(value As String) As Boolean
        Dim text As String = If(value, "").Trim()
        Return String.IsNullOrWhiteSpace(text) OrElse String.Equals(text, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns an empty selection for a null working context. Entries that are inactive or lack a
    ''' table key or column are skipped without being counted. Entries that are active but judged
    ''' irrelevant increase the omitted counts instead.
    ''' </summary>
    Private Shared Function BuildActiveWorkingSchemaStateSelection(context As ReportBuilderRequestContext, workingContext As ReportBuilderWorkingContext, evidenceNeeds As ReportBuilderEvidenceNeeds, includePriorSchemaResultSet As Boolean) As ActiveWorkingSchemaStateSelection
        Dim selection As New ActiveWorkingSchemaStateSelection()
        If workingContext Is Nothing Then
            Return selection
        End If

        ' These four sets are computed once and shared by every mapping and table-scope relevance
        ' check below.
        Dim includeActiveState = ShouldIncludeActiveWorkingSchemaState(context, evidenceNeeds, includePriorSchemaResultSet)
        Dim referenceIdentifiers = BuildSchemaStateReferenceIdentifiers(context, evidenceNeeds)
        Dim currentSqlTableKeys = BuildCurrentSqlTableKeySet(workingContext)
        Dim currentSqlProjectionIdentifiers = BuildCurrentSqlProjectionIdentifierSet(workingContext)

        For Each mapping In If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)())
            If mapping Is Nothing OrElse Not IsActiveSchemaMapping(mapping) OrElse String.IsNullOrWhiteSpace(mapping.TableKey) OrElse String.IsNullOrWhiteSpace(mapping.ColumnName) Then
                Continue For
            End If

            If IsWorkingSchemaMappingRelevantToCurrentTurn(mapping, includeActiveState, includePriorSchemaResultSet, workingContext.LastSchemaResultSet, referenceIdentifiers, currentSqlTableKeys, currentSqlProjectionIdentifiers) Then
                selection.MappingKeys.Add(BuildSchemaMappingKey(mapping))
            Else
                selection.OmittedMappingCount += 1
            End If
        Next

        For Each tableScope In If(workingContext.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)())
            If tableScope Is Nothing OrElse Not IsActiveTableScope(tableScope) OrElse String.IsNullOrWhiteSpace(tableScope.TableKey) Then
                Continue For
            End If

            If IsWorkingTableScopeRelevantToCurrentTurn(tableScope, includeActiveState, referenceIdentifiers, currentSqlTableKeys) Then
                ' Table keys are stored trimmed, whereas mapping entries go through
                ' BuildSchemaMappingKey.
                selection.TableKeys.Add(tableScope.TableKey.Trim())
            Else
                selection.OmittedTableScopeCount += 1
            End If
        Next

        ' The reason string records whether active state was filtered by the turn or only kept
        ' locally. Logging runs last so it sees the final counts.
        selection.Reason = If(includeActiveState, "active_schema_state_filtered_by_current_turn", "prior_schema_state_retained_local_only")
        LogSchemaStateRelevanceDecision(context, selection, includePriorSchemaResultSet, includeActiveState)
        Return selection
    End Function

    ''' <summary>
    ''' Collects identifiers from the latest message, the effective request, any pending
    ''' clarification request, the routing summary and each evidence-need list. A null context still
    ''' contributes the evidence-need identifiers.
    ''' </summary>
    Private Shared Function BuildSchemaStateReferenceIdentifiers(context As ReportBuilderRequestContext, evidenceNeeds As ReportBuilderEvidenceNeeds) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddSchemaStateReferenceIdentifiers(identifiers, If(context?.LatestUserMessage, ""))
        AddSchemaStateReferenceIdentifiers(identifiers, If(context?.EffectiveUserRequest, ""))
        AddSchemaStateReferenceIdentifiers(identifiers, If(context?.PendingQueryClarificationEffectiveRequest, ""))
        AddSchemaStateReferenceIdentifiers(identifiers, If(context?.Trace?.Routing?.Summary, ""))
        If evidenceNeeds IsNot Nothing Then
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.Fields, New List(Of String)()))
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.Tables, New List(Of String)()))
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.Filters, New List(Of String)()))
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.Outputs, New List(Of String)()))
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.Joins, New List(Of String)()))
            AddSchemaStateReferenceIdentifiers(identifiers, If(evidenceNeeds.CurrentSqlDependencies, New List(Of String)()))
        End If

        Return identifiers
    End Function

    Private Shared Sub AddSchemaStateReferenceIdentifiers(target As HashSet(Of String), values As IEnumerable(Of String))
        If target Is Nothing Then
            Return
        End If

        For Each value In If(values, Enumerable.Empty(Of String)())
            AddSchemaStateReferenceIdentifiers(target, value)
        Next
    End Sub

    ''' <summary>
    ''' Knowledge-evidence directives are ignored. Otherwise the whole value, each dot-separated
    ''' part and each search token are normalized and added. For example, "dbo.Accounts.Balance"
    ''' contributes its full form, "dbo", "Accounts", "Balance" and its search tokens.
    ''' </summary>
    Private Shared Sub AddSchemaStateReferenceIdentifiers(target As HashSet(Of String), value As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) OrElse ReportBuilderKnowledgeEvidenceContractService.IsKnowledgeEvidenceDirective(value) Then
            Return
        End If

        Dim text = value.Trim()
        AddNormalizedSchemaStateReference(target, text)
        For Each dottedPart In text.Split("."c)
            AddNormalizedSchemaStateReference(target, dottedPart)
        Next
        For Each token In ExtractSearchTokens(text)
            AddNormalizedSchemaStateReference(target, token)
        Next
    End Sub

    ''' <summary>
    ''' Values that normalize to blank are dropped, so empty fragments from a split never enter the
    ''' set.
    ''' </summary>
    Private Shared Sub AddNormalizedSchemaStateReference(target As HashSet(Of String), value As String)
        Dim normalized = NormalizeIdentifier(value)
        If Not String.IsNullOrWhiteSpace(normalized) Then
            target.Add(normalized)
        End If
    End Sub
End Class
