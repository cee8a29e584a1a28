''' <summary>
''' Holds optional delegates for search-text normalization, phrase containment checks and extracting
''' reference numbers from a request context.
''' </summary>
Friend NotInheritable Class ReportBuilderSavedExampleReferenceCallbacks
    Public Property NormalizeSearchText As Func(Of String, String)
    Public Property ContainsNormalizedPhrase As Func(Of String, String, Boolean)
    Public Property ExtractReferenceNumbers As Func(Of ReportBuilderRequestContext, List(Of Integer))
End Class
