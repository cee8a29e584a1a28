' Exception for a failed email delivery that carries the HTTP status and request id; the id is
' appended to the message only when it is not blank.
Imports System.Net

Public Class GraphEmailDeliveryException
    Inherits Exception

    Public Sub New(message As String, requestId As String, statusCode As HttpStatusCode)
        MyBase.New(If(String.IsNullOrWhiteSpace(requestId), message, message & " request_id=" & requestId))

        Me.RequestId = requestId
        Me.StatusCode = statusCode
    End Sub

    Public ReadOnly Property RequestId As String

    Public ReadOnly Property StatusCode As HttpStatusCode
End Class
