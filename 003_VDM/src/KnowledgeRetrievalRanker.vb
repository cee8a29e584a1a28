' Ranks a connection's stored knowledge (join rules, example reports, successful queries, repair
' lessons and user memories) against the user's current request. SelectRelevantKnowledge first
' turns the request into one RequestProfile of token sets, an optional embedding and outcome
' history, and keys the index entries by category and source id. Each Rank method then resolves
' every item to an index entry and scores it; example reports and successful queries build a
' fallback entry when the index has none. Every scorer starts from ScoreBase, adds
' category-specific bonuses and ends with FinalizeScore, which derives Recall and Total. Ranked
' lists keep only positive totals and are capped per category, except the join-rule fallback,
' which returns unscored rules.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

''' <summary>
''' Keeps no instance state; the instance methods read only their arguments and the shared compiled
''' patterns.
''' </summary>
Friend NotInheritable Class KnowledgeRetrievalRanker

    ''' <summary>
    ''' Caps the example-report and successful-query lists; the other categories use the limits
    ''' passed to RankItems (25, 20 and 12).
    ''' </summary>
    Private Const MaxGeneralCandidatePool As Integer = 100

    ''' <summary>
    ''' Per-candidate score parts. Recall and Total are derived from the others by FinalizeScore, so
    ''' each scorer must call it last or both stay zero.
    ''' </summary>
    Private NotInheritable Class CandidateScore
        Public Property Total As Double
        Public Property Recall As Double
        Public Property Semantic As Double
        Public Property Structured As Double
        Public Property Exact As Double
        Public Property Lexical As Double
        Public Property Synonym As Double
        Public Property Learned As Double
        Public Property Identifier As Double
        Public Property Outcome As Double
    End Class

    ''' <summary>
    ''' Holds everything derived once from the request for comparison with every index entry; its
    ''' sets and the dictionary compare case-insensitively, matching OverlapCount.
    ''' </summary>
    Private NotInheritable Class RequestProfile
        Public Property NormalizedText As String = ""
        Public Property SchemaFingerprint As String = ""
        Public Property Tokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property SynonymTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property LearnedTokens As Dictionary(Of String, Double) = New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Public Property IdentifierTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property TableTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property ColumnTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property MeasureTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property DateTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property GroupingTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property OutputKinds As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property SourceAffinityTokens As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' May be Nothing or empty, in which case Semantic is zero for every entry.
        ''' </summary>
        Public Property QueryEmbedding As List(Of Single)
        Public Property QueryEmbeddingModel As String = ""
        Public Property OutcomeRecords As List(Of KnowledgeRetrievalOutcomeRecord) = New List(Of KnowledgeRetrievalOutcomeRecord)
        Public Property RequestSignature As String = ""
        Public Property ProviderKind As String = ""
        Public Property ProviderVersion As String = ""
    End Class

    Private Shared ReadOnly CurrentQueryModificationPattern As New Regex(
        "\b(?:alias|aliases|rename|renam(?:e|ing)|update|modify|change|adjust|revise|rewrite|remove|drop|omit|add|include|exclude|filter|sort|order|group|join|use|apply)\b.{0,60}\b(?:query|sql|statement|field|fields|column|columns|result|results|output|alias|aliases|filter|filters|where|order by|group by|join|prefix|suffix|name|names)\b|\b(?:make|have)\b.{0,20}\b(?:the\s+)?(?:fields|columns|results|query)\b.{0,20}\b(?:alias|aliased|renamed)\b|\b(?:use|apply)\b.{0,20}\b(?:field descriptions?|column descriptions?|aliases?)\b",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Captures the token after FROM or JOIN, allowing brackets and dots, e.g. "[dbo].[Orders]"; a
    ''' name containing spaces or double quotes is cut at the first such character.
    ''' </summary>
    Private Shared ReadOnly SqlTablePattern As New Regex(
        "\b(?:FROM|JOIN)\s+([A-Za-z0-9_\.\[\]]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Matches words of at least three characters that start with an ASCII letter; the character
    ''' classes cover both cases, so no ignore-case option is needed.
    ''' </summary>
    Private Shared ReadOnly IdentifierPattern As New Regex(
        "\b[A-Za-z][A-Za-z0-9_]{2,}\b",
        RegexOptions.Compiled)

    ''' <summary>
    ''' Returns an empty selection when profile is Nothing. A missing index or entry list is
    ''' replaced with an empty one, so every category is still ranked: join rules then fall back to
    ''' their unscored order, and example reports and successful queries are scored from fallback
    ''' entries. The five Rank calls are independent and share the same request profile and lookup.
    ''' </summary>
    Public Function SelectRelevantKnowledge(
        profile As ConnectionKnowledgeProfile,
        index As KnowledgeRetrievalIndex,
        request As KnowledgeRetrievalRequestContext) As KnowledgeRetrievalSelection
        Dim selection As New KnowledgeRetrievalSelection()
        If profile Is Nothing Then Return selection

        Dim safeIndex = If(index, New KnowledgeRetrievalIndex())
        If safeIndex.Entries Is Nothing Then safeIndex.Entries = New List(Of KnowledgeRetrievalIndexEntry)()
        Dim requestData = BuildRequestProfile(request, safeIndex)
        ' Outcome records come from the knowledge profile, not the request, so they are attached
        ' after BuildRequestProfile; ComputeOutcomeScore reads them through the request profile.
        requestData.OutcomeRecords = If(profile.RetrievalOutcomeRecords, New List(Of KnowledgeRetrievalOutcomeRecord)())
        ' Keys come from KnowledgeRetrievalIndexBuilder.BuildKeyForLookup and compare
        ' case-insensitively; two entries producing the same key make ToDictionary throw an
        ' ArgumentException, which is not caught here.
        Dim entryLookup = safeIndex.Entries.
            Where(Function(entry) entry IsNot Nothing).
            ToDictionary(Function(entry) KnowledgeRetrievalIndexBuilder.BuildKeyForLookup(entry), StringComparer.OrdinalIgnoreCase)

        selection.JoinRules = RankJoinRules(profile, entryLookup, requestData)
        selection.ExampleReports = RankExampleReports(profile, entryLookup, requestData)
        selection.SuccessfulQueries = RankSuccessfulQueries(profile, entryLookup, requestData)
        selection.RepairLessons = RankRepairLessons(profile, entryLookup, requestData)
        selection.Memories = RankMemories(profile, entryLookup, requestData)
        selection.LoadedIndexEntryCount = safeIndex.Entries.Count
        ' Records only that the request carried a non-empty embedding, not whether any entry's
        ' embedding was compared with it.
        selection.RequestEmbeddingUsed = requestData.QueryEmbedding IsNot Nothing AndAlso requestData.QueryEmbedding.Count > 0
        selection.RequestEmbeddingModel = If(request?.QueryEmbeddingModel, "").Trim()
        selection.RequestEmbeddingCacheHit = If(request?.QueryEmbeddingCacheHit, False)
        selection.RequestEmbeddingStatus = If(request?.QueryEmbeddingStatus, "not_attempted")
        Return selection
    End Function

    ''' <summary>
    ''' Builds every token set the scorers compare with entry token sets. Plain, synonym,
    ''' identifier, measure, date, grouping and output-kind tokens come from the labelled embedding
    ''' text, so section labels such as "Current task" also add their words. Table and column tokens
    ''' come only from the report context and latest message, plus the declared evidence lists.
    ''' </summary>
    Private Function BuildRequestProfile(request As KnowledgeRetrievalRequestContext, index As KnowledgeRetrievalIndex) As RequestProfile
        Dim embeddingRequestText = BuildEmbeddingRequestText(request)
        Dim result As New RequestProfile() With {
            .NormalizedText = NormalizeText(embeddingRequestText)
        }
        result.Tokens = ExtractTokens(result.NormalizedText, 3)
        result.SynonymTokens = KnowledgeRetrievalVocabulary.ExpandGenericConceptTokens(result.Tokens)
        ' Learned expansions that already appear as plain tokens are dropped so they are not
        ' counted twice. When the vocabulary yields one token more than once, its highest weight
        ' is kept, e.g. weights 0.4 and 0.7 become 0.7.
        result.LearnedTokens = KnowledgeRetrievalIndexBuilder.ExpandLearnedTokens(result.Tokens, index?.LearnedVocabulary).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Token) AndAlso Not result.Tokens.Contains(item.Token)).
            GroupBy(Function(item) item.Token, StringComparer.OrdinalIgnoreCase).
            ToDictionary(Function(group) group.Key, Function(group) group.Max(Function(item) item.Weight), StringComparer.OrdinalIgnoreCase)
        result.IdentifierTokens = ExtractIdentifierTokens(embeddingRequestText)
        ' Only FROM or JOIN clauses in the report context or latest message produce table tokens;
        ' the evidence table names on the next line are added through identifier extraction
        ' instead.
        result.TableTokens = ExtractSqlTableTokens($"{request?.CurrentReportContext} {request?.LatestUserMessage}")
        AddScoringTokens(result.TableTokens, request?.EvidenceTables)
        result.ColumnTokens = ExtractIdentifierTokens($"{request?.CurrentReportContext} {request?.LatestUserMessage}")
        AddScoringTokens(result.ColumnTokens, request?.EvidenceFields)
        AddScoringTokens(result.ColumnTokens, request?.EvidenceOutputs)
        AddScoringTokens(result.ColumnTokens, request?.EvidenceFilters)
        AddScoringTokens(result.ColumnTokens, request?.EvidenceJoins)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceFields)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceTables)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceFilters)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceOutputs)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceJoins)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceSelectedExamples)
        AddScoringTokens(result.IdentifierTokens, request?.EvidenceRepairNeeds)
        result.MeasureTokens = ExtractVocabularyMatches(embeddingRequestText, "(?:count|sum|avg|average|min|max|total|totals|amount|balance|fee|fees|commission|commissions|payout|payment|payments|hours|hourly)")
        result.DateTokens = ExtractVocabularyMatches(embeddingRequestText, "(?:date|dates|day|days|week|weeks|month|months|quarter|quarters|year|years|period|periods|between|before|after|daily|weekly|monthly)")
        result.GroupingTokens = ExtractVocabularyMatches(embeddingRequestText, "(?:group|grouping|grouped|summary|summarize|summarized|aggregate|aggregated|detail|detailed|rollup|totals?)")
        result.OutputKinds = ExtractOutputKinds(embeddingRequestText)
        ' View and connection names are normalized whole, e.g. "Sales-Summary" becomes "sales
        ' summary", so they must equal an entry's source-affinity token as a whole phrase; blank
        ' names are skipped.
        result.SourceAffinityTokens = New HashSet(Of String)(
            {
                NormalizeText(request?.ViewName),
                NormalizeText(request?.ConnectionName)
            }.Where(Function(item) Not String.IsNullOrWhiteSpace(item)),
            StringComparer.OrdinalIgnoreCase)
        result.SchemaFingerprint = If(request?.SchemaFingerprint, "").Trim()
        result.ProviderKind = If(request?.ProviderKind, "").Trim()
        result.ProviderVersion = If(request?.ProviderVersion, "").Trim()
        ' Uses the latest message alone when there is one and falls back to the full embedding
        ' text; ComputeOutcomeScore compares this signature with each record's signature to choose
        ' the context-fit factor.
        result.RequestSignature = ConnectionKnowledgeStore.BuildRequestSignature(If(
            String.IsNullOrWhiteSpace(request?.LatestUserMessage),
            embeddingRequestText,
            request.LatestUserMessage))
        result.QueryEmbedding = request?.QueryEmbedding
        result.QueryEmbeddingModel = If(request?.QueryEmbeddingModel, "").Trim()
        Return result
    End Function

    ''' <summary>
    ''' Joins all seven evidence lists in a fixed order, separated by spaces, for the "Declared
    ''' evidence needs" section; a Nothing request yields an empty string.
    ''' </summary>
    Private Shared Function BuildDeclaredEvidenceText(request As KnowledgeRetrievalRequestContext) As String
        If request Is Nothing Then Return ""

        Dim parts As New List(Of String)
        AddEvidenceText(parts, request.EvidenceFields)
        AddEvidenceText(parts, request.EvidenceTables)
        AddEvidenceText(parts, request.EvidenceFilters)
        AddEvidenceText(parts, request.EvidenceOutputs)
        AddEvidenceText(parts, request.EvidenceJoins)
        AddEvidenceText(parts, request.EvidenceSelectedExamples)
        AddEvidenceText(parts, request.EvidenceRepairNeeds)
        Return String.Join(" ", parts).Trim()
    End Function

    ''' <summary>
    ''' Each value is trimmed; a Nothing list and blank values add nothing.
    ''' </summary>
    Private Shared Sub AddEvidenceText(parts As IList(Of String), values As IEnumerable(Of String))
        If parts Is Nothing OrElse values Is Nothing Then Return
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then
                parts.Add(value.Trim())
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values are not added as raw text: each goes through ExtractIdentifierTokens, so "OrderDate"
    ''' adds the whole identifier and its camel-case parts, but only those that pass the vocabulary
    ''' filters.
    ''' </summary>
    Private Shared Sub AddScoringTokens(target As HashSet(Of String), values As IEnumerable(Of String))
        If target Is Nothing OrElse values Is Nothing Then Return
        For Each value In values
            For Each token In ExtractIdentifierTokens(value)
                target.Add(token)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Disabled and quarantined rules are excluded, and rules without an index entry are skipped
    ''' rather than given a fallback entry; the top 25 by score are kept. When none scores above
    ''' zero, the same eligible rules come back unscored, preferred first and then by FromTable,
    ''' still capped at 25, so join rules are returned whenever any rule is eligible.
    ''' </summary>
    Private Function RankJoinRules(
        profile As ConnectionKnowledgeProfile,
        entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry),
        request As RequestProfile) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule))
        Dim ranked = RankItems(
            If(profile.JoinRules, New List(Of KnowledgeJoinRule)()).
                Where(Function(item) item IsNot Nothing AndAlso item.IsEnabled AndAlso Not item.QuarantinedAtUtc.HasValue).
                ToList(),
            Function(item) FindEntry(entryLookup, "join_rule", item.Id),
            request,
            AddressOf ScoreJoinRuleCandidate,
            25,
            Nothing)

        If ranked.Count > 0 Then Return ranked

        Return If(profile.JoinRules, New List(Of KnowledgeJoinRule)()).
            Where(Function(item) item IsNot Nothing AndAlso item.IsEnabled AndAlso Not item.QuarantinedAtUtc.HasValue).
            OrderByDescending(Function(item) item.IsPreferred).
            ThenBy(Function(item) item.FromTable, StringComparer.OrdinalIgnoreCase).
            Select(Function(item) New KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule) With {.Item = item}).
            Take(25).
            ToList()
    End Function

    ''' <summary>
    ''' Skips reports with a blank SqlTemplate. It looks up the index entry by id, builds one from
    ''' the report itself when that entry is absent, and drops reports whose entry is disabled.
    ''' Unlike RankItems, ties on Score and RecallScore are broken by Name, and up to
    ''' MaxGeneralCandidatePool reports are kept.
    ''' </summary>
    Private Function RankExampleReports(
        profile As ConnectionKnowledgeProfile,
        entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry),
        request As RequestProfile) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))
        Dim candidates = If(profile.ExampleReports, New List(Of KnowledgeExampleReport)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)).
            Select(Function(exampleReport)
                       Dim entry = FindEntry(entryLookup, "example_report", exampleReport.Id)
                       If entry Is Nothing Then
                           entry = BuildFallbackExampleReportEntry(exampleReport)
                       End If
                       If entry Is Nothing OrElse Not entry.IsEnabled Then
                           Return Nothing
                       End If

                       Dim scoreResult = ScoreExampleCandidate(request, entry, exampleReport)
                       ' A total of zero means no part of the report matched, so it is discarded
                       ' before sorting.
                       If scoreResult Is Nothing OrElse scoreResult.Total <= 0.0R Then
                           Return Nothing
                       End If

                       Return New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport) With {
                           .Item = exampleReport,
                           .Score = scoreResult.Total,
                           .RecallScore = scoreResult.Recall,
                           .SemanticScore = scoreResult.Semantic,
                           .StructuredScore = scoreResult.Structured,
                           .ExactScore = scoreResult.Exact,
                           .LexicalScore = scoreResult.Lexical,
                           .SynonymScore = scoreResult.Synonym,
                           .LearnedScore = scoreResult.Learned,
                           .IdentifierScore = scoreResult.Identifier,
                           .OutcomeScore = scoreResult.Outcome
                       }
                   End Function).
            Where(Function(item) item IsNot Nothing).
            ToList()

        Dim rankedCandidates = candidates.
            OrderByDescending(Function(item) item.Score).
            ThenByDescending(Function(item) item.RecallScore).
            ThenBy(Function(item) If(item.Item?.Name, ""), StringComparer.OrdinalIgnoreCase).
            Take(MaxGeneralCandidatePool).
            ToList()

        Return rankedCandidates
    End Function

    ''' <summary>
    ''' Eligibility is decided by
    ''' ConnectionKnowledgeMaintenanceService.IsSuccessfulQueryRuntimeEligible using the request's
    ''' schema fingerprint. Entries resolve as for example reports, with a fallback entry built from
    ''' the query when the index has none.
    ''' </summary>
    Private Function RankSuccessfulQueries(
        profile As ConnectionKnowledgeProfile,
        entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry),
        request As RequestProfile) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))
        Dim candidates = (If(profile.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)())).
            Where(Function(item) ConnectionKnowledgeMaintenanceService.IsSuccessfulQueryRuntimeEligible(item, request.SchemaFingerprint)).
            Select(Function(item)
                       Dim entry = FindEntry(entryLookup, "successful_query", item.Id)
                       If entry Is Nothing Then
                           entry = BuildFallbackSuccessfulQueryEntry(item)
                       End If
                       If entry Is Nothing OrElse Not entry.IsEnabled Then
                           Return Nothing
                       End If

                       Dim scoreResult = ScoreSuccessfulQueryCandidate(request, entry, item)
                       If scoreResult Is Nothing OrElse scoreResult.Total <= 0.0R Then
                           Return Nothing
                       End If

                       Return New KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery) With {
                           .Item = item,
                           .Score = scoreResult.Total,
                           .RecallScore = scoreResult.Recall,
                           .SemanticScore = scoreResult.Semantic,
                           .StructuredScore = scoreResult.Structured,
                           .ExactScore = scoreResult.Exact,
                           .LexicalScore = scoreResult.Lexical,
                           .SynonymScore = scoreResult.Synonym,
                           .LearnedScore = scoreResult.Learned,
                           .IdentifierScore = scoreResult.Identifier,
                           .OutcomeScore = scoreResult.Outcome
                       }
                   End Function).
            Where(Function(item) item IsNot Nothing).
            ToList()

        Dim rankedItems = candidates.
            OrderByDescending(Function(item) item.Score).
            ThenByDescending(Function(item) item.RecallScore).
            ThenBy(Function(item) If(item.Item?.Description, ""), StringComparer.OrdinalIgnoreCase).
            ToList()

        ' Sorting comes first so that GroupBy, which keeps groups in order of first appearance and
        ' items in source order, leaves the highest-ranked query for each shape signature. For
        ' example, two queries over the same tables scoring 40 and 25 collapse to the 40 one, so
        ' near-duplicates cannot fill the pool.
        Return rankedItems.
            GroupBy(Function(item) BuildSuccessfulQueryShapeSignature(item.Item), StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            Take(MaxGeneralCandidatePool).
            ToList()
    End Function

    ''' <summary>
    ''' Keeps at most 20 positive-scoring lessons; when totals are equal, the most recently used
    ''' lesson comes first, because the comparison orders right before left.
    ''' </summary>
    Private Function RankRepairLessons(
        profile As ConnectionKnowledgeProfile,
        entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry),
        request As RequestProfile) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson))
        Return RankItems(
            If(profile.RepairLessons, New List(Of KnowledgeRepairLesson)()).
                Where(Function(item) ConnectionKnowledgeMaintenanceService.IsRepairLessonRuntimeEligible(item, request.SchemaFingerprint)).
                ToList(),
            Function(item) FindEntry(entryLookup, "repair_lesson", item.Id),
            request,
            AddressOf ScoreRepairLessonCandidate,
            20,
            Function(left, right) right.LastUsedAtUtc.CompareTo(left.LastUsedAtUtc))
    End Function

    ''' <summary>
    ''' Memories with blank content are dropped before ranking; at most 12 are kept, and when totals
    ''' are equal the oldest CreatedAtUtc comes first.
    ''' </summary>
    Private Function RankMemories(
        profile As ConnectionKnowledgeProfile,
        entryLookup As IDictionary(Of String, KnowledgeRetrievalIndexEntry),
        request As RequestProfile) As List(Of KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory))
        Dim safeMemories = If(profile.UserMemories, New List(Of KnowledgeUserMemory)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Content)).
            ToList()
        Return RankItems(
            safeMemories,
            Function(item) FindEntry(entryLookup, "memory", item.Id),
            request,
            AddressOf ScoreMemoryCandidate,
            12,
            Function(left, right) left.CreatedAtUtc.CompareTo(right.CreatedAtUtc))
    End Function

    ''' <summary>
    ''' Drops items whose entry cannot be resolved or whose scorer returns Nothing. The list is
    ''' sorted by Total and then Recall; when a tieBreaker is given it is re-sorted by Total and the
    ''' tie-breaker, so Recall no longer orders ties. Only positive totals are kept, up to
    ''' broadLimit, and at least one slot remains even if broadLimit is zero or negative.
    ''' </summary>
    Private Function RankItems(Of T)(
        items As IEnumerable(Of T),
        entryResolver As Func(Of T, KnowledgeRetrievalIndexEntry),
        request As RequestProfile,
        scoreFunc As Func(Of RequestProfile, KnowledgeRetrievalIndexEntry, T, CandidateScore),
        Optional broadLimit As Integer = 25,
        Optional tieBreaker As Comparison(Of T) = Nothing) As List(Of KnowledgeRetrievalRankedItem(Of T))
        Dim candidates = items.
            Select(Function(item)
                       Dim entry = entryResolver.Invoke(item)
                       If entry Is Nothing Then Return Nothing
                       Dim scoreResult = scoreFunc.Invoke(request, entry, item)
                       Return New With {.Item = item, .Score = scoreResult}
                   End Function).
            Where(Function(item) item IsNot Nothing AndAlso item.Score IsNot Nothing).
            OrderByDescending(Function(item) item.Score.Total).
            ThenByDescending(Function(item) item.Score.Recall).
            ToList()

        If tieBreaker IsNot Nothing Then
            candidates = candidates.
                OrderByDescending(Function(item) item.Score.Total).
                ThenBy(Function(item) item.Item, Comparer(Of T).Create(tieBreaker)).
                ToList()
        End If

        Return candidates.
            Where(Function(item) item.Score.Total > 0.0R).
            Take(Math.Max(1, broadLimit)).
            Select(Function(item) New KnowledgeRetrievalRankedItem(Of T) With {
                .Item = item.Item,
                .Score = item.Score.Total,
                .RecallScore = item.Score.Recall,
                .SemanticScore = item.Score.Semantic,
                .StructuredScore = item.Score.Structured,
                .ExactScore = item.Score.Exact,
                .LexicalScore = item.Score.Lexical,
                .SynonymScore = item.Score.Synonym,
                .LearnedScore = item.Score.Learned,
                .IdentifierScore = item.Score.Identifier,
                .OutcomeScore = item.Score.Outcome
            }).
            ToList()
    End Function

    ''' <summary>
    ''' On top of ScoreBase, each shared output kind adds 4 more (7 in all with the base 3), each
    ''' shared source-affinity token adds 5, and an exact source-view match adds 12. For example, a
    ''' report on view "Sales Summary" gains 12 while that view is active, even if the entry lists
    ''' no affinity tokens.
    ''' </summary>
    Private Function ScoreExampleCandidate(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry, candidate As KnowledgeExampleReport) As CandidateScore
        Dim score = ScoreBase(request, entry)
        score.Exact += ExactMatchScore(request, $"{candidate.Name} {candidate.UserRequest}", entry)
        score.Structured += OverlapCount(request.OutputKinds, entry.OutputKinds) * 4
        score.Structured += OverlapCount(request.SourceAffinityTokens, entry.SourceAffinityTokens) * 5
        If Not String.IsNullOrWhiteSpace(candidate.SourceViewName) AndAlso request.SourceAffinityTokens.Contains(NormalizeText(candidate.SourceViewName)) Then
            score.Structured += 12
        End If
        FinalizeScore(score)
        Return score
    End Function

    ''' <summary>
    ''' Adds to the base structured score: 4 per shared column (6 in all), 6 per shared table (10 in
    ''' all), and 4 per shared grouping or date token (6 each in all). Use count adds 0 to 8. Use
    ''' count and recency raise Total even with no text match, so a much-used query can rank without
    ''' overlap.
    ''' </summary>
    Private Function ScoreSuccessfulQueryCandidate(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry, candidate As KnowledgeSuccessfulQuery) As CandidateScore
        Dim score = ScoreBase(request, entry)
        score.Exact += ExactMatchScore(request, $"{candidate.Description} {candidate.UserRequest} {candidate.Explanation} {candidate.PromotedExampleReportName}", entry)
        score.Structured += OverlapCount(request.ColumnTokens, entry.ColumnTokens) * 4
        score.Structured += OverlapCount(request.TableTokens, entry.TableTokens) * 6
        score.Structured += OverlapCount(request.GroupingTokens, entry.GroupingTokens) * 4
        score.Structured += OverlapCount(request.DateTokens, entry.DateTokens) * 4
        score.Structured += Math.Min(Math.Max(candidate.UseCount, 0), 8)
        ' Adds 5 when used within three days and 2 within fourteen; a LastUsedAtUtc left at its
        ' default gives an age of thousands of years and no bonus.
        Dim ageInDays = (DateTime.UtcNow - candidate.LastUsedAtUtc).TotalDays
        If ageInDays <= 3 Then
            score.Structured += 5
        ElseIf ageInDays <= 14 Then
            score.Structured += 2
        End If
        FinalizeScore(score)
        Return score
    End Function

    ''' <summary>
    ''' Returning Nothing when both fingerprints are present and differ makes RankItems drop the
    ''' lesson; a blank fingerprint on either side matches anything.
    ''' </summary>
    Private Function ScoreRepairLessonCandidate(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry, candidate As KnowledgeRepairLesson) As CandidateScore
        If Not String.IsNullOrWhiteSpace(candidate.SchemaFingerprint) AndAlso
           Not String.IsNullOrWhiteSpace(request.SchemaFingerprint) AndAlso
           Not String.Equals(candidate.SchemaFingerprint, request.SchemaFingerprint, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Dim score = ScoreBase(request, entry)
        score.Exact += ExactMatchScore(request, $"{candidate.Guidance} {candidate.ValidatorIssueSummary} {candidate.AffectedTable} {candidate.AffectedColumn}", entry)
        ' Column and table overlaps weigh 8 here, giving 10 per column and 12 per table with the
        ' base score; request identifiers are also matched against the entry's source-affinity
        ' tokens at 5 each.
        score.Structured += OverlapCount(request.ColumnTokens, entry.ColumnTokens) * 8
        score.Structured += OverlapCount(request.TableTokens, entry.TableTokens) * 8
        score.Structured += OverlapCount(request.IdentifierTokens, entry.SourceAffinityTokens) * 5
        ' Evidence count adds at most 10, and negative counts add nothing.
        score.Structured += Math.Min(Math.Max(candidate.EvidenceCount, 0), 10)
        ' Confidence is clamped to 0..1 before weighting, e.g. 0.75 adds 4.5 and 1.4 adds 6.
        score.Structured += Math.Max(0.0R, Math.Min(1.0R, candidate.ConfidenceScore)) * 6
        ' Adds 2 when the lesson's fingerprint text appears in the entry's retrieval text;
        ' RetrievalText must not be Nothing for this call.
        If Not String.IsNullOrWhiteSpace(candidate.SchemaFingerprint) AndAlso
           entry.RetrievalText.IndexOf(candidate.SchemaFingerprint, StringComparison.OrdinalIgnoreCase) >= 0 Then
            score.Structured += 2
        End If

        ' Recency adds 4 within seven days and 2 within thirty.
        Dim ageInDays = (DateTime.UtcNow - candidate.LastUsedAtUtc).TotalDays
        If ageInDays <= 7 Then
            score.Structured += 4
        ElseIf ageInDays <= 30 Then
            score.Structured += 2
        End If

        FinalizeScore(score)
        Return score
    End Function

    ''' <summary>
    ''' Kind and Content are matched together as one phrase by ExactMatchScore. The high-importance
    ''' bonus (+4) and the query_template-scope bonus (+3) count as structured affinity, so such a
    ''' memory gets a positive Total even with no text overlap, though ScoreBase then skipped its
    ''' outcome score.
    ''' </summary>
    Private Function ScoreMemoryCandidate(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry, candidate As KnowledgeUserMemory) As CandidateScore
        Dim score = ScoreBase(request, entry)
        score.Exact += ExactMatchScore(request, $"{candidate.Kind} {candidate.Content}", entry)
        If String.Equals(candidate.Importance, "high", StringComparison.OrdinalIgnoreCase) Then
            score.Structured += 4
        End If
        If String.Equals(candidate.Scope, "query_template", StringComparison.OrdinalIgnoreCase) Then
            score.Structured += 3
        End If
        FinalizeScore(score)
        Return score
    End Function

    ''' <summary>
    ''' Shared tables add 8 and shared columns 6 on top of the base 4 and 2, so each counts 12 and 8
    ''' in all. A preferred rule always gains 8, which alone makes its Total positive.
    ''' ExactMatchScore needs all four names, space-joined, to appear in that order in the request
    ''' text.
    ''' </summary>
    Private Function ScoreJoinRuleCandidate(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry, candidate As KnowledgeJoinRule) As CandidateScore
        Dim score = ScoreBase(request, entry)
        score.Exact += ExactMatchScore(request, $"{candidate.FromTable} {candidate.FromColumn} {candidate.ToTable} {candidate.ToColumn}", entry)
        score.Structured += OverlapCount(request.TableTokens, entry.TableTokens) * 8
        score.Structured += OverlapCount(request.ColumnTokens, entry.ColumnTokens) * 6
        If candidate.IsPreferred Then
            score.Structured += 8
        End If
        FinalizeScore(score)
        Return score
    End Function

    ''' <summary>
    ''' Computes the parts shared by every category: plain tokens weigh 2.5, synonyms 2.0,
    ''' identifiers 4.5, and the weighted learned overlap is scaled by 2.5. For example, two shared
    ''' tokens and one shared identifier give Lexical 5 and Identifier 4.5.
    ''' </summary>
    Private Function ScoreBase(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry) As CandidateScore
        Dim score As New CandidateScore With {
            .Lexical = OverlapCount(request.Tokens, entry.Tokens) * 2.5R,
            .Synonym = OverlapCount(request.SynonymTokens, entry.SynonymTokens) * 2.0R,
            .Learned = ComputeWeightedTokenOverlap(request.LearnedTokens, entry.LearnedTokens) * 2.5R,
            .Identifier = OverlapCount(request.IdentifierTokens, entry.IdentifierTokens) * 4.5R
        }

        ' Computes semantic similarity only when both model names match or either is blank;
        ' differing model names leave Semantic at zero.
        If String.IsNullOrWhiteSpace(request.QueryEmbeddingModel) OrElse
           String.IsNullOrWhiteSpace(entry.EmbeddingModel) OrElse
           String.Equals(request.QueryEmbeddingModel, entry.EmbeddingModel, StringComparison.OrdinalIgnoreCase) Then
            score.Semantic = ComputeSemanticScore(request.QueryEmbedding, entry.Embedding)
        End If

        ' Structured starts from overlaps weighted per kind: tables 4, columns 2, measures 3,
        ' dates 2, grouping 2, output kinds 3. Category scorers add to this value afterwards,
        ' which is why it is assigned here rather than accumulated.
        score.Structured =
            OverlapCount(request.TableTokens, entry.TableTokens) * 4 +
            OverlapCount(request.ColumnTokens, entry.ColumnTokens) * 2 +
            OverlapCount(request.MeasureTokens, entry.MeasureTokens) * 3 +
            OverlapCount(request.DateTokens, entry.DateTokens) * 2 +
            OverlapCount(request.GroupingTokens, entry.GroupingTokens) * 2 +
            OverlapCount(request.OutputKinds, entry.OutputKinds) * 3

        ' Outcome history is looked up only when something already matched, so feedback can adjust
        ' a matched candidate but cannot by itself make an unmatched one appear.
        If score.Lexical + score.Synonym + score.Learned + score.Identifier + score.Semantic + score.Structured > 0.0R Then
            score.Outcome = ComputeOutcomeScore(request, entry)
        End If

        Return score
    End Function

    ''' <summary>
    ''' Recall sums the text and embedding signals, and Total adds structured affinity and outcome.
    ''' A positive affinity never drops below 0.01, so a negative outcome can demote a matched
    ''' candidate but not remove it. For example, Recall 9.5 and Structured 4 with Outcome -4 give
    ''' 9.5, and affinity 2 with Outcome -4 gives 0.01. Zero affinity stays zero and is discarded by
    ''' the callers.
    ''' </summary>
    Private Shared Sub FinalizeScore(score As CandidateScore)
        score.Recall = score.Lexical + score.Synonym + score.Learned + score.Identifier + score.Semantic + score.Exact
        Dim affinity = score.Recall + score.Structured
        If affinity > 0.0R Then
            score.Total = Math.Max(0.01, affinity + score.Outcome)
        Else
            score.Total = affinity
        End If
    End Sub

    ''' <summary>
    ''' Adds one term per compatible record. Each term is the average outcome per evidence item,
    ''' times ln(1+evidence) x 1.35, times 1.25 when the signatures match and 0.75 otherwise, times
    ''' a recency factor. For example, OutcomeScoreTotal 1.5 over 3 evidence items, seen this week
    ''' with the same signature, gives 0.5 x 1.871 x 1.25 x 1.0, about 1.17. The sum is clamped to
    ''' -4..8.
    ''' </summary>
    Private Shared Function ComputeOutcomeScore(request As RequestProfile, entry As KnowledgeRetrievalIndexEntry) As Double
        If request Is Nothing OrElse entry Is Nothing OrElse request.OutcomeRecords Is Nothing OrElse
           request.OutcomeRecords.Count = 0 OrElse String.IsNullOrWhiteSpace(entry.SourceId) OrElse
           String.IsNullOrWhiteSpace(entry.Category) Then
            Return 0.0R
        End If

        Dim relevantRecords = request.OutcomeRecords.
            Where(Function(item) IsCompatibleOutcomeRecord(request, entry, item)).
            ToList()

        If relevantRecords.Count = 0 Then Return 0.0R

        Dim score As Double = 0.0R
        For Each item In relevantRecords
            ' Evidence counts below 1 are treated as 1, which avoids division by zero and gives a
            ' log factor of ln 2 x 1.35, about 0.94.
            Dim evidenceCount = Math.Max(1, item.EvidenceCount)
            Dim averageContribution = item.OutcomeScoreTotal / evidenceCount
            Dim evidenceConfidence = Math.Log(1 + evidenceCount) * 1.35R
            Dim contextFit = If(
                String.Equals(item.RequestSignature, request.RequestSignature, StringComparison.OrdinalIgnoreCase),
                1.25R,
                0.75R)
            Dim recencyMultiplier = ComputeOutcomeRecencyMultiplier(item.LastSeenAtUtc)
            score += averageContribution * evidenceConfidence * contextFit * recencyMultiplier
        Next

        Return Math.Max(-4.0R, Math.Min(8.0R, score))
    End Function

    ''' <summary>
    ''' A record applies only if its normalized candidate kind equals the entry's normalized
    ''' category, its candidate id equals the entry's source id, and its provider kind and schema
    ''' fingerprint each match the request's or are blank on one side.
    ''' </summary>
    Private Shared Function IsCompatibleOutcomeRecord(
        request As RequestProfile,
        entry As KnowledgeRetrievalIndexEntry,
        outcomeRecord As KnowledgeRetrievalOutcomeRecord) As Boolean
        If outcomeRecord Is Nothing OrElse
           String.IsNullOrWhiteSpace(outcomeRecord.CandidateId) OrElse
           String.IsNullOrWhiteSpace(outcomeRecord.CandidateKind) Then
            Return False
        End If

        Dim entryCategory = NormalizeOutcomeCategory(entry.Category)
        If Not String.Equals(
            ConnectionKnowledgeStore.NormalizeRetrievalOutcomeCandidateKind(outcomeRecord.CandidateKind),
            entryCategory,
            StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If Not String.Equals(outcomeRecord.CandidateId, entry.SourceId, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If Not IsOutcomeScopeCompatible(outcomeRecord.ProviderKind, request.ProviderKind) OrElse
           Not IsOutcomeScopeCompatible(outcomeRecord.SchemaFingerprint, request.SchemaFingerprint) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Maps join_skeleton_support and successful_query_summary onto successful_query, so outcomes
    ''' recorded for a successful query also count for entries in those categories; other values are
    ''' only trimmed and lower-cased.
    ''' </summary>
    Private Shared Function NormalizeOutcomeCategory(category As String) As String
        Dim normalized = If(category, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "join_skeleton_support", "successful_query_summary"
                Return "successful_query"
            Case Else
                Return normalized
        End Select
    End Function

    ''' <summary>
    ''' Values are trimmed before comparing, e.g. a record value "Abc" and a request value " abc "
    ''' are compatible, and a blank record value is compatible with any request value.
    ''' </summary>
    Private Shared Function IsOutcomeScopeCompatible(recordValue As String, requestValue As String) As Boolean
        Dim normalizedRecord = If(recordValue, "").Trim()
        Dim normalizedRequest = If(requestValue, "").Trim()
        Return String.IsNullOrWhiteSpace(normalizedRecord) OrElse
               String.IsNullOrWhiteSpace(normalizedRequest) OrElse
               String.Equals(normalizedRecord, normalizedRequest, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A default DateTime gives 0.75; otherwise the factor is 1.0 up to 14 days, 0.85 up to 60,
    ''' 0.65 up to 180 and 0.5 beyond. Future timestamps count as age zero.
    ''' </summary>
    Private Shared Function ComputeOutcomeRecencyMultiplier(lastSeenAtUtc As DateTime) As Double
        If lastSeenAtUtc = Nothing Then Return 0.75R

        Dim ageInDays = Math.Max(0.0R, (DateTime.UtcNow - lastSeenAtUtc).TotalDays)
        If ageInDays <= 14 Then Return 1.0R
        If ageInDays <= 60 Then Return 0.85R
        If ageInDays <= 180 Then Return 0.65R
        Return 0.5R
    End Function

    ''' <summary>
    ''' Adds 18 when the whole normalized candidate phrase appears inside the normalized request
    ''' text, and 14 when the entry's display name does; both can apply. For example, request "show
    ''' monthly sales by region" with candidate name "Monthly Sales" and a blank user request gives
    ''' "monthly sales", which scores 18.
    ''' </summary>
    Private Shared Function ExactMatchScore(request As RequestProfile, candidateText As String, entry As KnowledgeRetrievalIndexEntry) As Double
        Dim normalizedCandidate = NormalizeText(candidateText)
        If String.IsNullOrWhiteSpace(normalizedCandidate) OrElse String.IsNullOrWhiteSpace(request.NormalizedText) Then Return 0

        Dim score As Double = 0
        If request.NormalizedText.Contains(normalizedCandidate, StringComparison.OrdinalIgnoreCase) Then
            score += 18
        End If
        If Not String.IsNullOrWhiteSpace(entry.DisplayName) AndAlso request.NormalizedText.Contains(NormalizeText(entry.DisplayName), StringComparison.OrdinalIgnoreCase) Then
            score += 14
        End If
        Return score
    End Function

    ''' <summary>
    ''' Zero or negative cosine similarity adds nothing; positive similarity is scaled by 30, e.g.
    ''' 0.7071 gives about 21.2.
    ''' </summary>
    Private Shared Function ComputeSemanticScore(requestEmbedding As IReadOnlyList(Of Single), candidateEmbedding As IReadOnlyList(Of Single)) As Double
        Dim similarity = CosineSimilarity(requestEmbedding, candidateEmbedding)
        If similarity <= 0.0R Then Return 0.0R
        Return similarity * 30.0R
    End Function

    ''' <summary>
    ''' Nothing, empty, different-length or all-zero vectors give 0. For example, [1,0] and [1,1]
    ''' give 1 / (1 x sqrt 2), about 0.7071. Values are widened to Double before accumulating.
    ''' </summary>
    Private Shared Function CosineSimilarity(left As IReadOnlyList(Of Single), right As IReadOnlyList(Of Single)) As Double
        If left Is Nothing OrElse right Is Nothing OrElse left.Count = 0 OrElse right.Count = 0 Then Return 0.0R
        If left.Count <> right.Count Then Return 0.0R

        Dim dot As Double = 0.0R
        Dim leftMagnitude As Double = 0.0R
        Dim rightMagnitude As Double = 0.0R

        For index = 0 To left.Count - 1
            Dim leftValue = CDbl(left(index))
            Dim rightValue = CDbl(right(index))
            dot += leftValue * rightValue
            leftMagnitude += leftValue * leftValue
            rightMagnitude += rightValue * rightValue
        Next

        If leftMagnitude <= 0.0R OrElse rightMagnitude <= 0.0R Then Return 0.0R
        Return dot / (Math.Sqrt(leftMagnitude) * Math.Sqrt(rightMagnitude))
    End Function

    ''' <summary>
    ''' The key is the category and the source id, each trimmed and lower-cased and joined by "::",
    ''' e.g. repair_lesson and " AB12 " give repair_lesson::ab12. A missing key returns Nothing,
    ''' which callers treat as having no entry.
    ''' </summary>
    Private Shared Function FindEntry(entries As IDictionary(Of String, KnowledgeRetrievalIndexEntry), category As String, sourceId As String) As KnowledgeRetrievalIndexEntry
        If entries Is Nothing Then Return Nothing
        Dim key = $"{If(category, "").Trim().ToLowerInvariant()}::{If(sourceId, "").Trim().ToLowerInvariant()}"
        Dim entry As KnowledgeRetrievalIndexEntry = Nothing
        If entries.TryGetValue(key, entry) Then Return entry
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds labelled sections in fixed order, each trimmed and cut to its own character limit
    ''' (5000 for the latest message down to 500 for the view name), and joins the non-empty
    ''' sections with line feeds. Its normalized form feeds the token sets in BuildRequestProfile.
    ''' </summary>
    Friend Shared Function BuildEmbeddingRequestText(request As KnowledgeRetrievalRequestContext) As String
        Dim parts As New List(Of String) From {
            BuildEmbeddingSection("Current task", request?.LatestUserMessage, 5000),
            BuildEmbeddingSection("Declared evidence needs", BuildDeclaredEvidenceText(request), 4000),
            BuildEmbeddingSection("Current report or SQL context", request?.CurrentReportContext, 6000),
            BuildEmbeddingSection("Prior user request", request?.PriorSubstantiveUserMessage, 2500),
            BuildEmbeddingSection("Prior assistant context", request?.PriorAssistantMessage, 1200),
            BuildEmbeddingSection("Active report", request?.ViewName, 500)
        }
        Return String.Join(vbLf, parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part))).Trim()
    End Function

    ''' <summary>
    ''' Returns an empty string for a blank value, so a label never appears alone; otherwise the
    ''' result reads "Label: value".
    ''' </summary>
    Private Shared Function BuildEmbeddingSection(label As String, value As String, maxCharacters As Integer) As String
        Dim bounded = LimitEmbeddingText(value, maxCharacters)
        If String.IsNullOrWhiteSpace(bounded) Then Return String.Empty
        Return $"{If(label, "").Trim()}: {bounded}"
    End Function

    ''' <summary>
    ''' A limit of zero or less means no limit. Otherwise the text is cut to that many characters
    ''' and trailing whitespace is removed, e.g. "abc def" with limit 4 gives "abc".
    ''' </summary>
    Private Shared Function LimitEmbeddingText(value As String, maxCharacters As Integer) As String
        Dim normalized = If(value, "").Trim()
        Dim limit = Math.Max(0, maxCharacters)
        If limit = 0 OrElse normalized.Length <= limit Then Return normalized
        Return normalized.Substring(0, limit).TrimEnd()
    End Function

    ''' <summary>
    ''' Prefers the sorted set of FROM/JOIN table tokens, so join order does not matter: "FROM
    ''' Orders JOIN Customers" and "FROM Customers JOIN Orders" share one "tables:" signature.
    ''' Without such a clause it uses the normalized result columns, and otherwise the store's
    ''' normalized SQL signature.
    ''' </summary>
    Friend Shared Function BuildSuccessfulQueryShapeSignature(query As KnowledgeSuccessfulQuery) As String
        If query Is Nothing Then Return ""

        Dim tables = ExtractSqlTableTokens(query.Sql)
        If tables.Count > 0 Then
            Return $"tables:{String.Join("|", tables.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase))}"
        End If

        Dim resultColumns = ConnectionKnowledgeStore.NormalizeResultColumns(query.ResultColumns)
        If resultColumns.Count > 0 Then
            Return $"columns:{String.Join("|", resultColumns)}"
        End If

        Return ConnectionKnowledgeStore.NormalizeExampleSqlSignature(query.Sql)
    End Function

    ''' <summary>
    ''' Builds an in-memory entry from the query's own text when the index has none; a query with
    ''' blank SQL yields Nothing and is skipped. The entry sets no embedding or learned tokens and
    ''' is always enabled.
    ''' </summary>
    Private Shared Function BuildFallbackSuccessfulQueryEntry(query As KnowledgeSuccessfulQuery) As KnowledgeRetrievalIndexEntry
        If query Is Nothing OrElse String.IsNullOrWhiteSpace(query.Sql) Then Return Nothing

        Dim resultColumns = ConnectionKnowledgeStore.NormalizeResultColumns(query.ResultColumns)
        Dim resultColumnText = String.Join(" ", resultColumns)
        Dim retrievalText = String.Join(" ", {
            If(query.Description, "").Trim(),
            If(query.UserRequest, "").Trim(),
            If(query.Explanation, "").Trim(),
            If(query.PromotedExampleReportName, "").Trim(),
            If(query.Sql, "").Trim(),
            resultColumnText,
            If(query.PatternSignature, "").Trim(),
            If(query.LastSeenFilterSummary, "").Trim()
        }).Trim()

        Dim normalizedText = NormalizeText(retrievalText)
        Dim baseTokens = ExtractTokens(normalizedText, 3)
        Dim synonymTokens = KnowledgeRetrievalVocabulary.ExpandGenericConceptTokens(baseTokens)
        Dim identifierTokens = ExtractIdentifierTokens($"{retrievalText} {query.Sql} {resultColumnText}")
        Dim tableTokens = ExtractSqlTableTokens(query.Sql)
        ' Column tokens come from the result column names and every identifier in the SQL, and the
        ' same set also serves as the dimension tokens.
        Dim columnTokens = New HashSet(Of String)(
            ExtractIdentifierTokens($"{resultColumnText} {query.Sql}"),
            StringComparer.OrdinalIgnoreCase)
        ' Source affinity is each normalized result column name, so the request's view or
        ' connection name matches it only when that name equals a column name.
        Dim sourceAffinity = resultColumns.
            Select(Function(columnName) NormalizeText(columnName)).
            Where(Function(columnName) Not String.IsNullOrWhiteSpace(columnName)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        Return New KnowledgeRetrievalIndexEntry() With {
            .Category = "successful_query",
            .SourceId = query.Id,
            .DisplayName = If(query.Description, "").Trim(),
            .NormalizedText = normalizedText,
            .RetrievalText = retrievalText,
            .SourceSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(query.Sql),
            .Tokens = baseTokens.ToList(),
            .SynonymTokens = synonymTokens.ToList(),
            .IdentifierTokens = identifierTokens.ToList(),
            .TableTokens = tableTokens.ToList(),
            .ColumnTokens = columnTokens.ToList(),
            .DimensionTokens = columnTokens.ToList(),
            .MeasureTokens = ExtractVocabularyMatches(retrievalText, "(?:count|sum|avg|average|min|max|total|totals|amount|balance|fee|fees|commission|commissions|payout|payment|payments|hours|hourly)").ToList(),
            .DateTokens = ExtractVocabularyMatches(retrievalText, "(?:date|dates|day|days|week|weeks|month|months|quarter|quarters|year|years|period|periods|between|before|after|daily|weekly|monthly)").ToList(),
            .GroupingTokens = ExtractVocabularyMatches(retrievalText, "(?:group|grouping|grouped|summary|summarize|summarized|aggregate|aggregated|detail|detailed|rollup|totals?)").ToList(),
            .OutputKinds = ExtractOutputKinds(retrievalText).ToList(),
            .SourceAffinityTokens = sourceAffinity,
            .BehaviorUseCount = Math.Max(0, query.UseCount),
            .BehaviorRecencyUtc = query.LastUsedAtUtc,
            .IsEnabled = True
        }
    End Function

    ''' <summary>
    ''' Follows the successful-query fallback, with retrieval text from the report's descriptions,
    ''' SQL template, visualize structure and embedded expressions. Output kinds come only from the
    ''' finished-report description, the visualize description and the name. Source affinity comes
    ''' from the normalized source view name and source kind.
    ''' </summary>
    Private Shared Function BuildFallbackExampleReportEntry(exampleReport As KnowledgeExampleReport) As KnowledgeRetrievalIndexEntry
        If exampleReport Is Nothing OrElse String.IsNullOrWhiteSpace(exampleReport.SqlTemplate) Then Return Nothing

        Dim expressionsText = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(exampleReport.EmbeddedExpressions)
        Dim visualizeText = KnowledgeRetrievalIndexBuilder.BuildVisualizeXmlStructureRetrievalText(exampleReport.VisualizeXml)
        Dim retrievalText = String.Join(" ", {
            If(exampleReport.Name, "").Trim(),
            If(exampleReport.Description, "").Trim(),
            If(exampleReport.UserRequest, "").Trim(),
            If(exampleReport.SqlTemplate, "").Trim(),
            If(exampleReport.FinishedReportDescription, "").Trim(),
            If(exampleReport.VisualizeDescription, "").Trim(),
            visualizeText,
            expressionsText
        }).Trim()
        If String.IsNullOrWhiteSpace(retrievalText) Then Return Nothing

        Dim normalizedText = NormalizeText(retrievalText)
        Dim baseTokens = ExtractTokens(normalizedText, 3)
        Dim synonymTokens = KnowledgeRetrievalVocabulary.ExpandGenericConceptTokens(baseTokens)
        Dim identifierTokens = ExtractIdentifierTokens(retrievalText)
        Dim tableTokens = ExtractSqlTableTokens(exampleReport.SqlTemplate)
        Dim columnTokens = ExtractIdentifierTokens(exampleReport.SqlTemplate)
        Dim outputKinds = ExtractOutputKinds($"{If(exampleReport.FinishedReportDescription, "")} {If(exampleReport.VisualizeDescription, "")} {If(exampleReport.Name, "")}")
        Dim sourceAffinity = New List(Of String) From {
            NormalizeText(exampleReport.SourceViewName),
            NormalizeText(exampleReport.SourceKind)
        }

        Return New KnowledgeRetrievalIndexEntry() With {
            .Category = "example_report",
            .SourceId = exampleReport.Id,
            .DisplayName = If(exampleReport.Name, "").Trim(),
            .NormalizedText = normalizedText,
            .RetrievalText = retrievalText,
            .SourceSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(exampleReport.SqlTemplate),
            .Tokens = baseTokens.ToList(),
            .SynonymTokens = synonymTokens.ToList(),
            .IdentifierTokens = identifierTokens.ToList(),
            .TableTokens = tableTokens.ToList(),
            .ColumnTokens = columnTokens.ToList(),
            .DimensionTokens = columnTokens.ToList(),
            .MeasureTokens = ExtractVocabularyMatches(retrievalText, "(?:count|sum|avg|average|min|max|total|totals|amount|balance|fee|fees|commission|commissions|payout|payment|payments|hours|hourly)").ToList(),
            .DateTokens = ExtractVocabularyMatches(retrievalText, "(?:date|dates|day|days|week|weeks|month|months|quarter|quarters|year|years|period|periods|between|before|after|daily|weekly|monthly)").ToList(),
            .GroupingTokens = ExtractVocabularyMatches(retrievalText, "(?:group|grouping|grouped|summary|summarize|summarized|aggregate|aggregated|detail|detailed|rollup|totals?)").ToList(),
            .OutputKinds = outputKinds.ToList(),
            .SourceAffinityTokens = sourceAffinity.
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList(),
            .IsEnabled = True
        }
    End Function

    ''' <summary>
    ''' Counts distinct shared values case-insensitively; a duplicate on either side counts once,
    ''' and Nothing on either side gives 0.
    ''' </summary>
    Private Shared Function OverlapCount(left As IEnumerable(Of String), right As IEnumerable(Of String)) As Integer
        If left Is Nothing OrElse right Is Nothing Then Return 0
        Return left.Intersect(right, StringComparer.OrdinalIgnoreCase).Count()
    End Function

    ''' <summary>
    ''' For each candidate token also present in the request, adds the smaller of the two weights,
    ''' with the candidate weight raised to at least 0.1. For example, request 0.6 against candidate
    ''' 0.05 adds 0.1, and against candidate 0.9 adds 0.6. A token repeated in the candidate list is
    ''' counted each time.
    ''' </summary>
    Private Shared Function ComputeWeightedTokenOverlap(requestTokens As IDictionary(Of String, Double), candidateTokens As IEnumerable(Of KnowledgeRetrievalWeightedToken)) As Double
        If requestTokens Is Nothing OrElse requestTokens.Count = 0 OrElse candidateTokens Is Nothing Then Return 0.0R

        Dim total As Double = 0.0R
        For Each item In candidateTokens.Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.Token))
            Dim requestWeight As Double = 0.0R
            If requestTokens.TryGetValue(item.Token, requestWeight) Then
                total += Math.Min(requestWeight, Math.Max(0.1R, item.Weight))
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Replaces each run of characters other than ASCII letters, digits and underscore with one
    ''' space, then trims and lower-cases, e.g. "[dbo].[Orders]" becomes "dbo orders".
    ''' </summary>
    Private Shared Function NormalizeText(text As String) As String
        Return Regex.Replace(If(text, ""), "[^A-Za-z0-9_]+", " ").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Splits the normalized text on spaces and keeps distinct tokens of at least minimumLength
    ''' characters; every caller passes 3, so words such as "by" and "id" are ignored.
    ''' </summary>
    Private Shared Function ExtractTokens(text As String, minimumLength As Integer) As HashSet(Of String)
        Return New HashSet(Of String)(
            NormalizeText(text).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(token) token.Length >= minimumLength),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' For each match, keeps the whole identifier if the vocabulary accepts it as learnable, and
    ''' also adds the accepted parts split at underscores and lower-to-upper case changes. For
    ''' example, "OrderDate" can add its whole form plus "Order" and "Date".
    ''' </summary>
    Private Shared Function ExtractIdentifierTokens(text As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each regexMatch As Match In IdentifierPattern.Matches(If(text, ""))
            Dim normalizedValue = KnowledgeRetrievalVocabulary.NormalizeScoringToken(regexMatch.Value)
            If KnowledgeRetrievalVocabulary.IsLearnableToken(normalizedValue) Then
                result.Add(normalizedValue)
            End If
            For Each component In SplitIdentifierComponents(regexMatch.Value)
                result.Add(component)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' For each name after FROM or JOIN, adds the whole normalized name and its parts, e.g. "FROM
    ''' [dbo].[OrderLines]" adds "dbo orderlines" plus whichever of dbo, Order and Lines the
    ''' vocabulary accepts.
    ''' </summary>
    Private Shared Function ExtractSqlTableTokens(text As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each regexMatch As Match In SqlTablePattern.Matches(If(text, ""))
            If regexMatch.Groups.Count >= 2 Then
                result.Add(NormalizeText(regexMatch.Groups(1).Value))
                For Each component In SplitIdentifierComponents(regexMatch.Groups(1).Value)
                    result.Add(component)
                Next
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The patterns carry no word boundaries, so matches are found inside longer words: "Sunday"
    ''' yields "day" and "amounts" yields "amount". Matches are trimmed, lower-cased and
    ''' de-duplicated.
    ''' </summary>
    Private Shared Function ExtractVocabularyMatches(text As String, pattern As String) As HashSet(Of String)
        Return New HashSet(Of String)(
            Regex.Matches(If(text, ""), pattern, RegexOptions.IgnoreCase).
                Cast(Of Match)().
                Select(Function(regexMatch) regexMatch.Value.Trim().ToLowerInvariant()),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Maps keyword substrings to five fixed kinds, and one text can yield several. Because these
    ''' are substring matches, "grow" counts as detail through "row", and "groups" counts as
    ''' summary.
    ''' </summary>
    Private Shared Function ExtractOutputKinds(text As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim normalized = If(text, "").ToLowerInvariant()
        If normalized.Contains("visual") OrElse normalized.Contains("chart") OrElse normalized.Contains("graph") OrElse normalized.Contains("dashboard") Then
            result.Add("visualize")
        End If
        If normalized.Contains("finished report") OrElse normalized.Contains("designer") Then
            result.Add("finished_report")
        End If
        If normalized.Contains("expression") OrElse normalized.Contains("formula") Then
            result.Add("expression")
        End If
        If normalized.Contains("summary") OrElse normalized.Contains("aggregate") OrElse normalized.Contains("group") Then
            result.Add("summary")
        End If
        If normalized.Contains("detail") OrElse normalized.Contains("row") Then
            result.Add("detail")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Turns brackets, dots and hyphens into spaces, splits on spaces and underscores, then splits
    ''' wherever a lower-case letter or digit is followed by an upper-case letter. For example,
    ''' "dbo.Order_LineItem" gives dbo, Order, Line and Item before vocabulary normalization and
    ''' filtering. All-caps runs are not split, so "SQLTable" stays whole.
    ''' </summary>
    Private Shared Function SplitIdentifierComponents(value As String) As IEnumerable(Of String)
        Return If(value, "").Replace("[", " ").Replace("]", " ").Replace(".", " ").Replace("-", " ").Split(New Char() {" "c, "_"c}, StringSplitOptions.RemoveEmptyEntries).
            SelectMany(Function(segment) Regex.Split(segment, "(?<=[a-z0-9])(?=[A-Z])")).
            Select(Function(segment) KnowledgeRetrievalVocabulary.NormalizeScoringToken(segment)).
            Where(Function(segment) KnowledgeRetrievalVocabulary.IsLearnableToken(segment)).
            Distinct(StringComparer.OrdinalIgnoreCase)
    End Function

End Class
