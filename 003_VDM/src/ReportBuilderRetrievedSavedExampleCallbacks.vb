''' <summary>
''' Holds optional delegates that normalize search text and extract reference numbers from a request
''' context.
''' </summary>
Friend NotInheritable Class ReportBuilderRetrievedSavedExampleCallbacks
    Public Property NormalizeSearchText As Func(Of String, String)
    Public Property ExtractReferenceNumbers As Func(Of ReportBuilderRequestContext, List(Of Integer))
End Class
