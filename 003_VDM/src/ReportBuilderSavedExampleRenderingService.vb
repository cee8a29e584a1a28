' Turns lists of saved SQL examples (Example Reports and Successful Queries) into Markdown chat
' answers, and into fact sheets plus a fixed instruction prompt for a language model that rewrites
' those answers. BuildDisplayFacts is the shared core: cards, choice lines, category lines and
' fact lines all take their title, summary, matching filter predicates, filter status and match
' reason from it. Catalog grouping works in two passes: BuildDisplayedCatalogCategories derives
' groups from each candidate's first meaningful word, and NormalizeDisplayCategories cleans
' whatever groups the caller passes back before they drive layout. The only state is the callbacks
' object fixed in the constructor. Text normalization, truncation and SQL parsing go through its
' delegates, and each one that is Nothing falls back to a plain local behaviour or an empty
' result.
Option Compare Text

Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Stateless apart from the callbacks object. Every public entry point filters out null candidates
''' itself, so callers may pass Nothing or sparse sequences.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleRenderingService
    ''' <summary>
    ''' Never Nothing after construction. Each delegate on it may still be Nothing, and the private
    ''' wrappers at the bottom of the class check each one before invoking it.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleRenderingCallbacks

    Public Sub New(callbacks As ReportBuilderSavedExampleRenderingCallbacks)
        ' A null argument is replaced by a fresh callbacks instance, so the rest of the class only
        ' has to check individual delegates, not the object itself.
        _callbacks = If(callbacks, New ReportBuilderSavedExampleRenderingCallbacks())
    End Sub

    ''' <summary>
    ''' Returns anonymous objects cast to Object, because an anonymous type cannot be named in a
    ''' return type. Candidates are kept when they have a non-blank Name; unlike
    ''' BuildAvailableAnswer, stored SQL is not required here.
    ''' </summary>
    Friend Function BuildAvailableCandidateNames(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of Object)
        Return If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Name)).
            Select(Function(candidate)
                       ' Empty search text is passed, so only Title and Summary from the facts are
                       ' used; the search-dependent match facts are ignored.
                       Dim facts = BuildDisplayFacts(candidate, "")
                       Return New With {
                           candidate.SourceKind,
                           candidate.Name,
                           facts.Title,
                           facts.Summary,
                           candidate.SourceViewName,
                           candidate.ResultColumns,
                           candidate.OutputExpressions,
                           .ReferencedTables = ResolveReferencedTables(candidate),
                           candidate.ResultRowCount,
                           candidate.ConfidenceScore
                       }
                   End Function).
            Cast(Of Object)().
            ToList()
    End Function

    ''' <summary>
    ''' catalogCandidates is the full matched set that drives counts and categories;
    ''' listedCandidates is the subset meant for display. Both keep only non-null candidates with
    ''' non-blank Sql, so the two sets are comparable.
    ''' </summary>
    Friend Function BuildAvailableAnswer(catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                         listedCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                         Optional searchText As String = "",
                                         Optional tableUsageSearch As Boolean = False,
                                         Optional displayCategories As IEnumerable(Of SavedExampleCatalogCategory) = Nothing) As String
        Dim catalogList = If(catalogCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql)).
            ToList()
        Dim list = If(listedCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql)).
            ToList()
        ' An empty catalog ends the method with one of three fixed messages, chosen by whether
        ' search text exists and whether it was a table-usage search. The listed set is ignored in
        ' that case.
        If catalogList.Count = 0 Then
            If Not String.IsNullOrWhiteSpace(searchText) Then
                If tableUsageSearch Then
                    ' The search text is trimmed and then shortened to at most 120 characters
                    ' before it is echoed back.
                    Return $"I did not find an exact or close table-reference match for **{TrimForPrompt(searchText.Trim(), 120)}** after checking the stored SQL. What table-name fragment or business concept should I broaden around? I can also inspect the schema for likely tables first."
                End If

                Return $"I could not find any saved Example Reports or Successful Query patterns matching **{TrimForPrompt(searchText.Trim(), 120)}** with stored SQL for this connection profile."
            End If

            Return "I could not find any saved Example Reports or Successful Query patterns with stored SQL for this connection profile."
        End If

        ' Uses the normalized count, so groups with a blank label or no non-null members do not
        ' switch the answer into category mode.
        Dim hasDisplayCategories = NormalizeDisplayCategories(displayCategories).Count > 0
        ' Falls back to the whole catalog when nothing was listed and no categories exist. For
        ' example, a catalog of 5 with an empty listed set shows all 5 as individual examples.
        If list.Count = 0 AndAlso Not hasDisplayCategories Then list = catalogList.ToList()

        ' AsEnumerable makes Visual Basic bind Count to the LINQ predicate overload instead of the
        ' List.Count property. Candidates whose SourceKind matches neither kind still count toward
        ' catalogList.Count but toward neither figure.
        Dim totalExampleReportCount = catalogList.AsEnumerable().Count(AddressOf IsExampleReportCandidate)
        Dim totalSuccessfulQueryCount = catalogList.AsEnumerable().Count(AddressOf IsSuccessfulQueryCandidate)
        Dim lines As New List(Of String) From {
            BuildAvailableAnswerHeading(searchText, tableUsageSearch, catalogList.Count),
            "",
            BuildCatalogCountSummary(totalExampleReportCount, totalSuccessfulQueryCount, searchText, tableUsageSearch)
        }

        ' Non-empty only when categories exist, the catalog holds more than 12 items and search
        ' text is present. In that case the whole listed set becomes the closest matches, in the
        ' caller's order.
        Dim closestMatches = BuildClosestMatchCandidates(list, searchText, hasDisplayCategories, catalogList.Count)
        If closestMatches.Count > 0 Then
            lines.Add("")
            lines.Add($"**Closest matches ({closestMatches.Count:N0})**")
            ' The note about the broader set appears only when the catalog is larger than the
            ' matches shown. For example, 3 matches out of 40 examples adds it.
            If catalogList.Count > closestMatches.Count Then
                lines.Add($"These are the closest report-level matches. Use the categories below to narrow the broader {catalogList.Count:N0}-example set.")
            End If
            lines.Add("")
            ' Cards are numbered from 1 and separated by a blank line, so a user's follow-up
            ' number maps to the position in closestMatches.
            lines.Add(String.Join(vbCrLf & vbCrLf, closestMatches.Select(Function(candidate, index) BuildCandidateCard(candidate, index + 1, searchText))))
        End If

        ' When example cards are shown above, category lines read "Category 1." instead of "1.",
        ' so category numbers are not confused with example numbers.
        Dim categoryLines = BuildCatalogCategoryLines(catalogList, displayCategories, prefixCategoryLabel:=(closestMatches.Count > 0))
        If categoryLines.Count > 0 Then
            lines.Add("")
            lines.Add("**Main areas**")
            lines.AddRange(categoryLines)
        End If

        ' The individual section and the closest-match section never both appear. For example, 30
        ' examples with no search text and no categories give neither cards nor categories: only
        ' the heading, counts and next-step text.
        If closestMatches.Count = 0 AndAlso ShouldShowIndividualExamples(catalogList.Count, searchText, hasDisplayCategories) Then
            lines.Add("")
            lines.Add(BuildRepresentativeHeading(list.Count, catalogList.Count, searchText))
            lines.Add("")
            lines.Add(String.Join(vbCrLf & vbCrLf, list.Select(Function(candidate, index) BuildCandidateCard(candidate, index + 1, searchText))))
        End If

        lines.Add("")
        ' The visible count depends on mode: category lines plus closest matches in category mode,
        ' otherwise the listed count. For example, a catalog of 40 with 5 categories and 3 matches
        ' gives 8, which is below 40, so a narrowing hint is appended.
        lines.Add(BuildSavedExampleNextStepText(searchText, catalogList.Count, If(hasDisplayCategories, categoryLines.Count + closestMatches.Count, list.Count), hasDisplayCategories, closestMatches.Count > 0))
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' A count is appended only when search text exists. From BuildAvailableAnswer the total is
    ''' always positive here, because an empty catalog returns earlier.
    ''' </summary>
    Private Function BuildAvailableAnswerHeading(searchText As String, tableUsageSearch As Boolean, totalCount As Integer) As String
        If String.IsNullOrWhiteSpace(searchText) Then
            Return "**Saved example catalog**"
        End If

        Dim countText = If(totalCount > 0, $" ({totalCount:N0})", "")
        If tableUsageSearch Then
            Return $"**Saved examples using {searchText.Trim()}{countText}**"
        End If

        Return $"**Saved examples matching {searchText.Trim()}{countText}**"
    End Function

    ''' <summary>
    ''' Zero counts are left out of the sentence. For example, 3 and 0 gives "3 saved Example
    ''' Reports". When both are zero, because every candidate has some other SourceKind, the generic
    ''' "saved examples" is used instead.
    ''' </summary>
    Private Function BuildCatalogCountSummary(exampleReportCount As Integer, successfulQueryCount As Integer, searchText As String, tableUsageSearch As Boolean) As String
        Dim countParts As New List(Of String)
        If exampleReportCount > 0 Then
            countParts.Add($"{exampleReportCount:N0} saved Example Reports")
        End If

        If successfulQueryCount > 0 Then
            countParts.Add($"{successfulQueryCount:N0} Successful Queries")
        End If

        Dim countText = If(countParts.Count > 0, String.Join(" and ", countParts), "saved examples")
        If String.IsNullOrWhiteSpace(searchText) Then
            Return $"I found **{countText}** with stored SQL for this connection profile."
        End If

        If tableUsageSearch Then
            Return $"I found **{countText}** that use the requested table or view."
        End If

        Return $"I found **{countText}** that match the requested example search."
    End Function

    ''' <summary>
    ''' "shown X of Y" appears only for searches where the catalog holds more than the visible list.
    ''' Without search text, the plain "Examples" heading is used whatever the counts.
    ''' </summary>
    Private Function BuildRepresentativeHeading(visibleCount As Integer, totalCount As Integer, searchText As String) As String
        If String.IsNullOrWhiteSpace(searchText) Then
            Return $"**Examples ({visibleCount:N0})**"
        End If

        If totalCount <= visibleCount Then
            Return $"**Matching examples ({visibleCount:N0})**"
        End If

        Return $"**Matching examples shown ({visibleCount:N0} of {totalCount:N0})**"
    End Function

    ''' <summary>
    ''' Shows individual examples only without categories, and then either for a small catalog (12
    ''' or fewer) or for any search. The same 12 threshold appears in ShouldShowClosestMatches and
    ''' in BuildCatalogFactsForPolishing, so the three must change together.
    ''' </summary>
    Private Shared Function ShouldShowIndividualExamples(totalCount As Integer, searchText As String, hasDisplayCategories As Boolean) As Boolean
        If hasDisplayCategories Then Return False
        If totalCount <= 12 Then Return True

        Return Not String.IsNullOrWhiteSpace(searchText)
    End Function

    ''' <summary>
    ''' Category mode with search text and more than 12 examples is the one case where listed
    ''' candidates appear as closest matches above the categories.
    ''' </summary>
    Private Shared Function ShouldShowClosestMatches(totalCount As Integer, searchText As String, hasDisplayCategories As Boolean) As Boolean
        Return hasDisplayCategories AndAlso totalCount > 12 AndAlso Not String.IsNullOrWhiteSpace(searchText)
    End Function

    ''' <summary>
    ''' No ranking happens here. The listed candidates are only re-filtered for null and blank Sql,
    ''' so match order is whatever the caller supplied.
    ''' </summary>
    Private Shared Function BuildClosestMatchCandidates(candidates As IEnumerable(Of SavedExampleQueryCandidate),
                                                        searchText As String,
                                                        hasDisplayCategories As Boolean,
                                                        totalCount As Integer) As List(Of SavedExampleQueryCandidate)
        If Not ShouldShowClosestMatches(totalCount, searchText, hasDisplayCategories) Then Return New List(Of SavedExampleQueryCandidate)()
        Return If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Sql)).
            ToList()
    End Function

    ''' <summary>
    ''' Three base texts. Closest matches only occur in category mode, so the first branch covers
    ''' mixed layouts, the second covers categories alone, and the third covers plain example lists.
    ''' </summary>
    Private Function BuildSavedExampleNextStepText(searchText As String, totalCount As Integer, visibleCount As Integer, hasDisplayCategories As Boolean, hasClosestMatches As Boolean) As String
        Dim baseText = If(hasDisplayCategories AndAlso hasClosestMatches, "Choose an example number or report name to pull one of the closest matches, or choose a category number to narrow the broader set.",
                          If(hasDisplayCategories, "Choose a category number, table, field, filter, or report purpose to narrow the catalog.",
                          "Choose an example number or report name to pull the stored SQL."))
        If totalCount > visibleCount Then
            Return $"{baseText} You can also ask to narrow this set further."
        End If

        Return baseText
    End Function

    ''' <summary>
    ''' Each normalized category becomes one line. A non-blank summary is shown as given; otherwise
    ''' every distinct member title is listed, with no cap.
    ''' </summary>
    Private Function BuildCatalogCategoryLines(candidates As IEnumerable(Of SavedExampleQueryCandidate),
                                               displayCategories As IEnumerable(Of SavedExampleCatalogCategory),
                                               Optional prefixCategoryLabel As Boolean = False) As List(Of String)
        Dim categories = NormalizeDisplayCategories(displayCategories)
        If categories.Count = 0 Then Return New List(Of String)()

        Return categories.
            Select(Function(category, index)
                       ' prefixCategoryLabel only changes the number text; the numbering itself
                       ' always starts at 1 in normalized order.
                       Dim categoryNumber = If(prefixCategoryLabel, $"Category {index + 1}", $"{index + 1}")
                       Dim summary = (If(category.Summary, "")).Trim()
                       If Not String.IsNullOrWhiteSpace(summary) Then
                           Return $"{categoryNumber}. **{category.Label}** ({category.Candidates.Count:N0}) - {summary}"
                       End If

                       ' Titles are computed with empty search text and collapsed
                       ' case-insensitively. As a result, the member count in parentheses can
                       ' exceed the number of titles listed.
                       Dim exampleTitles = category.Candidates.
                           Where(Function(candidate) candidate IsNot Nothing).
                           Select(Function(candidate) BuildDisplayFacts(candidate, "").Title).
                           Where(Function(title) Not String.IsNullOrWhiteSpace(title)).
                           Distinct(StringComparer.OrdinalIgnoreCase).
                           ToList()
                       Dim examples = If(exampleTitles.Count > 0, $" - {String.Join("; ", exampleTitles)}", "")
                       Return $"{categoryNumber}. **{category.Label}** ({category.Candidates.Count:N0}){examples}"
                   End Function).
            ToList()
    End Function

    ''' <summary>
    ''' Wraps the derived groups in new category objects that carry only Label and a copied member
    ''' list. Summary stays unset, so BuildCatalogCategoryLines shows member titles for these
    ''' groups.
    ''' </summary>
    Friend Function BuildDisplayedCatalogCategories(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleCatalogCategory)
        Dim categories = BuildCatalogCategories(candidates)
        If categories.Count = 0 Then Return New List(Of SavedExampleCatalogCategory)()

        Return categories.
            Select(Function(category) New SavedExampleCatalogCategory With {
                .Label = category.Label,
                .Candidates = category.Candidates.ToList()
            }).ToList()
    End Function

    ''' <summary>
    ''' Drops null groups, groups with blank labels and groups without a non-null member, then trims
    ''' the label and summary. Members are deduplicated by trimmed "SourceKind:Id", ignoring case,
    ''' and the first one is kept. For example, "example_report" with Id " 7" and Id "7" become one
    ''' member.
    ''' </summary>
    Friend Function NormalizeDisplayCategories(categories As IEnumerable(Of SavedExampleCatalogCategory)) As List(Of SavedExampleCatalogCategory)
        Return If(categories, Enumerable.Empty(Of SavedExampleCatalogCategory)()).
            Where(Function(category) category IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(category.Label) AndAlso
                   category.Candidates IsNot Nothing AndAlso category.Candidates.Any(Function(candidate) candidate IsNot Nothing)).
            Select(Function(category) New SavedExampleCatalogCategory With {
                .Label = category.Label.Trim(),
                .Summary = (If(category.Summary, "")).Trim(),
                .Candidates = category.Candidates.
                    Where(Function(candidate) candidate IsNot Nothing).
                    GroupBy(Function(candidate) $"{(If(candidate.SourceKind, "")).Trim()}:{(If(candidate.Id, "")).Trim()}", StringComparer.OrdinalIgnoreCase).
                    Select(Function(group) group.First()).
                    ToList()
            }).ToList()
    End Function

    ''' <summary>
    ''' Groups candidates by a derived label, ignoring case, so "Account" and "ACCOUNT" share a
    ''' group. Larger groups come first and ties sort by label. For example, Account 5, Claim 5 and
    ''' Payment 2 sort in that order.
    ''' </summary>
    Private Function BuildCatalogCategories(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleCatalogCategory)
        Dim map As New Dictionary(Of String, SavedExampleCatalogCategory)(StringComparer.OrdinalIgnoreCase)
        For Each candidate In If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())
            If candidate Is Nothing Then Continue For
            Dim label = BuildCatalogCategoryLabel(candidate)
            ' A defensive default; BuildCatalogCategoryLabel already returns "General" when it
            ' finds no token.
            If String.IsNullOrWhiteSpace(label) Then label = "General"
            If Not map.ContainsKey(label) Then
                map(label) = New SavedExampleCatalogCategory With {.Label = label}
            End If

            map(label).Candidates.Add(candidate)
        Next

        Return map.Values.OrderByDescending(Function(category) category.Candidates.Count).ThenBy(Function(category) category.Label, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Looks for the first meaningful word across Name, Description and SourceViewName, in that
    ''' order. If none is found it uses the trimmed SourceKind, and after that "General". For
    ''' example, "Weekly accts summary" skips the stop word "weekly", maps "accts" to "account" and
    ''' yields "Account".
    ''' </summary>
    Private Function BuildCatalogCategoryLabel(candidate As SavedExampleQueryCandidate) As String
        Dim categoryText = String.Join(" ", {
                                       If(candidate?.Name, ""),
                                       If(candidate?.Description, ""),
                                       If(candidate?.SourceViewName, "")})
        Dim token = ExtractCatalogCategoryToken(categoryText)
        If String.IsNullOrWhiteSpace(token) Then token = (If(candidate?.SourceKind, "")).Trim()
        If String.IsNullOrWhiteSpace(token) Then Return "General"

        Return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(token.ToLowerInvariant())
    End Function

    Private Function ExtractCatalogCategoryToken(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' Stop words are compared after normalization, so plural forms such as "reports" or
        ' "details" are also caught once they are singularized.
        Dim stopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "activity", "available", "comparison", "daily", "date", "detail", "details",
            "example", "examples", "information", "pattern", "query", "queries", "range",
            "report", "reports", "review", "saved", "selected", "stat", "stats", "summary",
            "weekly"
        }
        ' Candidate words must start with a letter and be at least three characters long. Words
        ' starting with a digit, and two-letter words, are never category tokens.
        For Each match As Match In Regex.Matches(text, "\b[A-Za-z][A-Za-z0-9_]{2,}\b")
            Dim token = NormalizeCatalogCategoryToken(match.Value)
            If Not String.IsNullOrWhiteSpace(token) AndAlso Not stopWords.Contains(token) Then
                Return token
            End If
        Next

        Return ""
    End Function

    Private Shared Function NormalizeCatalogCategoryToken(value As String) As String
        ' Strips anything that is not a letter, digit or underscore before the alias and plural
        ' rules run.
        Dim token = Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "").Trim()
        If String.IsNullOrWhiteSpace(token) Then Return ""

        ' Under Option Compare Text this Select Case compares without regard to case; the value is
        ' already lower-cased in any event.
        Select Case token.ToLowerInvariant()
            Case "acct", "accts"
                token = "account"
        End Select

        ' Simple singularization with a minimum length of 5. Examples: "categories" becomes
        ' "category", "claims" becomes "claim", while "class", "analysis" and "status" stay
        ' unchanged because of the ss, is and status exclusions.
        If token.EndsWith("ies", StringComparison.OrdinalIgnoreCase) AndAlso token.Length > 4 Then
            token = token.Substring(0, token.Length - 3) & "y"
        ElseIf token.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso
               token.Length > 4 AndAlso
               Not token.EndsWith("ss", StringComparison.OrdinalIgnoreCase) AndAlso
               Not token.EndsWith("is", StringComparison.OrdinalIgnoreCase) AndAlso
               Not token.EndsWith("us", StringComparison.OrdinalIgnoreCase) AndAlso
               Not token.EndsWith("status", StringComparison.OrdinalIgnoreCase) Then
            token = token.Substring(0, token.Length - 1)
        End If

        ' Always lower-case. BuildCatalogCategoryLabel then title-cases the token for display.
        Return token.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' SourceKind must equal the literal exactly apart from case; surrounding spaces make a
    ''' candidate count as neither kind.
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
    ''' Requires only a non-blank Name, not Sql. The total reported counts every named candidate
    ''' before deduplication. For example, 10 named candidates with 2 duplicate display keys show 8
    ''' choices and still report 10 in total.
    ''' </summary>
    Friend Function BuildNotFoundAnswer(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        Dim list = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Name)).
            ToList()
        If list.Count = 0 Then
            Return "I could not find any saved Example Reports or Successful Query patterns with stored SQL for this connection profile."
        End If

        Dim choices = BuildCandidateChoiceLines(list, limit:=8)
        Dim lines As New List(Of String) From {
            "I could not find a saved example matching that name.",
            "",
            "Closest available saved examples include:",
            String.Join(vbCrLf, choices)
        }

        If list.Count > choices.Count Then
            lines.Add("")
            lines.Add($"I found {list.Count:N0} available examples total; showing the closest {choices.Count:N0}. Narrow by report name, category, table, field, or choose a number.")
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Keeps at most 8 distinct non-blank names in first-seen order, with case ignored. With none
    ''' left, only the bare question is returned.
    ''' </summary>
    Friend Function BuildTableUsageClarificationAnswer(candidateTables As IEnumerable(Of String)) As String
        Dim tables = If(candidateTables, Enumerable.Empty(Of String)()).
            Where(Function(tableName) Not String.IsNullOrWhiteSpace(tableName)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(8).
            ToList()
        If tables.Count = 0 Then
            Return "Which table should I search saved examples for?"
        End If

        Return String.Join(vbCrLf, {
            "Which table should I search saved examples for?",
            "",
            String.Join(vbCrLf, tables.Select(Function(tableName, index) $"{index + 1}. `{tableName}`"))
        })
    End Function

    ''' <summary>
    ''' Only SourceKind "successful_query" (any case) gets its own label. Null candidates and every
    ''' other kind are labelled as example reports.
    ''' </summary>
    Friend Function BuildSourceLabel(candidate As SavedExampleQueryCandidate) As String
        If candidate IsNot Nothing AndAlso
           String.Equals(candidate.SourceKind, "successful_query", StringComparison.OrdinalIgnoreCase) Then
            Return "successful query pattern"
        End If

        Return "example report"
    End Function

    ''' <summary>
    ''' Takes the first 12 non-null candidates, whether or not they have SQL. The short target word,
    ''' not the full request, is passed to BuildDisplayFacts as search text, so predicate matching
    ''' is driven by that one word.
    ''' </summary>
    Friend Function BuildFilterInspectionAnswer(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        Dim list = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            Take(12).
            ToList()
        Dim targetText = BuildFilterTargetDisplayText(context)
        If list.Count = 0 Then
            Return $"I could not find stored SQL to inspect for {targetText} filters."
        End If

        Dim lines As New List(Of String) From {
            $"**{targetText} filters in the saved examples**",
            ""
        }
        For index = 0 To list.Count - 1
            Dim candidate = list(index)
            Dim facts = BuildDisplayFacts(candidate, targetText)
            lines.Add($"**{index + 1}. {facts.Title}**")
            lines.Add($"- **Filter status:** {facts.FilterSummary}")
            If Not String.IsNullOrWhiteSpace(facts.MatchReason) Then
                lines.Add($"- **Basis:** {facts.MatchReason}")
            End If
            ' A blank line separates entries but does not follow the last one, so no trailing
            ' blank line is produced.
            If index < list.Count - 1 Then lines.Add("")
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Merges the latest message, the effective request and the saved search text, so a target word
    ''' in any of the three counts.
    ''' </summary>
    Friend Function BuildFilterTargetDisplayText(context As ReportBuilderRequestContext) As String
        Return BuildFilterTargetDisplayText(String.Join(" ", {
                                            If(context?.LatestUserMessage, ""),
                                            If(context?.EffectiveUserRequest, ""),
                                            If(context?.SavedExampleSearchText, "")}))
    End Function

    ''' <summary>
    ''' Two tokens are excluded from the choice, and any disposition-style token collapses to the
    ''' fixed label "Dispo". Otherwise the first remaining token is used. For example, "show status
    ''' filters" gives "status", because "show" and "filters" are stop words.
    ''' </summary>
    Friend Function BuildFilterTargetDisplayText(searchText As String) As String
        Dim tokens = BuildFilterTargetTokens(searchText)
        Dim specificTokens = tokens.
            Where(Function(token) Not String.Equals(token, "dsdisp", StringComparison.OrdinalIgnoreCase) AndAlso
                  Not String.Equals(token, "disp", StringComparison.OrdinalIgnoreCase)).
            ToList()
        If specificTokens.Any(Function(token) token.StartsWith("dispo", StringComparison.OrdinalIgnoreCase) OrElse
                              token.Contains("dispostion") OrElse
                              token.Contains("disposition")) Then
            Return "Dispo"
        End If

        If specificTokens.Count > 0 Then Return specificTokens(0)
        Return "requested"
    End Function

    ''' <summary>
    ''' Runs three checks in order. Filter vocabulary returns true at once, so "where is the filter"
    ''' is true. A "where is/are/..." question then returns false, so "where are the closed ones" is
    ''' false. Finally, "where" must be followed within 80 characters on the same line by SQL
    ''' wording or a comparison operator, as in "rows where status = 1".
    ''' </summary>
    Friend Function IsFilterInspectionRequest(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then Return False

        Dim text = NormalizeSearchText($"{context.LatestUserMessage} {context.EffectiveUserRequest}")
        If Regex.IsMatch(text, "\b(?:filter|filters|predicate|criteria)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If
        If Regex.IsMatch(text, "\bwhere\s+(?:is|are|was|were|at|did|do|does|can|could|would|should)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' The operator check is repeated on the raw, un-normalized text, so a match on symbols
        ' such as "=" does not depend on what the normalization delegate keeps.
        Return Regex.IsMatch(text, "\bwhere\b.{0,80}(?:\b(?:clause|condition|criteria|filter|predicate|sql|stored|equals?|like|between|greater|less|in\s*\(|is\s+null|is\s+not\s+null)\b|>=|<=|<>|!=|=|>|<)", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch($"{context.LatestUserMessage} {context.EffectiveUserRequest}", "\bwhere\b.{0,80}(?:>=|<=|<>|!=|=|>|<)", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Emits two fixed instruction lines, then one block per non-null candidate, with no cap and no
    ''' SQL requirement. Row count and output fields appear only when present.
    ''' </summary>
    Friend Function BuildFactsForPolishing(candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) As String
        Dim lines As New List(Of String) From {
            "Use these deterministic saved-example facts. Do not invent filters, row counts, fields, or business meaning.",
            "Write for a non-technical user. Prefer compact bold item titles and labels. Do not use Markdown heading markers (#, ##, ###). Do not expose raw internal purpose/debug prose."
        }

        Dim list = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        For index = 0 To list.Count - 1
            Dim candidate = list(index)
            Dim facts = BuildDisplayFacts(candidate, searchText)
            lines.Add("")
            lines.Add($"Example {index + 1}:")
            lines.Add($"- Title: {facts.Title}")
            lines.Add($"- Source: {BuildSourceLabel(candidate)}")
            lines.Add($"- Summary: {facts.Summary}")
            lines.Add($"- Match reason: {facts.MatchReason}")
            lines.Add($"- Filter summary: {facts.FilterSummary}")
            lines.Add($"- Has matching requested filter: {If(facts.HasMatchingFilter, "yes", "no")}")
            lines.Add($"- Has any WHERE clause: {If(facts.HasAnyFilter, "yes", "no")}")
            If candidate.ResultRowCount > 0 Then lines.Add($"- Prior row count: {candidate.ResultRowCount:N0}")
            If candidate.ResultColumns IsNot Nothing AndAlso candidate.ResultColumns.Count > 0 Then
                lines.Add($"- Output fields: {BuildResultColumnsSummary(candidate.ResultColumns)}")
            End If
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Builds the catalog fact sheet for the model. Its section titles are the names used in
    ''' BuildAnswerBootstrap, so the titles here and the wording there must stay in step.
    ''' </summary>
    Friend Function BuildCatalogFactsForPolishing(catalogCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                                  listedCandidates As IEnumerable(Of SavedExampleQueryCandidate),
                                                  searchText As String,
                                                  tableUsageSearch As Boolean,
                                                  Optional displayCategories As IEnumerable(Of SavedExampleCatalogCategory) = Nothing) As String
        Dim catalogList = If(catalogCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        Dim list = If(listedCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing).
            ToList()
        Dim exampleReportCount = catalogList.AsEnumerable().Count(AddressOf IsExampleReportCandidate)
        Dim successfulQueryCount = catalogList.AsEnumerable().Count(AddressOf IsSuccessfulQueryCandidate)
        ' Output mode is "categorized" whenever normalized categories exist. Otherwise it is
        ' "broad" without search text and "narrowed" with it.
        Dim lines As New List(Of String) From {
            "Use these deterministic saved-example catalog facts. Do not invent examples, categories, filters, row counts, fields, or business meaning.",
            "When category groups are supplied, display those groups as a numbered list starting at 1 so the user can pick a category by number.",
            $"Output mode: {If(NormalizeDisplayCategories(displayCategories).Count > 0, "categorized saved-example results", If(String.IsNullOrWhiteSpace(searchText), "broad catalog summary", "narrowed category/search results"))}",
            $"Search text: {If(String.IsNullOrWhiteSpace(searchText), "(none)", searchText.Trim())}",
            $"Table usage search: {If(tableUsageSearch, "yes", "no")}",
            $"Total matching saved examples with SQL: {catalogList.Count:N0}",
            $"Saved Example Reports with SQL: {exampleReportCount:N0}",
            "",
            "Catalog items to reason over:"
        }
        If successfulQueryCount > 0 Then
            ' Index 7 is the blank line after the Example Reports count in the initializer above,
            ' so the Successful Queries line lands right after it. Any change to that initializer
            ' shifts the index.
            lines.Insert(7, $"Successful Queries with SQL: {successfulQueryCount:N0}")
        End If

        ' Every catalog item gets a fact line, uncapped, so the model can reason over the whole
        ' set before it groups anything.
        For index = 0 To catalogList.Count - 1
            Dim candidate = catalogList(index)
            Dim facts = BuildDisplayFacts(candidate, searchText)
            lines.Add(BuildCatalogFactLine(index + 1, candidate, facts))
        Next

        Dim categories = NormalizeDisplayCategories(displayCategories)
        ' Member titles are joined with " | " rather than "; ", because semicolons already
        ' separate the Label, Count, Summary and Examples fields on the line.
        If categories.Count > 0 Then
            lines.Add("")
            lines.Add("Displayed category groups to use exactly in the answer. Preserve these labels, counts, and memberships; do not invent different broad category groups. When category groups are supplied, number the categories and do not list every individual report in a large matched set.")
            For index = 0 To categories.Count - 1
                Dim category = categories(index)
                Dim examples = category.Candidates.
                    Where(Function(candidate) candidate IsNot Nothing).
                    Select(Function(candidate) BuildDisplayFacts(candidate, "").Title).
                    Where(Function(title) Not String.IsNullOrWhiteSpace(title)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    ToList()
                Dim summary = (If(category.Summary, "")).Trim()
                lines.Add($"{index + 1}. Label={category.Label}; Count={category.Candidates.Count:N0}; Summary={summary}; Examples={String.Join(" | ", examples)}")
            Next
        End If

        ' Uses the same conditions as ShouldShowClosestMatches (search text, categories, more than
        ' 12 items), plus a non-empty listed set, so the model's selected examples match what
        ' BuildAvailableAnswer would show as closest matches.
        If Not String.IsNullOrWhiteSpace(searchText) AndAlso categories.Count > 0 AndAlso
           catalogList.Count > 12 AndAlso list.Count > 0 Then
            lines.Add("")
            lines.Add("Model-selected examples to show before the category groups. The final answer must number and display only these selected examples as report choices before the category summary; do not add or replace selections locally:")
            For index = 0 To list.Count - 1
                Dim candidate = list(index)
                Dim facts = BuildDisplayFacts(candidate, searchText)
                lines.Add($"{index + 1}. {facts.Title} ({BuildSourceLabel(candidate)}) - {facts.Summary}")
            Next
        End If

        ' With search text and no categories, the listed set is presented as the complete answer
        ' set; its header is written even when the list is empty. With search text, categories and
        ' 12 or fewer items, neither block is written.
        If Not String.IsNullOrWhiteSpace(searchText) AndAlso categories.Count = 0 Then
            lines.Add("")
            lines.Add("Authoritative matched candidate examples. The final answer must number and display every item in this list exactly once:")
            For index = 0 To list.Count - 1
                Dim candidate = list(index)
                Dim facts = BuildDisplayFacts(candidate, searchText)
                lines.Add($"{index + 1}. {facts.Title} ({BuildSourceLabel(candidate)}) - {facts.Summary}")
            Next
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Produces one line of "Key=value" parts joined by "; "; empty optional parts are left out.
    ''' The top-level WHERE clause is shortened to 500 characters, tables are limited to 8, outputs
    ''' to 12 and joins to 4 by their helpers.
    ''' </summary>
    Private Function BuildCatalogFactLine(number As Integer, candidate As SavedExampleQueryCandidate, facts As SavedExampleDisplayFacts) As String
        Dim parts As New List(Of String) From {
            $"{number}. Title={facts.Title}",
            $"Source={BuildSourceLabel(candidate)}"
        }
        If Not String.IsNullOrWhiteSpace(facts.Summary) Then parts.Add($"Summary={facts.Summary}")
        If Not String.IsNullOrWhiteSpace(candidate?.SourceViewName) Then parts.Add($"View={candidate.SourceViewName.Trim()}")
        If candidate IsNot Nothing AndAlso candidate.ResultColumns IsNot Nothing AndAlso candidate.ResultColumns.Count > 0 Then
            parts.Add($"Output fields={BuildResultColumnsSummary(candidate.ResultColumns)}")
        End If

        Dim referencedTables = BuildReferencedTablesSummary(candidate)
        If Not String.IsNullOrWhiteSpace(referencedTables) Then parts.Add($"Referenced tables={referencedTables}")
        Dim outputExpressions = BuildOutputExpressionSummary(candidate)
        If Not String.IsNullOrWhiteSpace(outputExpressions) Then parts.Add($"SQL output expressions={outputExpressions}")
        Dim joins = BuildJoinSummary(candidate)
        If Not String.IsNullOrWhiteSpace(joins) Then parts.Add($"Join edges={joins}")
        Dim whereClause = ExtractTopLevelWhereClause(If(candidate?.Sql, ""))
        If Not String.IsNullOrWhiteSpace(whereClause) Then parts.Add($"Filter hints={TrimForPrompt(whereClause, 500)}")

        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' A fixed instruction prompt for the rewriting model. It names the sections and labels that
    ''' BuildCatalogFactsForPolishing and BuildFactsForPolishing emit, such as Displayed category
    ''' groups, Model-selected examples, Referenced tables and Filter hints.
    ''' </summary>
    Friend Function BuildAnswerBootstrap() As String
        Return String.Join(vbCrLf, {
            "# Saved Examples Answer Agent",
            "",
            "## Task",
            "- Rewrite deterministic saved-example facts into concise, business-friendly text for a non-technical ReportBuilder user.",
            "- When asked to summarize a saved-example catalog, reason over every supplied catalog item before grouping examples.",
            "- Use only the supplied Displayed category groups when they are present, even when the user supplied a search term. Preserve those labels and counts exactly; do not create broader, overlapping, or renamed category groups.",
            "- If no Displayed category groups are supplied, create useful semantic categories from the supplied titles, summaries, views, and output fields; do not rely on alphabetical order.",
            "- State the supplied nonzero total counts exactly. Do not mention a source type such as Successful Queries when its supplied count is zero or absent.",
            "- For searched result sets with Displayed category groups and supplied Model-selected examples, show those selected examples first as numbered report choices, then show the category groups with counts and short category descriptions.",
            "- For catalog summaries with Displayed category groups and no supplied Model-selected examples, show only the category groups with counts and short category descriptions; number those category groups sequentially starting at 1 and do not list individual report choices under the category summary.",
            "- For broad catalog summaries with more than 12 examples and no supplied category groups, show only 4 to 8 category groups with counts and short category descriptions; number those category groups sequentially starting at 1 and do not list individual report choices under the category summary.",
            "- For narrowed category or search results, show only examples that fit the requested category/search. Do not include unrelated categories or unrelated examples.",
            "- For narrowed category or search results with no Displayed category groups, the supplied candidate examples are already the authoritative matched set. Do not re-rank, omit, or shrink that set.",
            "- For narrowed category or search results with no Displayed category groups, list every supplied candidate example with clean sequential numbering starting at 1.",
            "- The displayed item count must exactly match the number of displayed items. Never state one count and list more items than that count.",
            "- If a narrowed result has many examples, keep each item compact instead of omitting matches.",
            "- Use Markdown formatting with a bold title line and one compact mini-section per example.",
            "- Do not use Markdown heading markers (#, ##, ###); they render too large in Ask Bridgit.",
            "- Preserve numbering from the supplied facts and keep each example easy to scan.",
            "- For narrowed result choices, use clean sequential numbering from the supplied candidate examples so follow-up selection stays clear.",
            "- Use friendly labels such as Useful for, Why this matched, Filter status, and Prior run.",
            "- When supplied, use Referenced tables, SQL output expressions, Join edges, and Filter hints to decide whether a semantic user phrase matches an example.",
            "- Treat Referenced tables, SQL output expressions, Join edges, and raw field names as internal grounding. Do not display them unless the user explicitly asks for technical details, fields, tables, joins, filters, or SQL.",
            "- Describe each displayed example by its report purpose or practical use case using the supplied title, summary, request, and other grounded facts.",
            "- State filter findings plainly, including when no matching filter was found or an example only includes the field.",
            "- Do not invent filters, fields, row counts, table names, business meaning, or SQL behavior.",
            "- Do not infer what a code means, such as closed, active, excluded, or inactive, unless that exact meaning is supplied in the facts.",
            "- Do not claim two SQL predicates are the same business rule unless that equivalence is supplied in the facts.",
            "- Do not include full SQL unless the user explicitly asks for SQL."
        })
    End Function

    ''' <summary>
    ''' A limit of 0 means all distinct choices are listed. The "showing the closest" line therefore
    ''' appears only when duplicate display keys were collapsed.
    ''' </summary>
    Friend Function BuildAmbiguousAnswer(candidates As IEnumerable(Of SavedExampleQueryCandidate)) As String
        Dim list = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).
            Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Name)).
            ToList()
        Dim choices = BuildCandidateChoiceLines(list, limit:=0)
        If choices.Count = 0 Then
            Return "I found more than one saved example matching that request, but I could not read enough detail to show clean choices. Please narrow by report name, category, table, or field."
        End If

        Dim lines As New List(Of String) From {
            "I found more than one saved example matching that request. Which query should I pull?",
            "",
            String.Join(vbCrLf, choices)
        }
        If list.Count > choices.Count Then
            lines.Add("")
            lines.Add($"I found {list.Count:N0} matching examples total; showing the closest {choices.Count:N0}. Narrow by report name, category, table, field, or choose a number.")
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Joins the sentences with spaces into one paragraph. The view, description and a positive row
    ''' count are each added only when present.
    ''' </summary>
    Friend Function BuildReviewExplanation(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then
            Return "Retrieved the stored saved example SQL for review only."
        End If

        Dim pieces As New List(Of String) From {
            $"Retrieved the stored {BuildSourceLabel(candidate)} SQL for review only."
        }
        If Not String.IsNullOrWhiteSpace(candidate.SourceViewName) Then
            pieces.Add($"Imported VDM view: {candidate.SourceViewName.Trim()}.")
        End If
        If Not String.IsNullOrWhiteSpace(candidate.Description) Then
            pieces.Add($"Description: {candidate.Description.Trim()}")
        End If
        If candidate.ResultRowCount > 0 Then
            pieces.Add($"Rows from successful validation: {candidate.ResultRowCount:N0}.")
        End If

        Return String.Join(" ", pieces)
    End Function

    ''' <summary>
    ''' The title and source lines always appear. "Useful for" needs a summary, "Match" needs search
    ''' text, "Filters" needs search text mentioning filter or where, and "Prior run" needs a
    ''' positive row count.
    ''' </summary>
    Private Function BuildCandidateCard(candidate As SavedExampleQueryCandidate, number As Integer, searchText As String) As String
        Dim facts = BuildDisplayFacts(candidate, searchText)
        Dim lines As New List(Of String) From {
            $"**{number}. {facts.Title}**"
        }
        lines.Add($"- **Source:** {BuildSourceLabel(candidate)}")
        If Not String.IsNullOrWhiteSpace(facts.Summary) Then lines.Add($"- **Useful for:** {facts.Summary}")
        If Not String.IsNullOrWhiteSpace(searchText) AndAlso Not String.IsNullOrWhiteSpace(facts.MatchReason) Then
            lines.Add($"- **Match:** {facts.MatchReason}")
        End If
        If SearchTextMentionsFilter(searchText) AndAlso Not String.IsNullOrWhiteSpace(facts.FilterSummary) Then
            lines.Add($"- **Filters:** {facts.FilterSummary}")
        End If
        If candidate IsNot Nothing AndAlso candidate.ResultRowCount > 0 Then
            lines.Add($"- **Prior run:** {candidate.ResultRowCount:N0} rows")
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' A number above 0 gives a "3. " prefix, otherwise a bullet. Details list the view, row count
    ''' and columns, and only the non-blank ones are kept; when none remain, only the name and
    ''' source label are shown.
    ''' </summary>
    Private Function BuildCandidateListLine(candidate As SavedExampleQueryCandidate, Optional number As Integer = 0) As String
        Dim prefix = If(number > 0, $"{number}. ", "- ")
        If candidate Is Nothing Then Return $"{prefix}Unknown saved example"

        Dim sourceLabel = BuildSourceLabel(candidate)
        Dim columns = BuildResultColumnsSummary(candidate.ResultColumns)
        Dim rowText = If(candidate.ResultRowCount > 0, $" rows={candidate.ResultRowCount:N0};", "")
        Dim viewText = If(String.IsNullOrWhiteSpace(candidate.SourceViewName), "", $" view={candidate.SourceViewName.Trim()};")
        Dim details = String.Join(" ", {viewText, rowText, If(String.IsNullOrWhiteSpace(columns), "", $" columns={columns}")}.
            Where(Function(item) Not String.IsNullOrWhiteSpace(item))).Trim()
        If String.IsNullOrWhiteSpace(details) Then
            Return $"{prefix}{candidate.Name} ({sourceLabel})"
        End If

        Return $"{prefix}{candidate.Name} ({sourceLabel}) - {details}"
    End Function

    ''' <summary>
    ''' Deduplicates by title, summary and source label, ignoring case. Numbers come from
    ''' lines.Count + 1, so they stay consecutive when duplicates are skipped. A limit of 0 or below
    ''' means no cap.
    ''' </summary>
    Private Function BuildCandidateChoiceLines(candidates As IEnumerable(Of SavedExampleQueryCandidate), limit As Integer) As List(Of String)
        Dim lines As New List(Of String)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each candidate In If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())
            If candidate Is Nothing Then Continue For

            Dim facts = BuildDisplayFacts(candidate, "")
            Dim key = String.Join("|", {facts.Title, facts.Summary, BuildSourceLabel(candidate)})
            If Not seen.Add(key) Then Continue For

            lines.Add(BuildCandidateChoiceLine(candidate, facts, lines.Count + 1))
            If limit > 0 AndAlso lines.Count >= limit Then Exit For
        Next

        Return lines
    End Function

    ''' <summary>
    ''' The source label is appended only for successful queries; example reports, the default,
    ''' carry no label on choice lines.
    ''' </summary>
    Private Function BuildCandidateChoiceLine(candidate As SavedExampleQueryCandidate, facts As SavedExampleDisplayFacts, number As Integer) As String
        Dim title = If(String.IsNullOrWhiteSpace(facts.Title), "Unknown saved example", facts.Title.Trim())
        Dim line = $"{number}. **{title}**"
        If IsSuccessfulQueryCandidate(candidate) Then
            line &= $" ({BuildSourceLabel(candidate)})"
        End If
        If Not String.IsNullOrWhiteSpace(facts.Summary) Then
            line &= $" - {facts.Summary.Trim()}"
        End If
        Return line
    End Function

    ''' <summary>
    ''' Order matters here. HasMatchingFilter reads MatchingPredicates, and FilterSummary and
    ''' MatchReason both read the facts object, so they must be computed after the fields they use.
    ''' A null candidate gets fixed placeholder text and no flags.
    ''' </summary>
    Private Function BuildDisplayFacts(candidate As SavedExampleQueryCandidate, searchText As String) As SavedExampleDisplayFacts
        Dim facts As New SavedExampleDisplayFacts With {.Candidate = candidate}
        If candidate Is Nothing Then
            facts.Title = "Unknown saved example"
            facts.Summary = "No saved-example details are available."
            facts.MatchReason = "The stored example could not be read."
            facts.FilterSummary = "No stored SQL was available to inspect."
            Return facts
        End If

        facts.Title = BuildFriendlyTitle(candidate)
        facts.Summary = BuildUserSummary(candidate)
        facts.MatchingPredicates = ExtractMatchingFilterPredicates(candidate.Sql, searchText)
        facts.HasMatchingFilter = facts.MatchingPredicates.Count > 0
        ' False whenever the WHERE-extraction delegate is Nothing, because the wrapper then
        ' returns an empty string.
        facts.HasAnyFilter = Not String.IsNullOrWhiteSpace(ExtractTopLevelWhereClause(candidate.Sql))
        facts.FilterSummary = BuildFilterSummary(candidate, searchText, facts)
        facts.MatchReason = BuildMatchReason(candidate, searchText, facts)

        Return facts
    End Function

    ''' <summary>
    ''' Tries Name, then Description, each cleaned and tested for usability. A non-null candidate
    ''' always has a summary, so the fallback reads like "Saved example with stored sql is available
    ''' for review." in the worst case.
    ''' </summary>
    Private Function BuildFriendlyTitle(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then Return "Saved example"

        For Each rawTitle In {candidate.Name, candidate.Description}
            Dim cleaned = CleanDisplayText(rawTitle)
            If IsUsableDisplayTitle(cleaned) Then Return cleaned
        Next

        Dim fallback = BuildUserSummary(candidate)
        If Not String.IsNullOrWhiteSpace(fallback) Then Return $"Saved example with {fallback.ToLowerInvariant()}"
        Return "Saved example"
    End Function

    ''' <summary>
    ''' Strips a "Purpose:" prefix, collapses whitespace and trims dashes. It then reduces "This
    ''' report lists X, showing..." or "Returns X for/with/where..." to X. For example, "Purpose:
    ''' Returns open claims for last month." becomes "open claims".
    ''' </summary>
    Private Function CleanDisplayText(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = Regex.Replace(text, "^(?i)\s*purpose\s*:\s*", "").Trim()
        text = Regex.Replace(text, "\s+", " ").Trim()
        text = text.Trim("-"c, " "c)

        Dim reportPurposeMatch = Regex.Match(text, "(?i)^this report lists (?<subject>.+?)(?:,\s*showing|\s+showing|\.)")
        If reportPurposeMatch.Success Then
            text = reportPurposeMatch.Groups("subject").Value.Trim()
        End If

        Dim returnMatch = Regex.Match(text, "(?i)^returns?\s+(?<subject>.+?)(?:\s+with\s+|\s+for\s+|\s+where\s+|\s+filtered\s+|\s+sorted\s+|\.)")
        If returnMatch.Success Then
            text = returnMatch.Groups("subject").Value.Trim()
        End If

        ' Keeps only the text before the first period, so a dotted name inside the text is also
        ' cut at its first dot.
        If text.Contains("."c) Then
            text = text.Split("."c)(0).Trim()
        End If

        Return text
    End Function

    ''' <summary>
    ''' Rejects text under 4 characters, text containing words typical of edit notes ("removed",
    ''' "sql", "top 10"), and text that starts with a command verb. "Sort by date" is rejected,
    ''' while "Open claims" passes.
    ''' </summary>
    Private Function IsUsableDisplayTitle(value As String) As Boolean
        Dim text = NormalizeSearchText(value)
        If String.IsNullOrWhiteSpace(text) OrElse text.Length < 4 Then Return False
        If Regex.IsMatch(text, "\b(?:current|removed|grounded|kept|requested|selected|fields|sql|join|joins|top\s+\d+|row\s+limit)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If
        If Regex.IsMatch(text, "^(?:sort|test|fix|retry|rerun|change|modify|update|remove|add|keep|use|run|pull|show)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Tries Description, then UserRequest, then a list of output fields, and finally a fixed
    ''' sentence. For a non-null candidate the result is therefore never empty.
    ''' </summary>
    Private Function BuildUserSummary(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then Return ""

        For Each rawSummary In {candidate.Description, candidate.UserRequest}
            Dim cleaned = CleanSummaryText(rawSummary)
            If IsUsableDisplaySummary(cleaned) Then Return cleaned
        Next

        Dim fieldSummary = BuildFriendlyResultColumnsSummary(candidate.ResultColumns)
        If Not String.IsNullOrWhiteSpace(fieldSummary) Then
            Return $"Stored SQL returns fields such as {fieldSummary}."
        End If

        Return "Stored SQL is available for review."
    End Function

    ''' <summary>
    ''' For example, "Useful for tracking late payments." loses its period, then its "useful for"
    ''' prefix, and is capitalized to "Tracking late payments".
    ''' </summary>
    Private Function CleanSummaryText(value As String) As String
        Dim text = CleanDisplayText(value)
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = Regex.Replace(text, "(?i)^use\s+this\s+pattern\s+to\s+", "").Trim()
        text = Regex.Replace(text, "(?i)^useful\s+when\s+you\s+need\s+", "").Trim()
        text = Regex.Replace(text, "(?i)^useful\s+for\s+", "").Trim()
        text = Regex.Replace(text, "\s+", " ").Trim()
        If text.Length > 0 Then text = Char.ToUpperInvariant(text(0)) & text.Substring(1)
        Return text
    End Function

    ''' <summary>
    ''' Needs at least 12 characters after normalization. Its blocked phrases are narrower than the
    ''' title rules, so "current" or "selected" alone do not disqualify a summary.
    ''' </summary>
    Private Function IsUsableDisplaySummary(value As String) As Boolean
        Dim text = NormalizeSearchText(value)
        If String.IsNullOrWhiteSpace(text) OrElse text.Length < 12 Then Return False
        If Regex.IsMatch(text, "\b(?:removed legacy|grounded|kept requested|selected status fields|sql|join|joins|top\s+\d+|row\s+limit)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uncapped, unlike the column summary fallback used in the fact sheets. Names are unqualified
    ''' and deduplicated case-insensitively, so "t.Amount" and "[Amount]" appear once.
    ''' </summary>
    Private Function BuildFriendlyResultColumnsSummary(columns As IEnumerable(Of String)) As String
        Dim cleaned = If(columns, Enumerable.Empty(Of String)()).
            Select(AddressOf CleanColumnDisplayName).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If cleaned.Count = 0 Then Return ""

        Return String.Join(", ", cleaned)
    End Function

    ''' <summary>
    ''' Strips brackets, quotes and backticks, then keeps the part after the last dot. For example,
    ''' "[dbo].[Orders].[OrderId]" becomes "OrderId". A trailing dot is left in place, so "Amount."
    ''' stays as written.
    ''' </summary>
    Private Function CleanColumnDisplayName(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = text.Replace("[", "").Replace("]", "").Replace("""", "").Replace("`", "")
        Dim dotIndex = text.LastIndexOf("."c)
        If dotIndex >= 0 AndAlso dotIndex < text.Length - 1 Then
            text = text.Substring(dotIndex + 1)
        End If
        Return Regex.Replace(text, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Keeps schema qualifiers, unlike column names, and takes at most 8 distinct names after
    ''' cleaning.
    ''' </summary>
    Private Function BuildReferencedTablesSummary(candidate As SavedExampleQueryCandidate) As String
        Dim tables = ResolveReferencedTables(candidate).
            Select(AddressOf CleanSqlObjectDisplayName).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(8).
            ToList()

        Return String.Join(", ", tables)
    End Function

    ''' <summary>
    ''' Result columns come first, then SQL output expressions, each shortened to 140 characters; 12
    ''' distinct items are kept after merging.
    ''' </summary>
    Private Function BuildOutputExpressionSummary(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then Return ""

        Dim outputs As New List(Of String)
        outputs.AddRange((If(candidate.ResultColumns, New List(Of String)())).
            Select(AddressOf CleanColumnDisplayName).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)))
        outputs.AddRange((If(candidate.OutputExpressions, New List(Of String)())).
            Select(AddressOf CleanSqlExpressionDisplayName).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)))

        Return String.Join(", ", outputs.Distinct(StringComparer.OrdinalIgnoreCase).Take(12))
    End Function

    ''' <summary>
    ''' Takes at most 4 join predicates, each with whitespace collapsed and shortened to 220
    ''' characters, separated by " | ".
    ''' </summary>
    Private Function BuildJoinSummary(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing OrElse String.IsNullOrWhiteSpace(candidate.Sql) Then Return ""

        Dim joins = ExtractTopLevelJoinPredicates(candidate.Sql).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) TrimForPrompt(Regex.Replace(item.Trim(), "\s+", " "), 220)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(4).
            ToList()

        Return String.Join(" | ", joins)
    End Function

    ''' <summary>
    ''' Stored ReferencedTables win whenever at least one is non-blank. Otherwise the SQL is parsed
    ''' through the delegate, which yields an empty list when that delegate is Nothing.
    ''' </summary>
    Private Function ResolveReferencedTables(candidate As SavedExampleQueryCandidate) As List(Of String)
        If candidate Is Nothing Then Return New List(Of String)()

        Dim persisted = (If(candidate.ReferencedTables, New List(Of String)())).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) item.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If persisted.Count > 0 Then Return persisted

        Return ExtractSqlTableSequence(candidate.Sql).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Select(Function(item) item.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Keeps dots, so "[dbo].[Orders]" becomes "dbo.Orders" rather than just "Orders".
    ''' </summary>
    Private Shared Function CleanSqlObjectDisplayName(value As String) As String
        Dim text = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = text.Replace("[", "").Replace("]", "")
        text = text.Replace("""", "").Replace("`", "")
        Return Regex.Replace(text, "\s+", " ").Trim()
    End Function

    Private Function CleanSqlExpressionDisplayName(value As String) As String
        Dim text = CleanSqlObjectDisplayName(value)
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Return TrimForPrompt(text, 140)
    End Function

    ''' <summary>
    ''' Expands an identifier into spaced, joined and suffix variants, so search words can match
    ''' camelCase or underscore names. For example, "dbo.CustomerOrderLines" adds "Customer Order
    ''' Lines", "CustomerOrderLines", "Order Lines", "OrderLines" and "Lines".
    ''' </summary>
    Private Shared Function BuildIdentifierSearchText(value As String) As String
        Dim cleaned = CleanSqlObjectDisplayName(value)
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""

        Dim variants As New List(Of String) From {cleaned}
        For Each dottedPart In cleaned.Split("."c)
            Dim parts = SplitIdentifierComponents(dottedPart)
            If parts.Count = 0 Then Continue For

            variants.Add(String.Join(" ", parts))
            variants.Add(String.Join("", parts))
            If parts.Count > 1 Then
                For startIndex = 0 To parts.Count - 1
                    Dim tail = parts.Skip(startIndex).ToList()
                    variants.Add(String.Join(" ", tail))
                    variants.Add(String.Join("", tail))
                Next
            End If
        Next

        Return String.Join(" ", variants.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Inserts a space at each lower-case-or-digit to upper-case boundary, then splits on anything
    ''' that is not a letter or digit, underscores included. "order_TotalAmt" gives order, Total,
    ''' Amt, while "SQLTable" stays one part because it has no such boundary.
    ''' </summary>
    Private Shared Function SplitIdentifierComponents(value As String) As List(Of String)
        Return Regex.Split(Regex.Replace(If(value, "").Trim(), "([a-z0-9])([A-Z])", "$1 $2"), "[^A-Za-z0-9]+").
            Select(Function(item) item.Trim()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            ToList()
    End Function

    ''' <summary>
    ''' The first hit wins, checked in this order: matching filter, output column, referenced table,
    ''' output expression, name/description/request, raw SQL. The fallback echoes the trimmed search
    ''' text.
    ''' </summary>
    Private Function BuildMatchReason(candidate As SavedExampleQueryCandidate, searchText As String, facts As SavedExampleDisplayFacts) As String
        If candidate Is Nothing Then Return ""
        If facts IsNot Nothing AndAlso facts.HasMatchingFilter Then Return "the stored SQL has a matching filter."

        Dim targetTokens = BuildFilterTargetTokens(searchText)
        Dim resultColumns = If(candidate.ResultColumns, New List(Of String)())
        ' Column names are compared as written. Tables and expressions go through
        ' BuildIdentifierSearchText first, so camelCase parts of those can match.
        If targetTokens.Count > 0 AndAlso resultColumns.Any(Function(columnName) TextContainsTarget(columnName, targetTokens)) Then
            Return "it includes a matching output field, but the stored SQL does not show a matching filter."
        End If

        Dim referencedTables = ResolveReferencedTables(candidate)
        If targetTokens.Count > 0 AndAlso referencedTables.Any(Function(tableName) TextContainsTarget(BuildIdentifierSearchText(tableName), targetTokens)) Then
            Return "it references a table or view that matches the search term."
        End If

        Dim outputExpressions = If(candidate.OutputExpressions, New List(Of String)())
        If targetTokens.Count > 0 AndAlso outputExpressions.Any(Function(expression) TextContainsTarget(BuildIdentifierSearchText(expression), targetTokens)) Then
            Return "its SQL output expressions match the search term."
        End If

        Dim metaText = String.Join(" ", {If(candidate.Name, ""), If(candidate.Description, ""), If(candidate.UserRequest, "")})
        If targetTokens.Count > 0 AndAlso TextContainsTarget(metaText, targetTokens) Then
            Return "its saved description or request mentions the search term."
        End If

        If targetTokens.Count > 0 AndAlso TextContainsTarget(candidate.Sql, targetTokens) Then
            Return "the stored SQL mentions the search term."
        End If

        Return $"it matched the saved-example search for {(If(searchText, "").Trim())}."
    End Function

    ''' <summary>
    ''' Matching predicates are listed as written. Otherwise the text says whether the SQL has no
    ''' WHERE clause or only unrelated filters. When the WHERE delegate is Nothing, the "no WHERE
    ''' clause" wording is always chosen.
    ''' </summary>
    Private Function BuildFilterSummary(candidate As SavedExampleQueryCandidate, searchText As String, facts As SavedExampleDisplayFacts) As String
        Dim targetText = BuildFilterTargetDisplayText(searchText)
        If facts IsNot Nothing AndAlso facts.MatchingPredicates IsNot Nothing AndAlso facts.MatchingPredicates.Count > 0 Then
            Return String.Join("; ", facts.MatchingPredicates.Select(Function(predicate) (If(predicate, "")).Trim()))
        End If

        If String.IsNullOrWhiteSpace(ExtractTopLevelWhereClause(If(candidate?.Sql, ""))) Then
            Return $"No matching {targetText} filter found; the stored SQL has no WHERE clause."
        End If

        Return $"No matching {targetText} filter found. Other filters exist in the stored SQL."
    End Function

    ''' <summary>
    ''' Keeps the WHERE pieces that mention a target token, deduplicated case-insensitively and
    ''' limited to the first 6. No search tokens means no matches, even when filters exist.
    ''' </summary>
    Private Function ExtractMatchingFilterPredicates(sql As String, searchText As String) As List(Of String)
        Dim matches As New List(Of String)
        Dim whereClause = ExtractTopLevelWhereClause(sql)
        If String.IsNullOrWhiteSpace(whereClause) Then Return matches

        Dim targetTokens = BuildFilterTargetTokens(searchText)
        If targetTokens.Count = 0 Then Return matches

        For Each predicate In SplitSqlWherePredicates(whereClause)
            If TextContainsTarget(predicate, targetTokens) Then
                matches.Add(predicate.Trim())
            End If
        Next

        Return matches.Where(Function(predicate) Not String.IsNullOrWhiteSpace(predicate)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(6).
            ToList()
    End Function

    ''' <summary>
    ''' Splits on every AND or OR with whitespace around it, whatever the nesting. For example, "a =
    ''' 1 AND (b = 2 OR c = 3)" yields "a = 1", "(b = 2" and "c = 3)".
    ''' </summary>
    Private Shared Function SplitSqlWherePredicates(whereClause As String) As List(Of String)
        Dim clause = (If(whereClause, "")).Trim()
        If String.IsNullOrWhiteSpace(clause) Then Return New List(Of String)()

        Return Regex.Split(clause, "(?i)\s+(?:AND|OR)\s+").
            Select(Function(part) part.Trim(" "c, ControlChars.Tab)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToList()
    End Function

    ''' <summary>
    ''' Tokens are lower-cased words of 3 or more characters from the normalized text, minus stop
    ''' words. Any token starting with "disp" also adds four fixed aliases. For example,
    ''' "disposition filters for claims" yields disposition, dispo, disp, dsdisp and claims.
    ''' </summary>
    Private Function BuildFilterTargetTokens(searchText As String) As HashSet(Of String)
        Dim searchStopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "and", "are", "both", "example", "examples", "filter", "filters", "for",
            "found", "in", "object", "of", "saved", "show", "sql", "table", "the",
            "those", "view", "what", "which", "with"
        }
        Dim targetTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each match As Match In Regex.Matches(NormalizeSearchText(searchText), "\b[A-Za-z0-9_]{3,}\b")
            Dim token = match.Value.Trim().ToLowerInvariant()
            If Not searchStopWords.Contains(token) Then
                targetTokens.Add(token)
                If token.StartsWith("dispo", StringComparison.OrdinalIgnoreCase) OrElse
                   token.StartsWith("disp", StringComparison.OrdinalIgnoreCase) OrElse
                   token.Contains("dispostion") OrElse
                   token.Contains("disposition") Then
                    targetTokens.Add("disposition")
                    targetTokens.Add("dispo")
                    targetTokens.Add("disp")
                    targetTokens.Add("dsdisp")
                End If
            End If
        Next

        Return targetTokens
    End Function

    ''' <summary>
    ''' A text token counts as a hit when it equals a target, contains it, or is contained in it, so
    ''' matching runs both ways. The target "status" hits "statuscode", and the text token "stat"
    ''' also hits "status"; text tokens shorter than three characters never match that way.
    ''' Targets go through NormalizeSearchText again before comparing.
    ''' </summary>
    Private Function TextContainsTarget(text As String, targetTokens As HashSet(Of String)) As Boolean
        Dim normalized = NormalizeSearchText(text)
        If String.IsNullOrWhiteSpace(normalized) OrElse targetTokens Is Nothing OrElse targetTokens.Count = 0 Then Return False

        ' Underscores count as word characters, so "status_code" stays one token. It is then hit
        ' by the target "status" through the contains test, not through equality.
        Dim tokens = Regex.Matches(normalized, "\b[A-Za-z0-9_]{2,}\b").
            Cast(Of Match)().
            Select(Function(match) match.Value.ToLowerInvariant()).
            ToList()
        For Each targetToken In targetTokens
            Dim normalizedTarget = NormalizeSearchText(targetToken)
            If String.IsNullOrWhiteSpace(normalizedTarget) Then Continue For
            If tokens.Any(Function(token)
                              Return String.Equals(token, normalizedTarget, StringComparison.OrdinalIgnoreCase) OrElse
                                     token.Contains(normalizedTarget) OrElse
                                     (token.Length >= 3 AndAlso normalizedTarget.Contains(token))
                          End Function) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Checks the raw search text, not the normalized text, and decides only whether cards show a
    ''' Filters line.
    ''' </summary>
    Private Shared Function SearchTextMentionsFilter(searchText As String) As Boolean
        Return Regex.IsMatch(If(searchText, ""), "\b(?:filter|filters|where)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Without the delegate, null becomes an empty string and the text is only trimmed; case and
    ''' punctuation are kept.
    ''' </summary>
    Private Function NormalizeSearchText(value As String) As String
        If _callbacks.NormalizeSearchText Is Nothing Then Return (If(value, "")).Trim()
        Return _callbacks.NormalizeSearchText.Invoke(value)
    End Function

    ''' <summary>
    ''' Without the delegate, the text is cut hard at maxLength and then trimmed, so 130 characters
    ''' with a limit of 120 keep the first 120. A limit of 0 or below disables cutting.
    ''' </summary>
    Private Function TrimForPrompt(value As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim text = (If(value, "")).Trim()
            If maxLength > 0 AndAlso text.Length > maxLength Then
                Return text.Substring(0, maxLength).Trim()
            End If
            Return text
        End If
        Return _callbacks.TrimForPrompt.Invoke(value, maxLength)
    End Function

    ''' <summary>
    ''' Without the delegate, the first 12 non-blank column names are taken as written, with no
    ''' cleaning or deduplication.
    ''' </summary>
    Private Function BuildResultColumnsSummary(columns As IEnumerable(Of String)) As String
        If _callbacks.BuildResultColumnsSummary Is Nothing Then
            Return String.Join(", ", If(columns, Enumerable.Empty(Of String)()).
                               Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                               Take(12))
        End If
        Return _callbacks.BuildResultColumnsSummary.Invoke(columns)
    End Function

    ''' <summary>
    ''' Always returns a list. A missing delegate and a Nothing result both become empty, so callers
    ''' can chain LINQ directly.
    ''' </summary>
    Private Function ExtractSqlTableSequence(sql As String) As List(Of String)
        If _callbacks.ExtractSqlTableSequence Is Nothing Then Return New List(Of String)()
        Return If(_callbacks.ExtractSqlTableSequence.Invoke(sql), New List(Of String)())
    End Function

    ''' <summary>
    ''' Always returns a list; a missing delegate or a Nothing result both yield no joins.
    ''' </summary>
    Private Function ExtractTopLevelJoinPredicates(sql As String) As List(Of String)
        If _callbacks.ExtractTopLevelJoinPredicates Is Nothing Then Return New List(Of String)()
        Return If(_callbacks.ExtractTopLevelJoinPredicates.Invoke(sql), New List(Of String)())
    End Function

    ''' <summary>
    ''' Returns "" when the delegate is Nothing but passes its result through unchanged, which may
    ''' be Nothing. Every caller tests it with IsNullOrWhiteSpace first.
    ''' </summary>
    Private Function ExtractTopLevelWhereClause(sql As String) As String
        If _callbacks.ExtractTopLevelWhereClause Is Nothing Then Return ""
        Return _callbacks.ExtractTopLevelWhereClause.Invoke(sql)
    End Function

End Class
