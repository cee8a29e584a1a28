' Works out which catalog tables a free-text schema request or a retrieval plan refers to, and
' which stored join rules apply to those tables. Request text is mined for object hints:
' natural-language phrases before words like "table", delimited names, dotted names and code-like
' words. Each hint is scored against every table's lookup aliases by exact, compacted, partial,
' edit-distance and token-abbreviation rules, and the best match per table is filtered by
' confidence and capped by the constructor limits. Other paths resolve tables from plan names or
' weighted lookup terms, and read the plan to decide whether columns and relationships are wanted.
' Option Compare Text makes the Select Case word lists below compare without regard to case.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSchemaLookupResolutionService

    ''' <summary>
    ''' Cap applied by ResolveObjectMatches unless the plan asks for table-name results.
    ''' </summary>
    Private ReadOnly _maxExplicitTables As Integer
    ''' <summary>
    ''' Cap applied by ResolveObjectMatches when the plan's requested result kind is "table_names".
    ''' </summary>
    Private ReadOnly _maxTableNameMatches As Integer
    ''' <summary>
    ''' Passed to Take on the sorted join rules, so it bounds how many rules
    ''' SelectJoinRulesForTables returns.
    ''' </summary>
    Private ReadOnly _maxRelationshipRules As Integer

    Friend Sub New(maxExplicitTables As Integer, maxRelationshipRules As Integer, Optional maxTableNameMatches As Integer = 250)
        _maxExplicitTables = maxExplicitTables
        ' A zero or negative table-name cap falls back to the explicit-table cap. For example,
        ' (20, 5, 0) leaves both caps at 20.
        _maxTableNameMatches = If(maxTableNameMatches > 0, maxTableNameMatches, maxExplicitTables)
        _maxRelationshipRules = maxRelationshipRules
    End Sub

    ''' <summary>
    ''' Picks the tables whose lookup aliases appear among the request's schema tokens, sorted by
    ''' key. A null catalog, null table list or blank request yields an empty list.
    ''' </summary>
    Friend Function ResolveExplicitTables(catalog As ReportBuilderSchemaCatalog, effectiveTaskRequest As String) As List(Of ReportBuilderSchemaTableMetadata)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse String.IsNullOrWhiteSpace(effectiveTaskRequest) Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' The set is case-insensitive, so a token matches an alias whatever its casing in the
        ' request.
        Dim requestTokens As New HashSet(Of String)(ReportBuilderSchemaLookupMatchingService.ExtractSchemaTextTokens(effectiveTaskRequest), StringComparer.OrdinalIgnoreCase)
        If requestTokens.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' There is no ranking or cap here. Every table with at least one alias in the token set is
        ' returned, in key order.
        Return catalog.Tables _
            .Where(Function(table) table IsNot Nothing AndAlso TableIsExplicitlyRequested(table, requestTokens)) _
            .OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Runs the full hint-matching pipeline and trims the result to the table-name cap or the
    ''' explicit-table cap, chosen by the plan.
    ''' </summary>
    Friend Function ResolveObjectMatches(catalog As ReportBuilderSchemaCatalog,
                                         effectiveTaskRequest As String,
                                         plan As SchemaLookupRetrievalPlanPayload,
                                         Optional allowSemanticCompatibilityFallbacks As Boolean = True) As List(Of SchemaLookupObjectMatch)
        Return ResolveObjectMatchesCore(catalog, effectiveTaskRequest, plan, allowSemanticCompatibilityFallbacks).Take(ResolveObjectMatchLimit(plan)).ToList()
    End Function

    ''' <summary>
    ''' Returns the size of the same match list before the cap, so a caller can tell how many
    ''' matches ResolveObjectMatches dropped.
    ''' </summary>
    Friend Function CountObjectMatches(catalog As ReportBuilderSchemaCatalog,
                                       effectiveTaskRequest As String,
                                       plan As SchemaLookupRetrievalPlanPayload,
                                       Optional allowSemanticCompatibilityFallbacks As Boolean = True) As Integer
        Return ResolveObjectMatchesCore(catalog, effectiveTaskRequest, plan, allowSemanticCompatibilityFallbacks).Count
    End Function

    ''' <summary>
    ''' Builds object hints, scores every hint against every non-null table, keeps one match per
    ''' table, and drops weak matches relative to the strongest match for the same hint. The result
    ''' is ordered by confidence, then by table key.
    ''' </summary>
    Private Function ResolveObjectMatchesCore(catalog As ReportBuilderSchemaCatalog,
                                              effectiveTaskRequest As String,
                                              plan As SchemaLookupRetrievalPlanPayload,
                                              allowSemanticCompatibilityFallbacks As Boolean) As List(Of SchemaLookupObjectMatch)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
            Return New List(Of SchemaLookupObjectMatch)()
        End If

        ' With fallbacks disabled, the request text contributes no hints and only the plan's table
        ' names can supply them.
        Dim hints = If(allowSemanticCompatibilityFallbacks, ExtractObjectLookupHints(effectiveTaskRequest), New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        Dim hasNaturalLanguageHints = hints.Count > 0
        If plan?.tableNames IsNot Nothing Then
            For Each tableName In plan.tableNames
                ' Plan table names are used only when the request produced no hints, so
                ' natural-language hints take precedence over the plan.
                If Not hasNaturalLanguageHints Then
                    AddObjectLookupHint(hints, tableName)
                End If
            Next
        End If

        ' With no hints there is nothing to score, and the result is empty rather than every
        ' table.
        If hints.Count = 0 Then
            Return New List(Of SchemaLookupObjectMatch)()
        End If

        Dim matchesByTable As New List(Of SchemaLookupObjectMatch)()
        ' Each hint-table pair is scored on its own, so one table can gather several matches here
        ' before grouping.
        For Each hint In hints
            For Each table In catalog.Tables.Where(Function(item) item IsNot Nothing)
                Dim match = BuildObjectMatch(table, hint)
                If match IsNot Nothing Then
                    matchesByTable.Add(match)
                End If
            Next
        Next

        ' Grouping keeps each table's highest-confidence match. Ties go to the alphabetically
        ' first hint, so the choice does not depend on hint order.
        Return matchesByTable _
            .GroupBy(Function(match) match.Table.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.OrderByDescending(Function(match) match.Confidence).ThenBy(Function(match) match.Hint, StringComparer.OrdinalIgnoreCase).First()) _
            .Where(Function(match)
                       ' The threshold looks at every match for the winning hint across all
                       ' tables, not just the group winners. One strong hit for a hint therefore
                       ' raises the bar for that hint's other tables.
                       Dim bestHintConfidence = matchesByTable _
                           .Where(Function(other) String.Equals(other.Hint, match.Hint, StringComparison.OrdinalIgnoreCase)) _
                           .Select(Function(other) other.Confidence) _
                           .DefaultIfEmpty(0) _
                           .Max()
                       ' If some table matched this hint at 94 or above, only matches of 94+
                       ' survive; otherwise 80 is enough. For example, "CustomerOrders" matching
                       ' one table at 98 and another at 84 keeps only the 98 table.
                       Return If(bestHintConfidence >= 94, match.Confidence >= 94, match.Confidence >= 80)
                   End Function) _
            .OrderByDescending(Function(match) match.Confidence) _
            .ThenBy(Function(match) match.Table.Key, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Private Function ResolveObjectMatchLimit(plan As SchemaLookupRetrievalPlanPayload) As Integer
        Return If(RequestsTableNameResults(plan), _maxTableNameMatches, _maxExplicitTables)
    End Function

    ''' <summary>
    ''' Decides whether the request should be handled as an object-name lookup. With fallbacks
    ''' disabled, the answer is simply whether the plan names any non-blank table.
    ''' </summary>
    Friend Function ShouldForceObjectLookup(effectiveTaskRequest As String,
                                            plan As SchemaLookupRetrievalPlanPayload,
                                            Optional allowSemanticCompatibilityFallbacks As Boolean = True) As Boolean
        If Not allowSemanticCompatibilityFallbacks Then
            Return plan?.tableNames IsNot Nothing AndAlso plan.tableNames.Any(Function(item) Not String.IsNullOrWhiteSpace(item))
        End If

        Dim text = If(effectiveTaskRequest, "")
        Dim hasNaturalLanguageHint = HasNaturalLanguageObjectLookupHint(text)
        Dim hasDelimitedOrQualifiedObjectIdentifier = ReportBuilderSchemaLookupResolutionService.HasDelimitedOrQualifiedObjectIdentifier(text)
        Dim asksIdentifierListLookup = LooksLikeIdentifierListSchemaLookup(text)
        If plan?.tableNames IsNot Nothing AndAlso plan.tableNames.Any(Function(item) Not String.IsNullOrWhiteSpace(item)) Then
            ' A request that reads like a list of field or legacy codes, with no natural-language
            ' object phrase and no delimited or dotted name, is not forced even when the plan
            ' names tables.
            If asksIdentifierListLookup AndAlso Not hasNaturalLanguageHint AndAlso Not hasDelimitedOrQualifiedObjectIdentifier Then
                Return False
            End If

            Return True
        End If

        ' Without at least one usable hint from the text, there is nothing to look up by name.
        If ExtractObjectLookupHints(text).Count = 0 Then
            Return False
        End If

        If asksIdentifierListLookup AndAlso Not hasNaturalLanguageHint AndAlso Not hasDelimitedOrQualifiedObjectIdentifier Then
            Return False
        End If

        Dim asksAboutObject = Regex.IsMatch(text, "\b(?:table|tables|view|views|object|objects|source|sources|dataset|datasets)\b", RegexOptions.IgnoreCase)
        Dim asksAboutField = Regex.IsMatch(text, "\b(?:field|fields|column|columns|alias|aliases|measure|measures)\b", RegexOptions.IgnoreCase)
        ' Checks run in priority order: an explicit object-name question wins first. A field or
        ' column question needs a locating preposition such as "in" or "from". Any other object
        ' word suffices, and finally existence phrasings like "do you see" or "is X in the
        ' schema".
        If ExplicitlyAsksForObjectNameLookup(text) Then Return True
        If asksAboutField Then
            Return Regex.IsMatch(text, "\b(?:inside(?:\s+of)?|within|from|in|on)\b", RegexOptions.IgnoreCase)
        End If
        If asksAboutObject Then Return True
        Return Regex.IsMatch(text, "\b(?:do you see|does .* exist|is .* in (?:the )?schema|available in (?:the )?schema)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Collects hint strings from four sources: natural-language phrases, delimited names, dotted
    ''' names of two or three parts, and code-like single words. Each goes through
    ''' AddObjectLookupHint, which drops anything whose normalized form is under six characters or
    ''' is a stop word.
    ''' </summary>
    Friend Function ExtractObjectLookupHints(value As String) As HashSet(Of String)
        Dim hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim text = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then Return hints

        Dim naturalLanguageHints = ExtractNaturalLanguageObjectLookupHints(text)
        For Each hint In naturalLanguageHints
            AddObjectLookupHint(hints, hint)
        Next
        ' Computed before the delimited and dotted scans but only consulted afterwards. When the
        ' text looks like a bare identifier list, the loose code-like word scan is skipped so list
        ' entries do not each become object hints.
        Dim identifierListLookup = LooksLikeIdentifierListSchemaLookup(text) AndAlso naturalLanguageHints.Count = 0 AndAlso Not HasDelimitedOrQualifiedObjectIdentifier(text)

        ' Captures text inside backticks, square brackets or double quotes, delimiters included.
        ' CleanObjectLookupHint strips them afterwards.
        For Each match As Match In Regex.Matches(text, "(?<delimited>`[^`]+`|\[[^\]]+\]|""[^""]+"")")
            AddObjectLookupHint(hints, match.Groups("delimited").Value)
        Next

        ' Matches dotted names like schema.table or db.schema.table. Word boundaries stop it at a
        ' third dot.
        For Each match As Match In Regex.Matches(text, "\b[A-Za-z_][A-Za-z0-9_]*(?:\.[A-Za-z_][A-Za-z0-9_]*){1,2}\b")
            AddObjectLookupHint(hints, match.Value)
        Next

        If Not identifierListLookup Then
            ' Only words of six or more characters are considered, and a word qualifies only if it
            ' has an underscore, a lower-to-upper case change, a capitalised run followed by
            ' another capital, or is all caps and digits. Plain words like "orders" are ignored.
            For Each match As Match In Regex.Matches(text, "\b[A-Za-z][A-Za-z0-9_]{5,}\b")
                Dim candidate = match.Value
                If candidate.Contains("_") OrElse
                   Regex.IsMatch(candidate, "[a-z][A-Z]") OrElse
                   Regex.IsMatch(candidate, "[A-Z][a-z]+[A-Z]") OrElse
                   Regex.IsMatch(candidate, "^[A-Z][A-Z0-9]{5,}$") Then
                    AddObjectLookupHint(hints, candidate)
                End If
            Next
        End If

        Return hints
    End Function

    ''' <summary>
    ''' Appends natural-language phrase hints to an existing set through the same length and
    ''' stop-word filter as the other hint sources.
    ''' </summary>
    Private Shared Sub AddNaturalLanguageObjectLookupHints(hints As HashSet(Of String), text As String)
        If hints Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        For Each hint In ExtractNaturalLanguageObjectLookupHints(text)
            AddObjectLookupHint(hints, hint)
        Next
    End Sub

    ''' <summary>
    ''' Finds descriptive phrases of one to five words that come right before an object word such as
    ''' "table" or "views". The first pattern also requires a leading preposition. Each phrase is
    ''' cleaned of filler words and added once, ignoring case.
    ''' </summary>
    Private Shared Function ExtractNaturalLanguageObjectLookupHints(text As String) As List(Of String)
        Dim hints As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return hints

        Const objectTerms = "(?:tables?|views?|objects?|sources?|datasets?)"
        Const descriptivePhrase = "[A-Za-z][A-Za-z0-9_]*(?:\s+[A-Za-z][A-Za-z0-9_]*){0,4}"
        ' The first pattern anchors on a preposition ("from the customer orders table"). The
        ' second takes any phrase before an object word, so it can capture leading verbs that
        ' CleanNaturalObjectHint then removes.
        Dim patterns = {$"\b(?:inside(?:\s+of)?|within|from|in|on|for|of)\s+(?:the|that|this|a|an)?\s*(?<hint>{descriptivePhrase})\s+{objectTerms}\b",
                        $"\b(?:the|that|this|a|an)?\s*(?<hint>{descriptivePhrase})\s+{objectTerms}\b"}
        For Each pattern In patterns
            For Each match As Match In Regex.Matches(text, pattern, RegexOptions.IgnoreCase)
                Dim hint = CleanNaturalObjectHint(match.Groups("hint").Value)
                ' Hints that clean down to nothing, or repeat an earlier hint ignoring case, are
                ' skipped.
                If String.IsNullOrWhiteSpace(hint) OrElse hints.Any(Function(existing) String.Equals(existing, hint, StringComparison.OrdinalIgnoreCase)) Then Continue For
                hints.Add(hint)
            Next
        Next

        Return hints
    End Function

    Private Shared Function HasNaturalLanguageObjectLookupHint(text As String) As Boolean
        Return ExtractNaturalLanguageObjectLookupHints(text).Count > 0
    End Function

    ''' <summary>
    ''' Uses the same delimited and dotted-name patterns as ExtractObjectLookupHints, so both
    ''' methods agree on what counts as an explicit identifier.
    ''' </summary>
    Private Shared Function HasDelimitedOrQualifiedObjectIdentifier(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text, "(?<delimited>`[^`]+`|\[[^\]]+\]|""[^""]+"")") OrElse
               Regex.IsMatch(text, "\b[A-Za-z_][A-Za-z0-9_]*(?:\.[A-Za-z_][A-Za-z0-9_]*){1,2}\b")
    End Function

    ''' <summary>
    ''' Detects requests that ask whether a list of field or column codes exists. These need a
    ''' metadata, schema-evidence or table-plus-column phrasing, plus either at least three
    ''' candidate identifiers, two lines with a single candidate each, or one code-like candidate.
    ''' </summary>
    Friend Shared Function LooksLikeIdentifierListSchemaLookup(value As String) As Boolean
        Dim text = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' A request that names objects and never mentions fields, columns, codes or metadata is an
        ' object lookup, never an identifier list.
        If ExplicitlyAsksForObjectNameLookup(text) Then Return False

        Dim metadataListContext = Regex.IsMatch(text, "\b(?:field\s+codes?|column\s+codes?|field\s+names?|column\s+names?|field\s+descriptions?|column\s+descriptions?|legacy\s+codes?|legacy\s+mnemonics?|mnemonics?|table\s+and\s+fields?\s+names?|tables?\s+and\s+columns?\s+names?|table\s+and\s+column\s+names)\b", RegexOptions.IgnoreCase)
        Dim schemaEvidenceContext = Regex.IsMatch(text, "\b(?:are|is|do|does|exist|exists|available|present|located)\b.{0,120}\b(?:database|schema)\b|\b(?:in|inside|within)\s+(?:my|the|this|a|an)?\s*(?:database|schema)\b", RegexOptions.IgnoreCase)
        Dim tableColumnNameContext = Regex.IsMatch(text, "\b(?:what|which|find|locate|pull|get|show|list|return)\b.{0,100}\b(?:tables?|views?)\b.{0,100}\b(?:fields?|columns?|codes?|names?)\b", RegexOptions.IgnoreCase)
        ' Without one of the three context cues, an identifier-like token alone does not turn the
        ' request into a list lookup.
        If Not metadataListContext AndAlso Not tableColumnNameContext AndAlso Not schemaEvidenceContext Then Return False

        Dim candidates = ExtractIdentifierListCandidates(text)
        If candidates.Count = 0 Then Return False

        ' For example, a request with one identifier per line on two lines counts as a substantial
        ' list even though it has only two distinct candidates.
        Dim hasSubstantialList = candidates.Count >= 3 OrElse CountSingleIdentifierLines(text, candidates) >= 2
        Dim hasCodeLikeIdentifier = candidates.Any(Function(candidate) IsCodeLikeIdentifierCandidate(candidate))
        Return hasSubstantialList OrElse hasCodeLikeIdentifier
    End Function

    ''' <summary>
    ''' True when the text mentions an object word and none of the field, column, alias, measure,
    ''' code, mnemonic, description or metadata words. Mixing both kinds of word makes it false.
    ''' </summary>
    Friend Shared Function ExplicitlyAsksForObjectNameLookup(value As String) As Boolean
        Dim text = If(value, "")
        If String.IsNullOrWhiteSpace(text) Then Return False
        If Not Regex.IsMatch(text, "\b(?:table|tables|view|views|object|objects|source|sources|dataset|datasets)\b", RegexOptions.IgnoreCase) Then Return False

        Return Not Regex.IsMatch(text, "\b(?:field|fields|column|columns|alias|aliases|measure|measures|code|codes|mnemonic|mnemonics|description|descriptions|metadata)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Tokens of three or more identifier characters that start with a letter or underscore,
    ''' filtered to plausible identifiers and de-duplicated ignoring case.
    ''' </summary>
    Private Shared Function ExtractIdentifierListCandidates(text As String) As List(Of String)
        Return Regex.Matches(If(text, ""), "\b[A-Za-z_][A-Za-z0-9_]{2,}\b").
            Cast(Of Match)().
            Select(Function(match) match.Value.Trim()).
            Where(Function(token) IsIdentifierListCandidateToken(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function IsIdentifierListCandidateToken(token As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then Return False

        Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(token)
        ' Stop words and normalized tokens shorter than three characters are rejected before the
        ' local word list is checked.
        If normalized.Length < 3 OrElse IsSchemaLookupStopWord(normalized) Then Return False

        Select Case normalized
            Case "are", "these", "those", "database", "schema", "exists", "exist", "available", "present", "located",
                 "inside", "within", "field", "fields", "column", "columns", "code", "codes", "name", "names",
                 "table", "tables", "view", "views", "object", "objects", "source", "sources", "dataset", "datasets",
                 "please", "pull", "show", "list", "return", "find", "locate"
                Return False
        End Select

        ' Tokens of four or more normalized characters pass. A three-character token passes only
        ' if it looks code-like, so "ABC" qualifies through its capital run while "Foo" does not.
        Return normalized.Length >= 4 OrElse IsCodeLikeIdentifierCandidate(token)
    End Function

    ''' <summary>
    ''' Counts lines that contain exactly one of the known candidates. Lines with none or with
    ''' several do not count.
    ''' </summary>
    Private Shared Function CountSingleIdentifierLines(text As String, candidates As List(Of String)) As Integer
        If String.IsNullOrWhiteSpace(text) OrElse candidates Is Nothing OrElse candidates.Count = 0 Then Return 0

        Dim candidateSet As New HashSet(Of String)(candidates, StringComparer.OrdinalIgnoreCase)
        Dim count = 0
        ' Each line is re-tokenized and intersected with the whole-text candidate set, so the
        ' rules for what counts as a candidate stay the same per line.
        For Each line In Regex.Split(text, "\r?\n")
            Dim lineCandidates = ExtractIdentifierListCandidates(line).
                Where(Function(candidate) candidateSet.Contains(candidate)).
                ToList()
            If lineCandidates.Count = 1 Then
                count += 1
            End If
        Next

        Return count
    End Function

    ''' <summary>
    ''' A token counts as code-like if it has an underscore, a digit, two consecutive capitals, or a
    ''' lowercase letter followed by a capital. These regexes are case-sensitive, so "cust_id"
    ''' qualifies only through its underscore.
    ''' </summary>
    Private Shared Function IsCodeLikeIdentifierCandidate(token As String) As Boolean
        Dim candidate = If(token, "").Trim()
        If candidate.Length < 3 Then Return False

        Return candidate.Contains("_"c) OrElse
               New String(candidate.ToCharArray()).Any(Function(ch) Char.IsDigit(ch)) OrElse
               Regex.IsMatch(candidate, "[A-Z]{2,}") OrElse
               Regex.IsMatch(candidate, "[a-z][A-Z]")
    End Function

    ''' <summary>
    ''' Reduces a captured phrase to its meaningful words by dropping articles, prepositions,
    ''' request verbs, object and field words, and shared stop words, then rejoins them with single
    ''' spaces. For example, "the customer orders" becomes "customer orders".
    ''' </summary>
    Private Shared Function CleanNaturalObjectHint(value As String) As String
        Dim text = Regex.Replace(If(value, ""), "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Dim tokens = Regex.Matches(text, "[A-Za-z][A-Za-z0-9_]*").
            Cast(Of Match)().
            Select(Function(match) match.Value.Trim()).
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Where(Function(token)
                      Dim lowered = token.ToLowerInvariant()
                      Select Case lowered
                          Case "the", "that", "this", "these", "those", "a", "an",
                               "inside", "within", "from", "for", "of", "in", "on",
                               "please", "all", "any", "each", "every",
                               "pull", "get", "give", "return", "list", "show", "find", "locate", "tell", "me", "their",
                               "table", "tables", "view", "views", "object", "objects",
                               "source", "sources", "dataset", "datasets", "sql", "database", "schema",
                               "field", "fields", "column", "columns", "name", "names", "code", "codes",
                               "description", "descriptions"
                              Return False
                          Case Else
                              Return Not IsSchemaLookupStopWord(lowered)
                      End Select
                  End Function).
            ToList()

        Return String.Join(" ", tokens).Trim()
    End Function

    ''' <summary>
    ''' Resolves tables named directly by the plan. A table qualifies when any of its normalized
    ''' aliases equals a normalized plan name, and results are sorted by key with no cap.
    ''' </summary>
    Friend Function ResolvePlanTables(catalog As ReportBuilderSchemaCatalog, plan As SchemaLookupRetrievalPlanPayload) As List(Of ReportBuilderSchemaTableMetadata)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse plan?.tableNames Is Nothing OrElse plan.tableNames.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        Dim planTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tableName In plan.tableNames
            AddTableLookupAlias(planTokens, tableName)
        Next
        ' If every plan name normalized to a short token or a stop word, nothing can match.
        If planTokens.Count = 0 Then Return New List(Of ReportBuilderSchemaTableMetadata)()

        Return catalog.Tables _
            .Where(Function(table)
                       If table Is Nothing Then Return False
                       Dim tableAliases = GetTableLookupAliases(table)
                       Return tableAliases.Any(Function(aliasValue) planTokens.Contains(aliasValue))
                   End Function).
            OrderBy(Function(table) table.Key, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Ranks tables against weighted lookup terms, using table-name aliases only. This is the
    ''' uncapped counterpart of CountTermTables.
    ''' </summary>
    Friend Function ResolveTermTables(catalog As ReportBuilderSchemaCatalog, lookupTerms As List(Of SchemaLookupTerm)) As List(Of ReportBuilderSchemaTableMetadata)
        Return ResolveTermTablesCore(catalog, lookupTerms)
    End Function

    Friend Function CountTermTables(catalog As ReportBuilderSchemaCatalog, lookupTerms As List(Of SchemaLookupTerm)) As Integer
        Return ResolveTermTablesCore(catalog, lookupTerms).Count
    End Function

    Private Function ResolveTermTablesCore(catalog As ReportBuilderSchemaCatalog, lookupTerms As List(Of SchemaLookupTerm)) As List(Of ReportBuilderSchemaTableMetadata)
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse lookupTerms Is Nothing OrElse lookupTerms.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        ' Terms with no variants, or whose text and variants are all stop words, are removed
        ' before scoring.
        Dim normalizedTerms = lookupTerms _
            .Where(Function(term) term IsNot Nothing AndAlso (If(term.Variants, New List(Of String)())).Count > 0) _
            .Where(Function(term) Not IsGenericSchemaLookupTerm(term)) _
            .ToList()
        If normalizedTerms.Count = 0 Then
            Return New List(Of ReportBuilderSchemaTableMetadata)()
        End If

        Dim requiredTerms = normalizedTerms.Where(Function(term) term.Required).ToList()
        Dim matchedTables As New List(Of Tuple(Of ReportBuilderSchemaTableMetadata, Integer))()
        For Each table In catalog.Tables.Where(Function(item) item IsNot Nothing)
            ' Each table is scored against one text profile built from all of its aliases joined
            ' by spaces.
            Dim tableProfile = ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(String.Join(" ", GetTableLookupAliases(table)))
            Dim score = 0
            Dim requiredMatchCount = 0
            For Each term In normalizedTerms
                ' A copy of the term is passed with its scope forced to "table_name", so the
                ' caller's term objects are left unchanged.
                Dim matchStrength = ReportBuilderSchemaLookupMatchingService.ResolveSchemaTermMatchStrength(New SchemaLookupTerm With {
                    .Term = term.Term,
                    .Variants = term.Variants,
                    .MatchScope = "table_name",
                    .Required = term.Required
                }, tableProfile)
                If matchStrength > 0 Then
                    score += matchStrength
                    If term.Required Then requiredMatchCount += 1
                End If
            Next
            ' When required terms exist, a table must match every one of them. For example, with
            ' two required terms a table matching only one is skipped whatever its score.
            If requiredTerms.Count > 0 AndAlso requiredMatchCount <> requiredTerms.Count Then
                Continue For
            End If
            ' When no term is required, the table must match at least one term with positive
            ' strength.
            If requiredTerms.Count = 0 AndAlso score <= 0 Then
                Continue For
            End If

            matchedTables.Add(Tuple.Create(table, score))
        Next

        ' Ordered by summed strength, highest first. Equal scores fall back to table key.
        Return matchedTables _
            .OrderByDescending(Function(item) item.Item2) _
            .ThenBy(Function(item) item.Item1.Key, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(item) item.Item1) _
            .ToList()
    End Function

    ''' <summary>
    ''' A term counts as generic when neither its text nor any variant carries a non-stop-word
    ''' value. A null term is treated as generic too.
    ''' </summary>
    Private Shared Function IsGenericSchemaLookupTerm(term As SchemaLookupTerm) As Boolean
        If term Is Nothing Then Return True

        Dim termText As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(term.Term) Then termText.Add(term.Term)
        For Each [variant] In If(term.Variants, New List(Of String)())
            If Not String.IsNullOrWhiteSpace([variant]) Then termText.Add([variant])
        Next

        Return termText.Count = 0 OrElse termText.All(Function(value) IsSchemaLookupStopWord(value))
    End Function

    ''' <summary>
    ''' Relationships are wanted when the plan flag is set or the retrieval mode is "relationships"
    ''' or "table_and_relationships". A null plan means no.
    ''' </summary>
    Friend Shared Function ShouldIncludeRelationships(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        If plan Is Nothing Then Return False

        Return plan.includeRelationships OrElse
               String.Equals(plan.retrievalMode, "relationships", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(plan.retrievalMode, "table_and_relationships", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' An explicit flag or a columns-bearing mode turns columns on. Otherwise columns are the
    ''' default only when relationships are not included, so a null plan with relationships off
    ''' still gets columns.
    ''' </summary>
    Friend Shared Function ShouldIncludeColumns(plan As SchemaLookupRetrievalPlanPayload, includeRelationships As Boolean) As Boolean
        If plan Is Nothing Then Return Not includeRelationships
        If plan.includeColumns Then Return True
        If String.Equals(plan.retrievalMode, "table_columns", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(plan.retrievalMode, "table_and_relationships", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return Not includeRelationships
    End Function

    Friend Shared Function RequestsTableNameResults(plan As SchemaLookupRetrievalPlanPayload) As Boolean
        Return String.Equals(If(plan?.requestedResultKind, ""), "table_names", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Loads the connection's stored join rules and keeps the enabled ones where either end names
    ''' one of the given tables. Preferred rules come first, and the list is capped by the
    ''' relationship limit.
    ''' </summary>
    Friend Function SelectJoinRulesForTables(connectionName As String, tables As IEnumerable(Of ReportBuilderSchemaTableMetadata)) As List(Of KnowledgeJoinRule)
        If String.IsNullOrWhiteSpace(connectionName) OrElse tables Is Nothing Then Return New List(Of KnowledgeJoinRule)()

        Dim tableAliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each table In tables.Where(Function(item) item IsNot Nothing)
            For Each aliasValue In GetTableLookupAliases(table)
                tableAliases.Add(aliasValue)
            Next
        Next

        ' Without any aliases from the supplied tables, no rule could touch them, so the profile
        ' is not loaded.
        If tableAliases.Count = 0 Then Return New List(Of KnowledgeJoinRule)()

        Try
            Dim profile = New ConnectionKnowledgeStore(connectionName).LoadProfile()
            ' OrderByDescending on the Boolean puts preferred rules first because False sorts
            ' before True. Ties are then ordered by the end that is one of the given tables, then
            ' from-table, to-table and from-column.
            Return If(profile?.JoinRules, New List(Of KnowledgeJoinRule)()) _
                .Where(Function(rule) rule IsNot Nothing AndAlso rule.IsEnabled AndAlso JoinRuleTouchesAnyTable(rule, tableAliases)) _
                .OrderByDescending(Function(rule) rule.IsPreferred) _
                .ThenBy(Function(rule) NormalizeJoinRuleTableSortKey(rule, tableAliases), StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(rule) rule.FromTable, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(rule) rule.ToTable, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(rule) rule.FromColumn, StringComparer.OrdinalIgnoreCase) _
                .Take(_maxRelationshipRules) _
                .ToList()
        Catch
            ' Any failure while loading or filtering the profile yields an empty list instead of
            ' propagating.
            Return New List(Of KnowledgeJoinRule)()
        End Try
    End Function

    ''' <summary>
    ''' Gathers every normalized name a table can be found by: key, normalized key, normalized tail
    ''' key, the last dotted segment of the key, and declared aliases. Duplicates are collapsed
    ''' ignoring case, and short or stop-word values are dropped by AddTableLookupAlias.
    ''' </summary>
    Friend Function GetTableLookupAliases(table As ReportBuilderSchemaTableMetadata) As List(Of String)
        Dim aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If table Is Nothing Then Return aliases.ToList()

        AddTableLookupAlias(aliases, table.Key)
        AddTableLookupAlias(aliases, table.NormalizedKey)
        AddTableLookupAlias(aliases, table.NormalizedTailKey)
        Dim keyParts = If(table.Key, "").Split("."c)
        If keyParts.Length > 0 Then
            AddTableLookupAlias(aliases, keyParts(keyParts.Length - 1))
        End If
        For Each aliasValue In If(table.Aliases, New List(Of String)())
            AddTableLookupAlias(aliases, aliasValue)
        Next

        Return aliases.ToList()
    End Function

    ''' <summary>
    ''' The length test uses the normalized form, but the cleaned original text is what gets stored.
    ''' Later matching can therefore still see casing and dots.
    ''' </summary>
    Private Shared Sub AddObjectLookupHint(hints As HashSet(Of String), value As String)
        If hints Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return
        Dim cleaned = CleanObjectLookupHint(value)
        Dim normalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(cleaned)
        If String.IsNullOrWhiteSpace(normalizedKey) Then normalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(cleaned)
        ' The six-character minimum keeps short words from becoming hints. Every hint source above
        ' passes through this check.
        If normalizedKey.Length < 6 OrElse IsSchemaLookupStopWord(normalizedKey) Then Return
        hints.Add(cleaned.Trim())
    End Sub

    ''' <summary>
    ''' Strips brackets, double quotes and backticks and collapses whitespace. For example,
    ''' "[dbo].[Orders]" becomes "dbo.Orders".
    ''' </summary>
    Private Shared Function CleanObjectLookupHint(value As String) As String
        Dim cleaned = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""

        cleaned = cleaned.Replace("[", "").Replace("]", "")
        cleaned = cleaned.Replace(Chr(34), "")
        cleaned = cleaned.Replace("`", "")
        Return Regex.Replace(cleaned, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Scores one hint against one table by trying every alias and keeping the highest confidence
    ''' and its reason. Returns Nothing when no alias scores above zero.
    ''' </summary>
    Private Function BuildObjectMatch(table As ReportBuilderSchemaTableMetadata, hint As String) As SchemaLookupObjectMatch
        If table Is Nothing OrElse String.IsNullOrWhiteSpace(hint) Then Return Nothing

        Dim normalizedHint = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(hint)
        Dim strippedHint = ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(hint)
        Dim hintParts = strippedHint.Split("."c).Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
        ' The tail is the last non-blank dotted part, so "dbo.CustomerOrders" is compared by its
        ' "CustomerOrders" part in the unqualified and compact checks.
        Dim hintTail = If(hintParts.Length = 0, normalizedHint, hintParts(hintParts.Length - 1))
        Dim compactHint = NormalizeSchemaObjectCompact(hintTail)
        If String.IsNullOrWhiteSpace(compactHint) Then Return Nothing

        Dim bestReason = ""
        Dim bestConfidence = 0
        For Each aliasValue In GetTableLookupAliases(table)
            Dim normalizedAlias = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(aliasValue)
            If String.IsNullOrWhiteSpace(normalizedAlias) Then normalizedAlias = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(aliasValue)
            Dim aliasParts = aliasValue.Split("."c).Select(Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
            Dim aliasTail = If(aliasParts.Length = 0, normalizedAlias, aliasParts(aliasParts.Length - 1))
            Dim compactAlias = NormalizeSchemaObjectCompact(aliasTail)
            Dim aliasConfidence = 0
            Dim aliasReason = ""

            ' Rungs are tried from strongest to weakest: full qualified name 100, bare name 98,
            ' equal after removing non-alphanumerics 94. Only if all fail are containment and edit
            ' distance tried.
            If String.Equals(normalizedAlias, normalizedHint, StringComparison.OrdinalIgnoreCase) Then
                aliasConfidence = 100
                aliasReason = "exact qualified object match"
            ElseIf String.Equals(aliasTail, hintTail, StringComparison.OrdinalIgnoreCase) Then
                aliasConfidence = 98
                aliasReason = "exact unqualified object match"
            ElseIf String.Equals(compactAlias, compactHint, StringComparison.OrdinalIgnoreCase) Then
                aliasConfidence = 94
                aliasReason = "underscore/case-insensitive object match"
            Else
                ' Containment and edit distance are tried only when both compact forms have at
                ' least eight characters, so short names cannot match loosely.
                If compactHint.Length >= 8 AndAlso compactAlias.Length >= 8 AndAlso (compactAlias.Contains(compactHint) OrElse compactHint.Contains(compactAlias)) Then
                    aliasConfidence = 84
                    aliasReason = "partial object-name match"
                ElseIf compactHint.Length >= 8 AndAlso compactAlias.Length >= 8 Then
                    Dim distance = ComputeLevenshteinDistance(compactHint, compactAlias)
                    Dim maxLength = Math.Max(compactHint.Length, compactAlias.Length)
                    ' The allowed distance is 12% of the longer length, rounded down, but never
                    ' less than 2. For "CUSTOMERADDRESS" against "CUSTOMERADRESS", the threshold
                    ' is max(2, 1) = 2 and the distance is 1, giving 82.
                    If distance <= Math.Max(2, CInt(Math.Floor(maxLength * 0.12))) Then
                        aliasConfidence = 82
                        aliasReason = "close object-name match"
                    End If
                End If
            End If

            ' The token score can lift any of the weaker rungs, so a multi-word abbreviated hint
            ' can beat a partial or close match on the same alias.
            Dim tokenConfidence = ResolveObjectTokenMatchConfidence(hint, aliasValue)
            If tokenConfidence > aliasConfidence Then
                aliasConfidence = tokenConfidence
                aliasReason = If(tokenConfidence >= 94, "object-name token match", "object-name token abbreviation match")
            End If

            If aliasConfidence > bestConfidence Then
                bestConfidence = aliasConfidence
                bestReason = aliasReason
            End If
        Next

        If bestConfidence <= 0 Then Return Nothing

        Return New SchemaLookupObjectMatch With {
            .Table = table,
            .Hint = hint,
            .Reason = bestReason,
            .Confidence = bestConfidence
        }
    End Function

    ''' <summary>
    ''' Every hint token must match some alias token, exactly or as an abbreviation, or the score is
    ''' 0. Extra alias tokens do not lower it. For example, "cust orders" against "CUSTOMER_ORDERS"
    ''' has one exact and one abbreviated token and scores 92.
    ''' </summary>
    Private Shared Function ResolveObjectTokenMatchConfidence(hint As String, aliasValue As String) As Integer
        Dim hintTokens = ExtractObjectNameTokens(hint)
        Dim aliasTokens = ExtractObjectNameTokens(aliasValue)
        If hintTokens.Count = 0 OrElse aliasTokens.Count = 0 Then Return 0

        Dim exactMatches = 0
        Dim abbreviationMatches = 0
        For Each hintToken In hintTokens
            If aliasTokens.Any(Function(aliasToken) ObjectTokensMatchExactly(hintToken, aliasToken)) Then
                exactMatches += 1
                Continue For
            End If

            If aliasTokens.Any(Function(aliasToken) ObjectTokensMatchByAbbreviation(hintToken, aliasToken)) Then
                abbreviationMatches += 1
                Continue For
            End If

            Return 0
        Next

        ' A single-token hint scores 90 when exact and 84 when abbreviated. Multi-token hints
        ' score 96 when all are exact and 92 otherwise.
        If hintTokens.Count = 1 Then
            Return If(exactMatches = 1, 90, 84)
        End If

        Return If(exactMatches = hintTokens.Count, 96, 92)
    End Function

    ''' <summary>
    ''' Splits at lower-to-upper case changes and at any non-alphanumeric, including underscores.
    ''' Tokens are normalized, must have at least three characters, must not be stop words, and are
    ''' de-duplicated.
    ''' </summary>
    Private Shared Function ExtractObjectNameTokens(value As String) As List(Of String)
        Return Regex.Matches(Regex.Replace(If(value, ""), "([a-z0-9])([A-Z])", "$1 $2"), "[A-Za-z][A-Za-z0-9]*").
            Cast(Of Match)().
            Select(Function(match) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Value)).
            Where(Function(token) token.Length >= 3 AndAlso Not IsSchemaLookupStopWord(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function ObjectTokensMatchExactly(left As String, right As String) As Boolean
        Dim leftNormalized = NormalizeComparableObjectToken(left)
        Dim rightNormalized = NormalizeComparableObjectToken(right)
        If String.IsNullOrWhiteSpace(leftNormalized) OrElse String.IsNullOrWhiteSpace(rightNormalized) Then Return False

        Return String.Equals(leftNormalized, rightNormalized, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Tokens of equal length never count as abbreviations; that case is left to the exact check.
    ''' </summary>
    Private Shared Function ObjectTokensMatchByAbbreviation(left As String, right As String) As Boolean
        Dim leftNormalized = NormalizeComparableObjectToken(left)
        Dim rightNormalized = NormalizeComparableObjectToken(right)
        If String.IsNullOrWhiteSpace(leftNormalized) OrElse String.IsNullOrWhiteSpace(rightNormalized) OrElse leftNormalized.Length = rightNormalized.Length Then Return False

        Dim shorter = If(leftNormalized.Length < rightNormalized.Length, leftNormalized, rightNormalized)
        Dim longer = If(leftNormalized.Length < rightNormalized.Length, rightNormalized, leftNormalized)
        Return IsAbbreviationToken(shorter, longer)
    End Function

    ''' <summary>
    ''' Singularizes tokens longer than four characters before comparison: "CATEGORIES" becomes
    ''' "CATEGORY" and "ORDERS" becomes "ORDER". Short tokens like "BUS" are left alone.
    ''' </summary>
    Private Shared Function NormalizeComparableObjectToken(value As String) As String
        Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If normalized.EndsWith("IES", StringComparison.OrdinalIgnoreCase) AndAlso normalized.Length > 4 Then
            Return normalized.Substring(0, normalized.Length - 3) & "Y"
        End If
        If normalized.EndsWith("S", StringComparison.OrdinalIgnoreCase) AndAlso normalized.Length > 4 Then
            Return normalized.Substring(0, normalized.Length - 1)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' True when the shorter token (3 to 6 characters) starts with the same character as the longer
    ''' one and its characters appear in the longer one in order. For example, "QTY" fits "QUANTITY"
    ''' at positions 0, 4 and 7.
    ''' </summary>
    Private Shared Function IsAbbreviationToken(shorter As String, longer As String) As Boolean
        If String.IsNullOrWhiteSpace(shorter) OrElse String.IsNullOrWhiteSpace(longer) OrElse shorter.Length < 3 OrElse shorter.Length > 6 OrElse longer.Length <= shorter.Length Then
            Return False
        End If

        If Not shorter(0).Equals(longer(0)) Then Return False

        Dim longerIndex = 0
        For Each ch In shorter
            Dim found = False
            ' The index only moves forward, so characters must appear in order. Each character of
            ' the longer token can be used once.
            While longerIndex < longer.Length
                If Char.ToUpperInvariant(longer(longerIndex)) = Char.ToUpperInvariant(ch) Then
                    found = True
                    longerIndex += 1
                    Exit While
                End If
                longerIndex += 1
            End While

            If Not found Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Keeps only A-Z and 0-9 from the normalized token, so underscores, spaces and dots are
    ''' dropped before comparison.
    ''' </summary>
    Private Shared Function NormalizeSchemaObjectCompact(value As String) As String
        Return Regex.Replace(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value), "[^A-Z0-9]+", "")
    End Function

    ''' <summary>
    ''' Standard edit distance with two rolling rows instead of a full matrix. For example, "KITTEN"
    ''' against "SITTING" gives 3.
    ''' </summary>
    Private Shared Function ComputeLevenshteinDistance(left As String, right As String) As Integer
        Dim source = If(left, "")
        Dim target = If(right, "")
        If source.Length = 0 Then Return target.Length
        If target.Length = 0 Then Return source.Length

        Dim previous(target.Length) As Integer
        Dim current(target.Length) As Integer
        For index = 0 To target.Length
            previous(index) = index
        Next

        For i = 1 To source.Length
            current(0) = i
            For j = 1 To target.Length
                Dim substitutionCost = If(source(i - 1) = target(j - 1), 0, 1)
                ' The minimum of insertion, deletion and substitution cost for this cell.
                current(j) = Math.Min(Math.Min(current(j - 1) + 1, previous(j) + 1), previous(j - 1) + substitutionCost)
            Next

            ' Swapping the rows reuses the arrays. After the last pass, the latest row is held in
            ' previous, which is why the answer is read from there.
            Dim swap = previous
            previous = current
            current = swap
        Next

        Return previous(target.Length)
    End Function

    ''' <summary>
    ''' True as soon as any of the table's lookup aliases is present in the request token set.
    ''' </summary>
    Private Function TableIsExplicitlyRequested(table As ReportBuilderSchemaTableMetadata, requestTokens As HashSet(Of String)) As Boolean
        If table Is Nothing OrElse requestTokens Is Nothing OrElse requestTokens.Count = 0 Then Return False
        For Each aliasValue In GetTableLookupAliases(table)
            If requestTokens.Contains(aliasValue) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Normalizes a value and keeps it only if it has at least three characters and is not a stop
    ''' word. Every table alias and plan name goes through this rule.
    ''' </summary>
    Private Shared Sub AddTableLookupAlias(aliases As HashSet(Of String), value As String)
        If aliases Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return
        Dim normalized = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If normalized.Length < 3 OrElse IsSchemaLookupStopWord(normalized) Then Return
        aliases.Add(normalized)
    End Sub

    ''' <summary>
    ''' A rule touches the tables when its from-table or to-table, normalized the same way as table
    ''' aliases, is one of them.
    ''' </summary>
    Private Shared Function JoinRuleTouchesAnyTable(rule As KnowledgeJoinRule, tableAliases As HashSet(Of String)) As Boolean
        If rule Is Nothing OrElse tableAliases Is Nothing OrElse tableAliases.Count = 0 Then Return False
        Return tableAliases.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(rule.FromTable)) OrElse
               tableAliases.Contains(ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(rule.ToTable))
    End Function

    ''' <summary>
    ''' Sorts rules by whichever end belongs to the given tables, preferring the from-table. The raw
    ''' table name is returned, not the normalized one.
    ''' </summary>
    Private Shared Function NormalizeJoinRuleTableSortKey(rule As KnowledgeJoinRule, tableAliases As HashSet(Of String)) As String
        If rule Is Nothing Then Return ""
        Dim normalizedFrom = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(rule.FromTable)
        Return If(tableAliases IsNot Nothing AndAlso tableAliases.Contains(normalizedFrom), rule.FromTable, rule.ToTable)
    End Function

    ''' <summary>
    ''' Delegates to the matching service so stop words are the same everywhere in this class.
    ''' </summary>
    Private Shared Function IsSchemaLookupStopWord(token As String) As Boolean
        Return ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(token)
    End Function

End Class
