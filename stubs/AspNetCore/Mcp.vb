' Stands in for ModelContextProtocol.AspNetCore: WithHttpTransport and MapMcp hand each request on to the ModelContextProtocol package's own server over its StreamableHttpServerTransport.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Options
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server

Namespace ModelContextProtocol.AspNetCore

    Public Enum HttpServerSessionMode
        ''' <summary>Every request gets a server and session of its own, kept for that request only.</summary>
        AlwaysNew = 2
    End Enum

    Public NotInheritable Class HttpServerTransportOptions
        Public Property SessionMode As HttpServerSessionMode = HttpServerSessionMode.AlwaysNew
        Public Property MaxIdleSessionCount As Integer
        Public Property IdleTimeout As TimeSpan
    End Class

    Public Module McpHttpExtensions

        <Extension>
        Public Function WithHttpTransport(builder As IMcpServerBuilder, configure As Action(Of HttpServerTransportOptions)) As IMcpServerBuilder
            builder.Services.Configure(configure)
            Return builder
        End Function

        ''' <summary>Answers POSTs to pattern with the MCP server; GET and DELETE have no session to serve in AlwaysNew mode.</summary>
        <Extension>
        Public Function MapMcp(application As WebApplication, pattern As String) As WebApplication
            Dim services = application.Services
            Dim serverOptions = services.GetRequiredService(Of IOptions(Of McpServerOptions))().Value
            Dim loggers = services.GetService(Of ILoggerFactory)()
            application.Map(pattern,
                Async Function(context As HttpContext) As Task
                    If context.Request.Method <> "POST" Then
                        context.Response.StatusCode = StatusCodes.Status405MethodNotAllowed
                        Return
                    End If
                    Dim message As JsonRpcMessage
                    Try
                        message = Await JsonSerializer.DeserializeAsync(Of JsonRpcMessage)(context.Request.Body, McpJsonUtilities.DefaultOptions, context.RequestAborted)
                    Catch invalid As JsonException
                        message = Nothing
                    End Try
                    If message Is Nothing Then
                        context.Response.StatusCode = StatusCodes.Status400BadRequest
                        Return
                    End If

                    ' Every POST gets a new stateless transport and server here, whatever was set
                    ' through WithHttpTransport, so IdleTimeout and MaxIdleSessionCount have no
                    ' effect. The real MapMcp keeps sessions between requests unless Stateless is
                    ' set in its options.
                    Dim transport As New StreamableHttpServerTransport(loggers) With {.Stateless = True}
                    Dim server = McpServer.Create(transport, serverOptions, loggers, services)
                    Dim running = server.RunAsync(context.RequestAborted)
                    context.Response.Headers("Cache-Control") = "no-cache"
                    context.Response.ContentType = "text/event-stream"
                    Dim handled As Task(Of Boolean) = transport.HandlePostRequestAsync(message, context.Response.Body, context.RequestAborted)
                    Try
                        If Not Await handled Then context.Response.StatusCode = StatusCodes.Status202Accepted
                    Catch failure As Exception
                    End Try
                    Await server.DisposeAsync()
                    Await transport.DisposeAsync()
                    If handled.IsFaulted Then Await handled
                    Try
                        Await running
                    Catch stopped As OperationCanceledException
                    End Try
                End Function)
            Return application
        End Function
    End Module
End Namespace
