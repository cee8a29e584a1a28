' Adapts a remote report service to the ADO.NET DbConnection model so callers can run SQL text
' through a standard command and reader. Derived classes supply the service call in
' ReadReportAsync. This base class owns the HTTP transport, an in-memory open flag, and a private
' command type that checks state, applies the timeout and cancellation, and hands the text to
' ReadReportAsync. Open must be called before a command executes, although Open and Close do no
' network work. Transactions, parameters, database switching and connection strings are rejected
' with NotSupportedException.
Option Compare Text

Imports System.Data.Common
Imports System.Net.Http
Imports System.Threading

Friend MustInherit Class VdmMcpReportServiceConnection
    Inherits DbConnection

    ''' <summary>
    ''' Response size caps exposed to derived readers; this class does not read them. 16777216 bytes
    ''' is 16 MiB.
    ''' </summary>
    Protected Const MaxResponseBytes As Integer = 16777216
    Protected Const MaxResponseColumns As Integer = 512
    Protected Const MaxResponseCells As Integer = 2000000

    ''' <summary>
    ''' Shared by every instance built without its own transport. Redirects and cookies are off, and
    ''' pooled sockets are recycled after five minutes. The client timeout is infinite because each
    ''' command enforces its own limit through a cancellation token.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient(New SocketsHttpHandler With {
        .AllowAutoRedirect = False,
        .UseCookies = False,
        .PooledConnectionLifetime = TimeSpan.FromMinutes(5)
    }) With {.Timeout = Timeout.InfiniteTimeSpan}

    Private ReadOnly serviceName As String
    Private opened As Boolean

    Friend MustOverride ReadOnly Property TargetFingerprint As String

    Protected MustOverride Function ReadReportAsync(sql As String, token As CancellationToken) As Task(Of DbDataReader)

    Protected Sub New(serviceName As String, transport As HttpClient)
        Me.serviceName = serviceName
        ' A Nothing transport falls back to the shared client.
        _Transport = If(transport, client)
    End Sub

    Protected ReadOnly Property Transport As HttpClient

    ''' <summary>
    ''' True only for an absolute https URI with no user info, query or fragment. endpoint can still
    ''' be set when the result is False, for example for an http address that parses, so callers
    ''' must test the return value.
    ''' </summary>
    Protected Shared Function TryGetHttpsEndpoint(server As String, ByRef endpoint As Uri) As Boolean
        Return Uri.TryCreate(server, UriKind.Absolute, endpoint) AndAlso
            endpoint.Scheme = Uri.UriSchemeHttps AndAlso
            endpoint.UserInfo.Length = 0 AndAlso
            endpoint.Query.Length = 0 AndAlso
            endpoint.Fragment.Length = 0
    End Function

    Public Overrides Property ConnectionString As String
        Get
            Return ""
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return serviceName
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return serviceName
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String = ""

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            ' State reflects only the local flag; no check against the service is made.
            If Not opened Then
                Return ConnectionState.Closed
            End If
            Return ConnectionState.Open
        End Get
    End Property

    ''' <summary>
    ''' Open and Close only toggle the flag that ExecuteDbDataReaderAsync requires to be set.
    ''' </summary>
    Public Overrides Sub Open()
        opened = True
    End Sub

    Public Overrides Sub Close()
        opened = False
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Throw New NotSupportedException()
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New ReportCommand With {.Connection = Me}
    End Function

    Private NotInheritable Class ReportCommand
        Inherits DbCommand

        ''' <summary>
        ''' Cancel signals this source, and each execution links it in. Once cancelled it stays
        ''' cancelled, so later executions of the same command start already cancelled.
        ''' </summary>
        Private ReadOnly cancelled As New CancellationTokenSource()

        Public Sub New()
            CommandTimeout = 60
            CommandType = CommandType.Text
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Sub Cancel()
            cancelled.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Throw New NotSupportedException()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            ' Blocks the calling thread on the async path with no caller token; only the timeout
            ' and Cancel can stop it.
            Return ExecuteDbDataReaderAsync(behavior, CancellationToken.None).GetAwaiter().GetResult()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                cancelled.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Async Function ExecuteDbDataReaderAsync(behavior As CommandBehavior, token As CancellationToken) As Task(Of DbDataReader)
            If CommandType <> CommandType.Text OrElse DbTransaction IsNot Nothing Then
                Throw New NotSupportedException()
            End If
            Dim owner = CType(DbConnection, VdmMcpReportServiceConnection)
            If owner.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The report service connection is closed.")
            End If
            ' The limit is CommandTimeout seconds, 60 by default, combined with the caller's token
            ' and Cancel. The Using block ends once ReadReportAsync returns its reader, so the
            ' limit covers producing the reader, not later reads from it.
            Using linked = CancellationTokenSource.CreateLinkedTokenSource(token, cancelled.Token)
                linked.CancelAfter(TimeSpan.FromSeconds(CommandTimeout))
                Return Await owner.ReadReportAsync(CommandText, linked.Token).ConfigureAwait(False)
            End Using
        End Function
    End Class
End Class
