' Checks SQL proposed by the repair loop against the user's latest request, returning an English
' problem message when the requested edit was not carried out, or an empty string when it passes.
' ValidateReplacementRequest runs three checks in a fixed order: a requested added column, a
' complete filter removal, and an explicit "change X to Y" fragment replacement. It returns the
' first non-empty message. Request intent is read from the text fields of
' ReportBuilderRequestContext with regular expressions. Column and alias checks resolve names
' against a schema catalog that is built synchronously from the connection name.
' BuildFailureAnswer turns a problem message into the user-facing reply, reusing any "Schema
' note:" line the replacement check appended.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderExplicitSqlEditValidationService

    ''' <summary>
    ''' The private constructor prevents instances, so every member is called through the class as
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty string when the proposal is acceptable or no check applies, otherwise a
    ''' multi-line problem message. The caller treats any non-whitespace result as a failed edit, as
    ''' ReplacementValidationPassesForEval shows.
    ''' </summary>
    Friend Shared Function ValidateReplacementRequest(context As ReportBuilderRequestContext, sql As String) As String
        ' Add-column and filter-removal problems short-circuit, so the fragment-replacement check
        ' only runs when neither of them produced a message.
        Dim addColumnProblem = ValidateRequestedAddColumnRequest(context, sql)
        If Not String.IsNullOrWhiteSpace(addColumnProblem) Then Return addColumnProblem

        Dim removeAllFiltersProblem = ValidateRequestedRemoveAllFiltersRequest(context, sql)
        If Not String.IsNullOrWhiteSpace(removeAllFiltersProblem) Then Return removeAllFiltersProblem

        ' Looks in the latest and effective request first, and in earlier conversation only when
        ' the wording points back to a prior edit. Nothing parsed means this check has nothing to
        ' enforce.
        Dim request = ExtractExplicitSqlReplacementRequest(context)
        If request Is Nothing Then Return ""

        ' Fragments are compared only in normalized form so whitespace and code fences do not
        ' decide the outcome. An old fragment shorter than 20 normalized characters is never
        ' enforced.
        Dim oldFragment = NormalizeSqlEditFragment(request.OldFragment)
        If oldFragment.Length < 20 Then
            Return ""
        End If

        Dim proposedSql = NormalizeSqlEditFragment(sql)
        If String.IsNullOrWhiteSpace(proposedSql) Then Return ""

        Dim newFragment = NormalizeSqlEditFragment(request.NewFragment)
        ' Either satisfaction test can excuse a proposal that lacks the literal new fragment, but
        ' neither excuses a proposal that still contains the old fragment.
        Dim schemaGroundedSatisfied =
            IsSchemaGroundedReplacementSatisfied(context, sql, request)
        Dim outputReplacementSatisfied =
            IsSchemaGroundedOutputReplacementSatisfied(context, sql)
        ' When the new fragment extends the old one, every copy of the new fragment is blanked out
        ' before searching. For example, with old "ON o.CustomerId = c.Id" and new "ON
        ' o.CustomerId = c.Id AND c.Active = 1", a proposal containing only the new text no longer
        ' counts as keeping the old one.
        Dim containsOldFragment = If(newFragment.Contains(oldFragment),
            proposedSql.Replace(newFragment, " ").Contains(oldFragment),
            proposedSql.Contains(oldFragment))
        ' A new fragment under 8 normalized characters is never required to appear literally.
        Dim newFragmentMissing =
            newFragment.Length >= 8 AndAlso
            Not proposedSql.Contains(newFragment) AndAlso
            Not schemaGroundedSatisfied AndAlso
            Not outputReplacementSatisfied

        If containsOldFragment OrElse newFragmentMissing Then
            ' The note is built from the proposed SQL's aliases, so it explains a missing
            ' alias.column in terms of what that alias resolves to in the proposal.
            Dim schemaNote = BuildExplicitReplacementSchemaNote(context, sql, request.NewFragment)
            Dim lines As New List(Of String) From {
                "The latest user request explicitly asked to replace this SQL fragment:",
                request.OldFragment.Trim(),
                "",
                "with this fragment or a schema-grounded equivalent:",
                request.NewFragment.Trim()
            }
            ' A blank line always separates the two fragment echoes from the verdict sentence.
            lines.Add("")

            If containsOldFragment Then
                lines.Add("The generated SQL still contains the old fragment, so it did not perform the requested edit. Continue the query repair instead of applying or promoting the unchanged SQL.")
            Else
                lines.Add("The generated SQL does not contain the requested replacement fragment, so it did not perform the requested edit. Continue the query repair instead of applying or promoting different SQL.")
            End If

            ' The schema note sits on its own line starting with "Schema note:", which is exactly
            ' what BuildFailureAnswer's multiline pattern looks for.
            If Not String.IsNullOrWhiteSpace(schemaNote) Then
                lines.Add("")
                lines.Add(schemaNote)
            End If
            Dim result = String.Join(vbCrLf, lines)

            Return result.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Applies only when the action is modify_current, the edit kind is remove_filter, and the
    ''' wording asks for all filters to go. A request to drop a single filter passes here untouched.
    ''' </summary>
    Private Shared Function ValidateRequestedRemoveAllFiltersRequest(context As ReportBuilderRequestContext, proposedSql As String) As String
        If context Is Nothing OrElse
           Not String.Equals((context.QueryAction & "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals((context.CurrentSqlEditKind & "").Trim(), "remove_filter", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(proposedSql) Then
            Return ""
        End If
        If Not IsCompleteFilterRemovalRequest(context) Then Return ""

        ' A proposal still counts as filtered if it has a top-level WHERE clause or any ?name?
        ' parameter placeholder, for example ?StartDate?. Placeholders are listed once each,
        ' compared case-insensitively.
        Dim remainingWhere = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(proposedSql)
        Dim remainingPlaceholders = Regex.Matches(proposedSql, "\?[A-Za-z_][A-Za-z0-9_]*\?").
            Cast(Of Match).
            Select(Function(match) match.Value).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' An empty WHERE together with no placeholders is the only passing outcome.
        If String.IsNullOrWhiteSpace(remainingWhere) AndAlso remainingPlaceholders.Count = 0 Then Return ""

        Dim lines As New List(Of String) From {
            "The latest request asked to remove all filters from the current SQL, but the proposed SQL still appears filtered."
        }
        If Not String.IsNullOrWhiteSpace(remainingWhere) Then
            ' The clause is flattened and capped at 360 characters so a long predicate cannot
            ' swamp the message.
            lines.Add($"Remaining top-level WHERE clause: {TrimSqlForFeedback(remainingWhere, 360)}")
        End If
        If remainingPlaceholders.Count > 0 Then
            lines.Add($"Remaining VDM parameter placeholder(s): {String.Join(", ", remainingPlaceholders)}")
        End If
        lines.Add("Continue the SQL repair/review path. Do not apply, promote, or claim the edit succeeded until the LLM returns SQL that satisfies the filter-removal request or explains why a remaining predicate is required.")

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Reads the effective request and the latest message together. Either of two forms qualifies:
    ''' removal wording that names all or every filter, WHERE clause, criterion or predicate, or VDM
    ''' parameter placeholders; or a standalone /nofilter token.
    ''' </summary>
    Private Shared Function IsCompleteFilterRemovalRequest(context As ReportBuilderRequestContext) As Boolean
        Dim requestText = String.Join(" ", {
            If(context?.EffectiveUserRequest, ""),
            If(context?.LatestUserMessage, "")
        })
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        ' For example, "please remove all of the date filters" matches the first pattern, while
        ' "remove the date filter" does not, because neither "all" nor "every" appears.
        Return (
            (
                Regex.IsMatch(
                    requestText,
                    "\b(?:remov(?:e|ing)|drop(?:ping)?|clear(?:ing)?|strip(?:ping)?)\b.{0,60}\b(?:all|every)\b.{0,40}\b(?:filters?|where\s+clauses?|criteria|predicates)\b",
                    RegexOptions.IgnoreCase) OrElse
                Regex.IsMatch(
                    requestText,
                    "\b(?:fully|completely)\s+unfiltered\b|\bno\s+(?:filters?|where\s+clauses?|criteria|predicates)\b",
                    RegexOptions.IgnoreCase) OrElse
                Regex.IsMatch(
                    requestText,
                    "\b(?:remov(?:e|ing)|drop(?:ping)?|clear(?:ing)?|strip(?:ping)?)\b.{0,80}\bVDM\s+parameter\s+placeholders?\b",
                    RegexOptions.IgnoreCase)
            ) OrElse
            Regex.IsMatch(requestText, "(?<!\S)/nofilter\b", RegexOptions.IgnoreCase)
        )
    End Function

    ''' <summary>
    ''' Collapses every whitespace run to one space before measuring. With maxLength 360, a
    ''' 500-character clause keeps its first 357 characters, trimmed at the end, plus "...", so the
    ''' result never exceeds maxLength.
    ''' </summary>
    Private Shared Function TrimSqlForFeedback(value As String, maxLength As Integer) As String
        Dim text = Regex.Replace(If(value, "").Trim(), "\s+", " ")
        If text.Length <= maxLength Then Return text
        Return text.Substring(0, Math.Max(0, maxLength - 3)).TrimEnd() & "..."
    End Function

    ''' <summary>
    ''' Accepts a proposal for "remove A and use B instead" style requests. It reads the latest
    ''' message, the effective request and the prior assistant message. The normalized SQL must
    ''' contain none of the removed terms and at least one replacement term.
    ''' </summary>
    Private Shared Function IsSchemaGroundedOutputReplacementSatisfied(context As ReportBuilderRequestContext, sql As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then Return False

        Dim requestText = String.Join(" ", {
            If(context.LatestUserMessage, ""),
            If(context.EffectiveUserRequest, ""),
            If(context.PriorAssistantMessage, "")
        })
        If String.IsNullOrWhiteSpace(requestText) Then Return False
        ' Both intents must be present. "use" alone counts as replace intent, so most remove
        ' requests that mention using something qualify.
        Dim hasRemoveIntent = Regex.IsMatch(
            requestText,
            "\b(?:remove|drop|exclude|omit|ignore|do\s+not\s+use|don't\s+use|dont\s+use|without)\b",
            RegexOptions.IgnoreCase)
        Dim hasReplaceIntent = Regex.IsMatch(
            requestText,
            "\b(?:replace|instead|in\s+its\s+place|use)\b",
            RegexOptions.IgnoreCase)
        If Not hasRemoveIntent OrElse Not hasReplaceIntent Then Return False

        ' Removal terms stop at the first replacement phrase. For "remove CustomerCode and use
        ' CustomerNumber instead", only CustomerCode is removed and CustomerNumber is the
        ' replacement, since "and" is shorter than four characters.
        Dim removedTerms = ExtractExcludedOutputReplacementTerms(requestText)
        If removedTerms.Count = 0 Then Return False

        Dim replacementTerms = ExtractReplacementOutputTerms(requestText)
        If replacementTerms.Count = 0 Then Return False

        Dim proposedSignature = NormalizeSqlEditFragment(sql)
        If String.IsNullOrWhiteSpace(proposedSignature) Then Return False

        ' A single surviving removed term fails the whole check, however many replacement terms
        ' are present.
        For Each removedTerm In removedTerms
            If SqlContainsIdentifierTerm(proposedSignature, removedTerm) Then Return False
        Next

        Return replacementTerms.Any(Function(term) SqlContainsIdentifierTerm(proposedSignature, term))
    End Function

    ''' <summary>
    ''' Lets callers pass a catalog directly instead of building one from the connection. It is
    ''' false whenever no explicit replacement request can be parsed from the context.
    ''' </summary>
    Friend Shared Function ReplacementRequestIsSatisfiedForEval(
        context As ReportBuilderRequestContext,
        sql As String,
        catalog As ReportBuilderSchemaCatalog) As Boolean
        Dim request = ExtractExplicitSqlReplacementRequest(context)
        If request Is Nothing Then Return False
        Return IsSchemaGroundedReplacementSatisfied(context, sql, request, catalog)
    End Function

    ''' <summary>
    ''' True exactly when ValidateReplacementRequest returns an empty or whitespace message, so all
    ''' three checks are exercised.
    ''' </summary>
    Friend Shared Function ReplacementValidationPassesForEval(context As ReportBuilderRequestContext, sql As String) As Boolean
        Return String.IsNullOrWhiteSpace(ValidateReplacementRequest(context, sql))
    End Function

    Private Shared Function ExtractExcludedOutputReplacementTerms(requestText As String) As HashSet(Of String)
        Dim terms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(requestText) Then Return terms

        ' Each removal keyword contributes the up-to-180 characters that follow it. Terms are cut
        ' at the first replacement or workflow phrase, so words naming the new column are not
        ' counted as removed.
        For Each match As Match In Regex.Matches(
            requestText,
            "(?is)\b(?:remove|drop|exclude|omit|ignore|without|do\s+not\s+use|don't\s+use|dont\s+use)\b(?<tail>.{0,180})")
            AddOutputReplacementIdentifierTerms(match.Groups("tail").Value, terms, stopAtReplacementPhrase:=True)
        Next

        Return terms
    End Function

    Private Shared Function ExtractReplacementOutputTerms(requestText As String) As HashSet(Of String)
        Dim terms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(requestText) Then Return terms

        ' Three phrasings are read: "replace ... with Y", "use Y instead" or "use Y in its place",
        ' and whatever follows "instead" or "in its place". The set collapses overlaps between
        ' them case-insensitively.
        For Each match As Match In Regex.Matches(
            requestText,
            "(?is)\breplace\b.{0,80}?\bwith\b(?<tail>.{0,120})")
            AddOutputReplacementIdentifierTerms(match.Groups("tail").Value, terms)
        Next

        For Each match As Match In Regex.Matches(
            requestText,
            "(?is)\buse\b(?<tail>.{0,120}?)(?:\bin\s+its\s+place\b|\binstead\b)")
            AddOutputReplacementIdentifierTerms(match.Groups("tail").Value, terms)
        Next

        For Each match As Match In Regex.Matches(
            requestText,
            "(?is)\b(?:in\s+its\s+place|instead)\b(?<tail>.{0,120})")
            AddOutputReplacementIdentifierTerms(match.Groups("tail").Value, terms)
        Next

        Return terms
    End Function

    ''' <summary>
    ''' Extracts candidate identifiers from one request-text tail into terms. Text after the first
    ''' stop phrase is ignored, and the replacement words themselves only stop the scan for removal
    ''' tails.
    ''' </summary>
    Private Shared Sub AddOutputReplacementIdentifierTerms(
        value As String,
        terms As HashSet(Of String),
        Optional stopAtReplacementPhrase As Boolean = False)
        If terms Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return

        Dim stopPattern = If(
            stopAtReplacementPhrase,
            "(?is)\b(?:replace|use|instead|in\s+its\s+place|and\s+build|build\s+the|keep\s+the|no\s+filters|do\s+not\s+invent|auto\s+run|run\s+it|please)\b",
            "(?is)\b(?:and\s+build|build\s+the|keep\s+the|no\s+filters|do\s+not\s+invent|auto\s+run|run\s+it|please)\b")
        ' Regex.Split returns the text unchanged when nothing matches. It returns an empty first
        ' element when the tail starts with a stop phrase, and in that case the tail adds no
        ' terms.
        Dim stopMatch = Regex.Split(value, stopPattern).FirstOrDefault()
        Dim candidateText = If(stopMatch, value)

        ' Matches bracketed, double-quoted or backticked names, and bare names with up to two
        ' dotted qualifiers, such as dbo.Orders.Region.
        For Each match As Match In Regex.Matches(
            candidateText,
            "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*(?:\s*\.\s*[A-Za-z_][A-Za-z0-9_$#]*){0,2})")
            Dim identifier = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(match.Value).Trim()
            ' A dotted name is also split so each part can be added separately. Table and column
            ' names can then match the SQL on their own, alongside the full dotted form.
            If identifier.Contains("."c) Then
                For Each part In identifier.Split("."c)
                    AddOutputReplacementIdentifierTerm(part, terms)
                Next
            End If
            AddOutputReplacementIdentifierTerm(identifier, terms)
        Next
    End Sub

    Private Shared Sub AddOutputReplacementIdentifierTerm(value As String, terms As HashSet(Of String))
        Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        ' Terms that normalize to fewer than four characters are dropped, which keeps prose like
        ' "and" or "id" out of the set.
        If String.IsNullOrWhiteSpace(normalized) OrElse normalized.Length < 4 Then Return
        If IsOutputReplacementStopWord(normalized) Then Return
        terms.Add(normalized)
    End Sub

    ''' <summary>
    ''' Uppercased comparison against request vocabulary that looks like an identifier but names no
    ''' schema object, such as FIELD, REPORT or REMOVE.
    ''' </summary>
    Private Shared Function IsOutputReplacementStopWord(value As String) As Boolean
        Select Case (value & "").Trim().ToUpperInvariant()
            Case "THE", "THAT", "THIS", "FIELD", "FIELDS", "COLUMN", "COLUMNS",
                 "TABLE", "TABLES", "QUERY", "REPORT", "CONTEXT", "VALIDATED", "JOIN",
                 "JOINS", "SHAPE", "BASE", "FROM", "WITH", "USING", "USER", "REQUEST",
                 "CURRENT", "PREVIOUS", "PRIOR", "MAPPED", "MAPPING", "OTHER", "KEEP",
                 "REMOVE", "REPLACE", "INSTEAD", "PLACE", "BUILD", "AUTO", "ENABLED",
                 "CHANGES", "FILTER", "FILTERS", "INVENT", "USABLE", "AFTER", "BEFORE", "RUN"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Both inputs are normalized again with NormalizeIdentifierToken. The test is a plain
    ''' case-insensitive substring, so a term also matches inside a longer identifier in the SQL.
    ''' </summary>
    Private Shared Function SqlContainsIdentifierTerm(normalizedSqlSignature As String, normalizedTerm As String) As Boolean
        If String.IsNullOrWhiteSpace(normalizedSqlSignature) OrElse
           String.IsNullOrWhiteSpace(normalizedTerm) Then
            Return False
        End If

        Dim sql = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(normalizedSqlSignature)
        Dim term = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(normalizedTerm)
        If String.IsNullOrWhiteSpace(sql) OrElse String.IsNullOrWhiteSpace(term) OrElse term.Length < 4 Then
            Return False
        End If

        Return sql.Contains(term, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts a replacement when the proposed SQL's top-level join predicates reference the
    ''' requested columns through aliases resolvable in the schema catalog. Any failure, including a
    ''' catalog build error, yields False rather than a problem message.
    ''' </summary>
    Private Shared Function IsSchemaGroundedReplacementSatisfied(
        context As ReportBuilderRequestContext,
        sql As String,
        request As ExplicitSqlReplacementRequest,
        Optional catalogOverride As ReportBuilderSchemaCatalog = Nothing) As Boolean
        If context Is Nothing OrElse request Is Nothing OrElse String.IsNullOrWhiteSpace(sql) OrElse
           String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return False
        End If

        ' The new fragment comes first, but the fallback column list is drawn from all four texts
        ' joined together.
        Dim requestText = String.Join(" ", {
            If(request.NewFragment, ""),
            If(context.LatestUserMessage, ""),
            If(context.EffectiveUserRequest, ""),
            If(context.PriorSubstantiveUserMessage, "")
        })
        If String.IsNullOrWhiteSpace(requestText) Then Return False

        ' Column references are only recognized in qualified form, such as o.CustomerId. An
        ' unqualified column name in the request is never picked up here.
        Dim requestedColumns = ExtractRequestedSqlColumnReferences(request.NewFragment)
        Dim requestText_columns = ExtractRequestedSqlColumnReferences(requestText)
        Dim negatedColumns = ExtractNegatedColumnMentionKeys(requestText)
        ' References whose column was mentioned after "not", as in "not the CustomerCode", are
        ' discarded before either list is used.
        requestedColumns = requestedColumns.Where(Function(item) Not IsNegatedColumnReference(item, negatedColumns)).ToList()
        requestText_columns = requestText_columns.Where(Function(item) Not IsNegatedColumnReference(item, negatedColumns)).ToList()
        If requestedColumns.Count = 0 AndAlso requestText_columns.Count = 0 Then Return False
        Try
            ' Without an override, the catalog is built live and waited on synchronously with no
            ' cancellation, so this call blocks for the whole build.
            Dim catalog = If(catalogOverride,
                New ReportBuilderSchemaContextService().BuildCatalogAsync(context.ConnectionName, Threading.CancellationToken.None, False, Nothing).GetAwaiter().GetResult())
            If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then Return False
            ' Aliases come from the proposed SQL's FROM and JOIN clauses. A proposal with no
            ' resolvable table cannot satisfy the request.
            Dim aliasMap = BuildSqlAliasTableMap(sql, catalog)
            If aliasMap.Count = 0 Then Return False
            ' Only top-level join predicates are inspected. A requested column that appears only
            ' in SELECT or WHERE does not count.
            Dim joinText = String.Join(" ", ReportBuilderSqlShapeService.ExtractTopLevelJoinPredicates(sql))
            If String.IsNullOrWhiteSpace(joinText) Then Return False
            ' A negated column showing up anywhere in the join predicates rejects the proposal
            ' outright.
            If negatedColumns.Count > 0 AndAlso JoinPredicatesContainNegatedColumn(joinText, negatedColumns) Then Return False
            ' Columns named in the new fragment are all required. Columns mentioned only in the
            ' surrounding request text need just one match.
            If requestedColumns.Count > 0 Then
                Return requestedColumns.All(Function(reference) JoinPredicatesContainColumnReference(joinText, aliasMap, reference))
            End If

            Return requestText_columns.Any(Function(reference) JoinPredicatesContainColumnReference(joinText, aliasMap, reference))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds qualified column references and returns them de-duplicated by normalized
    ''' last-table-part plus column, keeping the first occurrence. For "dbo.Orders.CustomerId", the
    ''' regex backtracks so the table is "dbo.Orders", and the normalized table name is Orders' last
    ''' part.
    ''' </summary>
    Private Shared Function ExtractRequestedSqlColumnReferences(text As String) As List(Of RequestedSqlColumnReference)
        Dim results As New List(Of RequestedSqlColumnReference)()
        If String.IsNullOrWhiteSpace(text) Then Return results

        Dim identifierPattern = "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)"
        Dim dottedIdentifierPattern = $"{identifierPattern}(?:\s*\.\s*{identifierPattern}){{0,2}}"
        For Each match As Match In Regex.Matches(text, $"(?is)\b(?<table>{dottedIdentifierPattern})\s*\.\s*(?<column>{identifierPattern})\b")
            Dim tableText = match.Groups("table").Value
            Dim columnText = match.Groups("column").Value
            Dim tableTail = NormalizeIdentifierTail(tableText)
            Dim columnName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnText)
            If String.IsNullOrWhiteSpace(tableTail) OrElse String.IsNullOrWhiteSpace(columnName) Then Continue For
            results.Add(New RequestedSqlColumnReference() With {
                .TableName = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(tableText).Trim(),
                .ColumnName = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(columnText).Trim(),
                .NormalizedTableName = tableTail,
                .NormalizedColumnName = columnName
            })
        Next

        Return results.GroupBy(Function(reference) $"{reference.NormalizedTableName}.{reference.NormalizedColumnName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Scans alias.column pairs in the join text. A pair matches when the column equals the
    ''' reference's column and the alias either equals the reference's table name or maps to a
    ''' catalog table whose tail key or key equals it.
    ''' </summary>
    Private Shared Function JoinPredicatesContainColumnReference(
        joinText As String,
        aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
        reference As RequestedSqlColumnReference) As Boolean
        If reference Is Nothing OrElse String.IsNullOrWhiteSpace(joinText) OrElse aliasMap Is Nothing Then Return False

        For Each match As Match In Regex.Matches(joinText, "(?is)\b(?<alias>[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*(?<column>\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)\b")
            Dim alias_ =
                ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("alias").Value)
            Dim column =
                ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("column").Value)
            If Not String.Equals(column, reference.NormalizedColumnName, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' This direct equality lets unaliased joins such as Customers.Id match without
            ' consulting the alias map.
            If String.Equals(alias_, reference.NormalizedTableName, StringComparison.OrdinalIgnoreCase) Then Return True

            Dim table As ReportBuilderSchemaTableMetadata = Nothing
            If aliasMap.TryGetValue(alias_, table) AndAlso TableMatchesReference(table, reference) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Compares every ".column" in the join text by its compact mention key, so the alias is
    ''' irrelevant here.
    ''' </summary>
    Private Shared Function JoinPredicatesContainNegatedColumn(joinText As String, negatedColumns As HashSet(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(joinText) OrElse negatedColumns Is Nothing OrElse negatedColumns.Count = 0 Then Return False

        For Each match As Match In Regex.Matches(joinText, "(?is)\.\s*(?<column>\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)\b")
            Dim column = NormalizeColumnMentionKey(match.Groups("column").Value)
            If negatedColumns.Contains(column) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Accepts either the table's precomputed tail key or its full key normalized, compared
    ''' case-insensitively.
    ''' </summary>
    Private Shared Function TableMatchesReference(table As ReportBuilderSchemaTableMetadata, reference As RequestedSqlColumnReference) As Boolean
        If table Is Nothing OrElse reference Is Nothing Then Return False

        Dim keys = {
            If(table.NormalizedTailKey, ""),
            ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(table.Key)
        }
        Return keys.Any(Function(key) String.Equals(key, reference.NormalizedTableName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Keeps only the last non-empty dotted part, so "dbo.Orders" and "Orders" yield the same
    ''' value, and empty input yields "".
    ''' </summary>
    Private Shared Function NormalizeIdentifierTail(value As String) As String
        Dim parts = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(value).
            Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        Return If(parts.Length = 0, "", parts(parts.Length - 1))
    End Function

    ''' <summary>
    ''' Captures the up-to-four words after "not" or "not the" and stores their compact key. "not
    ''' the order date" at the end of the text gives "orderdate", but a longer trailing phrase
    ''' produces a longer key that no column key will equal.
    ''' </summary>
    Private Shared Function ExtractNegatedColumnMentionKeys(text As String) As HashSet(Of String)
        Dim results As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(text) Then Return results

        For Each match As Match In Regex.Matches(
            text,
            "(?is)\bnot\s+(?:the\s+)?(?<value>(?:[A-Za-z_][A-Za-z0-9_$#]*\s+){0,3}[A-Za-z_][A-Za-z0-9_$#]*|(?:[A-Za-z_][A-Za-z0-9_$#]*\.){1,2}[A-Za-z_][A-Za-z0-9_$#]*)")
            Dim value = NormalizeColumnMentionKey(match.Groups("value").Value)
            If Not String.IsNullOrWhiteSpace(value) Then results.Add(value)
        Next

        Return results
    End Function

    ''' <summary>
    ''' Compares against the reference's display column name, so "Order_Date" and "OrderDate" both
    ''' reduce to the key "orderdate".
    ''' </summary>
    Private Shared Function IsNegatedColumnReference(reference As RequestedSqlColumnReference, negatedColumns As HashSet(Of String)) As Boolean
        If reference Is Nothing OrElse negatedColumns Is Nothing OrElse negatedColumns.Count = 0 Then Return False
        Return negatedColumns.Contains(NormalizeColumnMentionKey(reference.ColumnName))
    End Function

    ''' <summary>
    ''' The key keeps only lowercase letters and digits, with all separators removed.
    ''' </summary>
    Private Shared Function NormalizeColumnMentionKey(value As String) As String
        Dim normalized = NormalizeColumnMentionText(value)
        Return Regex.Replace(normalized, "\s+", "")
    End Function

    ''' <summary>
    ''' Applies only when the action is modify_current, the edit kind is add_column, and the
    ''' connection, current report SQL and proposal are all present. Any exception is swallowed and
    ''' treated as no problem.
    ''' </summary>
    Private Shared Function ValidateRequestedAddColumnRequest(context As ReportBuilderRequestContext, proposedSql As String) As String
        If context Is Nothing OrElse
           Not String.Equals((context.QueryAction & "").Trim(), "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals((context.CurrentSqlEditKind & "").Trim(), "add_column", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(context.ConnectionName) OrElse
           String.IsNullOrWhiteSpace(context.CurrentOpenedReportSql) OrElse
           String.IsNullOrWhiteSpace(proposedSql) Then
            Return ""
        End If

        Try
            Dim catalog = New ReportBuilderSchemaContextService().BuildCatalogAsync(context.ConnectionName, Threading.CancellationToken.None, False, Nothing).GetAwaiter().GetResult()
            If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then Return ""

            ' Candidate columns come from tables already joined in the current report SQL, not in
            ' the proposal. A column on a table the user has not joined yet is never demanded.
            Dim aliasMap = BuildSqlAliasTableMap(context.CurrentOpenedReportSql, catalog)
            If aliasMap.Count = 0 Then Return ""

            ' A column counts as requested when its name or its description is mentioned in the
            ' latest, effective or prior substantive user text.
            Dim requestedColumns = ResolveRequestedCurrentSqlColumns(context, aliasMap)
            If requestedColumns.Count = 0 Then Return ""

            Dim normalizedSql = NormalizeSqlEditFragment(proposedSql)
            For Each requestedColumn In requestedColumns
                ' The first requested column that the proposal does not mention produces the
                ' message. Later columns are not reported.
                If ProposedSqlContainsColumnReference(proposedSql, requestedColumn.ColumnName) Then Continue For

                Dim unchangedClause = ""
                ' The extra sentence is added only when the normalized proposal equals the
                ' normalized current SQL, compared case-insensitively.
                If String.Equals(normalizedSql, NormalizeSqlEditFragment(context.CurrentOpenedReportSql), StringComparison.OrdinalIgnoreCase) Then
                    unchangedClause = " The generated SQL is unchanged from the current SQL."
                End If

                Return $"The latest request asks to add `{requestedColumn.TableKey}.{requestedColumn.ColumnName}` from an already joined query source, but the generated SQL did not include that column.{unchangedClause} Continue the query repair instead of applying or promoting SQL that omits the requested output."
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns one entry per table key and column name pair whose name or description phrase
    ''' appears in the request text. Tables reached through several aliases are visited once.
    ''' </summary>
    Private Shared Function ResolveRequestedCurrentSqlColumns(
        context As ReportBuilderRequestContext,
        aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata)) As List(Of RequestedCurrentSqlColumn)
        Dim results As New List(Of RequestedCurrentSqlColumn)()
        If context Is Nothing OrElse aliasMap Is Nothing OrElse aliasMap.Count = 0 Then Return results

        Dim requestText = String.Join(" ", {
            If(context.LatestUserMessage, ""),
            If(context.EffectiveUserRequest, ""),
            If(context.PriorSubstantiveUserMessage, "")
        })
        If String.IsNullOrWhiteSpace(requestText) Then Return results

        Dim normalizedRequest = NormalizeColumnMentionText(requestText)
        Dim compactRequest = Regex.Replace(normalizedRequest, "\s+", "")
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' The map holds each table under both its tail key and its alias, so Distinct collapses
        ' those duplicate entries before the column scan.
        For Each table In aliasMap.Values.Where(Function(item) item IsNot Nothing).Distinct()
            If table.Columns Is Nothing Then Continue For

            For Each column In table.Columns
                If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.Name) Then Continue For
                Dim columnPhrase = NormalizeColumnMentionText(column.Name)
                Dim compactColumn = Regex.Replace(columnPhrase, "\s+", "")
                If String.IsNullOrWhiteSpace(compactColumn) Then Continue For

                ' A missing or short description normalizes to a phrase that
                ' ContainsNormalizedMention rejects, so it never matches on its own.
                Dim descriptionPhrase = NormalizeColumnMentionText(column.Description)
                Dim compactDescription = Regex.Replace(descriptionPhrase, "\s+", "")
                Dim matched = ContainsNormalizedMention(normalizedRequest, compactRequest, columnPhrase, compactColumn) OrElse
                    ContainsNormalizedMention(normalizedRequest, compactRequest, descriptionPhrase, compactDescription)
                If Not matched Then Continue For

                Dim key = $"{table.Key}.{column.Name}"
                If seen.Add(key) Then
                    results.Add(New RequestedCurrentSqlColumn() With {
                        .TableKey = If(table.Key, ""),
                        .ColumnName = column.Name
                    })
                End If
            Next
        Next

        Return results
    End Function

    ''' <summary>
    ''' Phrases under four compact characters never match, so names like "id" or "qty" are not
    ''' treated as mentioned.
    ''' </summary>
    Private Shared Function ContainsNormalizedMention(
        normalizedText As String,
        compactText As String,
        phrase As String,
        compactPhrase As String) As Boolean
        If String.IsNullOrWhiteSpace(phrase) OrElse String.IsNullOrWhiteSpace(compactPhrase) OrElse compactPhrase.Length < 4 Then
            Return False
        End If

        ' The compact fallback means "order date" in the request also matches a column phrase
        ' "orderdate", as long as it stands as whole words.
        Dim compactPattern = String.Join("\s*", compactPhrase.Select(Function(ch) Regex.Escape(ch.ToString())))
        ' Both patterns forbid a letter or digit directly on either side, which stops "date" from
        ' matching inside "update".
        Return Regex.IsMatch(normalizedText, $"(?<![a-z0-9]){Regex.Escape(phrase)}(?![a-z0-9])", RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(normalizedText, $"(?<![a-z0-9]){compactPattern}(?![a-z0-9])", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Lowercases, strips identifier delimiters, and turns every run of non-alphanumerics into one
    ''' space. For example, "Order_Date" becomes "order date".
    ''' </summary>
    Private Shared Function NormalizeColumnMentionText(value As String) As String
        Dim text = (value & "").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        text = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(text)
        text = Regex.Replace(text, "([a-z])([A-Z])", "$1 $2")
        text = Regex.Replace(text, "[^a-z0-9]+", " ")
        Return Regex.Replace(text, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' First tries the phrase as whole words. It then falls back to a compact substring search over
    ''' the SQL, which is looser.
    ''' </summary>
    Private Shared Function ProposedSqlContainsColumnReference(sql As String, columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False
        Dim normalizedSql = NormalizeColumnMentionText(sql)
        Dim normalizedColumn = NormalizeColumnMentionText(columnName)
        If String.IsNullOrWhiteSpace(normalizedColumn) Then Return False
        If Regex.IsMatch(normalizedSql, $"(?<![a-z0-9]){Regex.Escape(normalizedColumn)}(?![a-z0-9])", RegexOptions.IgnoreCase) Then Return True
        ' For column "Order_Date" and SQL "o.OrderDate", the whole-word test fails on "o
        ' orderdate", but the compact "oorderdate" contains "orderdate", so it returns True.
        Return Regex.Replace(normalizedSql, "\s+", "").Contains(Regex.Replace(normalizedColumn, "\s+", ""), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Produces the chat reply after a failed validation. Any issue text without a "Schema note:"
    ''' line gets the fixed old-fragment wording, whichever check produced it.
    ''' </summary>
    Friend Shared Function BuildFailureAnswer(issue As String) As String
        ' The multiline anchor finds the note on its own line, which is where
        ' ValidateReplacementRequest places it.
        Dim schemaNote = Regex.Match(issue & "", "(?im)^Schema note:\s*(?<text>.+)$")
        If schemaNote.Success Then
            Return $"I loaded the SQL into Advanced Query for review, but did not apply or run it because the requested edit was not reflected. {schemaNote.Groups("text").Value.Trim()} Review the SQL or restate the exact replacement to continue."
        End If

        Return "I loaded the SQL into Advanced Query for review, but did not apply or run it because the generated query kept the old fragment instead of making the requested edit."
    End Function

    ''' <summary>
    ''' Tries each source text in order, and the first one that parses as a replacement request
    ''' wins. Earlier-conversation texts are added only when the current wording refers back to a
    ''' previous edit.
    ''' </summary>
    Private Shared Function ExtractExplicitSqlReplacementRequest(context As ReportBuilderRequestContext) As ExplicitSqlReplacementRequest
        If context Is Nothing Then Return Nothing

        Dim orderedTexts As New List(Of String) From {
            context.LatestUserMessage & "",
            context.EffectiveUserRequest & ""
        }
        ' When enabled, the prior substantive message is tried before the whole transcript, so the
        ' most specific earlier request takes precedence.
        If ShouldSearchConversationForPriorSqlEdit(context) Then
            orderedTexts.Add(context.PriorSubstantiveUserMessage & "")
            orderedTexts.Add(context.ConversationTranscript & "")
        End If

        For Each message In orderedTexts
            Dim request = ExtractExplicitSqlReplacementRequest(ScrubWorkflowBoilerplate(message))
            If request IsNot Nothing Then Return request
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches back-references such as "as requested", "change the join" or "replace this". It also
    ''' matches any "from ... to ..." phrase anywhere in the latest, effective or prior substantive
    ''' text.
    ''' </summary>
    Private Shared Function ShouldSearchConversationForPriorSqlEdit(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False

        Dim requestText = String.Join(" ", {
            If(context.LatestUserMessage, ""),
            If(context.EffectiveUserRequest, ""),
            If(context.PriorSubstantiveUserMessage, "")
        })

        Return Regex.IsMatch(
            requestText,
            "\b(?:previously\s+requested|as\s+requested|asked\s+you|told\s+you|that\s+join|the\s+join\s+statement|change\s+the\s+join|change\s+this|replace\s+this|from\s+.+?\s+to\s+.+?)\b",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Recognizes three phrasings and returns the first whose old and new fragments are both
    ''' non-empty after cleaning. Later phrasings are tried when an earlier one matches but cleans
    ''' to empty.
    ''' </summary>
    Private Shared Function ExtractExplicitSqlReplacementRequest(text As String) As ExplicitSqlReplacementRequest
        Dim request = ScrubWorkflowBoilerplate(If(text, "")).Trim()
        If String.IsNullOrWhiteSpace(request) Then Return Nothing

        ' For example, "change this: a.Id = b.Id to this: a.Id = b.RefId" takes the old fragment
        ' up to the first "to this". The new fragment runs to the end of the text.
        Dim changeThisMatch = Regex.Match(
            request,
            "(?is)\bchange\s+this\s*:\s*(?<old>.+?)\s*\bto\s+this\b\s*:?\s*(?<new>.+)$")
        If changeThisMatch.Success Then
            Dim oldFragment = CleanExplicitSqlReplacementFragment(changeThisMatch.Groups("old").Value)
            Dim newFragment = CleanExplicitSqlReplacementFragment(changeThisMatch.Groups("new").Value)
            If Not String.IsNullOrWhiteSpace(oldFragment) AndAlso Not String.IsNullOrWhiteSpace(newFragment) Then
                Return New ExplicitSqlReplacementRequest() With {
                    .OldFragment = oldFragment,
                    .NewFragment = newFragment
                }
            End If
        End If

        ' For example, "change the join from o.CustId = c.Id to o.CustomerId = c.Id, keeping the
        ' filters" gives old "o.CustId = c.Id". The new fragment stops before ", keeping". The old
        ' fragment ends at the first standalone word "to".
        Dim replacementMatch = Regex.Match(
            request,
            "(?is)\b(?:update|change|replace)\b.+?\bfrom\s+(?<old>.+?)\s+\bto\s+(?<new>.+?)(?:,\s*(?:while\s+)?keeping\b|$)")
        If replacementMatch.Success Then
            Dim oldFragment = CleanExplicitSqlReplacementFragment(replacementMatch.Groups("old").Value)
            Dim newFragment = CleanExplicitSqlReplacementFragment(replacementMatch.Groups("new").Value)
            ' Only this phrasing needs a SQL-looking side. This keeps "change the range from
            ' January to March" from becoming a replacement request.
            If Not String.IsNullOrWhiteSpace(oldFragment) AndAlso
               Not String.IsNullOrWhiteSpace(newFragment) AndAlso
               (LooksLikeExplicitSqlEditFragment(oldFragment) OrElse LooksLikeExplicitSqlEditFragment(newFragment)) Then
                Return New ExplicitSqlReplacementRequest() With {
                    .OldFragment = oldFragment,
                    .NewFragment = newFragment
                }
            End If
        End If

        ' Handles corrections such as "the join is wrong: a.X = b.Y it should be a.X = b.Z".
        Dim correctionMatch = Regex.Match(
            request,
            "(?is)\b(?:is(?:n't| not)\s+quite\s+right|is\s+wrong|is\s+incorrect)\b\s*(?<old>.+?)\s*\bit\s+should\s+be\b\s*:?\s*(?<new>.+)$")
        If correctionMatch.Success Then
            Dim oldFragment = CleanExplicitSqlReplacementFragment(correctionMatch.Groups("old").Value)
            Dim newFragment = CleanExplicitSqlReplacementFragment(correctionMatch.Groups("new").Value)
            If Not String.IsNullOrWhiteSpace(oldFragment) AndAlso Not String.IsNullOrWhiteSpace(newFragment) Then
                Return New ExplicitSqlReplacementRequest() With {
                    .OldFragment = oldFragment,
                    .NewFragment = newFragment
                }
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Removes workflow markers and injected instruction text so they are not mistaken for the
    ''' user's fragments. The "Original ... user request:" cut deletes everything from that label to
    ''' the end of the text.
    ''' </summary>
    Private Shared Function ScrubWorkflowBoilerplate(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = Regex.Replace(text, "\[\[REPORTBUILDER_[^\]]+\]\]", " ", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "(?is)\bOriginal\s+(?:spoken\s+)?(?:latest\s+)?user\s+request(?:\s+for\s+exact\s+parameter\s+values)?\s*:.*$", " ")
        ' Line-anchored, so each listed instruction line is removed only up to its own line end.
        text = Regex.Replace(text, "(?im)^\s*(?:This is a saved example or successful-query workflow|If the request is otherwise valid|Do not redirect the user|Workflow request:|Voice-mode workflow handoff|Keep conversational acknowledgements|Use the chat UI).*?$", " ")
        text = Regex.Replace(text, "(?is)\bThis is a saved example or successful-query workflow, not a manually opened report\..*?(?:manual opened-report run button for this example-derived query\.|$)", " ")
        text = Regex.Replace(text, "(?is)\bIf parameters are required before execution, prompt for the missing values instead of running with placeholders\.", " ")
        ' Runs last on purpose: the line-anchored boilerplate patterns above need the original
        ' line breaks. Only spaces and tabs are collapsed, so line breaks remain for the
        ' speaker-prefix cut in CleanExplicitSqlReplacementFragment.
        Return Regex.Replace(text, "[^\S\r\n]+", " ").Trim()
    End Function

    ''' <summary>
    ''' Treats text as SQL-like if it spans lines, contains a SQL keyword, uses a dotted or
    ''' qualified name, has a comparison operator, or contains an underscore identifier such as
    ''' customer_id.
    ''' </summary>
    Private Shared Function LooksLikeExplicitSqlEditFragment(value As String) As Boolean
        Dim text = (value & "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return False
        If text.Contains(vbCr, StringComparison.Ordinal) OrElse text.Contains(vbLf, StringComparison.Ordinal) Then Return True
        If Regex.IsMatch(text, "\b(?:SELECT|FROM|JOIN|INNER|LEFT|RIGHT|FULL|CROSS|WHERE|GROUP\s+BY|ORDER\s+BY|HAVING|COUNT|SUM|AVG|MIN|MAX|CASE|WHEN|THEN|END)\b", RegexOptions.IgnoreCase) Then Return True
        If Regex.IsMatch(text, "\b[A-Za-z_][A-Za-z0-9_$#]*\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)\b") Then Return True
        If Regex.IsMatch(text, "(?:=|<>|!=|<=|>=|<|>)") Then Return True
        Return Regex.IsMatch(text, "\b[A-Za-z][A-Za-z0-9]*_[A-Za-z0-9_]+\b")
    End Function

    ''' <summary>
    ''' Strips a surrounding ``` fence and leading "+" diff markers. It stops at the first later
    ''' line that begins a new transcript speaker, and drops one trailing period. A speaker prefix
    ''' on the first line is kept.
    ''' </summary>
    Private Shared Function CleanExplicitSqlReplacementFragment(value As String) As String
        Dim text = (value & "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = Regex.Replace(text, "(?is)^\s*```(?:sql|text)?\s*", "")
        text = Regex.Replace(text, "(?is)\s*```\s*$", "")

        Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf}, StringSplitOptions.None)
        Dim kept As New List(Of String)()
        For Each line In lines
            If kept.Count > 0 AndAlso
               Regex.IsMatch(line.TrimStart(), "^(?:User|Assistant|System):\s", RegexOptions.IgnoreCase) Then
                Exit For
            End If
            ' Only one "+" and one following space are removed per line, so other indentation
            ' survives.
            kept.Add(Regex.Replace(line, "^\s*\+\s?", ""))
        Next

        text = String.Join(vbCrLf, kept).Trim()
        If text.EndsWith(".", StringComparison.Ordinal) Then
            text = text.Substring(0, text.Length - 1).TrimEnd()
        End If
        Return text.Trim()
    End Function

    ''' <summary>
    ''' Called with the proposed SQL. It returns a note for the first alias.column in the requested
    ''' fragment whose alias is known but whose column is not on the aliased table. Unknown aliases
    ''' are skipped.
    ''' </summary>
    Private Shared Function BuildExplicitReplacementSchemaNote(context As ReportBuilderRequestContext, currentSql As String, requestedFragment As String) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) OrElse String.IsNullOrWhiteSpace(currentSql) OrElse String.IsNullOrWhiteSpace(requestedFragment) Then
            Return ""
        End If

        Try
            Dim catalog = New ReportBuilderSchemaContextService().BuildCatalogAsync(context.ConnectionName, Threading.CancellationToken.None, False, Nothing).GetAwaiter().GetResult()
            If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then Return ""

            Dim aliasMap = BuildSqlAliasTableMap(currentSql, catalog)
            If aliasMap.Count = 0 Then Return ""

            For Each match As Match In Regex.Matches(requestedFragment, "(?is)\b(?<alias>[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*(?<column>\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)\b")
                Dim alias_ = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("alias").Value)
                Dim column As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("column").Value)
                If String.IsNullOrWhiteSpace(alias_) OrElse String.IsNullOrWhiteSpace(column) OrElse Not aliasMap.ContainsKey(alias_) Then Continue For

                Dim table = aliasMap(alias_)
                ' Columns are compared by the catalog's normalized name against the normalized
                ' token, case-insensitively.
                If table?.Columns IsNot Nothing AndAlso table.Columns.Any(Function(candidate) String.Equals(candidate.NormalizedName, column, StringComparison.OrdinalIgnoreCase)) Then Continue For

                Dim tableName = If(table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.Key), table.Key, match.Groups("alias").Value)
                Dim columnDisplay = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(match.Groups("column").Value)
                ' Lists at most four distinct table keys that do carry the column, in catalog
                ' order.
                Dim matchingTables = catalog.Tables.
                    Where(Function(candidate) candidate IsNot Nothing AndAlso candidate.Columns IsNot Nothing AndAlso candidate.Columns.Any(Function(item) String.Equals(item.NormalizedName, column, StringComparison.OrdinalIgnoreCase))).
                    Select(Function(candidate) candidate.Key).
                    Where(Function(key) Not String.IsNullOrWhiteSpace(key)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    Take(4).
                    ToList()

                ' Both messages start with "Schema note:", the prefix BuildFailureAnswer extracts.
                If matchingTables.Count > 0 Then
                    Return $"Schema note: `{match.Groups("alias").Value}.{columnDisplay}` is not available because alias `{match.Groups("alias").Value}` currently resolves to `{tableName}`. Column `{columnDisplay}` exists on `{String.Join("`, `", matchingTables)}`."
                End If

                Return $"Schema note: `{match.Groups("alias").Value}.{columnDisplay}` is not available because alias `{match.Groups("alias").Value}` currently resolves to `{tableName}`, and column `{columnDisplay}` is not present on that table in the live schema catalog."
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Maps normalized keys to catalog tables, case-insensitively. Each FROM or JOIN target is
    ''' entered under its tail key and, if present, under its alias. A later clause overwrites an
    ''' earlier entry with the same key.
    ''' </summary>
    Private Shared Function BuildSqlAliasTableMap(sql As String, catalog As ReportBuilderSchemaCatalog) As Dictionary(Of String, ReportBuilderSchemaTableMetadata)
        Dim result As New Dictionary(Of String, ReportBuilderSchemaTableMetadata)(StringComparer.OrdinalIgnoreCase)
        If catalog Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then Return result

        Dim identifierPattern = "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2}"
        ' The alias group skips a following JOIN keyword, so "FROM Orders JOIN ..." does not
        ' record JOIN as an alias.
        Dim tablePattern = New Regex($"(?is)\b(?:FROM|JOIN)\s+(?<table>{identifierPattern})(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?", RegexOptions.Compiled)

        For Each match As Match In tablePattern.Matches(sql)
            Dim table = ResolveCatalogTable(match.Groups("table").Value, catalog)
            If table Is Nothing Then Continue For

            Dim tableKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(table.NormalizedTailKey)
            If Not String.IsNullOrWhiteSpace(tableKey) Then result(tableKey) = table

            Dim alias_ = match.Groups("alias").Value
            If Not String.IsNullOrWhiteSpace(alias_) Then
                Dim aliasKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(alias_)
                If Not String.IsNullOrWhiteSpace(aliasKey) Then result(aliasKey) = table
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Prefers the catalog's own candidate search and takes its first result. Otherwise it falls
    ''' back to the first table whose tail key equals the identifier's last dotted part.
    ''' </summary>
    Private Shared Function ResolveCatalogTable(identifier As String, catalog As ReportBuilderSchemaCatalog) As ReportBuilderSchemaTableMetadata
        If catalog Is Nothing OrElse String.IsNullOrWhiteSpace(identifier) Then Return Nothing

        Dim candidates = catalog.FindTableCandidates(identifier)
        If candidates.Count > 0 Then Return candidates(0)

        Dim parts = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier).
            Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        Dim tail = If(parts.Length = 0, "", parts(parts.Length - 1))
        If String.IsNullOrWhiteSpace(tail) Then Return Nothing

        Return catalog.Tables.FirstOrDefault(Function(table) table IsNot Nothing AndAlso String.Equals(table.NormalizedTailKey, tail, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Every fragment and proposal comparison in this class goes through this function, so all
    ''' sides share one form. Fences are removed and whitespace is collapsed before the store's
    ''' signature normalization.
    ''' </summary>
    Private Shared Function NormalizeSqlEditFragment(value As String) As String
        Dim text = (value & "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""
        text = Regex.Replace(text, "```(?:sql)?|```", "", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "\s+", " ")
        Return ConnectionKnowledgeStore.NormalizeExampleSqlSignature(text)
    End Function

    ''' <summary>
    ''' Holds the cleaned but not normalized fragments. Messages echo them trimmed, while
    ''' comparisons normalize them first.
    ''' </summary>
    Private NotInheritable Class ExplicitSqlReplacementRequest
        Public Property OldFragment As String = ""
        Public Property NewFragment As String = ""
    End Class

    ''' <summary>
    ''' Keeps display names alongside the normalized keys used for matching. The table side holds
    ''' only the last dotted part.
    ''' </summary>
    Private NotInheritable Class RequestedSqlColumnReference
        Friend Property TableName As String = ""
        Friend Property ColumnName As String = ""
        Friend Property NormalizedTableName As String = ""
        Friend Property NormalizedColumnName As String = ""
    End Class

    ''' <summary>
    ''' One column requested from a table already in the current SQL, identified by catalog table
    ''' key and column display name.
    ''' </summary>
    Private NotInheritable Class RequestedCurrentSqlColumn
        Friend Property TableKey As String = ""
        Friend Property ColumnName As String = ""
    End Class

End Class
