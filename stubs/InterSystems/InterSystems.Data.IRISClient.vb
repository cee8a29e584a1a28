' Stands in for InterSystems.Data.IRISClient (the InterSystems client is not served): no IRIS server answers here, so
' Open fails as the real client does when none answers; commands and adapters never reach a server.
Namespace InterSystems.Data.IRISClient

    Public Class IRISException
        Inherits DbException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class IRISConnection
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
        ''' <summary>
        ''' Fixed at Closed in this stub, because Open always throws; the real IRISConnection
        ''' reports Open after a successful Open.
        ''' </summary>
        Public Overrides ReadOnly Property State As ConnectionState = ConnectionState.Closed
        Public Overrides Sub Open()
            ' Names the server and port only: the connection string holds the password.
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Throw New IRISException("Cannot connect to the IRIS server " & If(b.ContainsKey("Server"), b("Server"), "") & ":" & If(b.ContainsKey("Port"), b("Port"), "") & ": no server answers.")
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
            Return New IRISCommand("", Me)
        End Function
    End Class

    Public Class IRISCommand
        Inherits DbCommand
        Public Sub New()
        End Sub
        Public Sub New(commandText As String, Optional connection As IRISConnection = Nothing)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub
        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As IRISConnection
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, IRISConnection)
            End Set
        End Property
        ' The program adds no parameters to these commands; an ODBC command's empty collection serves.
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection = New Odbc.OdbcCommand().Parameters
        Protected Overrides Property DbTransaction As DbTransaction
        Public Overrides Sub Cancel()
        End Sub
        Public Overrides Sub Prepare()
        End Sub
        ''' <summary>
        ''' Gives an OdbcParameter, where the real IRISCommand creates a parameter of the client's
        ''' own type.
        ''' </summary>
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

    Public Class IRISDataAdapter
        Inherits DbDataAdapter
        Public Sub New()
        End Sub
        Public Sub New(selectCommand As IRISCommand)
            Me.SelectCommand = selectCommand
        End Sub
        Public Shadows Property SelectCommand As IRISCommand
            Get
                Return CType(MyBase.SelectCommand, IRISCommand)
            End Get
            Set(value As IRISCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

End Namespace
