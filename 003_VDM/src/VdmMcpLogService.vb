' Serves read-only MCP access to daily native log files in one configured directory. Discovery
' lists the matching files into a catalog. Read, runs and summary each capture a bounded tail of
' one catalogued file into a snapshot of parsed, profile-scoped and redacted records, then page
' through it. RunAsync runs one operation at a time, checks access before and after the work, and
' hands the work to Execute on a pool thread. Catalogs and snapshots live in dictionaries guarded
' by stateLock, expire after 15 minutes and are capped per dictionary. Option Compare Text makes
' every string = and <> in the file case-insensitive.
Option Compare Text
Imports System.Globalization
Imports System.Text.Json
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ModelContextProtocol

''' <summary> Read-only native log projection served from an immutable bounded file snapshot. </summary>
Partial Friend NotInheritable Class VdmMcpLogService
    ''' <summary>
    ''' Capture keeps at most the last 8 MiB of a file and the last 50,000 complete lines of that
    ''' window, and stops once 25,000 matching records are parsed. Lines over 64 KiB are skipped.
    ''' MaxFiles bounds the candidates seen during discovery, and MaxSnapshots caps the catalog
    ''' dictionary as well as the snapshot dictionary.
    ''' </summary>
    Private Const MaxBytes As Integer = 8 * 1024 * 1024, MaxLines As Integer = 50000, MaxRecords As Integer = 25000, MaxLineBytes As Integer = 64 * 1024, MaxFiles As Integer = 1000, MaxSnapshots As Integer = 8
    ''' <summary>
    ''' The culture is cloned at construction, so timestamp parsing and the reported
    ''' timestamp_culture keep that culture even if the thread culture changes later. The profile
    ''' set is a case-insensitive copy of the connection factory keys taken once, here.
    ''' </summary>
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration, approve As Action(Of String), profiles As HashSet(Of String), culture As CultureInfo = CType(CultureInfo.CurrentCulture.Clone(), CultureInfo)
    ''' <summary>
    ''' The gate lets only one RunAsync call work at a time. stateLock guards active and both
    ''' dictionaries, which are keyed by GUID ids compared ordinally.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1), stateLock As New Object, snapshots As New Dictionary(Of String, Snapshot)(StringComparer.Ordinal), catalogs As New Dictionary(Of String, Catalog)(StringComparer.Ordinal)
    ''' <summary>
    ''' Only Clear assigns this field, and it sets it to False, so after Clear every later call
    ''' fails in RequireAccess.
    ''' </summary>
    Private active As Boolean = True
    ''' <summary>
    ''' Metadata for one discovered file. Id is a fresh random GUID, which becomes the file_id
    ''' handed to clients, so FullPath never leaves the server.
    ''' </summary>
    Private NotInheritable Class NativeFile
        Public Id As String = Guid.NewGuid().ToString("N"), FullPath, Day As String : Public Bytes As Long : Public ModifiedUtc As DateTime
    End Class
    ''' <summary>
    ''' One discovery result. Files are held newest day first, and Status records whether the
    ''' directory or some of its files could not be read.
    ''' </summary>
    Private NotInheritable Class Catalog
        Public Id As String = Guid.NewGuid().ToString("N"), CreatedUtc As DateTime = DateTime.UtcNow, Files As NativeFile(), Status As String
    End Class
    ''' <summary>
    ''' One captured, parsed and filtered view of a file. Filter is the FilterKey fingerprint used
    ''' to reject paging with changed filters. Source is a copy holding the file's size and write
    ''' time at capture, for SourceChanged. Revision hashes the captured bytes.
    ''' </summary>
    Private NotInheritable Class Snapshot
        Public Id As String = Guid.NewGuid().ToString("N"), CreatedUtc As DateTime = DateTime.UtcNow, Filter As String, Source As NativeFile, Revision As String, Records As VdmMcpLogRecord(), Diagnostics As VdmMcpLogDiagnostics
    End Class

    Friend Sub New(ByVal value As VdmMcpRuntimeConfiguration, ByVal approveProfile As Action(Of String))
        configuration = value
        approve = approveProfile
        profiles = New HashSet(Of String)(value.ConnectionFactories.Keys, StringComparer.OrdinalIgnoreCase)
    End Sub
    ''' <summary>
    ''' Sets active to False and drops all retained catalogs and snapshots. A RunAsync already in
    ''' progress then fails in its RequireAccess checks and does not return or store its result.
    ''' </summary>
    Friend Sub Clear()
        SyncLock stateLock
            active = False
            snapshots.Clear()
            catalogs.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Session state is checked under the lock. Scheduler access and the profile count come from
    ''' the configuration and need no lock. This runs at the start and end of RunAsync and again
    ''' before a new catalog or snapshot is stored.
    ''' </summary>
    Private Sub RequireAccess()
        SyncLock stateLock
            If Not active Then Throw New McpException("The MCP log session changed. Discover logs again in the current session.")
        End SyncLock
        If configuration.SchedulerAccess < VdmMcpSchedulerAccess.Browse OrElse profiles.Count = 0 Then _
        Throw New McpException("Log reading requires Scheduler Browse and an enabled connection profile. Only the VDM user can grant access.")
    End Sub

    ''' <summary>
    ''' Cancellation while waiting for the gate throws before the Try block, so the gate is released
    ''' only when it was actually acquired. The verify callback belongs to the caller and runs on
    ''' both sides of the work.
    ''' </summary>
    Friend Async Function RunAsync(ByVal operation As String, ByVal request As VdmMcpLogRequest, ByVal verify As Action, ByVal token As CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            RequireAccess() : verify() : token.ThrowIfCancellationRequested()
            Validate(request)
            ' The checks after the work stop a result from being returned if the session was
            ' cleared, access changed or cancellation was requested while the file was being read.
            Dim result = Await Task.Run(Function() Execute(operation, request, token), token).ConfigureAwait(False) : RequireAccess() : verify() : token.ThrowIfCancellationRequested()
            ' For read, runs and summary, the profile is approved again after success. Execute
            ' already approved it before capturing.
            If operation <> "discover" Then approve(request.ConnectionId)
            Return result
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Category and severity are checked with array Contains, which uses default string equality
    ''' and not Option Compare Text, so these values must match the lowercase literals exactly.
    ''' </summary>
    Private Shared Sub Validate(ByVal request As VdmMcpLogRequest)
        If request Is Nothing Then Throw New McpException("Supply a log request.")
        If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then Throw New McpException("Use offset >= 0 and limit 1–100.")
        If Not {"all", "application", "scheduler", "web"}.Contains(request.Category) Then Throw New McpException("category must be all, application, scheduler or web.")
        If Not {"all", "info", "success", "warning", "error"}.Contains(request.Severity) Then Throw New McpException("level must be all, info, success, warning or error.")
        If request.ProcessId.HasValue AndAlso request.ProcessId.Value < 0 Then Throw New McpException("process_id must be >= 0.")
        ' Record times are DateTimeKind.Unspecified and are compared to these bounds directly, so
        ' bounds marked UTC are rejected rather than silently compared as if they were local.
        If (request.FromLocal.HasValue AndAlso request.FromLocal.Value.Kind = DateTimeKind.Utc) OrElse (request.ToLocal.HasValue AndAlso request.ToLocal.Value.Kind = DateTimeKind.Utc) Then Throw New McpException("Use local timestamps without a UTC suffix; native log timestamps contain no time-zone offset.")
        If request.FromLocal.HasValue AndAlso request.ToLocal.HasValue AndAlso request.FromLocal.Value > request.ToLocal.Value Then Throw New McpException("from_local must not be later than to_local.")
        ' Identifiers and exact-match filters that are Nothing are skipped. The others are capped
        ' at 512 characters and may contain no control characters.
        For Each value In {request.FileId, request.SnapshotId, request.ConnectionId, request.Appointment, request.AppointmentWindow, request.Job, request.View, request.Execution}
            If value IsNot Nothing AndAlso (value.Length > 512 OrElse value.Any(Function(ch) Char.IsControl(ch))) Then Throw New McpException("Log identifiers and exact-match filters must be at most 512 characters without control characters.")
        Next
    End Sub

    ''' <summary>
    ''' For read, runs and summary, the connection_id must be one of the configured profiles.
    ''' TryParse uses it to keep only that profile's lines. The summary always covers every record
    ''' in the snapshot, not just the requested page.
    ''' </summary>
    Private Function Execute(ByVal operation As String, ByVal request As VdmMcpLogRequest, ByVal token As CancellationToken) As Object
        If operation = "discover" Then Return Discover(request, token)
        If Not {"read", "runs", "summary"}.Contains(operation) Then Throw New McpException("Unknown read-only log operation.")
        If String.IsNullOrWhiteSpace(request.ConnectionId) OrElse Not profiles.Contains(request.ConnectionId) Then _
        Throw New McpException("Supply an enabled connection_id. Unscoped records and other profiles are never returned.")
        approve(request.ConnectionId)
        Dim current = GetSnapshot(request, token), summary As Object = Summarize(current.Records)
        ' Compares the file's current size and write time with those stored at capture, so clients
        ' can tell whether the snapshot is stale.
        Dim changed = SourceChanged(current.Source)
        If operation = "summary" Then Return New With {Key .snapshot_id = current.Id, Key .file_id = current.Source.Id, Key .capture_revision = current.Revision, Key .source_file_id = current.Source.Id, Key .captured_at_utc = current.CreatedUtc, Key .native_log_time_zone = configuration.LogTimeZone, Key .timestamp_culture = culture.Name, Key .log_directory_changed_since_capture = changed, Key .summary = summary, Key .diagnostics = current.Diagnostics, Key .unscoped_records_visible = False}
        If operation = "runs" Then
            ' Records are sorted newest first, and GroupBy keeps that order inside each group and
            ' orders groups by first appearance. So first is the newest record of its group,
            ' first_error is the newest error message, and groups run newest first.
            Dim groups = current.Records.GroupBy(Function(item) RunKey(item)).Select(Function(group)
                                                                                         Dim first = group.First()
                                                                                         ' run_id is the hex hash of the group's JSON key, so
                                                                                         ' the same field values always give the same run_id.
                                                                                         Return New With {Key .run_id = Hash(Encoding.UTF8.GetBytes(group.Key)), Key .process_id = first.process_id, Key .appointment_master_job = first.appointment_master_job, Key .appointment_window = first.appointment_window, Key .job = first.job, Key .view = first.view, Key .execution = first.execution, Key .category = first.category, Key .summary = Summarize(group.ToArray()), Key .first_error = group.FirstOrDefault(Function(item) item.level = "error")?.message}
                                                                                     End Function).ToArray()
            ' Paging applies to the list of groups, not to the records, so total_runs and
            ' next_offset count groups.
            Return New With {Key .snapshot_id = current.Id, Key .file_id = current.Source.Id, Key .capture_revision = current.Revision, Key .source_file_id = current.Source.Id, Key .captured_at_utc = current.CreatedUtc, Key .native_log_time_zone = configuration.LogTimeZone, Key .timestamp_culture = culture.Name, Key .log_directory_changed_since_capture = changed, Key .runs = groups.Skip(request.Offset).Take(request.Limit).ToArray(), Key .total_runs = groups.Length, Key .offset = request.Offset, Key .limit = request.Limit, Key .next_offset = NextOffset(request, groups.Length), Key .group_key_fields = {"Process", "Appointment/Master Job", "Appointment Window", "Job", "View", "Execution", "Category"}, Key .explanation = "Log-context groups, not proof of distinct execution attempts or scheduler completion. Process IDs can be reused; groups are scoped to this file snapshot.", Key .summary = summary, Key .diagnostics = current.Diagnostics, Key .unscoped_records_visible = False}
        End If
        ' The read operation pages the records newest first, as Capture sorted them.
        Return New With {Key .snapshot_id = current.Id, Key .file_id = current.Source.Id, Key .capture_revision = current.Revision, Key .source_file_id = current.Source.Id, Key .captured_at_utc = current.CreatedUtc, Key .native_log_time_zone = configuration.LogTimeZone, Key .timestamp_culture = culture.Name, Key .log_directory_changed_since_capture = changed, Key .records = current.Records.Skip(request.Offset).Take(request.Limit).ToArray(), Key .total_records = current.Records.Length, Key .offset = request.Offset, Key .limit = request.Limit, Key .next_offset = NextOffset(request, current.Records.Length), Key .summary = summary, Key .diagnostics = current.Diagnostics, Key .unscoped_records_visible = False}
    End Function

    ''' <summary>
    ''' The sum is taken in Long so an offset near Integer.MaxValue cannot overflow. Example: offset
    ''' 90 and limit 10 return Nothing when the count is 100, because 100 &gt;= 100, and return 100
    ''' when the count is 101.
    ''' </summary>
    Private Shared Function NextOffset(ByVal request As VdmMcpLogRequest, ByVal count As Integer) As Integer?
        If CLng(request.Offset) + request.Limit >= count Then Return Nothing
        Return request.Offset + request.Limit
    End Function

    ''' <summary>
    ''' A supplied snapshot_id reuses the retained catalog, so later pages see the same file list
    ''' and file ids. Without it, a fresh catalog is built, and only at offset 0.
    ''' </summary>
    Private Function Discover(ByVal request As VdmMcpLogRequest, ByVal token As CancellationToken) As Object
        Dim current As Catalog = Nothing
        SyncLock stateLock
            Expire()
            If Not String.IsNullOrWhiteSpace(request.SnapshotId) AndAlso Not catalogs.TryGetValue(request.SnapshotId, current) Then Throw New McpException("The discovery snapshot expired or changed. Discover again with offset 0.")
        End SyncLock
        If current Is Nothing Then
            If request.Offset <> 0 Then Throw New McpException("Discovery pagination requires the returned snapshot_id. Start at offset 0.")
            Dim enumerated As New List(Of NativeFile), root = RootPath(), status = "available"
            If root Is Nothing OrElse Not Directory.Exists(root) Then
                status = "log_directory_unavailable"
            Else
                Try
                    Dim candidates = 0
                    ' Only files directly in the root are considered. A matching name is
                    ' VDMJobLog_, eight digits and .txt, which is 22 characters, and characters 10
                    ' to 17 must parse as yyyyMMdd. Other matches are counted but skipped.
                    For Each filePath In Directory.EnumerateFiles(root, "VDMJobLog_*.txt", SearchOption.TopDirectoryOnly)
                        ' The bound counts every pattern match, even names later skipped. The
                        ' resulting McpException is not caught by the surrounding handlers, so
                        ' discovery fails as a whole rather than returning a partial list.
                        token.ThrowIfCancellationRequested() : candidates += 1 : If candidates > MaxFiles Then Throw New McpException("The native log directory exceeds the 1000-candidate-file discovery bound.")
                        Dim name = Path.GetFileName(filePath), parsedDay As Date
                        If name.Length = 22 AndAlso Date.TryParseExact(name.Substring(10, 8), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDay) Then
                            Try
                                ' A file that sits outside the root, is a link, or cannot be
                                ' examined is left out, and the catalog status becomes
                                ' some_files_unavailable.
                                CheckPath(filePath)
                                Dim info As New FileInfo(filePath) : enumerated.Add(New NativeFile With {.FullPath = filePath, .Day = parsedDay.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), .Bytes = info.Length, .ModifiedUtc = info.LastWriteTimeUtc})
                            Catch ex As IOException
                                status = "some_files_unavailable"
                            Catch ex As UnauthorizedAccessException
                                status = "some_files_unavailable"
                            Catch ex As McpException
                                status = "some_files_unavailable"
                            End Try
                        End If
                    Next
                Catch ex As UnauthorizedAccessException
                    ' If enumeration itself fails partway, files already collected are kept, but
                    ' the status reports the directory as unavailable.
                    status = "log_directory_unavailable"
                Catch ex As IOException
                    status = "log_directory_unavailable"
                End Try
            End If
            ' Days are yyyy-MM-dd strings, so an ordinal descending sort puts the newest day
            ' first.
            current = New Catalog With {.Files = enumerated.OrderByDescending(Function([file]) [file].Day, StringComparer.Ordinal).ToArray(), .Status = status}
            SyncLock stateLock
                ' The access check is repeated under the lock so a catalog built while Clear ran
                ' is never stored. One entry may be evicted so the count stays within
                ' MaxSnapshots.
                RequireAccess()
                TrimOldest(catalogs)
                catalogs.Add(current.Id, current)
            End SyncLock
        End If
        ' Only ids, days, sizes and times are returned, never paths or content. The paging counts
        ' come from the retained file array.
        Return New With {Key .snapshot_id = current.Id, Key .captured_at_utc = current.CreatedUtc, Key .status = current.Status, Key .files = current.Files.Skip(request.Offset).Take(request.Limit).Select(Function([file]) New With {Key .file_id = [file].Id, Key .day = [file].Day, Key .bytes = [file].Bytes, Key .modified_at_utc = [file].ModifiedUtc, Key .readable = True}).ToArray(), Key .total_files = current.Files.Length, Key .offset = request.Offset, Key .limit = request.Limit, Key .next_offset = NextOffset(request, current.Files.Length), Key .explanation = "Native daily application logs mix application, scheduler/service and web records. Category/profile filtering applies when reading. Discovery contains file metadata only, never paths or log content. Reuse snapshot_id for stable discovery pagination.", Key .limits = New With {.max_files = MaxFiles, .max_bytes = MaxBytes, .max_lines = MaxLines, .max_records = MaxRecords, .max_page = 100, .retention_minutes = 15}, Key .unscoped_records_visible = False}
    End Function

    Private Function GetSnapshot(ByVal request As VdmMcpLogRequest, ByVal token As CancellationToken) As Snapshot
        ' The fingerprint is built before any lookup, because a reused snapshot must have been
        ' captured with the same file, profile and filters.
        Dim filterValue = FilterKey(request), result As Snapshot = Nothing, source As NativeFile = Nothing
        SyncLock stateLock
            Expire()
            If Not String.IsNullOrWhiteSpace(request.SnapshotId) Then
                ' Comparing fingerprints with <> is case-insensitive under Option Compare Text.
                ' FilterKey has already uppercased the free-text filters.
                If Not snapshots.TryGetValue(request.SnapshotId, result) Then Throw New McpException("Log snapshot expired or belongs to another session. Read the file again at offset 0 without snapshot_id.")
                If result.Filter <> filterValue Then Throw New McpException("Reuse the original file_id, connection_id and filters when paging a log snapshot. For changed filters start at offset 0 without snapshot_id.")
                Return result
            End If
            ' A new capture can only start the paging sequence. Later offsets must name the
            ' snapshot that the first page created.
            If request.Offset <> 0 Then Throw New McpException("Log pagination requires snapshot_id from the first read. Start at offset 0.")
            ' The file id is searched for in every retained catalog, so a file from an older
            ' discovery stays readable until that catalog expires or is evicted.
            For Each entry In catalogs.Values
                source = entry.Files.FirstOrDefault(Function([file]) [file].Id = request.FileId) : If source IsNot Nothing Then Exit For
            Next
        End SyncLock
        If source Is Nothing Then Throw New McpException("file_id is unavailable. Discover native logs in this MCP session first.")
        ' Capture runs outside the lock so a long file read does not block Clear or other state
        ' checks.
        result = Capture(source, request, filterValue, token)
        SyncLock stateLock
            RequireAccess()
            TrimOldest(snapshots)
            snapshots.Add(result.Id, result)
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' Removes catalogs and snapshots older than 15 minutes. It runs only from Discover and
    ''' GetSnapshot while stateLock is held, so expiry happens lazily when the next call arrives.
    ''' </summary>
    Private Sub Expire()
        Dim cutoff = DateTime.UtcNow.AddMinutes(-15)
        For Each id In snapshots.Where(Function(item) item.Value.CreatedUtc < cutoff).Select(Function(item) item.Key).ToArray() : snapshots.Remove(id) : Next
        For Each id In catalogs.Where(Function(item) item.Value.CreatedUtc < cutoff).Select(Function(item) item.Key).ToArray() : catalogs.Remove(id) : Next
    End Sub
    ''' <summary>
    ''' When the dictionary already holds MaxSnapshots entries, the entry whose key enumerates first
    ''' is removed, so the caller's following Add keeps the count at eight.
    ''' </summary>
    Private Shared Sub TrimOldest(Of T)(ByVal items As Dictionary(Of String, T))
        If items.Count >= MaxSnapshots Then items.Remove(items.Keys.First())
    End Sub
    ''' <summary>
    ''' The path is checked before opening, and the opened handle is resolved and checked again
    ''' before and after reading. This way the file actually read must also lie directly in the
    ''' root. Sharing ReadWrite and Delete lets the logging process keep writing during capture.
    ''' </summary>
    Private Function Capture(ByVal source As NativeFile, ByVal request As VdmMcpLogRequest, ByVal fingerprint As String, ByVal token As CancellationToken) As Snapshot
        Dim watch As Stopwatch = Stopwatch.StartNew(), diagnostic As New VdmMcpLogDiagnostics(), raw As Byte() = Nothing, sourceModified As DateTime
        Try
            CheckPath(source.FullPath) : sourceModified = File.GetLastWriteTimeUtc(source.FullPath)
            Using stream As New FileStream(source.FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 8192, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                ' Only the tail is read. Example: a 10 MiB file gives a captured_start_byte of 2
                ' MiB, reads 8 MiB and sets tail_window_used. CInt is safe here because count
                ' never exceeds MaxBytes.
                CheckHandle(stream.SafeFileHandle) : Dim length = stream.Length : diagnostic.source_bytes_at_capture = length : diagnostic.captured_start_byte = Math.Max(0L, length - MaxBytes) : diagnostic.tail_window_used = diagnostic.captured_start_byte > 0L : Dim count = CInt(length - diagnostic.captured_start_byte) : raw = New Byte(count - 1) {} : stream.Position = diagnostic.captured_start_byte : Dim filled = 0
                While filled < count
                    ' The async read is waited on synchronously because this already runs on a
                    ' pool thread. A zero-byte read before the buffer is full means the file
                    ' shrank, and the capture is abandoned.
                    token.ThrowIfCancellationRequested() : Dim read = stream.ReadAsync(raw.AsMemory(filled, Math.Min(8192, count - filled)), token).AsTask().GetAwaiter().GetResult() : If read = 0 Then Throw New McpException("The log was truncated during capture. Retry a fresh snapshot; no records were returned.")
                    filled += read
                End While
                ' A different length or write time after the read marks the capture as possibly
                ' inconsistent, but it is still used.
                CheckHandle(stream.SafeFileHandle) : diagnostic.file_changed_during_capture = stream.Length <> length OrElse File.GetLastWriteTimeUtc(source.FullPath) <> sourceModified
            End Using
        Catch ex As IOException
            ' McpExceptions from the path and handle checks are not caught here and reach the
            ' caller unchanged.
            Throw New McpException("The native log file is unavailable or locked. Discover again or retry a fresh snapshot; no file was modified.")
        Catch ex As UnauthorizedAccessException
            Throw New McpException("The native log file cannot be read with this Windows account.")
        End Try
        diagnostic.bytes_captured = raw.Length
        Dim lines As New List(Of Integer)(), nextStart = 0, leading = 0, tailLine = 0, records As New List(Of VdmMcpLogRecord)
        ' When only a tail was read, its first line probably starts mid-line, so everything up to
        ' the first LF is skipped. If the window holds no LF, IndexOf gives -1, leading becomes 0
        ' and is then set to raw.Length, so no lines are parsed.
        If diagnostic.tail_window_used Then leading = Array.IndexOf(raw, CByte(10)) + 1 : diagnostic.leading_partial_line_ignored = True : If leading = 0 Then leading = raw.Length
        nextStart = leading
        ' lines collects the start offset of each LF-terminated line. After the loop, nextStart
        ' points at any unterminated remainder.
        For index = leading To raw.Length - 1
            If index Mod 8192 = 0 Then token.ThrowIfCancellationRequested()
            If raw(index) <> 10 Then Continue For
            lines.Add(nextStart) : nextStart = index + 1
        Next
        ' An unterminated final line may still be in progress and is not parsed. Only the last
        ' MaxLines complete lines are scanned; tailLine is the index of the oldest one kept.
        diagnostic.incomplete_final_line_ignored = nextStart < raw.Length : tailLine = Math.Max(0, lines.Count - MaxLines) : diagnostic.line_limit_reached = tailLine > 0
        Dim text As String
        ' Scanning runs from the newest line backwards, so the record and time limits drop the
        ' oldest lines first.
        For index = lines.Count - 1 To tailLine Step -1
            token.ThrowIfCancellationRequested() : If watch.Elapsed > TimeSpan.FromSeconds(15) Then diagnostic.time_limit_reached = True : Exit For
            ' A line's length is the next line's start, or nextStart for the last line, minus its
            ' LF and its own start. Example: starts 0 and 12 with nextStart 20 give lengths 11 and
            ' 7.
            Dim start = lines(index), length = If(index + 1 < lines.Count, lines(index + 1), nextStart) - 1 - start : diagnostic.scanned_complete_lines += 1
            If length > MaxLineBytes Then diagnostic.oversized_lines += 1 : Continue For
            Try
                ' NativeEncoding throws on invalid UTF-8, so broken byte sequences count as
                ' malformed instead of being silently replaced. A trailing CR and a leading BOM
                ' character are removed.
                text = NativeEncoding.GetString(raw, start, length).TrimEnd(ChrW(13)).TrimStart(ChrW(65279))
            Catch ex As DecoderFallbackException
                diagnostic.malformed_records += 1 : Continue For
            End Try
            If String.IsNullOrWhiteSpace(text) Then Continue For
            Dim parsed As VdmMcpLogRecord = Nothing
            ' TryParse keeps only lines of the requested profile and counts the rejected ones.
            ' Matches then applies the category, level, process, time and grouping filters.
            If Not TryParse(text, request.ConnectionId, parsed, diagnostic) OrElse Not Matches(parsed, request) Then Continue For
            ' Line numbers are reported only when the whole file was captured, because in a tail
            ' window index + 1 is not the line's position in the file. record_id hashes the file
            ' id and the line's absolute byte offset.
            parsed.source_line = If(diagnostic.tail_window_used, Nothing, CType(index + 1, Integer?)) : parsed.record_id = Hash(Encoding.UTF8.GetBytes(source.Id & ":" & (diagnostic.captured_start_byte + start).ToString(CultureInfo.InvariantCulture))) : records.Add(parsed)
            ' The limit is flagged only if older lines were actually left unscanned.
            If records.Count >= MaxRecords Then diagnostic.record_limit_reached = index > tailLine : Exit For
        Next
        ' complete_source is True only when the whole file was read and no line was dropped for
        ' size, decoding, the line, record or time bounds, or an unfinished last line, and the
        ' file did not change during the read.
        diagnostic.complete_source = Not diagnostic.tail_window_used AndAlso Not diagnostic.line_limit_reached AndAlso Not diagnostic.record_limit_reached AndAlso Not diagnostic.time_limit_reached AndAlso Not diagnostic.incomplete_final_line_ignored AndAlso diagnostic.malformed_records <= 0 AndAlso diagnostic.oversized_lines <= 0 AndAlso Not diagnostic.file_changed_during_capture
        diagnostic.notices = {"Only exact approved-profile records are included. Unscoped and other-profile entries are omitted.", "Native timestamps have no offset; reported local times use the captured Windows time zone and timestamp culture. Historical culture changes can make dates ambiguous.", "Snapshot pagination is immutable for 15 minutes while retained; it does not follow live appends. Start a fresh snapshot to refresh.", "Messages and grouping text are bounded and redacted; user/workstation/session identifiers, server/database connection details and arbitrary native fields are not projected.", "SQL statement text is withheld; readable diagnostic text before it is retained. Credential assignments, authorization values and recognizable secret tokens are redacted. No source SQL, scheduler job, email or database connection was executed."}
        ' The stored Source holds the size and write time seen at capture, which is what
        ' SourceChanged compares against later. Revision changes whenever the file id, size,
        ' window start or captured bytes differ. The stable descending sort keeps scan order for
        ' equal timestamps.
        Return New Snapshot With {.Source = New NativeFile With {.Id = source.Id, .FullPath = source.FullPath, .Day = source.Day, .Bytes = diagnostic.source_bytes_at_capture, .ModifiedUtc = sourceModified}, .Filter = fingerprint, .Revision = Hash(Encoding.UTF8.GetBytes(source.Id & ":" & diagnostic.source_bytes_at_capture.ToString(CultureInfo.InvariantCulture) & ":" & diagnostic.captured_start_byte.ToString(CultureInfo.InvariantCulture) & ":" & Hash(raw))), .Records = records.OrderByDescending(Function(item) item.LocalTime).ToArray(), .Diagnostics = diagnostic}
    End Function

    ''' <summary>
    ''' Parses a line of the form: timestamp | header fields | Connection Information | Name:
    ''' profile | Message: or Error: text, with an optional | Location: suffix. Any ambiguity counts
    ''' the line as malformed and returns False.
    ''' </summary>
    Private Function TryParse(ByVal line As String, ByVal profile As String, ByRef result As VdmMcpLogRecord, ByVal diagnostic As VdmMcpLogDiagnostics) As Boolean
        Dim separator = line.IndexOf(" | ", StringComparison.Ordinal), timestamp As Date, messageIndex As Integer, headerText As String, connectionIndex As Integer, connectionText As String, unscoped As Boolean, connection As Dictionary(Of String, String), equals As Integer, runType As String, envelope As Integer, message As String, location As String, locationIndex As Integer, logId As Integer
        ' The culture captured at construction is tried first, then the invariant culture.
        If separator < 1 OrElse Not (Date.TryParse(line.Substring(0, separator), culture, DateTimeStyles.AllowWhiteSpaces, timestamp) OrElse Date.TryParse(line.Substring(0, separator), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, timestamp)) Then diagnostic.malformed_records += 1 : Return False
        ' The earlier of the Message and Error markers starts the message. equals holds the Error
        ' marker's position here.
        messageIndex = line.IndexOf(" | Message: ", separator, StringComparison.Ordinal) : equals = line.IndexOf(" | Error: ", separator, StringComparison.Ordinal)
        If messageIndex < 0 OrElse (equals >= 0 AndAlso equals < messageIndex) Then messageIndex = equals
        If messageIndex < 0 Then diagnostic.malformed_records += 1 : Return False
        ' The header must hold exactly one Connection Information marker, and the text after the
        ' message marker may hold no further Message or Error marker. Otherwise the line's
        ' boundaries cannot be trusted.
        headerText = line.Substring(separator + 3, messageIndex - separator - 3) : connectionIndex = headerText.IndexOf(" | Connection Information | ", StringComparison.Ordinal) : If connectionIndex < 0 OrElse headerText.IndexOf(" | Connection Information | ", connectionIndex + 1, StringComparison.Ordinal) >= 0 OrElse line.IndexOf(" | Message: ", messageIndex + 1, StringComparison.Ordinal) >= 0 OrElse line.IndexOf(" | Error: ", messageIndex + 1, StringComparison.Ordinal) >= 0 Then diagnostic.malformed_records += 1 : Return False
        ' A connection section that does not start with Name: is counted as unscoped or another
        ' profile's, not as malformed.
        connectionText = headerText.Substring(connectionIndex + " | Connection Information | ".Length) : If Not connectionText.StartsWith("Name: ", StringComparison.Ordinal) Then diagnostic.unscoped_or_other_profile_records += 1 : Return False
        connectionText = connectionText.Substring(6) : If connectionText.Contains(" | ", StringComparison.Ordinal) Then diagnostic.malformed_records += 1 : Return False
        ' unscoped ends True only for the requested profile, matched case-insensitively. Example
        ' with profile Prod: Prod and Prod, Server: x are kept, while Prod2 and Prod, Other are
        ' rejected.
        unscoped = String.Equals(connectionText, profile, StringComparison.OrdinalIgnoreCase)
        If connectionText.StartsWith(profile & ", ", StringComparison.OrdinalIgnoreCase) Then Dim suffix = connectionText.Substring(profile.Length + 2) : unscoped = suffix.Length = 0 OrElse suffix.StartsWith("Server: ", StringComparison.Ordinal) OrElse suffix.StartsWith("Database: ", StringComparison.Ordinal)
        If Not unscoped Then diagnostic.unscoped_or_other_profile_records += 1 : Return False
        ' Header parts before the connection marker are split into key: value pairs. A repeated
        ' key makes the line malformed rather than letting one value silently win.
        connection = New Dictionary(Of String, String)(StringComparer.Ordinal) : For Each part In headerText.Substring(0, connectionIndex).Split(New String() {" | "}, StringSplitOptions.None)
            Dim colon = part.IndexOf(":"c)
            If colon < 1 Then
                ' Parts without a colon are ignored unless they equal one of two literal markers,
                ' which mark the record as web. The comparison is case-insensitive under Option
                ' Compare Text.
                If part = "Web API Request" OrElse part = "QuaneVo" Then connection("Web") = "true"
                Continue For
            End If
            Dim key = part.Substring(0, colon).Trim() : If connection.ContainsKey(key) Then diagnostic.malformed_records += 1 : Return False
            connection.Add(key, part.Substring(colon + 1).Trim())
        Next
        runType = Field(connection, "Log Type").ToLowerInvariant()
        ' Both Process ID and a Log Type of info, success, warning or error are required. A
        ' missing field reads as an empty string and fails.
        Dim pid As Integer : If Not Integer.TryParse(Field(connection, "Process ID"), pid) OrElse Not {"info", "success", "warning", "error"}.Contains(runType) Then diagnostic.malformed_records += 1 : Return False

        ' The message text begins after the first ': ' at the marker. The last | Location: splits
        ' the location off the end of it.
        envelope = line.IndexOf(": ", messageIndex, StringComparison.Ordinal) + 2 : message = line.Substring(envelope) : location = "" : locationIndex = message.LastIndexOf(" | Location: ", StringComparison.Ordinal) : If locationIndex >= 0 Then location = message.Substring(locationIndex + " | Location: ".Length) : message = message.Substring(0, locationIndex)

        ' Every projected field goes through Project, which redacts and truncates it. The category
        ' is web for a web marker or a matching Type literal, scheduler when Type mentions
        ' Schedule, Master Job, Service or Task, and otherwise application. Type is checked after
        ' projection, so it reflects the redacted text.
        Dim reasons As New HashSet(Of String)(StringComparer.Ordinal), runTypeResult As String = Project(Field(connection, "Type"), reasons, 200) : result = New VdmMcpLogRecord With {.LocalTime = DateTime.SpecifyKind(timestamp, DateTimeKind.Unspecified), .log_time_local = timestamp.ToString("yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture), .process_id = pid, .level = runType, .log_id = If(Integer.TryParse(Field(connection, "Log ID"), logId), CType(logId, Integer?), Nothing), .application_version = Project(Field(connection, "Version"), reasons, 80), .run_type = runTypeResult, .connection_id = profile, .category = If(connection.ContainsKey("Web") OrElse runTypeResult.IndexOf("QuaneVo", StringComparison.OrdinalIgnoreCase) >= 0, "web", If(runTypeResult.IndexOf("Schedule", StringComparison.OrdinalIgnoreCase) >= 0 OrElse runTypeResult.IndexOf("Master Job", StringComparison.OrdinalIgnoreCase) >= 0 OrElse runTypeResult.IndexOf("Service", StringComparison.OrdinalIgnoreCase) >= 0 OrElse runTypeResult.IndexOf("Task", StringComparison.OrdinalIgnoreCase) >= 0, "scheduler", "application")), .location = Project(location, reasons, 300), .message = Project(message, reasons, 2000)}
        ' Redaction reasons are sorted ordinally so identical inputs give identical arrays.
        GroupFields(result, Field(connection, "Job"), reasons) : result.redaction_reasons = reasons.OrderBy(Function(item) item, StringComparer.Ordinal).ToArray() : If reasons.Count > 0 Then diagnostic.redacted_records += 1
        Return True
    End Function
    ''' <summary>
    ''' Returns an empty string for an absent field, so callers need no null checks.
    ''' </summary>
    Private Shared Function Field(ByVal fields As Dictionary(Of String, String), ByVal name As String) As String
        Dim result As String = Nothing : If Not fields.TryGetValue(name, result) Then Return ""
        Return result
    End Function
    ''' <summary>
    ''' Fills the five grouping fields from the Job header field. Without ' &gt; ', a job: view pair
    ''' is split when the part after ': ' looks like a view path; otherwise the whole value becomes
    ''' either the view or the job. An empty value leaves every field empty.
    ''' </summary>
    Private Shared Sub GroupFields(ByVal record As VdmMcpLogRecord, ByVal raw As String, ByVal reasons As HashSet(Of String))
        record.appointment_master_job = "" : record.appointment_window = "" : record.job = "" : record.view = "" : record.execution = ""
        Dim legacySeparator As Integer
        If Not raw.Contains(" > ", StringComparison.Ordinal) Then
            legacySeparator = raw.IndexOf(": ", StringComparison.Ordinal)
            If legacySeparator > 0 AndAlso IsView(raw.Substring(legacySeparator + 2)) Then record.job = Project(raw.Substring(0, legacySeparator), reasons, 300) : record.view = Project(raw.Substring(legacySeparator + 2), reasons, 512) : Return
            If IsView(raw) Then record.view = Project(raw, reasons, 512) Else record.job = Project(raw, reasons, 300)
            Return
        End If
        ' Labelled segments use the form Appointment: A > Window: W > Job: J. Segments without a
        ' label or with unknown labels are skipped, and a repeated label overwrites the earlier
        ' value.
        For Each part In raw.Split(New String() {" > "}, StringSplitOptions.None)
            Dim colon = part.IndexOf(":"c) : If colon < 1 Then Continue For
            Dim value = Project(part.Substring(colon + 1).Trim(), reasons, 512), label = part.Substring(0, colon).Trim()
            If label = "Appointment" OrElse label = "Master Job" Then
                record.appointment_master_job = value
            ElseIf label = "Window" Then
                record.appointment_window = value
            ElseIf label = "Job" OrElse label = "Schedule Job" Then
                record.job = value
            ElseIf label = "View" Then
                record.view = value
            ElseIf label = "Execution" Then
                record.execution = value
            End If
        Next
    End Sub
    Private Shared Function IsView(ByVal value As String) As Boolean
        Return value.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase) OrElse value.EndsWith(".vdmv", StringComparison.OrdinalIgnoreCase) OrElse value.Contains("\Views\", StringComparison.OrdinalIgnoreCase) OrElse value.Contains("/Views/", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Category, level and the grouping filters compare with = or EqualFilter and so ignore case.
    ''' Time bounds are inclusive and compare against the Unspecified local time.
    ''' </summary>
    Private Shared Function Matches(ByVal record As VdmMcpLogRecord, ByVal request As VdmMcpLogRequest) As Boolean
        Return (request.Category = "all" OrElse record.category = request.Category) AndAlso (request.Severity = "all" OrElse record.level = request.Severity) AndAlso (Not request.ProcessId.HasValue OrElse record.process_id = request.ProcessId.Value) AndAlso (Not request.FromLocal.HasValue OrElse record.LocalTime >= request.FromLocal.Value) AndAlso (Not request.ToLocal.HasValue OrElse record.LocalTime <= request.ToLocal.Value) AndAlso EqualFilter(record.appointment_master_job, request.Appointment) AndAlso EqualFilter(record.appointment_window, request.AppointmentWindow) AndAlso EqualFilter(record.job, request.Job) AndAlso EqualFilter(record.view, request.View) AndAlso EqualFilter(record.execution, request.Execution)
    End Function
    ''' <summary>
    ''' An empty or absent filter matches every record. Values are compared after projection, so a
    ''' filter must match the redacted, truncated text.
    ''' </summary>
    Private Shared Function EqualFilter(ByVal value As String, ByVal filter As String) As Boolean
        Return String.IsNullOrEmpty(filter) OrElse String.Equals(value, filter, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' The fingerprint covers everything that changes which records are kept, but not offset or
    ''' limit, so all pages share one snapshot. Free-text fields are uppercased so a change in case
    ''' alone still matches.
    ''' </summary>
    Private Shared Function FilterKey(ByVal request As VdmMcpLogRequest) As String
        Return JsonSerializer.Serialize(New With {Key .FileId = request.FileId, Key .ConnectionId = request.ConnectionId?.ToUpperInvariant(), Key .Category = request.Category, Key .Severity = request.Severity, Key .ProcessId = request.ProcessId, Key .Appointment = request.Appointment?.ToUpperInvariant(), Key .AppointmentWindow = request.AppointmentWindow?.ToUpperInvariant(), Key .Job = request.Job?.ToUpperInvariant(), Key .View = request.View?.ToUpperInvariant(), Key .Execution = request.Execution?.ToUpperInvariant(), Key .FromLocal = request.FromLocal, Key .ToLocal = request.ToLocal})
    End Function
    ''' <summary>
    ''' The JSON of the seven grouping fields serves as the GroupBy key and as the input to run_id.
    ''' </summary>
    Private Shared Function RunKey(ByVal record As VdmMcpLogRecord) As String
        Return JsonSerializer.Serialize(New With {Key record.process_id, Key record.appointment_master_job, Key record.appointment_window, Key record.job, Key record.view, Key record.execution, Key record.category})
    End Function
    ''' <summary>
    ''' Time bounds are taken from the records' Unspecified local times. Empty input leaves first,
    ''' last and span as Nothing rather than zero.
    ''' </summary>
    Private Shared Function Summarize(ByVal records As VdmMcpLogRecord()) As Object
        Dim first As String = Nothing, last As String = Nothing, span As Double? = Nothing
        If records.Length > 0 Then
            Dim min = records.Min(Function(item) item.LocalTime), max = records.Max(Function(item) item.LocalTime)
            first = min.ToString("yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture) : last = max.ToString("yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture) : span = (max - min).TotalSeconds
        End If
        Return New With {Key .total_records = records.Length, Key .errors = records.Count(Function(item) item.level = "error"), Key .warnings = records.Count(Function(item) item.level = "warning"), Key .successes = records.Count(Function(item) item.level = "success"), Key .informational = records.Count(Function(item) item.level = "info"), Key .first_observed_local = first, Key .last_observed_local = last, Key .observed_span_seconds = span, Key .duration_explanation = "Observed local log span, not measured execution duration or completion status.", Key .redacted_records = records.Count(Function(item) item.redaction_reasons.Length > 0)}
    End Function

    ''' <summary>
    ''' Steps run in order: credential assignments, token-shaped values, and user:password in URLs
    ''' are masked first. Then the text is cut at Connection Information and at the first
    ''' SQL-looking keyword, control characters become spaces, and the result is truncated. Each
    ''' regex has a 100 ms timeout, and a timeout replaces the whole value.
    ''' </summary>
    Private Shared Function Project(ByVal value As String, ByVal reasons As HashSet(Of String), ByVal maximum As Integer) As String
        Dim result = If(value, "")
        Try
            ' The key name is kept and only its value is masked, either a whole quoted value with
            ' doubled quotes or everything up to ;, |, comma or line end.
            Dim next_result = Regex.Replace(result, "(?i)\b(password|pwd|token|secret|access[_ -]?token|refresh[_ -]?token|api[_ -]?key|client[_ -]?secret|authorization|user[_ ]?id|uid|username)\s*[:=]\s*(?:""(?:[^""]|"""")*""|'(?:[^']|'')*'|[^;|,\r\n]*)", "$1=[REDACTED]", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(100))
            If next_result <> result Then reasons.Add("credential_assignment") : result = next_result
            ' Masks Bearer values, sk- prefixed keys, three dot-separated segments starting with
            ' eyJ, and hex runs of at least 48 characters.
            next_result = Regex.Replace(result, "(?i)\bBearer\s+[^\s,;|]+|\bsk-[A-Za-z0-9_-]{12,}|\beyJ[A-Za-z0-9_-]+\.[A-Za-z0-9_-]+\.[A-Za-z0-9_-]+|\b[A-Fa-f0-9]{48,}\b", "[REDACTED]", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(100))
            If next_result <> result Then reasons.Add("secret_token") : result = next_result
            next_result = Regex.Replace(result, "(?i)(https?://)[^/\s:@]+:[^/\s@]+@", "$1[REDACTED]@", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(100))
            If next_result <> result Then reasons.Add("uri_credentials") : result = next_result
            Dim connection = result.IndexOf("Connection Information", StringComparison.OrdinalIgnoreCase)
            If connection >= 0 Then result = result.Substring(0, connection) & "[Connection metadata withheld]" : reasons.Add("connection_metadata_withheld")
            ' Everything from the first SQL-like construct onward is dropped, keeping any
            ' diagnostic text before it.
            Dim sql = Regex.Match(result, "(?is)\b(?:SELECT\s+(?:DISTINCT\s+|TOP\s+)?(?:\*|[\w\[""@])|INSERT\s+INTO\b|UPDATE\s+[\w\[""].*?\bSET\b|DELETE\s+FROM\b|MERGE\s+(?:INTO\s+)?|(?:EXEC|EXECUTE)\s+[\w\[""@]|(?:CREATE|ALTER|DROP)\s+(?:TABLE|VIEW|PROC(?:EDURE)?|FUNCTION)\b|WITH\s+[\w\[""].*?\bAS\s*\()", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(100))
            If sql.Success Then result = result.Substring(0, sql.Index) & "[SQL text withheld]" : reasons.Add("sql_text_withheld")
            result = New String(result.Select(Function(ch) If(Char.IsControl(ch), " "c, ch)).ToArray())
            ' Truncation is measured after redaction. Example: a 250-character value with maximum
            ' 200 becomes 200 characters plus an ellipsis.
            If result.Length > maximum Then result = result.Substring(0, maximum) & "…" : reasons.Add("text_truncated")
            Return result
        Catch ex As RegexMatchTimeoutException
            reasons.Add("redaction_limit") : Return "[Text withheld: redaction limit]"
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when no root is configured, which discovery reports as
    ''' log_directory_unavailable. The path is normalized and its trailing separator removed so that
    ''' CheckPath can compare it with GetDirectoryName output. The root and all of its ancestors
    ''' must not be reparse points.
    ''' </summary>
    Private Function RootPath() As String
        If String.IsNullOrWhiteSpace(configuration.LogRoot) Then Return Nothing
        If Not Net48.IsPathFullyQualified(configuration.LogRoot) Then Throw New McpException("Configure an absolute native log directory before sharing logs.")
        Dim result = Net48.TrimEndingDirectorySeparator(Path.GetFullPath(configuration.LogRoot)) : RejectLinks(result) : Return result
    End Function
    ''' <summary>
    ''' The file's parent directory must equal the root exactly, ignoring case, so files in
    ''' subdirectories are rejected. The root is recomputed from the configuration on each call.
    ''' </summary>
    Private Sub CheckPath(ByVal pathValue As String)
        Dim root = RootPath()
        If root Is Nothing OrElse Not String.Equals(Path.GetDirectoryName(Path.GetFullPath(pathValue)), root, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("Log files must remain directly inside the captured log directory.")
        RejectLinks(pathValue)
    End Sub
    ''' <summary>
    ''' Walks from the path up to the volume root, rejecting any existing component that is a
    ''' reparse point. Components that do not exist are skipped, and the loop ends when
    ''' GetDirectoryName returns Nothing.
    ''' </summary>
    Private Shared Sub RejectLinks(ByVal pathValue As String)
        Dim current = Path.GetFullPath(pathValue)
        Do While Not String.IsNullOrEmpty(current)
            If (File.Exists(current) OrElse Directory.Exists(current)) AndAlso (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Throw New McpException("Linked log files/directories are unavailable through MCP.")
            current = Path.GetDirectoryName(Net48.TrimEndingDirectorySeparator(current))
        Loop
    End Sub
    Private Shared ReadOnly NativeEncoding As New UTF8Encoding(False, True)
    ''' <summary>
    ''' Resolves the opened handle's final path with flags 0, a normalized path with a drive-letter
    ''' volume name. The \\?\ or \\?\UNC\ prefix is stripped so the result can be compared with the
    ''' configured root. A return of 0 means failure, and a value at or above the buffer capacity
    ''' means the buffer was too small.
    ''' </summary>
    Private Sub CheckHandle(ByVal handle As Microsoft.Win32.SafeHandles.SafeFileHandle)
        If Not (Environment.OSVersion.Platform = PlatformID.Win32NT) Then Throw New McpException("Native VDM log access is supported on Windows only.")
        Dim buffer As New StringBuilder(32768), size = GetFinalPathNameByHandle(handle, buffer, CUInt(buffer.Capacity), 0UI) : If size = 0UI OrElse size >= buffer.Capacity Then Throw New McpException("The opened log path could not be verified.")
        Dim finalPath = buffer.ToString()
        If finalPath.StartsWith("\\?\UNC\", StringComparison.OrdinalIgnoreCase) Then
            finalPath = "\\" & finalPath.Substring(8)
        ElseIf finalPath.StartsWith("\\?\", StringComparison.Ordinal) Then
            finalPath = finalPath.Substring(4)
        End If
        CheckPath(finalPath)
    End Sub
    <DllImport("kernel32.dll", EntryPoint:="GetFinalPathNameByHandle", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function GetFinalPathNameByHandle(ByVal handle As Microsoft.Win32.SafeHandles.SafeFileHandle, ByVal path As StringBuilder, ByVal length As UInteger, ByVal flags As UInteger) As UInteger
    End Function
    ''' <summary>
    ''' Any failure to examine the file, including a failed path check, is reported as a change.
    ''' </summary>
    Private Function SourceChanged(ByVal source As NativeFile) As Boolean
        Try
            CheckPath(source.FullPath) : Dim info As New FileInfo(source.FullPath) : Return Not info.Exists OrElse info.Length <> source.Bytes OrElse info.LastWriteTimeUtc <> source.ModifiedUtc
        Catch ex As IOException
            Return True
        Catch ex As UnauthorizedAccessException
            Return True
        Catch ex As McpException
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Produces the hex hash text used for run_id, record_id and capture revisions.
    ''' </summary>
    Private Shared Function Hash(ByVal bytes As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function
End Class
