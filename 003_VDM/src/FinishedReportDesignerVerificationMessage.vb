''' <summary>The outcome of one verification on a checkpoint: which request, whether it passed, and whether the turn has dealt with it.</summary>
Public Class FinishedReportDesignerVerificationMessage
    Public Property requestId As String = ""
    Public Property passed As Boolean
    Public Property processed As Boolean
    Public Property message As String = ""
End Class
