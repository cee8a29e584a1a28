''' <summary>
''' Holds one validation pass's outcome text, provider and schema context, type issues (starting as
''' an empty list) and summary.
''' </summary>
Friend NotInheritable Class ReportBuilderValidationResult
    Public Property Outcome As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property Issues As New List(Of ReportBuilderTypeValidationIssue)
    Public Property Summary As String = ""
End Class
