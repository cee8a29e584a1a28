' Groups delegate-typed properties into one object, so saved-example response logic can receive
' its helper operations as a single value instead of dozens of separate parameters. The class
' stores only these references and runs no code of its own; every behavior comes from the
' functions a caller assigns. Most delegates take a ReportBuilderRequestContext or sequences of
' SavedExampleQueryCandidate and return text, a ChatResponse or a flag, and the asynchronous ones
' also take a CancellationToken. Nothing checks that a property was assigned, so invoking one left
' as Nothing throws NullReferenceException.
Imports VDM.Services
Imports VDM.Services.SemanticEngines.GlobalModels
Imports VDM.Services.SemanticEngines.VdmModels
Imports VDM.Services.SqlServer
Imports VDM.Services.XtraReportCreation
Imports VDM.Services.XtraReportCreation.Models
Imports Microsoft.Extensions.AI

''' <summary>
''' Friend limits use to this assembly, and NotInheritable blocks subclasses; all properties are
''' read-write, so an object initializer can fill them in one expression.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleResponseCallbacks

    ''' <summary>
    ''' Takes the request context and a string and returns a string, so it can be chained as a text
    ''' transform before the result is used further.
    ''' </summary>
    Public Property ApplySuppliedVdmParameterValues As Func(Of ReportBuilderRequestContext, String, String)
    Public Property BuildAmbiguousSavedExampleQueryAnswer As Func(Of IEnumerable(Of SavedExampleQueryCandidate), String)
    Public Property BuildAvailableSavedExampleCandidateNames As Func(Of IEnumerable(Of SavedExampleQueryCandidate), List(Of Object))
    ''' <summary>
    ''' Has exactly the same six-argument shape as the polishing-facts delegate below, so a caller
    ''' can pass one set of arguments to both.
    ''' </summary>
    Public Property BuildAvailableSavedExamplesAnswer As Func(Of IEnumerable(Of SavedExampleQueryCandidate), IEnumerable(Of SavedExampleQueryCandidate), String, Boolean, IEnumerable(Of SavedExampleCatalogCategory), String)
    Public Property BuildSavedExampleCatalogCategories As Func(Of IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleCatalogCategory))
    ''' <summary>
    ''' Asynchronous, returning a Task of SavedExampleCatalogPresentation; the token passed in
    ''' should be forwarded so callers can cancel the work.
    ''' </summary>
    Public Property ClassifySavedExampleCatalogAsync As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), IEnumerable(Of SavedExampleQueryCandidate), String, Threading.CancellationToken, Task(Of SavedExampleCatalogPresentation))
    Public Property ResolveVisibleSavedExampleSelectionAsync As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), Threading.CancellationToken, Task(Of SavedExampleCatalogPresentation))
    Public Property BuildContractResponse As Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, ChatResponse)
    Public Property BuildEffectiveTaskRequest As Func(Of ReportBuilderRequestContext, String)
    ''' <summary>
    ''' Takes the context, three strings and a cancellation token; the three strings share one type,
    ''' so the compiler cannot catch them being passed in the wrong order.
    ''' </summary>
    Public Property BuildSafeQueryResponseAsync As Func(Of ReportBuilderRequestContext, String, String, String, Threading.CancellationToken, Task(Of ChatResponse))
    Public Property BuildSavedExampleCandidateSourceLabel As Func(Of SavedExampleQueryCandidate, String)
    Public Property BuildSavedExampleFilterInspectionAnswer As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), String)
    Public Property BuildSavedExampleFilterTargetDisplayText As Func(Of ReportBuilderRequestContext, String)
    Public Property BuildSavedExampleQueryNotFoundAnswer As Func(Of IEnumerable(Of SavedExampleQueryCandidate), String)
    Public Property BuildSavedExampleQueryReviewExplanation As Func(Of SavedExampleQueryCandidate, String)
    Public Property BuildSavedExamplesCatalogFactsForPolishing As Func(Of IEnumerable(Of SavedExampleQueryCandidate), IEnumerable(Of SavedExampleQueryCandidate), String, Boolean, IEnumerable(Of SavedExampleCatalogCategory), String)
    Public Property BuildSavedExamplesFactsForPolishing As Func(Of IEnumerable(Of SavedExampleQueryCandidate), String, String)
    Public Property BuildSavedExampleTableUsageClarificationAnswer As Func(Of IEnumerable(Of String), String)
    Public Property BuildVdmParameterValueRequest As Func(Of IReadOnlyList(Of String), String, String)
    Public Property ExtractVdmParameterPlaceholders As Func(Of String, List(Of String))
    Public Property IsParameterizedExampleReportCandidate As Func(Of SavedExampleQueryCandidate, Boolean)
    Public Property IsSavedExampleFilterInspectionRequest As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property LoadProfile As Func(Of String, ConnectionKnowledgeProfile)
    Public Property NormalizeRetrievedSavedExampleSqlForReview As Func(Of String, String)
    ''' <summary>
    ''' Returns a Boolean built from the context, one candidate and a read-only list of strings; the
    ''' list cannot be changed through this signature.
    ''' </summary>
    Public Property ApplyStoredReportParameters As Func(Of ReportBuilderRequestContext, SavedExampleQueryCandidate, IReadOnlyList(Of String), Boolean)
    ''' <summary>
    ''' Returns nothing, so its only effect is through side effects such as changes to the context
    ''' it receives.
    ''' </summary>
    Public Property MarkRetrievedSavedExampleRunParameterPrompt As Action(Of ReportBuilderRequestContext)
    Public Property QueueOpenedReportRun As Func(Of String, String, Boolean)
    Public Property ResolveReview As Func(Of ReportBuilderRequestContext, ConnectionKnowledgeProfile, SavedExampleReviewResolution)
    ''' <summary>
    ''' This and the next three Actions return nothing and can only act through side effects on
    ''' their arguments or shared state.
    ''' </summary>
    Public Property SaveLastSavedExampleCategoryReferences As Action(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleCatalogCategory))
    Public Property SaveLastSavedExampleReferences As Action(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate))
    Public Property SaveRetrievedSavedExampleRunContext As Action(Of ReportBuilderRequestContext, SavedExampleQueryCandidate, String)
    Public Property SeedRetrievedSavedExampleForAdaptation As Action(Of ReportBuilderRequestContext, SavedExampleQueryCandidate, String)
    Public Property ShouldAdaptRetrievedSavedExampleQuery As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property ShouldApplyRetrievedSavedExampleSql As Func(Of ReportBuilderRequestContext, Boolean)
    ''' <summary>
    ''' Receives its string keys as a HashSet, so membership checks against each candidate take
    ''' constant time on average.
    ''' </summary>
    Public Property SearchTableUsageCandidates As Func(Of HashSet(Of String), IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    ''' <summary>
    ''' Asynchronous, yielding a Task of String built from the context, three strings and a
    ''' cancellation token.
    ''' </summary>
    Public Property TryPolishSavedExamplesAnswerAsync As Func(Of ReportBuilderRequestContext, String, String, String, Threading.CancellationToken, Task(Of String))

End Class
