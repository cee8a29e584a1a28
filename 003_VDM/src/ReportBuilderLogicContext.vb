''' <summary>
''' One logic eval's named candidates and the reference service that resolves selections against
''' them, handed to the review service as its callbacks.
''' </summary>
Friend NotInheritable Class ReportBuilderLogicContext
    Public Property NamedCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property ReferenceService As ReportBuilderSavedExampleReferenceService

    ''' <summary>A fresh copy each call, so the review cannot change the eval's own list.</summary>
    Public Function BuildSavedExampleCandidateSnapshots(profile As ConnectionKnowledgeProfile) As List(Of SavedExampleQueryCandidate)
        Return NamedCandidates.ToList()
    End Function

    Public Function ResolveActiveSavedExampleSelectionCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return ReferenceService.ResolveActiveSelectionCandidates(context, candidates)
    End Function

    Public Function ResolveCollectiveSavedExampleCandidates(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return ReferenceService.ResolveCollectiveCandidates(context, candidates)
    End Function

    Public Function ResolveImplicitSingleSavedExampleCandidate(context As ReportBuilderRequestContext, candidates As IEnumerable(Of SavedExampleQueryCandidate)) As List(Of SavedExampleQueryCandidate)
        Return ReferenceService.ResolveImplicitSingleCandidates(context, candidates)
    End Function
End Class
