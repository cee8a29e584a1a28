''' <summary>
''' One validator verdict on a saved query's SQL. A result nobody judged stays Unchanged, so
''' existing evidence is not overwritten.
''' </summary>
Public Class KnowledgeCompatibilityValidationResult
    Public Property Outcome As KnowledgeCompatibilityValidationOutcome = KnowledgeCompatibilityValidationOutcome.Unchanged
    Public Property ProviderKind As String = ""
    ''' <summary>"full_result_shape" when the whole result shape was checked.</summary>
    Public Property ValidationScope As String = ""
    Public Property Summary As String = ""
End Class
