' Checks report SQL against a live schema catalog before it runs and records findings on a
' ReportBuilderTypeValidationResult. Validate loads the catalog and runs a provider dialect check.
' It then masks comments and literals and sends the masked or literal-keeping copy through
' source-binding passes, which build alias maps from FROM/JOIN sources and WITH headers. Type
' passes follow over the WHERE, JOIN ON, SELECT and ORDER BY text, cut out by quote- and
' parenthesis-aware scanners. Every pass adds to the one result with duplicate findings dropped,
' and the final outcome is Failed, Skipped or Passed from what accumulated.
Option Compare Text

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Friend NotInheritable Class ReportBuilderTypeValidationService
    ''' <summary>
    ''' Matches a name of one to three dot-separated parts. Each part is [bracketed],
    ''' "double-quoted", `backticked` or a bare word that starts with a letter or underscore and may
    ''' continue with letters, digits, _, $ and #. Spaces are allowed around each dot. Example: dbo
    ''' . [Order Lines].Qty is one match of three parts.
    ''' </summary>
    Private Shared ReadOnly IdentifierPattern As String =
        "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2}"
    ''' <summary>
    ''' An @ sign followed by letters, digits or underscores; whether such a token is a date token
    ''' is decided later by IsVdmAdvancedQueryDateToken, not here.
    ''' </summary>
    Private Shared ReadOnly VdmDateTokenPattern As String =
        "@[A-Za-z0-9_]+"
    ''' <summary>
    ''' The right-hand side a predicate pattern will accept: a name, an @ token, a single-quoted
    ''' string in which '' stands for an embedded quote, a signed integer or decimal such as -12.5,
    ''' or TRUE, FALSE or NULL. The name alternative comes first, so a bare TRUE or NULL is already
    ''' taken by it; ResolveSimpleLiteralType decides their type afterwards.
    ''' </summary>
    Private Shared ReadOnly PredicateValuePattern As String =
        "(?:" & IdentifierPattern &
        "|" & VdmDateTokenPattern &
        "|'(?:''|[^'])*'|[-+]?\d+(?:\.\d+)?|\bTRUE\b|\bFALSE\b|\bNULL\b)"
    ''' <summary>
    ''' Words that the FROM/JOIN regexes can capture as an alias because they follow a table name,
    ''' as in FROM orders WHERE or FROM orders LEFT JOIN. A captured alias found in this set is
    ''' dropped, so the table is registered without one. IsSqlKeyword reuses the set.
    ''' </summary>
    Private Shared ReadOnly ReservedAliasTokens As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "WHERE", "GROUP",
            "ORDER", "ON", "WITH", "UNION", "HAVING"
        }
    ''' <summary>
    ''' Captures column [NOT] LIKE value; the left side must be a name, so a fragment such as 'a'
    ''' LIKE x does not match at all.
    ''' </summary>
    Private Shared ReadOnly LikePattern As Regex =
        New Regex("(?is)(?<left>" & IdentifierPattern & ")\s+(?<op>NOT\s+LIKE|LIKE)\s+(?<right>" &
                  PredicateValuePattern & ")",
                  RegexOptions.Compiled)
    ''' <summary>
    ''' Captures column BETWEEN first AND second. Both bounds must fit PredicateValuePattern, so a
    ''' bound written as an expression such as x + 1 gives no match and that predicate goes
    ''' unchecked.
    ''' </summary>
    Private Shared ReadOnly BetweenPattern As Regex =
        New Regex("(?is)(?<left>" & IdentifierPattern & ")\s+(?<op>BETWEEN)\s+(?<first>" & PredicateValuePattern &
                  ")\s+AND\s+(?<second>" & PredicateValuePattern & ")",
                  RegexOptions.Compiled)
    ''' <summary>
    ''' Captures column [NOT] IN (items), with items running to the first closing parenthesis;
    ''' ValidateIn then splits them on top-level commas.
    ''' </summary>
    Private Shared ReadOnly InPattern As Regex =
        New Regex("(?is)(?<left>" & IdentifierPattern & ")\s+(?<op>NOT\s+IN|IN)\s*\((?<items>[^)]*)\)",
                  RegexOptions.Compiled)
    ''' <summary>
    ''' Captures name, operator and value for the six comparison operators. Two-character operators
    ''' are listed before their one-character prefixes, so a &gt;= 5 yields op &gt;= and right 5
    ''' rather than op &gt; and a stray =.
    ''' </summary>
    Private Shared ReadOnly ComparisonPattern As Regex =
        New Regex("(?is)(?<left>" & IdentifierPattern & ")\s*(?<op>=|<>|!=|>=|<=|>|<)\s*(?<right>" &
                  PredicateValuePattern & ")",
                  RegexOptions.Compiled)
    ''' <summary>
    ''' Matches a whole expression that is a single name followed by parentheses, capturing the name
    ''' and everything between the first ( and the last ). Example: UPPER(c.Name) gives name UPPER
    ''' and args c.Name.
    ''' </summary>
    Private Shared ReadOnly FunctionPattern As Regex =
        New Regex("(?is)^\s*(?<name>[A-Za-z_][A-Za-z0-9_]*)\s*\((?<args>.*)\)\s*$",
                  RegexOptions.Compiled)
    ''' <summary>
    ''' Finds every name, qualified or not, anywhere in an expression; ExtractReferencedColumns
    ''' filters and resolves the matches.
    ''' </summary>
    Private Shared ReadOnly SimpleColumnReferencePattern As Regex =
        New Regex("(?is)\b" & IdentifierPattern & "\b",
                  RegexOptions.Compiled)
    Private Shared ReadOnly AutomaticRepairRuleCodes As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "invalid_identifier_quoting"
        }

    ''' <summary>
    ''' Returns whatever ReportBuilderSqlAuthority.CanAutomaticallyRepair decides for the given
    ''' validation result.
    ''' </summary>
    Friend Shared Function ShouldTriggerAutomaticRepair(ByVal sql As String,
                                                        ByVal result As ReportBuilderTypeValidationResult) As Boolean
        Return ReportBuilderSqlAuthority.CanAutomaticallyRepair(result)
    End Function

    ''' <summary>
    ''' Reports whether the SQL defines or reads a query-local source: a common table expression, a
    ''' derived table after FROM or JOIN, or any parenthesised SELECT such as a scalar subquery.
    ''' ShouldDowngradeToLimitedStaticValidation uses it to decide whether source-qualifier findings
    ''' stand as final.
    ''' </summary>
    Friend Shared Function HasLocalQuerySources(ByVal sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        ' Masking first stops a '(SELECT' written inside a string literal or comment from
        ' counting; the masked text keeps its length, so nothing else shifts.
        Dim maskedSql As String = MaskSqlCommentsAndLiterals(sql)
        If ExtractCommonTableExpressionNames(maskedSql).Count > 0 Then
            Return True
        End If

        ' Example: SELECT * FROM (SELECT id FROM t) x matches the first pattern, while SELECT
        ' (SELECT MAX(id) FROM t) matches only the second.
        Return Regex.IsMatch(maskedSql, "(?is)\b(?:FROM|JOIN)\s*\(") OrElse
               Regex.IsMatch(maskedSql, "(?is)\(\s*SELECT\b")
    End Function

    ''' <summary>
    ''' Runs the whole check for one connection and statement and returns a result object on every
    ''' path. The steps are ordered: provider fields are copied before the dialect check reads them,
    ''' and a dialect failure returns at once. Binding checks run before type checks. When no alias
    ''' resolves, the type checks are skipped because every column lookup goes through the alias
    ''' map.
    ''' </summary>
    Friend Function Validate(ByVal connectionName As String, ByVal sql As String) As ReportBuilderTypeValidationResult
        Dim result As New ReportBuilderTypeValidationResult()
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(sql) Then
            result.Outcome = ReportBuilderTypeValidationOutcome.Skipped
            result.Summary = "Connection name or SQL was empty."
            Return result
        End If

        Dim schemaService As New ReportBuilderSchemaContextService()
        ' The catalog is built asynchronously but awaited here by blocking the calling thread,
        ' with no cancellation. A missing or empty table list leaves nothing to check types
        ' against, so the run is marked Skipped instead of Failed.
        Dim catalog = schemaService.BuildCatalogAsync(connectionName, CancellationToken.None, False, Nothing).GetAwaiter().GetResult()
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            result.Outcome = ReportBuilderTypeValidationOutcome.Skipped
            result.Summary = "No schema catalog was available for type-aware validation."
            Return result
        End If

        ' ValidateProviderDialectSyntax detects the provider from these result fields, so they
        ' have to be set before it is called.
        result.ProviderName = catalog.ProviderName
        result.ProviderKind = catalog.ProviderKind
        result.SchemaFingerprint = catalog.SchemaFingerprint

        ValidateProviderDialectSyntax(sql, result)
        ' A dialect finding ends the run before any binding or type check, and the result is
        ' closed as Failed with only the dialect issue.
        If result.Issues.Count > 0 Then
            CompleteFailedResultFromIssues(result)
            Return result
        End If

        ' Source and column binding use the masked copy, so keywords, dots and parentheses inside
        ' comments and string literals are not read as SQL.
        Dim maskedSql As String = MaskSqlCommentsAndLiterals(sql)
        ' The predicate, SELECT list and ORDER BY checks need the literals, so they read a copy
        ' with only the comments blanked.
        Dim literalSql As String = MaskSqlCommentsAndLiterals(sql, keepLiterals:=True)
        ' Flags qualified names whose qualifier is not declared by any FROM/JOIN source of its
        ' query scope; it reads the masked text, so qualified-looking words in literals or
        ' comments are ignored.
        ValidateBoundQualifiedReferenceSources(maskedSql, catalog, result)

        ' Besides returning the alias map for the whole statement, this pass records
        ' invalid_object for each FROM/JOIN table the catalog does not know.
        Dim aliasMap = BuildAliasMap(maskedSql, catalog, result)
        ' Checks qualified columns per CTE body, each with its own alias map, so an alias reused
        ' in two CTEs for different tables is checked against the right one; with no WITH the
        ' single scope is the whole statement.
        ValidateScopedQualifiedColumnReferences(maskedSql, catalog, result)
        ' An empty map means no source resolved. Findings from the binding passes above still
        ' decide the outcome; with none, the statement is Skipped as ambiguous rather than Passed,
        ' since no column could be typed.
        If aliasMap.Count = 0 Then
            result.IssueCount = result.Issues.Count
            result.SkippedFragmentCount = result.SkippedFragments.Count
            If result.Issues.Count > 0 Then
                If ShouldDowngradeToLimitedStaticValidation(sql, result) Then
                    CompleteSkippedResultFromLimitedScope(result)
                Else
                    result.Outcome = ReportBuilderTypeValidationOutcome.Failed
                    result.Summary = BuildFailureSummary(result)
                End If
            Else
                result.Outcome = ReportBuilderTypeValidationOutcome.Skipped
                result.Summary = "The SQL shape was too ambiguous for deterministic alias resolution."
            End If
            Return result
        End If

        ' This whole-statement pass repeats checks the scoped pass may already have made;
        ' AddSchemaIssue drops a second finding with the same rule, table, column and fragment, so
        ' overlaps are counted once.
        ValidateQualifiedColumnReferences(maskedSql, aliasMap, catalog, result)
        ' The WHERE text runs from the first top-level WHERE to the nearest listed keyword. CTE
        ' bodies sit inside parentheses, so for WITH statements only the outer query's WHERE is
        ' found and type-checked here.
        ValidatePredicateClause(ExtractClause(literalSql, "WHERE", {
            "GROUP BY",
            "ORDER BY",
            "HAVING",
            "UNION",
            "INTERSECT",
            "EXCEPT"
        }), aliasMap, catalog, result)

        ' Each JOIN's ON condition goes through the same predicate rules as WHERE, so a join such
        ' as o.customer_id = c.name is compared column to column through AreComparable.
        For Each joinClause In ExtractJoinClauses(literalSql)
            ValidatePredicateClause(joinClause, aliasMap, catalog, result)
        Next

        ' SELECT items and ORDER BY items share the expression check; ORDER BY is given no end
        ' keywords, so its text runs to the end of the statement.
        ValidateSelectList(ExtractSelectClause(literalSql), aliasMap, catalog, result)
        ValidateOrderBy(ExtractClause(literalSql, "ORDER BY", New String() {}), aliasMap, catalog, result)

        result.IssueCount = result.Issues.Count
        result.SkippedFragmentCount = result.SkippedFragments.Count
        ' A non-empty issue list gets one more test: when every issue is an unbound source
        ' qualifier and the SQL has local query sources, the run becomes Skipped instead of
        ' Failed.
        If result.Issues.Count > 0 Then
            If ShouldDowngradeToLimitedStaticValidation(sql, result) Then
                CompleteSkippedResultFromLimitedScope(result)
            Else
                result.Outcome = ReportBuilderTypeValidationOutcome.Failed
                result.Summary = BuildFailureSummary(result)
            End If
        ElseIf result.SkippedFragments.Count > 0 Then
            result.Outcome = ReportBuilderTypeValidationOutcome.Passed
            result.Summary = "Type-aware validation passed. Some complex expressions were deferred to live database validation."
        Else
            result.Outcome = ReportBuilderTypeValidationOutcome.Passed
            result.Summary = "Type-aware validation passed."
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rejects square-bracket identifiers for InterSystems providers; for other providers it
    ''' returns without a finding. Only the first bracketed fragment is reported, as one
    ''' invalid_identifier_quoting issue covering every bracketed name. Example: SELECT [Name] FROM
    ''' t gives the fragment [Name].
    ''' </summary>
    Private Shared Sub ValidateProviderDialectSyntax(ByVal sql As String,
                                                     ByVal result As ReportBuilderTypeValidationResult)
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        If Not IsInterSystemsProvider(result) Then
            Return
        End If

        If Not Regex.IsMatch(sql, "\[[^\]]+\]") Then
            Return
        End If

        AddSchemaIssue(result,
                       tableKey:="",
                       columnName:="",
                       fragment:=Regex.Match(sql, "\[[^\]]+\]").Value,
                       hint:="InterSystems Cache/IRIS SQL does not accept SQL Server square-bracket identifier quoting. Use unquoted identifiers or provider-valid quoting.",
                       ruleCode:="invalid_identifier_quoting")
    End Sub

    ''' <summary>
    ''' Joins kind and name with a space and looks for intersystems, cache (with or without the
    ''' accent) or iris as whole words, ignoring case. Example: kind intersystems or name
    ''' InterSystems IRIS both match; a Nothing result leaves only the space and gives False.
    ''' </summary>
    Private Shared Function IsInterSystemsProvider(ByVal result As ReportBuilderTypeValidationResult) As Boolean
        Return Regex.IsMatch(
            $"{result?.ProviderKind} {result?.ProviderName}",
            "\b(?:intersystems|cache|cach[eé]|iris)\b",
            RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Closes the result as Failed from the issues already recorded; the early dialect exit uses it
    ''' because the counts have not been set at that point.
    ''' </summary>
    Private Shared Sub CompleteFailedResultFromIssues(ByVal result As ReportBuilderTypeValidationResult)
        If result Is Nothing Then
            Return
        End If

        result.IssueCount = result.Issues.Count
        result.SkippedFragmentCount = result.SkippedFragments.Count
        result.Outcome = ReportBuilderTypeValidationOutcome.Failed
        result.Summary = BuildFailureSummary(result)
    End Sub

    ''' <summary>
    ''' True only when there is at least one issue, the SQL has CTEs, derived tables or subqueries,
    ''' and every issue carries rule code unbound_source_qualifier. A single issue with any other
    ''' rule keeps the result Failed.
    ''' </summary>
    Private Shared Function ShouldDowngradeToLimitedStaticValidation(ByVal sql As String,
                                                                     ByVal result As ReportBuilderTypeValidationResult) As Boolean
        If result Is Nothing OrElse result.Issues Is Nothing OrElse result.Issues.Count = 0 Then
            Return False
        End If

        ' Plain single-block SQL keeps its source-qualifier findings as failures.
        If Not HasLocalQuerySources(sql) Then
            Return False
        End If

        Return result.Issues.All(
            Function(issue)
                Return issue IsNot Nothing AndAlso
                       String.Equals(If(issue.RuleCode, String.Empty).Trim(), "unbound_source_qualifier", StringComparison.OrdinalIgnoreCase)
            End Function)
    End Function

    ''' <summary>
    ''' Marks the run Skipped while keeping the issues in the list and in the count; a
    ''' skipped-fragment note is added so the skipped count reflects the limited scope.
    ''' </summary>
    Private Shared Sub CompleteSkippedResultFromLimitedScope(ByVal result As ReportBuilderTypeValidationResult)
        If result Is Nothing Then
            Return
        End If

        result.IssueCount = result.Issues.Count
        result.SkippedFragments.Add("qualified source binding validation is limited for SQL with CTEs, scalar subqueries, or derived query scopes")
        result.SkippedFragmentCount = result.SkippedFragments.Count
        result.Outcome = ReportBuilderTypeValidationOutcome.Skipped
        result.Summary = "Local schema validation was limited for this complex SQL shape. Source-qualifier findings were not treated as authoritative; use provider/database validation or SQL review for final validation."
    End Sub

    ''' <summary>
    ''' Blanks out line comments, block comments and single-quoted literals, quotes included, and
    ''' leaves all other text alone. The result has the same length as the input, so a match index
    ''' in the masked text points at the same place in the original. Line breaks inside block
    ''' comments and literals are kept, so line-anchored patterns still see the same line starts.
    ''' Double-quoted, bracketed and backtick identifiers are not masked. Example: "a = 'x--y' --
    ''' note" keeps "a =" and turns the rest into spaces. An unterminated comment or literal is
    ''' blanked to the end of the text. With keepLiterals only the comments are blanked.
    ''' </summary>
    Private Shared Function MaskSqlCommentsAndLiterals(ByVal sql As String, Optional ByVal keepLiterals As Boolean = False) As String
        Dim text As String = If(sql, String.Empty)
        If text.Length = 0 Then
            Return ""
        End If

        Dim chars As Char() = text.ToCharArray()
        Dim index As Integer = 0
        While index < chars.Length
            ' A line comment is blanked up to, but not including, the CR or LF that ends it, so
            ' line starts and ^-anchored matches are unchanged.
            If index + 1 < chars.Length AndAlso chars(index) = "-"c AndAlso chars(index + 1) = "-"c Then
                chars(index) = " "c
                chars(index + 1) = " "c
                index += 2
                While index < chars.Length AndAlso chars(index) <> ControlChars.Cr AndAlso chars(index) <> ControlChars.Lf
                    chars(index) = " "c
                    index += 1
                End While
                Continue While
            End If

            If index + 1 < chars.Length AndAlso chars(index) = "/"c AndAlso chars(index + 1) = "*"c Then
                chars(index) = " "c
                chars(index + 1) = " "c
                index += 2
                While index < chars.Length
                    If index + 1 < chars.Length AndAlso chars(index) = "*"c AndAlso chars(index + 1) = "/"c Then
                        chars(index) = " "c
                        chars(index + 1) = " "c
                        index += 2
                        Exit While
                    End If

                    If chars(index) <> ControlChars.Cr AndAlso chars(index) <> ControlChars.Lf Then
                        chars(index) = " "c
                    End If
                    index += 1
                End While
                Continue While
            End If

            ' literalStart remembers the opening quote so the keepLiterals branch can copy the
            ' whole literal back.
            If chars(index) = "'"c Then
                Dim literalStart As Integer = index
                chars(index) = " "c
                index += 1
                While index < chars.Length
                    If chars(index) = "'"c Then
                        chars(index) = " "c
                        ' A doubled quote inside a literal is an escaped quote, not the end:
                        ' 'it''s' is blanked as one literal of seven characters.
                        If index + 1 < chars.Length AndAlso chars(index + 1) = "'"c Then
                            chars(index + 1) = " "c
                            index += 2
                            Continue While
                        End If

                        index += 1
                        Exit While
                    End If

                    If chars(index) <> ControlChars.Cr AndAlso chars(index) <> ControlChars.Lf Then
                        chars(index) = " "c
                    End If
                    index += 1
                End While
                If keepLiterals Then text.CopyTo(literalStart, chars, literalStart, index - literalStart)
                Continue While
            End If

            index += 1
        End While

        Return New String(chars)
    End Function

    ''' <summary>
    ''' Builds a header line plus one bullet per issue from ToFeedbackLine, in the order the issues
    ''' were recorded; the trailing line break is trimmed.
    ''' </summary>
    Private Shared Function BuildFailureSummary(ByVal result As ReportBuilderTypeValidationResult) As String
        Dim builder As New StringBuilder()
        builder.AppendLine("Schema-aware validation found deterministic SQL issues before execution:")
        For Each issue In result.Issues
            builder.AppendLine($"- {issue.ToFeedbackLine()}")
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Maps each name a query may use for a FROM/JOIN table to its catalog entry. Each matched
    ''' source registers its tail key, its full key and, if present, its alias; keys claimed by two
    ''' different tables are dropped as ambiguous. Tables the catalog lacks become invalid_object
    ''' issues when result is given. Example: FROM dbo.Orders o JOIN dbo.Customers c yields keys for
    ''' both tables plus o and c.
    ''' </summary>
    Private Shared Function BuildAliasMap(ByVal sql As String,
                                          ByVal catalog As ReportBuilderSchemaCatalog,
                                          ByVal result As ReportBuilderTypeValidationResult) As Dictionary(Of String, ReportBuilderSchemaTableMetadata)
        Dim aliasMap As New Dictionary(Of String, ReportBuilderSchemaTableMetadata)(StringComparer.OrdinalIgnoreCase)
        Dim ambiguousAliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim commonTableExpressionNames As HashSet(Of String) = ExtractCommonTableExpressionNames(sql)
        ' The alias group is optional and may follow AS; the lookahead keeps JOIN itself from
        ' being captured, and other keywords are removed later through ReservedAliasTokens. A
        ' derived table, FROM (, does not match because a name must follow the keyword.
        Dim tableRegex As New Regex("(?is)\b(?:FROM|JOIN)\s+(?<table>" & IdentifierPattern &
                                    ")(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?",
                                    RegexOptions.Compiled)

        For Each match As Match In tableRegex.Matches(If(sql, String.Empty))
            ' FROM also appears inside EXTRACT(YEAR FROM d) or TRIM(x FROM y); such a match would
            ' read a column as a table, so it is passed over.
            If IsFunctionArgumentTableSourceFalsePositive(sql, match.Index) Then
                Continue For
            End If

            Dim tableIdentifier As String = match.Groups("table").Value
            ' A CTE name has no catalog table, so without this skip every CTE reference would be
            ' reported as invalid_object.
            If IsCommonTableExpressionReference(tableIdentifier, commonTableExpressionNames) Then
                Continue For
            End If
            Dim tableMatch As ReportBuilderSchemaTableMetadata = ResolveTable(tableIdentifier, catalog)
            ' An unknown table cannot supply columns, so nothing is registered for it; the issue
            ' keeps the table text and the whole FROM/JOIN match as the fragment.
            If tableMatch Is Nothing Then
                AddSchemaIssue(result,
                               tableIdentifier,
                               "",
                               match.Value,
                               "The referenced table or view is not present in the live schema catalog. Use an available table name from Discovery SQL.",
                               "invalid_object")
                Continue For
            End If

            Dim aliasValue As String = match.Groups("alias").Value.Trim()
            If ReservedAliasTokens.Contains(aliasValue) Then
                aliasValue = ""
            End If

            ' Registering under the tail key and the full key lets a short and a schema-qualified
            ' qualifier reach the same table; Distinct below avoids adding a key twice when an
            ' alias equals one of them.
            Dim candidates As New List(Of String) From {
                tableMatch.NormalizedTailKey,
                tableMatch.NormalizedKey
            }
            If Not String.IsNullOrWhiteSpace(aliasValue) Then
                candidates.Add(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(aliasValue))
            End If

            For Each candidateAlias As String In candidates.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase)
                AddAliasMapCandidate(aliasMap, ambiguousAliases, candidateAlias, tableMatch)
            Next
        Next

        Return aliasMap
    End Function

    ''' <summary>
    ''' Adds one key for a table unless the key is already ambiguous. A repeat for the same table,
    ''' compared by Key ignoring case, changes nothing, so a self join keeps its shared table key. A
    ''' repeat for a different table removes the key and marks it ambiguous, so a third source
    ''' cannot bring it back. Example: sales.items and archive.items both claim tail key items;
    ''' afterwards items is absent from the map and lookups fall back to the catalog.
    ''' </summary>
    Private Shared Sub AddAliasMapCandidate(ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                            ByVal ambiguousAliases As ISet(Of String),
                                            ByVal aliasCandidate As String,
                                            ByVal tableMatch As ReportBuilderSchemaTableMetadata)
        If aliasMap Is Nothing OrElse ambiguousAliases Is Nothing OrElse tableMatch Is Nothing Then
            Return
        End If

        Dim normalizedAlias As String = If(aliasCandidate, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedAlias) OrElse ambiguousAliases.Contains(normalizedAlias) Then
            Return
        End If

        Dim existingTable As ReportBuilderSchemaTableMetadata = Nothing
        If aliasMap.TryGetValue(normalizedAlias, existingTable) Then
            If existingTable Is Nothing OrElse
               Not String.Equals(If(existingTable.Key, String.Empty),
                                 If(tableMatch.Key, String.Empty),
                                 StringComparison.OrdinalIgnoreCase) Then
                aliasMap.Remove(normalizedAlias)
                ambiguousAliases.Add(normalizedAlias)
            End If

            Return
        End If

        aliasMap(normalizedAlias) = tableMatch
    End Sub

    ''' <summary>
    ''' Collects CTE names from a statement that starts with WITH by parsing name, optional column
    ''' list, AS and a balanced body, repeated after each comma. Parsing stops at the first part
    ''' that does not fit; a line-based pass then adds any names it can still find. Example: WITH a
    ''' AS (SELECT 1), b (x) AS (SELECT 2) SELECT ... gives a and b; text without a leading WITH
    ''' gives an empty set.
    ''' </summary>
    Private Shared Function ExtractCommonTableExpressionNames(ByVal sql As String) As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(sql) Then
            Return names
        End If

        Dim withMatch As Match = Regex.Match(sql, "^\s*WITH\b", RegexOptions.IgnoreCase)
        If Not withMatch.Success Then
            Return names
        End If

        Dim index As Integer = withMatch.Index + withMatch.Length
        SkipWhitespace(sql, index)

        ' RECURSIVE is skipped only as a standalone word, so a CTE named recursive_x is still read
        ' as a name.
        If IsKeywordAt(sql, index, "RECURSIVE") Then
            index += "RECURSIVE".Length
        End If

        While index < sql.Length
            SkipWhitespace(sql, index)
            Dim nameMatch As Match = Regex.Match(sql.Substring(index), "^(?<name>" & IdentifierPattern & ")", RegexOptions.IgnoreCase)
            If Not nameMatch.Success Then
                Exit While
            End If

            AddCommonTableExpressionName(names, nameMatch.Groups("name").Value)
            index += nameMatch.Length
            SkipWhitespace(sql, index)

            ' An optional column list such as (x, y) is stepped over whole; an unbalanced one ends
            ' the parse.
            If index < sql.Length AndAlso sql(index) = "("c Then
                Dim columnListEnd As Integer = FindMatchingCloseParenthesis(sql, index)
                If columnListEnd < 0 Then
                    Exit While
                End If
                index = columnListEnd + 1
                SkipWhitespace(sql, index)
            End If

            ' Anything other than AS here means the text is not a CTE header, so the sequential
            ' parse ends and only the line-start pass can add more names.
            If Not IsKeywordAt(sql, index, "AS") Then
                Exit While
            End If

            index += "AS".Length
            SkipWhitespace(sql, index)

            If index >= sql.Length OrElse sql(index) <> "("c Then
                Exit While
            End If

            Dim bodyEnd As Integer = FindMatchingCloseParenthesis(sql, index)
            If bodyEnd < 0 Then
                Exit While
            End If

            index = bodyEnd + 1
            SkipWhitespace(sql, index)
            If index >= sql.Length OrElse sql(index) <> ","c Then
                Exit While
            End If

            index += 1
        End While

        ' The line pass runs even after a complete parse; repeated names are harmless because
        ' names is a set.
        AddCommonTableExpressionNamesFromLineStarts(sql, names)
        Return names
    End Function

    ''' <summary>
    ''' Lets other classes ask whether an identifier, whole or by its last part, names a CTE of sql;
    ''' the names are parsed again on every call.
    ''' </summary>
    Friend Shared Function HasCommonTableExpressionReferenceForValidation(ByVal sql As String,
                                                                          ByVal identifier As String) As Boolean
        Return IsCommonTableExpressionReference(identifier, ExtractCommonTableExpressionNames(sql))
    End Function

    ''' <summary>
    ''' Picks up CTE headers of the form name [(columns)] AS ( that begin a line, also after lines
    ''' holding only -- comments. It runs only when the statement starts with WITH, and it finds
    ''' headers the sequential parse did not reach after stopping early. Example: a line reading
    ''' recent AS ( is found wherever it sits in the statement.
    ''' </summary>
    Private Shared Sub AddCommonTableExpressionNamesFromLineStarts(ByVal sql As String,
                                                                   ByVal names As HashSet(Of String))
        If names Is Nothing OrElse
           String.IsNullOrWhiteSpace(sql) OrElse
           Not Regex.IsMatch(sql, "^\s*WITH\b", RegexOptions.IgnoreCase) Then
            Return
        End If

        Dim commonTableExpressionNamePattern As New Regex(
            "(?im)^\s*(?:--[^\r\n]*(?:\r?\n|\r)\s*)*(?<name>" & IdentifierPattern & ")\s*(?:\([^)]*\)\s*)?AS\s*\(",
            RegexOptions.Compiled)

        For Each match As Match In commonTableExpressionNamePattern.Matches(sql)
            Dim candidate As String = If(match.Groups("name")?.Value, String.Empty)
            ' Keyword matches are dropped, so a line that begins with one of those words is not
            ' taken as a CTE name.
            If IsSqlKeyword(candidate) Then
                Continue For
            End If

            AddCommonTableExpressionName(names, candidate)
        Next
    End Sub

    ''' <summary>
    ''' Stores a CTE name in two normalized forms, the whole name and its last dot-separated part,
    ''' so a later reference can match either form in IsCommonTableExpressionReference.
    ''' </summary>
    Private Shared Sub AddCommonTableExpressionName(ByVal names As HashSet(Of String),
                                                    ByVal identifier As String)
        If names Is Nothing OrElse String.IsNullOrWhiteSpace(identifier) Then
            Return
        End If

        Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
        Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(strippedIdentifier)
        If Not String.IsNullOrWhiteSpace(normalized) Then
            names.Add(normalized)
        End If

        Dim parts() As String = If(strippedIdentifier, String.Empty).Split("."c)
        Dim tail() As String = parts.
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        If tail.Length > 0 Then
            names.Add(tail(tail.Length - 1))
        End If
    End Sub

    ''' <summary>
    ''' Matches an identifier against the stored forms: first the whole normalized name, then its
    ''' last part. Example: with recent stored, both recent and x.recent count as CTE references. An
    ''' empty set or a blank identifier gives False.
    ''' </summary>
    Private Shared Function IsCommonTableExpressionReference(ByVal identifier As String,
                                                              ByVal names As ISet(Of String)) As Boolean
        If names Is Nothing OrElse names.Count = 0 OrElse String.IsNullOrWhiteSpace(identifier) Then
            Return False
        End If

        Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
        Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(strippedIdentifier)
        If names.Contains(normalized) Then
            Return True
        End If

        Dim tail() As String = If(strippedIdentifier, String.Empty).Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()

        Return tail.Length > 0 AndAlso names.Contains(tail(tail.Length - 1))
    End Function

    ''' <summary>
    ''' For each query scope, collects the names its FROM/JOIN sources make available and reports,
    ''' with rule unbound_source_qualifier, any qualified column whose qualifier is not among them.
    ''' A scope with a derived table leaves a skipped-fragment note instead, and a scope without
    ''' sources is passed over. Example: SELECT x.id FROM orders o reports qualifier x with column
    ''' id.
    ''' </summary>
    Private Shared Sub ValidateBoundQualifiedReferenceSources(ByVal sql As String,
                                                              ByVal catalog As ReportBuilderSchemaCatalog,
                                                              ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(sql) OrElse catalog Is Nothing OrElse result Is Nothing Then
            Return
        End If

        For Each scope In ExtractTopLevelQueryScopesForSourceBinding(sql)
            ' A derived table's alias is not captured by the source regex, since a ( follows FROM;
            ' checking such a scope would report that alias as unbound.
            If HasDerivedTableSource(scope) Then
                result.SkippedFragments.Add("qualified source binding validation skipped for a derived-table query scope")
                Continue For
            End If

            Dim sourceScope As BoundSourceScope = BuildBoundSourceScope(scope)
            ' With no declared source there is nothing to compare qualifiers against.
            If sourceScope.Qualifiers.Count = 0 Then
                Continue For
            End If

            Dim qualifiedReferencePattern As New Regex("(?is)\b(?<ref>" & IdentifierPattern & ")\b", RegexOptions.Compiled)
            For Each match As Match In qualifiedReferencePattern.Matches(scope)
                ' The table names in FROM/JOIN are dotted names themselves, such as dbo.orders;
                ' their spans are skipped so they are not read as column references.
                If IsWithinSourceDeclaration(sourceScope, match.Index) Then
                    Continue For
                End If

                Dim identifier As String = match.Groups("ref").Value
                ' A bracketed or quoted part can hold commas or parentheses, as in [a,b];
                ' IsPlainIdentifierReference drops such matches.
                If Not IsPlainIdentifierReference(identifier) Then
                    Continue For
                End If

                ' A name followed by "(" is a function call, such as a schema-qualified function.
                If Regex.IsMatch(scope.Substring(match.Index + match.Length), "^\s*\(") Then
                    Continue For
                End If

                Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
                ' Unqualified names have no qualifier to check and are left to the type passes.
                If String.IsNullOrWhiteSpace(strippedIdentifier) OrElse Not strippedIdentifier.Contains("."c) Then
                    Continue For
                End If

                Dim tail() As String = strippedIdentifier.Split("."c).
                    Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
                    Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
                    ToArray()
                If tail.Length < 2 Then
                    Continue For
                End If

                ' Everything before the last part is the qualifier. Example: s.o.total gives
                ' column total and qualifier s.o, which has to appear in Qualifiers as that
                ' composite name.
                Dim columnName As String = tail(tail.Length - 1)
                Dim sourceQualifier As String = String.Join(".", tail.Take(tail.Length - 1))
                ' Qualifiers holds both the whole and the last-part form of every source and
                ' alias, so a column may be qualified by either form of a declared table.
                If Not sourceScope.Qualifiers.Contains(sourceQualifier) Then
                    AddSchemaIssue(result,
                                   sourceQualifier,
                                   columnName,
                                   identifier,
                                   $"The qualified column uses source qualifier '{sourceQualifier}', but that source is not declared in the current SELECT scope. Use a FROM/JOIN alias or table name that exists in the same query block.",
                                   "unbound_source_qualifier")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects, for one scope, the qualifiers its sources make available and the text spans the
    ''' source names occupy. Sources come from FROM/JOIN matches and from the comma-separated list
    ''' that may follow one, as in FROM a x, b y. Each source adds its own name and, when present,
    ''' its alias. Matches inside EXTRACT, TRIM and similar calls are ignored and record no span.
    ''' </summary>
    Private Shared Function BuildBoundSourceScope(ByVal sql As String) As BoundSourceScope
        Dim sourceScope As New BoundSourceScope()
        If String.IsNullOrWhiteSpace(sql) Then
            Return sourceScope
        End If

        Dim commonTableExpressionNames As HashSet(Of String) = ExtractCommonTableExpressionNames(sql)
        Dim tableRegex As New Regex("(?is)\b(?:FROM|JOIN)\s+(?<table>" & IdentifierPattern &
                                    ")(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?",
                                    RegexOptions.Compiled)

        ' Further comma-separated sources that follow a FROM source.
        Dim listSourceRegex As New Regex("(?is)\G\s*,\s*(?<table>" & IdentifierPattern &
                                         ")(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?")
        Dim sourceMatches As New List(Of Match)()
        For Each headMatch As Match In tableRegex.Matches(sql)
            sourceMatches.Add(headMatch)
            ' \G anchors each list match exactly where the previous one ended, so the comma chain
            ' is followed only while it is unbroken. Example: FROM a x, b y, c adds a, b and c; a
            ' WHERE after c ends the chain.
            Dim listMatch As Match = listSourceRegex.Match(sql, headMatch.Index + headMatch.Length)
            While listMatch.Success
                sourceMatches.Add(listMatch)
                listMatch = listSourceRegex.Match(sql, listMatch.Index + listMatch.Length)
            End While
        Next

        For Each match As Match In sourceMatches
            If IsFunctionArgumentTableSourceFalsePositive(sql, match.Index) Then
                Continue For
            End If

            Dim tableIdentifier As String = match.Groups("table").Value
            ' The span covers only the table name, not the alias, so an alias written later in the
            ' scope is still scanned.
            sourceScope.SourceSpans.Add(Tuple.Create(match.Groups("table").Index, match.Groups("table").Length))

            AddBoundSourceQualifier(sourceScope.Qualifiers, tableIdentifier)

            ' Keyword captures such as WHERE are discarded, so FROM orders WHERE ... declares only
            ' orders.
            Dim aliasValue As String = match.Groups("alias").Value.Trim()
            If ReservedAliasTokens.Contains(aliasValue) Then
                aliasValue = ""
            End If

            If Not String.IsNullOrWhiteSpace(aliasValue) Then
                AddBoundSourceQualifier(sourceScope.Qualifiers, aliasValue)
            ElseIf IsCommonTableExpressionReference(tableIdentifier, commonTableExpressionNames) Then
                AddBoundSourceQualifier(sourceScope.Qualifiers, tableIdentifier)
            End If
        Next

        Return sourceScope
    End Function

    ''' <summary>
    ''' Adds a source name in two normalized forms, whole and last part; for example dbo.orders adds
    ''' the whole name and orders.
    ''' </summary>
    Private Shared Sub AddBoundSourceQualifier(ByVal qualifiers As ISet(Of String),
                                               ByVal identifier As String)
        If qualifiers Is Nothing OrElse String.IsNullOrWhiteSpace(identifier) Then
            Return
        End If

        Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
        Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(strippedIdentifier)
        If Not String.IsNullOrWhiteSpace(normalized) Then
            qualifiers.Add(normalized)
        End If

        Dim tail As String() = If(strippedIdentifier, String.Empty).Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        If tail.Length > 0 Then
            qualifiers.Add(tail(tail.Length - 1))
        End If
    End Sub

    ''' <summary>
    ''' True when index falls inside any recorded source-name span; a span covers start up to, but
    ''' not including, start plus length.
    ''' </summary>
    Private Shared Function IsWithinSourceDeclaration(ByVal sourceScope As BoundSourceScope,
                                                      ByVal index As Integer) As Boolean
        Return sourceScope IsNot Nothing AndAlso
               sourceScope.SourceSpans IsNot Nothing AndAlso
               sourceScope.SourceSpans.Any(
                   Function(span) index >= span.Item1 AndAlso index < span.Item1 + span.Item2)
    End Function

    ''' <summary>
    ''' Looks for FROM ( or JOIN ( anywhere in the scope, nested levels included.
    ''' </summary>
    Private Shared Function HasDerivedTableSource(ByVal sql As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(sql) AndAlso
               Regex.IsMatch(sql, "(?is)\b(?:FROM|JOIN)\s*\(")
    End Function

    ''' <summary>
    ''' Returns the CTE bodies from ExtractTopLevelQueryScopes plus the outer SELECT after them,
    ''' unless that text already is one of the scopes. Without WITH the list is the whole statement
    ''' alone.
    ''' </summary>
    Private Shared Function ExtractTopLevelQueryScopesForSourceBinding(ByVal sql As String) As List(Of String)
        Dim scopes As List(Of String) = ExtractTopLevelQueryScopes(sql)
        Dim outerSelect As String = ExtractOuterSelectAfterCommonTableExpressions(sql)
        If Not String.IsNullOrWhiteSpace(outerSelect) AndAlso
           Not scopes.Any(Function(scope) String.Equals(scope.Trim(), outerSelect.Trim(), StringComparison.Ordinal)) Then
            scopes.Add(outerSelect)
        End If

        Return scopes
    End Function

    ''' <summary>
    ''' Walks the same WITH header grammar as ExtractCommonTableExpressionNames and returns the text
    ''' after the last CTE body when it begins with SELECT. A missing AS, a missing body or an
    ''' unbalanced parenthesis returns an empty string. Example: WITH a AS (SELECT 1) SELECT * FROM
    ''' a returns SELECT * FROM a.
    ''' </summary>
    Private Shared Function ExtractOuterSelectAfterCommonTableExpressions(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Dim withMatch As Match = Regex.Match(sql, "^\s*WITH\b", RegexOptions.IgnoreCase)
        If Not withMatch.Success Then
            Return ""
        End If

        Dim index As Integer = withMatch.Index + withMatch.Length
        SkipWhitespace(sql, index)

        If IsKeywordAt(sql, index, "RECURSIVE") Then
            index += "RECURSIVE".Length
        End If

        While index < sql.Length
            SkipWhitespace(sql, index)
            Dim nameMatch As Match = Regex.Match(sql.Substring(index), "^(?<name>" & IdentifierPattern & ")", RegexOptions.IgnoreCase)
            If Not nameMatch.Success Then
                Exit While
            End If

            index += nameMatch.Length
            SkipWhitespace(sql, index)

            If index < sql.Length AndAlso sql(index) = "("c Then
                Dim columnListEnd As Integer = FindMatchingCloseParenthesis(sql, index)
                If columnListEnd < 0 Then
                    Return ""
                End If
                index = columnListEnd + 1
                SkipWhitespace(sql, index)
            End If

            If Not IsKeywordAt(sql, index, "AS") Then
                Return ""
            End If

            index += "AS".Length
            SkipWhitespace(sql, index)

            If index >= sql.Length OrElse sql(index) <> "("c Then
                Return ""
            End If

            Dim bodyEnd As Integer = FindMatchingCloseParenthesis(sql, index)
            If bodyEnd < 0 Then
                Return ""
            End If

            index = bodyEnd + 1
            SkipWhitespace(sql, index)
            If index >= sql.Length OrElse sql(index) <> ","c Then
                Exit While
            End If

            index += 1
        End While

        ' After a complete parse index sits just past the final body; trailing text that does not
        ' begin with SELECT gives an empty string.
        If index < sql.Length Then
            Dim candidate As String = sql.Substring(index).Trim()
            If Regex.IsMatch(candidate, "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                Return candidate
            End If
        End If

        Return ""
    End Function

    Private Shared Sub SkipWhitespace(ByVal text As String, ByRef index As Integer)
        If text Is Nothing Then
            Return
        End If

        While index < text.Length
            If Char.IsWhiteSpace(text(index)) Then
                index += 1
                Continue While
            End If

            If index + 1 < text.Length AndAlso text(index) = "-"c AndAlso text(index + 1) = "-"c Then
                index += 2
                While index < text.Length AndAlso text(index) <> ControlChars.Cr AndAlso text(index) <> ControlChars.Lf
                    index += 1
                End While
                Continue While
            End If

            If index + 1 < text.Length AndAlso text(index) = "/"c AndAlso text(index + 1) = "*"c Then
                index += 2
                While index + 1 < text.Length AndAlso Not (text(index) = "*"c AndAlso text(index + 1) = "/"c)
                    index += 1
                End While
                If index + 1 < text.Length Then
                    index += 2
                End If
                Continue While
            End If

            Exit While
        End While
    End Sub

    ''' <summary>
    ''' Tells whether a FROM or JOIN at keywordIndex sits directly inside a call to EXTRACT, TRIM,
    ''' SUBSTRING, SUBSTR, OVERLAY or POSITION, where FROM separates arguments. Example: in
    ''' EXTRACT(YEAR FROM d.created) the nearest open parenthesis belongs to EXTRACT, so the FROM is
    ''' not a source. Only the innermost enclosing call is examined.
    ''' </summary>
    Private Shared Function IsFunctionArgumentTableSourceFalsePositive(ByVal sql As String,
                                                                       ByVal keywordIndex As Integer) As Boolean
        If String.IsNullOrWhiteSpace(sql) OrElse keywordIndex < 0 Then
            Return False
        End If

        Dim openParenthesisIndex As Integer = FindNearestUnclosedOpenParenthesis(sql, keywordIndex)
        If openParenthesisIndex < 0 Then
            Return False
        End If

        Dim functionName As String = ReadIdentifierBefore(sql, openParenthesisIndex).ToUpperInvariant()
        Return {
            "EXTRACT",
            "TRIM",
            "SUBSTRING",
            "SUBSTR",
            "OVERLAY",
            "POSITION"
        }.Contains(functionName, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Walks backward from just before position, counting closing parentheses, and returns the
    ''' first ( that none of them closes, which is the innermost one still open at position. Quoted
    ''' text is skipped by toggling at each quote; a doubled quote toggles twice and cancels out.
    ''' Example: from the FROM in f(a, g(b) FROM c), g(b) is balanced and f's ( is returned. Gives
    ''' -1 when none is open.
    ''' </summary>
    Private Shared Function FindNearestUnclosedOpenParenthesis(ByVal text As String,
                                                               ByVal position As Integer) As Integer
        If String.IsNullOrEmpty(text) OrElse position <= 0 Then
            Return -1
        End If

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim index As Integer = Math.Min(position - 1, text.Length - 1)
        While index >= 0
            Dim ch As Char = text(index)
            If ch = "'"c Then
                inString = Not inString
                index -= 1
                Continue While
            End If

            If inString Then
                index -= 1
                Continue While
            End If

            If ch = ")"c Then
                depth += 1
            ElseIf ch = "("c Then
                If depth = 0 Then
                    Return index
                End If
                depth -= 1
            End If

            index -= 1
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Reads the identifier that ends just before position, skipping whitespace first. Example: in
    ''' TRIM (x with position at the (, the result is TRIM. A ( with no identifier before it, as in
    ''' a grouping parenthesis, gives an empty string.
    ''' </summary>
    Private Shared Function ReadIdentifierBefore(ByVal text As String,
                                                 ByVal position As Integer) As String
        If String.IsNullOrEmpty(text) OrElse position <= 0 Then
            Return ""
        End If

        Dim index As Integer = position - 1
        While index >= 0 AndAlso Char.IsWhiteSpace(text(index))
            index -= 1
        End While

        Dim last As Integer = index
        While index >= 0 AndAlso IsIdentifierCharacter(text(index))
            index -= 1
        End While

        If last < index + 1 Then
            Return ""
        End If

        Return text.Substring(index + 1, last - index)
    End Function

    ''' <summary>
    ''' Case-insensitive match of keyword at index that also needs a non-identifier character, or
    ''' the text edge, on both sides. Example: AS matches in x AS ( but not at the start of ASOF.
    ''' </summary>
    Private Shared Function IsKeywordAt(ByVal text As String,
                                        ByVal index As Integer,
                                        ByVal keyword As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse
           String.IsNullOrWhiteSpace(keyword) OrElse
           index < 0 OrElse
           index + keyword.Length > text.Length Then
            Return False
        End If

        If Not String.Equals(text.Substring(index, keyword.Length), keyword, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim hasLeftBoundary As Boolean = index = 0 OrElse Not IsIdentifierCharacter(text(index - 1))
        Dim nextIndex As Integer = index + keyword.Length
        Dim hasRightBoundary As Boolean = nextIndex >= text.Length OrElse Not IsIdentifierCharacter(text(nextIndex))
        Return hasLeftBoundary AndAlso hasRightBoundary
    End Function

    ''' <summary>
    ''' True for the reserved alias words and for SELECT and FROM, ignoring case and outer spaces.
    ''' </summary>
    Private Shared Function IsSqlKeyword(ByVal value As String) As Boolean
        Dim trimmed As String = If(value, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return False
        End If

        Return ReservedAliasTokens.Contains(trimmed) OrElse
               String.Equals(trimmed, "SELECT", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(trimmed, "FROM", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsIdentifierCharacter(ByVal ch As Char) As Boolean
        Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "$"c OrElse ch = "#"c
    End Function

    ''' <summary>
    ''' Returns the index of the ) that closes the ( at openIndex, or -1 when openIndex is not a (
    ''' or the text ends first. Parentheses inside single-quoted strings are ignored. Example: for
    ''' (a, ')', (b)) starting at 0 the result is the last index.
    ''' </summary>
    Private Shared Function FindMatchingCloseParenthesis(ByVal text As String,
                                                         ByVal openIndex As Integer) As Integer
        If String.IsNullOrEmpty(text) OrElse openIndex < 0 OrElse openIndex >= text.Length OrElse text(openIndex) <> "("c Then
            Return -1
        End If

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        For index As Integer = openIndex To text.Length - 1
            Dim ch As Char = text(index)

            If ch = "'"c Then
                ' Inside a string a doubled quote is an escaped quote; advancing the For variable
                ' skips its second half so the string does not end there.
                If inString AndAlso index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    index += 1
                Else
                    inString = Not inString
                End If

                Continue For
            End If

            If inString Then
                Continue For
            End If

            If ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
                If depth = 0 Then
                    Return index
                End If
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Checks every qualified name in sql against the table its qualifier resolves to, first
    ''' through aliasMap and then through the catalog. A qualifier that resolves to nothing is left
    ''' to the source-binding pass; a resolved table lacking the column gives invalid_column.
    ''' Example: with o mapped to orders, o.totl is reported when orders has no totl column.
    ''' </summary>
    Private Shared Sub ValidateQualifiedColumnReferences(ByVal sql As String,
                                                         ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                         ByVal catalog As ReportBuilderSchemaCatalog,
                                                         ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(sql) OrElse aliasMap Is Nothing OrElse aliasMap.Count = 0 Then
            Return
        End If

        Dim qualifiedReferencePattern As New Regex("(?is)\b(?<ref>" & IdentifierPattern & ")\b", RegexOptions.Compiled)
        For Each match As Match In qualifiedReferencePattern.Matches(sql)
            Dim identifier As String = match.Groups("ref").Value
            If Not IsPlainIdentifierReference(identifier) Then
                Continue For
            End If

            Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
            If String.IsNullOrWhiteSpace(strippedIdentifier) OrElse Not strippedIdentifier.Contains("."c) Then
                Continue For
            End If

            Dim parts() As String = strippedIdentifier.Split("."c).
                Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
                Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
                ToArray()
            If parts.Length < 2 Then
                Continue For
            End If

            Dim columnName As String = parts(parts.Length - 1)
            Dim aliasName As String = String.Join(".", parts.Take(parts.Length - 1))
            Dim tableMatch As ReportBuilderSchemaTableMetadata = ResolveTableFromAliasOrCatalog(aliasName, aliasMap, catalog)
            If tableMatch Is Nothing Then
                Continue For
            End If

            ' A table whose column list is Nothing has every qualified reference to it reported as
            ' missing.
            If tableMatch.Columns Is Nothing OrElse
               Not tableMatch.Columns.Any(Function(column) String.Equals(column.NormalizedName, columnName, StringComparison.OrdinalIgnoreCase)) Then
                AddSchemaIssue(result,
                               tableMatch.Key,
                               parts(parts.Length - 1),
                               identifier,
                               "The qualified column is not present on the resolved table in the live schema catalog. Use a real column from that table or change the join/source table.",
                               "invalid_column")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the qualified-column check once per CTE body with an alias map built only from that
    ''' body, so aliases are resolved in the scope that declared them. Scopes whose sources resolve
    ''' to nothing are passed over.
    ''' </summary>
    Private Shared Sub ValidateScopedQualifiedColumnReferences(ByVal sql As String,
                                                               ByVal catalog As ReportBuilderSchemaCatalog,
                                                               ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(sql) OrElse catalog Is Nothing OrElse result Is Nothing Then
            Return
        End If

        For Each scope In ExtractTopLevelQueryScopes(sql)
            ' A scope does not start with WITH, so CTE names are not known here. Unknown tables are
            ' recorded by the whole-statement pass in Validate.
            Dim scopedAliasMap As Dictionary(Of String, ReportBuilderSchemaTableMetadata) = BuildAliasMap(scope, catalog, Nothing)
            If scopedAliasMap.Count = 0 Then
                Continue For
            End If

            ValidateQualifiedColumnReferences(scope, scopedAliasMap, catalog, result)
        Next
    End Sub

    ''' <summary>
    ''' Splits a WITH statement into its CTE bodies, each without its enclosing parentheses; the
    ''' outer SELECT after them is not included. Without a leading WITH, or when no body could be
    ''' read, the whole statement is the single scope. Example: WITH a AS (SELECT 1), b AS (SELECT
    ''' 2) SELECT ... gives SELECT 1 and SELECT 2.
    ''' </summary>
    Private Shared Function ExtractTopLevelQueryScopes(ByVal sql As String) As List(Of String)
        Dim scopes As New List(Of String)()
        If String.IsNullOrWhiteSpace(sql) Then
            Return scopes
        End If

        Dim withMatch As Match = Regex.Match(sql, "^\s*WITH\b", RegexOptions.IgnoreCase)
        If Not withMatch.Success Then
            scopes.Add(sql)
            Return scopes
        End If

        Dim index As Integer = withMatch.Index + withMatch.Length
        SkipWhitespace(sql, index)

        If IsKeywordAt(sql, index, "RECURSIVE") Then
            index += "RECURSIVE".Length
        End If

        While index < sql.Length
            SkipWhitespace(sql, index)
            Dim nameMatch As Match = Regex.Match(sql.Substring(index), "^(?<name>" & IdentifierPattern & ")", RegexOptions.IgnoreCase)
            If Not nameMatch.Success Then
                Exit While
            End If

            index += nameMatch.Length
            SkipWhitespace(sql, index)

            If index < sql.Length AndAlso sql(index) = "("c Then
                Dim columnListEnd As Integer = FindMatchingCloseParenthesis(sql, index)
                If columnListEnd < 0 Then
                    Exit While
                End If
                index = columnListEnd + 1
                SkipWhitespace(sql, index)
            End If

            If Not IsKeywordAt(sql, index, "AS") Then
                Exit While
            End If

            index += "AS".Length
            SkipWhitespace(sql, index)

            If index >= sql.Length OrElse sql(index) <> "("c Then
                Exit While
            End If

            Dim bodyStart As Integer = index + 1
            Dim bodyEnd As Integer = FindMatchingCloseParenthesis(sql, index)
            If bodyEnd < 0 Then
                Exit While
            End If

            ' An empty body () adds no scope.
            If bodyEnd > bodyStart Then
                scopes.Add(sql.Substring(bodyStart, bodyEnd - bodyStart))
            End If

            index = bodyEnd + 1
            SkipWhitespace(sql, index)

            If index >= sql.Length OrElse sql(index) <> ","c Then
                Exit While
            End If

            index += 1
        End While

        ' Falling back to the whole statement means callers never get an empty list for non-blank
        ' SQL.
        If scopes.Count = 0 Then
            scopes.Add(sql)
        End If

        Return scopes
    End Function

    ''' <summary>
    ''' Finds the catalog entry for a table name. The catalog's own candidate search goes first and
    ''' its first candidate wins. Otherwise the tables are scanned for a normalized full key, tail
    ''' key or alias equal to the whole name or its last part. Example: x.orders can still resolve
    ''' to a table whose tail key is orders. Gives Nothing when no table fits or the catalog is
    ''' Nothing.
    ''' </summary>
    Private Shared Function ResolveTable(ByVal identifier As String,
                                         ByVal catalog As ReportBuilderSchemaCatalog) As ReportBuilderSchemaTableMetadata
        If catalog Is Nothing Then
            Return Nothing
        End If

        Dim candidates As List(Of ReportBuilderSchemaTableMetadata) = catalog.FindTableCandidates(identifier)
        If candidates.Count > 0 Then
            Return candidates(0)
        End If

        Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(identifier)
        Dim tail As String() = If(ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier), String.Empty).Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        Dim tailName As String = If(tail.Length = 0, String.Empty, tail(tail.Length - 1))
        Return catalog.Tables.FirstOrDefault(
            Function(table)
                If table Is Nothing Then
                    Return False
                End If

                Return String.Equals(table.NormalizedKey, normalized, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(table.NormalizedTailKey, normalized, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(table.NormalizedTailKey, tailName, StringComparison.OrdinalIgnoreCase) OrElse
                       (table.Aliases IsNot Nothing AndAlso
                        table.Aliases.Any(Function(aliasValue) String.Equals(aliasValue, normalized, StringComparison.OrdinalIgnoreCase) OrElse
                                            String.Equals(aliasValue, tailName, StringComparison.OrdinalIgnoreCase)))
            End Function)
    End Function

    ''' <summary>
    ''' The SELECT list is the text between the first top-level SELECT and the first top-level FROM
    ''' after it; CTE bodies sit inside parentheses, so for WITH statements this is the outer
    ''' query's list.
    ''' </summary>
    Private Shared Function ExtractSelectClause(ByVal sql As String) As String
        Return ExtractClause(sql, "SELECT", {"FROM"})
    End Function

    ''' <summary>
    ''' Returns the trimmed text after the first top-level startKeyword, up to the nearest top-level
    ''' end keyword after it, or to the end of the text. Keywords with a space, such as GROUP BY,
    ''' are matched as written. Example: SELECT a FROM t WHERE x = 1 ORDER BY a, with start WHERE
    ''' and end ORDER BY, returns x = 1; with no start keyword the result is empty.
    ''' </summary>
    Private Shared Function ExtractClause(ByVal sql As String,
                                          ByVal startKeyword As String,
                                          ByVal endKeywords As IEnumerable(Of String)) As String
        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        Dim startIndex As Integer = FindTopLevelKeyword(sql, startKeyword, 0)
        If startIndex < 0 Then
            Return ""
        End If

        startIndex += startKeyword.Length
        Dim endIndex As Integer = sql.Length

        If endKeywords IsNot Nothing Then
            For Each endKeyword As String In endKeywords.Where(Function(item) Not String.IsNullOrWhiteSpace(item))
                Dim candidate As Integer = FindTopLevelKeyword(sql, endKeyword, startIndex)
                If candidate >= 0 AndAlso candidate < endIndex Then
                    endIndex = candidate
                End If
            Next
        End If

        Return sql.Substring(startIndex, Math.Max(0, endIndex - startIndex)).Trim()
    End Function

    ''' <summary>
    ''' Returns the condition text of each JOIN: from after the first top-level ON following the
    ''' JOIN head to the nearest following JOIN, WHERE, GROUP BY, ORDER BY, HAVING or set operator.
    ''' Example: a JOIN b ON a.id = b.id WHERE ... gives a.id = b.id. A JOIN with no ON anywhere
    ''' after it adds nothing.
    ''' </summary>
    Private Shared Function ExtractJoinClauses(ByVal sql As String) As List(Of String)
        Dim joinClauses As New List(Of String)()
        If String.IsNullOrWhiteSpace(sql) Then
            Return joinClauses
        End If

        Dim joinHeadPattern As New Regex("(?is)\b(?:INNER|LEFT|RIGHT|FULL|CROSS)?\s*JOIN\b", RegexOptions.Compiled)
        For Each match As Match In joinHeadPattern.Matches(sql)
            ' ON is searched at top level from the end of the JOIN head, so an ON inside a
            ' parenthesised subquery is passed over.
            Dim onStart As Integer = FindTopLevelKeyword(sql, "ON", match.Index + match.Length)
            If onStart < 0 Then
                Continue For
            End If

            Dim onEnd As Integer = sql.Length
            For Each endKeyword In {"JOIN", "WHERE", "GROUP BY", "ORDER BY", "HAVING", "UNION", "INTERSECT", "EXCEPT"}
                Dim candidate As Integer = FindTopLevelKeyword(sql, endKeyword, onStart + 2)
                If candidate >= 0 AndAlso candidate < onEnd Then
                    onEnd = candidate
                End If
            Next

            ' onStart + 2 steps past the two letters of ON; the clause is empty when an end
            ' keyword follows at once.
            joinClauses.Add(sql.Substring(onStart + 2, Math.Max(0, onEnd - (onStart + 2))).Trim())
        Next

        Return joinClauses
    End Function

    ''' <summary>
    ''' Forward search for keyword as a whole word outside single-quoted strings and parentheses,
    ''' ignoring case. Depth starts at zero at startIndex and a ) with no matching ( is ignored, so
    ''' a search begun inside a parenthesis treats that level as top level. Word edges are judged by
    ''' letters and digits only. Returns the index or -1.
    ''' </summary>
    Private Shared Function FindTopLevelKeyword(ByVal text As String,
                                                ByVal keyword As String,
                                                ByVal startIndex As Integer) As Integer
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(keyword) Then
            Return -1
        End If

        Dim normalizedKeyword As String = keyword.ToUpperInvariant()
        Dim depth As Integer = 0
        Dim inString As Boolean = False

        For index As Integer = Math.Max(0, startIndex) To text.Length - normalizedKeyword.Length
            Dim ch As Char = text(index)

            If ch = "'"c Then
                If inString AndAlso index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    index += 1
                Else
                    inString = Not inString
                End If

                Continue For
            End If

            If inString Then
                Continue For
            End If

            If ch = "("c Then
                depth += 1
                Continue For
            End If

            If ch = ")"c AndAlso depth > 0 Then
                depth -= 1
                Continue For
            End If

            If depth = 0 AndAlso String.Equals(text.Substring(index, normalizedKeyword.Length), normalizedKeyword, StringComparison.OrdinalIgnoreCase) Then
                Dim leftBoundaryOk As Boolean = index = 0 OrElse Not Char.IsLetterOrDigit(text(index - 1))
                Dim rightIndex As Integer = index + normalizedKeyword.Length
                Dim rightBoundaryOk As Boolean = rightIndex >= text.Length OrElse Not Char.IsLetterOrDigit(text(rightIndex))
                If leftBoundaryOk AndAlso rightBoundaryOk Then
                    Return index
                End If
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Runs the LIKE, BETWEEN, IN and comparison patterns over the whole clause, each on its own,
    ''' and checks every match. Conditions joined by AND or OR, or nested in parentheses, need no
    ''' splitting because each pattern finds its fragments anywhere in the text. Example: a.x = 1
    ''' AND (b.y LIKE 'k%') yields one comparison check and one LIKE check.
    ''' </summary>
    Private Shared Sub ValidatePredicateClause(ByVal clause As String,
                                               ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                               ByVal catalog As ReportBuilderSchemaCatalog,
                                               ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(clause) Then
            Return
        End If

        For Each match As Match In LikePattern.Matches(clause)
            ValidateLike(match.Groups("left").Value, match.Groups("right").Value, aliasMap, catalog, result, match.Value)
        Next

        For Each match As Match In BetweenPattern.Matches(clause)
            ValidateBetween(match.Groups("left").Value,
                            match.Groups("first").Value,
                            match.Groups("second").Value,
                            aliasMap,
                            catalog,
                            result,
                            match.Value)
        Next

        For Each match As Match In InPattern.Matches(clause)
            ValidateIn(match.Groups("left").Value, match.Groups("items").Value, aliasMap, catalog, result, match.Value)
        Next

        For Each match As Match In ComparisonPattern.Matches(clause)
            ValidateComparison(match.Groups("left").Value,
                               match.Groups("right").Value,
                               aliasMap,
                               catalog,
                               result,
                               match.Value)
        Next
    End Sub

    ''' <summary>
    ''' Two checks with their own rule codes: the column must be String, Guid or Unknown (LIKE), and
    ''' the pattern must not be a literal of an incompatible type (LIKE_PATTERN). Example: a String
    ''' column LIKE 5 gets LIKE_PATTERN, since 5 reads as Integer; an Integer column LIKE '5%' gets
    ''' both. An unresolved left side is not checked.
    ''' </summary>
    Private Shared Sub ValidateLike(ByVal leftText As String,
                                    ByVal rightText As String,
                                    ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                    ByVal catalog As ReportBuilderSchemaCatalog,
                                    ByVal result As ReportBuilderTypeValidationResult,
                                    ByVal fragment As String)
        Dim leftColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(leftText, aliasMap, catalog)
        If leftColumn Is Nothing Then
            Return
        End If

        Dim allowed As Boolean = leftColumn.LogicalType = ReportBuilderLogicalTypeKind.String OrElse
                                 leftColumn.LogicalType = ReportBuilderLogicalTypeKind.Guid OrElse
                                 leftColumn.LogicalType = ReportBuilderLogicalTypeKind.Unknown
        If Not allowed Then
            AddIssue(result, leftColumn, fragment, "LIKE must target a string-compatible column.", "LIKE")
        End If

        If ClassifyLiteralCompatibility(rightText, leftColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid Then
            AddIssue(result, leftColumn, fragment, "The LIKE pattern must be a string-compatible literal or column.", "LIKE_PATTERN")
        End If
    End Sub

    ''' <summary>
    ''' One BETWEEN issue when either bound is Invalid for the column's type; bounds that classify
    ''' as Unknown pass.
    ''' </summary>
    Private Shared Sub ValidateBetween(ByVal leftText As String,
                                       ByVal firstText As String,
                                       ByVal secondText As String,
                                       ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                       ByVal catalog As ReportBuilderSchemaCatalog,
                                       ByVal result As ReportBuilderTypeValidationResult,
                                       ByVal fragment As String)
        Dim leftColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(leftText, aliasMap, catalog)
        If leftColumn Is Nothing Then
            Return
        End If

        If ClassifyLiteralCompatibility(firstText, leftColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid OrElse
           ClassifyLiteralCompatibility(secondText, leftColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid Then
            AddIssue(result, leftColumn, fragment, "BETWEEN values must be compatible with the target column type.", "BETWEEN")
        End If
    End Sub

    ''' <summary>
    ''' Checks IN-list items one by one and stops at the first Invalid one, so a list yields at most
    ''' one IN issue. A subquery such as IN (SELECT id FROM t) reads as one Unknown item and passes.
    ''' </summary>
    Private Shared Sub ValidateIn(ByVal leftText As String,
                                  ByVal itemsText As String,
                                  ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                  ByVal catalog As ReportBuilderSchemaCatalog,
                                  ByVal result As ReportBuilderTypeValidationResult,
                                  ByVal fragment As String)
        Dim leftColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(leftText, aliasMap, catalog)
        If leftColumn Is Nothing Then
            Return
        End If

        For Each item In SplitTopLevel(itemsText, ","c)
            If ClassifyLiteralCompatibility(item, leftColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid Then
                AddIssue(result, leftColumn, fragment, "IN-list values must be compatible with the target column type.", "IN")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves both sides as columns. Two columns are checked with AreComparable under
    ''' COMPARE_COLUMNS; a single column is checked against the other side as a literal under
    ''' COMPARE_LITERAL, whichever side it is on; if neither side resolves nothing is checked.
    ''' Example: an Integer column = 'abc' is Invalid and gets the hint for unquoted numeric
    ''' literals.
    ''' </summary>
    Private Shared Sub ValidateComparison(ByVal leftText As String,
                                          ByVal rightText As String,
                                          ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                          ByVal catalog As ReportBuilderSchemaCatalog,
                                          ByVal result As ReportBuilderTypeValidationResult,
                                          ByVal fragment As String)
        Dim leftColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(leftText, aliasMap, catalog)
        Dim rightColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(rightText, aliasMap, catalog)

        If leftColumn IsNot Nothing AndAlso rightColumn IsNot Nothing Then
            If Not AreComparable(leftColumn.LogicalType, rightColumn.LogicalType, catalog.ProviderKind) Then
                AddIssue(result,
                         leftColumn,
                         fragment,
                         $"Compare this column with a compatible {ReportBuilderSchemaMetadataHelpers.LogicalTypeToText(leftColumn.LogicalType)} or matching typed column.",
                         "COMPARE_COLUMNS")
            End If

            Return
        End If

        If leftColumn IsNot Nothing Then
            If ClassifyLiteralCompatibility(rightText, leftColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid Then
                AddIssue(result, leftColumn, fragment, BuildLiteralHint(leftColumn), "COMPARE_LITERAL")
            End If

            Return
        End If

        If rightColumn IsNot Nothing Then
            If ClassifyLiteralCompatibility(leftText, rightColumn.LogicalType, catalog.ProviderKind) = LiteralCompatibility.Invalid Then
                AddIssue(result, rightColumn, fragment, BuildLiteralHint(rightColumn), "COMPARE_LITERAL")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the column's logical type to the wording of the COMPARE_LITERAL hint; types outside the
    ''' listed groups get the generic sentence.
    ''' </summary>
    Private Shared Function BuildLiteralHint(ByVal column As ReportBuilderSchemaColumnMetadata) As String
        Select Case column.LogicalType
            Case ReportBuilderLogicalTypeKind.String, ReportBuilderLogicalTypeKind.Guid
                Return "Compare with a quoted string literal."
            Case ReportBuilderLogicalTypeKind.Integer, ReportBuilderLogicalTypeKind.Decimal
                Return "Compare with an unquoted numeric literal."
            Case ReportBuilderLogicalTypeKind.Date, ReportBuilderLogicalTypeKind.DateTime, ReportBuilderLogicalTypeKind.Time
                Return "Compare with a date/time-compatible literal or typed expression."
            Case ReportBuilderLogicalTypeKind.Boolean
                Return "Compare with a boolean-compatible literal such as TRUE/FALSE or 0/1."
            Case Else
                Return "Compare with a type-compatible literal or column."
        End Select
    End Function

    ''' <summary>
    ''' Decides whether two column types may be compared. Unknown on either side, equal types, two
    ''' numeric types and two date-family types are accepted; String or Guid against a numeric type
    ''' is accepted only for the providers in IsProviderImplicitStringNumericComparison. Example:
    ''' String against Integer passes for sqlserver and fails for postgresql; Boolean against
    ''' Integer fails for every provider.
    ''' </summary>
    Private Shared Function AreComparable(ByVal leftType As ReportBuilderLogicalTypeKind,
                                          ByVal rightType As ReportBuilderLogicalTypeKind,
                                          ByVal providerKind As String) As Boolean
        If leftType = ReportBuilderLogicalTypeKind.Unknown OrElse rightType = ReportBuilderLogicalTypeKind.Unknown Then
            Return True
        End If

        If leftType = rightType Then
            Return True
        End If

        If IsNumericType(leftType) AndAlso IsNumericType(rightType) Then
            Return True
        End If

        If IsDateFamilyType(leftType) AndAlso IsDateFamilyType(rightType) Then
            Return True
        End If

        If IsProviderImplicitStringNumericComparison(providerKind) AndAlso
           ((IsStringLikeType(leftType) AndAlso IsNumericType(rightType)) OrElse
            (IsNumericType(leftType) AndAlso IsStringLikeType(rightType))) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function IsStringLikeType(ByVal kind As ReportBuilderLogicalTypeKind) As Boolean
        Return kind = ReportBuilderLogicalTypeKind.String OrElse
               kind = ReportBuilderLogicalTypeKind.Guid
    End Function

    ''' <summary>
    ''' The provider kind must equal intersystems or sqlserver exactly, ignoring case; the looser
    ''' word match of IsInterSystemsProvider is not used here.
    ''' </summary>
    Private Shared Function IsProviderImplicitStringNumericComparison(ByVal providerKind As String) As Boolean
        Return String.Equals(providerKind, "intersystems", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(providerKind, "sqlserver", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsNumericType(ByVal kind As ReportBuilderLogicalTypeKind) As Boolean
        Return kind = ReportBuilderLogicalTypeKind.Integer OrElse
               kind = ReportBuilderLogicalTypeKind.Decimal
    End Function

    Private Shared Function IsDateFamilyType(ByVal kind As ReportBuilderLogicalTypeKind) As Boolean
        Return kind = ReportBuilderLogicalTypeKind.Date OrElse
               kind = ReportBuilderLogicalTypeKind.DateTime OrElse
               kind = ReportBuilderLogicalTypeKind.Time
    End Function

    ''' <summary>
    ''' Classifies one predicate operand against the column type; callers report only Invalid, so
    ''' Unknown means the text could not be judged. Order: @ date tokens; operands that are not
    ''' simple literals; then exact type, numeric family, 0 or 1 for Boolean on the listed
    ''' providers, date-shaped strings for date types and GUID-shaped strings for Guid. Anything
    ''' left is Invalid.
    ''' </summary>
    Private Shared Function ClassifyLiteralCompatibility(ByVal expression As String,
                                                         ByVal targetType As ReportBuilderLogicalTypeKind,
                                                         ByVal providerKind As String) As LiteralCompatibility
        Dim trimmed As String = If(expression, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return LiteralCompatibility.Unknown
        End If

        ' Date tokens are tested before literal parsing because they fit no literal form. Example:
        ' @TODAY against a Date column is Compatible, against an Integer column Invalid.
        If IsVdmAdvancedQueryDateToken(trimmed) Then
            Return If(targetType = ReportBuilderLogicalTypeKind.Date OrElse
                      targetType = ReportBuilderLogicalTypeKind.DateTime OrElse
                      targetType = ReportBuilderLogicalTypeKind.Time OrElse
                      targetType = ReportBuilderLogicalTypeKind.Unknown,
                      LiteralCompatibility.Compatible,
                      LiteralCompatibility.Invalid)
        End If

        Dim valueKind As ReportBuilderLogicalTypeKind = ResolveSimpleLiteralType(trimmed)
        ' A plain name on the other side passes as a column reference whose type was not resolved;
        ' NULL lands here too and matches the name pattern. Arithmetic or function text comes back
        ' Unknown.
        If valueKind = ReportBuilderLogicalTypeKind.Unknown Then
            Return If(Regex.IsMatch(trimmed, "(?is)^" & IdentifierPattern & "$"),
                      LiteralCompatibility.Compatible,
                      LiteralCompatibility.Unknown)
        End If

        If targetType = ReportBuilderLogicalTypeKind.Unknown OrElse valueKind = ReportBuilderLogicalTypeKind.Unknown Then
            Return LiteralCompatibility.Unknown
        End If

        If valueKind = targetType Then
            Return LiteralCompatibility.Compatible
        End If

        If IsNumericType(targetType) AndAlso IsNumericType(valueKind) Then
            Return LiteralCompatibility.Compatible
        End If

        ' Example: = 1 against a Boolean column is Compatible for sqlserver, oracle, postgresql
        ' and intersystems; = 2 falls through and ends Invalid.
        Dim parsed As Integer
        If targetType = ReportBuilderLogicalTypeKind.Boolean AndAlso
           valueKind = ReportBuilderLogicalTypeKind.Integer AndAlso
           (String.Equals(providerKind, "sqlserver", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(providerKind, "oracle", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(providerKind, "postgresql", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(providerKind, "intersystems", StringComparison.OrdinalIgnoreCase)) AndAlso
           Integer.TryParse(trimmed, NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            If parsed = 0 OrElse parsed = 1 Then
                Return LiteralCompatibility.Compatible
            End If
        End If

        ' Quoted strings against date types pass only in the shapes IsDateLikeQuotedLiteral
        ' accepts, so 'yesterday' against a Date column is Invalid.
        If (targetType = ReportBuilderLogicalTypeKind.Date OrElse
            targetType = ReportBuilderLogicalTypeKind.DateTime OrElse
            targetType = ReportBuilderLogicalTypeKind.Time) AndAlso
           valueKind = ReportBuilderLogicalTypeKind.String Then
            Return If(IsDateLikeQuotedLiteral(trimmed), LiteralCompatibility.Compatible, LiteralCompatibility.Invalid)
        End If

        If targetType = ReportBuilderLogicalTypeKind.Guid AndAlso valueKind = ReportBuilderLogicalTypeKind.String Then
            Return If(IsGuidLikeQuotedLiteral(trimmed), LiteralCompatibility.Compatible, LiteralCompatibility.Invalid)
        End If

        Return LiteralCompatibility.Invalid
    End Function

    Private Shared Function IsVdmAdvancedQueryDateToken(ByVal expression As String) As Boolean
        Dim normalized As String = If(expression, String.Empty).Trim().ToUpperInvariant()
        If Not normalized.StartsWith("@", StringComparison.Ordinal) Then
            Return False
        End If

        Return Regex.IsMatch(normalized,
                             "^(?:@DATE|@.*(?:DAY|DAYS|WEEK|WEEKS|MONTH|MONTHS|QUARTER|QUARTERS|YEAR|YEARS|TODAY).*)$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Types a literal from its text alone: NULL is Unknown, TRUE or FALSE Boolean, anything
    ''' wrapped in single quotes String, a value that fits Int32 Integer, any other
    ''' invariant-culture number Decimal. Example: 42 is Integer, 3000000000 overflows Int32 and
    ''' becomes Decimal, and 1e3 is Decimal through the exponent NumberStyles.Float allows.
    ''' </summary>
    Private Shared Function ResolveSimpleLiteralType(ByVal expression As String) As ReportBuilderLogicalTypeKind
        Dim trimmed As String = If(expression, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return ReportBuilderLogicalTypeKind.Unknown
        End If

        If String.Equals(trimmed, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return ReportBuilderLogicalTypeKind.Unknown
        End If

        If String.Equals(trimmed, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(trimmed, "FALSE", StringComparison.OrdinalIgnoreCase) Then
            Return ReportBuilderLogicalTypeKind.Boolean
        End If

        If trimmed.StartsWith("'") AndAlso trimmed.EndsWith("'") AndAlso trimmed.Length >= 2 Then
            Return ReportBuilderLogicalTypeKind.String
        End If

        Dim intValue As Integer
        If Integer.TryParse(trimmed, NumberStyles.Integer, CultureInfo.InvariantCulture, intValue) Then
            Return ReportBuilderLogicalTypeKind.Integer
        End If

        Dim decimalValue As Decimal
        If Decimal.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, decimalValue) Then
            Return ReportBuilderLogicalTypeKind.Decimal
        End If

        Return ReportBuilderLogicalTypeKind.Unknown
    End Function

    ''' <summary>
    ''' Accepts the unquoted value in two shapes: four-digit year, month and day joined by hyphens,
    ''' with optional hours and minutes, seconds and up to seven fractional digits after a space or
    ''' T; or one- or two-digit month and day with a two- to four-digit year and an optional time,
    ''' joined by slashes.
    ''' </summary>
    Private Shared Function IsDateLikeQuotedLiteral(ByVal expression As String) As Boolean
        Dim value As String = UnquoteSqlString(expression)
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Return Regex.IsMatch(value,
                             "^\d{4}-\d{2}-\d{2}(?:[ T]\d{2}:\d{2}(?::\d{2}(?:\.\d{1,7})?)?)?$|" &
                             "^\d{1,2}/\d{1,2}/\d{2,4}(?: \d{1,2}:\d{2}(?::\d{2})?)?$",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts 8-4-4-4-12 groups of hexadecimal digits without braces, once the quotes are removed.
    ''' </summary>
    Private Shared Function IsGuidLikeQuotedLiteral(ByVal expression As String) As Boolean
        Dim value As String = UnquoteSqlString(expression)
        Return Regex.IsMatch(value,
                             "^[0-9A-Fa-f]{8}\-[0-9A-Fa-f]{4}\-[0-9A-Fa-f]{4}\-[0-9A-Fa-f]{4}\-[0-9A-Fa-f]{12}$")
    End Function

    ''' <summary>
    ''' Removes one pair of outer single quotes and turns '' into ', so 'it''s' becomes it's; text
    ''' without both quotes comes back trimmed.
    ''' </summary>
    Private Shared Function UnquoteSqlString(ByVal expression As String) As String
        Dim trimmed As String = If(expression, String.Empty).Trim()
        If trimmed.StartsWith("'") AndAlso trimmed.EndsWith("'") AndAlso trimmed.Length >= 2 Then
            Return trimmed.Substring(1, trimmed.Length - 2).Replace("''", "'")
        End If

        Return trimmed
    End Function

    ''' <summary>
    ''' Splits the SELECT list on top-level commas, removes each item's alias and checks what
    ''' remains as a projection expression.
    ''' </summary>
    Private Shared Sub ValidateSelectList(ByVal selectClause As String,
                                          ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                          ByVal catalog As ReportBuilderSchemaCatalog,
                                          ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(selectClause) Then
            Return
        End If

        For Each item In SplitTopLevel(selectClause, ","c)
            ValidateProjectionExpression(RemoveProjectionAlias(item), aliasMap, catalog, result)
        Next
    End Sub

    ''' <summary>
    ''' ORDER BY items are checked like SELECT items but without alias removal, so a trailing DESC
    ''' stays part of the item text.
    ''' </summary>
    Private Shared Sub ValidateOrderBy(ByVal orderByClause As String,
                                       ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                       ByVal catalog As ReportBuilderSchemaCatalog,
                                       ByVal result As ReportBuilderTypeValidationResult)
        If String.IsNullOrWhiteSpace(orderByClause) Then
            Return
        End If

        For Each item In SplitTopLevel(orderByClause, ","c)
            ValidateProjectionExpression(item, aliasMap, catalog, result)
        Next
    End Sub

    ''' <summary>
    ''' Checks text-producing expressions for non-string columns. Cast or conversion calls anywhere
    ''' in the item are deferred to the skipped list. CONCAT checks all arguments, the listed string
    ''' functions only their first, || splits into operands, and + counts as concatenation only when
    ''' ExpressionLooksStringLike says so. Other expressions pass. Example: CONCAT(c.name, o.total)
    ''' reports o.total when it is Decimal.
    ''' </summary>
    Private Shared Sub ValidateProjectionExpression(ByVal expression As String,
                                                    ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                    ByVal catalog As ReportBuilderSchemaCatalog,
                                                    ByVal result As ReportBuilderTypeValidationResult)
        Dim trimmed As String = If(expression, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return
        End If

        If Regex.IsMatch(trimmed, "(?is)\b(?:CAST|CONVERT|TRY_CAST|TRY_CONVERT|TO_CHAR|TO_DATE|TO_TIMESTAMP)\s*\(") Then
            result.SkippedFragments.Add(trimmed)
            Return
        End If

        Dim functionMatch As Match = FunctionPattern.Match(trimmed)
        If functionMatch.Success Then
            Dim functionName As String = functionMatch.Groups("name").Value.Trim().ToUpperInvariant()
            Dim arguments As String = functionMatch.Groups("args").Value

            If functionName = "CONCAT" Then
                ValidateStringOperands(SplitTopLevel(arguments, ","c), aliasMap, catalog, result, trimmed, "CONCAT")
                Return
            End If

            ' Only the first argument is the text being worked on; later arguments are positions
            ' or lengths in calls such as SUBSTRING(x, 1, 3).
            If {"LTRIM", "RTRIM", "TRIM", "UPPER", "LOWER", "REPLACE", "SUBSTRING", "SUBSTR", "LEFT", "RIGHT"}.Contains(functionName, StringComparer.OrdinalIgnoreCase) Then
                Dim firstArgument As String = SplitTopLevel(arguments, ","c).FirstOrDefault()
                If Not String.IsNullOrWhiteSpace(firstArgument) Then
                    ValidateStringOperands(New List(Of String) From {firstArgument}, aliasMap, catalog, result, trimmed, functionName)
                End If

                Return
            End If
        End If

        If ContainsTopLevelOperator(trimmed, "||") Then
            ValidateStringOperands(SplitTopLevelOperator(trimmed, "||"), aliasMap, catalog, result, trimmed, "CONCAT_OP")
            Return
        End If

        ' + is also arithmetic, so o.qty + o.price is left alone, while c.first + ' ' + o.qty is
        ' treated as text and reports o.qty when it is numeric.
        If ContainsTopLevelOperator(trimmed, "+") AndAlso ExpressionLooksStringLike(trimmed, aliasMap, catalog) Then
            ValidateStringOperands(SplitTopLevelOperator(trimmed, "+"), aliasMap, catalog, result, trimmed, "CONCAT_OP")
        End If
    End Sub

    ''' <summary>
    ''' True when the expression holds a single quote or references a String or Guid column; it
    ''' tells text + apart from arithmetic +.
    ''' </summary>
    Private Shared Function ExpressionLooksStringLike(ByVal expression As String,
                                                      ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                      ByVal catalog As ReportBuilderSchemaCatalog) As Boolean
        If expression.Contains("'") Then
            Return True
        End If

        For Each column In ExtractReferencedColumns(expression, aliasMap, catalog)
            If column IsNot Nothing AndAlso
               (column.LogicalType = ReportBuilderLogicalTypeKind.String OrElse
                column.LogicalType = ReportBuilderLogicalTypeKind.Guid) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reports each resolved column in the operands whose type is known and is neither String nor
    ''' Guid, using the caller's rule code and the whole expression as fragment. AddIssue drops
    ''' repeats of the same column, rule and fragment, so a column used twice in one expression is
    ''' reported once.
    ''' </summary>
    Private Shared Sub ValidateStringOperands(ByVal operands As IEnumerable(Of String),
                                              ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                              ByVal catalog As ReportBuilderSchemaCatalog,
                                              ByVal result As ReportBuilderTypeValidationResult,
                                              ByVal fragment As String,
                                              ByVal ruleCode As String)
        If operands Is Nothing Then
            Return
        End If

        For Each operand In operands.Where(Function(item) Not String.IsNullOrWhiteSpace(item))
            For Each column In ExtractReferencedColumns(operand, aliasMap, catalog)
                If column IsNot Nothing AndAlso
                   column.LogicalType <> ReportBuilderLogicalTypeKind.Unknown AndAlso
                   column.LogicalType <> ReportBuilderLogicalTypeKind.String AndAlso
                   column.LogicalType <> ReportBuilderLogicalTypeKind.Guid Then
                    AddIssue(result,
                             column,
                             fragment,
                             "Use only string-compatible columns in text concatenation or text functions unless the value is explicitly cast.",
                             ruleCode)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects the distinct catalog columns referenced in an expression. A name match is skipped
    ''' if it is not a plain reference or is NULL, TRUE or FALSE; the rest are resolved, and
    ''' unresolved or ambiguous names are left out. Duplicates are removed by reference, so o.id
    ''' used twice gives one entry.
    ''' </summary>
    Private Shared Function ExtractReferencedColumns(ByVal expression As String,
                                                     ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                     ByVal catalog As ReportBuilderSchemaCatalog) As List(Of ReportBuilderSchemaColumnMetadata)
        Dim columns As New List(Of ReportBuilderSchemaColumnMetadata)
        For Each match As Match In SimpleColumnReferencePattern.Matches(If(expression, String.Empty))
            Dim candidate As String = match.Value
            If String.IsNullOrWhiteSpace(candidate) OrElse Not IsPlainIdentifierReference(candidate) OrElse
               String.Equals(candidate, "NULL", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim resolvedColumn As ReportBuilderSchemaColumnMetadata = ResolveColumnReference(candidate, aliasMap, catalog)
            If resolvedColumn IsNot Nothing AndAlso Not columns.Any(Function(existing) ReferenceEquals(existing, resolvedColumn)) Then
                columns.Add(resolvedColumn)
            End If
        Next

        Return columns
    End Function

    ''' <summary>
    ''' True when the trimmed text is exactly one name of the IdentifierPattern form and holds no
    ''' parenthesis, comma or semicolon; the character test catches these inside bracketed or quoted
    ''' parts, as in [a,b].
    ''' </summary>
    Private Shared Function IsPlainIdentifierReference(ByVal identifier As String) As Boolean
        Dim trimmed As String = If(identifier, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return False
        End If

        If trimmed.IndexOfAny({"("c, ")"c, ","c, ";"c}) >= 0 Then
            Return False
        End If

        Return Regex.IsMatch(trimmed, "(?is)^" & IdentifierPattern & "$")
    End Function

    ''' <summary>
    ''' Resolves a column reference after stripping delimiters and normalizing each dotted part. A
    ''' single part is looked up among the mapped tables and must be unique; more parts split into
    ''' qualifier and column, with the qualifier resolved through aliasMap and then the catalog.
    ''' Example: o.total with o mapped to orders returns the orders total column, or Nothing if
    ''' orders has none.
    ''' </summary>
    Private Shared Function ResolveColumnReference(ByVal identifier As String,
                                                   ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                   ByVal catalog As ReportBuilderSchemaCatalog) As ReportBuilderSchemaColumnMetadata
        Dim strippedIdentifier As String = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier)
        If String.IsNullOrWhiteSpace(strippedIdentifier) Then
            Return Nothing
        End If

        Dim parts() As String = strippedIdentifier.Split("."c).
            Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToArray()
        If parts.Length = 0 Then
            Return Nothing
        End If

        If parts.Length = 1 Then
            Return ResolveBareColumn(parts(0), aliasMap)
        End If

        Dim columnName As String = parts(parts.Length - 1)
        Dim tableName As String = String.Join(".", parts.Take(parts.Length - 1))
        Dim tableMatch As ReportBuilderSchemaTableMetadata = ResolveTableFromAliasOrCatalog(tableName, aliasMap, catalog)
        If tableMatch Is Nothing Then
            Return Nothing
        End If

        Return tableMatch.Columns.FirstOrDefault(Function(column) String.Equals(column.NormalizedName, columnName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Searches each distinct mapped table for the bare name; a table registered under several keys
    ''' is the same object and counts once. Returns the column only when exactly one table has it.
    ''' Example: id present in both orders and customers gives Nothing, so that reference gets no
    ''' type check.
    ''' </summary>
    Private Shared Function ResolveBareColumn(ByVal normalizedColumnName As String,
                                              ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata)) As ReportBuilderSchemaColumnMetadata
        Dim matches As New List(Of ReportBuilderSchemaColumnMetadata)
        For Each tableMatch In aliasMap.Values.Distinct()
            Dim column As ReportBuilderSchemaColumnMetadata = tableMatch.Columns.FirstOrDefault(Function(item) String.Equals(item.NormalizedName, normalizedColumnName, StringComparison.OrdinalIgnoreCase))
            If column IsNot Nothing Then
                matches.Add(column)
            End If
        Next

        Return If(matches.Count = 1, matches(0), Nothing)
    End Function

    ''' <summary>
    ''' The alias map is consulted before the catalog, so a declared alias that equals some other
    ''' table's name resolves to the declared source.
    ''' </summary>
    Private Shared Function ResolveTableFromAliasOrCatalog(ByVal identifier As String,
                                                           ByVal aliasMap As IDictionary(Of String, ReportBuilderSchemaTableMetadata),
                                                           ByVal catalog As ReportBuilderSchemaCatalog) As ReportBuilderSchemaTableMetadata
        Dim normalized As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(identifier)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return Nothing
        End If

        If aliasMap.ContainsKey(normalized) Then
            Return aliasMap(normalized)
        End If

        Return ResolveTable(identifier, catalog)
    End Function

    ''' <summary>
    ''' Records a type finding for a resolved catalog column with Error severity and the column's
    ''' raw and logical types. A finding whose rule code, table key and column name match an
    ''' existing one ignoring case, and whose fragment matches exactly, is not added again. A
    ''' Nothing result or column is ignored.
    ''' </summary>
    Private Shared Sub AddIssue(ByVal result As ReportBuilderTypeValidationResult,
                                ByVal column As ReportBuilderSchemaColumnMetadata,
                                ByVal fragment As String,
                                ByVal hint As String,
                                ByVal ruleCode As String)
        If result Is Nothing OrElse column Is Nothing Then
            Return
        End If

        If result.Issues.FirstOrDefault(Function(issue) String.Equals(issue.RuleCode, ruleCode, StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(issue.TableKey, column.TableKey, StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(issue.ColumnName, column.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(issue.SqlFragment, fragment, StringComparison.Ordinal)) IsNot Nothing Then
            Return
        End If

        result.Issues.Add(New ReportBuilderTypeValidationIssue() With {
            .Severity = ReportBuilderTypeValidationSeverity.Error,
            .ProviderName = result.ProviderName,
            .TableKey = column.TableKey,
            .ColumnName = column.Name,
            .RawType = column.DataType,
            .LogicalType = column.LogicalType,
            .SqlFragment = fragment.Trim(),
            .Hint = hint.Trim(),
            .RuleCode = ruleCode
        })
    End Sub

    ''' <summary>
    ''' Used when no catalog column is involved, so RawType is empty and LogicalType is Unknown.
    ''' Values are trimmed before the duplicate check, so repeated passes over the same text do not
    ''' double their findings.
    ''' </summary>
    Private Shared Sub AddSchemaIssue(ByVal result As ReportBuilderTypeValidationResult,
                                      ByVal tableKey As String,
                                      ByVal columnName As String,
                                      ByVal fragment As String,
                                      ByVal hint As String,
                                      ByVal ruleCode As String)
        If result Is Nothing Then
            Return
        End If

        Dim normalizedFragment As String = If(fragment, String.Empty).Trim()
        If result.Issues.FirstOrDefault(Function(issue) String.Equals(issue.RuleCode, ruleCode, StringComparison.OrdinalIgnoreCase) AndAlso
                                                       String.Equals(issue.TableKey, If(tableKey, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                                                       String.Equals(issue.ColumnName, If(columnName, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                                                       String.Equals(issue.SqlFragment, normalizedFragment, StringComparison.Ordinal)) IsNot Nothing Then
            Return
        End If

        result.Issues.Add(New ReportBuilderTypeValidationIssue() With {
            .Severity = ReportBuilderTypeValidationSeverity.Error,
            .ProviderName = result.ProviderName,
            .TableKey = If(tableKey, String.Empty).Trim(),
            .ColumnName = If(columnName, String.Empty).Trim(),
            .RawType = "",
            .LogicalType = ReportBuilderLogicalTypeKind.Unknown,
            .SqlFragment = normalizedFragment,
            .Hint = If(hint, String.Empty).Trim(),
            .RuleCode = ruleCode
        })
    End Sub

    ''' <summary>
    ''' Strips a trailing alias. An explicit top-level " AS " is used first, found with one space on
    ''' each side of it. Otherwise a last bare or quoted word after top-level whitespace is cut,
    ''' unless an operator comes before it.
    ''' Example: "o.Total * 2 total_amount" gives "o.Total * 2". "CAST(x AS INT)" is kept whole
    ''' because its AS is inside parentheses.
    ''' </summary>
    Private Shared Function RemoveProjectionAlias(ByVal expression As String) As String
        Dim trimmed As String = If(expression, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then
            Return ""
        End If

        ' The last top-level AS is used, so when an expression has AS outside parentheses more
        ' than once, everything before the final one is kept.
        Dim aliasIndex As Integer = LastTopLevelKeywordIndex(trimmed, " AS ")
        If aliasIndex >= 0 Then
            Return trimmed.Substring(0, aliasIndex).Trim()
        End If

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        ' Walks backward so a top-level space is met right before the last word; quoted regions
        ' are skipped by toggling at each quote.
        For index As Integer = trimmed.Length - 1 To 0 Step -1
            Dim ch As Char = trimmed(index)
            If ch = "'"c Then
                inString = Not inString
                Continue For
            End If

            If inString Then
                Continue For
            End If

            If ch = ")"c Then
                depth += 1
                Continue For
            End If

            If ch = "("c AndAlso depth > 0 Then
                depth -= 1
                Continue For
            End If

            If depth = 0 AndAlso Char.IsWhiteSpace(ch) Then
                Dim tail As String = trimmed.Substring(index + 1).Trim()
                Dim head As String = trimmed.Substring(0, index).Trim()
                ' Example: in a * b the head a * ends in an operator, so b is not an alias; spaces
                ' further left are tried next, and when none fits the item is returned whole.
                If Regex.IsMatch(tail, "^(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)$") AndAlso
                   Not Regex.IsMatch(head, "[-+*/%|&^=<>]$") Then
                    Return head
                End If
            End If
        Next

        Return trimmed
    End Function

    ''' <summary>
    ''' Returns the index of the last occurrence of token outside parentheses and single-quoted
    ''' strings, ignoring case, or -1. The whole text is scanned and found is overwritten on each
    ''' hit, so the last one wins.
    ''' </summary>
    Private Shared Function LastTopLevelKeywordIndex(ByVal text As String,
                                                     ByVal token As String) As Integer
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim found As Integer = -1

        For index As Integer = 0 To text.Length - token.Length
            Dim ch As Char = text(index)
            If ch = "'"c Then
                If inString AndAlso index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    index += 1
                Else
                    inString = Not inString
                End If

                Continue For
            End If

            If inString Then
                Continue For
            End If

            If ch = "("c Then
                depth += 1
                Continue For
            End If

            If ch = ")"c AndAlso depth > 0 Then
                depth -= 1
                Continue For
            End If

            If depth = 0 AndAlso String.Compare(text, index, token, 0, token.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                found = index
            End If
        Next

        Return found
    End Function

    ''' <summary>
    ''' Splits text on delimiter wherever it is outside parentheses and single-quoted strings,
    ''' trimming the parts and dropping empty ones. Example: a, f(b, c), 'x,y' gives three parts. A
    ''' ) with no open ( is kept as plain text.
    ''' </summary>
    Private Shared Function SplitTopLevel(ByVal text As String,
                                          ByVal delimiter As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim current As New StringBuilder()
        Dim depth As Integer = 0
        Dim inString As Boolean = False

        For index As Integer = 0 To If(text, String.Empty).Length - 1
            Dim ch As Char = text(index)
            If ch = "'"c Then
                current.Append(ch)
                If inString AndAlso index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    current.Append(text(index + 1))
                    index += 1
                Else
                    inString = Not inString
                End If

                Continue For
            End If

            If inString Then
                current.Append(ch)
                Continue For
            End If

            If ch = "("c Then
                depth += 1
                current.Append(ch)
                Continue For
            End If

            If ch = ")"c AndAlso depth > 0 Then
                depth -= 1
                current.Append(ch)
                Continue For
            End If

            If ch = delimiter AndAlso depth = 0 Then
                parts.Add(current.ToString().Trim())
                current.Clear()
                Continue For
            End If

            current.Append(ch)
        Next

        If current.Length > 0 Then
            parts.Add(current.ToString().Trim())
        End If

        Return parts.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
    End Function

    ''' <summary>
    ''' True when the operator splits the text into at least two non-empty parts; a || with nothing
    ''' on one side does not count.
    ''' </summary>
    Private Shared Function ContainsTopLevelOperator(ByVal text As String,
                                                     ByVal operatorToken As String) As Boolean
        Return SplitTopLevelOperator(text, operatorToken).Count > 1
    End Function

    ''' <summary>
    ''' Splits on a multi-character operator outside parentheses and strings, with an ordinal match.
    ''' Example: a || 'x||y' || b gives a, 'x||y' and b; the || inside the literal stays put.
    ''' </summary>
    Private Shared Function SplitTopLevelOperator(ByVal text As String,
                                                  ByVal operatorToken As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim current As New StringBuilder()
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim index As Integer = 0

        While index < If(text, String.Empty).Length
            Dim ch As Char = text(index)
            If ch = "'"c Then
                current.Append(ch)
                If inString AndAlso index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                    current.Append(text(index + 1))
                    index += 2
                Else
                    inString = Not inString
                    index += 1
                End If

                Continue While
            End If

            If inString Then
                current.Append(ch)
                index += 1
                Continue While
            End If

            If ch = "("c Then
                depth += 1
                current.Append(ch)
                index += 1
                Continue While
            End If

            If ch = ")"c AndAlso depth > 0 Then
                depth -= 1
                current.Append(ch)
                index += 1
                Continue While
            End If

            If depth = 0 AndAlso index <= text.Length - operatorToken.Length AndAlso
               String.Compare(text, index, operatorToken, 0, operatorToken.Length, StringComparison.Ordinal) = 0 Then
                parts.Add(current.ToString().Trim())
                current.Clear()
                index += operatorToken.Length
                Continue While
            End If

            current.Append(ch)
            index += 1
        End While

        If current.Length > 0 Then
            parts.Add(current.ToString().Trim())
        End If

        Return parts.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
    End Function

    ''' <summary>
    ''' Result of ClassifyLiteralCompatibility; only Invalid leads to an issue.
    ''' </summary>
    Private Enum LiteralCompatibility
        Compatible
        Invalid
        Unknown
    End Enum

    ''' <summary>
    ''' Per-scope source data built by BuildBoundSourceScope and read by the source-qualifier check.
    ''' </summary>
    Private NotInheritable Class BoundSourceScope
        ''' <summary>
        ''' Whole and last-part forms of every source name and alias, compared ignoring case.
        ''' </summary>
        Friend ReadOnly Qualifiers As HashSet(Of String)
        ''' <summary>
        ''' Start index and length of each source-name occurrence within the scope text.
        ''' </summary>
        Friend ReadOnly SourceSpans As List(Of Tuple(Of Integer, Integer))

        Public Sub New()
            Qualifiers = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SourceSpans = New List(Of Tuple(Of Integer, Integer))()
        End Sub
    End Class
End Class
