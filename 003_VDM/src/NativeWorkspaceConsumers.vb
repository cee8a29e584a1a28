' Checks that the desktop is idle and that an MCP master-job run plan still matches the files on
' disk, then records one receipt per run ID so a retried hand-off returns its first result instead
' of running again. Identity reduces a validated plan to a hex digest of canonical JSON;
' RequireSnapshots repeats that validation and re-hashes every approved file; the receipts store
' pairs each RunId with that digest. BridgitNewViewFile writes new views through a temporary
' sibling file. Option Compare Text makes the = and <> string comparisons in this file
' case-insensitive, including the digest comparisons.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol

''' <summary>
''' Requires that every desktop-owned work queue is finished before an MCP master job is accepted.
''' </summary>
Friend NotInheritable Class VdmMcpMasterJobDesktopGuard

    Friend Shared Sub RequireIdle(schedulerEdited As Boolean, masterEdited As Boolean, busy As Boolean, queued As Integer, preparing As Boolean)

        ' Unsaved edits are checked before activity, so their message wins when both conditions
        ' hold; any nonzero queue count, even negative, counts as busy.
        If schedulerEdited OrElse masterEdited Then
            Throw New McpException("A scheduler job or master job has unsaved changes. Save or close it in VDM before running another master job.")
        End If

        If busy OrElse queued <> 0 OrElse preparing Then
            Throw New McpException("VDM already has active or queued work. Finish or stop it in VDM before running a master job.")
        End If

    End Sub

    Friend Shared Function Identity(plan As VdmMcpMasterJobRunPlan) As String

        ' Accepted ranges: RunId of 1 to 128 characters, 1 to 100 jobs, at least one connection ID
        ' and ExecutionCount of at least 1; Files must exist but may be empty here.
        If plan Is Nothing OrElse String.IsNullOrWhiteSpace(plan.RunId) OrElse plan.RunId.Length > 128 _
            OrElse String.IsNullOrWhiteSpace(plan.MasterPath) OrElse String.IsNullOrWhiteSpace(plan.MasterRevision) _
            OrElse plan.Jobs Is Nothing OrElse plan.Jobs.Count = 0 OrElse plan.Jobs.Count > 100 _
            OrElse plan.Files Is Nothing OrElse plan.ConnectionIds Is Nothing OrElse plan.ConnectionIds.Length = 0 OrElse plan.ExecutionCount < 1 Then
            Throw New McpException("The reviewed master-job execution plan is incomplete. Prepare it again.")
        End If

        ' RunId is not hashed, so the same plan under two run IDs gets one identity. Files and
        ' connection IDs are sorted case-insensitively, so their order never changes the digest,
        ' while jobs keep their enumeration order, so reordering jobs yields a different identity.
        Dim canonical = JsonSerializer.Serialize(New With {
            .master = plan.MasterPath,
            .masterRevision = plan.MasterRevision,
            .jobs = plan.Jobs.Select(Function(job) New With {job.Key, job.Value}).ToArray(),
            .files = plan.Files.OrderBy(Function(file) file.Key, StringComparer.OrdinalIgnoreCase).ToArray(),
            .connectionIds = plan.ConnectionIds.OrderBy(Function(profile) profile, StringComparer.OrdinalIgnoreCase).ToArray(),
            .executionCount = plan.ExecutionCount
        })
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(canonical)))

    End Function

    Friend Shared Sub RequireSnapshots(plan As VdmMcpMasterJobRunPlan)

        ' Called only for its validation; the digest is discarded.
        Identity(plan)
        ' The master and every job must appear in Files with exactly their recorded revision, so a
        ' revision is the same hex digest that Files holds for that path.
        If Not plan.Files.ContainsKey(plan.MasterPath) OrElse plan.Files(plan.MasterPath) <> plan.MasterRevision _
            OrElse plan.Jobs.Any(Function(job) Not plan.Files.ContainsKey(job.Key) OrElse plan.Files(job.Key) <> job.Value) Then
            Throw New McpException("The native master/job sources are missing from the approved file snapshot.")
        End If

        For Each item In plan.Files
            If Not Path.IsPathRooted(item.Key) OrElse String.IsNullOrWhiteSpace(item.Value) Then
                Throw New McpException("The approved native source snapshot is invalid.")
            End If

            ' Walks from the full path up through each ancestor, for example C:\a\b.vdmj, then
            ' C:\a, then C:\, rejecting any existing entry marked as a reparse point; the loop
            ' ends when GetDirectoryName returns nothing above the root.
            Dim candidate = Path.GetFullPath(item.Key)
            While Not String.IsNullOrEmpty(candidate)
                If File.Exists(candidate) OrElse Directory.Exists(candidate) Then
                    If (File.GetAttributes(candidate) And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
                        Throw New McpException("Linked source files/directories cannot be handed to native execution.")
                    End If
                End If
                candidate = Path.GetDirectoryName(Net48.TrimEndingDirectorySeparator(candidate))
            End While

            ' Files with a .vdmj or .vdmmj extension are capped at 4 MiB (4,194,304 bytes); every
            ' other file at 16 MiB.
            Dim maxSize = If(Path.GetExtension(item.Key).Equals(".vdmj", StringComparison.OrdinalIgnoreCase) OrElse Path.GetExtension(item.Key).Equals(".vdmmj", StringComparison.OrdinalIgnoreCase), 4 * 1024 * 1024, 16 * 1024 * 1024)
            ' Checking the size before reading avoids loading an oversized file; the length is
            ' checked again after reading because the file can change in between.
            If Not File.Exists(item.Key) OrElse New FileInfo(item.Key).Length > maxSize Then
                Throw New McpException("An approved native source is unavailable or exceeds its supported size.")
            End If

            Dim snapshot = File.ReadAllBytes(item.Key)
            ' The bytes are hashed with the same helpers Identity uses, so the result is
            ' comparable to the approved value.
            If snapshot.Length > maxSize OrElse Net48.ToHexString(Net48.HashData(snapshot)) <> item.Value Then
                Throw New McpException("A saved native source changed after execution approval. Prepare the master job again.")
            End If
        Next

    End Sub

End Class

''' <summary>
''' Keeps an immutable record of desktop invocation results so retries cannot execute the same approval twice.
''' </summary>
Friend NotInheritable Class VdmMcpMasterJobDesktopReceipts

    ''' <summary>
    ''' Maps RunId, compared ordinally, to the plan identity and its receipt; entries are never
    ''' removed for the life of the instance.
    ''' </summary>
    Private ReadOnly entries As New Dictionary(Of String, KeyValuePair(Of String, VdmMcpMasterJobDesktopReceipt))(StringComparer.Ordinal)

    Friend Function Find(plan As VdmMcpMasterJobRunPlan) As VdmMcpMasterJobDesktopReceipt

        Dim identity = VdmMcpMasterJobDesktopGuard.Identity(plan)
        Dim existing As KeyValuePair(Of String, VdmMcpMasterJobDesktopReceipt) = Nothing
        ' The 200-entry cap applies only to unknown run IDs, so already recorded runs still return
        ' their receipts once the cap is reached.
        If Not entries.TryGetValue(plan.RunId, existing) Then
            If entries.Count >= 200 Then
                Throw New McpException("This VDM desktop has retained 200 master-job run receipts. Restart VDM before preparing additional runs; earlier accepted run IDs are never evicted or repeated.")
            End If
            Return Nothing
        End If
        ' A reused run ID with a different plan digest is rejected rather than overwritten.
        If existing.Key <> identity Then
            Throw New McpException("This run_id was already used for a different native master-job plan. A handoff will not be repeated.")
        End If
        Return existing.Value

    End Function

    ''' <summary>
    ''' A recorded receipt is returned unchanged, even when executionCount or processId differ from
    ''' the first call; only a new run ID creates and stores a receipt.
    ''' </summary>
    Friend Function Claim(plan As VdmMcpMasterJobRunPlan, executionCount As Integer, Optional processId As Integer = 0) As VdmMcpMasterJobDesktopReceipt

        Dim existing = Find(plan)
        If existing IsNot Nothing Then
            Return existing
        End If

        Dim result = New VdmMcpMasterJobDesktopReceipt With {.run_id = plan.RunId, .master_job_name = Path.GetFileName(plan.MasterPath), .execution_count = executionCount, .process_id = processId}
        entries.Add(plan.RunId, New KeyValuePair(Of String, VdmMcpMasterJobDesktopReceipt)(VdmMcpMasterJobDesktopGuard.Identity(plan), result))
        Return result

    End Function

End Class

''' <summary>
''' Fresh receipts start with status "invoking", a UTC timestamp taken at construction and every
''' verification flag false.
''' </summary>
Friend NotInheritable Class VdmMcpMasterJobDesktopReceipt
    Public Property run_id As String
    Public Property master_job_name As String
    Public Property execution_count As Integer
    Public Property process_id As Integer
    Public Property status As String = "invoking"
    Public Property invoked_at_utc As DateTime = DateTime.UtcNow
    Public Property execution_completion_verified As Boolean = False
    Public Property email_delivery_verified As Boolean = False
    Public Property automatic_retry_safe As Boolean = False
    Public Property calendar_appointment_created As Boolean = False
    Public Property message As String = "Execution was handed to VDM's native master-job pipeline. Completion, exports and email delivery are not established by this receipt; inspect VDM and its native logs."
End Class

''' <summary>
''' Represents the outcome of the route-specific open action reviewed by VDMForm.
''' </summary>
Friend NotInheritable Class BridgitWorkContextOpenResult

    Friend Property Owner As Form

    Friend Property Message As String

    Friend Property Opened As Boolean

    ''' <summary>Why the designer was not opened, such as a view save that failed.</summary>
    Friend Property AdditionalNotice As String

End Class

''' <summary>
''' Describes a native designer route that can open a work context.
''' </summary>
Friend NotInheritable Class BridgitNativeDesignerOpener

    Friend Property RequiresSave As Boolean

    Friend Property IsCurrent As Func(Of Boolean)

    Friend Property OpenAsync As Func(Of String, CancellationToken, Func(Of Boolean), Task(Of BridgitWorkContextOpenResult))

End Class

''' <summary>
''' Publishes a newly created view only after its native writer has completed successfully.
''' </summary>
Friend NotInheritable Class BridgitNewViewFile

    ''' <summary>
    ''' Refuses an existing file or folder, has writer save to a temporary file in the same folder,
    ''' then moves it onto the target only if it is non-empty.
    ''' </summary>
    Friend Shared Sub WriteNew(target As String, writer As Action(Of String))

        If File.Exists(target) OrElse Directory.Exists(target) Then
            Throw New IOException("The view already exists.")
        End If

        Dim folder = Path.GetDirectoryName(target)
        Directory.CreateDirectory(folder)
        ' The temporary name keeps the target's extension, so the writer sees the expected file
        ' type, and stays in the target folder for the final move.
        Dim temporary = Path.Combine(folder, ".bridgit-" & Guid.NewGuid().ToString("N") & Path.GetExtension(target))
        Try
            writer(temporary)
            If Not File.Exists(temporary) OrElse New FileInfo(temporary).Length = 0L Then
                Throw New IOException("Native save did not produce a view.")
            End If
            ' File.Move throws if the target appeared after the first check, so an existing view
            ' is not overwritten.
            File.Move(temporary, target)
        Finally
            ' After a successful move the temporary file no longer exists; on failure it is
            ' deleted, and cleanup errors are swallowed so the original exception reaches the
            ' caller.
            Try
                If File.Exists(temporary) Then
                    File.Delete(temporary)
                End If
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try

    End Sub

End Class
