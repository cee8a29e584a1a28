' Aborts a running search by trying every available way to stop it and logging what worked.
' CancelActiveQuery drives the sequence: it asks SQL Server to KILL the sessions behind the active
' connections, then cancels the detail and summary commands and their adapters' select commands,
' and finally closes or aborts the connection unless ShouldCloseConnectionAfterAbortCancel says
' cancelling was enough. The command, adapter and connection slots are typed Object, so each
' helper tries the ADO.NET base types first and falls back to reflection for objects that expose
' Cancel, Connection, SelectCommand, Abort or Close by name. Helpers return a Boolean instead of
' throwing, so a failed step never stops the later steps.
Imports System.Data.Common
Imports System.Reflection
Imports Microsoft.Data.SqlClient

Partial Public Class ConnectionSchema

#Region "Private Members"

    Private m_SchemaTables As DataTable
    ''' <summary>
    ''' m_SchemaViews starts as an empty table while the other schema tables start as Nothing, so
    ''' SchemaViews returns a usable empty table before anything replaces it.
    ''' </summary>
    Private m_SchemaViews As New DataTable

    Private m_SchemaColumns As DataTable

    Private m_SchemaTablesFiltered As DataTable
    Private m_SchemaViewsFiltered As DataTable
    Private m_SchemaColumnsFiltered As DataTable

    ''' <summary>
    ''' The command and adapter slots are Object so any provider's object, or even a string, can be
    ''' stored; the cancel helpers treat Nothing or a String as nothing to cancel.
    ''' </summary>
    Private m_CmdFill As Object
    Private m_DAFill As Object
    ''' <summary>
    ''' Guard flag: CancelActiveQuery returns at once while this is False.
    ''' </summary>
    Private m_SearchQueryActive As Boolean

#End Region

    Public Sub CancelActiveQuery()

        If Not m_SearchQueryActive Then Exit Sub

        Dim CancelRequested As Boolean = False

        ' Each call sits on the left of OrElse so it always runs; with the operands swapped, the
        ' first success would short-circuit and skip the remaining cancel steps. CancelRequested
        ' ends True if any step reported success.
        CancelRequested = KillSqlServerSession() OrElse CancelRequested
        CancelRequested = CancelCommand(m_CmdFill, "detail command") OrElse CancelRequested
        CancelRequested = CancelDataAdapterCommand(m_DAFill, "detail adapter") OrElse CancelRequested
        CancelRequested = CancelCommand(m_CmdFillSummary, "summary command") OrElse CancelRequested
        CancelRequested = CancelDataAdapterCommand(m_DAFillSummary, "summary adapter") OrElse CancelRequested
        ' The close step is skipped only for the one connection type named in
        ' ShouldCloseConnectionAfterAbortCancel, and only after an earlier step succeeded; for
        ' every other type the connection is closed even after a successful kill or cancel.
        If ShouldCloseConnectionAfterAbortCancel(CancelRequested) Then
            CancelRequested = CloseActiveQueryConnection() OrElse CancelRequested
        End If

        ' Reached when every step returned False, e.g. no command objects were stored and the
        ' connection could not be closed or aborted.
        If Not CancelRequested Then
            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search requested, but no cancellable active query command was found.", False, "CancelActiveQuery", "Warning", 11591, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Returns False only when the connection type matches that name, ignoring case, and something
    ''' was already cancelled; that type with CancelRequested False still gets True, so its
    ''' connection is closed as a last resort.
    ''' </summary>
    Private Function ShouldCloseConnectionAfterAbortCancel(ByVal CancelRequested As Boolean) As Boolean

        If String.Equals(m_DConnection.Type, "Rocket U2", StringComparison.OrdinalIgnoreCase) AndAlso CancelRequested Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Prefers DbCommand.Cancel; otherwise it looks up a public parameterless Cancel by reflection,
    ''' so command objects outside ADO.NET's base classes can still be cancelled. True means Cancel
    ''' returned without throwing, not that the server confirmed the query stopped.
    ''' </summary>
    Private Function CancelCommand(ByVal Command As Object, ByVal CommandType As String) As Boolean

        ' A String means the slot holds text rather than a command object, so there is nothing to
        ' cancel.
        If Command Is Nothing OrElse TypeOf Command Is String Then Return False

        Try
            Dim DbCommand As DbCommand = TryCast(Command, DbCommand)

            If DbCommand IsNot Nothing Then

                DbCommand.Cancel()
                WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search requested for " & CommandType & " query using " & Command.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11589, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

            ' Type.EmptyTypes selects only a parameterless overload; a type whose Cancel methods
            ' all take arguments yields Nothing and the method returns False.
            Dim CancelMethod As MethodInfo = Command.GetType().GetMethod("Cancel", Type.EmptyTypes)

            If CancelMethod Is Nothing Then Return False

            CancelMethod.Invoke(Command, Nothing)
            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search requested for " & CommandType & " query using " & Command.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11589, AppConnections.ReturnConnection(m_ConnectionName), Nothing)

            Return True
        Catch ex As Exception
            Dim Msg As String = ex.Message
            ' Reflection wraps exceptions thrown inside the invoked Cancel in
            ' TargetInvocationException, so the inner message is logged because it carries the
            ' provider's real error.
            Dim TargetEx As TargetInvocationException = TryCast(ex, TargetInvocationException)
            If TargetEx IsNot Nothing AndAlso TargetEx.InnerException IsNot Nothing Then
                Msg = TargetEx.InnerException.Message
            End If
            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Error requesting Abort Search for " & CommandType & " query. " & Msg, False, "CancelActiveQuery", "Warning", 11590, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Only for the SQL Client connection type. Issues a KILL for each distinct SqlConnection
    ''' collected from the commands, adapters and main connection; every connection is attempted,
    ''' and the result is True if at least one KILL ran.
    ''' </summary>
    Private Function KillSqlServerSession() As Boolean

        If Not String.Equals(m_DConnection.Type, "SQL Client", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim SqlConnections As List(Of SqlConnection) = GetActiveSqlConnections()
        Dim KillRequested As Boolean = False

        For Each SqlCon As SqlConnection In SqlConnections
            KillRequested = KillSqlServerSession(SqlCon) OrElse KillRequested
        Next

        Return KillRequested

    End Function

    Private Function KillSqlServerSession(ByVal SqlCon As SqlConnection) As Boolean

        ' A closed connection's physical session may already serve another caller from the pool.
        If SqlCon Is Nothing OrElse SqlCon.State = ConnectionState.Closed Then Return False

        ' Without a connection string no separate session can be opened to run the KILL.
        Dim ConnectionString As String = GetSqlServerCancelConnectionString(SqlCon)

        If String.IsNullOrWhiteSpace(ConnectionString) Then Return False

        Dim SessionId As Integer

        Try
            ' ServerProcessId is the server session id of this connection; an exception, or a
            ' value of 0 or less, counts as unknown and the id is looked up by ClientConnectionId
            ' instead.
            SessionId = SqlCon.ServerProcessId
        Catch ex As Exception
            SessionId = 0
        End Try

        If SessionId <= 0 Then
            SessionId = ResolveSqlServerSessionId(SqlCon, ConnectionString)
            If SessionId <= 0 Then Return False
        End If

        Try
            ' The KILL runs on a new connection because the original one is busy with the query
            ' being stopped. Pooling is off so this helper session is discarded on dispose, and
            ' the 5-second timeouts keep an unreachable server from stalling the abort.
            Dim SqlBuilder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(ConnectionString)

            SqlBuilder.ConnectTimeout = 5
            SqlBuilder.Pooling = False

            Using KillConnection As SqlConnection = New SqlConnection(SqlBuilder.ConnectionString)
                KillConnection.Open()

                Using KillCommand As SqlCommand = KillConnection.CreateCommand()
                    KillCommand.CommandTimeout = 5
                    ' Formatting with the invariant culture gives plain digits, e.g. session 57
                    ' yields the text KILL 57.
                    KillCommand.CommandText = "KILL " & SessionId.ToString(Globalization.CultureInfo.InvariantCulture)
                    KillCommand.ExecuteNonQuery()
                End Using
            End Using

            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search killed SQL Server session " & SessionId.ToString(Globalization.CultureInfo.InvariantCulture) & ".", False, "CancelActiveQuery", "Info", 11595, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
            Return True
        Catch ex As Exception
            ' A failed kill is only logged as Info and returns False, so the command cancels and
            ' the connection close that follow still decide the outcome.
            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": SQL Server session kill was unavailable during Abort Search. " & ex.Message, False, "CancelActiveQuery", "Info", 11596, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Prefers the connection string stored with the connection settings and falls back to the live
    ''' SqlConnection's own string when that one is empty or whitespace.
    ''' </summary>
    Private Function GetSqlServerCancelConnectionString(ByVal SqlCon As SqlConnection) As String

        Dim ConnectionString As String = m_DConnection.ConnectionString

        If String.IsNullOrWhiteSpace(ConnectionString) Then
            ConnectionString = SqlCon.ConnectionString
        End If

        Return ConnectionString

    End Function

    ''' <summary>
    ''' Maps the client-side ClientConnectionId to its server session by querying
    ''' sys.dm_exec_connections over a separate non-pooled connection. Returns 0 when the id is
    ''' empty, no row matches, the value is DBNull or anything throws, and the caller then skips the
    ''' kill.
    ''' </summary>
    Private Function ResolveSqlServerSessionId(ByVal SqlCon As SqlConnection, ByVal KillConnectionString As String) As Integer

        Try
            Dim ConnectionId As Guid = SqlCon.ClientConnectionId

            ' An empty Guid means the connection has no server-side identity to look up.
            If ConnectionId = Guid.Empty Then Return 0

            Dim SqlBuilder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(KillConnectionString)

            SqlBuilder.ConnectTimeout = 5
            SqlBuilder.Pooling = False

            Using KillConnection As SqlConnection = New SqlConnection(SqlBuilder.ConnectionString)
                KillConnection.Open()

                Using LookupCommand As SqlCommand = KillConnection.CreateCommand()
                    LookupCommand.CommandTimeout = 5
                    LookupCommand.CommandText = "SELECT session_id FROM sys.dm_exec_connections WHERE connection_id = @ConnectionId"
                    ' The Guid goes in as a typed uniqueidentifier parameter rather than being
                    ' concatenated into the SQL text.
                    LookupCommand.Parameters.Add("@ConnectionId", SqlDbType.UniqueIdentifier).Value = ConnectionId

                    Dim Result As Object = LookupCommand.ExecuteScalar()

                    If Result IsNot Nothing AndAlso Result IsNot DBNull.Value Then
                        Return Convert.ToInt32(Result, Globalization.CultureInfo.InvariantCulture)
                    End If
                End Using
            End Using
        Catch ex As Exception
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Last resort that stops a query by taking its connection away. SQL Client connections come
    ''' from GetActiveSqlConnections; other providers are closed through DbConnection, or else
    ''' through a public parameterless Abort, then Close, found by reflection. Returns True only if
    ''' something was closed or aborted, and False when no route applies or an exception is caught.
    ''' </summary>
    Private Function CloseActiveQueryConnection() As Boolean

        ' This check also gates the SQL Client branch, so without a main connection object the
        ' command connections are not closed here either.
        If m_DConnection Is Nothing OrElse m_DConnection.Connection Is Nothing Then Return False

        Try
            If String.Equals(m_DConnection.Type, "SQL Client", StringComparison.OrdinalIgnoreCase) Then
                Dim ClosedConnections As Boolean = False

                For Each SqlCon As SqlConnection In GetActiveSqlConnections()
                    If SqlCon.State <> ConnectionState.Closed Then
                        Try
                            ' ClearPool marks the pool's physical connections for discard, so the
                            ' Close below drops this one instead of returning it to the pool with
                            ' a query that may still be running; a ClearPool failure is ignored so
                            ' Close still runs.
                            SqlConnection.ClearPool(SqlCon)
                        Catch ex As Exception
                        End Try
                        SqlCon.Close()
                        WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & SqlCon.[GetType]().FullName & ".", False, "CancelActiveQuery", "Info", 11593, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                        ClosedConnections = True
                    End If
                Next

                ' True if at least one SqlConnection was open and got closed.
                Return ClosedConnections
            End If

            Dim DbCon As DbConnection = TryCast(m_DConnection.Connection, DbConnection)

            If DbCon IsNot Nothing Then

                ' An already closed connection returns False so it is not counted as a successful
                ' abort.
                If DbCon.State <> ConnectionState.Closed Then
                    DbCon.Close()
                    WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                    Return True
                End If

                Return False
            End If

            ' Abort is tried before Close, so a connection type offering both is aborted rather
            ' than closed.
            Dim AbortMethod As MethodInfo = m_DConnection.Connection.GetType().GetMethod("Abort", Type.EmptyTypes)

            If AbortMethod IsNot Nothing Then
                AbortMethod.Invoke(m_DConnection.Connection, Nothing)
                WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search aborted active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

            Dim CloseMethod As MethodInfo = m_DConnection.Connection.GetType().GetMethod("Close", Type.EmptyTypes)

            If CloseMethod IsNot Nothing Then
                CloseMethod.Invoke(m_DConnection.Connection, Nothing)
                WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If
        Catch ex As Exception
            ' Same TargetInvocationException unwrapping as in CancelCommand, so reflected Abort or
            ' Close errors log their real message.
            Dim Msg As String = ex.Message
            Dim TargetEx As TargetInvocationException = TryCast(ex, TargetInvocationException)
            If TargetEx IsNot Nothing AndAlso TargetEx.InnerException IsNot Nothing Then
                Msg = TargetEx.InnerException.Message
            End If
            WriteLog(ProcessID, CQVFileName, m_ConnectionName & ": Error closing active connection for Abort Search. " & Msg, False, "CancelActiveQuery", "Warning", 11594, AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Collects the SqlConnections behind the detail and summary commands, their adapters' select
    ''' commands and the main connection, so kill and close reach whichever connection actually runs
    ''' the query. If the detail command and adapter both use the main connection, the list holds
    ''' one entry and that session is killed only once.
    ''' </summary>
    Private Function GetActiveSqlConnections() As List(Of SqlConnection)

        Dim SqlConnections As List(Of SqlConnection) = New List(Of SqlConnection)

        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(m_CmdFill), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(GetAdapterSelectCommand(m_DAFill)), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(m_CmdFillSummary), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(GetAdapterSelectCommand(m_DAFillSummary)), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(m_DConnection.Connection, SqlConnection))

        Return SqlConnections

    End Function

    Private Sub AddSqlConnection(ByVal SqlConnections As List(Of SqlConnection), ByVal SqlCon As SqlConnection)

        ' Drops Nothing, which is what TryCast yields for non-SQL objects, and connections already
        ' in the list.
        If SqlCon Is Nothing OrElse SqlConnections.Contains(SqlCon) Then Exit Sub

        SqlConnections.Add(SqlCon)

    End Sub

    ''' <summary>
    ''' Returns the command's connection as a DbConnection, or Nothing for Nothing, a String, a type
    ''' with no Connection property, a value that is not a DbConnection, or a reflection lookup that
    ''' throws.
    ''' </summary>
    Private Function GetCommandConnection(ByVal Command As Object) As DbConnection

        If Command Is Nothing OrElse TypeOf Command Is String Then Return Nothing

        Dim DbCommand As DbCommand = TryCast(Command, DbCommand)

        If DbCommand IsNot Nothing Then Return DbCommand.Connection

        Try
            Dim ConnectionProperty As PropertyInfo = Command.GetType().GetProperty("Connection")

            If ConnectionProperty Is Nothing Then Return Nothing

            Return TryCast(ConnectionProperty.GetValue(Command, Nothing), DbConnection)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the select command as Object rather than DbCommand, so command objects found by
    ''' reflection can still go to GetCommandConnection and CancelCommand.
    ''' </summary>
    Private Function GetAdapterSelectCommand(ByVal Adapter As Object) As Object

        If Adapter Is Nothing Then Return Nothing

        Dim DbAdapter As DbDataAdapter = TryCast(Adapter, DbDataAdapter)

        If DbAdapter IsNot Nothing Then Return DbAdapter.SelectCommand

        Try
            Dim SelectCommandProperty As PropertyInfo = Adapter.GetType().GetProperty("SelectCommand")

            If SelectCommandProperty Is Nothing Then Return Nothing

            Return SelectCommandProperty.GetValue(Adapter, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Cancels the adapter's select command through CancelCommand; an adapter with no SelectCommand
    ''' property, or whose lookup throws, returns False.
    ''' </summary>
    Private Function CancelDataAdapterCommand(ByVal Adapter As Object, ByVal CommandType As String) As Boolean

        If Adapter Is Nothing Then Return False

        Try
            Dim DbAdapter As DbDataAdapter = TryCast(Adapter, DbDataAdapter)

            If DbAdapter IsNot Nothing Then Return CancelCommand(DbAdapter.SelectCommand, CommandType)

            Dim SelectCommandProperty As PropertyInfo = Adapter.GetType().GetProperty("SelectCommand")

            If SelectCommandProperty Is Nothing Then Return False

            Return CancelCommand(SelectCommandProperty.GetValue(Adapter, Nothing), CommandType)
        Catch ex As AmbiguousMatchException
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

#Region "Properties"

    Public Property RecordSet() As Object
        Get
            Return m_RecordSet
        End Get
        Set(ByVal value As Object)
            m_RecordSet = value
        End Set
    End Property

    ''' <summary>
    ''' The summary command and adapter stored here are read by cancellation alongside the detail
    ''' ones.
    ''' </summary>
    Public Property DAFillSummary() As Object
        Get
            Return m_DAFillSummary
        End Get
        Set(ByVal value As Object)
            m_DAFillSummary = value
        End Set
    End Property

    Public Property CmdFillSummary() As Object
        Get
            Return m_CmdFillSummary
        End Get
        Set(ByVal value As Object)
            m_CmdFillSummary = value
        End Set
    End Property

    Public Property DAFill() As Object
        Get
            Return m_DAFill
        End Get
        Set(ByVal value As Object)
            m_DAFill = value
        End Set
    End Property


    Public Property CmdFill() As Object
        Get
            Return m_CmdFill
        End Get
        Set(ByVal value As Object)
            m_CmdFill = value
        End Set
    End Property

    Public Property SchemaColumnsFiltered As DataTable
        Get
            Return m_SchemaColumnsFiltered
        End Get
        Set(ByVal value As DataTable)
            m_SchemaColumnsFiltered = value
        End Set
    End Property

    Public Property SchemaTablesFiltered As DataTable
        Get
            Return m_SchemaTablesFiltered
        End Get
        Set(ByVal value As DataTable)
            m_SchemaTablesFiltered = value
        End Set
    End Property

    Public Property SchemaViewsFiltered As DataTable
        Get
            Return m_SchemaViewsFiltered
        End Get
        Set(ByVal value As DataTable)
            m_SchemaViewsFiltered = value
        End Set
    End Property

    Public Property SchemaColumns As DataTable
        Get
            Return m_SchemaColumns
        End Get
        Set(ByVal value As DataTable)
            m_SchemaColumns = value
        End Set
    End Property

    ''' <summary>
    ''' DConnection supplies the Type string that picks the kill and close paths, plus the main
    ''' Connection object.
    ''' </summary>
    Public Property DConnection() As DatabaseConnection
        Get
            Return m_DConnection
        End Get
        Set(ByVal value As DatabaseConnection)
            m_DConnection = value
        End Set
    End Property

    Public Property ConnectionName() As String
        Get
            Return m_ConnectionName
        End Get
        Set(ByVal value As String)
            m_ConnectionName = value
        End Set
    End Property

    Public Property SchemaTables() As DataTable
        Get
            Return m_SchemaTables
        End Get
        Set(ByVal value As DataTable)
            m_SchemaTables = value
        End Set
    End Property

    Public Property SchemaViews() As DataTable
        Get
            Return m_SchemaViews
        End Get
        Set(ByVal value As DataTable)
            m_SchemaViews = value
        End Set
    End Property

    ''' <summary>
    ''' Private nested class with three string properties for an expression, its output name and its
    ''' output identifier.
    ''' </summary>
    Private Class AceAdvancedSelectColumn
        Public Property Expression As String
        Public Property OutputName As String
        Public Property OutputIdentifier As String
    End Class

#End Region

End Class
