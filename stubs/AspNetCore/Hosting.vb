' Stands in for ASP.NET Core's WebApplication host and Kestrel: an HttpListener on the addresses given to Listen that runs the middleware and the mapped endpoints.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Server.Kestrel.Core
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging

Namespace Microsoft.AspNetCore.Builder

    Public NotInheritable Class WebApplicationOptions
        Public Property Args As String()
        Public Property ApplicationName As String
        Public Property ContentRootPath As String
    End Class

    Public NotInheritable Class WebApplicationBuilder
        Private ReadOnly logs As LoggingBuilder

        ''' <summary>
        ''' The options are ignored: Args, ApplicationName and ContentRootPath do not reach
        ''' configuration or the environment as they do in ASP.NET Core.
        ''' </summary>
        Friend Sub New(options As WebApplicationOptions)
            Services.AddLogging()
            logs = New LoggingBuilder(Services)
        End Sub

        Public ReadOnly Property Configuration As New ConfigurationManager()
        Public ReadOnly Property Services As IServiceCollection = New ServiceCollection()
        Public ReadOnly Property WebHost As New ConfigureWebHostBuilder()

        Public ReadOnly Property Logging As ILoggingBuilder
            Get
                Return logs
            End Get
        End Property

        Public Function Build() As WebApplication
            Return New WebApplication(Services.BuildServiceProvider(), WebHost.Kestrel)
        End Function

        Private NotInheritable Class LoggingBuilder
            Implements ILoggingBuilder
            Friend Sub New(services As IServiceCollection)
                Me.Services = services
            End Sub
            Public ReadOnly Property Services As IServiceCollection Implements ILoggingBuilder.Services
        End Class
    End Class

    Public NotInheritable Class WebApplication
        Private ReadOnly kestrel As KestrelServerOptions
        Private ReadOnly middleware As New List(Of Func(Of HttpContext, RequestDelegate, Task))
        Private ReadOnly endpoints As New Dictionary(Of String, RequestDelegate)(StringComparer.OrdinalIgnoreCase)
        Private listener As HttpListener
        Private stopping As CancellationTokenSource
        Private acceptLoop As Task
        Private activeRequests As Integer

        Friend Sub New(services As ServiceProvider, kestrel As KestrelServerOptions)
            Me.Services = services
            Me.kestrel = kestrel
        End Sub

        Public ReadOnly Property Services As IServiceProvider

        Public Shared Function CreateSlimBuilder(options As WebApplicationOptions) As WebApplicationBuilder
            Return New WebApplicationBuilder(options)
        End Function

        Public Function Use(handler As Func(Of HttpContext, RequestDelegate, Task)) As WebApplication
            middleware.Add(handler)
            Return Me
        End Function

        ''' <summary>
        ''' Patterns match as literal paths, ignoring case and outer slashes; route templates such
        ''' as {id} are not parsed as in ASP.NET Core routing.
        ''' </summary>
        Friend Sub Map(pattern As String, handler As RequestDelegate)
            endpoints("/" & pattern.Trim("/"c)) = handler
        End Sub

        Public Function StartAsync(Optional cancellationToken As CancellationToken = Nothing) As Task
            Dim started As New HttpListener()
            For Each endpoint In kestrel.Endpoints
                started.Prefixes.Add($"http://{endpoint.Address}:{endpoint.Port}/")
            Next
            Try
                started.Start()
            Catch failure As Exception When TypeOf failure Is HttpListenerException OrElse TypeOf failure Is SocketException
                Throw New Connections.AddressInUseException(failure.Message, failure)
            End Try
            listener = started
            stopping = New CancellationTokenSource()
            acceptLoop = Task.Run(AddressOf AcceptAsync)
            Return Task.CompletedTask
        End Function

        Private Async Function AcceptAsync() As Task
            Do While Not stopping.IsCancellationRequested
                Dim request As HttpListenerContext
                Try
                    request = Await listener.GetContextAsync().ConfigureAwait(False)
                Catch When stopping.IsCancellationRequested
                    Exit Do
                End Try
                Dim ignored = Task.Run(Function() ServeAsync(request))
            Loop
        End Function

        Private Async Function ServeAsync(request As HttpListenerContext) As Task
            Dim response = request.Response
            Try
                ' This limit counts requests being served, not open connections as Kestrel does,
                ' and an excess request gets a 503 status.
                If Interlocked.Increment(activeRequests) > kestrel.Limits.MaxConcurrentConnections.GetValueOrDefault(Long.MaxValue) Then
                    response.StatusCode = StatusCodes.Status503ServiceUnavailable
                ElseIf request.Request.ContentLength64 > kestrel.Limits.MaxRequestBodySize.GetValueOrDefault(Long.MaxValue) Then
                    response.StatusCode = StatusCodes.Status413PayloadTooLarge
                Else
                    Dim context As New HttpContext(request, stopping.Token)
                    Await BuildPipeline(0)(context).ConfigureAwait(False)
                End If
            Catch failure As Exception
                Try
                    response.StatusCode = StatusCodes.Status500InternalServerError
                Catch
                End Try
            Finally
                Interlocked.Decrement(activeRequests)
                Try
                    response.Close()
                Catch
                End Try
            End Try
        End Function

        ''' <summary>The middleware from index on, ending in the endpoint mapped to the request path (404 when none is).</summary>
        Private Function BuildPipeline(index As Integer) As RequestDelegate
            If index = middleware.Count Then
                Return Function(context As HttpContext)
                           Dim endpoint As RequestDelegate = Nothing
                           If endpoints.TryGetValue("/" & context.Request.Path.Trim("/"c), endpoint) Then Return endpoint(context)
                           context.Response.StatusCode = StatusCodes.Status404NotFound
                           Return Task.CompletedTask
                       End Function
            End If
            Dim handler = middleware(index)
            Return Function(context As HttpContext) handler(context, BuildPipeline(index + 1))
        End Function

        Public Async Function StopAsync(Optional cancellationToken As CancellationToken = Nothing) As Task
            If listener Is Nothing Then Return
            stopping.Cancel()
            listener.Stop()
            Await acceptLoop.ConfigureAwait(False)
        End Function

        Public Function DisposeAsync() As ValueTask
            If listener IsNot Nothing Then
                stopping.Cancel()
                listener.Close()
                listener = Nothing
            End If
            DirectCast(Services, IDisposable).Dispose()
            Return New ValueTask()
        End Function
    End Class
End Namespace

Namespace Microsoft.AspNetCore.Hosting
    Public NotInheritable Class ConfigureWebHostBuilder
        Friend ReadOnly Kestrel As New KestrelServerOptions()

        Public Function ConfigureKestrel(configure As Action(Of KestrelServerOptions)) As ConfigureWebHostBuilder
            configure(Kestrel)
            Return Me
        End Function
    End Class
End Namespace

Namespace Microsoft.AspNetCore.Server.Kestrel.Core
    Public NotInheritable Class KestrelServerOptions
        Friend ReadOnly Endpoints As New List(Of IPEndPoint)
        ''' <summary>
        ''' AddServerHeader is stored but never read.
        ''' </summary>
        Public Property AddServerHeader As Boolean = True
        Public ReadOnly Property Limits As New KestrelServerLimits()

        Public Sub Listen(address As IPAddress, port As Integer)
            Endpoints.Add(New IPEndPoint(address, port))
        End Sub
    End Class

    Public NotInheritable Class KestrelServerLimits
        Public Property MaxRequestBodySize As Long? = 30000000
        Public Property MaxConcurrentConnections As Long?
    End Class
End Namespace

Namespace Microsoft.AspNetCore.Connections
    Public Class AddressInUseException
        Inherits InvalidOperationException
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
