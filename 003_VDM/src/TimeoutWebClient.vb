''' <summary>
''' WebClient whose requests carry a Timeout (milliseconds; the framework's 100 s unless set), used
''' for the DeepSee and ACE web connections.
''' </summary>
Public Class TimeoutWebClient
    Inherits System.Net.WebClient

    Public Property Timeout As Integer = 100000

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        Dim Request = MyBase.GetWebRequest(address)
        If Request IsNot Nothing Then Request.Timeout = Timeout
        Return Request
    End Function
End Class
