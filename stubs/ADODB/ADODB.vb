' Stands in for the ADODB COM library (no COM here). A Connection opens the ODBC data source that it is
' given through System.Data.Odbc, so ADO connections reach the ODBC drivers of this machine.
Namespace ADODB

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    <Runtime.InteropServices.ProgId("ADODB.Connection")>
    Public Class Connection
        Public ReadOnly Property DbConnection As New Odbc.OdbcConnection()

        ' A DSN name becomes DSN=name; a full connection string is taken as it is.
        Public Sub Open(Optional connectionString As String = "", Optional userID As String = "", Optional password As String = "")
            If connectionString <> "" Then DbConnection.ConnectionString = If(connectionString.Contains("="), connectionString, "DSN=" & connectionString) &
                If(userID <> "", ";UID=" & userID, "") & If(password <> "", ";PWD=" & password, "")
            DbConnection.Open()
        End Sub

        Public Sub Close()
            DbConnection.Close()
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(DbConnection.State = ConnectionState.Open, 1, 0)
            End Get
        End Property
    End Class

    <Runtime.InteropServices.ProgId("ADODB.Command")>
    Public Class Command
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public Property CommandText As String = ""
        Public Property CommandTimeout As Integer = 30
        Public Property Connection As Object
    End Class

    <Runtime.InteropServices.ProgId("ADODB.Recordset")>
    Public Class Recordset
    End Class

End Namespace
