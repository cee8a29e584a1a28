''' <summary>
''' Invalid-operation error that carries a reason code and an optional response id beside the
''' message and inner cause; both fields are read-only and set once by the constructor.
''' </summary>
Friend Class FinishedReportDocumentationException
    Inherits InvalidOperationException

    Friend Sub New(reason As String, message As String,
                         Optional responseId As String = "",
                         Optional cause As Exception = Nothing)
        MyBase.New(message, cause)
        Me.ReasonCode = reason
        Me.ResponseId = responseId
    End Sub

    Friend ReadOnly ReasonCode As String
    Friend ReadOnly ResponseId As String
End Class
