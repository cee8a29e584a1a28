' Manages the scheduler's SQL Server storage: connection profiles, the appointments table and the
' DataSet the scheduler edits. A profile is read from or written to an encrypted .par file by
' ReadCon and SaveCon. LoadConnection turns the profile into a connection string and, when asked,
' opens the connection and builds AppointmentAdaptor with its RowUpdated handler. LoadData then
' fills SchedulerData, BuildCommands derives the insert, update and delete commands, and
' Row_Updated copies each new identity back into the inserted row. CheckForDB, CreateDB,
' CheckForTables and CreateTables prepare the database, while ReadCustomField and SetCustomField
' convert custom field objects to and from bytes, restricted on read by CustomFieldBinder. Most
' methods catch exceptions and log them through ErrorHandler, so callers usually see a failure
' only in the log and in state left unset.
Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Namespace VDM
Public Class SchedulerModel
    ''' <summary>
    ''' Holds the active profile and its live connection. SetCon, LoadConnection and ReadCon each
    ''' replace it with a new model, dropping whatever the old one held.
    ''' </summary>
    Public Property SchedulerCon As SchedulerConnectionModel
    Public Property AppointmentAdaptor As SqlDataAdapter
    Public Property ResourceAdaptor
    ''' <summary>
    ''' Rebuilt as a new DataSet on every LoadData, so references held elsewhere to the previous one
    ''' do not see later loads.
    ''' </summary>
    Public Property SchedulerData As DataSet
    ''' <summary>
    ''' Set to the current time when LoadData starts, before the fill runs, so it marks when the
    ''' last load began rather than when it finished.
    ''' </summary>
    Private AppointmentAdaptor_LLD_DT_SECS As Date
    ''' <summary>
    ''' Reverses SetCustomField. When SQL storage is on, value must be the byte array that method
    ''' produced: it is written into a memory stream, rewound and deserialized through
    ''' CustomFieldBinder, so only the types that binder accepts come back. Without SQL storage the
    ''' object is returned as is. If value is not a byte array, or the binder refuses a type, the
    ''' exception is logged and the raw value is returned unchanged.
    ''' </summary>
    Function ReadCustomField(value As Object) As Object
        'Object returned from the DB read in the standard Scheduler code implemented for VDM database Storage
        Try
            If value Is Nothing Then
                Return value
            End If
            If Runvars.SchedulerUseSQL Then


                Dim memory As MemoryStream = New MemoryStream()
                Dim formatter As BinaryFormatter = New BinaryFormatter() With {.Binder = New CustomFieldBinder()}

                'Deserialization
                Using memory
                    ' value is typed Object, so Length is resolved at run time. The CType throws
                    ' for anything other than a Byte array, which lands in the Catch.
                    memory.Write(CType(value, Byte()), 0, value.Length)
                    ' The stream is rewound after writing; otherwise Deserialize would start at
                    ' the end of the stream and fail.
                    memory.Position = 0
                    ' The Using block still disposes the stream on this Return.
                    Return formatter.Deserialize(memory)
                End Using
            Else
                Return value
            End If
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Custom Field Error: " & ex.Message, False, "", "Error", 15366, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
        'just in case no object was processed above return object simply
        Return value
    End Function
    ''' <summary>
    ''' Serializes value with BinaryFormatter into a byte array when SQL storage is on, or passes it
    ''' through otherwise. The type must be serializable. On failure the error is logged and the
    ''' original object is returned unconverted, so callers may receive either form.
    ''' </summary>
    Function SetCustomField(value As Object) As Object
        'Object put to the DB write by the standard Scheduler code implemented for VDM database Storage
        Try
            If value Is Nothing Then
                Return value
            End If
            If Runvars.SchedulerUseSQL Then

                'Convert object to byte array
                Dim memory As MemoryStream = New MemoryStream()
                Dim formatter As BinaryFormatter = New BinaryFormatter()

                'Serialization
                Using memory
                    formatter.Serialize(memory, (value))
                    ' ToArray copies the whole buffer regardless of the current position, so no
                    ' rewind is needed.
                    Return memory.ToArray()
                End Using
            Else
                Return value
            End If

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Custom Field Error: " & ex.Message, False, "", "Error", 15366, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
        'Just in case no object was processed above just return object simply
        Return value
    End Function
 
    ''' <summary>
    ''' Builds the connection string from the profile, opens the connection and leaves it open, then
    ''' creates AppointmentAdaptor selecting every column of the appointments table and attaches
    ''' Row_Updated. Each call makes a new adapter, so the handler is attached once per adapter. If
    ''' opening fails, the Catch skips adapter creation and AppointmentAdaptor keeps its previous
    ''' value.
    ''' </summary>
    Private Sub OpenConnection_SQL()
        'Sets and opens an SQL Connection
        SchedulerCon.Connection = New SqlConnection
        ErrorHandler(LogFile, "", "Started Connection Open", False, "", "Info", 15377, Connections.ReturnConnection(Connections.SelectedConnection))
        Try
            If SchedulerCon.Trusted Then
                ' For example, server srv with database Sched, trusted and encrypted, gives Data
                ' Source=srv;Initial Catalog=Sched;Trusted_Connection=True;Encrypt=Yes.
                conString = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";Trusted_Connection=True"
            Else
                ' The builder escapes values that contain separators such as semicolons. Its
                ' output has no trailing semicolon, so the extra keys below are appended with a
                ' leading one.
                conString = (New SqlConnectionStringBuilder With {.UserID = SchedulerCon.UserName, .Password = SchedulerCon.Password, .InitialCatalog = SchedulerCon.Database, .DataSource = SchedulerCon.Server}).ConnectionString
            End If
            If SchedulerCon.Encrypted Then conString += ";Encrypt=Yes"
            If SchedulerCon.TrustServerCertificate Then conString += ";TrustServerCertificate=Yes"
            SchedulerCon.ConnectionString = conString

            SchedulerCon.Connection.ConnectionString = conString

            SchedulerCon.Connection.Open()
            ErrorHandler(LogFile, LogUser, "Opened Connection to " & SchedulerCon.Database & " Database.", False, "Connection", "Connected", 1, Connections.ReturnConnection(Connections.SelectedConnection))
            ' Select * lets SqlCommandBuilder in BuildCommands derive insert, update and delete
            ' from the same column list.
            AppointmentAdaptor = New SqlDataAdapter("Select * From " & SchedulerCon.AppointmentsTable,
                   CType(SchedulerCon.Connection, SqlConnection))
            ' Attached so that rows inserted through the adapter receive their new key; see
            ' Row_Updated.
            AddHandler AppointmentAdaptor.RowUpdated, AddressOf Row_Updated
        Catch ex As Exception
            ErrorHandler(LogFile, LogUser, "Connection Error: " & ex.Message, False, "Connection Failed", "Error", 2, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same connection string as OpenConnection_SQL but neither opens the connection nor
    ''' creates an adapter. LoadData and BuildCommands after this path therefore use whatever
    ''' AppointmentAdaptor already existed.
    ''' </summary>
    Private Sub CloseConnection_SQL()
        'Sets the Sql Connection without opening it
        SchedulerCon.Connection = New SqlConnection
        Try
            If SchedulerCon.Trusted Then
                conString = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";Trusted_Connection=True"
            Else
                conString = (New SqlConnectionStringBuilder With {.UserID = SchedulerCon.UserName, .Password = SchedulerCon.Password, .InitialCatalog = SchedulerCon.Database, .DataSource = SchedulerCon.Server}).ConnectionString
            End If
            If SchedulerCon.Encrypted Then
                conString += ";Encrypt=Yes"
            End If
            If SchedulerCon.TrustServerCertificate Then
                conString += ";TrustServerCertificate=Yes"
            End If
            SchedulerCon.ConnectionString = conString
            SchedulerCon.Connection.ConnectionString = conString

        Catch ex As Exception
            ErrorHandler(LogFile, LogUser, "Connection Error: " & ex.Message, False, "Connection Failed", "Error", 2, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Builds a profile from explicit values rather than from a file. With a port, the connection
    ''' string uses server,port while the stored Server keeps server:port, the form ReadCon later
    ''' splits apart. For example, sql1 and 1433 give Data Source=sql1,1433 but Server=sql1:1433.
    ''' Any exception is swallowed without logging.
    ''' </summary>
    Sub SetCon(Server As String, Database As String, Trusted As Boolean, UserName As String, Password As String, Port As String, TLS As Boolean, Encrypt As Boolean, TrustCert As Boolean)
        'Sets a new Connection
        SchedulerCon = New SchedulerConnectionModel
        Try
            Dim DataSource As String = Server
            If Port <> "" Then
                DataSource = Server & "," & Port
                Server = Server & ":" & Port
            End If
            If Trusted Then
                conString = "Data Source=" & DataSource & ";Initial Catalog=" & Database & ";Trusted_Connection=True"
            Else
                conString = (New SqlConnectionStringBuilder With {.UserID = UserName, .Password = Password, .InitialCatalog = Database, .DataSource = DataSource}).ConnectionString
            End If
            If Encrypt Then conString += ";Encrypt=Yes"
            If TrustCert Then conString += ";TrustServerCertificate=Yes"
            SchedulerCon.Server = Server
            SchedulerCon.Database = Database
            SchedulerCon.Trusted = Trusted
            SchedulerCon.UserName = UserName
            SchedulerCon.Password = Password
            SchedulerCon.Encrypted = Encrypt
            SchedulerCon.TrustServerCertificate = TrustCert
            SchedulerCon.ConnectionString = conString
            SchedulerCon.Connection.ConnectionString = conString

        Catch ex As Exception

        End Try
    End Sub
    Private Sub Row_Updated(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        Try
            If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
                Dim RecordID As Integer = 0
                Using cmd As New SqlCommand("SELECT CAST(@@IDENTITY AS int)", CType(SchedulerCon.Connection, SqlConnection))
                    ' Convert.ToInt32 of a DBNull throws; the Catch logs it and leaves the row's
                    ' key columns as they were.
                    RecordID = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                e.Row("LLD_N_CLND_LOG_PK") = RecordID
                e.Row("LLD_N_PK") = RecordID
            End If
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Updating Row: " & ex.Message, False, "", "Error", 15365, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Requires the AppointmentAdaptor created by OpenConnection_SQL. Replaces SchedulerData with a
    ''' fresh DataSet and fills a table named after SchedulerCon.AppointmentsTable, so callers must
    ''' look the table up by that name.
    ''' </summary>
    Sub LoadData(SkipCheck As Boolean)
        'Loads the Scheduler Data into a table
        Try

            ErrorHandler(LogFile, "", "Loading Scheduler Data", False, "", "Info", 15367, Connections.ReturnConnection(Connections.SelectedConnection))
            AppointmentAdaptor_LLD_DT_SECS = Date.Now
            ' Because the connection is opened explicitly, Fill does not close it on its own; the
            ' Finally closes it whether or not the fill succeeds.
            SchedulerCon.Connection.Open()
            SchedulerData = New DataSet
            Dim count As Integer
            Try
                count = AppointmentAdaptor.Fill(SchedulerData, SchedulerCon.AppointmentsTable)
            Finally
                SchedulerCon.Connection.Close()
            End Try


        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Loading Data: " & ex.Message, False, "", "Error", 15265, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' SqlCommandBuilder generates the commands from the adapter's select and the table's key
    ''' metadata. Update and delete generation needs a primary key or unique column in the
    ''' appointments table; otherwise the Get call throws and the Catch logs it. Assigning the
    ''' generated commands to the adapter means DataAdapter.Update uses them for every later save.
    ''' </summary>
    Sub BuildCommands()
        'Creates the SQL commands
        Try
            ErrorHandler(LogFile, "", "Building Command", False, "", "Info", 15368, Connections.ReturnConnection(Connections.SelectedConnection))
            Dim sqlBuilder As New SqlCommandBuilder(AppointmentAdaptor)
            AppointmentAdaptor.InsertCommand = sqlBuilder.GetInsertCommand()
            AppointmentAdaptor.DeleteCommand = sqlBuilder.GetDeleteCommand()
            AppointmentAdaptor.UpdateCommand = sqlBuilder.GetUpdateCommand()

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Setting Commands: " & ex.Message, False, "", "Error", 15266, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' ReadCon replaces SchedulerCon with a new model, so Name is assigned after it; a name set
    ''' earlier would be lost. OpenConnection True opens the connection and creates the adapter that
    ''' LoadData and BuildCommands need, while False only prepares the connection string.
    ''' </summary>
    Sub LoadConnection(Name As String, OpenConnection As Boolean)
        'Loads a Scheduler Connection Profile
        Try
            ErrorHandler(LogFile, "", "Loading Connection", False, "", "Info", 15369, Connections.ReturnConnection(Connections.SelectedConnection))
            SchedulerCon = New SchedulerConnectionModel
            ReadCon(Name)
            SchedulerCon.Name = Name
            If OpenConnection Then
                OpenConnection_SQL()
            Else
                CloseConnection_SQL()
            End If

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Loading Connection: " & ex.Message, False, "", "Error", 15270, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    Sub ClearAllAppointments()
        'Deletes all Scheduler Appointments
        Try
            ErrorHandler(LogFile, "", "Clearing all Appointments", False, "", "Info", 15370, Connections.ReturnConnection(Connections.SelectedConnection))
            SchedulerCon.Connection.Open()
            Try
                ' Removes every row in one statement, bypassing SchedulerData; the in-memory table
                ' keeps its rows until LoadData runs again.
                Using DropCommand As New SqlCommand("DELETE FROM " & SchedulerCon.AppointmentsTable, CType(SchedulerCon.Connection, SqlConnection))
                    ' A timeout of 0 lets the delete run without a time limit, however large the
                    ' table is.
                    DropCommand.CommandTimeout = 0
                    Dim count As Integer
                    count = DropCommand.ExecuteNonQuery()
                End Using
            Finally
                SchedulerCon.Connection.Close()
            End Try
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Clearing Appointments: " & ex.Message, False, "", "Error", 15271, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the server reports no database with the profile's catalog name,
    ''' meaning the database is missing. If the name is found, cannot be parsed, or an error occurs,
    ''' the function falls through and returns the default False.
    ''' </summary>
    Function CheckForDB() As Boolean
        'Checks if the DB Exists
        Try
            ErrorHandler(LogFile, "", "Checking for database", False, "", "Info", 15371, Connections.ReturnConnection(Connections.SelectedConnection))
            Dim connection As New SqlConnection()
            Dim connectionString As String = SchedulerCon.ConnectionString
            Dim databaseName As String = ""

            Dim splitParts As String()
            If Not connectionString.Contains("User ID=") Then
                splitParts = Split(connectionString, "Initial Catalog=")
            Else
                splitParts = Split(connectionString, "Initial Catalog=")
            End If

            ' The catalog name is taken from between Initial Catalog= and the next semicolon. For
            ' example, Data Source=srv;Initial Catalog=Sched;Trusted_Connection=True yields Sched.
            ' If nothing follows the name, split2 has one part and databaseName stays empty, so no
            ' lookup runs.
            If (splitParts.Length > 1) Then
                Dim split2 = splitParts(1).Split(";")
                If (split2.Length > 1) Then
                    databaseName = split2(0)
                End If
            End If

            If databaseName <> "" Then
                If connectionString.Contains("User ID=") Then
                    ' Removing the catalog key connects to the server's default database, which
                    ' works even when the target database does not exist yet.
                    connection.ConnectionString = connectionString.Replace(String.Format("Initial Catalog={0};", databaseName), "")
                Else
                    connection.ConnectionString = connectionString.Replace(String.Format("Initial Catalog={0};", databaseName), "")
                End If

                connection.Open()

                Dim query As String
                query = "select name, dbid from sys.sysdatabases where name = @name"
                Dim command As New SqlCommand(query, connection)
                ' The name is passed as a parameter, so the lookup needs no quoting.
                command.Parameters.AddWithValue("@name", databaseName)
                Dim adapter As New SqlDataAdapter()
                adapter.SelectCommand = command

                Dim table As New DataTable()
                command.CommandTimeout = 0
                adapter.Fill(table)
                connection.Close()
                connection.Dispose()

                If (table.Rows.Count() = 0) Then
                    Return True
                End If
            End If

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Checking Database: " & ex.Message, False, "", "Error", 15267, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Function
    ''' <summary>
    ''' Looks up the appointments table through the schema API in the profile's own catalog. Returns
    ''' True only when no such table exists, and the default False when it does or when an error
    ''' occurs.
    ''' </summary>
    Function CheckForTables() As Boolean
        'checks if the tables exist
        Try
            ErrorHandler(LogFile, "", "Checking for table: " & SchedulerCon.AppointmentsTable, False, "", "Info", 15372, Connections.ReturnConnection(Connections.SelectedConnection))
            Dim connection As New SqlConnection()
            connection.ConnectionString = SchedulerCon.Connection.ConnectionString
            connection.Open()

            ' Restrictions are given in the order catalog, schema, table. Nothing leaves catalog
            ' and schema open, so a table of that name under any schema counts.
            Dim table = connection.GetSchema("Tables", New String() {Nothing, Nothing, SchedulerCon.AppointmentsTable})
            connection.Close()
            connection.Dispose()
            If (table.Rows.Count() = 0) Then
                Return True
            End If
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Checking Tables: " & ex.Message, False, "", "Error", 15267, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Function
    ''' <summary>
    ''' Disposes the connection after closing it. LoadConnection creates a new connection object
    ''' before one can be opened again.
    ''' </summary>
    Sub CloseConnection()
        'Closes the Connection
        Try
            SchedulerCon.Connection.Close()
            SchedulerCon.Connection.Dispose()
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Closing Connection: " & ex.Message, False, "", "Error", 15268, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try

    End Sub
    ''' <summary>
    ''' Creates the profile's database by connecting without its catalog, parsed the same way as in
    ''' CheckForDB, and then issuing CREATE DATABASE.
    ''' </summary>
    Sub CreateDB()
        Try
            'Creates the DB
            ErrorHandler(LogFile, "", "Creating Database", False, "", "Info", 15373, Connections.ReturnConnection(Connections.SelectedConnection))
            Dim connection As New SqlConnection()
            Dim connectionString As String = SchedulerCon.ConnectionString
            Dim databaseName As String = ""

            Dim splitParts As String() = If(connectionString.Contains("User ID="), Split(connectionString, "Initial Catalog="), Split(connectionString, "Initial Catalog="))
            Dim command As SqlCommand

            If (splitParts.Length > 1) Then
                Dim split2 = splitParts(1).Split(";")
                If (split2.Length > 1) Then
                    databaseName = split2(0)
                End If
            End If

            If connectionString.Contains("User ID=") Then
                connection.ConnectionString = connectionString.Replace(String.Format("Initial Catalog={0};", databaseName), "")
            Else
                connection.ConnectionString = connectionString.Replace(String.Format("Initial Catalog={0};", databaseName), "")
            End If
            connection.Open()
            Try
                ' The name is bracket-quoted with any ] doubled, so a name containing ] stays one
                ' identifier; for example, a]b becomes [a]]b].
                command = New SqlCommand(String.Format("CREATE DATABASE [{0}]", databaseName.Replace("]", "]]")), connection)
                command.CommandTimeout = 0
                command.ExecuteNonQuery()
            Finally
                connection.Close()
                connection.Dispose()
            End Try
        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Creating: " & ex.Message, False, "", "Error", 15269, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub



    ''' <summary>
    ''' Runs Tables.AppointmentTableSQL against the profile's catalog, so that database must already
    ''' exist; CreateDB creates it. Unlike the other methods it has no Try, so any failure reaches
    ''' the caller.
    ''' </summary>
    Sub CreateTables()


        ErrorHandler(LogFile, "", "Creating " & SchedulerCon.AppointmentsTable & " Table", False, "", "Info", 15374, Connections.ReturnConnection(Connections.SelectedConnection))
        'creates the tables
        Dim connection As New SqlConnection
        connection.ConnectionString = SchedulerCon.ConnectionString
        connection.Open()

        Dim command1 As New SqlCommand(Tables.AppointmentTableSQL, connection)
        command1.CommandTimeout = 0
        command1.ExecuteNonQuery()

        connection.Close()
        connection.Dispose()
    End Sub
    ''' <summary>
    ''' Fills a fresh SchedulerCon from the profile file. Each line is split on c; the first part
    ''' selects the field and the second part is decrypted with a key made from the machine name
    ''' plus a fixed suffix. Keys must match those SaveCon writes, spelled exactly as they stand.
    ''' Unknown keys are ignored, and a missing key leaves that field at its default. A matching key
    ''' with no second part throws and stops the reading of the remaining lines.
    ''' </summary>
    Sub ReadCon(Name As String)
        'Reads a Scheduler Connection Profile
        Try
            ErrorHandler(LogFile, "", "Reading and Creating connection", False, "", "Info", 15375, Connections.ReturnConnection(Connections.SelectedConnection))
            SchedulerCon = New SchedulerConnectionModel

            Dim sr As String()

            ' Read the file

            sr = File.ReadAllLines(Runvars.ProfilesDirectory & Sl & Name & ".par")

            Dim PC As String = Environment.MachineName
            For i As Integer = 0 To sr.Count - 1
                Dim Tmp1 As String()

                Tmp1 = Split(sr(i), c)
                ' Option Compare Text makes these Case labels, like the other = and <> string
                ' tests in this class, match regardless of case.
                Select Case Tmp1(0)
                    Case "Server"
                        SchedulerCon.Server = decp(Tmp1(1), PC & "assword")
                    Case "Database"
                        SchedulerCon.Database = decp(Tmp1(1), PC & "assword")
                    Case "UserName"
                        SchedulerCon.UserName = decp(Tmp1(1), PC & "assword")
                    Case "Password"
                        SchedulerCon.Password = decp(Tmp1(1), PC & "assword")
                    Case "Truste5"
                        ' Booleans are written in their text form, such as True, and the decrypted
                        ' string converts back implicitly.
                        SchedulerCon.Trusted = decp(Tmp1(1), PC & "assword")
                    Case "TLSSSL"
                        SchedulerCon.TLSSSL = decp(Tmp1(1), PC & "assword")
                    Case "Encr3pt"
                        SchedulerCon.Encrypted = decp(Tmp1(1), PC & "assword")
                    Case "TustServerCert"
                        SchedulerCon.TrustServerCertificate = decp(Tmp1(1), PC & "assword")

                End Select
            Next i

            ' SetCon stores server and port as server:port, so the value is split here; for
            ' example, sql1:1433 gives Server sql1 and Port 1433.
            If SchedulerCon.Server.Contains(":") Then
                Dim Servers As String() = Split(SchedulerCon.Server, ":")

                If Servers.Count > 1 Then
                    SchedulerCon.Server = Servers(0)
                    SchedulerCon.Port = Servers(1)
                End If
            End If

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Reading Connection: " & ex.Message, False, "", "Error", 15273, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    Sub SaveCon(Name As String)
        'Saves a Scheduler Connection
        'When the name is "", then the user will be prompted to save the file manually
        ''name is used when a profile is changed by the startup, we want to be able to save it automatically
        Try

            ErrorHandler(LogFile, "", "Saving Connection", False, "", "Info", 15376, Connections.ReturnConnection(Connections.SelectedConnection))

            Dim PC As String = Environment.MachineName
            ' A given name maps to the same path ReadCon reads. An empty name shows a save dialog
            ' rooted in a profiles subfolder, which is created first if absent.
            If Name <> "" Then
                Name = Runvars.ProfilesDirectory & Sl & Name & ".par"
            Else
                Dim dlg As New SaveFileDialog()
                If Not Directory.Exists(Runvars.ProfilesDirectory & "\profiles") Then
                    Dim di = Directory.CreateDirectory(Runvars.ProfilesDirectory & "\profiles")
                End If
                dlg.InitialDirectory = Runvars.ProfilesDirectory & "\profiles"
                dlg.Filter = "Param files (*.par)|*.par"
                ' The dialog result is not inspected. On cancel FileName stays empty, and the
                ' check below then writes nothing.
                Select Case dlg.ShowDialog()

                End Select
                Name = dlg.FileName
            End If
            If Name <> "" Then
                Name = Name.Trim
                ' StreamWriter replaces any existing file, so each save rewrites the whole
                ' profile. The Finally closes the writer even if encryption fails partway.
                Dim sw = New StreamWriter(Name)
                Try
                    ' The write order does not matter to ReadCon, which matches lines by key.
                    sw.Write("Server" & c & encp(SchedulerCon.Server, PC & "assword") & nl)
                    sw.Write("Database" & c & encp(SchedulerCon.Database, PC & "assword") & nl)
                    sw.Write("UserName" & c & encp(SchedulerCon.UserName, PC & "assword") & nl)
                    sw.Write("Password" & c & encp(SchedulerCon.Password, PC & "assword") & nl)
                    sw.Write("Truste5" & c & encp(SchedulerCon.Trusted, PC & "assword") & nl)
                    sw.Write("TLSSSL" & c & encp(SchedulerCon.TLSSSL, PC & "assword") & nl)
                    sw.Write("Encr3pt" & c & encp(SchedulerCon.Encrypted, PC & "assword") & nl)
                    sw.Write("TustServerCert" & c & encp(SchedulerCon.TrustServerCertificate, PC & "assword") & nl)
                Finally
                    sw.Close()
                End Try
            End If

        Catch ex As Exception
            ErrorHandler(LogFile, "", "Error Saving Connection: " & ex.Message, False, "", "Error", 15272, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new Simple3Des with the given key on each call. Both callers derive the key from
    ''' Environment.MachineName, so SaveCon and ReadCon use the same key only on a machine of the
    ''' same name.
    ''' </summary>
    Private Function decp(ByVal cipherText As String, ByVal cpass As String) As String
        Dim des As New Simple3Des(cpass)

        ' Decrypt the data
        Dim plainString As String = des.DecryptData(cipherText)
        Return plainString
    End Function
    ''' <summary>
    ''' Returns Object because no return type is declared. Boolean arguments arrive converted to
    ''' text such as True.
    ''' </summary>
    Private Function encp(plainString As String, ByVal cpass As String)
        Dim des As New Simple3Des(cpass)

        ' Encrypt the data
        Dim cipherText As String = des.EncryptData(plainString)

        Return cipherText
    End Function

End Class
' Custom fields hold only the scalars, strings, dates and lists the program writes; any other stored type is refused.
Friend Class CustomFieldBinder
    Inherits Runtime.Serialization.SerializationBinder
    ''' <summary>
    ''' BinaryFormatter calls this for each type in the stream. Type.GetType yields Nothing for
    ''' names it cannot resolve, and those are refused as well. IsPrimitive admits Boolean, Integer,
    ''' Double, Char and similar types, but not Decimal or Date, which is why those two are listed
    ''' explicitly. The thrown exception escapes Deserialize and is logged by ReadCustomField, which
    ''' then returns the raw bytes.
    ''' </summary>
    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim stored As Type = Type.GetType(typeName & ", " & assemblyName)
        If stored IsNot Nothing AndAlso (stored.IsPrimitive OrElse Array.IndexOf({GetType(String), GetType(Date), GetType(Decimal), GetType(List(Of String)), GetType(List(Of Date))}, stored) >= 0) Then Return stored
        Throw New Runtime.Serialization.SerializationException("Custom field type not allowed: " & typeName)
    End Function
End Class
End Namespace
