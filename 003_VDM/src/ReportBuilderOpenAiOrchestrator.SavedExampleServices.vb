' Builds the three saved-example services the orchestrator uses, each by filling a callbacks
' object with delegates and passing that object to the service's constructor. Each delegate
' forwards to a Shared helper of this class or to SavedExampleFollowupRouting or
' SavedExampleReferences. The services therefore call back into those helpers whenever they need
' normalizing, phrase matching, reference extraction, request classification or candidate
' selection. The factories are Shared and independent of one another, so they can be called in any
' order. Each call returns a new service instance.
Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Uses the same NormalizeSearchText as the retrieved-example service, so a phrase matches a
    ''' saved example the same way in both.
    ''' </summary>
    Private Shared Function CreateSavedExampleReferenceService() As ReportBuilderSavedExampleReferenceService
        ' Reference numbers come from the follow-up routing service, so a number in a request
        ' means the same thing here and in the retrieved-example service.
        Return New ReportBuilderSavedExampleReferenceService(New ReportBuilderSavedExampleReferenceCallbacks() With {
            .NormalizeSearchText = Function(value As String) NormalizeSearchText(value),
            .ContainsNormalizedPhrase = Function(text As String, phrase As String) ContainsNormalizedPhrase(text, phrase),
            .ExtractReferenceNumbers = Function(context As ReportBuilderRequestContext) SavedExampleFollowupRouting.ExtractReferenceNumbers(context)
        })
    End Function

    ''' <summary>
    ''' Gets only two callbacks, normalization and reference-number extraction, and no phrase
    ''' matcher, unlike the reference service. Both delegates are the same ones
    ''' CreateSavedExampleReferenceService passes, so a given request is normalized the same way and
    ''' yields the same reference numbers in either service. Changing one factory's delegate without
    ''' the other would let the two services disagree about which saved example a number in the
    ''' request points to.
    ''' </summary>
    Private Shared Function CreateRetrievedSavedExampleService() As ReportBuilderRetrievedSavedExampleService
        ' Each property is set to a lambda that calls a Shared method and captures no local or
        ' instance state. That lets the callbacks object be built inside this Shared factory, and
        ' the service can invoke the delegates at any point after construction without needing an
        ' orchestrator instance.
        Return New ReportBuilderRetrievedSavedExampleService(New ReportBuilderRetrievedSavedExampleCallbacks() With {
            .NormalizeSearchText = Function(value As String) NormalizeSearchText(value),
            .ExtractReferenceNumbers = Function(context As ReportBuilderRequestContext) SavedExampleFollowupRouting.ExtractReferenceNumbers(context)
        })
    End Function

    ''' <summary>
    ''' Only wires the orchestrator's candidate-building, matching and request-classifying steps
    ''' together; the review service decides when each one runs.
    ''' </summary>
    Private Shared Function CreateSavedExampleReviewService() As ReportBuilderSavedExampleReviewService
        ' Selection is split across several resolvers, three of them on SavedExampleReferences, so
        ' changing one kind of selection does not touch the others.
        Return New ReportBuilderSavedExampleReviewService(New ReportBuilderSavedExampleReviewCallbacks() With {
            .BuildCandidates = Function(profile As ConnectionKnowledgeProfile) BuildSavedExampleQueryCandidates(profile),
            .NormalizeMode = Function(value As String) NormalizeSavedExampleMode(value),
            .ResolveModelSelectedCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) SavedExampleReferences.ResolveModelSelectedCandidates(context, candidates),
            .ResolveVisibleSelection = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) SavedExampleReferences.ResolveVisibleSelection(context, candidates),
            .ResolveNumberedCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) ResolveNumberedSavedExampleCandidates(context, candidates),
            .ResolveActiveSelectionCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) ResolveActiveSelectionSavedExampleCandidates(context, candidates),
            .ResolveCollectiveCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) ResolveCollectiveSavedExampleCandidates(context, candidates),
            .ResolveImplicitSingleCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) ResolveImplicitSingleSavedExampleCandidates(context, candidates),
            .ResolveCatalogCategoryCandidates = Function(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) ResolveSavedExampleCatalogCategoryCandidates(context, candidates, searchText),
            .HasLastCategoryReferences = Function(context As ReportBuilderRequestContext) HasLastSavedExampleCategoryReferences(context),
            .HasVisibleExampleList = Function(context As ReportBuilderRequestContext) SavedExampleReferences.HasVisibleExampleList(context),
            .BuildSearchText = Function(context As ReportBuilderRequestContext) BuildSavedExamplesSearchText(context),
            .NormalizeSearchCriterion = Function(value As String) NormalizeSavedExamplesSearchCriterion(value),
            .IsListRequest = Function(context As ReportBuilderRequestContext) IsSavedExamplesListRequest(context),
            .IsSearchRequest = Function(context As ReportBuilderRequestContext, searchText As String) IsSavedExamplesSearchRequest(context, searchText),
            .ResolveTableUsageSearch = Function(context As ReportBuilderRequestContext, searchText As String) ResolveSavedExampleTableUsageSearch(context, searchText),
            .SearchTableUsageCandidates = Function(targets As HashSet(Of String), candidates As IEnumerable(Of SavedExampleQueryCandidate)) SearchSavedExampleTableUsageCandidates(targets, candidates),
            .SearchCandidates = Function(searchText As String, candidates As IEnumerable(Of SavedExampleQueryCandidate)) SearchSavedExampleCandidates(searchText, candidates)
        })
    End Function

End Class
