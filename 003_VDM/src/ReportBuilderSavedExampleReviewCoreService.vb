''' <summary>
''' Bundles, as delegate properties, the steps of a saved-example review: building candidates from a
''' connection knowledge profile, normalizing mode and search text, deciding whether a request is a
''' list or search request, and narrowing candidates by model choice, visible selection, numbering,
''' active selection, collective or implicit-single reference, catalog category, table usage or free
''' text. Each property starts as Nothing, so a delegate must be assigned before it is invoked. A
''' second class holds the outcome of such a review, with every member given a default value.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleReviewCallbacks
    Public Property BuildCandidates As Func(Of ConnectionKnowledgeProfile, List(Of SavedExampleQueryCandidate))
    Public Property NormalizeMode As Func(Of String, String)
    Public Property ResolveModelSelectedCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    Public Property ResolveVisibleSelection As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), SavedExampleVisibleSelectionResolution)
    Public Property ResolveNumberedCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    Public Property ResolveActiveSelectionCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    Public Property ResolveCollectiveCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    Public Property ResolveImplicitSingleCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    ''' <summary>
    ''' Unlike the other resolvers, this one takes a third String argument besides the request and
    ''' the candidates.
    ''' </summary>
    Public Property ResolveCatalogCategoryCandidates As Func(Of ReportBuilderRequestContext, IEnumerable(Of SavedExampleQueryCandidate), String, List(Of SavedExampleQueryCandidate))
    Public Property HasLastCategoryReferences As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property HasVisibleExampleList As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property BuildSearchText As Func(Of ReportBuilderRequestContext, String)
    Public Property NormalizeSearchCriterion As Func(Of String, String)
    Public Property IsListRequest As Func(Of ReportBuilderRequestContext, Boolean)
    Public Property IsSearchRequest As Func(Of ReportBuilderRequestContext, String, Boolean)
    ''' <summary>
    ''' Table usage is handled by two delegates: this one turns the request and a string into a
    ''' resolution object, while SearchTableUsageCandidates filters candidates by a HashSet of
    ''' strings.
    ''' </summary>
    Public Property ResolveTableUsageSearch As Func(Of ReportBuilderRequestContext, String, SavedExampleTableUsageResolution)
    Public Property SearchTableUsageCandidates As Func(Of HashSet(Of String), IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
    Public Property SearchCandidates As Func(Of String, IEnumerable(Of SavedExampleQueryCandidate), List(Of SavedExampleQueryCandidate))
End Class

''' <summary>
''' Each list and nested resolution object is created with the instance, so it can be enumerated or
''' read without a null check unless a caller assigns Nothing; the Boolean flags start as False.
''' </summary>
Friend NotInheritable Class SavedExampleReviewResolution
    Public Property AllCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property Candidates As New List(Of SavedExampleQueryCandidate)
    ''' <summary>
    ''' The source kind starts as "all" and the mode as "none" until a review assigns them.
    ''' </summary>
    Public Property CandidateSourceKind As String = "all"
    Public Property SavedExampleMode As String = "none"
    Public Property IsListMode As Boolean
    Public Property IsSearchMode As Boolean
    Public Property IsRetrieveMode As Boolean
    ''' <summary>
    ''' SearchText and DisplaySearchText both start as an empty string rather than Nothing, so
    ''' string operations on them work before any search text has been set.
    ''' </summary>
    Public Property SearchText As String = ""
    Public Property ModelSelectionRequired As Boolean
    Public Property ModelSelectionDeclared As Boolean
    Public Property ModelSelectedMatches As New List(Of SavedExampleQueryCandidate)
    Public Property VisibleSelection As New SavedExampleVisibleSelectionResolution
    Public Property ShouldListOrSearch As Boolean
    Public Property TableUsageResolution As New SavedExampleTableUsageResolution
    Public Property DisplaySearchText As String = ""
    Public Property CatalogCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property AdvisoryCatalogCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property ListedCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property NumberedMatches As New List(Of SavedExampleQueryCandidate)
    Public Property ActiveSelectionMatches As New List(Of SavedExampleQueryCandidate)
    Public Property CollectiveMatches As New List(Of SavedExampleQueryCandidate)
    Public Property ImplicitSingleMatches As New List(Of SavedExampleQueryCandidate)
    Public Property CategorySelectionMatches As New List(Of SavedExampleQueryCandidate)
    Public Property IsCategoryDrilldown As Boolean
    Public Property MatchedCandidates As New List(Of SavedExampleQueryCandidate)
    Public Property CandidatesWithSql As New List(Of SavedExampleQueryCandidate)
End Class
