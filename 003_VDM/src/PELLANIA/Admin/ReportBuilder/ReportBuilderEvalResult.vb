' Holds one eval case's outcome: its name, pass flag, failure messages and observed values.
Namespace PELLANIA.Admin.ReportBuilder

Public NotInheritable Class ReportBuilderEvalResult
    Public Property CaseName As String = ""
    Public Property Passed As Boolean
    Public Property Failures As New List(Of String)
    Public Property Observed As ReportBuilderEvalObserved
End Class

End Namespace
