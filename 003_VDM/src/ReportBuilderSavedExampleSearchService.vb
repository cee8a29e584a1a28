' Turns a connection profile's saved example reports and successful queries into searchable
' candidates, reads the latest chat turn to decide whether the user wants to list them, search
' them or find the ones that use a table, and then filters and ranks the candidates.
' BuildCandidates produces the data. IsListRequest, IsSearchRequest, BuildSearchText and
' ResolveTableUsageSearch read the request context. SearchCandidates and
' SearchTableUsageCandidates then filter and order the candidate list. Scoring works on tokens:
' text is normalized, split into tokens, lightly singularized and compared by exact, substring and
' one-edit matches, with bonus points for phrase hits and for text derived from identifiers. Text
' normalization, SQL projection and table extraction, and query descriptions come from an injected
' callbacks object, and each wrapper has a fallback when its callback is missing.
Option Compare Text
Option Strict On
Option Explicit On
Option Infer On

Imports System.Text.RegularExpressions

''' <summary>
''' The only state is the callbacks object. Null profiles, contexts and candidate lists lead to
''' empty results, "none" or False.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleSearchService

    ''' <summary>
    ''' Never Nothing after construction, so the wrappers at the bottom test individual delegates
    ''' without checking the object itself.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleSearchCallbacks

    Public Sub New(callbacks As ReportBuilderSavedExampleSearchCallbacks)
        ' A missing callbacks object is replaced with a default instance; each wrapper below has
        ' its own fallback for when its delegate is Nothing.
        _callbacks = If(callbacks, New ReportBuilderSavedExampleSearchCallbacks())
    End Sub

    ''' <summary>
    ''' Builds the combined list: every example report that has SQL, sorted by name, then at most 12
    ''' successful queries, and finally removes successful queries that duplicate an example.
    ''' </summary>
    Friend Function BuildCandidates(profile As ConnectionKnowledgeProfile) As List(Of SavedExampleQueryCandidate)
        Dim candidates As New List(Of SavedExampleQueryCandidate)()
        ' A null profile gives an empty list rather than an exception.
        If profile Is Nothing Then Return candidates

        ' Example reports without a SQL template are skipped. Sorting by name, with a null name
        ' sorted as empty, keeps the order stable across calls.
        For Each example In If(profile.ExampleReports, New List(Of KnowledgeExampleReport)()).
                Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)).
                OrderBy(Function(item) If(item.Name, ""), StringComparer.OrdinalIgnoreCase)
            ' Example reports get a fixed confidence of 1.0. At equal search scores,
            ' SearchCandidates still places successful queries before them, whatever their
            ' confidence. Aliases, expressions and tables are derived from the SQL template
            ' through the callbacks, so they are empty when those callbacks are missing.
            candidates.Add(New SavedExampleQueryCandidate() With {
                .SourceKind = "example_report",
                .Id = If(example.Id, ""),
                .Name = If(String.IsNullOrWhiteSpace(example.Name), "Example Report", example.Name.Trim()),
                .SourceViewName = If(example.SourceViewName, "").Trim(),
                .SourceFilePath = If(example.SourceFilePath, "").Trim(),
                .Description = BuildExampleCandidateDescription(example),
                .UserRequest = If(example.UserRequest, "").Trim(),
                .Sql = example.SqlTemplate.Trim(),
                .ResultColumns = BuildProjectionAliases(example.SqlTemplate),
                .OutputExpressions = BuildProjectionExpressions(example.SqlTemplate),
                .ReferencedTables = BuildReferencedTables(example.SqlTemplate),
                .ConfidenceScore = 1.0R,
                .FinishedReportDescription = If(example.FinishedReportDescription, "").Trim(),
                .FinishedReportXml = If(example.FinishedReportXml, "").Trim(),
                .VisualizeDescription = If(example.VisualizeDescription, "").Trim(),
                .VisualizeXml = If(example.VisualizeXml, "").Trim(),
                .EmbeddedExpressions = ConnectionKnowledgeStore.CloneEmbeddedExpressions(example.EmbeddedExpressions),
                .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(example.Parameters),
                .VariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(example.VariableFilters)
            })
        Next

        ' Disabled queries and queries without SQL are dropped. The rest are ranked by use count
        ' and then by last use, then grouped by shape signature. Grouping keeps first-seen order
        ' and First takes the highest-ranked member, so each shape contributes its most used
        ' query, and at most 12 shapes survive.
        For Each query In If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)()).
                Where(Function(item) item IsNot Nothing AndAlso Not item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.Sql)).
                OrderByDescending(Function(item) item.UseCount).
                ThenByDescending(Function(item) item.LastUsedAtUtc).
                GroupBy(Function(item) BuildSuccessfulQueryShapeSignature(item), StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                Take(12).
                ToList()
            ' Successful queries keep their stored result columns (trimmed, deduplicated, capped
            ' at 16) instead of aliases parsed from SQL. They carry their own confidence and
            ' promotion links, which the deduplication step reads.
            candidates.Add(New SavedExampleQueryCandidate() With {
                .SourceKind = "successful_query",
                .Id = If(query.Id, ""),
                .Name = BuildSuccessfulQueryCandidateName(query),
                .Description = BuildSuccessfulQueryDescription(query),
                .UserRequest = If(query.UserRequest, "").Trim(),
                .SearchPhrases = ConnectionKnowledgeStore.NormalizeKnowledgeSearchPhrases(query.SearchPhrases),
                .Sql = query.Sql.Trim(),
                .ResultColumns = (If(query.ResultColumns, New List(Of String)()).
                    Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                    Select(Function(item) item.Trim()).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    Take(16).
                    ToList()),
                .OutputExpressions = BuildProjectionExpressions(query.Sql),
                .ReferencedTables = BuildReferencedTables(query.Sql),
                .ResultRowCount = query.ResultRowCount,
                .ConfidenceScore = query.ConfidenceScore,
                .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(query.Parameters),
                .VariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(query.VariableFilters),
                .IsPromotedToExampleReport = query.IsPromotedToExampleReport,
                .PromotedExampleReportId = If(query.PromotedExampleReportId, "").Trim(),
                .PromotedExampleReportName = If(query.PromotedExampleReportName, "").Trim()
            })
        Next

        ' Deduplication runs last because it needs the ids, names and SQL of all example reports
        ' gathered above.
        Return DeduplicatePromotedCandidates(candidates)
    End Function

    ''' <summary>
    ''' Keeps every example report. A successful query is removed when it is flagged as promoted and
    ''' its target example is present, by id or by normalized name, or when its normalized SQL
    ''' equals that of any example.
    ''' </summary>
    Private Function DeduplicatePromotedCandidates(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        ' Null entries were already removed, and a single remaining item has nothing to duplicate,
        ' so it is returned as is.
        If candidateList.Count <= 1 Then Return candidateList

        ' The three lookup sets are case-insensitive and skip blank values, so a blank id, name or
        ' signature never produces a match.
        Dim exampleIds = New HashSet(Of String)(
            candidateList.
                Where(Function(candidate) IsExampleReportCandidate(candidate)).
                Select(Function(candidate) (If(candidate.Id, "")).Trim()).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)),
            StringComparer.OrdinalIgnoreCase)
        Dim exampleNames = New HashSet(Of String)(
            candidateList.
                Where(Function(candidate) IsExampleReportCandidate(candidate)).
                Select(Function(candidate) NormalizeCandidateName(candidate.Name)).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)),
            StringComparer.OrdinalIgnoreCase)
        Dim exampleSql = New HashSet(Of String)(
            candidateList.
                Where(Function(candidate) IsExampleReportCandidate(candidate)).
                Select(Function(candidate) NormalizeCandidateSql(candidate.Sql)).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)),
            StringComparer.OrdinalIgnoreCase)

        ' Input order is kept; duplicates are only skipped.
        Dim results As New List(Of SavedExampleQueryCandidate)()
        For Each candidate In candidateList
            If IsDuplicatePromotedSuccessfulQuery(candidate, exampleIds, exampleNames, exampleSql) Then
                Continue For
            End If
            results.Add(candidate)
        Next

        Return results
    End Function

    ''' <summary>
    ''' Only successful-query candidates can be duplicates; example reports always return False
    ''' here.
    ''' </summary>
    Private Shared Function IsDuplicatePromotedSuccessfulQuery(
        candidate As SavedExampleQueryCandidate,
        exampleIds As HashSet(Of String),
        exampleNames As HashSet(Of String),
        exampleSql As HashSet(Of String)) As Boolean

        ' A null candidate or any other source kind is kept.
        If candidate Is Nothing OrElse Not IsSuccessfulQueryCandidate(candidate) Then Return False

        ' The id and name checks apply only to queries flagged as promoted. The SQL check below
        ' applies to every successful query, promoted or not.
        If candidate.IsPromotedToExampleReport Then
            Dim promotedExampleId = (If(candidate.PromotedExampleReportId, "")).Trim()
            If Not String.IsNullOrWhiteSpace(promotedExampleId) AndAlso
               exampleIds IsNot Nothing AndAlso
               exampleIds.Contains(promotedExampleId) Then
                Return True
            End If

            Dim promotedName = NormalizeCandidateName(candidate.PromotedExampleReportName)
            If Not String.IsNullOrWhiteSpace(promotedName) AndAlso
               exampleNames IsNot Nothing AndAlso
               exampleNames.Contains(promotedName) Then
                Return True
            End If
        End If

        ' Both sides pass through the same signature normalization, so a query can match an
        ' example whose raw SQL text differs, as long as their signatures agree.
        Dim normalizedSql = NormalizeCandidateSql(candidate.Sql)
        Return Not String.IsNullOrWhiteSpace(normalizedSql) AndAlso
               exampleSql IsNot Nothing AndAlso
               exampleSql.Contains(normalizedSql)
    End Function

    ''' <summary>
    ''' Source kinds are compared case-insensitively against the two literals that BuildCandidates
    ''' assigns.
    ''' </summary>
    Private Shared Function IsExampleReportCandidate(candidate As SavedExampleQueryCandidate) As Boolean
        Return candidate IsNot Nothing AndAlso
               String.Equals(candidate.SourceKind, "example_report", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsSuccessfulQueryCandidate(candidate As SavedExampleQueryCandidate) As Boolean
        Return candidate IsNot Nothing AndAlso
               String.Equals(candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Trims, collapses whitespace runs to one space and lowercases, so 'Monthly  Denials ' and
    ''' 'monthly denials' compare equal. Blank input gives an empty string.
    ''' </summary>
    Private Shared Function NormalizeCandidateName(value As String) As String
        Dim normalized = (If(value, ""))
        normalized = normalized.Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""
        normalized = Regex.Replace(normalized, "\s+", " ")
        Return normalized.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' For deduplication, two SQL texts count as the same exactly when the knowledge store's
    ''' signature normalization makes them equal.
    ''' </summary>
    Private Shared Function NormalizeCandidateSql(value As String) As String
        Return ConnectionKnowledgeStore.NormalizeExampleSqlSignature(value)
    End Function

    ''' <summary>
    ''' Picks the first non-blank value, trimmed, from: description, finished-report description,
    ''' visualize description, user request. Returns empty when all four are blank.
    ''' </summary>
    Private Function BuildExampleCandidateDescription(example As KnowledgeExampleReport) As String
        If example Is Nothing Then Return ""
        For Each value In {
            If(example.Description, ""),
            If(example.FinishedReportDescription, ""),
            If(example.VisualizeDescription, ""),
            If(example.UserRequest, "")
        }
            Dim normalized = (If(value, "")).Trim()
            If Not String.IsNullOrWhiteSpace(normalized) Then Return normalized
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Alias names from the SQL projections, deduplicated case-insensitively in first-seen order
    ''' and capped at 16. The list is empty when the projection callback is missing.
    ''' </summary>
    Private Function BuildProjectionAliases(sql As String) As List(Of String)
        Return ExtractSqlProjections(sql).
            Select(Function(item) (If(item.AliasName, "")).Trim()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(16).
            ToList()
    End Function

    ''' <summary>
    ''' Same as the alias list but built from the projected expressions, with a cap of 24.
    ''' </summary>
    Private Function BuildProjectionExpressions(sql As String) As List(Of String)
        Return ExtractSqlProjections(sql).
            Select(Function(item) (If(item.Expression, "")).Trim()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(24).
            ToList()
    End Function

    ''' <summary>
    ''' Table references from the table-sequence callback, trimmed, deduplicated case-insensitively
    ''' and capped at 24.
    ''' </summary>
    Private Function BuildReferencedTables(sql As String) As List(Of String)
        Return ExtractSqlTableSequence(sql).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) item.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(24).
            ToList()
    End Function

    ''' <summary>
    ''' True when the user wants the whole list rather than a search. Checks run in order: a parsed
    ''' /example(s) command with no argument, a message ending in a bare /example(s), any other
    ''' /example(s) mention that yields no search text, and finally wording such as 'show the
    ''' available examples'.
    ''' </summary>
    Friend Function IsListRequest(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False

        ' Only a parsed, valid slash command is trusted here; otherwise the raw message text is
        ' examined below.
        If context.SlashCommand IsNot Nothing AndAlso
           context.SlashCommand.IsSlashCommand AndAlso
           context.SlashCommand.IsValid Then
            Dim commandName = (If(context.SlashCommand.CommandName, "")).Trim()
            If (String.Equals(commandName, "examples", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(commandName, "example", StringComparison.OrdinalIgnoreCase)) AndAlso
               String.IsNullOrWhiteSpace(context.SlashCommand.ArgumentText) Then
                ' Even without an argument, the command counts as a list only if BuildSearchText
                ' finds nothing. A search mode with stored search text therefore turns it into a
                ' search.
                Return String.IsNullOrWhiteSpace(BuildSearchText(context))
            End If
        End If

        Dim messageText = (If(context.LatestUserMessage, ""))
        messageText = messageText.Trim()
        ' Matches /example or /examples, preceded by the start or by whitespace, and followed
        ' either by the end or by whitespace and an argument.
        Dim slashMatch = Regex.Match(messageText, "(?i)(?:^|\s)/examples?(?:\s+(?<arg>.+))?$")
        ' '/examples' alone returns True; '/examples denials' returns False because the argument
        ' makes it a search.
        If slashMatch.Success Then Return String.IsNullOrWhiteSpace(slashMatch.Groups("arg").Value)

        ' Catches mentions the previous pattern rejects, such as '/examples, please', where
        ' punctuation follows the command. These count as a list only when no search text can be
        ' extracted.
        If Regex.IsMatch(messageText, "(?i)(?:^|\s)/examples?\b") AndAlso
           String.IsNullOrWhiteSpace(BuildSearchText(context)) Then
            Return True
        End If

        ' The latest message and the effective request are joined so that wording in either can
        ' signal a list. The .{0,80} gap allows up to 80 characters between the verb and the word
        ' examples, in either order.
        Dim requestText = NormalizeSearchText(String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest}))
        Return Regex.IsMatch(requestText, "\b(?:list|show|display|what|which|available|review|have|has|there|any)\b.{0,80}\b(?:examples|example queries|saved examples)\b|\b(?:examples|example queries|saved examples)\b.{0,80}\b(?:available|have|has|there|any|exist|exists)\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the raw text to search with. Boilerplate, command words and stop words are removed
    ''' afterwards by BuildSearchText.
    ''' </summary>
    Friend Function ExtractArgument(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""

        If context.SlashCommand IsNot Nothing AndAlso
           context.SlashCommand.IsSlashCommand AndAlso
           context.SlashCommand.IsValid Then
            Dim commandName = (If(context.SlashCommand.CommandName, "")).Trim()
            If String.Equals(commandName, "examples", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(commandName, "example", StringComparison.OrdinalIgnoreCase) Then
                ' Prefers the parsed argument. Otherwise it uses the message with the command
                ' token removed, so a bare '/examples' gives an empty string.
                Dim argument = (If(context.SlashCommand.ArgumentText, "")).Trim()
                If Not String.IsNullOrWhiteSpace(argument) Then Return argument
                Dim trailingText = Regex.Replace(If(context.LatestUserMessage, ""), "(?i)(?:^|\s)/examples?\b", " ").Trim()
                If Not String.IsNullOrWhiteSpace(trailingText) Then Return trailingText
                Return ""
            End If
        End If

        Dim messageText = (If(context.LatestUserMessage, ""))
        messageText = messageText.Trim()
        ' For an unparsed message, text after '/examples ' becomes the argument. Otherwise the
        ' whole message is returned, and the effective request is used only when the message is
        ' blank.
        Dim slashMatch = Regex.Match(messageText, "(?i)(?:^|\s)/examples?\s+(?<arg>.+)$")
        If slashMatch.Success Then Return slashMatch.Groups("arg").Value.Trim()
        If Regex.IsMatch(messageText, "(?i)(?:^|\s)/examples?\b") Then Return messageText
        If Not String.IsNullOrWhiteSpace(messageText) Then Return messageText
        Return (If(context.EffectiveUserRequest, "")).Trim()
    End Function

    ''' <summary>
    ''' Maps the mode to list, search or retrieve (trimmed and lowercased). Anything else, including
    ''' Nothing, maps to none.
    ''' </summary>
    Friend Function NormalizeMode(value As String) As String
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "list", "search", "retrieve"
                Return value.Trim().ToLowerInvariant()
            Case Else
                Return "none"
        End Select
    End Function

    ''' <summary>
    ''' True when the turn asks for examples matching some text. Blank search text returns False. So
    ''' does a reply that picks an item by number, checked first, so that choosing from a shown list
    ''' is not read as a new search.
    ''' </summary>
    Friend Function IsSearchRequest(context As ReportBuilderRequestContext, searchText As String) As Boolean
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(searchText) Then Return False

        Dim messageText = (If(context.LatestUserMessage, ""))
        messageText = messageText.Trim()
        ' The first pattern matches a message that is only a one- or two-digit number, optionally
        ' with '#' or 'number'. The second matches verbs like use or open followed within 20
        ' characters by such a number, e.g. 'use 3' or 'open #12'. The (?<!\d) lookbehind stops it
        ' from matching the tail of a longer number.
        If Regex.IsMatch(messageText, "^\s*(?:#|number\s*)?\d{1,2}\s*$", RegexOptions.IgnoreCase) OrElse
           Regex.IsMatch(messageText, "\b(?:query|pull|use|select|choose|open)\b.{0,20}(?:#|number\s*)?(?<!\d)\d{1,2}\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        If context.SlashCommand IsNot Nothing AndAlso
           context.SlashCommand.IsSlashCommand AndAlso
           context.SlashCommand.IsValid Then
            Dim commandName = (If(context.SlashCommand.CommandName, "")).Trim()
            If String.Equals(commandName, "examples", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(commandName, "example", StringComparison.OrdinalIgnoreCase) Then
                ' A parsed /example(s) command decides on its own: it is a search exactly when it
                ' carries an argument.
                Return Not String.IsNullOrWhiteSpace(context.SlashCommand.ArgumentText)
            End If
        End If

        ' A typed /example(s) followed by a non-space token is a search even when no command was
        ' parsed.
        If Regex.IsMatch(messageText, "(?i)(?:^|\s)/examples?\s+\S+") Then Return True

        Dim requestText = NormalizeSearchText(String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest}))
        ' This pattern is broader than the list pattern in IsListRequest. It also accepts the
        ' singular 'example' and trailing words such as 'for' and 'with', so 'examples for
        ' denials' qualifies.
        Return Regex.IsMatch(requestText, "\b(?:search|find|show|list|pull|retrieve|available|have|has|matching|matches|associated|related)\b.{0,80}\b(?:examples|example|saved examples|example queries)\b|\b(?:examples|example|saved examples|example queries)\b.{0,80}\b(?:search|find|show|list|pull|retrieve|available|matching|matches|associated|related|for|with)\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Produces the cleaned text used for scoring, or an empty string when the turn only asks for a
    ''' list. The steps below remove command tokens, the connection name, naming and correction
    ''' phrases, profile references and filler words, so that topic words remain.
    ''' </summary>
    Friend Function BuildSearchText(context As ReportBuilderRequestContext) As String
        Dim mode = NormalizeMode(If(context?.SavedExampleMode, ""))
        ' A search mode with stored search text wins over anything in the message.
        If String.Equals(mode, "search", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(context?.SavedExampleSearchText) Then
            Return NormalizeSearchCriterion(context.SavedExampleSearchText)
        End If
        ' List mode gives no search text unless the slash command carries an explicit argument.
        If String.Equals(mode, "list", StringComparison.OrdinalIgnoreCase) AndAlso Not HasExplicitSavedExampleSlashArgument(context) Then
            Return ""
        End If

        ' Boilerplate is stripped before the checks, so a message made only of labels counts as
        ' empty.
        Dim searchText = ExtractArgument(context)
        searchText = StripSavedExampleRequestBoilerplate(searchText)
        If String.IsNullOrWhiteSpace(searchText) Then Return ""

        ' Removes any /example(s) token still present in the argument.
        searchText = Regex.Replace(searchText, "(?i)(?:^|\s)/examples?\b", " ")
        ' The connection's own name is removed as a whole word. It is escaped so any special
        ' characters in the name are matched literally.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.ConnectionName) Then
            searchText = Regex.Replace(searchText, $"\b{Regex.Escape(context.ConnectionName.Trim())}\b", " ", RegexOptions.IgnoreCase)
        End If
        ' Drops naming clauses such as 'I called claims_v2', together with the name that follows.
        searchText = Regex.Replace(searchText, "(?i)\b(?:i|we|you)?\s*(?:call|called|name|named)\s+[A-Za-z0-9_\-\.]+\b", " ")
        ' Drops a word followed by a correction marker, so 'denials, sorry, appeals' keeps only
        ' 'appeals'.
        searchText = Regex.Replace(searchText, "(?i)\b[A-Za-z0-9_\-]+\b\s*,?\s*(?:excuse\s+me|sorry|i\s+mean|rather)\s*,?", " ")
        ' Removes phrases that refer to the connection or profile itself, such as 'for this
        ' connection profile' or 'in my profile'.
        searchText = Regex.Replace(searchText, "(?i)\b(?:(?:for|in|on|within|from)\s+)?(?:this|the|current|active|same|my|our)?\s*(?:connection\s+profile|profile|connection)\b", " ")
        ' Removes words naming what is being searched: examples, saved examples, example queries
        ' and successful queries.
        searchText = Regex.Replace(searchText, "(?i)\b(?:saved\s+)?examples?\b|\bexample\s+queries\b|\bsuccessful\s+queries\b|\bsuccessful\s+query\s+patterns\b", " ")
        ' Removes a fixed list of filler and command words as whole words. Each removal leaves a
        ' space, which a later step collapses.
        searchText = Regex.Replace(searchText, "(?i)\b(?:about|active|all|am|and|any|are|associated|available|be|been|being|call|called|can|chat|choose|connection|contain|contains|containing|could|current|did|do|does|excuse|find|fine|for|from|get|grab|has|have|i|in|into|is|list|load|look|match|matches|matching|me|my|name|named|on|one|open|option|options|or|our|please|profile|profiles|pull|queries|query|reflect|reflects|related|report|reports|retrieve|review|same|saved|search|select|show|so|stored|successful|take|that|the|there|these|they|this|those|to|use|visible|was|we|were|what|which|with|within|would|you|include|includes|including)\b", " ")
        ' Rewrites the misspelling 'dispostion' so it can match 'disposition' in candidate text.
        searchText = Regex.Replace(searchText, "(?i)\bdispostion\b", "disposition")
        ' Collapses whitespace and trims spaces and punctuation from both ends.
        searchText = Regex.Replace(searchText, "\s+", " ").Trim(" "c, "."c, "?"c, ":"c, ","c, ";"c, "-"c)
        ' A final pass through NormalizeSearchCriterion applies its own word removals to the
        ' cleaned text.
        Return NormalizeSearchCriterion(searchText)
    End Function

    ''' <summary>
    ''' True only for a parsed, valid /example or /examples command with a non-blank argument.
    ''' BuildSearchText uses this so that list mode gives way to an explicit argument.
    ''' </summary>
    Private Shared Function HasExplicitSavedExampleSlashArgument(context As ReportBuilderRequestContext) As Boolean
        If context?.SlashCommand Is Nothing OrElse
           Not context.SlashCommand.IsSlashCommand OrElse
           Not context.SlashCommand.IsValid Then
            Return False
        End If

        Dim commandName = (If(context.SlashCommand.CommandName, "")).Trim()
        If Not String.Equals(commandName, "examples", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(commandName, "example", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(context.SlashCommand.ArgumentText)
    End Function

    ''' <summary>
    ''' Removes labeled prefixes and [[REPORTBUILDER_...]] markers from request text, then collapses
    ''' whitespace.
    ''' </summary>
    Private Shared Function StripSavedExampleRequestBoilerplate(value As String) As String
        Dim normalized = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        ' The longer label is removed first. If the shorter pattern ran first, it would leave 'for
        ' exact parameter values' behind.
        normalized = Regex.Replace(normalized, "(?i)\bOriginal\s+spoken\s+user\s+request\s+for\s+exact\s+parameter\s+values\b\s*:?", " ")
        normalized = Regex.Replace(normalized, "(?i)\bOriginal\s+spoken\s+user\s+request\b\s*:?", " ")
        normalized = Regex.Replace(normalized, "(?i)\bWorkflow\s+request\b\s*:?", " ")
        normalized = Regex.Replace(normalized, "\[\[REPORTBUILDER_[^\]]+\]\]", " ", RegexOptions.IgnoreCase)
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        Return normalized
    End Function

    ''' <summary>
    ''' Cleans one search criterion. A criterion that is only a command verb, such as 'show',
    ''' becomes an empty string, which callers treat as no criterion.
    ''' </summary>
    Friend Function NormalizeSearchCriterion(value As String) As String
        Dim searchText = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(searchText) Then Return ""

        searchText = Regex.Replace(searchText, "(?i)\bdispostion\b", "disposition")
        ' Removes 'associated with' and 'related with', with an optional leading 'all'.
        searchText = Regex.Replace(searchText, "(?i)\b(?:all\s+)?(?:associated|related)\s+with\b", " ")
        ' Anchored to the whole string, so 'show' alone is blanked while 'show denials' keeps its
        ' topic word.
        searchText = Regex.Replace(searchText, "(?i)^\s*(?:retrieve|review|pull|load|open|use|select|show|get)\s*$", " ")
        ' A second, shorter stop-word list, applied as well to criteria that did not come through
        ' BuildSearchText.
        searchText = Regex.Replace(searchText, "(?i)\b(?:a|an|any|available|connection|current|example|examples|excuse|me|option|options|or|profile|profiles|query|queries|reflect|reflects|related|report|reports|review|saved|show|successful|that|visible)\b", " ")
        searchText = Regex.Replace(searchText, "\s+", " ").Trim(" "c, "."c, "?"c, ":"c, ","c, ";"c, "-"c)
        Return searchText
    End Function

    ''' <summary>
    ''' Blank search text returns all candidates in their given order. Text that normalizes to no
    ''' criteria returns none. Otherwise candidates with a positive score are kept and ordered.
    ''' </summary>
    Friend Function SearchCandidates(searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If String.IsNullOrWhiteSpace(searchText) Then
            Return If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        End If

        Dim searchCriteria = BuildSearchCriteria(searchText)
        If searchCriteria.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If

        Dim scoredCandidates As New List(Of SavedExampleSearchMatch)()
        For Each candidate In If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())
            Dim score = ScoreSearchCandidate(searchCriteria, candidate)
            ' Candidates scoring zero against every criterion are left out entirely.
            If score > 0 Then
                scoredCandidates.Add(New SavedExampleSearchMatch With {
                    .Candidate = candidate,
                    .Score = score
                })
            End If
        Next

        ' Ordered by score, then successful queries ahead of example reports, then by confidence.
        ' The LINQ sort is stable, so full ties keep their order from BuildCandidates.
        Return scoredCandidates.
            OrderByDescending(Function(match) match.Score).
            ThenByDescending(Function(match) If(match.Candidate IsNot Nothing AndAlso String.Equals(match.Candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase), 1, 0)).
            ThenByDescending(Function(match) If(match.Candidate IsNot Nothing, match.Candidate.ConfidenceScore, 0.0R)).
            Select(Function(match) match.Candidate).
            ToList()
    End Function

    ''' <summary>
    ''' Splits the text on semicolons and line breaks into separate criteria, so 'denials; appeals'
    ''' gives two. Each part is normalized, blanks and case-insensitive duplicates are dropped, and
    ''' at most 16 are kept.
    ''' </summary>
    Private Function BuildSearchCriteria(searchText As String) As List(Of String)
        Dim normalizedSearchText = (If(searchText, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedSearchText) Then Return New List(Of String)()

        Dim criteria = Regex.Split(normalizedSearchText, "[;\r\n]+").
            Select(Function(part) NormalizeSearchCriterion(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(16).
            ToList()

        ' If every part normalized away, the whole text is normalized once more as a single
        ' criterion, which may still come out empty.
        If criteria.Count > 0 Then Return criteria

        Dim normalizedCriterion = NormalizeSearchCriterion(normalizedSearchText)
        If String.IsNullOrWhiteSpace(normalizedCriterion) Then Return New List(Of String)()
        Return New List(Of String)({normalizedCriterion})
    End Function

    ''' <summary>
    ''' Combines per-criterion scores: the best single score plus 8 for each additional matching
    ''' criterion, at most four extra.
    ''' </summary>
    Private Function ScoreSearchCandidate(searchCriteria As IEnumerable(Of String), candidate As SavedExampleQueryCandidate) As Integer
        If candidate Is Nothing Then Return 0

        Dim bestScore = 0
        Dim matchingCriteria = 0
        For Each criterion In If(searchCriteria, Enumerable.Empty(Of String)())
            Dim score = ScoreSearchCandidate(criterion, candidate)
            If score > 0 Then
                matchingCriteria += 1
                bestScore = Math.Max(bestScore, score)
            End If
        Next

        If bestScore <= 0 Then Return 0
        ' A best score of 60 with three matching criteria gives 60 + 2 * 8 = 76. Seven matching
        ' criteria reach the cap and add 32.
        Return bestScore + (Math.Min(Math.Max(0, matchingCriteria - 1), 4) * 8)
    End Function

    ''' <summary>
    ''' Decides whether the turn asks which examples use a particular table, and if so which table
    ''' names to search for. Intent comes from usage wording near 'table', 'object' or 'view', or
    ''' from any table-like name in the request.
    ''' </summary>
    Friend Function ResolveTableUsageSearch(context As ReportBuilderRequestContext,
                                            searchText As String) As SavedExampleTableUsageResolution
        Dim result As New SavedExampleTableUsageResolution()
        If context Is Nothing Then Return result
        If String.IsNullOrWhiteSpace(searchText) AndAlso
           String.IsNullOrWhiteSpace(context.LatestUserMessage) AndAlso
           String.IsNullOrWhiteSpace(context.EffectiveUserRequest) Then
            Return result
        End If

        ' Sources are tried in order: search text, latest message, effective request. The first
        ' that yields any reference wins. Unqualified underscore names such as claim_line are
        ' accepted here.
        Dim explicitTables = ExtractTableReferences(searchText, allowUnqualified:=True)
        If explicitTables.Count = 0 Then
            explicitTables = ExtractTableReferences(context.LatestUserMessage, allowUnqualified:=True)
        End If
        If explicitTables.Count = 0 Then
            explicitTables = ExtractTableReferences(context.EffectiveUserRequest, allowUnqualified:=True)
        End If
        Dim requestText = NormalizeSearchText(String.Join(" ", {context.LatestUserMessage, context.EffectiveUserRequest}))
        Dim tableUsageIntent = Regex.IsMatch(requestText,
                                             "\b(?:use|uses|using|reference|references|referencing)\b.{0,80}\b(?:table|object|view)\b",
                                             RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(requestText,
                          "\b(?:table|object|view)\b.{0,80}\b(?:use|uses|using|reference|references|referencing)\b",
                          RegexOptions.IgnoreCase)
        ' A detected table name alone makes this a table-usage search, even without usage wording.
        result.IsTableUsageSearch = tableUsageIntent OrElse explicitTables.Count > 0
        If Not result.IsTableUsageSearch Then Return result

        ' Tables declared in the context's evidence needs take priority over names found in the
        ' text.
        Dim tableEvidenceTables = If(context.DeclaredEvidenceNeeds?.Tables, New List(Of String)()).
            Where(Function(tableName) Not String.IsNullOrWhiteSpace(tableName)).
            Select(Function(tableName) tableName.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        If tableEvidenceTables.Count > 0 Then
            For Each tableName In tableEvidenceTables
                AddTableSearchTarget(result.Targets, tableName)
            Next

            ' Names found in the text are added alongside the evidence tables unless the search
            ' text uses a pronoun such as 'that table' or 'it'. In that case only the evidence
            ' tables are used.
            If Not IsPronounTableReference(searchText) Then
                For Each tableName In explicitTables
                    AddTableSearchTarget(result.Targets, tableName)
                Next
            End If

            ' AddTableSearchTarget can reject every evidence name. In that case the text-based and
            ' recent-context branches below still get a chance.
            If result.Targets.Count > 0 Then
                ' The display text names the first evidence table, even when names from the text
                ' were added too.
                result.DisplaySearchText = tableEvidenceTables.First()
                result.TargetSource = "intent_evidence_tables"
                Return result
            End If
        End If

        ' This pronoun check reads only the search text. The clarification check below reads all
        ' three texts.
        If explicitTables.Count > 0 AndAlso Not IsPronounTableReference(searchText) Then
            For Each tableName In explicitTables
                AddTableSearchTarget(result.Targets, tableName)
            Next
            result.DisplaySearchText = explicitTables.First()
            result.TargetSource = "request_text"
            Return result
        End If

        ' With no usable names from the text, recent context decides, and a single recent table is
        ' used directly.
        Dim recentTables = ResolveRecentTableReferences(context)
        If recentTables.Count = 1 Then
            AddTableSearchTarget(result.Targets, recentTables(0))
            result.DisplaySearchText = recentTables(0)
            result.TargetSource = "recent_context"
            Return result
        End If

        ' Several recent tables plus a pronoun is ambiguous. No targets are set, and the candidate
        ' tables are returned so the caller can ask which one is meant.
        If recentTables.Count > 1 AndAlso
           IsPronounTableReference(String.Join(" ", {searchText, context.LatestUserMessage, context.EffectiveUserRequest})) Then
            result.RequiresClarification = True
            result.CandidateTables = recentTables
            Return result
        End If

        ' Last resort: names skipped earlier because of a pronoun in the search text are used
        ' after all.
        For Each tableName In explicitTables
            AddTableSearchTarget(result.Targets, tableName)
        Next
        If result.Targets.Count > 0 Then
            result.DisplaySearchText = explicitTables.First()
            result.TargetSource = "request_text"
        Else
            ' With no target at all, the result stops claiming a table-usage search, so callers
            ' fall back to other handling.
            result.IsTableUsageSearch = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns candidates whose SQL references any target table, successful queries first and then
    ''' by confidence.
    ''' </summary>
    Friend Function SearchTableUsageCandidates(targets As HashSet(Of String),
                                               candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If targets Is Nothing OrElse targets.Count = 0 Then Return New List(Of SavedExampleQueryCandidate)()

        Dim candidateList = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).ToList()
        Dim exactMatches = candidateList.
            Where(Function(candidate) CandidateUsesTable(candidate, targets)).
            OrderByDescending(Function(candidate) If(String.Equals(candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase), 1, 0)).
            ThenByDescending(Function(candidate) candidate.ConfidenceScore).
            ToList()
        ' Near matches, which differ by one character, are tried only when there is no exact
        ' match, so typo matches never mix with exact hits.
        If exactMatches.Count > 0 Then Return exactMatches

        Return candidateList.
            Where(Function(candidate) CandidateUsesNearTable(candidate, targets)).
            OrderByDescending(Function(candidate) If(String.Equals(candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase), 1, 0)).
            ThenByDescending(Function(candidate) candidate.ConfidenceScore).
            ToList()
    End Function

    ''' <summary>
    ''' Splits normalized text into tokens of at least two characters, singularizes them and removes
    ''' stop words, returning a case-insensitive set.
    ''' </summary>
    Friend Function ExtractSearchTokens(text As String) As HashSet(Of String)
        Dim normalized = NormalizeSearchText(text)
        Dim stopWords = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "about", "and", "available", "can", "choose", "code", "codes", "could", "does", "example", "examples",
            "contain", "contains", "containing", "filter", "filters", "find", "for", "has", "have", "include", "includes", "including",
            "list", "match", "matches", "matching", "or", "please", "pull", "queries", "query", "report", "reports",
            "saved", "search", "select", "show", "successful", "table", "that", "use", "view", "object", "with", "would"
        }
        ' Stop words are checked after singularizing, so 'codes' becomes 'code' and is removed.
        Dim tokens = Regex.Matches(normalized, "\b[A-Za-z0-9_]{2,}\b").
                Cast(Of Match)().
                Select(Function(match) NormalizeSearchToken(match.Value)).
                Where(Function(token) Not stopWords.Contains(token))
        Return New HashSet(Of String)(tokens, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Light singularizing for tokens longer than four characters: 'categories' becomes 'category'
    ''' and 'claims' becomes 'claim'. Words ending in 'ss' or 'status' keep their s, and short words
    ''' like 'days' are unchanged. The output is lowercase.
    ''' </summary>
    Private Shared Function NormalizeSearchToken(value As String) As String
        Dim normalized = (If(value, "")).Trim().ToLowerInvariant()
        If normalized.EndsWith("ies", StringComparison.OrdinalIgnoreCase) AndAlso normalized.Length > 4 Then
            Return normalized.Substring(0, normalized.Length - 3) & "y"
        End If
        If normalized.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso
           normalized.Length > 4 AndAlso
           Not normalized.EndsWith("ss", StringComparison.OrdinalIgnoreCase) AndAlso
           Not normalized.EndsWith("status", StringComparison.OrdinalIgnoreCase) Then
            Return normalized.Substring(0, normalized.Length - 1)
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Names a successful query with the first usable value among title, description and output
    ''' summary.
    ''' </summary>
    Private Function BuildSuccessfulQueryCandidateName(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return "Successful query pattern"
        For Each value In {query.Title, query.Description, query.OutputSummary}
            Dim normalized = (If(value, "")).Trim()
            If IsUsableSuccessfulQueryCandidateName(normalized) Then Return normalized
        Next
        Dim labels = If(query.ResultColumns, New List(Of String)()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) item.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Falls back to the distinct result columns, e.g. 'Query with MemberId, ClaimCount', and
        ' then to a generic label.
        If labels.Count > 0 Then Return "Query with " & String.Join(", ", labels)
        Return "Successful query pattern"
    End Function

    ''' <summary>
    ''' Rejects text shorter than four characters after normalization.
    ''' </summary>
    Private Function IsUsableSuccessfulQueryCandidateName(value As String) As Boolean
        Dim normalized = NormalizeSearchText(value)
        If String.IsNullOrWhiteSpace(normalized) OrElse normalized.Length < 4 Then Return False
        ' Rejects text containing workflow words such as fixed, retry or validated, so a note like
        ' 'Retry with sorting fixed' is not used as a name.
        If Regex.IsMatch(normalized,
                         "\b(?:approved|approval|current|fix|fixed|kept|removed|requested|retry|rerun|successful|validated|worked)\b",
                         RegexOptions.IgnoreCase) Then
            Return False
        End If
        ' Rejects text that starts with a command verb or a pointer word, such as sort, show,
        ' update or that.
        If Regex.IsMatch(normalized,
                         "^(?:sort|test|fix|retry|rerun|change|modify|update|remove|add|keep|use|run|pull|show|that|this)\b",
                         RegexOptions.IgnoreCase) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects recently mentioned qualified table names, at most 12, deduplicated by normalized
    ''' reference with the first spelling kept.
    ''' </summary>
    Private Function ResolveRecentTableReferences(context As ReportBuilderRequestContext) As List(Of String)
        Dim results As New List(Of String)()
        If context Is Nothing Then Return results

        ' Tables in the prior assistant message win outright; older context is ignored when any
        ' are found.
        Dim priorAssistantTables = ExtractTableReferences(context.PriorAssistantMessage, allowUnqualified:=False)
        If priorAssistantTables.Count > 0 Then
            Return priorAssistantTables.
                Where(Function(tableName) Not String.IsNullOrWhiteSpace(tableName)).
                GroupBy(Function(tableName) NormalizeSqlObjectReference(tableName), StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                Take(12).
                ToList()
        End If

        ' Resolved scope entries are ordered newest first, by request revision and then by update
        ' time, with a missing time treated as the earliest.
        If context.WorkingContext?.ResolvedTableScope IsNot Nothing Then
            results.AddRange(context.WorkingContext.ResolvedTableScope.
                Where(Function(scope) scope IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(scope.TableKey)).
                OrderByDescending(Function(scope) scope.SourceRequestRevision).
                ThenByDescending(Function(scope) If(scope.UpdatedAtUtc, Date.MinValue)).
                Select(Function(scope) scope.TableKey.Trim()))
        End If

        ' Transcript tables come after scope tables, so scope entries survive deduplication and
        ' the cap of 12 first.
        results.AddRange(ExtractTableReferences(context.ConversationTranscript, allowUnqualified:=False))
        Return results.
            Where(Function(tableName) Not String.IsNullOrWhiteSpace(tableName)).
            GroupBy(Function(tableName) NormalizeSqlObjectReference(tableName), StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            Take(12).
            ToList()
    End Function

    ''' <summary>
    ''' Finds table names in free text. Results are deduplicated by normalized reference, keeping
    ''' the first spelling found.
    ''' </summary>
    Private Function ExtractTableReferences(text As String, allowUnqualified As Boolean) As List(Of String)
        Dim results As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return results

        ' Matches two or more dotted identifier parts, each optionally in square brackets, such as
        ' [dbo].[Claims] or Warehouse.dbo.Claims.
        For Each match As Match In Regex.Matches(text, "(?i)(?:\[?[A-Za-z][A-Za-z0-9_]*\]?\.)+\[?[A-Za-z][A-Za-z0-9_]*\]?")
            Dim value = match.Value.Trim()
            Dim parts = NormalizeSqlObjectReference(value).Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 2 Then Continue For
            ' Two parts with a schema-like first part are kept as written, e.g. 'dbo.Claims'.
            ' Three or more parts with a schema-like second-to-last part keep schema and table in
            ' lowercase, so 'Warehouse.dbo.Claims' gives 'dbo.claims'. Otherwise the
            ' second-to-last part is kept, so 'claim_header.member_id' gives 'claim_header'.
            If parts.Length = 2 AndAlso IsLikelySqlSchemaName(parts(0)) Then
                results.Add(value)
            ElseIf parts.Length >= 3 AndAlso IsLikelySqlSchemaName(parts(parts.Length - 2)) Then
                results.Add($"{parts(parts.Length - 2)}.{parts(parts.Length - 1)}")
            Else
                results.Add(parts(parts.Length - 2))
            End If
        Next

        If allowUnqualified Then
            ' Unqualified names must contain an underscore to match, e.g. claim_line, and must
            ' still pass IsUsableTableSearchTarget.
            For Each match As Match In Regex.Matches(text, "(?i)\b[A-Za-z][A-Za-z0-9_]*_[A-Za-z0-9_]*(?:_[A-Za-z0-9_]+)*\b")
                Dim value = match.Value.Trim()
                If IsUsableTableSearchTarget(value) Then
                    results.Add(value)
                End If
            Next
        End If

        Return results.
            Where(Function(tableName) Not String.IsNullOrWhiteSpace(tableName)).
            GroupBy(Function(tableName) NormalizeSqlObjectReference(tableName), StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' dbo, sys and information_schema always count. Any other name counts when it has at most 16
    ''' characters and no underscore, which also covers one-letter names.
    ''' </summary>
    Private Function IsLikelySqlSchemaName(value As String) As Boolean
        Dim normalized = NormalizeSqlObjectReference(value)
        If String.IsNullOrWhiteSpace(normalized) Then Return False
        Select Case normalized
            Case "dbo", "sys", "information_schema"
                Return True
            Case Else
                Return normalized.Length <= 16 AndAlso Not normalized.Contains("_")
        End Select
    End Function

    ''' <summary>
    ''' True for phrases like 'that table', 'the same view' or 'the one', and for a standalone 'it'.
    ''' </summary>
    Private Function IsPronounTableReference(text As String) As Boolean
        Dim normalized = NormalizeSearchText(text)
        If String.IsNullOrWhiteSpace(normalized) Then Return False
        Return Regex.IsMatch(normalized,
                             "\b(?:this|that|same|current|previous|prior|identified|found)\s+(?:table|object|view|one)\b|\b(?:the\s+)?one\b|\bit\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Adds normalized target names to the set. A plain name that includes a generic word such as
    ''' 'table' is reduced to its other words joined by underscores: 'PatientVisit table' becomes
    ''' 'patient_visit'.
    ''' </summary>
    Private Sub AddTableSearchTarget(targets As HashSet(Of String), value As String)
        If targets Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return
        Dim normalized = (If(value, "")).Trim()
        If normalized.IndexOfAny({"_"c, "."c, "["c, "]"c}) < 0 Then
            Dim rawComponents = SplitIdentifierComponents(normalized)
            Dim usefulComponents = rawComponents.
                Where(Function(component) Not IsGenericSqlObjectLabel(component)).
                ToList()
            ' If the name has no generic word, or has only generic words, this shortcut is skipped
            ' and the full-reference path below is used.
            If usefulComponents.Count > 0 AndAlso usefulComponents.Count < rawComponents.Count Then
                Dim compoundValue = String.Join("_", usefulComponents)
                If Not IsUsableConceptualTableTarget(compoundValue) Then Return
                targets.Add(NormalizeSqlObjectReference(compoundValue))
                Return
            End If
        End If
        ' Both the full reference and its last part are added when usable, so 'dbo.Claim_Line'
        ' adds 'dbo.claim_line' and 'claim_line'.
        Dim fullReference = NormalizeSqlObjectReference(value)
        If IsUsableTableSearchTarget(fullReference) Then targets.Add(fullReference)
        Dim tail = ResolveSqlObjectReferenceTail(fullReference)
        If IsUsableTableSearchTarget(tail) Then targets.Add(tail)
    End Sub

    ''' <summary>
    ''' Bare generic words for database objects, singular or plural.
    ''' </summary>
    Private Shared Function IsGenericSqlObjectLabel(value As String) As Boolean
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "table", "tables", "object", "objects", "view", "views"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Accepts names of at least four characters that start with a letter and contain only letters,
    ''' digits and underscores, excluding the generic labels.
    ''' </summary>
    Private Shared Function IsUsableConceptualTableTarget(value As String) As Boolean
        Dim normalized = NormalizeSqlObjectReference(value)
        If normalized.Length < 4 OrElse Not Char.IsLetter(normalized(0)) Then Return False
        If Not normalized.All(Function(character) Char.IsLetterOrDigit(character) OrElse character = "_"c) Then Return False
        Return Not IsGenericSqlObjectLabel(normalized)
    End Function

    ''' <summary>
    ''' True when any table in the candidate's SQL is equivalent to any target. Tables come from the
    ''' callback, so without it nothing matches.
    ''' </summary>
    Private Function CandidateUsesTable(candidate As SavedExampleQueryCandidate,
                                        targets As HashSet(Of String)) As Boolean
        If candidate Is Nothing OrElse targets Is Nothing OrElse targets.Count = 0 OrElse
           String.IsNullOrWhiteSpace(candidate.Sql) Then
            Return False
        End If

        For Each tableReference In ExtractSqlTableSequence(candidate.Sql)
            Dim normalizedTableReference = NormalizeSqlObjectReference(tableReference)
            If targets.Any(Function(target) SqlObjectReferencesEquivalent(target, normalizedTableReference)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same scan as CandidateUsesTable but with the one-edit comparison. It is used only for the
    ''' fallback pass.
    ''' </summary>
    Private Function CandidateUsesNearTable(candidate As SavedExampleQueryCandidate,
                                            targets As HashSet(Of String)) As Boolean
        If candidate Is Nothing OrElse targets Is Nothing OrElse targets.Count = 0 OrElse
           String.IsNullOrWhiteSpace(candidate.Sql) Then
            Return False
        End If

        For Each tableReference In ExtractSqlTableSequence(candidate.Sql)
            Dim normalizedTableReference = NormalizeSqlObjectReference(tableReference)
            If targets.Any(Function(target) SqlObjectReferencesNearEquivalent(target, normalizedTableReference)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Compares only the last dotted part, so schema differences are ignored. An equal tail is a
    ''' match.
    ''' </summary>
    Private Shared Function SqlObjectReferencesEquivalent(leftValue As String, rightValue As String) As Boolean
        Dim leftTail = ResolveSqlObjectReferenceTail(leftValue)
        Dim rightTail = ResolveSqlObjectReferenceTail(rightValue)
        If String.IsNullOrWhiteSpace(leftTail) OrElse String.IsNullOrWhiteSpace(rightTail) Then Return False
        If String.Equals(leftTail, rightTail, StringComparison.OrdinalIgnoreCase) Then Return True

        ' With underscores removed, one tail ending with the other counts when both have at least
        ' four characters, e.g. 'claimline' and 'tblclaimline'.
        Dim compactLeft = leftTail.Replace("_", "")
        Dim compactRight = rightTail.Replace("_", "")
        If compactLeft.Length >= 4 AndAlso compactRight.Length >= 4 AndAlso
           (compactRight.EndsWith(compactLeft, StringComparison.OrdinalIgnoreCase) OrElse
            compactLeft.EndsWith(compactRight, StringComparison.OrdinalIgnoreCase)) Then
            Return True
        End If

        ' The component check catches short multi-part names that the four-character rule misses:
        ' 'p_id' matches 'enc_p_id' because its parts equal the last two parts of the other name.
        If IsSqlIdentifierComponentSuffix(leftTail, rightTail) OrElse
           IsSqlIdentifierComponentSuffix(rightTail, leftTail) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the last parts with underscores removed. Each must have at least six characters,
    ''' and a near match is tested in both directions.
    ''' </summary>
    Private Shared Function SqlObjectReferencesNearEquivalent(leftValue As String, rightValue As String) As Boolean
        Dim compactLeft = ResolveSqlObjectReferenceTail(leftValue).Replace("_", "")
        Dim compactRight = ResolveSqlObjectReferenceTail(rightValue).Replace("_", "")
        If compactLeft.Length < 6 OrElse compactRight.Length < 6 Then Return False
        Return CompactIdentifierSuffixIsNear(compactLeft, compactRight) OrElse
               CompactIdentifierSuffixIsNear(compactRight, compactLeft)
    End Function

    ''' <summary>
    ''' Aligns the shorter value with the end of the longer one. An exact suffix returns False,
    ''' because the exact pass already handles it.
    ''' </summary>
    Private Shared Function CompactIdentifierSuffixIsNear(shorterValue As String, longerValue As String) As Boolean
        If shorterValue.Length > longerValue.Length Then Return False
        Dim longerSuffix = longerValue.Substring(longerValue.Length - shorterValue.Length)
        If String.Equals(shorterValue, longerSuffix, StringComparison.OrdinalIgnoreCase) Then Return False
        ' Both strings have equal length here, so only a single substitution passes. For example,
        ' 'patientvisit' against 'tblpatientvisat' compares with 'patientvisat', one substitution,
        ' and is near.
        Return HasEditDistanceAtMostOne(shorterValue, longerSuffix)
    End Function

    ''' <summary>
    ''' True when the shorter value's underscore parts equal the last parts of the longer value,
    ''' which must have strictly more parts.
    ''' </summary>
    Private Shared Function IsSqlIdentifierComponentSuffix(shorterValue As String, longerValue As String) As Boolean
        Dim shorterComponents = NormalizeSqlObjectReference(shorterValue).Split({"_"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim longerComponents = NormalizeSqlObjectReference(longerValue).Split({"_"c}, StringSplitOptions.RemoveEmptyEntries)
        If shorterComponents.Length = 0 OrElse longerComponents.Length <= shorterComponents.Length Then Return False
        ' A single part under four characters is refused, so 'id' does not match every name ending
        ' in '_id'.
        If shorterComponents.Length = 1 AndAlso shorterComponents(0).Length < 4 Then Return False

        Dim offset = longerComponents.Length - shorterComponents.Length
        For index = 0 To shorterComponents.Length - 1
            If Not String.Equals(shorterComponents(index), longerComponents(offset + index), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Strips brackets, double quotes, backticks and all whitespace, trims dots at the ends and
    ''' lowercases. '[dbo].[Claim Line]' becomes 'dbo.claimline', and blank input gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function NormalizeSqlObjectReference(value As String) As String
        Dim normalized = (If(value, ""))
        normalized = normalized.Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""
        normalized = normalized.Replace("[", "").Replace("]", "")
        normalized = normalized.Replace("""", "").Replace("`", "")
        normalized = Regex.Replace(normalized, "\s+", "")
        Return normalized.Trim("."c).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Returns the last dotted part, e.g. 'claims' for 'Warehouse.dbo.Claims'. The input is
    ''' normalized again, so raw text is accepted too.
    ''' </summary>
    Private Shared Function ResolveSqlObjectReferenceTail(normalizedValue As String) As String
        Dim normalized = NormalizeSqlObjectReference(normalizedValue)
        If String.IsNullOrWhiteSpace(normalized) Then Return ""
        Dim parts = normalized.Split("."c)
        Return parts(parts.Length - 1)
    End Function

    ''' <summary>
    ''' Requires at least four characters, a letter, and either an underscore or dot or a single
    ''' identifier of six or more characters. 'claims' passes but 'claim' does not, and dbo, table,
    ''' object and view are refused.
    ''' </summary>
    Private Function IsUsableTableSearchTarget(value As String) As Boolean
        Dim normalized = NormalizeSqlObjectReference(value)
        If normalized.Length < 4 Then Return False
        Select Case normalized
            Case "dbo", "table", "object", "view"
                Return False
            Case Else
                Return Regex.IsMatch(normalized, "[a-z]") AndAlso
                       (Regex.IsMatch(normalized, "[_\.]") OrElse
                        Regex.IsMatch(normalized, "^[a-z][a-z0-9_]{5,}$"))
        End Select
    End Function

    ''' <summary>
    ''' Scores one criterion against one candidate. Token matches over the full candidate text earn
    ''' 20 exact, 12 partial and 10 fuzzy each; the whole phrase earns 80 and each number 100.
    ''' </summary>
    Private Function ScoreSearchCandidate(searchText As String, candidate As SavedExampleQueryCandidate) As Integer
        If candidate Is Nothing OrElse String.IsNullOrWhiteSpace(searchText) Then Return 0

        Dim normalizedSearch = NormalizeSearchText(searchText)
        If String.IsNullOrWhiteSpace(normalizedSearch) Then Return 0
        Dim candidateSearchText = NormalizeSearchText(BuildCandidateSearchText(candidate))
        If String.IsNullOrWhiteSpace(candidateSearchText) Then Return 0
        Dim searchTokens = ExtractSearchTokens(normalizedSearch)
        If searchTokens.Count = 0 Then Return 0

        Dim candidateTokens = ExtractSearchTokens(candidateSearchText)
        Dim numericSearchTokens = ExtractNumericSearchTokens(normalizedSearch)
        Dim candidateNumericTokens = ExtractNumericSearchTokens(candidateSearchText)
        ' Every number in the criterion must appear as a number in the candidate text, or the
        ' score is 0.
        For Each numericToken In numericSearchTokens
            If Not candidateNumericTokens.Contains(numericToken) Then Return 0
        Next
        ' The three counts are computed independently, so one search token can add to more than
        ' one of them.
        Dim exactMatches = searchTokens.Intersect(candidateTokens, StringComparer.OrdinalIgnoreCase).Count()
        Dim partialMatches = CountPartialTokenMatches(searchTokens, candidateTokens)
        Dim fuzzyMatches = CountFuzzyTokenMatches(searchTokens, candidateTokens)
        If exactMatches = 0 AndAlso partialMatches = 0 AndAlso fuzzyMatches = 0 Then Return 0

        ' If the tokens denial and reason are both found exactly, the phrase 'denial reason'
        ' appears, and nothing else matches, the score so far is 2 * 20 + 80 = 120.
        Dim score = exactMatches * 20
        score += partialMatches * 12
        score += fuzzyMatches * 10
        If ContainsNormalizedPhrase(candidateSearchText, normalizedSearch) Then score += 80
        ' Numbers were already required to match, so each adds a flat 100 and outweighs the text
        ' matches.
        score += numericSearchTokens.Count * 100

        ' Alias text is the candidate's identity fields: name, description, user request, search
        ' phrases, source view and result columns.
        Dim aliasSearchText = NormalizeSearchText(String.Join(" ", {
            If(candidate.Name, ""), If(candidate.Description, ""), If(candidate.UserRequest, ""),
            String.Join(" ", If(candidate.SearchPhrases, New List(Of String)())),
            If(candidate.SourceViewName, ""),
            String.Join(" ", If(candidate.ResultColumns, New List(Of String)()))
        }))
        Dim aliasTokens = ExtractSearchTokens(aliasSearchText)
        Dim aliasExactMatches = searchTokens.Intersect(aliasTokens, StringComparer.OrdinalIgnoreCase).Count()
        Dim aliasPartialMatches = CountPartialTokenMatches(searchTokens, aliasTokens)
        Dim aliasFuzzyMatches = CountFuzzyTokenMatches(searchTokens, aliasTokens)
        ' Structural text holds identifier variants of the candidate's tables, result columns and
        ' output expressions.
        Dim structuralSearchText = NormalizeSearchText(BuildCandidateStructuralSearchText(candidate))
        Dim structuralSearchTokens = ExtractSearchTokens(structuralSearchText)
        Dim structuralExactMatches = searchTokens.Intersect(structuralSearchTokens, StringComparer.OrdinalIgnoreCase).Count()
        Dim structuralPartialMatches = CountPartialTokenMatches(searchTokens, structuralSearchTokens)
        Dim structuralFuzzyMatches = CountFuzzyTokenMatches(searchTokens, structuralSearchTokens)
        Dim structuralContainsPhrase = ContainsNormalizedPhrase(structuralSearchText, normalizedSearch)
        ' The union of alias and structural tokens is used to check that every search token
        ' appears somewhere in those fields.
        Dim identityAndStructureTokens = New HashSet(Of String)(aliasTokens, StringComparer.OrdinalIgnoreCase)
        For Each structuralToken In structuralSearchTokens
            identityAndStructureTokens.Add(structuralToken)
        Next
        Dim identityAndStructureCoversEveryCriterion = HasCompleteSearchTokenCoverage(searchTokens, identityAndStructureTokens)
        Dim structuralCoversTopic = HasStrongTopicalSearchCoverage(searchTokens,
                                                                   aliasExactMatches + aliasPartialMatches + aliasFuzzyMatches,
                                                                   structuralExactMatches + structuralPartialMatches + structuralFuzzyMatches)

        ' A multi-word, number-free criterion must also be supported by the identity or structural
        ' fields: by phrase, by full coverage or by enough matches. If not, the candidate scores
        ' 0, even when its full text matched.
        If searchTokens.Count > 1 AndAlso
           numericSearchTokens.Count = 0 AndAlso
           Not ContainsNormalizedPhrase(aliasSearchText, normalizedSearch) AndAlso
           Not structuralContainsPhrase AndAlso
           Not identityAndStructureCoversEveryCriterion AndAlso
           Not structuralCoversTopic Then
            Return 0
        End If

        ' Alias and structural hits add to the full-text points, so a token found in a name or
        ' table identifier counts more than once. Structural exact hits weigh more than alias
        ' ones.
        score += aliasExactMatches * 15
        score += aliasPartialMatches * 10
        score += aliasFuzzyMatches * 8
        score += structuralExactMatches * 18
        score += structuralPartialMatches * 12
        score += structuralFuzzyMatches * 8
        If structuralContainsPhrase Then score += 70

        Return score
    End Function

    ''' <summary>
    ''' Counts distinct search tokens of three or more characters that contain, or are contained in,
    ''' a different candidate token, e.g. 'claim' against 'claimline'.
    ''' </summary>
    Private Shared Function CountPartialTokenMatches(searchTokens As IEnumerable(Of String), candidateTokens As IEnumerable(Of String)) As Integer
        If searchTokens Is Nothing OrElse candidateTokens Is Nothing Then Return 0

        Dim candidateTokenList = candidateTokens.
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Select(Function(token) token.ToLowerInvariant()).
            ToList()
        If candidateTokenList.Count = 0 Then Return 0

        Return searchTokens.
            Where(Function(token) Not String.IsNullOrWhiteSpace(token) AndAlso token.Length >= 3).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Count(Function(searchToken) candidateTokenList.Any(Function(candidateToken) Not String.Equals(candidateToken, searchToken, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                       (candidateToken.Contains(searchToken) OrElse
                                                                                        searchToken.Contains(candidateToken))))
    End Function

    ''' <summary>
    ''' True only when every distinct search token is covered by some candidate token. An empty
    ''' candidate set gives False, while an empty search set gives True.
    ''' </summary>
    Private Shared Function HasCompleteSearchTokenCoverage(searchTokens As IEnumerable(Of String),
                                                           candidateTokens As IEnumerable(Of String)) As Boolean
        If searchTokens Is Nothing OrElse candidateTokens Is Nothing Then Return False

        Dim normalizedCandidateTokens = candidateTokens.
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If normalizedCandidateTokens.Count = 0 Then Return False

        For Each searchToken In searchTokens.
                Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
                Select(Function(token) token.ToLowerInvariant()).
                Distinct(StringComparer.OrdinalIgnoreCase)
            If Not normalizedCandidateTokens.Any(Function(candidateToken) IsCoveredSearchToken(searchToken, candidateToken)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Needs more than one distinct search token. The combined alias and structural count must
    ''' reach at least half the tokens, rounded up and never fewer than two.
    ''' </summary>
    Private Shared Function HasStrongTopicalSearchCoverage(searchTokens As IEnumerable(Of String),
                                                           highSignalMatchCount As Integer,
                                                           structuralMatchCount As Integer) As Boolean
        If searchTokens Is Nothing Then Return False

        Dim normalizedSearchTokenCount = searchTokens.
            Where(Function(token) Not String.IsNullOrWhiteSpace(token)).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Count()
        If normalizedSearchTokenCount <= 1 Then Return False

        ' The counts include exact, partial and fuzzy matches, which can overlap, so the total can
        ' exceed the number of distinct tokens.
        Dim totalStrongMatches = Math.Max(0, highSignalMatchCount) + Math.Max(0, structuralMatchCount)
        If totalStrongMatches < 2 Then Return False

        ' Five tokens need three matches; two, three or four tokens need two.
        Dim requiredMatches = Math.Max(2, CInt(Math.Ceiling(normalizedSearchTokenCount * 0.5R)))
        Return totalStrongMatches >= requiredMatches
    End Function

    ''' <summary>
    ''' A token is covered by an equal token, by containment when both have at least four
    ''' characters, or by a one-edit difference when both are fuzzy-comparable.
    ''' </summary>
    Private Shared Function IsCoveredSearchToken(searchToken As String, candidateToken As String) As Boolean
        If String.IsNullOrWhiteSpace(searchToken) OrElse String.IsNullOrWhiteSpace(candidateToken) Then Return False
        If String.Equals(candidateToken, searchToken, StringComparison.OrdinalIgnoreCase) Then Return True
        If searchToken.Length >= 4 AndAlso candidateToken.Length >= 4 AndAlso
           (candidateToken.Contains(searchToken) OrElse searchToken.Contains(candidateToken)) Then
            Return True
        End If
        Return IsFuzzyComparableToken(searchToken) AndAlso
               IsFuzzyComparableToken(candidateToken) AndAlso
               IsNearTokenMatch(searchToken, candidateToken)
    End Function

    ''' <summary>
    ''' Counts distinct fuzzy-comparable search tokens that are one edit away from some
    ''' fuzzy-comparable candidate token.
    ''' </summary>
    Private Shared Function CountFuzzyTokenMatches(searchTokens As IEnumerable(Of String), candidateTokens As IEnumerable(Of String)) As Integer
        If searchTokens Is Nothing OrElse candidateTokens Is Nothing Then Return 0

        Dim candidateTokenList = candidateTokens.
            Where(Function(token) IsFuzzyComparableToken(token)).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If candidateTokenList.Count = 0 Then Return 0

        Return searchTokens.
            Where(Function(token) IsFuzzyComparableToken(token)).
            Select(Function(token) token.ToLowerInvariant()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Count(Function(searchToken) candidateTokenList.Any(Function(candidateToken) IsNearTokenMatch(searchToken, candidateToken)))
    End Function

    ''' <summary>
    ''' Only tokens of six or more letters, digits or underscores are compared fuzzily, so short
    ''' words cannot match through a single typo.
    ''' </summary>
    Private Shared Function IsFuzzyComparableToken(value As String) As Boolean
        Dim normalized = (If(value, "")).Trim()
        Return normalized.Length >= 6 AndAlso Regex.IsMatch(normalized, "^[a-z0-9_]+$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Equal strings return False so fuzzy counts never repeat exact matches. Lengths that differ
    ''' by more than one cannot be one edit apart.
    ''' </summary>
    Private Shared Function IsNearTokenMatch(left As String, right As String) As Boolean
        If String.Equals(left, right, StringComparison.OrdinalIgnoreCase) Then Return False
        If Math.Abs(If(left, "").Length - If(right, "").Length) > 1 Then Return False
        Return HasEditDistanceAtMostOne(left, right)
    End Function

    ''' <summary>
    ''' Walks both strings with two indexes after putting the shorter first. At a mismatch, equal
    ''' lengths advance both (a substitution) and unequal lengths skip one character of the longer
    ''' (an insertion). Callers here pass lengths that differ by at most one.
    ''' </summary>
    Private Shared Function HasEditDistanceAtMostOne(left As String, right As String) As Boolean
        Dim leftText = (If(left, "")).ToLowerInvariant()
        Dim rightText = (If(right, "")).ToLowerInvariant()
        If leftText.Length > rightText.Length Then
            Dim swap = leftText
            leftText = rightText
            rightText = swap
        End If

        Dim leftIndex = 0
        Dim rightIndex = 0
        Dim edits = 0
        While leftIndex < leftText.Length AndAlso rightIndex < rightText.Length
            If leftText(leftIndex) = rightText(rightIndex) Then
                leftIndex += 1
                rightIndex += 1
                Continue While
            End If

            ' 'clam' against 'claim' mismatches once at the 'i', skips it in the longer string,
            ' and then realigns on 'm'.
            edits += 1
            If edits > 1 Then Return False
            If leftText.Length = rightText.Length Then leftIndex += 1
            rightIndex += 1
        End While
        ' One extra trailing character, as in 'claim' against 'claims', counts here as the single
        ' edit.
        If rightIndex < rightText.Length OrElse leftIndex < leftText.Length Then edits += 1
        Return edits <= 1
    End Function

    ''' <summary>
    ''' Joins every text field with the structural variants and the SQL identifier tokens into one
    ''' string for full-text matching. Without the identifier callback, the SQL contributes only
    ''' through the structural text.
    ''' </summary>
    Private Function BuildCandidateSearchText(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then Return ""
        Dim identifierText = String.Join(" ", ExtractIdentifierTokens(candidate.Sql))
        Dim structuralText = BuildCandidateStructuralSearchText(candidate)
        Return String.Join(" ", {
            If(candidate.Name, ""),
            If(candidate.Description, ""),
            If(candidate.UserRequest, ""),
            String.Join(" ", If(candidate.SearchPhrases, New List(Of String)())),
            If(candidate.SourceViewName, ""),
            String.Join(" ", If(candidate.ResultColumns, New List(Of String)())),
            structuralText,
            identifierText
        })
    End Function

    ''' <summary>
    ''' Uses stored referenced tables, or tables extracted from the SQL when none are stored, plus
    ''' result columns and output expressions, expanded into variants and deduplicated.
    ''' </summary>
    Private Function BuildCandidateStructuralSearchText(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then Return ""

        Dim structuralReferenceTables = If(candidate.ReferencedTables, New List(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()
        If structuralReferenceTables.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql) Then
            structuralReferenceTables = BuildReferencedTables(candidate.Sql)
        End If

        Dim structuralIdentifiers As New List(Of String)()
        For Each tableReference In structuralReferenceTables
            structuralIdentifiers.AddRange(BuildIdentifierSearchVariants(tableReference))
        Next
        For Each projectionAlias In If(candidate.ResultColumns, New List(Of String)())
            structuralIdentifiers.AddRange(BuildIdentifierSearchVariants(projectionAlias))
        Next
        For Each projectionExpression In If(candidate.OutputExpressions, New List(Of String)())
            structuralIdentifiers.AddRange(BuildIdentifierSearchVariants(projectionExpression))
        Next

        Return String.Join(" ", structuralIdentifiers.
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Produces spellings a user might type for an identifier: the cleaned text, its last dotted
    ''' part, each part's components spaced and joined, and every trailing run of components.
    ''' </summary>
    Private Shared Function BuildIdentifierSearchVariants(value As String) As List(Of String)
        Dim variants As New List(Of String)()
        Dim normalized = (If(value, ""))
        normalized = normalized.Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return variants

        normalized = normalized.Replace("[", "").Replace("]", "")
        normalized = normalized.Replace("""", "").Replace("`", "")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return variants

        variants.Add(normalized)
        Dim qualifiedParts = normalized.Split("."c).
            Select(Function(part) part.Trim()).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToList()
        If qualifiedParts.Count > 0 Then
            variants.Add(qualifiedParts.Last())
        End If

        For Each part In qualifiedParts
            Dim components = SplitIdentifierComponents(part)
            If components.Count = 0 Then Continue For

            variants.Add(String.Join(" ", components))
            variants.Add(String.Join("", components))

            ' For 'dbo.ClaimLineItem' this adds 'Line Item', 'LineItem' and 'Item', besides
            ' 'ClaimLineItem' and 'Claim Line Item'.
            If components.Count > 1 Then
                For index = 0 To components.Count - 1
                    Dim suffix = components.Skip(index).ToList()
                    If suffix.Count > 0 Then
                        variants.Add(String.Join(" ", suffix))
                        variants.Add(String.Join("", suffix))
                    End If
                Next
            End If
        Next

        Return variants.
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Splits camel case where a lowercase letter or digit is followed by an uppercase letter, then
    ''' splits on non-alphanumeric runs. 'claimLine_ID' gives claim, Line and ID; runs of capitals
    ''' stay together.
    ''' </summary>
    Private Shared Function SplitIdentifierComponents(value As String) As List(Of String)
        Dim results As New List(Of String)()
        Dim normalized = (If(value, ""))
        normalized = normalized.Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return results

        normalized = Regex.Replace(normalized, "([a-z0-9])([A-Z])", "$1 $2")
        For Each piece In Regex.Split(normalized, "[^A-Za-z0-9]+")
            Dim cleaned = piece.Trim()
            If cleaned.Length > 0 Then results.Add(cleaned)
        Next
        Return results
    End Function

    ''' <summary>
    ''' Collects digit-only words from the normalized text, which ScoreSearchCandidate then requires
    ''' in the candidate.
    ''' </summary>
    Private Function ExtractNumericSearchTokens(text As String) As HashSet(Of String)
        Dim tokens = Regex.Matches(NormalizeSearchText(text), "\b\d+\b").
            Cast(Of Match)().
            Select(Function(match) match.Value)
        Return New HashSet(Of String)(tokens, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Without the callback, text is only trimmed and Nothing becomes empty. Case and punctuation
    ''' stay, though most comparisons here ignore case.
    ''' </summary>
    Private Function NormalizeSearchText(value As String) As String
        If _callbacks.NormalizeSearchText Is Nothing Then Return (If(value, "")).Trim()
        Return _callbacks.NormalizeSearchText.Invoke(value)
    End Function

    Private Function TrimForPrompt(value As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim normalized = (If(value, "")).Trim()
            If maxLength > 0 AndAlso normalized.Length > maxLength Then
                Return normalized.Substring(0, maxLength).Trim()
            End If
            Return normalized
        End If
        Return _callbacks.TrimForPrompt.Invoke(value, maxLength)
    End Function

    ''' <summary>
    ''' The fallback checks plain substring containment after normalizing both sides.
    ''' </summary>
    Private Function ContainsNormalizedPhrase(text As String, phrase As String) As Boolean
        If _callbacks.ContainsNormalizedPhrase Is Nothing Then Return NormalizeSearchText(text).Contains(NormalizeSearchText(phrase))
        Return _callbacks.ContainsNormalizedPhrase.Invoke(text, phrase)
    End Function

    ''' <summary>
    ''' Without this callback, no SQL identifier tokens reach the candidate search text.
    ''' </summary>
    Private Function ExtractIdentifierTokens(text As String) As HashSet(Of String)
        If _callbacks.ExtractIdentifierTokens Is Nothing Then Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Return _callbacks.ExtractIdentifierTokens.Invoke(text)
    End Function

    ''' <summary>
    ''' Without this callback, example reports get no result columns and no candidate gets output
    ''' expressions.
    ''' </summary>
    Private Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        If _callbacks.ExtractSqlProjections Is Nothing Then Return New List(Of SqlProjectionInfo)()
        Return _callbacks.ExtractSqlProjections.Invoke(sql)
    End Function

    Private Function BuildSuccessfulQueryDescription(query As KnowledgeSuccessfulQuery) As String
        If _callbacks.BuildSuccessfulQueryDescription Is Nothing Then Return If(query?.Description, "").Trim()
        Return _callbacks.BuildSuccessfulQueryDescription.Invoke(query)
    End Function

    ''' <summary>
    ''' The fallback signature is the trimmed SQL, so only successful queries with identical SQL
    ''' text share a shape.
    ''' </summary>
    Private Function BuildSuccessfulQueryShapeSignature(query As KnowledgeSuccessfulQuery) As String
        If _callbacks.BuildSuccessfulQueryShapeSignature Is Nothing Then Return If(query?.Sql, "").Trim()
        Return _callbacks.BuildSuccessfulQueryShapeSignature.Invoke(query)
    End Function

    ''' <summary>
    ''' Without this callback, no tables are found, so table-usage searches match nothing and
    ''' structural text lacks table names.
    ''' </summary>
    Private Function ExtractSqlTableSequence(sql As String) As List(Of String)
        If _callbacks.ExtractSqlTableSequence Is Nothing Then Return New List(Of String)()
        Return _callbacks.ExtractSqlTableSequence.Invoke(sql)
    End Function

End Class
