' Stands in for Oracle.ManagedDataAccess.Client: a client with no Oracle server to reach here. Open fails
' the way the real client fails when no listener answers; nothing else talks to a server.
Namespace Oracle.ManagedDataAccess.Client

    Public Enum OracleDbType
        Varchar2 = 126
    End Enum

    ''' <summary>
    ''' The real ODP.NET OracleException has no public constructor and is raised only by the client;
    ''' this one is built directly from an error number and a message.
    ''' </summary>
    Public Class OracleException
        Inherits DbException
        Public Sub New(number As Integer, message As String)
            MyBase.New(message, number)
            Me.Number = number
        End Sub
        Public ReadOnly Property Number As Integer
    End Class

    Public Class OracleConnectionStringBuilder
        Inherits DbConnectionStringBuilder
        Public Sub New(Optional connectionString As String = "")
            Me.ConnectionString = connectionString
        End Sub
        Public Property DataSource As String
            Get
                Return Value("Data Source")
            End Get
            Set(value As String)
                Me("Data Source") = value
            End Set
        End Property
        Public Property UserID As String
            Get
                Return Value("User Id")
            End Get
            Set(value As String)
                Me("User Id") = value
            End Set
        End Property
        Public Property Password As String
            Get
                Return Value("Password")
            End Get
            Set(value As String)
                Me("Password") = value
            End Set
        End Property
        ''' <summary>
        ''' A missing or non-numeric "Connection Timeout" reads as 0 here through Val, whereas the
        ''' real builder reports its default of 15 seconds.
        ''' </summary>
        Public Property ConnectionTimeout As Integer
            Get
                Return CInt(Val(Value("Connection Timeout")))
            End Get
            Set(value As Integer)
                Me("Connection Timeout") = value
            End Set
        End Property
        Private Function Value(key As String) As String
            Dim found As Object = Nothing
            Return If(TryGetValue(key, found), CStr(found), "")
        End Function
    End Class

    Public Class OracleConnection
        Inherits DbConnection
        Private _state As ConnectionState = ConnectionState.Closed
        Public Sub New()
        End Sub
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Overrides Property ConnectionString As String = ""
        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return New OracleConnectionStringBuilder(ConnectionString).DataSource
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String = ""
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _state
            End Get
        End Property
        ''' <summary>
        ''' Throws for any connection string, even an empty one, and never sets _state, so State
        ''' stays Closed and every command on this connection then fails RequireOpen.
        ''' </summary>
        Public Overrides Sub Open()
            Throw New OracleException(12541, "ORA-12541: TNS:no listener (" & DataSource & ")")
        End Sub
        Public Overrides Sub Close()
            _state = ConnectionState.Closed
        End Sub
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New InvalidOperationException("Connection must be open for this operation")
        End Sub
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New InvalidOperationException("Connection must be open for this operation")
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OracleCommand("", Me)
        End Function
    End Class

    Public Class OracleParameter
        Inherits DbParameter
        Public Sub New(name As String, type As OracleDbType)
            ParameterName = name
            OracleDbType = type
        End Sub
        Public Property OracleDbType As OracleDbType
        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property Value As Object
        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub
    End Class

    Public Class OracleParameterCollection
        Inherits DbParameterCollection
        Private ReadOnly items As New List(Of DbParameter)
        Public Overloads Function Add(name As String, type As OracleDbType) As OracleParameter
            Dim parameter As New OracleParameter(name, type)
            items.Add(parameter)
            Return parameter
        End Function
        Public Overrides ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return items
            End Get
        End Property
        Public Overrides Function Add(value As Object) As Integer
            items.Add(CType(value, DbParameter))
            Return items.Count - 1
        End Function
        Public Overrides Sub AddRange(values As Array)
            For Each value In values
                Add(value)
            Next
        End Sub
        Public Overrides Sub Clear()
            items.Clear()
        End Sub
        Public Overrides Function Contains(value As Object) As Boolean
            Return items.Contains(TryCast(value, DbParameter))
        End Function
        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(items, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return items.GetEnumerator()
        End Function
        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return items(index)
        End Function
        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return items(IndexOf(parameterName))
        End Function
        Public Overrides Function IndexOf(value As Object) As Integer
            Return items.IndexOf(TryCast(value, DbParameter))
        End Function
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function
        Public Overrides Sub Insert(index As Integer, value As Object)
            items.Insert(index, CType(value, DbParameter))
        End Sub
        Public Overrides Sub Remove(value As Object)
            items.Remove(TryCast(value, DbParameter))
        End Sub
        Public Overrides Sub RemoveAt(index As Integer)
            items.RemoveAt(index)
        End Sub
        Public Overrides Sub RemoveAt(parameterName As String)
            items.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            items(index) = value
        End Sub
        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            items(IndexOf(parameterName)) = value
        End Sub
    End Class

    Public Class OracleCommand
        Inherits DbCommand
        Public Sub New()
        End Sub
        Public Sub New(commandText As String, Optional connection As OracleConnection = Nothing)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub
        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As OracleConnection
        Public Shadows ReadOnly Property Parameters As New OracleParameterCollection()
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, OracleConnection)
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Parameters
            End Get
        End Property
        Protected Overrides Property DbTransaction As DbTransaction
        Public Overrides Sub Cancel()
        End Sub
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OracleParameter("", OracleDbType.Varchar2)
        End Function
        ' No server answers, so the connection is never open when a command runs.
        Private Sub RequireOpen()
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("Connection must be open for this operation")
        End Sub
        Public Shadows Function ExecuteReader() As OracleDataReader
            RequireOpen()
            Return Nothing
        End Function
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader()
        End Function
        Public Overrides Function ExecuteNonQuery() As Integer
            RequireOpen()
            Return 0
        End Function
        Public Overrides Function ExecuteScalar() As Object
            RequireOpen()
            Return Nothing
        End Function
    End Class

    ' Never made: ExecuteReader needs an open connection, which no server gives here.
    Public MustInherit Class OracleDataReader
        Inherits DbDataReader
    End Class

    ''' <summary>
    ''' Fill goes through the base DbDataAdapter, which opens a closed connection itself, so it
    ''' fails with the ORA-12541 OracleException from Open rather than the InvalidOperationException
    ''' the commands raise.
    ''' </summary>
    Public Class OracleDataAdapter
        Inherits DbDataAdapter
        Public Sub New()
        End Sub
        Public Sub New(selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub
        Public Sub New(selectCommandText As String, connection As OracleConnection)
            SelectCommand = New OracleCommand(selectCommandText, connection)
        End Sub
        Public Shadows Property SelectCommand As OracleCommand
            Get
                Return CType(MyBase.SelectCommand, OracleCommand)
            End Get
            Set(value As OracleCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

End Namespace
