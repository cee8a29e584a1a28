' Reads and changes a calendar kept either in a native XML file or in a SQL Server Appointments
' table, chosen per call by configuration. Reads return snapshots stamped with a revision digest.
' Every write takes the revision a caller saw and throws a conflict if the stored data no longer
' matches. File writes hold a whole-file lock, back up the old bytes, rewrite in place and restore
' them on failure. SQL writes reread the rows under locks inside one serializable transaction.
' Before the irreversible step each write runs the caller's verify callback and checks
' cancellation. Option Compare Text makes every string = and <> here case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports System.Formats.Nrbf
Imports System.IO
Imports System.Text.Json
Imports DevExpress.XtraScheduler
Imports ModelContextProtocol

''' <summary>
''' Holds only the configuration; each call opens and disposes its own file stream or connection, so
''' calls share no other state.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarStore
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' 16 MiB (16 × 1,048,576 bytes). It caps the file bytes read, the XML produced by a write and
    ''' serialized saved-record snapshots.
    ''' </summary>
    Private Const MaximumBytes As Integer = 16_777_216

    Friend Sub New(value As VdmMcpRuntimeConfiguration)
        configuration = value
    End Sub

    ''' <summary>
    ''' The SQL path passes no transaction, so ReadSql adds no lock hints. FileShare.ReadWrite lets
    ''' the open succeed while a writer already holds the file open for writing.
    ''' </summary>
    Friend Function Read() As VdmMcpCalendarSnapshot
        If configuration.CalendarUseSql Then
            Using connection = SqlConnection()
                connection.Open()
                Read = ReadSql(connection, Nothing)
            End Using
        Else
            Dim path = FilePath()
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Read = FileSnapshot(Bytes(stream))
            End Using
        End If
    End Function

    ''' <summary>
    ''' For SQL this only checks that a connection factory exists; no connection is attempted. For a
    ''' file it opens for writing and briefly takes and releases a lock over the whole range. IO or
    ''' access failures report False, while errors from FilePath (unconfigured or linked path)
    ''' propagate.
    ''' </summary>
    Friend Function Writable() As Boolean
        If configuration.CalendarUseSql Then Return configuration.CalendarSqlFactory IsNot Nothing
        Try
            Using stream As New FileStream(FilePath(), FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                stream.Lock(0L, Long.MaxValue)
                stream.Unlock(0L, Long.MaxValue)
            End Using
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the single element from generated to the stored file, or inserts one row in SQL,
    ''' provided the stored revision still equals expected (the Revision from Read for the same
    ''' backend). Lock, change and rollback outcomes throw VdmMcpCalendarConflict; layout and limit
    ''' violations throw McpException.
    ''' </summary>
    Friend Function Save(appointment As Appointment, generated As XDocument, expected As String, verify As Action, token As Threading.CancellationToken) As Object
        If configuration.CalendarUseSql Then Return SaveSql(appointment, expected, verify, token)
        Dim path = FilePath(), stream As FileStream = Nothing
        Try
            stream = New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            ' Locking offset 0 through Long.MaxValue covers the whole file, including bytes past
            ' its current end, so a longer rewrite stays inside the locked range.
            stream.Lock(0, Long.MaxValue)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' stream is still Nothing when the constructor itself threw.
            stream?.Dispose()
            Throw New VdmMcpCalendarConflict("calendar_locked")
        End Try
        Using stream
            Try
                Dim current = Bytes(stream)
                ' The revision is the digest of the exact bytes, so any byte-level change since
                ' the caller's Read, even whitespace, counts as a change.
                If Digest(current) <> expected Then Throw New VdmMcpCalendarConflict("calendar_changed")
                ' FileSnapshot reparses and revalidates the current bytes. An empty file yields an
                ' empty Items root, so the first appointment can be added.
                Dim stored = FileSnapshot(current).Xml, item = generated.Root.Elements().ToArray()
                If stored.Root.Name <> generated.Root.Name Then Throw New McpException($"The native calendar XML layout is unsupported (stored {stored.Root.Name}, installed {generated.Root.Name}); no calendar was changed.")
                ' The serializer output must hold exactly one child element, which is the
                ' appointment appended below.
                If item.Length <> 1 Then Throw New McpException("Native appointment serialization did not produce one appointment.")
                ' FileSnapshot already rejects more than 10,000 elements. Rejecting at 10,000 here
                ' keeps the file readable after the append: for example, 9,999 existing become
                ' 10,000.
                If stored.Root.Elements().Count() >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment limit.")
                ' Copies the element so the generated document keeps its own child.
                stored.Root.Add(New XElement(item(0)))
                Dim result As Byte()
                Using memory As New MemoryStream()
                    stored.Save(memory, SaveOptions.DisableFormatting)
                    result = memory.ToArray()
                End Using
                ' The size check follows serialization because only the saved bytes show the final
                ' size.
                If result.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB MCP limit.")
                ' Backups go beside the calendar file. The link check runs before CreateDirectory,
                ' so a linked existing backup folder or ancestor is refused. A missing folder
                ' passes because RejectLinks skips paths that do not exist.
                Dim backups = IO.Path.Combine(IO.Path.GetDirectoryName(path), "MCP-CalendarBackups")
                RejectLinks(backups)
                Directory.CreateDirectory(backups)
                ' Each backup holds the pre-change bytes under a fresh 32-hex-digit GUID name, so
                ' earlier backups are not overwritten.
                File.WriteAllBytes(IO.Path.Combine(backups, Guid.NewGuid().ToString("N") & ".calendar"), current)
                ' verify and the token are the last checks before the file is overwritten; after
                ' this point a failure leads to the restore path below.
                verify()
                token.ThrowIfCancellationRequested()
                Try
                    ' Rewrites in place on the locked handle rather than replacing the file, so
                    ' the lock is held throughout. SetLength drops any leftover tail when the new
                    ' content is shorter, and Flush(True) pushes the data to disk.
                    stream.Position = 0
                    stream.Write(result)
                    stream.SetLength(result.Length)
                    stream.Flush(True)
                Catch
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
                ' calendar_revision is computed exactly as Read computes it, so a caller can pass
                ' it as expected to the next Save without rereading.
                Return New With {.appointment_id = appointment.Id.ToString(), .calendar_revision = Digest(result), .backend = "file", .persisted = True}
            Finally
                ' Runs on every exit before the Using disposes the stream, so the lock is released
                ' even when validation throws.
                stream.Unlock(0, Long.MaxValue)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Normalizes the configured path to an absolute one and refuses it if the file or any ancestor
    ''' directory is a link.
    ''' </summary>
    Private Function FilePath() As String
        If String.IsNullOrWhiteSpace(configuration.CalendarFilePath) Then Throw New McpException("Configure the native calendar location in VDM and restart MCP sharing.")
        Dim result = IO.Path.GetFullPath(configuration.CalendarFilePath)
        RejectLinks(result)
        Return result
    End Function

    ''' <summary>
    ''' Walks from the path up to its root: for C:\Data\Cal\cal.xml it checks cal.xml, C:\Data\Cal,
    ''' C:\Data and C:\. GetDirectoryName returns Nothing at the root, which ends the loop.
    ''' Components that do not exist are skipped rather than rejected.
    ''' </summary>
    Private Shared Sub RejectLinks(path As String)
        Dim current = IO.Path.GetFullPath(path)
        While current IsNot Nothing
            If (File.Exists(current) OrElse Directory.Exists(current)) AndAlso
               (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Throw New McpException("Linked calendar files/directories are unavailable.")
            current = IO.Path.GetDirectoryName(current)
        End While
    End Sub

    ''' <summary>
    ''' The length is checked before allocating, so CInt cannot overflow and at most 16 MiB is
    ''' buffered. The position is reset because the same locked stream is read and later rewritten.
    ''' A zero-length file gives an empty array (upper bound -1), and ReadExactly then reads
    ''' nothing.
    ''' </summary>
    Private Shared Function Bytes(stream As FileStream) As Byte()
        If stream.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB MCP limit.")
        stream.Position = 0
        Dim result(CInt(stream.Length) - 1) As Byte
        stream.ReadExactly(result)
        Return result
    End Function

    ''' <summary>
    ''' Hex text of the hash produced by the Net48 helpers. It is the revision of files and SQL
    ''' snapshots and the basis of management ids.
    ''' </summary>
    Friend Shared Function Digest(value As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(value))
    End Function

    ''' <summary>
    ''' Produces one row dictionary per child element. Each row holds all attributes by local name,
    ''' appointment_id taken from Id, and the RecurrenceInfo child as compact XML text. The root
    ''' must be named Items (compared case-insensitively) and hold at most 10,000 children.
    ''' </summary>
    Private Shared Function FileSnapshot(bytes As Byte()) As VdmMcpCalendarSnapshot
        Dim xml = If(bytes.Length = 0, New XDocument(New XElement("Items")), VdmMcpCalendarNative.XmlDocument(bytes))
        If xml.Root Is Nothing OrElse xml.Root.Name.LocalName <> "Items" OrElse xml.Root.Elements().Count() > 10_000 Then Throw New McpException("Unsupported native calendar layout or more than 10000 appointments.")
        Dim result As New VdmMcpCalendarSnapshot With {.Revision = Digest(bytes), .Xml = xml}
        For Each node In xml.Root.Elements()
            Dim item As New Dictionary(Of String, Object)(StringComparer.Ordinal)
            For Each attribute In node.Attributes()
                item(attribute.Name.LocalName) = attribute.Value
            Next
            Dim id = CStr(node.Attribute("Id"))
            ' The 12-character prefix marks an Id stored as Base64 of a .NET binary-format record,
            ' which NrbfDecoder reads without creating objects. Only a single string record yields
            ' an id; any other record or a decoding error gives Nothing. Prefixed Ids of 16,384
            ' characters or more skip decoding and are kept as raw text.
            If id IsNot Nothing AndAlso id.StartsWith("~Xtra#Base64", StringComparison.Ordinal) AndAlso id.Length < 16384 Then
                Try
                    Using stream As New MemoryStream(Convert.FromBase64String(id.Substring(12)))
                        Dim decoded = NrbfDecoder.Decode(stream)
                        item("appointment_id") = If(TypeOf decoded Is PrimitiveTypeRecord(Of String), CType(decoded, PrimitiveTypeRecord(Of String)).Value, Nothing)
                    End Using
                Catch
                    item("appointment_id") = Nothing
                End Try
            Else
                item("appointment_id") = id
            End If
            Dim recurrence = node.Element("RecurrenceInfo")
            If recurrence IsNot Nothing Then item("RecurrenceInfo") = recurrence.ToString(SaveOptions.DisableFormatting)
            result.Rows.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns an unopened connection from the configured factory. Anything other than a
    ''' Microsoft.Data.SqlClient connection is disposed and refused, since the statements below use
    ''' SQL Server syntax such as table hints, OUTPUT and sys.columns.
    ''' </summary>
    Private Function SqlConnection() As DbConnection
        If configuration.CalendarSqlFactory Is Nothing Then Throw New McpException("The captured SQL calendar connection is unavailable. Configure it in VDM and restart sharing.")
        Dim result = configuration.CalendarSqlFactory.Invoke()
        If TypeOf result IsNot Microsoft.Data.SqlClient.SqlConnection Then
            result.Dispose()
            Throw New McpException("SQL calendar requires the actual native SQL Server provider.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' With a transaction, UPDLOCK and HOLDLOCK keep the rows and range read locked until the
    ''' transaction ends. This blocks other writers from changing them between this read and the
    ''' following write. ORDER BY UniqueID fixes row order, so the same data always gives the same
    ''' revision.
    ''' </summary>
    Private Shared Function ReadSql(connection As DbConnection, transaction As DbTransaction) As VdmMcpCalendarSnapshot
        Dim result As New VdmMcpCalendarSnapshot()
        Dim textBytes As Long
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandTimeout = 15
            command.CommandText = "SELECT [UniqueID],[Type],[StartDate],[EndDate],[AllDay],[Subject],[Location],[Description],[Status],[Label],[RecurrenceInfo],[TimeZoneId],[DataFieldOne] FROM [dbo].[Appointments]" & If(transaction Is Nothing, "", " WITH (UPDLOCK,HOLDLOCK)") & " ORDER BY [UniqueID]"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' The check runs before each row is added, so the 10,001st row throws.
                    If result.Rows.Count >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment MCP limit.")
                    Dim item As New Dictionary(Of String, Object)(StringComparer.Ordinal)
                    For index = 0 To reader.FieldCount - 1
                        If Not reader.IsDBNull(index) AndAlso reader.GetFieldType(index) Is GetType(String) Then
                            ' GetChars with a null buffer returns the field's length in
                            ' characters. Doubling it estimates UTF-16 bytes, so about 8.4 million
                            ' characters across all text fields reach the 16 MiB cap.
                            textBytes += reader.GetChars(index, 0, Nothing, 0, 0) * 2
                            If textBytes > 16_777_216 Then Throw New McpException("Calendar text exceeds the 16 MiB MCP snapshot limit.")
                        End If
                        item.Add(reader.GetName(index), If(reader.IsDBNull(index), Nothing, reader.GetValue(index)))
                    Next
                    result.Rows.Add(item)
                End While
            End Using
        End Using
        ' The revision covers only these 13 columns, so it differs from the SavedSqlSnapshot
        ' revision of the same table; Save must receive a revision from Read, not from ReadSaved.
        result.Revision = Digest(JsonSerializer.SerializeToUtf8Bytes(result.Rows))
        Return result
    End Function

    ''' <summary>
    ''' Reads, checks, inserts and commits inside one serializable transaction owned by this method.
    ''' A failure to open the connection is reported as calendar_unavailable.
    ''' </summary>
    Private Function SaveSql(appointment As Appointment, expected As String, verify As Action, token As Threading.CancellationToken) As Object
        Using connection = SqlConnection()
            Try
                connection.Open()
            Catch ex As DbException
                Throw New VdmMcpCalendarConflict("calendar_unavailable")
            End Try
            Using transaction = connection.BeginTransaction(System.Data.IsolationLevel.Serializable)
                Dim committed As Boolean
                Try
                    Dim snapshot = ReadSql(connection, transaction)
                    If snapshot.Revision <> expected Then Throw New VdmMcpCalendarConflict("calendar_changed")
                    ' ReadSql allows 10,000 rows; rejecting exactly 10,000 here keeps the table
                    ' within that size after the insert.
                    If snapshot.Rows.Count >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment limit.")
                    Dim id As Object
                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        command.CommandTimeout = 15
                        ' OUTPUT INSERTED.[UniqueID] returns the key generated by the database,
                        ' which becomes appointment_id in the result.
                        command.CommandText = "INSERT INTO [dbo].[Appointments] ([Type],[StartDate],[EndDate],[AllDay],[Subject],[Location],[Description],[Status],[Label],[RecurrenceInfo],[TimeZoneId],[DataFieldOne]) OUTPUT INSERTED.[UniqueID] VALUES (@type,@start,@end,@allDay,@subject,@location,@description,@status,@label,@recurrence,@zone,@jobs)"
                        Parameter(command, "@type", CInt(appointment.Type))
                        Parameter(command, "@start", appointment.Start)
                        Parameter(command, "@end", appointment.End)
                        ' All-day, status and label are always written as False, 0 and 0.
                        ' Recurrence XML is stored only for Pattern appointments, and the Jobs
                        ' custom field goes to DataFieldOne.
                        Parameter(command, "@allDay", False)
                        Parameter(command, "@subject", appointment.Subject)
                        Parameter(command, "@location", appointment.Location)
                        Parameter(command, "@description", appointment.Description)
                        Parameter(command, "@status", 0)
                        Parameter(command, "@label", 0)
                        Parameter(command, "@recurrence", If(appointment.Type = AppointmentType.Pattern, appointment.RecurrenceInfo.ToXml(), Nothing))
                        Parameter(command, "@zone", appointment.TimeZoneId)
                        Parameter(command, "@jobs", CStr(CType(appointment, IPersistentObject).CustomFields("Jobs")))
                        ' verify and the token are checked right before the insert and again
                        ' before commit; an exception at either point rolls the transaction back.
                        verify()
                        token.ThrowIfCancellationRequested()
                        id = command.ExecuteScalar()
                    End Using
                    verify()
                    token.ThrowIfCancellationRequested()
                    ' committed is set before Commit, so an exception from Commit itself is
                    ' rethrown as is instead of attempting a rollback.
                    committed = True
                    transaction.Commit()
                    Return New With {.appointment_id = Convert.ToString(id, Globalization.CultureInfo.InvariantCulture), .backend = "sql_server", .persisted = True}
                Catch ex As Exception
                    If committed Then Throw
                    transaction.Rollback()
                    ' After rollback, conflict and MCP errors pass through; any other failure,
                    ' including cancellation, is reported as calendar_unavailable.
                    If TypeOf ex Is VdmMcpCalendarConflict OrElse TypeOf ex Is McpException Then Throw
                    Throw New VdmMcpCalendarConflict("calendar_unavailable")
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Nothing becomes DBNull. DbType follows the runtime type: DateTime, Int32 and Boolean map
    ''' directly, and everything else, Nothing included, is sent as String. For example,
    ''' CInt(appointment.Type) is Int32 and a Guid key would go as String.
    ''' </summary>
    Private Shared Sub Parameter(command As DbCommand, name As String, value As Object)
        Dim item = command.CreateParameter()
        item.ParameterName = name
        item.Value = If(value, DBNull.Value)
        item.DbType = If(TypeOf value Is DateTime, DbType.DateTime, If(TypeOf value Is Integer, DbType.Int32, If(TypeOf value Is Boolean, DbType.Boolean, DbType.String)))
        command.Parameters.Add(item)
    End Sub

    ''' <summary>
    ''' The file path reuses Read, so its revision equals Read's. The SQL path selects every column,
    ''' so its revision differs from Read's.
    ''' </summary>
    Friend Function ReadSaved() As VdmMcpSavedCalendarSnapshot
        If configuration.CalendarUseSql Then
            Using connection = SqlConnection()
                connection.Open()
                Return SavedSqlSnapshot(connection, Nothing)
            End Using
        End If
        Return SavedFileSnapshot(Read())
    End Function

    ''' <summary>
    ''' Keeps each element as Node, so MutateSaved edits and saves the same XDocument. The key is
    ''' the raw Id attribute, not the decoded appointment_id.
    ''' </summary>
    Private Shared Function SavedFileSnapshot(snapshot As VdmMcpCalendarSnapshot) As VdmMcpSavedCalendarSnapshot
        Dim result As New VdmMcpSavedCalendarSnapshot With {.Revision = snapshot.Revision, .Xml = snapshot.Xml}
        For Each node In snapshot.Xml.Root.Elements()
            Dim item As New Dictionary(Of String, Object)(StringComparer.Ordinal)
            For Each attribute In node.Attributes()
                item(attribute.Name.LocalName) = attribute.Value
            Next
            Dim recurrence = node.Element("RecurrenceInfo")
            result.Entries.Add(MakeEntry(item, node, CStr(node.Attribute("Id")), recurrence))
        Next
        MarkDuplicateIds(result)
        Return result
    End Function

    ''' <summary>
    ''' Works like ReadSql but selects every column and also counts binary lengths toward the cap.
    ''' The JSON of all rows is checked against MaximumBytes before it is hashed into the revision.
    ''' Non-blank RecurrenceInfo text is parsed into an element, and UniqueID becomes the entry key.
    ''' </summary>
    Private Shared Function SavedSqlSnapshot(connection As DbConnection, transaction As DbTransaction) As VdmMcpSavedCalendarSnapshot
        Dim rows As New List(Of Dictionary(Of String, Object))(), textBytes As Long
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandTimeout = 15
            command.CommandText = "SELECT * FROM [dbo].[Appointments]" & If(transaction Is Nothing, "", " WITH (UPDLOCK,HOLDLOCK)") & " ORDER BY [UniqueID]"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    If rows.Count >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment limit.")
                    Dim item As New Dictionary(Of String, Object)(StringComparer.Ordinal)
                    For index = 0 To reader.FieldCount - 1
                        If Not reader.IsDBNull(index) Then
                            If reader.GetFieldType(index) Is GetType(String) Then textBytes += reader.GetChars(index, 0, Nothing, 0, 0) * 2
                            ' GetBytes with a null buffer returns the field length in bytes.
                            If reader.GetFieldType(index) Is GetType(Byte()) Then textBytes += reader.GetBytes(index, 0, Nothing, 0, 0)
                            If textBytes > 16_777_216 Then Throw New McpException("Calendar exceeds the 16 MiB saved-record snapshot limit.")
                        End If
                        item(reader.GetName(index)) = If(reader.IsDBNull(index), Nothing, reader.GetValue(index))
                    Next
                    rows.Add(item)
                End While
            End Using
        End Using
        Dim serialized = JsonSerializer.SerializeToUtf8Bytes(rows)
        If serialized.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB saved-record snapshot limit.")
        Dim result As New VdmMcpSavedCalendarSnapshot With {.Revision = Digest(serialized)}
        For Each item In rows
            Dim recurrence As XElement = Nothing, value As Object = Nothing
            If item.TryGetValue("RecurrenceInfo", value) AndAlso Not String.IsNullOrWhiteSpace(TryCast(value, String)) Then recurrence = VdmMcpCalendarNative.XmlDocument(System.Text.Encoding.UTF8.GetBytes(CStr(value))).Root
            ' item("UniqueID") throws if the table has no such column.
            result.Entries.Add(MakeEntry(item, Nothing, item("UniqueID"), recurrence))
        Next
        MarkDuplicateIds(result)
        Return result
    End Function

    ''' <summary>
    ''' Derives an entry's type, series key, support flag and hashed management id. A file node with
    ''' no Type attribute counts as supported type 0; a Type value that is not an integer makes the
    ''' entry unsupported.
    ''' </summary>
    Private Shared Function MakeEntry(row As Dictionary(Of String, Object), node As XElement, key As Object, recurrence As XElement) As VdmMcpSavedCalendarEntry
        Dim type As Integer, typeValue As Object = Nothing
        Dim supportedType = (node IsNot Nothing AndAlso Not row.ContainsKey("Type")) OrElse (row.TryGetValue("Type", typeValue) AndAlso Integer.TryParse(Convert.ToString(typeValue, Globalization.CultureInfo.InvariantCulture), type))
        Dim series = CStr(recurrence?.Attribute("Id")), parsed As Guid
        ' Normalizes the recurrence Id to lowercase hyphenated GUID form, so spellings that differ
        ' in case or braces share one series key. A non-GUID Id gives Nothing.
        Dim seriesKey As String = If(Guid.TryParse(series, parsed), parsed.ToString("D"), Nothing)
        Dim id = Convert.ToString(key, Globalization.CultureInfo.InvariantCulture)
        ' A file Pattern record's management id is built from its series key rather than its Id
        ' attribute.
        If node IsNot Nothing AndAlso type = CInt(AppointmentType.Pattern) AndAlso seriesKey IsNot Nothing Then id = "series:" & seriesKey
        ' Only Normal and Pattern entries with a non-blank id are supported, and a Pattern also
        ' needs a series key, so occurrence records are never selectable on their own.
        Dim supported = supportedType AndAlso ((type = CInt(AppointmentType.Normal) OrElse type = CInt(AppointmentType.Pattern)) AndAlso Not String.IsNullOrWhiteSpace(id) AndAlso (type <> CInt(AppointmentType.Pattern) OrElse seriesKey IsNot Nothing))
        ' Prefixes keep backends and file types apart before hashing. SQL key 42 becomes "sql:42"
        ' and a file node with Id abc becomes "file:<type>:abc"; Id is then "apt_" plus the digest
        ' of those UTF-8 bytes. A blank id leaves Id as Nothing.
        If Not String.IsNullOrWhiteSpace(id) Then id = If(node Is Nothing, "sql:", "file:" & type & ":") & id
        Return New VdmMcpSavedCalendarEntry With {
            .Id = If(String.IsNullOrWhiteSpace(id), Nothing, "apt_" & Digest(System.Text.Encoding.UTF8.GetBytes(id))),
            .Key = key, .Values = row, .Node = node, .Type = type, .SeriesId = series, .SeriesKey = seriesKey, .Recurrence = recurrence, .Supported = supported}
    End Function

    ''' <summary>
    ''' Any management id shared by two or more entries marks all of them unsupported, so Family
    ''' cannot pick one of several matches. Entries without an id are already unsupported and are
    ''' skipped.
    ''' </summary>
    Private Shared Sub MarkDuplicateIds(snapshot As VdmMcpSavedCalendarSnapshot)
        For Each duplicates In snapshot.Entries.Where(Function(item) item.Id IsNot Nothing).GroupBy(Function(item) item.Id).Where(Function(items) items.Count() > 1)
            For Each item In duplicates
                item.Supported = False
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the target entry first and, for a series, every other entry sharing its series key;
    ''' callers rely on index 0 being the target. A Normal entry is returned alone.
    ''' </summary>
    Friend Shared Function Family(snapshot As VdmMcpSavedCalendarSnapshot, id As String) As VdmMcpSavedCalendarEntry()
        Dim selected = snapshot.Entries.Where(Function(item) item.Id = id).ToArray()
        If selected.Length <> 1 OrElse Not selected(0).Supported Then
            Throw New McpException("Choose a supported one-time appointment or whole series by its exact management_id from list_saved_calendar_appointments. Missing/duplicate IDs are unsupported; select occurrences through their series management_id and occurrence discovery.")
        End If
        Dim target = selected(0)
        If target.Type = CInt(AppointmentType.Normal) Then Return selected
        ' Exactly one Pattern record may carry the series key; otherwise the series is ambiguous.
        If target.SeriesKey Is Nothing OrElse snapshot.Entries.AsEnumerable().Count(Function(item) item.Type = CInt(AppointmentType.Pattern) AndAlso item.SeriesKey = target.SeriesKey) <> 1 Then
            Throw New McpException("This series has an ambiguous native recurrence identity. No records were changed.")
        End If
        ' Linked records may only be the pattern and changed or deleted occurrences; any other
        ' type sharing the key aborts.
        If snapshot.Entries.Any(Function(item) item.SeriesKey = target.SeriesKey AndAlso Not {CInt(AppointmentType.Pattern), CInt(AppointmentType.ChangedOccurrence), CInt(AppointmentType.DeletedOccurrence)}.Contains(item.Type)) Then
            Throw New McpException("The series contains unsupported linked record types; edit it locally in VDM.")
        End If
        Return selected.Concat(snapshot.Entries.Where(Function(item) item IsNot target AndAlso item.SeriesKey = target.SeriesKey)).ToArray()
    End Function

    ''' <summary>
    ''' Hashes the family in the given order, using each file entry's compact XML or each SQL
    ''' entry's column values. A change to any member or to membership therefore changes the result.
    ''' </summary>
    Friend Shared Function FamilyRevision(items As IEnumerable(Of VdmMcpSavedCalendarEntry)) As String
        Return Digest(JsonSerializer.SerializeToUtf8Bytes(items.Select(Function(item) If(item.Node IsNot Nothing, CObj(item.Node.ToString(SaveOptions.DisableFormatting)), CObj(item.Values))).ToArray()))
    End Function

    ''' <summary>
    ''' Updates or deletes a saved appointment, a whole series, or one occurrence of a series. Both
    ''' the calendar revision and the family's own revision must still match. The final write is
    ''' handed to commit as an action, so the caller decides when it runs; the result is returned
    ''' once commit returns.
    ''' </summary>
    Friend Function MutateSaved(change As VdmMcpSavedCalendarChange, calendarRevision As String, columns As Dictionary(Of String, Object), operation As String, verify As Action, token As Threading.CancellationToken, commit As Action(Of Action)) As Object
        If configuration.CalendarUseSql Then Return MutateSavedSql(change, calendarRevision, columns, operation, verify, token, commit)
        Dim path = FilePath(), stream As FileStream = Nothing
        Try
            stream = New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            stream.Lock(0, Long.MaxValue)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            stream?.Dispose() : Throw New VdmMcpCalendarConflict("calendar_locked")
        End Try
        Using stream
            Try
                Dim current = Bytes(stream)
                ' The snapshot's XDocument is the one edited and saved below, so the Node
                ' references in selected point into it.
                Dim snapshot = SavedFileSnapshot(FileSnapshot(current))
                If snapshot.Revision <> calendarRevision Then Throw New VdmMcpCalendarConflict("calendar_changed")
                Dim selected = Family(snapshot, change.TargetId)
                If FamilyRevision(selected) <> change.TargetRevision Then Throw New VdmMcpCalendarConflict("appointment_changed")
                ' Occurrence scope allows only update; deletes must target the whole series.
                If change.Scope = "occurrence" AndAlso operation <> "update" Then Throw New McpException("A linked occurrence draft permits only a reviewed occurrence update.")
                Dim target = selected(0).Node
                If change.Scope = "occurrence" Then
                    ' OccurrenceTarget supplies the exception record for the chosen occurrence. An
                    ' existing exception for that index is replaced in place; otherwise the new
                    ' node is appended, subject to the 10,000-record limit.
                    Dim occurrence = VdmMcpSavedCalendarNative.OccurrenceTarget(selected, change.OccurrenceIndex.Value, change.OccurrenceStartLocal, configuration.CalendarTimeZone, change.Id)
                    Dim existing = VdmMcpSavedCalendarNative.OccurrenceException(selected, change.OccurrenceIndex.Value)
                    target = occurrence.Node
                    If existing Is Nothing Then
                        If snapshot.Entries.Count >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment limit.")
                        snapshot.Xml.Root.Add(target)
                    Else
                        existing.Node.ReplaceWith(target)
                    End If
                End If
                If operation = "delete" Then
                    ' Delete removes the target and every linked record of its family.
                    For Each item In selected : item.Node.Remove() : Next
                Else
                    For Each value In columns
                        ' RecurrenceInfo replaces the child element with a copy of the supplied
                        ' XElement. Other keys become attributes, with StartDate and EndDate
                        ' mapped to Start and End.
                        If value.Key = "RecurrenceInfo" Then
                            target.Element("RecurrenceInfo")?.Remove()
                            target.Add(New XElement(CType(value.Value, XElement)))
                        Else
                            Dim name = If(value.Key = "StartDate", "Start", If(value.Key = "EndDate", "End", value.Key))
                            ' Dates are written as month/day/year with 24-hour time in the
                            ' invariant culture; other values use invariant text conversion.
                            Dim text = If(TypeOf value.Value Is Date, CDate(value.Value).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Convert.ToString(value.Value, Globalization.CultureInfo.InvariantCulture))
                            target.SetAttributeValue(name, text)
                        End If
                    Next
                End If
                Dim result As Byte()
                Using memory As New MemoryStream()
                    snapshot.Xml.Save(memory, SaveOptions.DisableFormatting)
                    result = memory.ToArray()
                End Using
                If result.Length > MaximumBytes Then Throw New McpException("Calendar exceeds the 16 MiB limit.")
                ' The backup is taken before commit gets the chance to run the write.
                Dim backups = IO.Path.Combine(IO.Path.GetDirectoryName(path), "MCP-CalendarBackups")
                RejectLinks(backups)
                Directory.CreateDirectory(backups)
                File.WriteAllBytes(IO.Path.Combine(backups, Guid.NewGuid().ToString("N") & ".calendar"), current)
                verify()
                token.ThrowIfCancellationRequested()
                ' The write and its restore-on-failure run only when commit invokes this action,
                ' which rechecks verify and the token immediately before writing.
                commit(Sub()
                           verify()
                           token.ThrowIfCancellationRequested()
                           Try
                               stream.Position = 0
                               stream.Write(result)
                               stream.SetLength(result.Length)
                               stream.Flush(True)
                           Catch
                               Try
                                   stream.Position = 0
                                   stream.Write(current)
                                   stream.SetLength(current.Length)
                                   stream.Flush(True)
                               Catch
                                   Throw New IOException("Calendar write outcome is uncertain.")
                               End Try
                               Throw New VdmMcpCalendarConflict("calendar_write_rolled_back")
                           End Try
                       End Sub)
                ' affected_records is the family size for a delete and 1 otherwise.
                Return New With {.management_id = change.TargetId, .operation = operation, .occurrence_index = change.OccurrenceIndex, .linked_to_series = change.Scope = "occurrence", .affected_records = If(operation = "delete", selected.Length, 1), .backend = "file", .persisted = True, .calendar_revision = Digest(result)}
            Catch ex As OperationCanceledException
                Throw New VdmMcpCalendarConflict("cancelled_before_commit")
            Finally
                stream.Unlock(0, Long.MaxValue)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' SQL counterpart of MutateSaved: it rereads all rows under update locks in one serializable
    ''' transaction, checks both revisions, then issues one statement per affected row. The commit
    ''' is left to the commit action, and expected must come from ReadSaved.
    ''' </summary>
    Private Function MutateSavedSql(change As VdmMcpSavedCalendarChange, expected As String, columns As Dictionary(Of String, Object), operation As String, verify As Action, token As Threading.CancellationToken, commit As Action(Of Action)) As Object
        Using connection = SqlConnection()
            Try
                connection.Open()
            Catch ex As DbException
                Throw New VdmMcpCalendarConflict("calendar_unavailable")
            End Try
            Using transaction = connection.BeginTransaction(System.Data.IsolationLevel.Serializable)
                Dim committed As Boolean
                Try
                    Dim snapshot = SavedSqlSnapshot(connection, transaction)
                    If snapshot.Revision <> expected Then Throw New VdmMcpCalendarConflict("calendar_changed")
                    Dim selected = Family(snapshot, change.TargetId)
                    If FamilyRevision(selected) <> change.TargetRevision Then Throw New VdmMcpCalendarConflict("appointment_changed")
                    If change.Scope = "occurrence" AndAlso operation <> "update" Then Throw New McpException("A linked occurrence draft permits only a reviewed occurrence update.")
                    Dim target = selected(0)
                    If change.Scope = "occurrence" Then
                        ' When OccurrenceTarget returns an entry without a Key, no exception row
                        ' exists yet and one is inserted; otherwise the existing exception row is
                        ' updated by its key.
                        target = VdmMcpSavedCalendarNative.OccurrenceTarget(selected, change.OccurrenceIndex.Value, change.OccurrenceStartLocal, configuration.CalendarTimeZone, change.Id)
                    End If
                    Dim affected = 0
                    ' Delete runs one statement per family member; update runs one for the target.
                    For Each item In If(operation = "delete", selected, {target})
                        Using command = connection.CreateCommand()
                            command.Transaction = transaction
                            command.CommandTimeout = 15
                            If operation = "delete" Then
                                command.CommandText = "DELETE FROM [dbo].[Appointments] WHERE [UniqueID]=@id"
                            ElseIf change.Scope = "occurrence" AndAlso target.Key Is Nothing Then
                                If snapshot.Entries.Count >= 10_000 Then Throw New McpException("Calendar exceeds the 10000-appointment limit.")
                                InsertOccurrence(command, selected(0), target, columns)
                                verify()
                                token.ThrowIfCancellationRequested()
                                ' The insert copies from the parent row, so no returned key means
                                ' the parent row is gone.
                                If command.ExecuteScalar() Is Nothing Then Throw New VdmMcpCalendarConflict("appointment_changed")
                                affected += 1
                                Continue For
                            Else
                                ' Column names are concatenated into SQL, so only these names
                                ' pass; values always go through parameters.
                                Dim allowed = {"Subject", "Description", "Location", "StartDate", "EndDate", "TimeZoneId", "RecurrenceInfo", "DataFieldOne"}
                                ' With nothing to change, no statement runs and affected is not
                                ' incremented.
                                If columns.Count = 0 Then Continue For
                                If columns.Keys.Any(Function(key) Not allowed.Contains(key)) Then Throw New McpException("Unsupported calendar update column.")
                                ' Select's ordinal numbers the placeholders: keys Subject and
                                ' StartDate give "[Subject]=@v0,[StartDate]=@v1". The loop below
                                ' binds Values in the same order, which Dictionary keeps matching
                                ' Keys.
                                command.CommandText = "UPDATE [dbo].[Appointments] SET " & String.Join(",", columns.Keys.Select(Function(key, ordinal) $"[{key}]=@v{ordinal}")) & " WHERE [UniqueID]=@id"
                                Dim position = 0
                                For Each value In columns.Values
                                    Parameter(command, "@v" & position, If(TypeOf value Is XElement, CType(value, XElement).ToString(SaveOptions.DisableFormatting), value))
                                    position += 1
                                Next
                            End If
                            Parameter(command, "@id", item.Key)
                            verify()
                            token.ThrowIfCancellationRequested()
                            ' Each statement must touch exactly one row; zero means the row was
                            ' changed or removed since the snapshot.
                            If command.ExecuteNonQuery() <> 1 Then Throw New VdmMcpCalendarConflict("appointment_changed")
                            affected += 1
                        End Using
                    Next
                    verify()
                    token.ThrowIfCancellationRequested()
                    ' The transaction commits only when commit invokes this action. committed is
                    ' set just before Commit, so a Commit failure is not followed by a rollback.
                    commit(Sub()
                               verify()
                               token.ThrowIfCancellationRequested()
                               committed = True
                               transaction.Commit()
                           End Sub)
                    Return New With {.management_id = change.TargetId, .operation = operation, .occurrence_index = change.OccurrenceIndex, .linked_to_series = change.Scope = "occurrence", .affected_records = affected, .backend = "sql_server", .persisted = True}
                Catch ex As Exception
                    If committed Then Throw
                    transaction.Rollback()
                    If TypeOf ex Is VdmMcpCalendarConflict OrElse TypeOf ex Is McpException Then Throw
                    ' Unlike SaveSql, cancellation here becomes cancelled_before_commit.
                    If TypeOf ex Is OperationCanceledException Then Throw New VdmMcpCalendarConflict("cancelled_before_commit")
                    Throw New VdmMcpCalendarConflict("calendar_unavailable")
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Turns command into an INSERT…SELECT that creates a changed-occurrence row: merged values go
    ''' in as parameters and every other insertable column is copied from the parent row. The same
    ''' command first lists insertable columns from sys.columns, skipping identity, computed and
    ''' generated-always columns and those of system type 189.
    ''' </summary>
    Private Shared Sub InsertOccurrence(command As DbCommand, parent As VdmMcpSavedCalendarEntry, target As VdmMcpSavedCalendarEntry, columns As Dictionary(Of String, Object))
        Dim names As New List(Of String)()
        command.CommandText = "SELECT [name] FROM sys.columns WHERE object_id=OBJECT_ID(N'dbo.Appointments') AND is_identity=0 AND is_computed=0 AND system_type_id<>189 AND generated_always_type=0 ORDER BY column_id"
        Using reader = command.ExecuteReader()
            While reader.Read() : names.Add(reader.GetString(0)) : End While
        End Using
        ' UniqueID must not appear in the insertable list, since the insert relies on the database
        ' generating it for OUTPUT.
        If names.Count = 0 OrElse names.Contains("UniqueID") Then Throw New McpException("The SQL calendar identity layout is unsupported for a linked exception insert.")
        ' Type 3 and the occurrence's recurrence XML are added to the caller's columns. Because
        ' the initializer uses Add, columns must not already contain Type or RecurrenceInfo.
        Dim merged As New Dictionary(Of String, Object)(columns, StringComparer.Ordinal) From {{"Type", 3}, {"RecurrenceInfo", target.Recurrence.ToString(SaveOptions.DisableFormatting)}}
        ' Start and end default to the target occurrence's times when the caller does not change
        ' them.
        If Not merged.ContainsKey("StartDate") Then merged("StartDate") = VdmMcpSavedCalendarNative.Time(target, "StartDate")
        If Not merged.ContainsKey("EndDate") Then merged("EndDate") = VdmMcpSavedCalendarNative.Time(target, "EndDate")
        If merged.Keys.Any(Function(name) Not names.Contains(name)) Then Throw New McpException("The SQL calendar is missing a required native exception column.")
        ' Brackets a column name and doubles any ], so a]b becomes [a]]b].
        Dim quote As Func(Of String, String) = Function(name) "[" & name.Replace("]", "]]") & "]"
        Dim selected As New List(Of String)()
        ' Placeholders are numbered by position in the column list. For columns Type, Subject and
        ' StartDate, with Type and StartDate supplied, the select list is @v0,[Subject],@v2.
        For Each name In names
            If merged.ContainsKey(name) Then
                Dim placeholder = "@v" & selected.Count
                Parameter(command, placeholder, merged(name))
                selected.Add(placeholder)
            Else
                selected.Add(quote(name))
            End If
        Next
        ' @source selects the parent row whose remaining column values are copied.
        Parameter(command, "@source", parent.Key)
        command.CommandText = "INSERT INTO [dbo].[Appointments] (" & String.Join(",", names.Select(quote)) & ") OUTPUT INSERTED.[UniqueID] SELECT " & String.Join(",", selected) & " FROM [dbo].[Appointments] WHERE [UniqueID]=@source"
    End Sub
End Class
