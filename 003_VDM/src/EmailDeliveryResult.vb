' Holds the transport, optional HTTP status and request id of one email delivery, and renders them
' as a semicolon-separated key=value string for logs.
Imports System.Net

Public NotInheritable Class EmailDeliveryResult

    Public Sub New(transport As EmailTransport, statusCode As HttpStatusCode?, requestId As String)
        Me.Transport = transport
        Me.StatusCode = statusCode
        Me.RequestId = If(requestId, String.Empty)
    End Sub

    Public ReadOnly Property Transport As EmailTransport

    Public ReadOnly Property StatusCode As HttpStatusCode?

    Public ReadOnly Property RequestId As String

    Public Function ToLogContext() As String
        Dim context = "transport=" & Me.Transport.ToString()

        If Me.StatusCode.HasValue Then
            ' Writes the numeric code rather than the enum name, so HttpStatusCode.Accepted
            ' appears as http_status=202.
            context &= "; http_status=" & CStr(CInt(Me.StatusCode.Value))
        End If

        If Not String.IsNullOrWhiteSpace(Me.RequestId) Then
            context &= "; graph_request_id=" & Me.RequestId
        End If

        Return context
    End Function

End Class
