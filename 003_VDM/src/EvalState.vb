''' <summary>
''' One saved-example eval's fixed candidate list and the services built for it; the review
''' callbacks hand the fixed list out and let the reference service resolve selections against it.
''' </summary>
Friend NotInheritable Class EvalState
    ''' <summary>
    ''' The fixed list every review callback works from. It starts empty, so
    ''' BuildSavedExampleCandidates gives an empty list until the list is filled.
    ''' </summary>
    Public Property LastSavedExampleCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property SavedExampleFollowupRoutingService As ReportBuilderSavedExampleFollowupRoutingService
    Public Property SavedExampleReferenceService As ReportBuilderSavedExampleReferenceService

    ''' <summary>
    ''' SavedExampleFollowupRoutingService has no default, so it must be set before this is called,
    ''' or the call fails with a NullReferenceException.
    ''' </summary>
    Public Function ExtractSavedExampleReferenceNumbers(context As ReportBuilderRequestContext) As List(Of Integer)
        Return SavedExampleFollowupRoutingService.ExtractReferenceNumbers(context)
    End Function

    ''' <summary>
    ''' The profile is ignored. ToList returns a new list each time, so callers can add to or remove
    ''' from the result without changing LastSavedExampleCandidates.
    ''' </summary>
    Public Function BuildSavedExampleCandidates(profile As ConnectionKnowledgeProfile) As List(Of SavedExampleQueryCandidate)
        Return LastSavedExampleCandidates.ToList()
    End Function

    ''' <summary>
    ''' This resolver and the ones below pass the caller's candidates straight to
    ''' SavedExampleReferenceService, which must be set first. None of them reads
    ''' LastSavedExampleCandidates itself.
    ''' </summary>
    Public Function ResolveNumberedSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleReferenceService.ResolveNumberedCandidates(context, candidates)
    End Function

    Public Function ResolveActiveSavedExampleSelectionCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleReferenceService.ResolveActiveSelectionCandidates(context, candidates)
    End Function

    Public Function ResolveCollectiveSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleReferenceService.ResolveCollectiveCandidates(context, candidates)
    End Function

    Public Function ResolveImplicitSingleSavedExampleCandidate(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleReferenceService.ResolveImplicitSingleCandidates(context, candidates)
    End Function

    Public Function ResolveSavedExampleCatalogCategoryCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate), searchText As String) As List(Of SavedExampleQueryCandidate)
        Return SavedExampleReferenceService.ResolveCategoryCandidates(context, candidates, searchText)
    End Function

    ''' <summary>
    ''' The reference service answers this and HasVisibleExampleList from the request context, not
    ''' from the stored candidate list.
    ''' </summary>
    Public Function HasLastSavedExampleCategoryReferences(context As ReportBuilderRequestContext) As Boolean
        Return SavedExampleReferenceService.HasLastCategoryReferences(context)
    End Function

    Public Function HasVisibleExampleList(context As ReportBuilderRequestContext) As Boolean
        Return SavedExampleReferenceService.HasVisibleExampleList(context)
    End Function
End Class
