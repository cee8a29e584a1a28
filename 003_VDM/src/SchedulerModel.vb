' Keeps a SQL Server table of calendar appointments in step with an in-memory DataSet, and saves
' and loads the connection profiles used to reach it. A profile is read from a "!!Key!!Value" text
' file by ReadCon, or passed to the public SetCon. Either way it becomes SchedulerCon and a
' connection string, which is also written to the shared DBconnection variable. Within this class
' only OpenCon creates AppointmentAdaptor, so LoadConnection with OpenConnection True has to run
' before BuildCommands, LoadData or any adapter Update. CheckForDB, CreateDB, CheckForTables and
' CreateTables set up the database, and the CustomField helpers turn field values into UTF-8 JSON
' bytes and back. Option Compare Text makes the VB string operators and Select Case in this file
' case-insensitive, though .NET methods such as Contains and Replace stay case-sensitive.
Option Compare Text

Imports Microsoft.Data.SqlClient
Imports System.IO

Public Class SchedulerModel

    ''' <summary>
    ''' Holds the profile settings plus the live SqlConnection. The public SetCon, LoadConnection
    ''' and ReadCon each replace it with a new instance, so any reference taken earlier goes stale.
    ''' </summary>
    Property SchedulerCon As SchedulerConnectionModel

    ''' <summary>
    ''' Bound to "SELECT * FROM Appointments" and created by OpenCon, which also attaches the
    ''' RowUpdated handler that copies new identity values back into inserted rows.
    ''' </summary>
    Property AppointmentAdaptor As SqlDataAdapter

    Property ResourceAdaptor

    ''' <summary>
    ''' LoadData replaces this with a fresh DataSet each time, holding a single table named
    ''' "Appointments".
    ''' </summary>
    Property SchedulerData As DataSet

    ''' <summary>
    ''' Set when a load starts, before the connection is opened, so it records the attempt even if
    ''' the fill fails.
    ''' </summary>
    Private LastLoadData As DateTime

    ''' <summary>
    ''' Gives the stored text without JSON parsing. A byte array is decoded as UTF-8 and a string
    ''' comes back unchanged. Anything else, including DBNull.Value (which is not Nothing), falls
    ''' through to Nothing.
    ''' </summary>
    Public Function ReadCustomFieldRaw(ByVal value As Object) As String
        If value Is Nothing Then Return Nothing
        If TypeOf value Is Byte() Then Return System.Text.Encoding.UTF8.GetString(DirectCast(value, Byte()))
        If TypeOf value Is String Then Return DirectCast(value, String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads back what SetCustomField wrote. In SQL mode a value already of type T is returned as
    ''' is, a byte array is parsed as JSON into T, and anything else goes through CType. Any
    ''' exception ends in Nothing, which for a value type T such as Integer means its default, 0.
    ''' </summary>
    Public Function ReadCustomField(Of T)(ByVal value As Object) As T
        Try
            If value Is Nothing Then Return Nothing
            If VDMSettings.SchedulerUseSQL Then
                If TypeOf value Is T Then Return DirectCast(value, T)
                If TypeOf value Is Byte() Then
                    Dim bytVal As Byte() = DirectCast(value, Byte())
                    ' Valid JSON text starts with a printable byte such as "{" (123) or a quote
                    ' (34), so those go on to be parsed. A value whose first byte is 0, or a
                    ' control byte such as a newline (10), returns the default of T.
                    If bytVal.Length > 0 AndAlso bytVal(0) < 32 Then Return Nothing ' Byte 0 is usually a way to tell if something is in its unset field, this is necessary as a previous error allowed some of these to be saved to the DB 
                    ' Trimming NUL characters from both ends keeps zero padding around the text
                    ' from making the JSON parser fail.
                    Dim strVal As String = System.Text.Encoding.UTF8.GetString(bytVal).Trim(ChrW(0))
                    ' Case-insensitive matching lets property names stored in any casing fill the
                    ' properties of T.
                    Dim jsonOptions = New System.Text.Json.JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
                    Return System.Text.Json.JsonSerializer.Deserialize(Of T)(strVal, jsonOptions)
                Else
                    ' A value that cannot convert, such as DBNull, throws here and is caught
                    ' below, so the caller gets the default of T.
                    Return CType(value, T)
                End If
            Else
                Return CType(value, T)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' In SQL mode the value is turned into compact JSON using its runtime type, so members of a
    ''' derived type are included, and then into UTF-8 bytes for the varbinary DataField columns.
    ''' For example, an object with Name "A" and Note Nothing becomes the bytes of {"Name":"A"}.
    ''' With SQL mode off, the value passes through unchanged.
    ''' </summary>
    Public Function SetCustomField(ByVal value As Object) As Object
        Try
            If value Is Nothing Then Return value
            If VDMSettings.SchedulerUseSQL Then
                Dim jsonOptions = New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = False, .DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull}
                Dim json As String = System.Text.Json.JsonSerializer.Serialize(value, value.GetType(), jsonOptions)
                Return System.Text.Encoding.UTF8.GetBytes(json)
            Else
                Return value
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error setting custom field. " & ex.Message, False, , "Error", 15366, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        ' Reached only after a logged exception, so the caller gets the original value, not the
        ' byte form.
        Return value
    End Function

    ''' <summary>
    ''' Builds the connection string from SchedulerCon, stores it on both the model and a new
    ''' SqlConnection, opens that connection and leaves it open, then creates the adapter. If this
    ''' fails, the error is logged and AppointmentAdaptor keeps whatever value it had before.
    ''' </summary>
    Private Sub OpenCon()
        SchedulerCon.Connection = New SqlConnection
        WriteLog(ProcessID, "", "Initiating Scheduler Connection.", False, , "Info", 15377, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        Try
            If SchedulerCon.Trusted Then
                DBconnection = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";Integrated Security=SSPI;Connect Timeout=30"
            Else
                DBconnection = SqlLoginConnectionString(SchedulerCon.UserName, SchedulerCon.Password, SchedulerCon.Server, SchedulerCon.Database)
            End If
            ' Flags are appended to the finished base string, so a trusted profile with both set
            ' ends in "...;Connect Timeout=30;Encrypt=Yes;TrustServerCertificate=Yes".
            If SchedulerCon.Encrypted Then DBconnection = DBconnection & ";Encrypt=Yes"
            If SchedulerCon.TrustServerCertificate Then DBconnection = DBconnection & ";TrustServerCertificate=Yes"
            SchedulerCon.ConnectionString = DBconnection
            SchedulerCon.Connection.ConnectionString = DBconnection
            SchedulerCon.Connection.Open()
            WriteLog(ProcessID, CQVFileName, "Opened Connection To " & SchedulerCon.Database & ".", False, "OpenCon", "Success", 1, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            ' The adapter uses this same connection object, so later Fill and Update calls and the
            ' identity query in RowUpdated all share one connection.
            AppointmentAdaptor = New SqlDataAdapter("SELECT * FROM Appointments", CType(SchedulerCon.Connection, SqlConnection))
            AddHandler AppointmentAdaptor.RowUpdated, AddressOf AppointmentDataAdapter_RowUpdated
        Catch ex As Exception
            WriteLog(ProcessID, CQVFileName, "Error opening connection - SQL Client." & ex.Message, False, "OpenConnection", "Error", 2, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same connection string as OpenCon, but neither opens the connection nor creates
    ''' the adapter. LoadConnection uses this when it is told not to connect.
    ''' </summary>
    Private Sub SetCon()
        SchedulerCon.Connection = New SqlConnection
        Try
            If SchedulerCon.Trusted Then
                DBconnection = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";Integrated Security=SSPI;Connect Timeout=30"
            Else
                DBconnection = SqlLoginConnectionString(SchedulerCon.UserName, SchedulerCon.Password, SchedulerCon.Server, SchedulerCon.Database)
            End If
            If SchedulerCon.Encrypted Then DBconnection = DBconnection & ";Encrypt=Yes"
            If SchedulerCon.TrustServerCertificate Then DBconnection = DBconnection & ";TrustServerCertificate=Yes"
            SchedulerCon.ConnectionString = DBconnection
            SchedulerCon.Connection.ConnectionString = DBconnection
        Catch ex As Exception
            WriteLog(ProcessID, CQVFileName, "Error opening connection - SQL Client." & ex.Message, False, "OpenConnection", "Error", 2, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Builds a profile directly from the arguments into a fresh SchedulerConnectionModel without
    ''' reading any file. Exceptions are swallowed without logging, so the caller gets no sign that
    ''' the string was not set.
    ''' </summary>
    Public Sub SetCon(Server As String, Database As String, Trusted As Boolean, UserName As String, Password As String, Port As String, TLS As Boolean, Encrypt As Boolean, TrustCert As Boolean)
        SchedulerCon = New SchedulerConnectionModel
        Try
            ' The port is joined in SQL Server's "server,port" form, for example "db01" and "1433"
            ' become "db01,1433".
            If Port <> "" Then
                Server = Server & "," & Port
            End If
            If Trusted = True Then
                DBconnection = "Data Source=" & Server & ";Initial Catalog=" & Database & ";Integrated Security=SSPI;Connect Timeout=30"
            Else
                DBconnection = SqlLoginConnectionString(UserName, Password, Server, Database)
            End If
            If Encrypt Then DBconnection &= ";Encrypt=Yes"
            If TrustCert Then DBconnection &= ";TrustServerCertificate=Yes"


            ' The server is stored with the port still attached, which is the comma form that
            ' ReadCon later splits back into Server and Port.
            SchedulerCon.Server = Server
            SchedulerCon.Database = Database
            SchedulerCon.Trusted = Trusted
            SchedulerCon.UserName = UserName
            SchedulerCon.Password = Password
            SchedulerCon.Encrypted = Encrypt
            SchedulerCon.TrustServerCertificate = TrustCert
            SchedulerCon.ConnectionString = DBconnection
            SchedulerCon.Connection.ConnectionString = DBconnection
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' After each successful insert, asks the server for the last identity value on the adapter's
    ''' connection and writes it into the DataRow. This lets the local row carry the key the
    ''' database assigned. Updates, deletes and failed statements are ignored, and errors are only
    ''' logged, so the rest of the Update continues.
    ''' </summary>
    Private Sub AppointmentDataAdapter_RowUpdated(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        Try
            If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
                ' Get the Identity value from the newly added row.
                Dim newKey As Integer = 0
                Using connectIdent As SqlCommand = New SqlCommand("SELECT @@IDENTITY", SchedulerCon.Connection)
                    newKey = Convert.ToInt32(connectIdent.ExecuteScalar())
                End Using
                ' Set the row's primary key to the newly generated appointment ID. 
                e.Row("UniqueID") = newKey
                ' ResourceID is given the same number as UniqueID, so a row inserted as UniqueID
                ' 42 also gets ResourceID 42.
                e.Row("ResourceID") = newKey
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error updating row. " & ex.Message, False, , "Error", 15365, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shared connection, fills a new DataSet, and closes the connection in the Finally
    ''' so a failed Fill does not leave it open. The old DataSet is dropped only after Open
    ''' succeeds, so a failed Open keeps the previous data, while a failed Fill leaves an empty
    ''' DataSet.
    ''' </summary>
    Public Sub LoadData(SkipCheck As Boolean)
        Try
            WriteLog(ProcessID, "", "Loading Calendar Data.", False, , "Info", 15367, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            LastLoadData = DateTime.Now
            SchedulerCon.Connection.Open()
            Try
                SchedulerData = New DataSet
                AppointmentAdaptor.Fill(SchedulerData, "Appointments")
            Finally
                SchedulerCon.Connection.Close()
            End Try
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error loading Calendar data. " & ex.Message, False, , "Error", 15265, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' SqlCommandBuilder derives INSERT, UPDATE and DELETE statements from the adapter's SELECT.
    ''' The UPDATE and DELETE statements depend on the SELECT returning the UniqueID primary key. If
    ''' AppointmentAdaptor is still Nothing, the exception is only logged.
    ''' </summary>
    Public Sub BuildCommands()
        Try
            WriteLog(ProcessID, "", "Building Calendar Commands.", False, , "Info", 15368, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim sqlBuilder As New SqlCommandBuilder(AppointmentAdaptor)
            AppointmentAdaptor.InsertCommand = sqlBuilder.GetInsertCommand
            AppointmentAdaptor.DeleteCommand = sqlBuilder.GetDeleteCommand
            AppointmentAdaptor.UpdateCommand = sqlBuilder.GetUpdateCommand
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error building Calendar Commands. " & ex.Message, False, , "Error", 15266, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The order here matters. ReadCon creates its own new SchedulerConnectionModel, so Name is
    ''' assigned only after it returns; setting it earlier would be lost. Because of that, the
    ''' instance created on the next line is replaced straight away.
    ''' </summary>
    Public Sub LoadConnection(Name As String, OpenConnection As Boolean)
        Try
            WriteLog(ProcessID, "", "Loading Calendar Connection.", False, , "Info", 15369, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            SchedulerCon = New SchedulerConnectionModel
            ReadCon(Name)
            SchedulerCon.Name = Name
            If OpenConnection = True Then
                OpenCon()
            Else
                SetCon()
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error loading Calendar Connection. " & ex.Message, False, , "Error", 15270, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every row in Appointments. CommandTimeout 0 removes the time limit, so a large table
    ''' cannot time out part way. The connection is closed in the Finally whether or not the delete
    ''' succeeds.
    ''' </summary>
    Public Sub ClearAllAppointments()
        Try
            WriteLog(ProcessID, "", "Clearing all Calendar Appointments.", False, , "Info", 15370, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            SchedulerCon.Connection.Open()
            Try
                Using cmdDeleteAppointment As New SqlCommand
                    cmdDeleteAppointment.CommandText = "DELETE FROM Appointments"
                    cmdDeleteAppointment.CommandTimeout = 0
                    cmdDeleteAppointment.Connection = SchedulerCon.Connection
                    cmdDeleteAppointment.ExecuteNonQuery()
                End Using
            Finally
                SchedulerCon.Connection.Close()
            End Try
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error deleting all appointments. " & ex.Message, False, , "Error", 15271, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when the database named in the connection string does not yet exist, meaning it
    ''' needs creating. It returns False when the database exists, when no name can be parsed, or
    ''' when any error occurs.
    ''' </summary>
    Public Function CheckForDB() As Boolean
        Try
            WriteLog(ProcessID, "", "Checking for Calendar DB.", False, , "Info", 15371, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim Conn As New SqlConnection
            Dim connectionString As String = SchedulerCon.ConnectionString
            Dim dbName As String = ""
            ' The "Initial Catalog=" test is case-sensitive; if it fails, the string is split
            ' case-insensitively on "Database=" instead. For "Data Source=srv;Initial
            ' Catalog=Cal;Integrated Security=SSPI", element 1 is "Cal;Integrated Security=SSPI".
            Dim sqlArray() As String = If(connectionString.Contains("Initial Catalog="), Split(connectionString, "Initial Catalog=", , vbTextCompare), Split(connectionString, "Database=", , vbTextCompare))
            If sqlArray.Length > 1 Then
                Dim dbArray() As String = sqlArray(1).Split(";")
                ' A name is taken only when a ';' follows it, so "...;Initial Catalog=Cal" with
                ' the catalog last leaves dbName empty and the method returns False.
                If dbArray.Length > 1 Then dbName = dbArray(0)
            End If
            If dbName <> "" Then
                ' Only the name is removed, leaving "Initial Catalog=" empty, so the login
                ' connects to its default database and the lookup works even though the target
                ' database is missing.
                Conn.ConnectionString = If(connectionString.Contains("Initial Catalog="), connectionString.Replace($"Initial Catalog={dbName}", "Initial Catalog="), connectionString.Replace($"Database={dbName}", "Database="))
                Conn.Open()
                Dim strSQLCommand As String = "SELECT * FROM master.dbo.sysdatabases WHERE name = @name"
                Dim sqlCmd As New SqlCommand(strSQLCommand, Conn)
                sqlCmd.Parameters.AddWithValue("@name", dbName)
                Dim da As New SqlDataAdapter
                da.SelectCommand = sqlCmd
                Dim dt As New DataTable
                sqlCmd.CommandTimeout = 0
                da.Fill(dt)
                Conn.Close()
                Conn.Dispose()
                ' No matching row in sysdatabases means the database is absent, so True here
                ' signals that CreateDB is needed.
                If dt.Rows.Count = 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error Checking for Calendar DB. " & ex.Message, False, , "Error", 15267, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the same inverted sense as CheckForDB: True means no Appointments table was found, and
    ''' False means it exists or the check failed.
    ''' </summary>
    Public Function CheckForTables() As Boolean
        Try
            WriteLog(ProcessID, "", "Checking for Calendar Tables.", False, , "Info", 15372, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim Conn As New SqlConnection
            Conn.ConnectionString = SchedulerCon.Connection.ConnectionString
            Conn.Open()
            ' GetSchema("Tables") restrictions are, in order, catalog, schema, table name and
            ' table type. Nothing means any, so this matches Appointments in any schema of the
            ' connected database.
            Dim listTables() As String = {Nothing, Nothing, "Appointments"}
            Dim dtblFields As System.Data.DataTable = Conn.GetSchema("Tables", listTables)
            Conn.Close()
            Conn.Dispose()
            If dtblFields.Rows.Count = 0 Then
                Return True
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error Checking for Calendar Tables. " & ex.Message, False, , "Error", 15267, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Closes and disposes the shared connection. Any error is logged, not thrown.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            SchedulerCon.Connection.Close()
            SchedulerCon.Connection.Dispose()
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error closing Calendar Connection. " & ex.Message, False, , "Error", 15268, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Parses the database name the same way CheckForDB does and connects with the catalog left
    ''' empty, since the database does not exist yet. When CheckForDB has returned True, that same
    ''' parse has already yielded a non-empty name.
    ''' </summary>
    Public Sub CreateDB()
        Try
            WriteLog(ProcessID, "", "Creating Calendar DB.", False, , "Info", 15373, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim Conn As New SqlConnection
            Dim connectionString As String = SchedulerCon.ConnectionString
            Dim dbName As String = ""
            Dim sqlArray() As String = If(connectionString.Contains("Initial Catalog="), Split(connectionString, "Initial Catalog=", , vbTextCompare), Split(connectionString, "Database=", , vbTextCompare))
            If sqlArray.Length > 1 Then
                Dim dbArray() As String = sqlArray(1).Split(";")
                If dbArray.Length > 1 Then dbName = dbArray(0)
            End If
            Conn.ConnectionString = If(connectionString.Contains("Initial Catalog="), connectionString.Replace($"Initial Catalog={dbName}", "Initial Catalog="), connectionString.Replace($"Database={dbName}", "Database="))
            Conn.Open()
            ' Square brackets quote the name as an identifier, and doubling any "]" keeps it
            ' inside the quotes, so "a]b" becomes "[a]]b]".
            Dim sqlCreateDBQuery As String = "CREATE DATABASE [" & dbName.Replace("]", "]]") & "]"
            Try
                Dim sqlCmd As New SqlCommand(sqlCreateDBQuery, Conn)

                sqlCmd.CommandTimeout = 0
                sqlCmd.ExecuteNonQuery()
            Finally
                Conn.Close()
                Conn.Dispose()
            End Try
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error Creating Calendar DB. " & ex.Message, False, , "Error", 15269, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other methods here, this has no Try, so failures reach the caller. It connects
    ''' with the full connection string including the catalog, so CreateDB must have run first.
    ''' UniqueID is the identity key that the RowUpdated handler reads back, and the varbinary
    ''' DataField columns hold the byte output of SetCustomField.
    ''' </summary>
    Public Sub CreateTables()
        WriteLog(ProcessID, "", "Creating Calendar Tables.", False, , "Info", 15374, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        Dim Conn As New SqlConnection
        Conn.ConnectionString = SchedulerCon.ConnectionString
        Conn.Open()
        Dim sqlCreateTableAppointemnt As New SqlCommand("CREATE TABLE [dbo].[Appointments] (
                [UniqueID] [int] IDENTITY (1, 1) NOT NULL,
                [Type] [int] NULL,
                [StartDate] [datetime] NULL,
                [EndDate] [datetime] NULL,
                [QueryStartDate] [datetime] NULL,
                [QueryEndDate] [datetime] NULL,
                [AllDay] [bit] NULL,
                [Subject] [nvarchar] (250) NULL,
                [Location] [nvarchar] (250) NULL,
                [Description] [nvarchar](max) NULL,
                [Status] [int] NULL,
                [Label] [int] NULL,
                [ResourceID] [int] NULL,
                [ResourceIDs] [nvarchar](max) NULL,
                [ReminderInfo] [nvarchar](max) NULL,
                [RecurrenceInfo] [nvarchar](max) NULL,
                [TimeZoneId] [nvarchar](max) NULL,
                [DataFieldOne] [nvarchar](max) NULL, 
                [DataFieldTwo] [varbinary](max) NULL, 
                [DataFieldThree] [nvarchar](max) NULL, 
                [DataFieldFour] [varbinary](max) NULL, 
                [DataFieldFive] [varbinary](max) NULL, 
                [DataFieldSix] [varbinary](max) NULL, 
                [DataFieldSeven] [varbinary](max) NULL, 
        CONSTRAINT [PK_Appointments] PRIMARY KEY CLUSTERED
        (
                [UniqueID] ASC
        )
        ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]", Conn)

        sqlCreateTableAppointemnt.CommandTimeout = 0
        sqlCreateTableAppointemnt.ExecuteNonQuery()
        Conn.Close()
        Conn.Dispose()
    End Sub

    ''' <summary>
    ''' Loads "&lt;ProfilesDirectory&gt;Scheduler_Connections\&lt;Name&gt;.vdmsp". Keys not listed
    ''' below are ignored, and Option Compare Text makes the key match case-insensitive. Each value
    ''' is decoded with a key built from Environment.MachineName, the same key SaveCon used, so the
    ''' machine name must match for the values to come back.
    ''' </summary>
    Public Sub ReadCon(Name As String)
        Try
            WriteLog(ProcessID, "", "Reading Calendar Connection.", False, , "Info", 15375, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            SchedulerCon = New SchedulerConnectionModel
            Dim strStats() As String = IO.File.ReadAllLines(VDMSettings.ProfilesDirectory & "Scheduler_Connections\" & Name & ".vdmsp")
            Dim SystemName As String = Environment.MachineName
            Dim ConVersion As New Version("0.0.0.0")
            For i = 0 To strStats.Count - 1
                ' A line "!!Server!!abc" splits into "", "Server" and "abc", so the key is index 1
                ' and the value index 2. A line without "!!" has no index 1, which throws and ends
                ' the read at the outer Catch.
                Dim currentLine() As String = Split(strStats(i), "!!", , vbTextCompare)
                Select Case currentLine(1)
                    Case "Version"
                        Try
                            ConVersion = New Version(currentLine(2))
                        Catch : End Try
                    Case "Server"
                        SchedulerCon.Server = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "Database"
                        SchedulerCon.Database = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "DatabaseLoginUserName"
                        SchedulerCon.UserName = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "DatabaseLoginPassword"
                        SchedulerCon.Password = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "TrustedConnection"
                        ' The decoded text, such as "True", becomes a Boolean through VB's
                        ' implicit conversion.
                        SchedulerCon.Trusted = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "TLSSSL"
                        SchedulerCon.TLSSSL = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "Encrypted"
                        SchedulerCon.Encrypted = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                    Case "TrustServerCertificate"
                        SchedulerCon.TrustServerCertificate = DecodeItem(currentLine(2), SystemName & "-PLACEHOLDER_KEY")
                End Select
            Next
            ' Transitioning from a restsharp dependent model to a SQL based one, TrustServerCertificate & Encrypted are new fields. We default them to true for older versions
            ' 2026.1.16 is the version of the last RestSharp based model, so we check the min version here
            If ConVersion < New Version("2026.1.16.0") Then
                ' These override whatever the file held, so a profile with no readable Version
                ' line always ends up with both flags True.
                SchedulerCon.TrustServerCertificate = True
                SchedulerCon.Encrypted = True
            End If
            ' If the user has entered a port into the server field, the port needs to be stripped out of the database address
            If SchedulerCon.Server.Contains(",") Then
                ' A stored server such as "db01,1433" becomes Server "db01" and Port "1433".
                Dim splitServer() As String = Split(SchedulerCon.Server, ",", , vbTextCompare)
                If splitServer.Count > 1 Then
                    SchedulerCon.Server = splitServer(0)
                    SchedulerCon.Port = splitServer(1)
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error reading Scheduler connection. " & ex.Message, False, , "Error", 15273, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub


    ''' <summary>
    ''' Writes each setting as a "!!Key!!value" line that ReadCon can parse back, with the Version
    ''' line feeding ReadCon's version check. With a non-empty Name the path is built from the
    ''' profiles folder. Otherwise a save dialog supplies it, and cancelling leaves FileName empty
    ''' so nothing is written.
    ''' </summary>
    Public Sub SaveCon(Name As String)
        Try
            WriteLog(ProcessID, "", "Saving Calendar Connection.", False, , "Info", 15376, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim SystemName As String = Environment.MachineName
            If Name <> "" Then
                Name = VDMSettings.ProfilesDirectory & "Scheduler_Connections\" & Name & ".vdmsp"
            Else
                Dim dialog As New SaveFileDialog
                ' The folder is created only in the dialog branch, so a named save needs
                ' Scheduler_Connections to exist already; otherwise the StreamWriter throws and
                ' the error is logged.
                If Directory.Exists(VDMSettings.ProfilesDirectory & "Scheduler_Connections") = False Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "Scheduler_Connections")
                dialog.InitialDirectory = VDMSettings.ProfilesDirectory & "Scheduler_Connections"
                dialog.Filter = "Scheduler Profiles (*.vdmsp)|*.vdmsp"
                dialog.ShowDialog()
                Name = dialog.FileName
            End If
            If Name <> "" Then
                ' Remove leading and trailing whitespace
                Name = Name.Trim()

                ' The StreamWriter replaces any existing file of that name, and the Finally closes
                ' it even if a write fails part way.
                Dim writer As New StreamWriter(Name)
                Try
                    writer.Write("!!Version!!" & AppVersion().ToString & ControlChars.NewLine)
                    writer.Write("!!Server!!" & EncodeItem(SchedulerCon.Server, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!Database!!" & EncodeItem(SchedulerCon.Database, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!DatabaseLoginUserName!!" & EncodeItem(SchedulerCon.UserName, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!DatabaseLoginPassword!!" & EncodeItem(SchedulerCon.Password, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    ' Boolean settings are passed as text, for example "True", which ReadCon turns
                    ' back into a Boolean after decoding.
                    writer.Write("!!TrustedConnection!!" & EncodeItem(SchedulerCon.Trusted, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!TLSSSL!!" & EncodeItem(SchedulerCon.TLSSSL, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!Encrypted!!" & EncodeItem(SchedulerCon.Encrypted, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                    writer.Write("!!TrustServerCertificate!!" & EncodeItem(SchedulerCon.TrustServerCertificate, SystemName & "-PLACEHOLDER_KEY") & ControlChars.NewLine)
                Finally
                    writer.Close()
                End Try
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error saving Scheduler Connection. " & ex.Message, False, , "Error", 15272, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new Simple3Des for each call with the given password and returns what its
    ''' DecryptData produces.
    ''' </summary>
    Private Function DecodeItem(ByVal CipherText As String, ByVal Password As String) As String
        Dim objCrypt As New Simple3Des(Password)
        Return objCrypt.DecryptData(CipherText)
    End Function

    ''' <summary>
    ''' Mirrors DecodeItem with EncryptData, and returns the result as Object, which the callers
    ''' join into the line text.
    ''' </summary>
    Private Function EncodeItem(ByVal PlainText As String, ByVal Password As String) As Object
        Dim objCrypt As New Simple3Des(Password)
        Return objCrypt.EncryptData(PlainText)
    End Function

End Class
