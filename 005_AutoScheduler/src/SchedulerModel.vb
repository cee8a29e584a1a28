' Loads a named connection profile, connects to SQL Server with it and moves Appointment rows
' between the database and a DataSet. LoadConnection comes first: it reads the profile through
' ReadCon, then either opens the connection and creates AppointmentAdaptor (connectdb) or only
' prepares the connection string (loaddb). BuildCommands and LoadData then work through that
' adapter, and its RowUpdated handler copies each new identity back into the inserted row. Custom
' field values are converted to and from byte arrays with BinaryFormatter, with reads restricted
' by CustomFieldBinder.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.XtraScheduler
Imports System.Runtime.Serialization.Formatters.Binary

Namespace AutoScheduler
Public Class SchedulerModel

    Public Property SchedulerCon() As SchedulerConnectionModel
    Public Property AppointmentAdaptor() As SqlDataAdapter
    Public Property ResourceAdaptor() As Object
    Public Property SchedulerData() As DataSet
    Public Property VDMSettings() As Settings

    Private dtStart As DateTime
    ''' <summary>
    ''' Null comes back as null, and input that is not a Byte array or holds a type
    ''' CustomFieldBinder refuses is returned unchanged. For example, a List(Of Integer) saved by
    ''' SetCustomField reads back as raw bytes.
    ''' </summary>
    Public Function ReadCustomField(value As Object) As Object
        Try
            If value Is Nothing Then
                Return value
            End If

            Dim stream As New MemoryStream()
            Dim formatter As New BinaryFormatter() With {.Binder = New CustomFieldBinder()}
            Using (stream)
                stream.Write(DirectCast(value, Byte()), 0, value.Length)
                ' Rewinding is required because Deserialize reads from the current position, which
                ' is the end after Write.
                stream.Position = 0
                Return formatter.Deserialize(stream)
            End Using
        Catch ex As Exception
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Produces the byte array that ReadCustomField reverses; null, or a value the formatter cannot
    ''' serialize, is returned as it was.
    ''' </summary>
    Public Function SetCustomField(value As Object) As Object
        Try
            If value Is Nothing Then
                Return value
            End If

            Dim stream As New MemoryStream()
            Dim formatter As New BinaryFormatter()
            Using (stream)
                formatter.Serialize(stream, value)
                Return stream.ToArray()
            End Using
        Catch ex As Exception
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Trusted profiles use Windows authentication; others go through SqlConnectionStringBuilder,
    ''' whose output gets a trailing semicolon so the optional flags can be appended. Example: a
    ''' trusted profile with server srv, database sched and Encrypted set gives Data
    ''' Source=srv;Initial Catalog=sched;integrated security=True;Encrypt=True;.
    ''' </summary>
    Private Sub connectdb()
        SchedulerCon.Connection = New SqlConnection()
        Try
            Dim connectionString As String = ""
            If SchedulerCon.Trusted Then
                connectionString = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";integrated security=True;"
            Else
                connectionString = (New SqlConnectionStringBuilder With {.UserID = SchedulerCon.UserName, .Password = SchedulerCon.Password, .InitialCatalog = SchedulerCon.Database, .DataSource = SchedulerCon.Server}).ConnectionString & ";"
            End If
            If SchedulerCon.Encrypted Then
                connectionString = connectionString + "Encrypt=True;"
            End If
            If SchedulerCon.TrustServerCertificate Then
                connectionString = connectionString + "Trust Server Certificate=true;"
            End If
            SchedulerCon.ConnectionString = connectionString
            SchedulerCon.Connection.ConnectionString = connectionString
            SchedulerCon.Connection.Open()

            ' SELECT * gives SqlCommandBuilder every Appointment column to generate commands from
            ' in BuildCommands.
            AppointmentAdaptor = New SqlDataAdapter("SELECT * FROM Appointment", DirectCast(SchedulerCon.Connection, SqlConnection))
            AddHandler AppointmentAdaptor.RowUpdated, AddressOf myAdapter_RowUpdated

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same string as connectdb, but leaves the connection closed and creates no
    ''' AppointmentAdaptor; LoadData and BuildCommands need that adapter, which only connectdb makes
    ''' in this class.
    ''' </summary>
    Private Sub loaddb()
        SchedulerCon.Connection = New SqlConnection()
        Try
            Dim connectionString As String = ""
            If SchedulerCon.Trusted Then
                connectionString = "Data Source=" & SchedulerCon.Server & ";Initial Catalog=" & SchedulerCon.Database & ";integrated security=True;"
            Else
                connectionString = (New SqlConnectionStringBuilder With {.UserID = SchedulerCon.UserName, .Password = SchedulerCon.Password, .InitialCatalog = SchedulerCon.Database, .DataSource = SchedulerCon.Server}).ConnectionString & ";"
            End If
            If SchedulerCon.Encrypted Then
                connectionString = connectionString + "Encrypt=True;"
            End If
            If SchedulerCon.TrustServerCertificate Then
                connectionString = connectionString + "Trust Server Certificate=true;"
            End If
            SchedulerCon.ConnectionString = connectionString
            SchedulerCon.Connection.ConnectionString = connectionString

        Catch ex As Exception

        End Try
    End Sub

    Private Sub myAdapter_RowUpdated(sender As Object, e As SqlRowUpdatedEventArgs)
        Try
            If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
                Dim newID As Integer = 0
                Using cmd As New SqlCommand("SELECT @@IDENTITY", DirectCast(SchedulerCon.Connection, SqlConnection))
                    newID = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                e.Row("AppointmentID") = newID
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the connection only when it is not already open, fills a new DataSet's SchedulerData
    ''' table with the Appointment rows, then closes the connection again.
    ''' </summary>
    Public Sub LoadData(SkipCheck As Boolean)
        Try
            dtStart = DateTime.Now
            If SchedulerCon.Connection.State <> ConnectionState.Open Then SchedulerCon.Connection.Open()
            SchedulerData = New DataSet()
            AppointmentAdaptor.Fill(SchedulerData, "SchedulerData")
            SchedulerCon.Connection.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' SqlCommandBuilder derives the insert, delete and update commands from the adapter's SELECT;
    ''' generating update and delete commands needs a primary key or unique column in the result.
    ''' </summary>
    Public Sub BuildCommands()
        Try
            Dim myAppointmentBuilder As New Data.SqlClient.SqlCommandBuilder(AppointmentAdaptor)
            AppointmentAdaptor.InsertCommand = myAppointmentBuilder.GetInsertCommand()
            AppointmentAdaptor.DeleteCommand = myAppointmentBuilder.GetDeleteCommand()
            AppointmentAdaptor.UpdateCommand = myAppointmentBuilder.GetUpdateCommand()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub LoadConnection(ByVal Name As String, ByVal OpenConnection As Boolean)
        Try
            SchedulerCon = New SchedulerConnectionModel()
            SchedulerCon.Name = Name
            ReadCon(Name)
            If OpenConnection Then
                connectdb()
            Else
                loaddb()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each profile line is split on the pipe character: the second field names the setting and the
    ''' third holds its encrypted value. Values are decrypted with a key made from this machine's
    ''' name plus a fixed suffix, so the key differs from machine to machine. Unknown setting names
    ''' are skipped.
    ''' </summary>
    Public Sub ReadCon(ByVal Name As String)
        Try
            ' Starts from a fresh model so no field from an earlier profile carries over.
            SchedulerCon = New SchedulerConnectionModel()
            Dim s() As String = System.IO.File.ReadAllLines(VDMSettings.ProfilesDirectory & "\" & Name & ".extlib")
            Dim currentname = Environment.MachineName
            For z = 0 To s.Count - 1
                Dim ss As String = s(z)
                ' A line with fewer than three fields throws when indexed, which ends the read at
                ' that line.
                Dim a() As String = Split(ss, "|")
                Dim cmd As String = a(1)
                Select Case cmd
                    Case "server"
                        SchedulerCon.Server = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                    Case "db"
                        SchedulerCon.Database = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                    Case "username"
                        SchedulerCon.UserName = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                    Case "password"
                        SchedulerCon.Password = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                    Case "trusted"
                        ' The decrypted text converts implicitly to Boolean, such as True or
                        ' False; any other text throws, which ends the loop and leaves later
                        ' settings unread.
                        SchedulerCon.Trusted = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                    Case "tlsssl"
                        SchedulerCon.TLSSSL = Decrypt(a(2), currentname & "YOUR_KEY_SUFFIX")
                End Select
            Next

            ' If a port was specified, split it off the server name
            If SchedulerCon.Server.Contains(":") Then
                ' Example: sql01:1433 gives Server sql01 and Port 1433.
                Dim a() As String = Split(SchedulerCon.Server, ":")
                If a.Count > 1 Then
                    SchedulerCon.Server = a(0)
                    SchedulerCon.Port = a(1)
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub
    Private Function Decrypt(ByVal ToDecrypt As String, ByVal sKey As String) As String
        Dim DES As New Simple3Des(sKey)
        Return DES.DecryptData(ToDecrypt)
    End Function
    Private Function Encrypt(ByVal ToEncrypt As String, ByVal sKey As String)
        Dim DES As New Simple3Des(sKey)
        Return DES.EncryptData(ToEncrypt)
    End Function
End Class

' Custom fields hold only the scalars, strings, dates and lists the program writes; any other stored type is refused.
Friend Class CustomFieldBinder
    Inherits Runtime.Serialization.SerializationBinder
    ''' <summary>
    ''' Resolves the stored type name. IsPrimitive admits Integer, Double, Boolean and the like,
    ''' while String, Date and Decimal are not primitive and so are listed explicitly. A name that
    ''' does not resolve gives Nothing and is refused like any other type.
    ''' </summary>
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim stored As Type = Type.GetType(typeName & ", " & assemblyName)
        If stored IsNot Nothing AndAlso (stored.IsPrimitive OrElse Array.IndexOf({GetType(String), GetType(Date), GetType(Decimal), GetType(List(Of String)), GetType(List(Of Date))}, stored) >= 0) Then Return stored
        Throw New Runtime.Serialization.SerializationException("Custom field type not allowed: " & typeName)
    End Function
End Class
End Namespace
