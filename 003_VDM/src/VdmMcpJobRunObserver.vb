' Tracks each scheduler run of native queue jobs, keeps copies of the files those jobs exported,
' and returns run reports and base64 file chunks to the MCP tools. Register creates a run and
' makes it current. Started, Advanced and Finished then update the jobs of that current run,
' matched by object reference, and Finished settles the run's status and clears current. Describe
' and ReadOutput look up any stored run by id. One lock guards all state, including the shared
' byte budget, and Dispose deletes every snapshot and turns later calls into no-ops or errors.
' Option Compare Text makes plain string "=" comparisons case-insensitive, including the output id
' match in ReadOutput.
Option Compare Text

Imports ModelContextProtocol
Imports System.Security.Cryptography

Friend NotInheritable Class VdmMcpJobRunObserver
    Implements IDisposable

    ''' <summary>
    ''' Per-file cap on a snapshot: 64 MiB, or 67,108,864 bytes.
    ''' </summary>
    Private Const MaximumFileBytes As Long = 64L * 1024 * 1024
    ''' <summary>
    ''' Cap on the total bytes of all snapshots held by this instance, across all runs: 256 MiB.
    ''' </summary>
    Private Const MaximumStoredBytes As Long = 256L * 1024 * 1024
    Private ReadOnly gate As New Object
    Private ReadOnly runs As New Dictionary(Of String, RunState)(StringComparer.Ordinal)
    ''' <summary>
    ''' A fresh GUID suffix gives each instance its own snapshot directory, so Dispose can delete it
    ''' whole. The directory is only created when the first file is captured.
    ''' </summary>
    Private ReadOnly root As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                                             "VDM-MCP-JobOutputs-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Run that native callbacks currently apply to. It is Nothing between Finished and the next
    ''' Register.
    ''' </summary>
    Private current As RunState
    ''' <summary>
    ''' Bytes of successful snapshots. The count only grows, so the budget is never freed by later
    ''' runs.
    ''' </summary>
    Private storedBytes As Long
    Private disposed As Boolean

    ''' <summary>
    ''' Starts observing a run. Every job in it becomes an execution, with 1-based ordinals in
    ''' enumeration order.
    ''' </summary>
    Friend Sub Register(plan As VdmMcpMasterJobRunPlan, jobs As IEnumerable(Of ASQueueJob))
        SyncLock gate
            ' A duplicate run id is ignored silently, and the existing current run stays in place.
            If disposed OrElse runs.ContainsKey(plan.RunId) Then Exit Sub
            ' Runs are never removed before Dispose, so the 201st distinct run id fails here.
            If runs.Count >= 200 Then Throw New McpException("The native job observer has reached its desktop-lifetime run limit.")
            ' Replaces current even if the previous run was never Finished. Callbacks for that
            ' earlier run are then ignored.
            current = New RunState() With {.Id = plan.RunId, .SourceKind = plan.SourceKind}
            For Each item As ASQueueJob In jobs
                ' Jobs in a separate session are marked unobserved, because no Started is expected
                ' for them.
                current.Executions.Add(New ExecutionState() With {
                    .Native = item,
                    .Ordinal = current.Executions.Count + 1,
                    .Status = If(item.Job.SeparateSession, "external_session_unobserved", "pending")})
            Next
            runs.Add(plan.RunId, current)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the current run's jobs are affected. A repeated call resets StartedUtc.
    ''' </summary>
    Friend Sub Started(job As ASQueueJob)
        SyncLock gate
            Dim item As ExecutionState = FindCurrent(job)
            If item Is Nothing Then Exit Sub
            item.StartedUtc = DateTime.UtcNow
            item.Status = "running"
            current.Status = "running"
        End SyncLock
    End Sub

    ''' <summary>
    ''' Marks a started execution finished, works out its status and captures its exported files
    ''' once. Later calls only refresh the error data.
    ''' </summary>
    Friend Sub Advanced(job As ASQueueJob, Optional cancelled As Boolean = False)
        SyncLock gate
            Dim item As ExecutionState = FindCurrent(job)
            ' An execution that never started can't be finished here. It stays unfinished, which
            ' later makes the run "outcome_unknown".
            If item Is Nothing OrElse Not item.StartedUtc.HasValue Then Exit Sub
            ' Cancellation sticks: a later call with False can't clear it.
            item.Cancelled = item.Cancelled OrElse cancelled
            UpdateErrors(item)
            ' This guard means the outputs are captured only on the first call that finishes the
            ' execution.
            If item.FinishedUtc.HasValue Then Exit Sub
            item.FinishedUtc = DateTime.UtcNow
            item.Status = If(item.Cancelled, "cancelled", If(item.HadErrors, "failed", "completed"))
            ' Paths are de-duplicated without regard to case and capped at 100. For example,
            ' "A.pdf" and "a.pdf" give one capture.
            For Each path As String In If(job.Job.Attachments, New List(Of String)).Distinct(StringComparer.OrdinalIgnoreCase).Take(100)
                item.Outputs.Add(Capture(path))
            Next
            ' True only when more than 100 distinct paths exist, using the same case-insensitive
            ' de-duplication.
            item.OutputsTruncated = If(job.Job.Attachments Is Nothing, False, job.Job.Attachments.Distinct(StringComparer.OrdinalIgnoreCase).Skip(100).Any())
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes the current run. Advanced runs first under its own lock, so the given job is finished
    ''' before the run's outcome is judged.
    ''' </summary>
    Friend Sub Finished(job As ASQueueJob, Optional cancelled As Boolean = False)
        Advanced(job, cancelled)
        SyncLock gate
            ' Returns early when a run was already finished or nothing was registered.
            If current Is Nothing Then Exit Sub
            current.FinishedUtc = DateTime.UtcNow
            For Each item As ExecutionState In current.Executions
                If item.FinishedUtc.HasValue Then UpdateErrors(item)
            Next
            ' An empty run passes this check, since All on no items is True, and its status
            ' becomes "completed".
            current.CompletionVerified = current.Executions.All(Function(item) item.FinishedUtc.HasValue)
            ' Cancellation outranks errors, and errors outrank success. Any unfinished execution,
            ' such as an unobserved external session, makes the run "outcome_unknown".
            current.Status = If(current.CompletionVerified,
                If(Not current.Executions.Any(Function(item) item.Cancelled),
                    If(current.Executions.Any(Function(item) item.HadErrors), "failed", "completed"),
                    "cancelled"),
                "outcome_unknown")
            ' Clearing current makes FindCurrent ignore any late callbacks for this run.
            current = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Downgrades a run to unknown unless Finished already confirmed that every execution finished.
    ''' An unknown id does nothing.
    ''' </summary>
    Friend Sub Uncertain(runId As String)
        SyncLock gate
            Dim run As RunState = Nothing
            If runs.TryGetValue(runId, run) AndAlso Not run.CompletionVerified Then run.Status = "outcome_unknown"
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a report of one run, with its executions paged by offset and limit.
    ''' </summary>
    Friend Function Describe(runId As String, Optional offset As Integer = 0, Optional limit As Integer = 50) As Object
        ' Arguments are checked before the lock is taken, so bad input fails even after Dispose.
        If offset < 0 OrElse limit < 1 OrElse limit > 100 Then Throw New McpException("Use offset >= 0 and limit from 1 through 100.")
        SyncLock gate
            Dim run As RunState = RequireRun(runId)
            ' next_offset is null once this page reaches the end. With 120 executions and limit
            ' 50: offset 50 gives 100, and offset 100 gives null because 100 >= 70. With no
            ' executions it is always null.
            Return New With {.run_id = run.Id, .status = run.Status, .source_kind = run.SourceKind,
                             .started_at_utc = run.StartedUtc, .finished_at_utc = run.FinishedUtc,
                             .execution_completion_verified = run.CompletionVerified,
                             .email_delivery_verified = False,
                             .total_executions = run.Executions.Count,
                             .offset = offset, .limit = limit,
                             .next_offset = If(offset >= run.Executions.Count - limit, CType(Nothing, Integer?), offset + limit),
                             .executions = run.Executions.Skip(offset).Take(limit).Select(Function(item) New With {
                                 .ordinal = item.Ordinal,
                                 .job_name = System.IO.Path.GetFileName(item.Native.Job.SSJobName), .view_name = System.IO.Path.GetFileName(item.Native.Job.View), .execution_name = item.Native.Job.JobName,
                                 .connection_id = item.Native.Job.ConnectionProfileName,
                                 .status = item.Status,
                                 .started_at_utc = item.StartedUtc, .finished_at_utc = item.FinishedUtc,
                                 .had_errors = item.HadErrors, .error_count = item.ErrorCount, .errors = item.Errors,
                                 .errors_truncated = item.ErrorCount > item.Errors.Count,
                                 .outputs = item.Outputs.Select(Function(output) output.Describe()).ToArray(),
                                 .outputs_truncated = item.OutputsTruncated}).ToArray(),
                             .note = "Completion is observed from the native queue lifecycle, not inferred from log text. Separately spawned sessions and interrupted/missing lifecycle events remain unverified. Email delivery is not proven by native completion. Outputs are immutable copies of files recorded by native exporters at execution completion, subject to capture limits; no output directory is scanned. Query-only/no-data jobs may produce no files.",
                             .output_limits = New With {.maximum_file_bytes = MaximumFileBytes, .maximum_desktop_stored_bytes = MaximumStoredBytes, .maximum_chunk_bytes = 262144},
                             .output_reader = "get_scheduler_job_output",
                             .automatic_retry_safe = False}
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns up to 262,144 bytes of a snapshot as base64, starting at a byte offset. The lock is
    ''' held for the whole read.
    ''' </summary>
    Friend Function ReadOutput(runId As String, outputId As String, offset As Integer, maximum As Integer, token As Threading.CancellationToken) As Object
        If offset < 0 OrElse maximum < 1 OrElse maximum > 262144 Then Throw New McpException("Use offset_bytes >= 0 and max_bytes from 1 through 262144.")
        SyncLock gate
            token.ThrowIfCancellationRequested()
            ' The search covers every execution in the run. Under Option Compare Text the id match
            ' ignores case.
            Dim output As OutputState = RequireRun(runId).Executions.SelectMany(Function(item) item.Outputs).FirstOrDefault(Function(item) item.Id = outputId)
            ' Outputs that hit the limit or could not be captured have no SnapshotPath, so they
            ' can't be read.
            If output Is Nothing OrElse output.SnapshotPath Is Nothing Then Throw New McpException("Choose a captured output_id returned by get_scheduler_job_run. Unavailable/oversized outputs cannot be downloaded.")
            Using stream As New System.IO.FileStream(output.SnapshotPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' A length change since capture is rejected. An offset equal to the length is
                ' allowed and returns zero bytes.
                If stream.Length <> output.Length OrElse offset > stream.Length Then Throw New McpException("The output snapshot is unavailable or offset_bytes exceeds its length.")
                stream.Position = offset
                ' CInt can't overflow here, because count is at most maximum. With 600,000 bytes
                ' and max 262,144: offset 524,288 gives 75,712 bytes, and has_more is False.
                Dim count As Integer = CInt(Math.Min(CLng(maximum), stream.Length - offset))
                ' When count is 0 this is an empty array, and ReadExactly then reads nothing.
                Dim chunk(count - 1) As Byte
                stream.ReadExactly(chunk)
                token.ThrowIfCancellationRequested()
                Return New With {.run_id = runId, .output_id = output.Id,
                                 .file_name = System.IO.Path.GetFileName(output.OriginalPath),
                                 .media_type = MediaType(output.OriginalPath), .sha256 = output.Hash,
                                 .total_bytes = output.Length, .offset_bytes = offset, .bytes_returned = count,
                                 .content_base64 = Convert.ToBase64String(chunk),
                                 .has_more = stream.Position < stream.Length,
                                 .next_offset_bytes = stream.Position,
                                 .sql_executed = False,
                                 .job_run_invoked = False}
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Jobs match by reference only, so callbacks must pass the same ASQueueJob instances that were
    ''' given to Register.
    ''' </summary>
    Private Function FindCurrent(job As ASQueueJob) As ExecutionState
        Return If(disposed OrElse current Is Nothing OrElse job Is Nothing, Nothing,
            current.Executions.FirstOrDefault(Function(item) ReferenceEquals(item.Native, job)))
    End Function

    ''' <summary>
    ''' A disposed instance, a null id and an unknown id all raise the same error.
    ''' </summary>
    Private Function RequireRun(id As String) As RunState
        Dim result As RunState = Nothing
        If disposed OrElse id Is Nothing OrElse Not runs.TryGetValue(id, result) Then
            Throw New McpException("Native run observation is unavailable. Do not relaunch an uncertain run; inspect its existing receipt and VDM logs.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Copies the error state from the native job. The total count is kept, but only the first 25
    ''' messages are projected through ProjectRunError.
    ''' </summary>
    Private Shared Sub UpdateErrors(item As ExecutionState)
        item.HadErrors = item.Native.HadErrors OrElse item.Native.Job.HadErrorOnExport
        item.ErrorCount = If(item.Native.ErrorList Is Nothing, 0, item.Native.ErrorList.Count)
        item.Errors = (If(item.Native.ErrorList, New List(Of String)).Take(25).Select(Function(value) VdmMcpLogService.ProjectRunError(value)).ToList)
        ' Errors that arrive after finishing can still change a finished execution from
        ' "completed" to "failed".
        If item.FinishedUtc.HasValue Then item.Status = If(item.Cancelled, "cancelled", If(item.HadErrors, "failed", "completed"))
    End Sub

    ''' <summary>
    ''' Copies one exported file into the snapshot directory. Every failure becomes a status on the
    ''' returned output instead of an exception.
    ''' </summary>
    Private Function Capture(pathValue As String) As OutputState
        Dim result As New OutputState() With {.OriginalPath = pathValue}
        Try
            ' A relative path is turned into a failure, which the Catch records as
            ' "capture_unavailable".
            If Not Net48.IsPathFullyQualified(pathValue) Then Throw New System.IO.IOException()
            Dim check As String = System.IO.Path.GetFullPath(pathValue)
            ' Walks from the file up to the volume root. A reparse point at any existing level
            ' makes the capture fail. GetDirectoryName returns Nothing at the root, which ends the
            ' loop.
            While Not String.IsNullOrEmpty(check)
                If System.IO.File.Exists(check) OrElse System.IO.Directory.Exists(check) Then
                    If (System.IO.File.GetAttributes(check) And System.IO.FileAttributes.ReparsePoint) <> 0 Then Throw New System.IO.IOException()
                End If
                check = System.IO.Path.GetDirectoryName(Net48.TrimEndingDirectorySeparator(check))
            End While
            ' FileShare.Read lets other readers in but blocks writers while the file is measured
            ' and copied.
            Using source As New System.IO.FileStream(pathValue, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                result.Length = source.Length
                ' Length is recorded even when a limit is hit. For example, with 200 MiB already
                ' stored, a 60 MiB file would reach 260 MiB and is not copied.
                If source.Length > MaximumFileBytes OrElse storedBytes + source.Length > MaximumStoredBytes Then
                    result.CaptureStatus = "capture_limit_exceeded"
                    Return result
                End If
                System.IO.Directory.CreateDirectory(root)
                Dim target As String = System.IO.Path.Combine(root, result.Id)
                ' The GUID output id names the snapshot, and CreateNew refuses to overwrite an
                ' existing file.
                Using snapshot As New System.IO.FileStream(target, System.IO.FileMode.CreateNew, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                    source.CopyTo(snapshot)
                    snapshot.Position = 0
                    ' The hash is taken from the snapshot after the copy, so it describes exactly
                    ' the bytes that ReadOutput serves.
                    result.Hash = Net48.ToHexString(Net48.HashData(snapshot))
                End Using
                ' The budget grows only after a complete, hashed copy.
                storedBytes += source.Length
                result.SnapshotPath = target
                result.CaptureStatus = "captured"
            End Using
        Catch
            ' Any partial snapshot is deleted. If that cleanup fails, the error is swallowed so
            ' the status can still be returned.
            result.CaptureStatus = "capture_unavailable"
            Try
                Dim partialPath As String = System.IO.Path.Combine(root, result.Id)
                If System.IO.File.Exists(partialPath) Then System.IO.File.Delete(partialPath)
            Catch
            End Try
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps the extension, matched without regard to case, to a content type. Unknown extensions
    ''' get a generic binary type.
    ''' </summary>
    Private Shared Function MediaType(pathValue As String) As String
        Select Case System.IO.Path.GetExtension(pathValue).ToLowerInvariant
            Case ".pdf" : Return "application/pdf"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xls" : Return "application/vnd.ms-excel"
            Case ".csv" : Return "text/csv"
            Case ".txt" : Return "text/plain"
            Case ".html", ".htm" : Return "text/html"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' After this call, callbacks are ignored and Describe and ReadOutput throw. Cleanup errors are
    ''' swallowed, so files still locked may remain.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock gate
            disposed = True
            current = Nothing
            runs.Clear()
            Try
                If System.IO.Directory.Exists(root) Then
                    For Each item In System.IO.Directory.EnumerateFiles(root)
                        System.IO.File.Delete(item)
                    Next
                    ' Non-recursive: this works only because snapshots are written as flat files
                    ' in root.
                    System.IO.Directory.Delete(root, False)
                End If
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' StartedUtc is set when the object is built, which is Register time, not the first job start.
    ''' </summary>
    Private NotInheritable Class RunState
        Friend Id As String, SourceKind As String, Status As String = "accepted", StartedUtc As DateTime = DateTime.UtcNow,
            FinishedUtc As DateTime?, CompletionVerified As Boolean
        Friend Executions As New List(Of ExecutionState)
    End Class

    ''' <summary>
    ''' Errors holds at most 25 projected messages, while ErrorCount holds the full native count.
    ''' </summary>
    Private NotInheritable Class ExecutionState
        Friend Native As ASQueueJob, Ordinal As Integer, Status As String, StartedUtc As DateTime?, FinishedUtc As DateTime?,
            HadErrors As Boolean, Cancelled As Boolean, ErrorCount As Integer, Errors As New List(Of Object)
        Friend Outputs As New List(Of OutputState)
        Friend OutputsTruncated As Boolean
    End Class

    Private NotInheritable Class OutputState
        ''' <summary>
        ''' The id doubles as the snapshot's file name inside root.
        ''' </summary>
        Friend Id As String = Guid.NewGuid.ToString("N")
        Friend OriginalPath As String, SnapshotPath As String, Length As Long, Hash As String, CaptureStatus As String
        Friend Function Describe() As Object
            Return New With {.output_id = Id, .file_name = System.IO.Path.GetFileName(OriginalPath), .file_path = OriginalPath,
                             .media_type = MediaType(OriginalPath), .size_bytes = Length, .sha256 = Hash,
                             .capture_status = CaptureStatus}
        End Function
    End Class
End Class
