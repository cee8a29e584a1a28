' Chooses stored example reports and previously successful queries that are close enough to the
' user's latest request to be reused without writing new SQL. SelectRelevantExamples pulls a
' knowledge selection through a host callback, keeps the example_report lane, filters out examples
' not needed for the current SQL revision when the host asks for that, and trims to the
' connection's limit. The two Select…Direct/Authoritative functions normalize the message once,
' admit only candidates that pass the reuse rules, and rank them by retrieval score plus a local
' text score. AreSqlFiltersGroundedForDirectReuse checks that the WHERE literals of reused SQL
' come from the request. Host behaviour is injected through _callbacks, and each wrapper falls
' back when its delegate is absent.
Imports System.Text.RegularExpressions

''' <summary>
''' Selects authoritative examples and successful-query matches for direct reuse and
''' applies the strict coverage rules that protect semantically near but wrong matches
''' from short-circuiting SQL generation.
''' </summary>
Friend NotInheritable Class ReportBuilderDirectKnowledgeReuseSelectionService

    ''' <summary>
    ''' Words that suggest the user wants the stored query changed rather than repeated. It is
    ''' matched against the normalized request, and a match stops token-based reuse of a successful
    ''' query unless the request text equals the stored text exactly.
    ''' </summary>
    Private Shared ReadOnly RequestNuancePattern As New Regex(
        "\b(?:add|include|exclude|drop|remove|omit|without|except|instead|but|not needed|don't need|do not need|front|before|after|first|last|full|only|also|filter|where|sort|order|group|rename|alias|update|modify|change|adjust|revise)\b",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Never Nothing after construction, so the wrappers in the Host callbacks region only need to
    ''' check each delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderDirectKnowledgeReuseSelectionCallbacks

    Friend Sub New(callbacks As ReportBuilderDirectKnowledgeReuseSelectionCallbacks)
        ' A missing callbacks object becomes an empty one, so every wrapper takes its built-in
        ' fallback.
        _callbacks = If(callbacks, New ReportBuilderDirectKnowledgeReuseSelectionCallbacks())
    End Sub

    ''' <summary>
    ''' Selects the example-report items that should appear as direct-reuse candidates,
    ''' honoring the lane evidence policy and the per-connection context limit.
    ''' </summary>
    Friend Function SelectRelevantExamples(context As ReportBuilderRequestContext) As ReportBuilderExampleSelection
        Dim selection As New ReportBuilderExampleSelection()
        ' Without a connection there is no profile or knowledge store to read, so an untouched
        ' selection is returned.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then Return selection

        Try
            ' The wrapper turns a missing callback or a Nothing result into an empty selection, so
            ' the lookups below never hit Nothing here.
            Dim knowledgeSelection = EnsureKnowledgeSelection(context)
            ' When the declared evidence needs do not ask for the example_report lane, no examples
            ' are offered at all.
            If Not ReportBuilderKnowledgeEvidenceContractService.HasModelSelection(context.DeclaredEvidenceNeeds, "example_report") Then Return selection

            ' Computed once for the whole list; when True, each example must then pass
            ' IsExampleNeededForCurrentSqlRevision to stay.
            Dim suppressExamplesForCurrentSql = ShouldSuppressExamplesForCurrentSqlRevision(context, knowledgeSelection)
            Dim selectionStatus As String = ""
            ' The lane selection receives the connection's MaxExampleReports and then has the
            ' revision filter applied. selectionStatus is passed in but is not read again in this
            ' method.
            Dim selectedItems = ReportBuilderKnowledgeEvidenceContractService.SelectForLane(
                knowledgeSelection.ExampleReports,
                context.DeclaredEvidenceNeeds,
                "example_report",
                ResolveContextLimits(context).MaxExampleReports,
                selectionStatus).
                Where(Function(item) Not suppressExamplesForCurrentSql OrElse IsExampleNeededForCurrentSqlRevision(item, context)).
                ToList()

            ' The limit is applied again after the revision filter, and the profile is loaded a
            ' second time to get it.
            selection.Primary = ApplyExampleLimit(selectedItems, ResolveContextLimits(context).MaxExampleReports, context)
            ' Alternatives is always left empty by this method.
            selection.Alternatives = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()
        Catch
        End Try

        ' Any exception above is swallowed, so callers receive whatever had been assigned before
        ' the failure instead of an exception.
        Return selection
    End Function

    ''' <summary>
    ''' Returns the highest-value directly reusable example template whose SQL can be
    ''' reused verbatim for the work-request context.
    ''' </summary>
    Friend Function SelectDirectReusableExampleTemplate(
        examples As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
        latestUserMessage As String) As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)

        ' Blank messages are rejected because direct reuse rests entirely on matching the request
        ' text.
        If examples Is Nothing OrElse String.IsNullOrWhiteSpace(latestUserMessage) Then
            Return Nothing
        End If

        ' Normalized once so the exact-equality checks and the scoring compare the same text.
        Dim normalizedRequest = NormalizeSearchText(latestUserMessage)
        ' Ranked by retrieval Score plus the local legacy score, with ties broken by name, where a
        ' missing name sorts as an empty string. Example: A has Score 40 and legacy 156 (name
        ' contained, 120, plus two shared name tokens, 36), so 196. B has Score 60 and legacy 120,
        ' so 180. A wins.
        Return examples.
            Where(Function(exampleMatch)
                      ' An example needs a non-blank SqlTemplate, and its normalized name or user
                      ' request must equal the normalized request. Near matches never pass.
                      Return exampleMatch IsNot Nothing AndAlso
                          exampleMatch.Item IsNot Nothing AndAlso
                          Not String.IsNullOrWhiteSpace(exampleMatch.Item.SqlTemplate) AndAlso
                          CanReuseExampleSqlDirectly(exampleMatch, normalizedRequest)
                  End Function).
            Select(Function(exampleMatch) New With {.ExampleMatch = exampleMatch, .LegacyScore = ScoreAuthoritativeExampleMatch(exampleMatch.Item, normalizedRequest)}).
            OrderByDescending(Function(item) item.ExampleMatch.Score + item.LegacyScore).
            ThenBy(Function(item) If(item.ExampleMatch.Item.Name, ""), StringComparer.OrdinalIgnoreCase).
            Select(Function(item) item.ExampleMatch).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' Returns the highest-value successful query match that passes the strict direct-
    ''' reuse coverage rules.
    ''' </summary>
    Friend Function SelectAuthoritativeSuccessfulQuery(
        queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)),
        latestUserMessage As String) As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)

        ' A missing list or a blank message yields no match rather than an error.
        If queries Is Nothing OrElse String.IsNullOrWhiteSpace(latestUserMessage) Then
            Return Nothing
        End If

        Dim normalizedRequest = NormalizeSearchText(latestUserMessage)
        ' Ranked by retrieval Score plus legacy score, then by higher UseCount, then by the most
        ' recent LastUsedAtUtc.
        Return queries.
            Where(Function(queryMatch)
                      Return queryMatch IsNot Nothing AndAlso
                          queryMatch.Item IsNot Nothing AndAlso
                          Not String.IsNullOrWhiteSpace(queryMatch.Item.Sql) AndAlso
                          CanReuseSuccessfulQueryDirectly(queryMatch, normalizedRequest)
                  End Function).
            Select(Function(queryMatch) New With {.QueryMatch = queryMatch, .LegacyScore = ScoreAuthoritativeSuccessfulQueryMatch(queryMatch.Item, normalizedRequest)}).
            Where(Function(item)
                      ' Candidates need a retrieval Score of at least 45 and a strong reuse
                      ' signal. So a query accepted by CanReuseSuccessfulQueryDirectly through
                      ' exact text equality is still dropped here if its retrieval sub-scores are
                      ' weak.
                      Return item.QueryMatch.Score >= 45 AndAlso
                             (item.LegacyScore >= 24 OrElse HasStrongSuccessfulQueryReuseSignal(item.QueryMatch, normalizedRequest)) AndAlso
                             HasStrongSuccessfulQueryReuseSignal(item.QueryMatch, normalizedRequest)
                  End Function).
            OrderByDescending(Function(item) item.QueryMatch.Score + item.LegacyScore).
            ThenByDescending(Function(item) item.QueryMatch.Item.UseCount).
            ThenByDescending(Function(item) item.QueryMatch.Item.LastUsedAtUtc).
            Select(Function(item) item.QueryMatch).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' Confirms that direct SQL reuse keeps any user-supplied literal filters grounded
    ''' in the current request.
    ''' </summary>
    Friend Function AreSqlFiltersGroundedForDirectReuse(context As ReportBuilderRequestContext, sql As String) As Boolean
        ' A query with no top-level WHERE has no filters that could drift from the request, so it
        ' is accepted.
        Dim whereClause = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(sql)
        If String.IsNullOrWhiteSpace(whereClause) Then Return True

        ' Request tokens come from the focused overlap text, or from the effective task request
        ' when no callback is set. With no tokens, no filter can be grounded, so reuse is refused.
        Dim requestTokens As HashSet(Of String) = ExtractFilterGroundingTokens(BuildFocusedRequestOverlapText(context))
        If requestTokens.Count = 0 Then Return False

        ' Every string literal, numeric literal and parameter-name token must appear in the
        ' request. Example: WHERE Region = 'North_East' AND Days > 30 needs north_east, north,
        ' east and 30. For the request "north east over 30 days", the whole token north_east is
        ' missing, so the check fails.
        Dim filterLiteralTokens = ExtractSqlFilterLiteralTokens(whereClause)
        ' Placeholders come only from the host callback; without it, only literals are checked.
        Dim filterParameters = ExtractVdmParameterPlaceholders(whereClause).
            SelectMany(Function(parameterName) ExtractFilterGroundingTokens(parameterName)).
            ToList()
        For Each filterParameter In filterParameters
            filterLiteralTokens.Add(filterParameter)
        Next
        If filterLiteralTokens.Count > 0 AndAlso filterLiteralTokens.Any(Function(token) Not requestTokens.Contains(token)) Then
            Return False
        End If

        ' Predicate tokens are the identifiers and numbers left after string literals are blanked
        ' and SQL keywords are removed.
        Dim filterTokens = ExtractSqlFilterPredicateTokens(whereClause)
        ' When only literals were found (already all grounded), the result is True. A clause with
        ' neither literals nor predicate tokens yields False.
        If filterTokens.Count = 0 Then Return filterLiteralTokens.Count > 0

        ' At least one column-side token must be mentioned. Example: for WHERE o.Status = 'Open',
        ' the request must contain "status" or "o", on top of "open".
        Return filterTokens.Any(Function(token) requestTokens.Contains(token))
    End Function

    ''' <summary>
    ''' Falls back to the store's default limits when there is no connection, when the profile or
    ''' its ContextLimits is Nothing, or when loading throws.
    ''' </summary>
    Private Shared Function ResolveContextLimits(context As ReportBuilderRequestContext) As KnowledgeContextLimits
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then
            Return ConnectionKnowledgeStore.CreateDefaultContextLimits()
        End If

        Try
            ' A new store is built for the connection on every call and its profile is read fresh.
            Dim profile = New ConnectionKnowledgeStore(context.ConnectionName).LoadProfile()
            Return If(profile?.ContextLimits, ConnectionKnowledgeStore.CreateDefaultContextLimits())
        Catch
            Return ConnectionKnowledgeStore.CreateDefaultContextLimits()
        End Try
    End Function

    Private Shared Function ApplyExampleLimit(
        items As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)),
        maxItems As Integer,
        context As ReportBuilderRequestContext) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))

        ' Despite its name, preLimitCount holds the item list, and a Nothing list becomes empty.
        Dim preLimitCount = If(items, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)))
        ' A negative limit is clamped to 0, which trims every item away.
        Dim effectiveMax = Math.Max(0, maxItems)
        ' Within the limit, the same list instance is returned and nothing is logged.
        If preLimitCount.Count <= effectiveMax Then Return preLimitCount

        ' Trimming is logged only when a chat id exists. Example: 7 items with a limit of 5 logs
        ' PreLimitCount 7, MaxItems 5 and DroppedCount 2. Logging failures are swallowed so they
        ' cannot stop selection.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.ChatId) Then
            Try
                BridgitChatLogger.LogEvent(
                    context.ChatId,
                    "reportbuilder.knowledge_context_profile_limit_applied",
                    New With {
                        .StageName = "Direct Example Reuse",
                        .EvidenceLane = "example_report",
                        .PreLimitCount = preLimitCount.Count,
                        .MaxItems = effectiveMax,
                        .DroppedCount = Math.Max(0, preLimitCount.Count - effectiveMax)
                    },
                    context.ConnectionName,
                    BridgitChatType.ReportBuilder.ToString())
            Catch
            End Try
        End If

        ' Keeps the first effectiveMax items in their incoming order, so the caller's ranking
        ' decides which survive.
        Return preLimitCount.Take(effectiveMax).ToList()
    End Function

    ''' <summary>
    ''' Decides whether an example still adds value while the user is revising existing SQL: it must
    ''' bring a new table with task overlap, or share enough vocabulary with the task.
    ''' </summary>
    Private Function IsExampleNeededForCurrentSqlRevision(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
        context As ReportBuilderRequestContext) As Boolean

        If item Is Nothing OrElse item.Item Is Nothing OrElse context Is Nothing Then Return False

        ' Task tokens combine the latest message with the effective task request, so a short
        ' follow-up like "add region" keeps the earlier context.
        Dim taskTokens As HashSet(Of String) = ExtractKnowledgeFieldTokens(
            String.Join(" ", If(context.LatestUserMessage, ""), BuildEffectiveTaskRequest(context)))
        ' With no task tokens there is nothing to justify the example, so it is dropped.
        If taskTokens.Count = 0 Then Return False

        ' When no current SQL resolves, the table list is empty, so any table in the example
        ' counts as new.
        Dim currentTables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(ResolveCurrentSqlForModification(context))
        Dim exampleTables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(item.Item.SqlTemplate)
        Dim exampleSql = item.Item.SqlTemplate
        ' An example that adds at least one table absent from the current SQL is kept if
        ' CountTokenOverlap finds two or more task tokens in its SQL template.
        If exampleTables.Any(Function(tableName) Not currentTables.Contains(tableName, StringComparer.OrdinalIgnoreCase)) AndAlso
           ReportBuilderKnowledgeTextScoringService.CountTokenOverlap(String.Join(" ", taskTokens), exampleSql, 3) >= 2 Then
            Return True
        End If

        ' Otherwise the comparison widens to all descriptive fields and the template.
        Dim exampleText = String.Join(" ",
                                      If(item.Item.Name, ""),
                                      If(item.Item.Description, ""),
                                      If(item.Item.UserRequest, ""),
                                      If(item.Item.FinishedReportDescription, ""),
                                      If(item.Item.SqlTemplate, ""))
        Dim exampleTokens = ExtractKnowledgeFieldTokens(exampleText)

        ' The required overlap is min(2, task token count). Example: task tokens {customer,
        ' balance, region} sharing customer and region with the example gives 2 ≥ 2, so it is
        ' kept; a single task token needs only one match.
        Return taskTokens.Intersect(exampleTokens, StringComparer.OrdinalIgnoreCase).Count() >= Math.Min(2, taskTokens.Count)
    End Function

    Private Shared Function ExtractSqlFilterLiteralTokens(whereClause As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(whereClause) Then Return tokens

        ' The pattern accepts doubled quotes inside a literal. Example: 'O''Brien' is trimmed and
        ' unescaped to O'Brien, which yields the tokens o and brien.
        For Each stringLiteral As Match In Regex.Matches(whereClause, "'(?:''|[^'])*'")
            Dim literalValue = stringLiteral.Value.Trim("'"c).Replace("''", "'").Trim()
            AddFilterGroundingTokens(tokens, literalValue)
        Next

        ' String literals are blanked first so digits inside them are not counted again as numeric
        ' literals.
        Dim literalBlankedWhere = Regex.Replace(whereClause, "'(?:''|[^'])*'", " ")
        ' Lookarounds skip digits that touch letters, digits or underscores, so t2 or col1
        ' contribute nothing. The sign is captured but removed later by tokenizing, and -3.5
        ' yields 3 and 5.
        For Each numericLiteral As Match In Regex.Matches(literalBlankedWhere, "(?<![A-Za-z_\d])[-+]?\d+(?:\.\d+)?(?![A-Za-z_\d])")
            AddFilterGroundingTokens(tokens, numericLiteral.Value)
        Next

        Return tokens
    End Function

    Private Shared Function ExtractSqlFilterPredicateTokens(whereClause As String) As HashSet(Of String)
        ' Literal text is removed so only column names, aliases, functions and bare numbers
        ' remain.
        Dim tokens As HashSet(Of String) = ExtractFilterGroundingTokens(Regex.Replace(If(whereClause, ""), "'(?:''|[^'])*'", " "))
        For Each keyword In GetSqlFilterKeywordTokens()
            tokens.Remove(keyword)
        Next
        Return tokens
    End Function

    Private Shared Function ExtractFilterGroundingTokens(text As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddFilterGroundingTokens(tokens, text)
        Return tokens
    End Function

    ''' <summary>
    ''' Splits text into word runs, lowercases them, and adds each whole word plus its underscore
    ''' parts. Example: order_date adds order_date, order and date; full_name adds full_name and
    ''' name, because full is a keyword.
    ''' </summary>
    Private Shared Sub AddFilterGroundingTokens(tokens As HashSet(Of String), text As String)
        If tokens Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        For Each token As Match In Regex.Matches(text, "[A-Za-z0-9_]+")
            Dim value = token.Value.Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(value) Then Continue For

            AddSingleFilterToken(tokens, value)

            For Each part In value.Split({"_"c}, StringSplitOptions.RemoveEmptyEntries)
                AddSingleFilterToken(tokens, part)
            Next
        Next
    End Sub

    Private Shared Sub AddSingleFilterToken(tokens As HashSet(Of String), token As String)
        If tokens Is Nothing OrElse String.IsNullOrWhiteSpace(token) Then Return

        Dim value = token.Trim().ToLowerInvariant()
        ' Keywords are excluded so the request never has to repeat SQL grammar words to ground a
        ' filter.
        If value.Length = 0 OrElse GetSqlFilterKeywordTokens().Contains(value) Then Return

        tokens.Add(value)
    End Sub

    Private Shared Function GetSqlFilterKeywordTokens() As HashSet(Of String)
        ' A Static local, built once on first use and reused by every call; its case-insensitive
        ' comparer lets mixed-case words match.
        Static keywords As New HashSet(Of String)(New String() {
            "and",
            "or",
            "not",
            "null",
            "is",
            "in",
            "like",
            "between",
            "exists",
            "select",
            "from",
            "where",
            "join",
            "inner",
            "left",
            "right",
            "full",
            "outer",
            "on",
            "case",
            "when",
            "then",
            "else",
            "end",
            "as",
            "coalesce",
            "ltrim",
            "rtrim",
            "cast",
            "convert",
            "dateadd",
            "datediff",
            "getdate",
            "dbo"
        }, StringComparer.OrdinalIgnoreCase)

        Return keywords
    End Function

    ''' <summary>
    ''' Only an exact match of the normalized request to the example's normalized name or user
    ''' request allows verbatim reuse; the description and template never qualify.
    ''' </summary>
    Private Shared Function CanReuseExampleSqlDirectly(
        exampleMatch As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
        normalizedRequest As String) As Boolean

        If exampleMatch Is Nothing OrElse exampleMatch.Item Is Nothing Then Return False

        Dim exampleReport As KnowledgeExampleReport = exampleMatch.Item

        If String.IsNullOrWhiteSpace(normalizedRequest) Then Return False

        Dim exampleName As String = NormalizeSearchText(exampleReport.Name)
        Dim exampleUserRequest As String = NormalizeSearchText(exampleReport.UserRequest)

        If String.Equals(normalizedRequest, exampleName, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedRequest, exampleUserRequest, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function CanReuseSuccessfulQueryDirectly(
        queryMatch As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
        normalizedRequest As String) As Boolean

        If queryMatch Is Nothing OrElse queryMatch.Item Is Nothing Then Return False

        Dim successfulQuery As KnowledgeSuccessfulQuery = queryMatch.Item

        If String.IsNullOrWhiteSpace(normalizedRequest) Then Return False
        ' Disabled queries are never reused, even when the text matches exactly.
        If successfulQuery.DisabledAtUtc.HasValue Then Return False

        Dim queryRequest As String = NormalizeSearchText(successfulQuery.UserRequest)
        Dim queryDescription As String = NormalizeSearchText(successfulQuery.Description)

        ' Exact equality is tested before the nuance check, so a stored request that itself says
        ' "sort by name" can still be reused when repeated word for word.
        If String.Equals(normalizedRequest, queryRequest, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedRequest, queryDescription, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' Past exact equality, any modification word makes the request too specific for a stored
        ' query.
        If RequestNuancePattern.IsMatch(normalizedRequest) Then Return False

        ' A request with no usable tokens cannot show coverage, so reuse is refused.
        Dim requestTokens = ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(normalizedRequest)
        If requestTokens.Count = 0 Then Return False

        Dim requestMatchesRequest = ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(queryRequest)
        ' Accepted when every request token appears among the stored request's tokens, so the
        ' request may be a shorter form of it but may not add words.
        If requestMatchesRequest.Count > 0 AndAlso requestTokens.All(Function(token) requestMatchesRequest.Contains(token)) Then
            Return True
        End If

        Dim requestMatchesDescription = ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(queryDescription)
        If requestMatchesDescription.Count > 0 AndAlso requestTokens.All(Function(token) requestMatchesDescription.Contains(token)) Then
            Return True
        End If

        ' Last path: the retrieval sub-scores must carry the decision on their own.
        If Not HasStrongSuccessfulQueryReuseSignal(queryMatch, normalizedRequest) Then Return False
        If RequestNuancePattern.IsMatch(normalizedRequest) Then
            Return ComputeSuccessfulQueryReuseTokenCoverage(successfulQuery, normalizedRequest) >= 0.35
        End If

        Return True
    End Function

    ''' <summary>
    ''' Requires Score ≥ 45, then one of: ExactScore ≥ 16; Semantic ≥ 16 with Structured ≥ 8;
    ''' Semantic ≥ 12 with Structured ≥ 14; or Semantic ≥ 12, Structured ≥ 10 and coverage ≥ 0.45.
    ''' Example: Semantic 13, Structured 11 and coverage 0.5 passes, but the same scores with
    ''' coverage 0.4 fail.
    ''' </summary>
    Private Shared Function HasStrongSuccessfulQueryReuseSignal(
        queryMatch As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery),
        normalizedRequest As String) As Boolean

        If queryMatch Is Nothing OrElse queryMatch.Item Is Nothing OrElse String.IsNullOrWhiteSpace(normalizedRequest) Then Return False
        If queryMatch.Score < 45 Then Return False
        If queryMatch.ExactScore >= 16 Then Return True
        If queryMatch.SemanticScore >= 16 AndAlso queryMatch.StructuredScore >= 8 Then Return True
        If queryMatch.SemanticScore >= 12 AndAlso queryMatch.StructuredScore >= 14 Then Return True
        Return queryMatch.SemanticScore >= 12 AndAlso
               queryMatch.StructuredScore >= 10 AndAlso
               ComputeSuccessfulQueryReuseTokenCoverage(queryMatch.Item, normalizedRequest) >= 0.45
    End Function

    ''' <summary>
    ''' Returns the share of request tokens found anywhere in the stored request, description,
    ''' explanation, result columns or SQL, from 0 to 1. Example: 3 of 4 request tokens found gives
    ''' 0.75.
    ''' </summary>
    Private Shared Function ComputeSuccessfulQueryReuseTokenCoverage(
        successfulQuery As KnowledgeSuccessfulQuery,
        normalizedRequest As String) As Double

        If successfulQuery Is Nothing OrElse String.IsNullOrWhiteSpace(normalizedRequest) Then Return 0

        Dim requestTokens = ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(normalizedRequest)
        ' An empty request token set would make the division meaningless, so it scores 0.
        If requestTokens.Count = 0 Then Return 0

        Dim queryTokens = ReportBuilderKnowledgeTextScoringService.GetDirectReuseTokens(
            String.Join(" ",
                        If(successfulQuery.UserRequest, ""),
                        If(successfulQuery.Description, ""),
                        If(successfulQuery.Explanation, ""),
                        String.Join(" ", If(successfulQuery.ResultColumns, New List(Of String)())),
                        If(successfulQuery.Sql, "")))
        ' A stored query with no tokens cannot cover anything.
        If queryTokens.Count = 0 Then Return 0

        Dim overlapCount = requestTokens.Intersect(queryTokens, StringComparer.OrdinalIgnoreCase).Count()
        Return CDbl(overlapCount) / CDbl(requestTokens.Count)
    End Function

    ''' <summary>
    ''' Adds 120 when the request contains the whole normalized name and 120 more for the whole user
    ''' request, then 18, 20 and 8 per shared identifier token with the name, user request and
    ''' description. Example: name contained (120), two shared name tokens (36) and one description
    ''' token (8) gives 164.
    ''' </summary>
    Private Shared Function ScoreAuthoritativeExampleMatch(exampleReport As KnowledgeExampleReport, normalizedRequest As String) As Double
        Dim score As Double = 0
        Dim exampleName As String = NormalizeSearchText(exampleReport.Name)
        Dim exampleUserRequest As String = NormalizeSearchText(exampleReport.UserRequest)
        Dim exampleDescription As String = NormalizeSearchText(exampleReport.Description)

        If Not String.IsNullOrWhiteSpace(exampleName) AndAlso
           normalizedRequest.Contains(exampleName, StringComparison.OrdinalIgnoreCase) Then
            score += 120
        End If

        If Not String.IsNullOrWhiteSpace(exampleUserRequest) AndAlso
           normalizedRequest.Contains(exampleUserRequest, StringComparison.OrdinalIgnoreCase) Then
            score += 120
        End If

        Dim requestTokens As HashSet(Of String) = ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(normalizedRequest)
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(exampleName), StringComparer.OrdinalIgnoreCase).Count() * 18
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(exampleUserRequest), StringComparer.OrdinalIgnoreCase).Count() * 20
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(exampleDescription), StringComparer.OrdinalIgnoreCase).Count() * 8

        Return score
    End Function

    ''' <summary>
    ''' Same scheme as the example score with its own weights: whole-text containment of the request
    ''' adds 140 and of the description 80, and shared tokens add 22, 12 and 6 for request,
    ''' description and explanation.
    ''' </summary>
    Private Shared Function ScoreAuthoritativeSuccessfulQueryMatch(
        successfulQuery As KnowledgeSuccessfulQuery,
        normalizedRequest As String) As Double

        Dim score As Double = 0
        Dim queryRequest As String = NormalizeSearchText(successfulQuery.UserRequest)
        Dim queryDescription As String = NormalizeSearchText(successfulQuery.Description)
        Dim queryExplanation As String = NormalizeSearchText(successfulQuery.Explanation)

        If Not String.IsNullOrWhiteSpace(queryRequest) AndAlso
           normalizedRequest.Contains(queryRequest, StringComparison.OrdinalIgnoreCase) Then
            score += 140
        End If

        If Not String.IsNullOrWhiteSpace(queryDescription) AndAlso
           normalizedRequest.Contains(queryDescription, StringComparison.OrdinalIgnoreCase) Then
            score += 80
        End If

        Dim requestTokens As HashSet(Of String) = ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(normalizedRequest)
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(queryRequest), StringComparer.OrdinalIgnoreCase).Count() * 22
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(queryDescription), StringComparer.OrdinalIgnoreCase).Count() * 12
        score += requestTokens.Intersect(ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(queryExplanation), StringComparer.OrdinalIgnoreCase).Count() * 6

        Return score
    End Function

#Region "Host callbacks"

    Private Function BuildKnowledgeContextPolicy(stageName As String) As KnowledgeContextPolicy
        If _callbacks.BuildKnowledgeContextPolicy Is Nothing Then Return New KnowledgeContextPolicy()
        Return _callbacks.BuildKnowledgeContextPolicy.Invoke(stageName)
    End Function

    ''' <summary>
    ''' Both a missing delegate and a Nothing result give an empty selection, so callers can read
    ''' its lists directly.
    ''' </summary>
    Private Function EnsureKnowledgeSelection(context As ReportBuilderRequestContext) As KnowledgeRetrievalSelection
        If _callbacks.EnsureKnowledgeSelection Is Nothing Then Return New KnowledgeRetrievalSelection()
        Return If(_callbacks.EnsureKnowledgeSelection.Invoke(context), New KnowledgeRetrievalSelection())
    End Function

    ''' <summary>
    ''' Without a callback, examples are never suppressed during SQL revision.
    ''' </summary>
    Private Function ShouldSuppressExamplesForCurrentSqlRevision(
        context As ReportBuilderRequestContext,
        knowledgeSelection As KnowledgeRetrievalSelection) As Boolean

        Return _callbacks.ShouldSuppressExamplesForCurrentSqlRevision IsNot Nothing AndAlso
            _callbacks.ShouldSuppressExamplesForCurrentSqlRevision.Invoke(context, knowledgeSelection)
    End Function

    Private Function IsExampleReportRelevantToStage(
        item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport),
        context As ReportBuilderRequestContext,
        policy As KnowledgeContextPolicy) As Boolean

        If _callbacks.IsExampleReportRelevantToStage Is Nothing Then Return True
        Return _callbacks.IsExampleReportRelevantToStage.Invoke(item, context, policy)
    End Function

    ''' <summary>
    ''' Falls back to identifier tokens when no callback is set, and turns a Nothing result into an
    ''' empty case-insensitive set.
    ''' </summary>
    Private Function ExtractKnowledgeFieldTokens(text As String) As HashSet(Of String)
        If _callbacks.ExtractKnowledgeFieldTokens Is Nothing Then Return ReportBuilderKnowledgeTextScoringService.ExtractIdentifierTokens(text)
        Return If(_callbacks.ExtractKnowledgeFieldTokens.Invoke(text), New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Without a callback, no placeholders are found, so parameters add no grounding requirement.
    ''' </summary>
    Private Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        If _callbacks.ExtractVdmParameterPlaceholders Is Nothing Then Return New List(Of String)()
        Return If(_callbacks.ExtractVdmParameterPlaceholders.Invoke(sql), New List(Of String)())
    End Function

    ''' <summary>
    ''' An empty string stands for "no SQL being modified", and later table extraction then finds no
    ''' tables.
    ''' </summary>
    Private Function ResolveCurrentSqlForModification(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveCurrentSqlForModification Is Nothing Then Return ""
        Return If(_callbacks.ResolveCurrentSqlForModification.Invoke(context), "")
    End Function

    Private Function BuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        ' The fallback trims EffectiveUserRequest; a callback's result is returned as given, with
        ' only Nothing replaced.
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then Return If(context?.EffectiveUserRequest, "").Trim()
        Return If(_callbacks.BuildEffectiveTaskRequest.Invoke(context), "")
    End Function

    Private Function BuildFocusedRequestOverlapText(context As ReportBuilderRequestContext) As String
        ' Falls back to the effective task request, which itself may come from its own callback.
        If _callbacks.BuildFocusedRequestOverlapText Is Nothing Then Return BuildEffectiveTaskRequest(context)
        Return If(_callbacks.BuildFocusedRequestOverlapText.Invoke(context), "")
    End Function

    ''' <summary>
    ''' All equality and containment checks use this one normalizer, so stored and incoming text are
    ''' compared in the same form.
    ''' </summary>
    Private Shared Function NormalizeSearchText(text As String) As String
        Return ReportBuilderKnowledgeTextScoringService.NormalizeSearchText(text)
    End Function

#End Region

End Class
