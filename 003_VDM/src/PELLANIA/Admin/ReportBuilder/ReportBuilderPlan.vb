' The outcome of a planning run: Action starts as Answer, and the text fields and both lists start
' empty rather than Nothing.
Namespace PELLANIA.Admin.ReportBuilder

Public NotInheritable Class ReportBuilderPlan
    Public Property Action As ReportBuilderQueryAction = ReportBuilderQueryAction.Answer
    ''' <summary>Nothing when the turn left no trace.</summary>
    Public Property Decision As ReportBuilderPlanDecision
    Public Property ChatText As String = ""
    Public Property ClarificationQuestion As String = ""
    Public Property TraceReasonCodes As New List(Of String)
    Public Property Actions As New List(Of String)
End Class

End Namespace
