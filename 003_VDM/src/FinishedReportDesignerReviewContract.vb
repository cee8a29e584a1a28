''' <summary>
''' Holds a review verdict: an approval flag plus issue and missing-evidence lists, which start
''' empty rather than Nothing.
''' </summary>
Public Class FinishedReportDesignerReviewContract
    Public Property approved As Boolean
    Public Property issues As List(Of String) = New List(Of String)
    Public Property observations As String = ""
    Public Property missingEvidence As List(Of String) = New List(Of String)
End Class
