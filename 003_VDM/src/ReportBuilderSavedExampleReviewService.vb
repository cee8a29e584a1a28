' Works out which saved report examples or successful queries a report-builder request refers to,
' and whether to list them, search them, drill into a category or retrieve specific ones. Resolve
' builds the candidate pool and narrows it by source kind. It then runs a cascade of selection
' strategies, where each later strategy runs only while the earlier ones found nothing, and ends
' in one of four results: category drilldown, clarification, catalog listing or search, or
' retrieval. Most detection is delegated to injected callbacks, and a missing callback gives an
' empty or neutral default. The local helpers match names by normalized word tokens.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSavedExampleReviewService

    ''' <summary>
    ''' Never Nothing after construction. Each wrapper method still checks its own delegate member,
    ''' so a partly filled callbacks object is accepted.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSavedExampleReviewCallbacks

    Public Sub New(callbacks As ReportBuilderSavedExampleReviewCallbacks)
        ' A Nothing argument is replaced by a default callbacks instance, so the wrappers never
        ' have to check the container itself.
        _callbacks = If(callbacks, New ReportBuilderSavedExampleReviewCallbacks())
    End Sub


    ''' <summary>
    ''' The assignment order matters: each selection list below reads the lists set before it. The
    ''' method returns early for category drilldown, clarification and list/search, so
    ''' MatchedCandidates and CandidatesWithSql are filled here only on those two paths or at the
    ''' very end.
    ''' </summary>
    Friend Function Resolve(context As ReportBuilderRequestContext, profile As ConnectionKnowledgeProfile) As SavedExampleReviewResolution
        Dim resolution As New SavedExampleReviewResolution() With {
            .Candidates = BuildCandidates(profile)
        }
        ' AllCandidates keeps the unscoped pool before the source-kind filter replaces Candidates.
        resolution.AllCandidates = resolution.Candidates.ToList()
        ' NormalizeSourceKind yields only "example_report", "successful_query" or "all". With a
        ' scoped kind, candidates whose SourceKind is Nothing or blank are always filtered out.
        resolution.CandidateSourceKind = NormalizeSourceKind(If(context?.SavedExampleSourceKind, ""))
        If Not String.Equals(resolution.CandidateSourceKind, "all", StringComparison.OrdinalIgnoreCase) Then
            resolution.Candidates = resolution.Candidates.Where(Function(candidate) String.Equals(If(candidate?.SourceKind, "").Trim(), resolution.CandidateSourceKind, StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        ' The three flags come from the normalized mode. Any other value, such as "none", leaves
        ' all three False.
        resolution.SavedExampleMode = NormalizeMode(If(context?.SavedExampleMode, ""))
        resolution.IsListMode = String.Equals(resolution.SavedExampleMode, "list", StringComparison.OrdinalIgnoreCase)
        resolution.IsSearchMode = String.Equals(resolution.SavedExampleMode, "search", StringComparison.OrdinalIgnoreCase)
        resolution.IsRetrieveMode = String.Equals(resolution.SavedExampleMode, "retrieve", StringComparison.OrdinalIgnoreCase)
        resolution.VisibleSelection = ResolveVisibleSelection(context, resolution.Candidates)
        ' Any visible selection of any kind forces retrieve mode, overriding a list or search mode
        ' that came from the context.
        If resolution.VisibleSelection.Kind <> SavedExampleVisibleSelectionKind.None Then
            resolution.SavedExampleMode = "retrieve"
            resolution.IsListMode = False
            resolution.IsSearchMode = False
            resolution.IsRetrieveMode = True
        End If
        ' Model selection counts as declared only in retrieve mode, and only when
        ' DeclaredEvidenceNeeds.SelectedExamples holds at least one non-blank entry.
        resolution.ModelSelectionDeclared = resolution.IsRetrieveMode AndAlso If(context?.DeclaredEvidenceNeeds?.SelectedExamples, New List(Of String)()).Any(Function(value) Not String.IsNullOrWhiteSpace(value))
        ' Selection is also required when a visible example list exists, even with nothing
        ' declared. This suppresses the collective and implicit-single strategies further down.
        resolution.ModelSelectionRequired = resolution.ModelSelectionDeclared OrElse (resolution.IsRetrieveMode AndAlso HasVisibleExampleList(context))
        resolution.ModelSelectedMatches = If(resolution.ModelSelectionDeclared, ResolveModelSelectedCandidates(context, resolution.Candidates), New List(Of SavedExampleQueryCandidate)())
        ' Routing that explicitly reports a numbered selection is read straight from the trace,
        ' independent of the mode flags.
        Dim explicitNumberedSelection = String.Equals((If(context?.Trace?.Routing?.SavedExampleReferenceKind, "")).Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase)
        ' Associative numbered lookup is allowed for explicit numbered routing, in retrieve mode,
        ' or when the mode is "none".
        Dim allowExplicitAssociativeFallback = explicitNumberedSelection OrElse resolution.IsRetrieveMode OrElse String.Equals(resolution.SavedExampleMode, "none", StringComparison.OrdinalIgnoreCase)
        ' Example and Query selections supply the numbered matches directly. Category and Report
        ' selections suppress numbered matching here, and the Category case fills it again further
        ' down.
        Select Case resolution.VisibleSelection.Kind
            Case SavedExampleVisibleSelectionKind.Example, SavedExampleVisibleSelectionKind.Query
                resolution.NumberedMatches = resolution.VisibleSelection.Candidates.ToList()
            Case SavedExampleVisibleSelectionKind.Category, SavedExampleVisibleSelectionKind.Report
                resolution.NumberedMatches = New List(Of SavedExampleQueryCandidate)()
            Case Else
                ' Example: retrieve mode with a visible list, nothing declared, routing not
                ' numbered. ModelSelectionRequired is then True and explicitNumberedSelection is
                ' False, so numbered lookup is skipped and the list stays empty.
                resolution.NumberedMatches = If(allowExplicitAssociativeFallback AndAlso ((explicitNumberedSelection AndAlso Not resolution.ModelSelectionDeclared) OrElse Not resolution.ModelSelectionRequired), ResolveNumberedCandidates(context, resolution.Candidates), New List(Of SavedExampleQueryCandidate)())
        End Select
        ' Active selection (the currently selected example) is consulted only in retrieve mode,
        ' and only when no visible selection, declared model selection or numbered match exists.
        resolution.ActiveSelectionMatches = If((resolution.VisibleSelection.Kind = SavedExampleVisibleSelectionKind.None AndAlso Not resolution.ModelSelectionDeclared AndAlso resolution.NumberedMatches.Count = 0 AndAlso resolution.IsRetrieveMode), ResolveActiveSelectionCandidates(context, resolution.Candidates), New List(Of SavedExampleQueryCandidate)())
        ' Collective and implicit-single strategies sit further down the same cascade. Each runs
        ' only when every earlier list is empty and no model selection is required.
        resolution.CollectiveMatches = If((Not resolution.ModelSelectionRequired AndAlso resolution.NumberedMatches.Count = 0 AndAlso resolution.ActiveSelectionMatches.Count = 0 AndAlso resolution.IsRetrieveMode), ResolveCollectiveCandidates(context, resolution.Candidates), New List(Of SavedExampleQueryCandidate)())
        resolution.ImplicitSingleMatches = If((Not resolution.ModelSelectionRequired AndAlso resolution.NumberedMatches.Count = 0 AndAlso resolution.ActiveSelectionMatches.Count = 0 AndAlso resolution.CollectiveMatches.Count = 0 AndAlso resolution.IsRetrieveMode), ResolveImplicitSingleCandidates(context, resolution.Candidates), New List(Of SavedExampleQueryCandidate)())
        ' In list mode the search text is built from the context. When the callback judges it a
        ' search request, the request is promoted to search mode; otherwise the search text is
        ' blanked.
        If resolution.IsListMode Then
            Dim requestedSearch = NormalizeSearchCriterion(BuildSearchText(context))
            If Not String.IsNullOrWhiteSpace(requestedSearch) AndAlso IsSearchRequest(context, requestedSearch) Then
                resolution.IsListMode = False
                resolution.IsSearchMode = True
                resolution.SavedExampleMode = "search"
                resolution.SearchText = requestedSearch
            Else
                resolution.SearchText = ""
            End If
        ElseIf resolution.IsSearchMode Then
            ' Search mode uses the model-supplied search text as given rather than rebuilding it
            ' from the request.
            resolution.SearchText = If(context?.SavedExampleSearchText, "").Trim()
        Else
            ' Retrieve mode and "none" mode take the text built by the callback. It feeds name
            ' matching and the semantic fallback even when nothing is listed.
            resolution.SearchText = BuildSearchText(context)
        End If
        ' Normalized once more for every branch. The list branch normalizes twice, so this relies
        ' on the callback being stable on its own output.
        resolution.SearchText = NormalizeSearchCriterion(resolution.SearchText)
        ' In a source-scoped view, search text made only of filler words and the connection name
        ' is treated as a plain listing request. For example, "show all saved queries" under
        ' "successful_query" becomes list mode with no search text.
        If ShouldClearSourceScopedSearchText(context, resolution.CandidateSourceKind, resolution.SearchText) Then
            resolution.SearchText = ""
            resolution.SavedExampleMode = "list"
            resolution.IsListMode = True
            resolution.IsSearchMode = False
            resolution.IsRetrieveMode = False
        End If
        ' A visible category selection short-circuits everything else. The category members become
        ' the numbered, listed and catalog candidates, and DisplaySearchText falls back to
        ' "selected category" when no label is given.
        If resolution.VisibleSelection.Kind = SavedExampleVisibleSelectionKind.Category Then
            resolution.SearchText = ""
            resolution.DisplaySearchText = If(String.IsNullOrWhiteSpace(resolution.VisibleSelection.DisplayLabel), "selected category", resolution.VisibleSelection.DisplayLabel)
            resolution.CategorySelectionMatches = resolution.VisibleSelection.Candidates.ToList()
            resolution.NumberedMatches = resolution.VisibleSelection.Candidates.ToList()
            resolution.IsCategoryDrilldown = True
            resolution.ShouldListOrSearch = True
            resolution.CatalogCandidates = resolution.VisibleSelection.Candidates.ToList()
            resolution.ListedCandidates = resolution.VisibleSelection.Candidates.ToList()
            Return resolution
        End If
        ' A visible selection that needs clarification returns with empty matched lists, so
        ' nothing is retrieved until the user disambiguates.
        If resolution.VisibleSelection.RequiresClarification Then
            resolution.MatchedCandidates = New List(Of SavedExampleQueryCandidate)()
            resolution.CandidatesWithSql = New List(Of SavedExampleQueryCandidate)()
            Return resolution
        End If
        ' Precise name references are scanned only in retrieve mode. Outside retrieve mode this
        ' list is empty, so the precise-reference flag below stays False.
        Dim modelSelectedCandidates = If(resolution.IsRetrieveMode, resolution.Candidates.Where(Function(candidate) IsCandidateNameReferencedPrecisely(context, candidate)).ToList(), New List(Of SavedExampleQueryCandidate)())
        ' The selection callback found nothing, but exactly one candidate name appears verbatim in
        ' the request. That single hit is adopted as the model selection.
        If resolution.ModelSelectionRequired AndAlso resolution.ModelSelectedMatches.Count = 0 AndAlso modelSelectedCandidates.Count = 1 Then
            resolution.ModelSelectedMatches = modelSelectedCandidates.ToList()
        End If
        Dim hasModelPreciseSelectionReference = modelSelectedCandidates.Count = 1
        ' A retrieve selection exists when any strategy produced exactly one candidate. Multiple
        ' matches do not count here.
        Dim hasRetrieveSelection = resolution.IsRetrieveMode AndAlso (resolution.ModelSelectedMatches.Count = 1 OrElse resolution.NumberedMatches.Count = 1 OrElse resolution.ActiveSelectionMatches.Count = 1 OrElse resolution.ImplicitSingleMatches.Count = 1 OrElse hasModelPreciseSelectionReference)
        Dim hasConcreteRetrieveSelectionIntent = resolution.IsRetrieveMode AndAlso RequestHasConcreteRetrieveSelectionIntent(context)
        ' Semantic catalog search fallback applies when routing classified the request as a search
        ' but no model pick or precise name was found.
        Dim hasSemanticCatalogSearchFallback = resolution.IsRetrieveMode AndAlso resolution.ModelSelectedMatches.Count = 0 AndAlso Not hasModelPreciseSelectionReference AndAlso String.Equals((If(context?.Trace?.Routing?.SavedExampleReferenceKind, "")).Trim(), "search_request", StringComparison.OrdinalIgnoreCase)
        ' The category callback is consulted only when no concrete selection or selection intent
        ' exists and there is search text to match against.
        Dim selectionSearchCandidates As List(Of SavedExampleQueryCandidate) = If(hasConcreteRetrieveSelectionIntent OrElse hasRetrieveSelection OrElse String.IsNullOrWhiteSpace(resolution.SearchText), New List(Of SavedExampleQueryCandidate)(), ResolveCatalogCategoryCandidates(context, resolution.Candidates, resolution.SearchText))
        resolution.CategorySelectionMatches = If(hasConcreteRetrieveSelectionIntent OrElse hasModelPreciseSelectionReference, New List(Of SavedExampleQueryCandidate)(), selectionSearchCandidates)
        ' Several numbered matches combined with references to the last shown categories are
        ' treated as a drilldown into those categories, not as a retrieve.
        Dim tableUsageDrilldownCandidates = If(resolution.NumberedMatches.Count > 1 AndAlso HasLastCategoryReferences(context), resolution.NumberedMatches, New List(Of SavedExampleQueryCandidate)())
        resolution.IsCategoryDrilldown = resolution.CategorySelectionMatches.Count > 0 OrElse tableUsageDrilldownCandidates.Count > 0
        ' Listing or searching happens for a drilldown, for the semantic fallback, or when no
        ' strategy matched, no concrete intent was stated, and the mode (or, outside retrieve
        ' mode, the callbacks' request checks) asks for a list or search.
        resolution.ShouldListOrSearch = resolution.IsCategoryDrilldown OrElse hasSemanticCatalogSearchFallback OrElse (resolution.NumberedMatches.Count = 0 AndAlso resolution.ActiveSelectionMatches.Count = 0 AndAlso resolution.CollectiveMatches.Count = 0 AndAlso resolution.ImplicitSingleMatches.Count = 0 AndAlso Not hasConcreteRetrieveSelectionIntent AndAlso (resolution.IsListMode OrElse resolution.IsSearchMode OrElse (Not resolution.IsRetrieveMode AndAlso (IsListRequest(context) OrElse IsSearchRequest(context, resolution.SearchText)))))
        If resolution.ShouldListOrSearch Then
            ' The drilldown resets the table-usage state to a blank resolution. It lists the
            ' category matches, or else the multi-numbered matches, and leaves the advisory pool
            ' empty.
            If resolution.IsCategoryDrilldown Then
                resolution.TableUsageResolution = New SavedExampleTableUsageResolution()
                resolution.DisplaySearchText = If(String.IsNullOrWhiteSpace(resolution.SearchText), "selected category", resolution.SearchText)
                resolution.CatalogCandidates = If(resolution.CategorySelectionMatches.Count > 0, resolution.CategorySelectionMatches, tableUsageDrilldownCandidates)
                resolution.AdvisoryCatalogCandidates = New List(Of SavedExampleQueryCandidate)()
                resolution.ListedCandidates = resolution.CatalogCandidates.ToList()
                Return resolution
            End If
            ' A table-usage search (one that looks for examples touching given tables) is detected
            ' from the search text. Its own display text takes precedence over the raw search text
            ' when it is non-blank.
            resolution.TableUsageResolution = ResolveTableUsageSearch(context, resolution.SearchText)
            Dim useTableUsageSearch = resolution.TableUsageResolution IsNot Nothing AndAlso resolution.TableUsageResolution.IsTableUsageSearch
            resolution.DisplaySearchText = If(useTableUsageSearch AndAlso Not String.IsNullOrWhiteSpace(resolution.TableUsageResolution.DisplaySearchText), resolution.TableUsageResolution.DisplaySearchText, resolution.SearchText)
            ' Without search text the whole scoped pool is listed, with no advisory extras.
            If String.IsNullOrWhiteSpace(resolution.SearchText) Then
                resolution.CatalogCandidates = resolution.Candidates.ToList()
                resolution.AdvisoryCatalogCandidates = New List(Of SavedExampleQueryCandidate)()
                resolution.ListedCandidates = resolution.CatalogCandidates.ToList()
            ElseIf useTableUsageSearch Then
                ' Table-usage search lists the candidates hitting the target tables. The advisory
                ' pool then holds every other candidate in the scoped pool, without duplicates.
                resolution.CatalogCandidates = SearchTableUsageCandidates(resolution.TableUsageResolution.Targets, resolution.Candidates)
                resolution.AdvisoryCatalogCandidates = BuildAdvisoryCandidatePool(resolution.CatalogCandidates, resolution.Candidates)
                resolution.ListedCandidates = resolution.CatalogCandidates.ToList()
            Else
                ' Precedence for plain text search: category matches found earlier, then a local
                ' category-word match, then the callback's ranked search.
                Dim drilldownCandidates = resolution.CategorySelectionMatches
                If drilldownCandidates.Count = 0 Then
                    drilldownCandidates = ResolveCatalogCategorySearchCandidates(context, resolution.SearchText, resolution.Candidates)
                End If
                Dim searchSource = If(drilldownCandidates.Count > 0, drilldownCandidates, SearchCandidates(resolution.SearchText, resolution.Candidates))
                resolution.CatalogCandidates = searchSource.Where(Function(candidate) candidate IsNot Nothing).ToList()
                resolution.AdvisoryCatalogCandidates = BuildAdvisoryCandidatePool(resolution.CatalogCandidates, resolution.Candidates)
                resolution.ListedCandidates = resolution.CatalogCandidates.ToList()
            End If
            Return resolution
        End If
        ' Collective retrieval also records the table-usage resolution and display text, because
        ' the caller presents the collective set with that label.
        If resolution.IsRetrieveMode AndAlso resolution.CollectiveMatches.Count > 0 Then
            resolution.TableUsageResolution = ResolveTableUsageSearch(context, resolution.SearchText)
            resolution.DisplaySearchText = If(resolution.TableUsageResolution IsNot Nothing AndAlso resolution.TableUsageResolution.IsTableUsageSearch AndAlso Not String.IsNullOrWhiteSpace(resolution.TableUsageResolution.DisplaySearchText), resolution.TableUsageResolution.DisplaySearchText, resolution.SearchText)
        End If
        ' Only SQL-bearing matches go into CandidatesWithSql. Candidates without stored SQL still
        ' appear in MatchedCandidates.
        resolution.MatchedCandidates = ResolveMatchedCandidates(context, resolution)
        resolution.CandidatesWithSql = resolution.MatchedCandidates.Where(Function(candidate) Not String.IsNullOrWhiteSpace(candidate?.Sql)).ToList()
        Return resolution
    End Function


    ''' <summary>
    ''' Returns the candidates from the full pool that are not in the primary list, in the pool's
    ''' order. Identities from the primary list are seeded into the set, and seen.Add also drops
    ''' repeats within the pool. Example: primary {A}, pool {A, B, B2}, where B2 has B's identity,
    ''' gives {B}. Nothing entries are skipped on both sides.
    ''' </summary>
    Private Shared Function BuildAdvisoryCandidatePool(primary As IEnumerable(Of SavedExampleQueryCandidate), allCandidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim primarySafe = If(primary, Enumerable.Empty(Of SavedExampleQueryCandidate)())
        Dim seen = New HashSet(Of String)(primarySafe.Where(Function(candidate) candidate IsNot Nothing).Select(AddressOf BuildCandidateIdentity), StringComparer.OrdinalIgnoreCase)
        Dim advisoryCandidates = New List(Of SavedExampleQueryCandidate)()
        For Each candidate In If(allCandidates, Enumerable.Empty(Of SavedExampleQueryCandidate)())
            If candidate Is Nothing Then
                Continue For
            End If
            Dim identity = BuildCandidateIdentity(candidate)
            If seen.Add(identity) Then
                advisoryCandidates.Add(candidate)
            End If
        Next
        Return advisoryCandidates
    End Function


    ''' <summary>
    ''' The identity is trimmed SourceKind|Id|Name, compared case-insensitively by the caller's set.
    ''' Two candidates with all three fields blank share the identity "||" and are treated as one.
    ''' </summary>
    Private Shared Function BuildCandidateIdentity(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then
            Return ""
        End If
        Return $"{(If(candidate.SourceKind, "")).Trim()}|{(If(candidate.Id, "")).Trim()}|{(If(candidate.Name, "")).Trim()}"
    End Function


    ''' <summary>
    ''' Picks the final retrieved candidates by precedence: visible Example, then clarification or
    ''' Category (which yield empty), then a declared model selection (returned even if empty), then
    ''' one of two ordered fallback chains depending on whether the request shows concrete retrieve
    ''' intent.
    ''' </summary>
    Private Function ResolveMatchedCandidates(context As ReportBuilderRequestContext, resolution As SavedExampleReviewResolution) As List(Of SavedExampleQueryCandidate)
        If resolution Is Nothing Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        If resolution.VisibleSelection.Kind = SavedExampleVisibleSelectionKind.Example Then
            Return If(resolution.VisibleSelection.Candidates, New List(Of SavedExampleQueryCandidate)()).ToList()
        End If
        If resolution.VisibleSelection.RequiresClarification OrElse resolution.VisibleSelection.Kind = SavedExampleVisibleSelectionKind.Category Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        If resolution.ModelSelectionDeclared Then
            Return If(resolution.ModelSelectedMatches, New List(Of SavedExampleQueryCandidate)()).ToList()
        End If
        ' Concrete-intent chain: a single precise name, then numbered matches, then several
        ' precise names, then a unique name match from the search texts, then active, then
        ' implicit single, then semantic search. Collective matches are never used in this chain.
        If RequestHasConcreteRetrieveSelectionIntent(context) Then
            Dim preciseNameMatches = resolution.Candidates.Where(Function(candidate) IsCandidateNameReferencedPrecisely(context, candidate)).ToList()
            If preciseNameMatches.Count = 1 Then
                Return preciseNameMatches
            End If
            If resolution.NumberedMatches.Count > 0 Then
                Return resolution.NumberedMatches
            End If
            If preciseNameMatches.Count > 0 Then
                Return preciseNameMatches
            End If
            ' The three texts are joined with line feeds, so each becomes its own segment when
            ' ResolveSearchTextCandidateNameMatches splits on newlines.
            Dim modelSearchNameMatches = ResolveSearchTextCandidateNameMatches(String.Join(vbLf, resolution.SearchText, If(context?.SavedExampleSearchText, ""), If(context?.EffectiveUserRequest, "")), resolution.Candidates)
            If modelSearchNameMatches.Count = 1 Then
                Return modelSearchNameMatches
            End If
            If resolution.ActiveSelectionMatches.Count > 0 Then
                Return resolution.ActiveSelectionMatches
            End If
            If resolution.ImplicitSingleMatches.Count > 0 Then
                Return resolution.ImplicitSingleMatches
            End If
            Dim semanticSearchMatches = ResolveSemanticRetrieveSearchMatches(context, resolution)
            If semanticSearchMatches.Count > 0 Then
                Return semanticSearchMatches
            End If
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        ' Without concrete intent, any precise name match wins at once, even if several candidates
        ' match.
        Dim preciseMatches = resolution.Candidates.Where(Function(candidate) IsCandidateNameReferencedPrecisely(context, candidate)).ToList()
        If preciseMatches.Count > 0 Then
            Return preciseMatches
        End If
        ' Next comes a unique match against the model search text alone, checked against names,
        ' requests, view names, descriptions and search phrases.
        Dim modelSelectedNameMatches = ResolveModelSearchTextRetrieveMatches(context, resolution.Candidates)
        If modelSelectedNameMatches.Count = 1 Then
            Return modelSelectedNameMatches
        End If
        If resolution.NumberedMatches.Count > 0 Then
            Return resolution.NumberedMatches
        End If
        ' This name match uses only the resolved and model search texts; unlike the
        ' concrete-intent chain it leaves out the effective user request.
        Dim nameMatches = ResolveSearchTextCandidateNameMatches(String.Join(vbLf, resolution.SearchText, If(context?.SavedExampleSearchText, "")), resolution.Candidates)
        If nameMatches.Count = 1 Then
            Return nameMatches
        End If
        If resolution.ActiveSelectionMatches.Count > 0 Then
            Return resolution.ActiveSelectionMatches
        End If
        If resolution.CollectiveMatches.Count > 0 Then
            Return resolution.CollectiveMatches
        End If
        If resolution.ImplicitSingleMatches.Count > 0 Then
            Return resolution.ImplicitSingleMatches
        End If
        Return New List(Of SavedExampleQueryCandidate)()
    End Function


    ''' <summary>
    ''' Runs only in retrieve mode with "search_request" routing. It tries each distinct criterion
    ''' in turn and returns a single candidate from the first criterion whose ranked results include
    ''' any with stored SQL.
    ''' </summary>
    Private Function ResolveSemanticRetrieveSearchMatches(context As ReportBuilderRequestContext, resolution As SavedExampleReviewResolution) As List(Of SavedExampleQueryCandidate)
        If context Is Nothing OrElse resolution Is Nothing OrElse Not resolution.IsRetrieveMode Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        If Not String.Equals((If(context.Trace?.Routing?.SavedExampleReferenceKind, "")).Trim(), "search_request", StringComparison.OrdinalIgnoreCase) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        ' Order sets priority: the resolved search text, then the model search text, then the
        ' effective request, then the latest message. Blank and case-insensitive duplicate
        ' criteria are dropped after normalization.
        Dim searchCriteria = {resolution.SearchText, If(context.SavedExampleSearchText, ""), If(context.EffectiveUserRequest, ""), If(context.LatestUserMessage, "")}.Select(Function(item) NormalizeSearchCriterion(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        For Each criterion In searchCriteria
            Dim rankedCandidates = SearchCandidates(criterion, resolution.Candidates)
            Dim sqlCandidates = rankedCandidates.Where(Function(candidate) Not String.IsNullOrWhiteSpace(candidate?.Sql)).ToList()
            If sqlCandidates.Count = 0 Then
                Continue For
            End If
            Dim selected = SelectPreferredSemanticRetrieveCandidate(context, sqlCandidates)
            If selected IsNot Nothing Then
                Return New List(Of SavedExampleQueryCandidate)() From {selected}
            End If
        Next
        Return New List(Of SavedExampleQueryCandidate)()
    End Function


    ''' <summary>
    ''' Returns the top-ranked candidate, except when reviewing the example collection (the
    ''' "examples" or "example" slash command, or the "review_only" disposition). In that case the
    ''' first "example_report" among the top three is preferred. Example: ranked [successful_query
    ''' q1, example_report e1] under /examples gives e1.
    ''' </summary>
    Private Shared Function SelectPreferredSemanticRetrieveCandidate(context As ReportBuilderRequestContext, ranked As List(Of SavedExampleQueryCandidate)) As SavedExampleQueryCandidate
        If ranked Is Nothing OrElse ranked.Count = 0 Then
            Return Nothing
        End If
        Dim topCandidates = ranked.Take(3).ToList()
        Dim reviewCollection = String.Equals((If(context?.SlashCommand?.CommandName, "")).Trim(), "examples", StringComparison.OrdinalIgnoreCase) OrElse String.Equals((If(context?.SlashCommand?.CommandName, "")).Trim(), "example", StringComparison.OrdinalIgnoreCase) OrElse String.Equals((If(context?.SavedExampleDisposition, "")).Trim(), "review_only", StringComparison.OrdinalIgnoreCase)
        If reviewCollection Then
            Dim exampleCandidate = topCandidates.FirstOrDefault(Function(candidate) String.Equals((If(candidate?.SourceKind, "")).Trim(), "example_report", StringComparison.OrdinalIgnoreCase))
            If exampleCandidate IsNot Nothing Then
                Return exampleCandidate
            End If
        End If
        Return ranked(0)
    End Function


    ''' <summary>
    ''' Checks the context's own SavedExampleMode, not the resolution's mode, so a mode forced to
    ''' retrieve by a visible selection does not by itself count as intent.
    ''' </summary>
    Private Shared Function RequestHasConcreteRetrieveSelectionIntent(context As ReportBuilderRequestContext) As Boolean
        If context Is Nothing Then
            Return False
        End If
        If Not String.Equals((If(context.SavedExampleMode, "")).Trim(), "retrieve", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If String.Equals((If(context.Trace?.Routing?.SavedExampleReferenceKind, "")).Trim(), "numbered_selection", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Dim normalized = NormalizeReferenceText(String.Join(" ", If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, ""), If(context.SavedExampleSearchText, "")))
        ' Phrases are matched on normalized tokens, so "Stored SQL", "stored-sql" and "stored_sql
        ' " behave differently: the first two normalize to "stored sql" and match, while an
        ' underscore joins the words into one token and does not match.
        Return ContainsNormalizedReferencePhrase(normalized, "stored sql") OrElse ContainsNormalizedReferencePhrase(normalized, "working query") OrElse ContainsNormalizedReferencePhrase(normalized, "pull query")
    End Function


    ''' <summary>
    ''' Segments are split on semicolons and newlines, normalized, de-duplicated and tried longest
    ''' first. Only segments with at least two tokens are used, and the first segment that matches
    ''' exactly one candidate name wins. Example: "daily sales" yields tokens daily and sale, which
    ''' both appear in "Daily Sales By Region" (normalized to "daily sale by region").
    ''' </summary>
    Private Shared Function ResolveSearchTextCandidateNameMatches(searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Dim searchSegments = Regex.Split(If(searchText, ""), "[;\r\n]+").Select(Function(item) NormalizeReferenceText(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase).OrderByDescending(Function(item) item.Length).ToList()
        If searchSegments.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        For Each segment In searchSegments
            ' The segment is already normalized, so these tokens are in the same form as the
            ' normalized names they are compared against.
            Dim requestTokens = Regex.Matches(segment, "\b[A-Za-z0-9_]{2,}\b").Cast(Of Match)().Select(Function(match) match.Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If requestTokens.Count >= 2 Then
                Dim nameMatches = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).Where(Function(candidate)
                                                                                                              Dim normalizedName = NormalizeReferenceText(If(candidate?.Name, ""))
                                                                                                              Return Not String.IsNullOrWhiteSpace(normalizedName) AndAlso requestTokens.All(Function(token) ContainsNormalizedReferencePhrase(normalizedName, token))
                                                                                                          End Function).ToList()
                If nameMatches.Count = 1 Then
                    Return nameMatches
                End If
            End If
        Next
        Return New List(Of SavedExampleQueryCandidate)()
    End Function


    ''' <summary>
    ''' Tries the token-based name match first. It then treats each whole segment, longest first, as
    ''' a phrase against each candidate's broader reference texts, and returns the first phrase that
    ''' picks out exactly one candidate.
    ''' </summary>
    Private Shared Function ResolveModelSearchTextRetrieveMatches(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.SavedExampleSearchText) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        Dim searchTextCandidates = ResolveSearchTextCandidateNameMatches(context.SavedExampleSearchText, candidates)
        If searchTextCandidates.Count = 1 Then
            Return searchTextCandidates
        End If
        Dim requestTokens = Regex.Split(If(context.SavedExampleSearchText, ""), "[;\r\n]+").Select(Function(item) NormalizeReferenceText(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase).OrderByDescending(Function(item) item.Length)
        For Each searchToken In requestTokens
            Dim matches = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).Where(Function(candidate) CandidateReferenceMatchesModelSearchText(candidate, searchToken)).ToList()
            If matches.Count = 1 Then
                Return matches
            End If
        Next
        Return New List(Of SavedExampleQueryCandidate)()
    End Function


    ''' <summary>
    ''' The search text is expected to be normalized already. Each reference text is normalized
    ''' before comparison, and containment is checked on whole-token boundaries.
    ''' </summary>
    Private Shared Function CandidateReferenceMatchesModelSearchText(candidate As SavedExampleQueryCandidate, searchText As String) As Boolean
        If candidate Is Nothing OrElse String.IsNullOrWhiteSpace(searchText) Then
            Return False
        End If
        ' Name, user request, source view name and description are always checked. Any
        ' SearchPhrases are appended after them.
        Dim references = New List(Of String)() From {
            If(candidate.Name, ""),
            If(candidate.UserRequest, ""),
            If(candidate.SourceViewName, ""),
            If(candidate.Description, "")
        }
        If candidate.SearchPhrases IsNot Nothing Then
            references.AddRange(candidate.SearchPhrases)
        End If
        For Each reference In references
            Dim normalized = NormalizeReferenceText(reference)
            If Not String.IsNullOrWhiteSpace(normalized) AndAlso (String.Equals(normalized, searchText, StringComparison.OrdinalIgnoreCase) OrElse ContainsNormalizedReferencePhrase(normalized, searchText)) Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' The request text combines the latest message, the effective request and the model search
    ''' text, so a name mentioned in any of them counts.
    ''' </summary>
    Private Shared Function IsCandidateNameReferencedPrecisely(context As ReportBuilderRequestContext, candidate As SavedExampleQueryCandidate) As Boolean
        If context Is Nothing OrElse candidate Is Nothing Then
            Return False
        End If
        Dim requestText = NormalizeReferenceText(String.Join(" ", If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, ""), If(context.SavedExampleSearchText, "")))
        If String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If
        Return IsPreciseReferenceMatch(requestText, candidate.Name)
    End Function


    ''' <summary>
    ''' Multi-token names match when the whole name appears as a token sequence. Single-token names
    ''' must be at least five characters after normalization: "Sales" becomes "sale" (four
    ''' characters) and is rejected, while "Revenue" can match.
    ''' </summary>
    Private Shared Function IsPreciseReferenceMatch(requestText As String, candidateReference As String) As Boolean
        Dim normalizedCandidateReference = NormalizeReferenceText(candidateReference)
        If String.IsNullOrWhiteSpace(normalizedCandidateReference) Then
            Return False
        End If
        If Regex.Matches(normalizedCandidateReference, "\b[A-Za-z0-9_]{2,}\b").Count >= 2 Then
            Return ContainsNormalizedReferencePhrase(requestText, normalizedCandidateReference)
        End If
        If normalizedCandidateReference.Length < 5 Then
            Return False
        End If
        Return ContainsNormalizedReferencePhrase(requestText, normalizedCandidateReference)
    End Function


    ''' <summary>
    ''' Boundaries are whitespace or the ends of the text rather than \b. Because both inputs are
    ''' single-space-joined tokens, this matches whole token runs only. The phrase is escaped, so
    ''' tokens are matched literally.
    ''' </summary>
    Private Shared Function ContainsNormalizedReferencePhrase(text As String, phrase As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(phrase) Then
            Return False
        End If
        Return Regex.IsMatch(text, $"(?:^|\s){Regex.Escape(phrase)}(?:\s|$)", RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' Keeps runs of at least two letters, digits or underscores and drops single characters and
    ''' punctuation. Example: "Top-10 A/R Accounts!" becomes "top 10 account".
    ''' </summary>
    Private Shared Function NormalizeReferenceText(value As String) As String
        Dim tokens = New List(Of String)()
        For Each match As Match In Regex.Matches(If(value, ""), "\b[A-Za-z0-9_]{2,}\b")
            Dim token = NormalizeReferenceToken(match.Value)
            If Not String.IsNullOrWhiteSpace(token) Then
                tokens.Add(token)
            End If
        Next
        Return String.Join(" ", tokens)
    End Function


    ''' <summary>
    ''' Lowercases, then strips plurals only on words longer than four characters: "ies" becomes "y"
    ''' ("categories" to "category"), and a single trailing "s" is dropped unless the word ends in
    ''' "ss" or "status".
    ''' </summary>
    Private Shared Function NormalizeReferenceToken(value As String) As String
        Dim normalized = (If(value, "")).Trim().ToLowerInvariant()
        If normalized.Length > 4 AndAlso normalized.EndsWith("ies", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(0, normalized.Length - 3) & "y"
        ElseIf normalized.Length > 4 AndAlso normalized.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso Not normalized.EndsWith("ss", StringComparison.OrdinalIgnoreCase) AndAlso Not normalized.EndsWith("status", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(0, normalized.Length - 1)
        End If
        Return normalized
    End Function


    ''' <summary>
    ''' Fills up to the limit by round-robin over category groups, largest group first and then by
    ''' key. It takes the index-th member of each group per pass and skips repeated selection keys.
    ''' Example: limit 3 with groups A(3) and B(1) gives A0, B0, A1.
    ''' </summary>
    Private Shared Function SelectRepresentativeCandidates(candidates As IEnumerable(Of SavedExampleQueryCandidate), limit As Integer) As List(Of SavedExampleQueryCandidate)
        Dim ordered = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).Where(Function(candidate) candidate IsNot Nothing).ToList()
        ' A non-positive limit, or a pool that already fits, returns the whole non-null pool
        ' unchanged.
        If limit <= 0 OrElse ordered.Count <= limit Then
            Return ordered
        End If
        Dim groups = ordered.GroupBy(Function(candidate) BuildRepresentativeCategoryKey(candidate), StringComparer.OrdinalIgnoreCase).OrderByDescending(Function(group) group.Count()).ThenBy(Function(group) group.Key, StringComparer.OrdinalIgnoreCase).Select(Function(group) group.ToList()).ToList()
        Dim representative = New List(Of SavedExampleQueryCandidate)()
        Dim seen = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim index = 0
        While representative.Count < limit AndAlso groups.Any(Function(group) index < group.Count)
            For Each group In groups
                If index >= group.Count Then
                    Continue For
                End If
                Dim candidate = group(index)
                Dim key = BuildCandidateSelectionKey(candidate)
                If seen.Add(key) Then
                    representative.Add(candidate)
                    If representative.Count >= limit Then
                        Exit For
                    End If
                End If
            Next
            index += 1
        End While
        Return representative
    End Function


    ''' <summary>
    ''' The key is the first non-blank of Id, source view name, Name and Sql. A candidate with none
    ''' of these gets a fresh random GUID, so it never collides with another.
    ''' </summary>
    Private Shared Function BuildCandidateSelectionKey(candidate As SavedExampleQueryCandidate) As String
        If candidate Is Nothing Then
            Return Guid.NewGuid().ToString("N")
        End If
        For Each value In {candidate.Id, candidate.SourceViewName, candidate.Name, candidate.Sql}
            Dim normalized = (If(value, "")).Trim()
            If Not String.IsNullOrWhiteSpace(normalized) Then
                Return normalized
            End If
        Next
        Return Guid.NewGuid().ToString("N")
    End Function


    ''' <summary>
    ''' The category key is the first non-generic word from the name, description and view name.
    ''' Without one it falls back to SourceKind, or to "saved example" when SourceKind is Nothing; a
    ''' blank SourceKind gives a blank key.
    ''' </summary>
    Private Shared Function BuildRepresentativeCategoryKey(candidate As SavedExampleQueryCandidate) As String
        Dim semanticKey = ExtractRepresentativeCategoryToken(String.Join(" ", If(candidate?.Name, ""), If(candidate?.Description, ""), If(candidate?.SourceViewName, "")))
        If Not String.IsNullOrWhiteSpace(semanticKey) Then
            Return semanticKey
        End If
        Return If(candidate?.SourceKind, "saved example")
    End Function


    ''' <summary>
    ''' Returns one whole category group when the request uses category-style wording and its topic
    ''' words name exactly one category key. Zero or several matching groups give an empty result.
    ''' </summary>
    Private Shared Function ResolveCatalogCategorySearchCandidates(context As ReportBuilderRequestContext, searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        If Not IsCatalogCategorySelectionRequest(context, searchText) Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        Dim searchTokens = ExtractCatalogCategorySearchTokens(searchText)
        ' Falls back to the latest message and effective request only when the search text yields
        ' no topic words.
        If searchTokens.Count = 0 AndAlso context IsNot Nothing Then
            searchTokens = ExtractCatalogCategorySearchTokens(String.Join(" ", If(context.LatestUserMessage, ""), If(context.EffectiveUserRequest, "")))
        End If
        If searchTokens.Count = 0 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        ' Groups with blank keys are excluded, so candidates that produced a blank category key
        ' can never be selected this way.
        Dim groups = If(candidates, Enumerable.Empty(Of SavedExampleQueryCandidate)()).Where(Function(candidate) candidate IsNot Nothing).GroupBy(Function(candidate) BuildRepresentativeCategoryKey(candidate), StringComparer.OrdinalIgnoreCase).Where(Function(group) Not String.IsNullOrWhiteSpace(group.Key)).ToList().Where(Function(group) searchTokens.Contains(group.Key)).OrderByDescending(Function(group) group.Count()).ToList()
        If groups.Count <> 1 Then
            Return New List(Of SavedExampleQueryCandidate)()
        End If
        Return groups(0).ToList()
    End Function


    ''' <summary>
    ''' Category wording means an explicit noun such as "category" or "section", a phrase like "in
    ''' that", or a list verb followed within 60 characters by "that" or "this".
    ''' </summary>
    Private Shared Function IsCatalogCategorySelectionRequest(context As ReportBuilderRequestContext, searchText As String) As Boolean
        Dim normalized = NormalizeCategorySelectionText(String.Join(" ", If(searchText, ""), If(context?.LatestUserMessage, ""), If(context?.EffectiveUserRequest, "")))
        If String.IsNullOrWhiteSpace(normalized) Then
            Return False
        End If
        Return Regex.IsMatch(normalized, "\b(?:area|areas|category|categories|group|groups|section|sections|bucket|buckets)\b", RegexOptions.IgnoreCase) OrElse Regex.IsMatch(normalized, "\b(?:in|inside)\s+(?:that|this|there)\b", RegexOptions.IgnoreCase) OrElse Regex.IsMatch(normalized, "\b(?:pull|show|list|review)\b.{0,60}\b(?:that|this)\b", RegexOptions.IgnoreCase)
    End Function


    Private Shared Function NormalizeCategorySelectionText(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", " ").Trim().ToLowerInvariant()
    End Function


    ''' <summary>
    ''' Topic words must start with a letter and be at least three characters long. Stop words are
    ''' checked after normalization, so plural forms such as "reports" are removed because they
    ''' normalize to "report".
    ''' </summary>
    Private Shared Function ExtractCatalogCategorySearchTokens(value As String) As HashSet(Of String)
        Dim stopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "all", "and", "area", "areas", "available", "bucket", "buckets", "category", "categories", "choose", "connection", "current", "example", "examples",
            "for", "from", "group", "groups", "have", "inside", "into", "list", "look", "matching", "profile", "pull", "queries", "query", "report", "reports",
            "requested", "review", "saved", "section", "sections", "select", "show", "specific", "take", "that", "the", "there", "this", "what", "with"
        }
        ' Each token goes through the same normalizer as category keys, so "accts" in a request
        ' matches the key "account".
        Dim tokens = Regex.Matches(If(value, ""), "\b[A-Za-z][A-Za-z0-9_]{2,}\b").Cast(Of Match)().Select(Function(match) NormalizeRepresentativeCategoryToken(match.Value)).Where(Function(token) Not String.IsNullOrWhiteSpace(token) AndAlso Not stopWords.Contains(token))
        Return New HashSet(Of String)(tokens, StringComparer.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' Returns the first word that survives normalization and is not generic. Example: "Daily
    ''' Account Balances" skips "daily" and yields "account".
    ''' </summary>
    Private Shared Function ExtractRepresentativeCategoryToken(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If
        Dim genericTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"activity", "available", "comparison", "daily", "date", "detail", "details", "example", "examples", "information", "pattern", "query", "queries", "range", "report", "reports", "review", "saved", "selected", "stat", "stats", "summary", "weekly"}
        For Each match As Match In Regex.Matches(text, "\b[A-Za-z][A-Za-z0-9_]{2,}\b")
            Dim token = NormalizeRepresentativeCategoryToken(match.Value)
            If Not String.IsNullOrWhiteSpace(token) AndAlso Not genericTokens.Contains(token) Then
                Return token
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Strips non-word characters, maps "acct" and "accts" to "account", applies the same plural
    ''' rules as NormalizeReferenceToken, and returns the result in lowercase.
    ''' </summary>
    Private Shared Function NormalizeRepresentativeCategoryToken(value As String) As String
        Dim token = Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "").Trim()
        If String.IsNullOrWhiteSpace(token) Then
            Return ""
        End If
        Select Case token.ToLowerInvariant()
            Case "acct", "accts"
                token = "account"
        End Select
        If token.EndsWith("ies", StringComparison.OrdinalIgnoreCase) AndAlso token.Length > 4 Then
            token = token.Substring(0, token.Length - 3) & "y"
        ElseIf token.EndsWith("s", StringComparison.OrdinalIgnoreCase) AndAlso token.Length > 4 AndAlso Not token.EndsWith("ss", StringComparison.OrdinalIgnoreCase) AndAlso Not token.EndsWith("status", StringComparison.OrdinalIgnoreCase) Then
            token = token.Substring(0, token.Length - 1)
        End If
        Return token.ToLowerInvariant()
    End Function


    ''' <summary>
    ''' A missing delegate or a Nothing result both give an empty pool, so Resolve can always
    ''' enumerate Candidates.
    ''' </summary>
    Private Function BuildCandidates(profile As ConnectionKnowledgeProfile) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.BuildCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.BuildCandidates.Invoke(profile), New List(Of SavedExampleQueryCandidate)()))
    End Function


    ''' <summary>
    ''' Without a callback the mode is "none", which still permits the associative numbered fallback
    ''' in Resolve.
    ''' </summary>
    Private Function NormalizeMode(value As String) As String
        Return If(_callbacks.NormalizeMode Is Nothing, "none", _callbacks.NormalizeMode.Invoke(value))
    End Function


    ''' <summary>
    ''' Blank or unrecognized source kinds, including "all" itself, mean no source filtering.
    ''' </summary>
    Private Shared Function NormalizeSourceKind(value As String) As String
        Dim normalized = (If(value, "")).Trim().ToLowerInvariant()
        Select Case normalized
            Case "example_report", "successful_query"
                Return normalized
            Case Else
                Return "all"
        End Select
    End Function


    ''' <summary>
    ''' True only for a source-scoped view whose search text, once the connection name and a fixed
    ''' set of filler words are removed, contains nothing. Example: "how many saved queries on this
    ''' connection" leaves nothing, so the caller switches to plain listing.
    ''' </summary>
    Private Function ShouldClearSourceScopedSearchText(context As ReportBuilderRequestContext, sourceKind As String, searchText As String) As Boolean
        If String.Equals((If(sourceKind, "")).Trim(), "all", StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrWhiteSpace(searchText) Then
            Return False
        End If
        Dim normalized = $" {NormalizeSearchCriterion(searchText)} "
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(context.ConnectionName) Then
            ' The connection name is escaped and removed as a whole word, case-insensitively, so
            ' it cannot pass as a search term.
            normalized = Regex.Replace(normalized, $"\b{Regex.Escape(context.ConnectionName.Trim())}\b", " ", RegexOptions.IgnoreCase)
        End If
        normalized = Regex.Replace(normalized, "(?i)\b(?:all|any|available|chat|connection|count|current|for|from|how|in|list|many|number|of|on|only|pattern|patterns|please|profile|query|queries|report|reports|saved|show|successful|the|this|total|visible|with)\b", " ")
        normalized = Regex.Replace(normalized, "\s+", " ").Trim()
        Return String.IsNullOrWhiteSpace(normalized)
    End Function


    ''' <summary>
    ''' Like the other delegating wrappers below, this one turns a missing callback or a Nothing
    ''' result into an empty list. Callers can therefore test Count without null checks.
    ''' </summary>
    Private Function ResolveNumberedCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveNumberedCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveNumberedCandidates.Invoke(context, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    Private Function ResolveModelSelectedCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveModelSelectedCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveModelSelectedCandidates.Invoke(context, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    ''' <summary>
    ''' A missing or Nothing result becomes a new visible-selection resolution. Resolve reads its
    ''' Kind and Candidates as the "nothing selected" state.
    ''' </summary>
    Private Function ResolveVisibleSelection(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As SavedExampleVisibleSelectionResolution
        Return If(_callbacks.ResolveVisibleSelection Is Nothing, New SavedExampleVisibleSelectionResolution(), If(_callbacks.ResolveVisibleSelection.Invoke(context, candidates), New SavedExampleVisibleSelectionResolution()))
    End Function


    Private Function ResolveActiveSelectionCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveActiveSelectionCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveActiveSelectionCandidates.Invoke(context, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    Private Function ResolveCollectiveCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveCollectiveCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveCollectiveCandidates.Invoke(context, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    Private Function ResolveImplicitSingleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveImplicitSingleCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveImplicitSingleCandidates.Invoke(context, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    Private Function ResolveCatalogCategoryCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.ResolveCatalogCategoryCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.ResolveCatalogCategoryCandidates.Invoke(context, candidates, searchText), New List(Of SavedExampleQueryCandidate)()))
    End Function


    ''' <summary>
    ''' False when no callback is set, so multi-numbered matches are never reinterpreted as a
    ''' drilldown.
    ''' </summary>
    Private Function HasLastCategoryReferences(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasLastCategoryReferences IsNot Nothing AndAlso _callbacks.HasLastCategoryReferences.Invoke(context)
    End Function


    ''' <summary>
    ''' False when no callback is set, so a visible list alone never forces model selection.
    ''' </summary>
    Private Function HasVisibleExampleList(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.HasVisibleExampleList IsNot Nothing AndAlso _callbacks.HasVisibleExampleList.Invoke(context)
    End Function


    Private Function BuildSearchText(context As ReportBuilderRequestContext) As String
        Return If(_callbacks.BuildSearchText Is Nothing, "", If(_callbacks.BuildSearchText.Invoke(context), ""))
    End Function


    ''' <summary>
    ''' Without a callback the criterion is only trimmed, and Nothing becomes an empty string.
    ''' </summary>
    Private Function NormalizeSearchCriterion(value As String) As String
        Return If(_callbacks.NormalizeSearchCriterion Is Nothing, (If(value, "")).Trim(), _callbacks.NormalizeSearchCriterion.Invoke(value))
    End Function


    Private Function IsListRequest(context As ReportBuilderRequestContext) As Boolean
        Return _callbacks.IsListRequest IsNot Nothing AndAlso _callbacks.IsListRequest.Invoke(context)
    End Function


    ''' <summary>
    ''' False when no callback is set, so without it list mode is never promoted to search and the
    ''' request checks in Resolve rely on the mode alone.
    ''' </summary>
    Private Function IsSearchRequest(context As ReportBuilderRequestContext, searchText As String) As Boolean
        Return _callbacks.IsSearchRequest IsNot Nothing AndAlso _callbacks.IsSearchRequest.Invoke(context, searchText)
    End Function


    ''' <summary>
    ''' A missing callback or a Nothing result yields a blank resolution. Resolve checks
    ''' IsTableUsageSearch on it before using its targets or display text.
    ''' </summary>
    Private Function ResolveTableUsageSearch(context As ReportBuilderRequestContext, searchText As String) As SavedExampleTableUsageResolution
        Return If(_callbacks.ResolveTableUsageSearch Is Nothing, New SavedExampleTableUsageResolution(), If(_callbacks.ResolveTableUsageSearch.Invoke(context, searchText), New SavedExampleTableUsageResolution()))
    End Function


    Private Function SearchTableUsageCandidates(targets As HashSet(Of String), candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.SearchTableUsageCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.SearchTableUsageCandidates.Invoke(targets, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function


    ''' <summary>
    ''' The ranking order of this result matters: the semantic retrieve fallback takes the top three
    ''' entries and returns the first one when no preference applies.
    ''' </summary>
    Private Function SearchCandidates(searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return If(_callbacks.SearchCandidates Is Nothing, New List(Of SavedExampleQueryCandidate)(), If(_callbacks.SearchCandidates.Invoke(searchText, candidates), New List(Of SavedExampleQueryCandidate)()))
    End Function

End Class
