' Cancels a running search on this connection by trying several routes in turn. For a SQL Client
' connection it first kills the server session over a separate short-lived connection. It then
' cancels the detail and summary commands and their adapters' select commands, and finally closes
' or aborts the live connection unless a Rocket U2 cancel already took effect. Commands, adapters
' and connections are held as Object, so each helper tries the DbCommand, DbDataAdapter or
' DbConnection base type first and falls back to reflection on Cancel, SelectCommand, Connection,
' Abort or Close. Each route returns whether it requested anything, and these flags are OR-ed so a
' single warning is logged only when nothing could be cancelled.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports System.Reflection

Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Does nothing unless m_SearchQueryActive is set. The session kill runs before any close
    ''' because KillSqlServerSession reads ids from open connections and skips closed ones; running
    ''' CloseActiveQueryConnection first would leave nothing to kill.
    ''' </summary>
    Public Sub CancelActiveQuery()
        If Not m_SearchQueryActive Then Exit Sub

        Dim CancelRequested As Boolean = False
        ' Every route runs whether or not an earlier one succeeded; CancelRequested only records
        ' that at least one took effect.
        If KillSqlServerSession() Then CancelRequested = True
        If CancelCommand(m_CmdFill, "detail command") Then CancelRequested = True
        If CancelDataAdapterCommand(m_DAFill, "detail adapter") Then CancelRequested = True
        If CancelCommand(m_CmdFillSummary, "summary command") Then CancelRequested = True
        If CancelDataAdapterCommand(m_DAFillSummary, "summary adapter") Then CancelRequested = True

        ' Example: on a Rocket U2 connection where a command Cancel succeeded, the connection
        ' stays open; for any other type, or when nothing was cancelled, the connection is closed
        ' as well.
        If ShouldCloseConnectionAfterAbortCancel(CancelRequested) Then
            If CloseActiveQueryConnection() Then CancelRequested = True
        End If

        If Not CancelRequested Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search requested, but no cancellable active query command was found.", False, "CancelActiveQuery", "Warning", 11591, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only for type "Rocket U2" (compared case-insensitively) together with an
    ''' already requested cancel; every other combination returns True. m_DConnection must be set,
    ''' since its Type is read directly.
    ''' </summary>
    Private Function ShouldCloseConnectionAfterAbortCancel(ByVal CancelRequested As Boolean) As Boolean
        If String.Equals(m_DConnection.Type, "Rocket U2", StringComparison.OrdinalIgnoreCase) AndAlso CancelRequested Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Command may be Nothing, a String, a DbCommand or some other object; a String counts as no
    ''' command. Returns True only once Cancel has returned without throwing; any exception is
    ''' logged as a warning and gives False.
    ''' </summary>
    Private Function CancelCommand(ByVal Command As Object, ByVal CommandType As String) As Boolean
        If Command Is Nothing OrElse TypeOf Command Is String Then Return False

        Try
            Dim DbCommand As DbCommand = TryCast(Command, DbCommand)
            If DbCommand IsNot Nothing Then
                DbCommand.Cancel()
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search requested for " & CommandType & " query using " & Command.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11589, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

            ' Type.EmptyTypes limits the lookup to a public parameterless Cancel; when no such
            ' method exists GetMethod returns Nothing and the command counts as not cancellable.
            Dim CancelMethod As MethodInfo = Command.GetType().GetMethod("Cancel", Type.EmptyTypes)
            If CancelMethod Is Nothing Then Return False

            CancelMethod.Invoke(Command, Nothing)
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search requested for " & CommandType & " query using " & Command.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11589, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
            Return True

        Catch ex As Exception
            Dim ExceptionMessage As String = ex.Message
            ' Reflection wraps an exception thrown inside the invoked method in
            ' TargetInvocationException, so the inner message is logged when present because it
            ' names the real failure.
            Dim TargetException As TargetInvocationException = TryCast(ex, TargetInvocationException)
            If TargetException IsNot Nothing AndAlso TargetException.InnerException IsNot Nothing Then ExceptionMessage = TargetException.InnerException.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Error requesting Abort Search for " & CommandType & " query. " & ExceptionMessage, False, "CancelActiveQuery", "Warning", 11590, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Applies only to type "SQL Client". It tries a KILL for each distinct SqlConnection reachable
    ''' from the commands, adapters and main connection, and returns True if at least one KILL
    ''' succeeded.
    ''' </summary>
    Private Function KillSqlServerSession() As Boolean
        If Not String.Equals(m_DConnection.Type, "SQL Client", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim SqlConnections As List(Of SqlConnection) = GetActiveSqlConnections()
        Dim CancelRequested As Boolean = False
        For Each SqlCon As SqlConnection In SqlConnections
            If KillSqlServerSession(SqlCon) Then CancelRequested = True
        Next

        Return CancelRequested
    End Function

    Private Function KillSqlServerSession(ByVal SqlCon As SqlConnection) As Boolean
        ' A closed connection's physical session may already serve another caller from the pool.
        If SqlCon Is Nothing OrElse SqlCon.State = ConnectionState.Closed Then Return False

        ' The kill must connect with the same server and credentials, so it uses the configured
        ' connection string, or the live connection's when that is blank.
        Dim KillConnectionString As String = GetSqlServerCancelConnectionString(SqlCon)
        If String.IsNullOrWhiteSpace(KillConnectionString) Then Return False

        Dim ServerSessionId As Integer
        Try
            ' This can throw or give 0 once the connection is broken, so the session id is then
            ' looked up by connection id.
            ServerSessionId = SqlCon.ServerProcessId
        Catch ex As Exception
            ServerSessionId = 0
        End Try

        ' Zero or a negative id means the property gave nothing usable, so the id is looked up on
        ' the server by client connection id instead.
        If ServerSessionId <= 0 Then
            ServerSessionId = ResolveSqlServerSessionId(SqlCon, KillConnectionString)
        End If

        If ServerSessionId <= 0 Then Return False

        Try
            ' Pooling is turned off so a fresh physical connection is opened and really closed on
            ' dispose, and the 5-second timeouts bound how long Abort Search can block when the
            ' server does not answer.
            Dim KillBuilder As New SqlConnectionStringBuilder(KillConnectionString)
            KillBuilder.ConnectTimeout = 5
            KillBuilder.Pooling = False

            Using KillCon As New SqlConnection(KillBuilder.ConnectionString)
                KillCon.Open()
                Using KillCommand As SqlCommand = KillCon.CreateCommand()
                    KillCommand.CommandTimeout = 5
                    ' The id is a positive Integer formatted with the invariant culture, so the
                    ' text is only digits; for example, session 57 gives "KILL 57".
                    KillCommand.CommandText = "KILL " & ServerSessionId.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    KillCommand.ExecuteNonQuery()
                End Using
            End Using

            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search killed SQL Server session " & ServerSessionId.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".", False, "CancelActiveQuery", "Info", 11595, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
            Return True

        Catch ex As Exception
            ' A failed kill is logged as Info and returns False, which leaves the command cancels
            ' and the connection close to act.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": SQL Server session kill was unavailable during Abort Search. " & ex.Message, False, "CancelActiveQuery", "Info", 11596, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns a blank string only when both sources are blank; the caller then skips the kill.
    ''' </summary>
    Private Function GetSqlServerCancelConnectionString(ByVal SqlCon As SqlConnection) As String
        Dim CancelConnectionString As String = m_DConnection.ConnectionString
        If String.IsNullOrWhiteSpace(CancelConnectionString) Then CancelConnectionString = SqlCon.ConnectionString

        Return CancelConnectionString
    End Function

    ''' <summary>
    ''' Maps the client's ClientConnectionId GUID to a server session_id through
    ''' sys.dm_exec_connections, using its own non-pooled connection with 5-second timeouts. An
    ''' empty GUID, no matching row, DBNull or any exception (swallowed below) all give 0, which
    ''' callers treat as no session.
    ''' </summary>
    Private Function ResolveSqlServerSessionId(ByVal SqlCon As SqlConnection, ByVal KillConnectionString As String) As Integer
        Try
            Dim ClientConnectionId As Guid = SqlCon.ClientConnectionId
            If ClientConnectionId = Guid.Empty Then Return 0

            Dim Builder As New SqlConnectionStringBuilder(KillConnectionString)
            Builder.ConnectTimeout = 5
            Builder.Pooling = False

            Using LookupCon As New SqlConnection(Builder.ConnectionString)
                LookupCon.Open()
                Using LookupCommand As SqlCommand = LookupCon.CreateCommand()
                    LookupCommand.CommandTimeout = 5
                    LookupCommand.CommandText = "SELECT session_id FROM sys.dm_exec_connections WHERE connection_id = @ConnectionId"
                    ' The GUID is passed as a typed UniqueIdentifier parameter instead of being
                    ' placed in the SQL text.
                    LookupCommand.Parameters.Add("@ConnectionId", SqlDbType.UniqueIdentifier).Value = ClientConnectionId

                    Dim ResultValue As Object = LookupCommand.ExecuteScalar()
                    If ResultValue IsNot Nothing AndAlso ResultValue IsNot DBNull.Value Then
                        Return Convert.ToInt32(ResultValue, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Closes whatever connection the search runs on and returns True if something was closed or
    ''' aborted. For SQL Client every open SqlConnection found is closed; for other types a
    ''' DbConnection is closed, and any other object gets a parameterless Abort or else Close
    ''' through reflection. Errors are logged as a warning and give False.
    ''' </summary>
    Private Function CloseActiveQueryConnection() As Boolean
        If m_DConnection Is Nothing OrElse m_DConnection.Connection Is Nothing Then Return False

        Try
            If String.Equals(m_DConnection.Type, "SQL Client", StringComparison.OrdinalIgnoreCase) Then
                Dim AnyClosed As Boolean = False
                For Each SqlCon As SqlConnection In GetActiveSqlConnections()
                    If SqlCon.State <> ConnectionState.Closed Then
                        Try
                            ' ClearPool empties the connection pool tied to this connection, so
                            ' its physical connections are discarded instead of being handed out
                            ' again; a failure here is ignored so that Close still runs.
                            SqlConnection.ClearPool(SqlCon)
                        Catch ClearPoolException As Exception
                        End Try

                        SqlCon.Close()
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & SqlCon.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                        AnyClosed = True
                    End If
                Next

                ' SQL Client returns here even when no connection was open, so the generic routes
                ' below are never tried for it.
                Return AnyClosed
            End If

            Dim ActiveDbConnection As DbConnection = TryCast(m_DConnection.Connection, DbConnection)
            If ActiveDbConnection IsNot Nothing Then
                If ActiveDbConnection.State = ConnectionState.Closed Then Return False

                ActiveDbConnection.Close()
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

            ' For a connection object that is not a DbConnection, Abort is preferred; Close is
            ' used only when no parameterless Abort exists.
            Dim AbortMethod As MethodInfo = m_DConnection.Connection.GetType().GetMethod("Abort", Type.EmptyTypes)
            If AbortMethod IsNot Nothing Then
                AbortMethod.Invoke(m_DConnection.Connection, Nothing)
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search aborted active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

            Dim CloseMethod As MethodInfo = m_DConnection.Connection.GetType().GetMethod("Close", Type.EmptyTypes)
            If CloseMethod IsNot Nothing Then
                CloseMethod.Invoke(m_DConnection.Connection, Nothing)
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Abort Search closed active " & m_DConnection.Type & " connection using " & m_DConnection.Connection.GetType().FullName & ".", False, "CancelActiveQuery", "Info", 11593, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                Return True
            End If

        Catch ex As Exception
            Dim ExceptionMessage As String = ex.Message
            Dim TargetException As TargetInvocationException = TryCast(ex, TargetInvocationException)
            If TargetException IsNot Nothing AndAlso TargetException.InnerException IsNot Nothing Then ExceptionMessage = TargetException.InnerException.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, m_ConnectionName & ": Error closing active connection for Abort Search. " & ExceptionMessage, False, "CancelActiveQuery", "Warning", 11594, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Gathers up to five distinct SqlConnection instances: from the detail and summary commands,
    ''' from their adapters' select commands, and the main connection. Missing or non-SQL
    ''' connections are skipped.
    ''' </summary>
    Private Function GetActiveSqlConnections() As List(Of SqlConnection)
        Dim SqlConnections As New List(Of SqlConnection)
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(m_CmdFill), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(GetAdapterSelectCommand(m_DAFill)), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(m_CmdFillSummary), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(GetCommandConnection(GetAdapterSelectCommand(m_DAFillSummary)), SqlConnection))
        AddSqlConnection(SqlConnections, TryCast(m_DConnection.Connection, SqlConnection))

        Return SqlConnections
    End Function

    Private Sub AddSqlConnection(ByVal SqlConnections As List(Of SqlConnection), ByVal SqlCon As SqlConnection)
        ' The Contains check means a connection shared by several commands is killed and closed
        ' only once.
        If SqlCon IsNot Nothing AndAlso Not SqlConnections.Contains(SqlCon) Then SqlConnections.Add(SqlCon)
    End Sub

    ''' <summary>
    ''' Gets a command's connection. Nothing and strings give Nothing. Otherwise it reads
    ''' DbCommand.Connection, or a property named Connection through reflection, returning it only
    ''' when that value is a DbConnection; reflection errors also give Nothing.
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
    ''' Same pattern as GetCommandConnection, applied to an adapter's SelectCommand. The result
    ''' stays Object because it may be a provider command type that GetCommandConnection handles
    ''' through reflection.
    ''' </summary>
    Private Function GetAdapterSelectCommand(ByVal Adapter As Object) As Object
        If Adapter Is Nothing Then Return Nothing

        Dim DbDataAdapter As DbDataAdapter = TryCast(Adapter, DbDataAdapter)
        If DbDataAdapter IsNot Nothing Then Return DbDataAdapter.SelectCommand

        Try
            Dim SelectCommandProperty As PropertyInfo = Adapter.GetType().GetProperty("SelectCommand")
            If SelectCommandProperty Is Nothing Then Return Nothing

            Return SelectCommandProperty.GetValue(Adapter, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cancels the adapter's select command through CancelCommand, which also does the logging.
    ''' Reflection errors here give False without a log; AmbiguousMatchException arises when
    ''' GetProperty finds more than one SelectCommand property.
    ''' </summary>
    Private Function CancelDataAdapterCommand(ByVal Adapter As Object, ByVal CommandType As String) As Boolean
        If Adapter Is Nothing Then Return False

        Try
            Dim AceOleDataAdapter As DbDataAdapter = TryCast(Adapter, DbDataAdapter)
            If AceOleDataAdapter IsNot Nothing Then Return CancelCommand(AceOleDataAdapter.SelectCommand, CommandType)

            Dim SelectCommandProperty As PropertyInfo = Adapter.GetType().GetProperty("SelectCommand")
            If SelectCommandProperty Is Nothing Then Return False

            Return CancelCommand(SelectCommandProperty.GetValue(Adapter, Nothing), CommandType)

        Catch ex As System.Reflection.AmbiguousMatchException
            Return False

        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Plain holder pairing a select expression with its output name and its output identifier; it
    ''' has no behaviour of its own.
    ''' </summary>
    Private Class AceAdvancedSelectColumn
        Public Property Expression As String
        Public Property OutputName As String
        Public Property OutputIdentifier As String
    End Class

    Public Property RecordSet As Object
        Get
            Return m_RecordSet
        End Get
        Set(ByVal value As Object)
            m_RecordSet = value
        End Set
    End Property

    ''' <summary>
    ''' These properties pass straight through to the m_ fields the cancel routines read, so
    ''' whatever is assigned to DAFill, CmdFill, DAFillSummary and CmdFillSummary is exactly what
    ''' Abort Search can reach.
    ''' </summary>
    Public Property DAFillSummary As Object
        Get
            Return m_DAFillSummary
        End Get
        Set(value As Object)
            m_DAFillSummary = value
        End Set
    End Property

    Public Property CmdFillSummary As Object
        Get
            Return m_CmdFillSummary
        End Get
        Set(ByVal value As Object)
            m_CmdFillSummary = value
        End Set
    End Property

    Public Property DAFill As Object
        Get
            Return m_DAFill
        End Get
        Set(ByVal value As Object)
            m_DAFill = value
        End Set
    End Property

    Public Property CmdFill As Object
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
    ''' Its Type selects the cancel and close route and its ConnectionString is the preferred target
    ''' for the KILL connection, so it must be set while a search is active.
    ''' </summary>
    Public Property DConnection As DatabaseConnection
        Get
            Return m_DConnection
        End Get
        Set(ByVal value As DatabaseConnection)
            m_DConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Prefixes every Abort Search log message and is the key used to fetch the connection that is
    ''' passed to WriteLog.
    ''' </summary>
    Public Property ConnectionName As String
        Get
            Return m_ConnectionName
        End Get
        Set(ByVal value As String)
            m_ConnectionName = value
        End Set
    End Property

    Public Property SchemaTables As DataTable
        Get
            Return m_SchemaTables
        End Get
        Set(ByVal value As DataTable)
            m_SchemaTables = value
        End Set
    End Property

    Public Property SchemaViews As DataTable
        Get
            Return m_SchemaViews
        End Get
        Set(ByVal value As DataTable)
            m_SchemaViews = value
        End Set
    End Property
End Class
