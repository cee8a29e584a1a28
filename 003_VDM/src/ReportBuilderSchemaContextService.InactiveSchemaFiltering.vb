' Keeps schema state that the working context marks inactive out of the text, tables, decisions
' and identifiers used for schema selection. BuildWorkingContextSelectionText builds the selection
' text from active mappings, active table scopes, the prior result set when allowed, and the
' current SQL state. BuildSuppressedSchemaRequestIdentifiers and BuildInactiveOnlySchemaTableKeys
' turn inactive mappings, scopes and result columns into sets of normalized identifiers and table
' keys. The filter methods and RemoveSuppressedIdentifiers then take those sets as input. Evidence
' lookup tries several normalized forms of an identifier and keeps one decision per table and
' column. ShouldIncludePriorSchemaResultContext decides from routing data and request wording
' whether the last schema result set may feed the text.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Returns an empty list for a null index or a blank identifier. Otherwise it looks up each
    ''' normalized form of the identifier and merges every hit, so one decision can show up more
    ''' than once.
    ''' </summary>
    Private Shared Function ResolveEvidenceLookupMatches(matchesByToken As Dictionary(Of String, List(Of SchemaSelectionDecision)), identifier As String) As List(Of SchemaSelectionDecision)
        If matchesByToken Is Nothing OrElse String.IsNullOrWhiteSpace(identifier) Then Return New List(Of SchemaSelectionDecision)()

        Dim collected As New List(Of SchemaSelectionDecision)()
        For Each lookupKey In BuildEvidenceLookupKeys(identifier)
            Dim matches As List(Of SchemaSelectionDecision) = Nothing
            If matchesByToken.TryGetValue(lookupKey, matches) Then
                collected.AddRange(matches)
            End If
        Next

        ' Removes duplicates by table and column, ignoring case, and keeps the highest Confidence.
        ' For example, Orders|OrderDate found at 0.6 under the strict key and at 0.9 under the
        ' loose key comes back once, at 0.9. With equal confidence the stable sort keeps the first
        ' one collected.
        Return collected.
            Where(Function(match) match IsNot Nothing).
            GroupBy(Function(match) $"{match.TableKey}|{match.ColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()).
            ToList()
    End Function

    ''' <summary>
    ''' The set ignores case, so normalized forms that come out the same, apart from case, cause
    ''' only one lookup.
    ''' </summary>
    Private Shared Function BuildEvidenceLookupKeys(value As String) As HashSet(Of String)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddEvidenceLookupKey(keys, NormalizeIdentifier(value))
        AddEvidenceLookupKey(keys, NormalizeIdentifierLoose(value))
        AddEvidenceLookupKey(keys, ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value))
        Return keys
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only forms are skipped, so they never become lookup keys. Values
    ''' are trimmed before they are added.
    ''' </summary>
    Private Shared Sub AddEvidenceLookupKey(keys As HashSet(Of String), value As String)
        If keys Is Nothing Then Return
        Dim normalized = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return

        keys.Add(normalized)
    End Sub

    ''' <summary>
    ''' Joins the pieces with spaces in a fixed order: mappings, table scopes, the omission note,
    ''' the prior result set, then the current query tables and projections. With a null
    ''' activeSchemaState no mappings or scopes are added, though the SQL state still is.
    ''' </summary>
    Private Shared Function BuildWorkingContextSelectionText(workingContext As ReportBuilderWorkingContext, includePriorSchemaResultSet As Boolean, activeSchemaState As ActiveWorkingSchemaStateSelection) As String
        If workingContext Is Nothing Then Return ""

        Dim parts As New List(Of String)()

        ' A mapping is added only if it passes three tests: its status is active, it has both a
        ' table and a column, and its key is one of the state's MappingKeys. Mappings with an
        ' active status but outside the chosen state are left out.
        If activeSchemaState IsNot Nothing AndAlso activeSchemaState.MappingKeys.Count > 0 AndAlso workingContext.ResolvedSchemaMappings IsNot Nothing Then
            For Each mapping In workingContext.ResolvedSchemaMappings
                If mapping Is Nothing OrElse Not IsActiveSchemaMapping(mapping) Then Continue For
                If String.IsNullOrWhiteSpace(mapping.TableKey) OrElse String.IsNullOrWhiteSpace(mapping.ColumnName) Then Continue For
                If Not activeSchemaState.MappingKeys.Contains(BuildSchemaMappingKey(mapping)) Then Continue For
                parts.Add($"{If(mapping.UserLabel, "")} {mapping.TableKey} {mapping.ColumnName}")
            Next
        End If

        ' IsActiveTableScope already treats a null scope as active through its null-conditional
        ' access, so the null check that follows is still needed.
        If activeSchemaState IsNot Nothing AndAlso activeSchemaState.TableKeys.Count > 0 AndAlso workingContext.ResolvedTableScope IsNot Nothing Then
            For Each scope In workingContext.ResolvedTableScope
                If Not IsActiveTableScope(scope) Then Continue For
                If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then Continue For
                If Not activeSchemaState.TableKeys.Contains(scope.TableKey) Then Continue For
                parts.Add(scope.TableKey)
            Next
        End If

        ' Only counts and the reason go into the text, so omitted mappings and scopes still leave
        ' a trace without their identifiers being matched again.
        If activeSchemaState IsNot Nothing Then
            If activeSchemaState.OmittedMappingCount > 0 OrElse activeSchemaState.OmittedTableScopeCount > 0 Then
                ' Never submit omitted prior-state identifiers as current evidence. This note records state
                ' suppression without reintroducing the stale schema into the router or evidence matcher.
                parts.Add($"Prior schema state retained locally but not active for this schema selection: omittedMappings={activeSchemaState.OmittedMappingCount}; omittedTableScopes={activeSchemaState.OmittedTableScopeCount}; reason={(If(activeSchemaState.Reason, "")).Trim()}")
            End If
        End If

        ' Needs both the caller's flag and a non-null Columns list. The search basis and scope
        ' summary are added as free text before the columns.
        If includePriorSchemaResultSet AndAlso workingContext.LastSchemaResultSet IsNot Nothing AndAlso workingContext.LastSchemaResultSet.Columns IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(workingContext.LastSchemaResultSet.SearchBasis) Then
                parts.Add(workingContext.LastSchemaResultSet.SearchBasis)
            End If
            If Not String.IsNullOrWhiteSpace(workingContext.LastSchemaResultSet.ScopeSummary) Then
                parts.Add(workingContext.LastSchemaResultSet.ScopeSummary)
            End If
            For Each column In workingContext.LastSchemaResultSet.Columns
                If column Is Nothing Then Continue For
                ' Columns that IsActiveSchemaResultColumn rejects are skipped here but stay in
                ' LastSchemaResultSet.
                If Not IsActiveSchemaResultColumn(workingContext, column) Then Continue For
                If String.IsNullOrWhiteSpace(column.TableKey) OrElse String.IsNullOrWhiteSpace(column.ColumnName) Then Continue For
                parts.Add($"{column.TableKey} {column.ColumnName} {column.Description}")
            Next
        End If

        ' The current SQL state is added whatever the flag. A null table or projection list gives
        ' an empty string, which the final Trim removes only at the ends.
        If workingContext.CurrentSqlState IsNot Nothing Then
            parts.Add(String.Join(" ", If(workingContext.CurrentSqlState.CurrentQueryTables, New List(Of String)())))
            parts.Add(String.Join(" ", If(workingContext.CurrentSqlState.CurrentQueryProjections, New List(Of String)())))
        End If

        Return String.Join(" ", parts).Trim()
    End Function

    ''' <summary>
    ''' A blank or missing status counts as active, and so does "active" in any case with
    ''' surrounding spaces, such as " ACTIVE ". Any other status is inactive.
    ''' </summary>
    Private Shared Function IsActiveSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping) As Boolean
        Dim status = If(mapping?.MappingStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(status) OrElse String.Equals(status, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsActiveTableScope(scope As ReportBuilderResolvedTableScope) As Boolean
        Dim status = If(scope?.ScopeStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(status) OrElse String.Equals(status, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Null inputs count as active. Otherwise a column counts as active only when column.Matches is
    ''' false for every resolved mapping, whatever that mapping's status. A null mapping list makes
    ''' every column active.
    ''' </summary>
    Private Shared Function IsActiveSchemaResultColumn(workingContext As ReportBuilderWorkingContext, column As ReportBuilderSchemaResultColumn) As Boolean
        If workingContext Is Nothing OrElse column Is Nothing Then Return True

        ' LastSchemaResultSet.Columns intentionally stays local so the schema popup keeps the
        ' broad discovery history. Selection projections omit a column once its working
        ' mapping becomes inactive.
        Return Not If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)()).
            Any(Function(mapping) column.Matches(mapping))
    End Function

    ''' <summary>
    ''' Both labels go through token normalization. Two labels that normalize to blank never
    ''' overlap, even though they are equal.
    ''' </summary>
    Private Shared Function LabelsOverlap(left As String, right As String) As Boolean
        Dim leftNorm = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(left)
        Dim rightNorm = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(right)
        Return Not String.IsNullOrWhiteSpace(leftNorm) AndAlso String.Equals(leftNorm, rightNorm, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Collects identifiers from non-active mappings only. Each user label, normalized label,
    ''' column name and Table.Column pair is added in both token and composite form. The set is
    ''' empty when there are no mappings.
    ''' </summary>
    Private Shared Function BuildSuppressedSchemaRequestIdentifiers(workingContext As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim suppressed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If workingContext Is Nothing OrElse workingContext.ResolvedSchemaMappings Is Nothing Then Return suppressed

        For Each mapping In workingContext.ResolvedSchemaMappings
            If mapping Is Nothing OrElse IsActiveSchemaMapping(mapping) Then Continue For

            AddSuppressedIdentifier(suppressed, mapping.UserLabel)
            AddSuppressedIdentifier(suppressed, mapping.NormalizedLabel)
            AddSuppressedIdentifier(suppressed, mapping.ColumnName)

            If Not String.IsNullOrWhiteSpace(mapping.TableKey) AndAlso Not String.IsNullOrWhiteSpace(mapping.ColumnName) Then
                AddSuppressedIdentifier(suppressed, $"{mapping.TableKey}.{mapping.ColumnName}")
            End If
        Next

        Return suppressed
    End Function

    ''' <summary>
    ''' Finds table keys that are named only by inactive rows. Inactive mappings, scopes and result
    ''' columns give candidates. Active mappings, active result columns and current query tables
    ''' give active tables, all compared after trimming and ignoring case.
    ''' </summary>
    Private Shared Function BuildInactiveOnlySchemaTableKeys(workingContext As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim inactiveOnly As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim inactiveCandidates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim activeMappingTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim activeResultTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim activeQueryTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim activeTableScopeTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If workingContext Is Nothing Then Return inactiveOnly

        For Each mapping In If(workingContext.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)())
            If mapping Is Nothing OrElse String.IsNullOrWhiteSpace(mapping.TableKey) Then Continue For
            If IsActiveSchemaMapping(mapping) Then
                activeMappingTables.Add(mapping.TableKey.Trim())
            Else
                inactiveCandidates.Add(mapping.TableKey.Trim())
            End If
        Next

        ' A scope with a null or blank TableKey is skipped before its status is read.
        For Each scope In If(workingContext.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)())
            If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then Continue For
            If IsActiveTableScope(scope) Then
                activeTableScopeTables.Add(scope.TableKey.Trim())
            Else
                inactiveCandidates.Add(scope.TableKey.Trim())
            End If
        Next

        ' A result column's status comes from IsActiveSchemaResultColumn, so a column that matches
        ' any resolved mapping adds its table as a candidate.
        For Each column In If(workingContext.LastSchemaResultSet?.Columns, New List(Of ReportBuilderSchemaResultColumn)())
            If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.TableKey) Then Continue For
            If IsActiveSchemaResultColumn(workingContext, column) Then
                activeResultTables.Add(column.TableKey.Trim())
            Else
                inactiveCandidates.Add(column.TableKey.Trim())
            End If
        Next

        ' Tables used by the current query always count as active, even when only inactive rows
        ' name them.
        For Each tableName In If(workingContext.CurrentSqlState?.CurrentQueryTables, New List(Of String)())
            If String.IsNullOrWhiteSpace(tableName) Then Continue For
            activeQueryTables.Add(tableName.Trim())
        Next

        Dim activeTables As New HashSet(Of String)(activeMappingTables, StringComparer.OrdinalIgnoreCase)
        activeTables.UnionWith(activeResultTables)
        activeTables.UnionWith(activeQueryTables)

        ' An active scope counts only when no inactive row names the same table. So if Orders has
        ' an active scope and an inactive mapping, it stays inactive-only unless an active
        ' mapping, an active result column or a query table also names it.
        For Each tableName In activeTableScopeTables
            If Not inactiveCandidates.Contains(tableName) Then
                activeTables.Add(tableName)
            End If
        Next

        ' The result is the candidates minus the active tables. A table named by no inactive row
        ' can never be in it.
        inactiveOnly.UnionWith(inactiveCandidates)
        inactiveOnly.ExceptWith(activeTables)
        Return inactiveOnly
    End Function

    ''' <summary>
    ''' Keeps a table when it is null, has a blank key, is in allowedTableKeys, or is not
    ''' inactive-only. An allowed key wins over the inactive set. A null inactive set keeps every
    ''' table. Keys are trimmed before lookup.
    ''' </summary>
    Private Shared Function FilterInactiveOnlyTables(tables As IEnumerable(Of ReportBuilderSchemaTableMetadata), inactiveOnlyTableKeys As HashSet(Of String), allowedTableKeys As HashSet(Of String)) As List(Of ReportBuilderSchemaTableMetadata)
        Return If(tables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)()).
            Where(Function(table)
                      Dim tableKey = If(table?.TableKey, "").Trim()
                      Return table Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) OrElse
                             (allowedTableKeys IsNot Nothing AndAlso allowedTableKeys.Contains(tableKey)) OrElse
                             inactiveOnlyTableKeys Is Nothing OrElse
                             Not inactiveOnlyTableKeys.Contains(tableKey)
                  End Function).
            ToList()
    End Function

    ''' <summary>
    ''' Uses the same keep rules as FilterInactiveOnlyTables, applied to each decision's table key.
    ''' Null decisions are kept here.
    ''' </summary>
    Private Shared Function FilterInactiveOnlyDecisions(decisions As IEnumerable(Of SchemaSelectionDecision), inactiveOnlyTableKeys As HashSet(Of String), allowedTableKeys As HashSet(Of String)) As List(Of SchemaSelectionDecision)
        Return If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)()).
            Where(Function(decision)
                      Dim tableKey = If(decision?.TableKey, "").Trim()
                      Return decision Is Nothing OrElse String.IsNullOrWhiteSpace(tableKey) OrElse
                             (allowedTableKeys IsNot Nothing AndAlso allowedTableKeys.Contains(tableKey)) OrElse
                             inactiveOnlyTableKeys Is Nothing OrElse
                             Not inactiveOnlyTableKeys.Contains(tableKey)
                  End Function).
            ToList()
    End Function

    ''' <summary>
    ''' Stores both the token and the composite normalization, so a later check with either one
    ''' finds the identifier.
    ''' </summary>
    Private Shared Sub AddSuppressedIdentifier(identifiers As HashSet(Of String), value As String)
        If identifiers Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return

        Dim token = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If Not String.IsNullOrWhiteSpace(token) Then
            identifiers.Add(token)
        End If

        Dim composite = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(value)
        If Not String.IsNullOrWhiteSpace(composite) Then
            identifiers.Add(composite)
        End If
    End Sub

    ''' <summary>
    ''' Changes the caller's request set in place. Nothing happens when the suppressed set is null
    ''' or empty.
    ''' </summary>
    Private Shared Sub RemoveSuppressedIdentifiers(requestIdentifiers As HashSet(Of String), suppressedIdentifiers As HashSet(Of String))
        If requestIdentifiers Is Nothing OrElse suppressedIdentifiers Is Nothing OrElse suppressedIdentifiers.Count = 0 Then Return

        For Each suppressed In suppressedIdentifiers
            requestIdentifiers.Remove(suppressed)
        Next
    End Sub

    ''' <summary>
    ''' Null decisions are dropped, because IsInactiveSchemaSelectionDecision reports them as
    ''' inactive.
    ''' </summary>
    Private Shared Function FilterInactiveSchemaSelectionDecisions(decisions As IEnumerable(Of SchemaSelectionDecision), workingContext As ReportBuilderWorkingContext, suppressedIdentifiers As HashSet(Of String)) As List(Of SchemaSelectionDecision)
        Return If(decisions, Enumerable.Empty(Of SchemaSelectionDecision)()).
            Where(Function(decision) Not IsInactiveSchemaSelectionDecision(decision, workingContext, suppressedIdentifiers)).
            ToList()
    End Function

    ''' <summary>
    ''' Checks in order: a null decision is inactive; a missing context or mapping list, or a blank
    ''' table or column, counts as active; an exact table and column match with a non-active mapping
    ''' is inactive. After that the suppressed identifiers decide.
    ''' </summary>
    Private Shared Function IsInactiveSchemaSelectionDecision(decision As SchemaSelectionDecision, workingContext As ReportBuilderWorkingContext, suppressedIdentifiers As HashSet(Of String)) As Boolean
        If decision Is Nothing Then Return True
        If workingContext Is Nothing OrElse workingContext.ResolvedSchemaMappings Is Nothing Then Return False

        Dim tableKey = If(decision.TableKey, "").Trim()
        Dim columnName = If(decision.ColumnName, "").Trim()
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False

        ' Only inactive rows suppress selector/evidence candidates. The caller keeps totally
        ' unknown follow-ups live so the router can still resolve labels such as "DoC numbers".
        For Each mapping In workingContext.ResolvedSchemaMappings
            If mapping Is Nothing OrElse IsActiveSchemaMapping(mapping) Then Continue For
            If String.Equals(If(mapping.TableKey, "").Trim(), tableKey, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(mapping.ColumnName, "").Trim(), columnName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        ' Only token normalization is used here: on the column name, each matched token and the
        ' source phrase. A suppressed identifier that exists only in composite form cannot match
        ' these checks.
        If suppressedIdentifiers Is Nothing OrElse suppressedIdentifiers.Count = 0 Then Return False
        Dim suppressedColumnName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName)
        If Not String.IsNullOrWhiteSpace(suppressedColumnName) AndAlso suppressedIdentifiers.Contains(suppressedColumnName) Then Return True
        For Each matchedToken In If(decision.MatchedTokens, New List(Of String)())
            Dim suppressedToken = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(matchedToken)
            If Not String.IsNullOrWhiteSpace(suppressedToken) AndAlso suppressedIdentifiers.Contains(suppressedToken) Then Return True
        Next

        Dim suppressedSourceLabel = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(decision.SourcePhrase)
        Return Not String.IsNullOrWhiteSpace(suppressedSourceLabel) AndAlso suppressedIdentifiers.Contains(suppressedSourceLabel)
    End Function

    ''' <summary>
    ''' Returns true in four cases, checked in order: the routing target is "prior_schema_results";
    ''' the text names the prior or last schema results; there are prior columns and the text points
    ''' back at fields; or the routing cites prior_conversation and the text mentions schema fields.
    ''' </summary>
    Private Shared Function ShouldIncludePriorSchemaResultContext(requestContext As ReportBuilderRequestContext) As Boolean
        If String.Equals(If(requestContext?.Trace?.Routing?.PendingStateTarget, "").Trim(),
                         "prior_schema_results",
                         StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' The request and the routing summary are joined, so a phrase in either one counts. With
        ' both blank the result is false unless the pending target already matched.
        Dim requestText = String.Join(" ", {
            If(requestContext?.EffectiveUserRequest, ""),
            If(requestContext?.Trace?.Routing?.Summary, "")
        }).Trim()

        If String.IsNullOrWhiteSpace(requestText) Then Return False

        Dim lowered = requestText.ToLowerInvariant()
        If lowered.Contains("prior schema result set") OrElse
           lowered.Contains("prior schema results") OrElse
           lowered.Contains("last schema result set") OrElse
           lowered.Contains("last schema results") Then
            Return True
        End If

        ' The wording check runs only when the last result set has at least one column. Phrases
        ' such as "those columns", "previously listed fields" or "using the fields" match,
        ' ignoring case and only at word boundaries.
        If requestContext?.WorkingContext?.LastSchemaResultSet IsNot Nothing AndAlso
           requestContext.WorkingContext.LastSchemaResultSet.Columns IsNot Nothing AndAlso
           requestContext.WorkingContext.LastSchemaResultSet.Columns.Count > 0 AndAlso
           Regex.IsMatch(requestText, "\b(?:these|those|prior|previous|previously\s+listed|listed|above)\s+(?:fields?|columns?)\b|\busing\s+(?:these|those|the)\s+(?:fields?|columns?)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        ' The routing summary must name prior_conversation as a source, ignoring case and spaces.
        ' The wording must also mention schema fields, and since "found in the schema" is one of
        ' the accepted phrases, any request containing it qualifies.
        If requestContext?.Trace?.Routing?.SourceReferences?.Any(Function(item) String.Equals(If(item, "").Trim(), "prior_conversation", StringComparison.OrdinalIgnoreCase)) = True AndAlso
           (lowered.Contains("prior schema field") OrElse lowered.Contains("prior schema fields") OrElse lowered.Contains("fields found in the schema") OrElse lowered.Contains("found in the schema")) Then
            Return True
        End If

        Return False
    End Function

End Class
