' Stands in for ASP.NET Core's Microsoft.AspNetCore.Http request model, over an HttpListenerContext.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Microsoft.Extensions.Primitives

Namespace Microsoft.AspNetCore.Http

    Public Delegate Function RequestDelegate(context As HttpContext) As Task

    Public NotInheritable Class StatusCodes
        Public Const Status202Accepted As Integer = 202
        Public Const Status400BadRequest As Integer = 400
        Public Const Status401Unauthorized As Integer = 401
        Public Const Status403Forbidden As Integer = 403
        Public Const Status404NotFound As Integer = 404
        Public Const Status405MethodNotAllowed As Integer = 405
        Public Const Status413PayloadTooLarge As Integer = 413
        Public Const Status500InternalServerError As Integer = 500
        Public Const Status503ServiceUnavailable As Integer = 503
    End Class

    Public NotInheritable Class HttpContext
        Friend Sub New(listenerContext As HttpListenerContext, aborted As CancellationToken)
            Request = New HttpRequest(listenerContext.Request)
            Response = New HttpResponse(listenerContext.Response)
            Connection = New ConnectionInfo() With {.RemoteIpAddress = listenerContext.Request.RemoteEndPoint?.Address}
            ' RequestAborted is the server's stopping token, so it fires on StopAsync or
            ' DisposeAsync, not on client disconnect as in ASP.NET Core.
            RequestAborted = aborted
        End Sub
        Public ReadOnly Property Request As HttpRequest
        Public ReadOnly Property Response As HttpResponse
        Public ReadOnly Property Connection As ConnectionInfo
        Public ReadOnly Property RequestAborted As CancellationToken
    End Class

    Public NotInheritable Class ConnectionInfo
        Public Property RemoteIpAddress As IPAddress
    End Class

    Public Structure HostString
        Public Sub New(value As String)
            Dim colon = If(value, "").LastIndexOf(":"c)
            Dim portNumber As Integer
            If colon > 0 AndAlso value.IndexOf("]"c, colon) < 0 AndAlso Integer.TryParse(value.Substring(colon + 1), portNumber) Then
                Host = value.Substring(0, colon)
                Port = portNumber
            Else
                Host = If(value, "")
            End If
        End Sub
        Public ReadOnly Property Host As String
        Public ReadOnly Property Port As Integer?
    End Structure

    Public NotInheritable Class HttpRequest
        Private ReadOnly request As HttpListenerRequest
        Friend Sub New(request As HttpListenerRequest)
            Me.request = request
            Headers = New HeaderDictionary(request.Headers)
            Host = New HostString(request.Headers("Host"))
        End Sub
        Public ReadOnly Property Host As HostString
        Public ReadOnly Property Headers As HeaderDictionary
        Public ReadOnly Property Method As String
            Get
                Return request.HttpMethod
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                ' Uri.AbsolutePath is still percent-escaped, whereas ASP.NET Core's Request.Path
                ' is unescaped.
                Return request.Url.AbsolutePath
            End Get
        End Property
        Public ReadOnly Property Body As Stream
            Get
                Return request.InputStream
            End Get
        End Property
    End Class

    Public NotInheritable Class HttpResponse
        Private ReadOnly response As HttpListenerResponse
        Friend Sub New(response As HttpListenerResponse)
            Me.response = response
            Headers = New HeaderDictionary(response.Headers)
        End Sub
        Public ReadOnly Property Headers As HeaderDictionary
        Public Property StatusCode As Integer
            Get
                Return response.StatusCode
            End Get
            Set(value As Integer)
                response.StatusCode = value
            End Set
        End Property
        Public Property ContentType As String
            Get
                Return response.ContentType
            End Get
            Set(value As String)
                response.ContentType = value
                ' Setting ContentType here also switches the response to chunked transfer, which
                ' ASP.NET Core does not tie to the content type.
                response.SendChunked = True
            End Set
        End Property
        Public ReadOnly Property Body As Stream
            Get
                Return response.OutputStream
            End Get
        End Property
    End Class

    ''' <summary>Headers by name; a name sent more than once gives a StringValues of each value.</summary>
    Public NotInheritable Class HeaderDictionary
        Private ReadOnly values As NameValueCollection
        Friend Sub New(values As NameValueCollection)
            Me.values = values
        End Sub
        Default Public Property Item(name As String) As StringValues
            Get
                Return New StringValues(values.GetValues(name))
            End Get
            Set(value As StringValues)
                values.Set(name, value.ToString())
            End Set
        End Property
        Public ReadOnly Property Origin As StringValues
            Get
                Return Item("Origin")
            End Get
        End Property
        Public ReadOnly Property Authorization As StringValues
            Get
                Return Item("Authorization")
            End Get
        End Property
        Public Property WWWAuthenticate As StringValues
            Get
                Return Item("WWW-Authenticate")
            End Get
            Set(value As StringValues)
                Item("WWW-Authenticate") = value
            End Set
        End Property
    End Class
End Namespace
