' Reads and appends to a native calendar kept either as an XML file or in a SQL Server
' Appointments table, chosen by configuration. Read returns a snapshot whose Revision is a digest
' of the stored content. Save takes that revision back as expected and refuses with
' calendar_changed when the store no longer matches it, which gives optimistic concurrency across
' the two calls. File saves hold a whole-file lock while they verify, back up and rewrite the
' bytes, restoring them on failure. SQL saves re-read and insert inside one serializable
' transaction. Option Compare Text makes = and <> on strings here ignore case, including the
' revision and root-name checks.
Option Compare Text

Imports System.Data.Common
Imports System.Formats.Nrbf
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Xml.Linq
Imports DevExpress.XtraScheduler
Imports Microsoft.Data.SqlClient
Imports ModelContextProtocol

''' <summary>
''' Carries one read of the calendar: Revision is the digest a later Save must be given, Xml is
''' filled only by the file path, and Rows holds one name-to-value dictionary per appointment.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarSnapshot
    Friend Revision As String
    Friend Xml As XDocument
    Friend Rows As New List(Of Dictionary(Of String, Object))
End Class

'Serializes bounded calendar snapshots/revisions and native XML writes for MCP.
Friend NotInheritable Class VdmMcpCalendarStore
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Size cap of 16 MiB (16 × 1024 × 1024), applied both to the stored file and to the rewritten
    ''' XML before it is written.
    ''' </summary>
    Private Const MaximumBytes As Integer = 16777216
    Friend Sub New(value As VdmMcpRuntimeConfiguration)
        configuration = value
    End Sub

    ''' <summary>
    ''' SQL opens a fresh connection per call, and with no transaction ReadSql reads without lock
    ''' hints. The file is opened read-only with ReadWrite sharing, so a read does not block another
    ''' process that writes the calendar.
    ''' </summary>
    Friend Function Read() As VdmMcpCalendarSnapshot
        If configuration.CalendarUseSql Then
            Using connection = SqlConnection()
                connection.Open()
                Return ReadSql(connection, Nothing)
            End Using
        End If

        Dim calendarPath As String = FilePath()
        Using stream = New FileStream(calendarPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return FileSnapshot(Bytes(stream))
        End Using
    End Function

    ''' <summary>
    ''' Reports whether a save could proceed. For SQL it only checks that a connection factory
    ''' exists. For a file, it checks that the file opens for writing and its whole range can be
    ''' locked; an IOException from either step, such as another holder of the lock, yields False.
    ''' </summary>
    Friend Function Writable() As Boolean
        If configuration.CalendarUseSql Then Return configuration.CalendarSqlFactory IsNot Nothing
        Try
            Using stream = New FileStream(FilePath(), FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                stream.Lock(0, Long.MaxValue)
                stream.Unlock(0, Long.MaxValue)
                Return True
            End Using
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the single appointment in generated to the stored calendar, provided the current
    ''' digest still equals expected. verify is invoked and token is checked just before the store
    ''' changes, so either can still abort without touching the calendar.
    ''' </summary>
    Friend Function Save(appointment As Appointment, generated As XDocument, expected As String, verify As Action, token As Threading.CancellationToken) As Object
        If configuration.CalendarUseSql Then Return SaveSql(appointment, expected, verify, token)

        Dim calendarPath As String = FilePath()
        Dim stream As FileStream = Nothing
        Try
            ' FileShare.Read lets readers continue while excluding other writers. Locking
            ' 0..Long.MaxValue covers any file length, and the lock is released in the Finally
            ' below.
            stream = New FileStream(calendarPath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            stream.Lock(0, Long.MaxValue)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' A constructor failure leaves stream Nothing, while a Lock failure leaves it open, so
            ' it is disposed before calendar_locked is reported.
            stream?.Dispose()
            Throw New VdmMcpCalendarConflict("calendar_locked")
        End Try

        Using stream
            Try
                Dim current() As Byte = Bytes(stream)
                ' The hash is computed from the bytes just read under the lock, so any change
                ' since the caller's Read is caught here.
                If Digest(current) <> expected Then Throw New VdmMcpCalendarConflict("calendar_changed")
                Dim document As XDocument = FileSnapshot(current).Xml
                ' This is an XName comparison, so the namespace and the local name must both match
                ' the root produced by the installed serializer.
                If document.Root.Name <> generated.Root.Name Then Throw New McpException("The native calendar XML layout is unsupported (stored " & document.Root.Name.ToString & ", installed " & generated.Root.Name.ToString & "); no calendar was changed.")
                Dim elements() As XElement = generated.Root.Elements.ToArray
                If elements.Length <> 1 Then Throw New McpException("Native appointment serialization did not produce one appointment.")
                ' New XElement copies the element, leaving generated unchanged while the copy
                ' joins the stored document.
                document.Root.Add(New XElement(elements(0)))
                Dim updated() As Byte
                Using output = New MemoryStream()
                    document.Save(output, SaveOptions.DisableFormatting)
                    updated = output.ToArray()
                End Using
                ' Checked before any backup or write, so an oversized result leaves the store
                ' untouched.
                If updated.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB MCP limit.")

                'Keep a non-rotated backup; calendar XML may contain
                'appointment contents, attendees, reminders, and user metadata.
                Dim backupFolder As String = Path.Combine(Path.GetDirectoryName(calendarPath), "MCP-CalendarBackups")
                ' The backup folder sits beside the calendar, and links are rejected along its
                ' path. A GUID file name keeps every pre-change copy instead of overwriting one.
                RejectLinks(backupFolder)
                Directory.CreateDirectory(backupFolder)
                File.WriteAllBytes(Path.Combine(backupFolder, Guid.NewGuid().ToString("N") & ".calendar"), current)
                ' Last chance to abort: after this point the calendar file itself is rewritten.
                verify.Invoke()
                token.ThrowIfCancellationRequested()
                Try
                    ' The file is rewritten in place through the locked handle. SetLength
                    ' truncates it when the new XML is shorter, and Flush(True) pushes it to disk
                    ' before success is reported.
                    stream.Position = 0
                    stream.Write(updated)
                    stream.SetLength(updated.Length)
                    stream.Flush(True)
                Catch
                    ' Restores the exact pre-change bytes. If even that fails, the file content is
                    ' unknown, hence the IOException that asks callers not to retry.
                    Try
                        stream.Position = 0
                        stream.Write(current)
                        stream.SetLength(current.Length)
                        stream.Flush(True)
                    Catch
                        Throw New IOException("Calendar write outcome is uncertain; do not retry automatically.")
                    End Try
                    Throw New VdmMcpCalendarConflict("calendar_write_rolled_back")
                End Try
                ' The digest of the written bytes is returned as the new revision, so the caller
                ' can pass it as expected to the next Save without another Read.
                Return New With {.appointment_id = appointment.Id.ToString(), .revision = Digest(updated), .storage = "file", .saved = True}
            Finally
                stream.Unlock(0, Long.MaxValue)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Resolves the configured path to a full path and refuses it when any existing part of that
    ''' path is a link.
    ''' </summary>
    Private Function FilePath() As String
        If String.IsNullOrWhiteSpace(configuration.CalendarFilePath) Then Throw New McpException("Configure the native calendar location in VDM and restart MCP sharing.")
        Dim result As String = Path.GetFullPath(configuration.CalendarFilePath)
        RejectLinks(result)
        Return result
    End Function

    ''' <summary>
    ''' Walks from the full path up to the root, where GetDirectoryName returns Nothing, and checks
    ''' each existing file or directory for the ReparsePoint attribute. Parts that do not exist yet,
    ''' such as a new backup folder, are skipped.
    ''' </summary>
    Private Shared Sub RejectLinks(location As String)
        Dim current As String = Path.GetFullPath(location)
        While current IsNot Nothing
            If (File.Exists(current) OrElse Directory.Exists(current)) AndAlso (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                Throw New McpException("Linked calendar files/directories are unavailable.")
            End If
            current = Path.GetDirectoryName(current)
        End While
    End Sub

    Private Shared Function Bytes(stream As FileStream) As Byte()
        ' The length check comes first so CInt cannot overflow. An empty file gives value(-1),
        ' which is a zero-length array.
        If stream.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB MCP limit.")
        stream.Position = 0
        Dim value(CInt(stream.Length) - 1) As Byte
        ' Reads from position 0 until the buffer is full, and throws if the stream ends early.
        stream.ReadExactly(value)
        Return value
    End Function

    ''' <summary>
    ''' Hex string of a hash of the bytes, used as the revision for both file content and serialized
    ''' SQL rows. Equal input gives equal revisions.
    ''' </summary>
    Friend Shared Function Digest(value() As Byte) As String
        Return Net48.ToHexString(Net48.HashData(value))
    End Function

    Private Shared Function FileSnapshot(content() As Byte) As VdmMcpCalendarSnapshot
        ' An empty file is treated as an empty Items calendar, so the first save into a new file
        ' can succeed.
        Dim document As XDocument = If(content.Length = 0, New XDocument(New XElement("Items")), VdmMcpCalendarNative.XmlDocument(content))
        ' The root must be Items (compared case-insensitively here) with at most 10000 child
        ' appointments.
        If document.Root Is Nothing OrElse document.Root.Name.LocalName <> "Items" OrElse document.Root.Elements().Count() > 10000 Then
            Throw New McpException("Unsupported native calendar layout or more than 10000 appointments.")
        End If

        Dim result As New VdmMcpCalendarSnapshot With {.Revision = Digest(content), .Xml = document}
        For Each item As XElement In document.Root.Elements()
            ' Each attribute becomes a column keyed by its local name, matched ordinally.
            Dim row As New Dictionary(Of String, Object)(StringComparer.Ordinal)
            For Each attribute As XAttribute In item.Attributes()
                row(attribute.Name.LocalName) = attribute.Value
            Next
            Dim encodedId As String = CStr(item.Attribute("Id"))
            ' Ids that start with the 12-character ~Xtra#Base64 prefix and are shorter than 16384
            ' characters hold Base64 after that prefix. The bytes are decoded as an NRBF stream,
            ' and appointment_id gets the value only when the top record is a string primitive,
            ' otherwise Nothing. Decode errors also give Nothing, and all other ids are copied
            ' unchanged.
            If encodedId IsNot Nothing AndAlso encodedId.StartsWith("~Xtra#Base64", StringComparison.Ordinal) AndAlso encodedId.Length < 16384 Then
                Try
                    Using stream = New MemoryStream(Convert.FromBase64String(encodedId.Substring(12)))
                        row("appointment_id") = TryCast(NrbfDecoder.Decode(stream), PrimitiveTypeRecord(Of String))?.Value
                    End Using
                Catch
                    row("appointment_id") = Nothing
                End Try
            Else
                row("appointment_id") = encodedId
            End If
            Dim recurrence As XElement = item.Element("RecurrenceInfo")
            ' Recurrence is a child element, not an attribute, so it is added as unformatted XML
            ' text.
            If recurrence IsNot Nothing Then row("RecurrenceInfo") = recurrence.ToString(SaveOptions.DisableFormatting)
            result.Rows.Add(row)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Calls the configured factory and accepts only a Microsoft.Data.SqlClient connection,
    ''' disposing any other kind. The caller opens the connection.
    ''' </summary>
    Private Function SqlConnection() As DbConnection
        If configuration.CalendarSqlFactory Is Nothing Then Throw New McpException("The captured SQL calendar connection is unavailable. Configure it in VDM and restart sharing.")
        Dim connection As DbConnection = configuration.CalendarSqlFactory.Invoke()
        If TypeOf connection IsNot Microsoft.Data.SqlClient.SqlConnection Then
            connection.Dispose()
            Throw New McpException("SQL calendar requires the actual native SQL Server provider.")
        End If
        Return connection
    End Function

    ''' <summary>
    ''' Reads every appointment row ordered by UniqueID, so the same table contents always
    ''' serialize, and hash, identically. With a transaction, UPDLOCK and HOLDLOCK keep the read
    ''' rows and range locked until it ends, so nothing can insert between the revision check and
    ''' the insert in SaveSql.
    ''' </summary>
    Private Shared Function ReadSql(connection As DbConnection, transaction As DbTransaction) As VdmMcpCalendarSnapshot
        Dim result As New VdmMcpCalendarSnapshot
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandTimeout = 15
            command.CommandText = "SELECT [UniqueID],[Type],[StartDate],[EndDate],[AllDay],[Subject],[Location],[Description],[Status],[Label],[RecurrenceInfo],[TimeZoneId],[DataFieldOne] FROM [dbo].[Appointments]" & If(transaction Is Nothing, String.Empty, " WITH (UPDLOCK,HOLDLOCK)") & " ORDER BY [UniqueID]"
            ' Byte budget shared by all text columns together, counted as two bytes per character.
            Dim textLimit As Long = 16 * 1024 * 1024
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Checked before adding, so the 10001st row raises.
                    If result.Rows.Count >= 10000 Then Throw New McpException("Calendar exceeds the 10000-appointment MCP limit.")
                    Dim row As New Dictionary(Of String, Object)(StringComparer.Ordinal)
                    For index As Integer = 0 To reader.FieldCount - 1
                        If Not reader.IsDBNull(index) AndAlso reader.GetFieldType(index) Is GetType(String) Then
                            ' GetChars with a null buffer returns the field's length in
                            ' characters. For example, a 1,000-character Description uses 2,000
                            ' bytes of the budget.
                            textLimit -= reader.GetChars(index, 0, Nothing, 0, 0) * 2L
                            If textLimit < 0 Then Throw New McpException("Calendar text exceeds the 16 MiB MCP snapshot limit.")
                        End If
                        row.Add(reader.GetName(index), If(reader.IsDBNull(index), Nothing, reader.GetValue(index)))
                    Next
                    result.Rows.Add(row)
                End While
            End Using
        End Using

        ' Revision is the digest of the rows as JSON, so any changed value, added row or removed
        ' row changes it.
        result.Revision = Digest(JsonSerializer.SerializeToUtf8Bytes(result.Rows))
        Return result
    End Function

    ''' <summary>
    ''' Re-reads the table under a serializable transaction, compares its revision with expected,
    ''' then inserts the appointment and returns the new UniqueID. Unlike the file save, it returns
    ''' no new revision.
    ''' </summary>
    Private Function SaveSql(appointment As Appointment, expected As String, verify As Action, token As Threading.CancellationToken) As Object
        Using connection = SqlConnection()
            Try
                connection.Open()
            Catch ex As DbException
                ' A connection failure is reported as a conflict code rather than as a provider
                ' error.
                Throw New VdmMcpCalendarConflict("calendar_unavailable")
            End Try

            Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                Dim committed As Boolean = False
                Try
                    If ReadSql(connection, transaction).Revision <> expected Then Throw New VdmMcpCalendarConflict("calendar_changed")
                    Dim created As Object
                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        command.CommandTimeout = 15
                        ' OUTPUT INSERTED.[UniqueID] makes ExecuteScalar return the identifier
                        ' assigned by the database.
                        command.CommandText = "INSERT INTO [dbo].[Appointments] ([Type],[StartDate],[EndDate],[AllDay],[Subject],[Location],[Description],[Status],[Label],[RecurrenceInfo],[TimeZoneId],[DataFieldOne]) OUTPUT INSERTED.[UniqueID] VALUES (@type,@start,@end,@allDay,@subject,@location,@description,@status,@label,@recurrence,@zone,@jobs)"
                        Parameter(command, "@type", CInt(appointment.Type))
                        Parameter(command, "@start", appointment.Start)
                        Parameter(command, "@end", appointment.End)
                        ' AllDay, Status and Label are always stored as False, 0 and 0, whatever
                        ' the appointment holds.
                        Parameter(command, "@allDay", False)
                        Parameter(command, "@subject", appointment.Subject)
                        Parameter(command, "@location", appointment.Location)
                        Parameter(command, "@description", appointment.Description)
                        Parameter(command, "@status", 0)
                        Parameter(command, "@label", 0)
                        ' Recurrence XML is stored only for pattern appointments; other types get
                        ' NULL.
                        Parameter(command, "@recurrence", If(appointment.Type = AppointmentType.Pattern, appointment.RecurrenceInfo.ToXml(), Nothing))
                        Parameter(command, "@zone", appointment.TimeZoneId)
                        Parameter(command, "@jobs", CStr(appointment.CustomFields("Jobs")))
                        ' Checked both before the insert and before the commit, so an abort at
                        ' either point leaves the table unchanged through rollback.
                        verify.Invoke()
                        token.ThrowIfCancellationRequested()
                        created = command.ExecuteScalar()
                    End Using
                    verify.Invoke()
                    token.ThrowIfCancellationRequested()
                    ' Set before Commit so that an exception from Commit itself is rethrown
                    ' untouched, without a Rollback attempt on a transaction whose outcome is
                    ' unknown.
                    committed = True
                    transaction.Commit()
                    Return New With {.appointment_id = Convert.ToString(created, CultureInfo.InvariantCulture), .storage = "sql_server", .saved = True}
                Catch ex As Exception
                    If committed Then Throw
                    transaction.Rollback()
                    ' Conflicts and MCP errors pass through after rollback; anything else becomes
                    ' calendar_unavailable.
                    If TypeOf ex Is VdmMcpCalendarConflict OrElse TypeOf ex Is McpException Then Throw
                    Throw New VdmMcpCalendarConflict("calendar_unavailable")
                End Try
            End Using
        End Using
    End Function

    Private Shared Sub Parameter(command As DbCommand, name As String, value As Object)
        Dim dbParameter As DbParameter = command.CreateParameter()
        dbParameter.ParameterName = name
        dbParameter.Value = If(value, DBNull.Value)
        dbParameter.DbType = If(TypeOf value Is DateTime, DbType.DateTime, If(TypeOf value Is Integer, DbType.Int32, If(TypeOf value Is Boolean, DbType.Boolean, DbType.String)))
        command.Parameters.Add(dbParameter)
    End Sub
End Class
