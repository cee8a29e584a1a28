''' <summary>
''' Holds the SQL safety verdict for a report-builder turn and a trace of its final disposition,
''' both as plain property bags with no logic. String properties start empty rather than Nothing,
''' and SemanticWarnings starts as an empty list.
''' </summary>
Friend NotInheritable Class ReportBuilderSqlSafetyDecision
    ''' <summary>
    ''' Defaults to LocalAdvisory until code assigns another provenance.
    ''' </summary>
    Public Property Provenance As ReportBuilderValidationProvenance = ReportBuilderValidationProvenance.LocalAdvisory
    Public Property Outcome As ReportBuilderSqlSafetyOutcome
    Public Property Sql As String = ""
    Public Property Answer As String = ""
    Public Property Explanation As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property SemanticWarnings As List(Of String) = New List(Of String)()
    Public Property Validation As ReportBuilderTypeValidationResult
End Class

''' <summary>
''' HasSql and HasAnswer record only whether SQL or an answer was present, not the text itself.
''' </summary>
Public NotInheritable Class ReportBuilderFinalDispositionTrace
    Public Property Intent As String = ""
    Public Property QueryAction As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property HasSql As Boolean
    Public Property HasAnswer As Boolean
    Public Property ClarificationQuestion As String = ""
End Class
