' Stands in for U2.Data.Client (the Rocket U2 client is not served): no UniVerse or UniData server answers
' here, so Open fails as the real client does when none answers; commands and adapters never reach a server.
Namespace U2.Data.Client

    Public Class U2Exception
        Inherits DbException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class U2Connection
        Inherits DbConnection
        Public Sub New()
        End Sub
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Overrides Property ConnectionString As String = ""
        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String = ""
        Public Overrides ReadOnly Property ServerVersion As String = ""
        Public Overrides ReadOnly Property State As ConnectionState = ConnectionState.Closed
        Public Overrides Sub Open()
            ' Names the server only: the connection string holds the password.
            Throw New U2Exception("U2 server " & (New U2ConnectionStringBuilder() With {.ConnectionString = ConnectionString}).Server & " is not reachable.")
        End Sub
        Public Overrides Sub Close()
        End Sub
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New InvalidOperationException("The connection is not open.")
        End Sub
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New InvalidOperationException("The connection is not open.")
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New U2Command("", Me)
        End Function
    End Class

    Public Class U2Command
        Inherits DbCommand
        Public Sub New()
        End Sub
        Public Sub New(commandText As String, Optional connection As U2Connection = Nothing)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub
        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As U2Connection
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, U2Connection)
            End Set
        End Property
        ' The program adds no parameters to these commands; an ODBC command's empty collection serves.
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection = New Odbc.OdbcCommand().Parameters
        Protected Overrides Property DbTransaction As DbTransaction
        Public Overrides Sub Cancel()
        End Sub
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New Odbc.OdbcParameter()
        End Function
        ' No server answers, so the connection is never open when a command runs.
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Throw New InvalidOperationException("The connection is not open.")
        End Function
        Public Overrides Function ExecuteNonQuery() As Integer
            Throw New InvalidOperationException("The connection is not open.")
        End Function
        Public Overrides Function ExecuteScalar() As Object
            Throw New InvalidOperationException("The connection is not open.")
        End Function
    End Class

    ''' <summary>
    ''' Fill goes through the base DbDataAdapter, which opens a closed connection itself, so it
    ''' fails with the U2Exception from U2Connection.Open rather than the InvalidOperationException
    ''' the commands raise.
    ''' </summary>
    Public Class U2DataAdapter
        Inherits DbDataAdapter
        Public Sub New()
        End Sub
        Public Sub New(selectCommand As U2Command)
            Me.SelectCommand = selectCommand
        End Sub
        Public Shadows Property SelectCommand As U2Command
            Get
                Return CType(MyBase.SelectCommand, U2Command)
            End Get
            Set(value As U2Command)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

    Public Class U2ConnectionStringBuilder
        Inherits DbConnectionStringBuilder
        Public Property Server As String
            Get
                Return Value("Server")
            End Get
            Set(value As String)
                Me("Server") = value
            End Set
        End Property
        Public Property Database As String
            Get
                Return Value("Database")
            End Get
            Set(value As String)
                Me("Database") = value
            End Set
        End Property
        Public Property UserID As String
            Get
                Return Value("UserID")
            End Get
            Set(value As String)
                Me("UserID") = value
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
        Public Property ServerType As String
            Get
                Return Value("ServerType")
            End Get
            Set(value As String)
                Me("ServerType") = value
            End Set
        End Property
        Public Property Pooling As Boolean
            Get
                Return Value("Pooling") <> "False"
            End Get
            Set(value As Boolean)
                Me("Pooling") = value.ToString()
            End Set
        End Property
        Private Function Value(key As String) As String
            Dim found As Object = Nothing
            Return If(TryGetValue(key, found), CStr(found), "")
        End Function
    End Class

End Namespace
