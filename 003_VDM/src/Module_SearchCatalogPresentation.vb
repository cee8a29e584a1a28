''' <summary>
''' Plain data holders for saved example queries and their presentation in search results. A
''' candidate carries one saved query's request text, SQL, result columns, referenced tables, report
''' and visualization payloads, parameters, filters and promotion state. A match pairs a candidate
''' with an integer score, and display facts, categories and a catalog presentation wrap candidates
''' with text for showing them. The types hold no logic and need no call order; other code fills and
''' reads them. String properties start as empty strings and list properties as empty lists, so
''' readers see no Nothing unless a caller assigns it.
''' </summary>
Friend NotInheritable Class SavedExampleQueryCandidate
    Public Property SourceKind As String = ""
    Public Property Id As String = ""
    Public Property Name As String = ""
    Public Property SourceViewName As String = ""
    Public Property SourceFilePath As String = ""
    Public Property Description As String = ""
    Public Property UserRequest As String = ""
    Public Property SearchPhrases As New List(Of String) From {}
    Public Property Sql As String = ""
    Public Property ResultColumns As New List(Of String) From {}
    Public Property OutputExpressions As New List(Of String) From {}
    Public Property ReferencedTables As New List(Of String) From {}
    ''' <summary>
    ''' Starts at zero, so a candidate with no recorded row count cannot be told apart from one that
    ''' returned no rows.
    ''' </summary>
    Public Property ResultRowCount As Integer
    ''' <summary>
    ''' A Double, unlike the integer Score on a search match, so the two scales are kept apart.
    ''' </summary>
    Public Property ConfidenceScore As Double
    Public Property FinishedReportDescription As String = ""
    Public Property FinishedReportXml As String = ""
    Public Property VisualizeDescription As String = ""
    Public Property VisualizeXml As String = ""
    Public Property EmbeddedExpressions As New List(Of KnowledgeEmbeddedExpression) From {}
    Public Property Parameters As New List(Of ViewParameter) From {}
    Public Property VariableFilters As New List(Of VDMVariableFilter) From {}
    Public Property IsPromotedToExampleReport As Boolean
    Public Property PromotedExampleReportId As String = ""
    Public Property PromotedExampleReportName As String = ""
End Class

Friend NotInheritable Class SavedExampleSearchMatch
    ''' <summary>
    ''' Has no initializer and stays Nothing until assigned.
    ''' </summary>
    Public Property Candidate As SavedExampleQueryCandidate
    Public Property Score As Integer
End Class

Friend NotInheritable Class SavedExampleDisplayFacts
    ''' <summary>
    ''' Also starts as Nothing, unlike the string and list properties here.
    ''' </summary>
    Public Property Candidate As SavedExampleQueryCandidate
    Public Property Title As String = ""
    Public Property Summary As String = ""
    Public Property MatchReason As String = ""
    Public Property FilterSummary As String = ""
    Public Property HasMatchingFilter As Boolean
    Public Property HasAnyFilter As Boolean
    Public Property MatchingPredicates As New List(Of String) From {}
End Class

Friend NotInheritable Class SavedExampleCatalogCategory
    Public Property Label As String = ""
    Public Property Summary As String = ""
    Public Property Candidates As New List(Of SavedExampleQueryCandidate) From {}
End Class

Friend NotInheritable Class SavedExampleCatalogPresentation
    Public Property PresentationMode As String = ""
    Public Property SelectionReason As String = ""
    Public Property ClarifyingQuestion As String = ""
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Public Property IsSuperseded As Boolean
    Public Property Categories As New List(Of SavedExampleCatalogCategory) From {}
    Public Property SelectedExamples As New List(Of SavedExampleQueryCandidate) From {}
End Class

Friend NotInheritable Class SavedExampleTableUsageResolution
    Public Property IsTableUsageSearch As Boolean
    Public Property RequiresClarification As Boolean
    Public Property DisplaySearchText As String = ""
    Public Property TargetSource As String = ""
    ''' <summary>
    ''' Uses ordinal case-insensitive comparison, so "Orders" and "ORDERS" are stored once and
    ''' lookups ignore case.
    ''' </summary>
    Public Property Targets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' A plain list, so unlike Targets it keeps duplicates and case differences.
    ''' </summary>
    Public Property CandidateTables As New List(Of String) From {}
End Class
