' Keeps a persistent history of view and job document files, where each checkpoint is a folder
' under the diagnostic directory named by a 32-hex-digit id, holding a byte copy of the file and a
' version.json metadata record. Run dispatches the checkpoint, list, compare and restore
' operations while holding an exclusive lock file. ObserveResult lets other operations attach a
' checkpoint of the file they produced to their result. Access is checked through verify, approve
' and the scheduler access level, and these checks are repeated after disk work and before
' anything is published or returned. Option Compare Text makes every = and <> string comparison
' here case-insensitive, including kind, revision and record-field checks.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text.Json
Imports ModelContextProtocol

''' <summary>Native persistent checkpoint store for MCP-authored view/job documents.</summary>
Friend NotInheritable Class VdmMcpArtifactHistory
    ''' <summary>
    ''' Metadata record serialized to version.json. Bytes is excluded from the JSON and is filled by
    ''' Load from the separate copy file. Load accepts only Version 2.
    ''' </summary>
    Private NotInheritable Class Checkpoint
        Public Property Version As Integer = 2
        Public Property Id As String
        Public Property Kind As String
        Public Property Root As String
        Public Property Name As String
        Public Property Revision As String
        Public Property CreatedUtc As Date
        Public Property RestoredFrom As String
        <System.Text.Json.Serialization.JsonIgnore>
        Public Property Bytes As Byte()
    End Class

    ''' <summary>
    ''' approve is called with a connection or profile id and verify with no arguments; callers rely
    ''' on them to throw when access is refused.
    ''' </summary>
    Private ReadOnly session As VdmMcpRuntimeConfiguration
    Private ReadOnly approve As Action(Of String)
    Private ReadOnly verify As Action
    ''' <summary>
    ''' Stays Nothing when no diagnostic directory is configured, and Lease then refuses every
    ''' operation.
    ''' </summary>
    Private ReadOnly root As String
    ''' <summary>
    ''' Store counts each checkpoint's version.json plus its copy against MaxStorage, which is
    ''' 536,870,912 bytes.
    ''' </summary>
    Private Const MaxEntries As Integer = 2000
    Private Const MaxStorage As Long = 512L * 1024 * 1024

    Friend Sub New(configuration As VdmMcpRuntimeConfiguration, approveProfile As Action(Of String), verifySession As Action)
        session = configuration
        approve = approveProfile
        verify = verifySession
        If Not String.IsNullOrWhiteSpace(configuration.DiagnosticDirectory) Then _
            root = IO.Path.Combine(IO.Path.GetFullPath(configuration.DiagnosticDirectory), "ArtifactHistory")
    End Sub

    ''' <summary>
    ''' Views prefer SchedulerViewRoot and fall back to ViewRoot when it is blank. Any other kind
    ''' throws, and RequireAccess calls this only for that check.
    ''' </summary>
    Private Function SourceRoot(kind As String) As String
        Select Case kind
            Case "view" : Return If(String.IsNullOrWhiteSpace(session.SchedulerViewRoot), session.ViewRoot, session.SchedulerViewRoot)
            Case "job" : Return session.SchedulerJobRoot
            Case Else : Throw New McpException("artifact_kind must be view or job.")
        End Select
    End Function

    ''' <summary>
    ''' The order is session check, then approval of the caller's connection, then kind validation.
    ''' For jobs, reading needs Browse and writing needs Manage; the &lt; comparison relies on the
    ''' enum's numeric order.
    ''' </summary>
    Private Sub RequireAccess(kind As String, connectionId As String, Optional write As Boolean = False)
        verify()
        approve(connectionId)
        SourceRoot(kind)
        If kind = "job" AndAlso session.SchedulerAccess < If(write, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Browse) Then _
            Throw New McpException("Job history requires Scheduler Browse; restoring requires Manage.")
    End Sub

    Private Function Resolve(kind As String, name As String) As String
        ' For example, "Sales.vdmv" keeps ".vdmv", "Sales" gets ".vdm", and any job name gets
        ' ".vdmj". Extension below applies the same rule to stored entries.
        Dim extension = If(kind = "job", ".vdmj", If(name IsNot Nothing AndAlso name.EndsWith(".vdmv", StringComparison.OrdinalIgnoreCase), ".vdmv", ".vdm"))
        Return VdmMcpSchedulerFiles.Resolve(SourceRoot(kind), name, extension)
    End Function

    ''' <summary>
    ''' FileShare.None makes this an exclusive lease: a second open of history.lock fails with
    ''' IOException until the returned stream is disposed.
    ''' </summary>
    Private Function Lease() As IO.FileStream
        If root Is Nothing Then _
            Throw New McpException("Artifact history needs the captured MCP settings directory. " &
                "Restart MCP with its settings directory configured.")
        ' The result is discarded; the call is made only for the checks Resolve performs on the
        ' lock file name.
        VdmMcpSchedulerFiles.Resolve(root, "history.lock", ".lock")
        IO.Directory.CreateDirectory(root)
        Return New IO.FileStream(IO.Path.Combine(root, "history.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
    End Function

    ''' <summary>
    ''' Revisions are these hex strings, so comparing them with &lt;&gt; under Option Compare Text
    ''' ignores hex letter case.
    ''' </summary>
    Private Shared Function Digest(bytes As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function

    ''' <summary>
    ''' FileShare.Read lets other readers in but blocks writers while the bytes are read. Files
    ''' larger than maximum are rejected before any allocation.
    ''' </summary>
    Private Shared Function ReadLocked(path As String, maximum As Integer) As Byte()
        Using source As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If source.Length > maximum Then Throw New McpException("Artifact exceeds its native checkpoint size limit.")
            ' The upper bound is Length - 1, so the array holds exactly Length bytes, and an empty
            ' file gives an empty array.
            Dim result(CInt(source.Length - 1)) As Byte
            source.ReadExactly(result)
            Return result
        End Using
    End Function

    ''' <summary>Authorize every live connection referenced by native checkpoint/job bytes.</summary>
    Private Sub AuthorizeBytes(kind As String, bytes As Byte(), path As String, connectionId As String)
        ' For views, the snapshot parser supplies the connection ids, and each one must pass
        ' approve or the whole call throws.
        If kind = "view" Then
            For Each profile In VdmMcpNativeViewDocument.ReadSnapshot(bytes, path, connectionId).ConnectionIds
                approve(profile)
            Next
            Return
        End If
        Dim job = VdmMcpSchedulerDocument.ReadSnapshot(bytes, path)
        ' Job records are collected from the job itself, from each of its views, and from each
        ' execution of those views.
        For Each entry In job.Records.Concat(job.Views.SelectMany(Function(v) v.Records.Concat(v.Executions.SelectMany(Function(e) e.Records))))
            ' A record such as "x!!ConnectionProfileName!!Prod" splits into three fields and
            ' approves "Prod". The name in the second field matches case-insensitively, but the
            ' DataWarehouse…Connection prefix and suffix checks are ordinal and case-sensitive. A
            ' non-empty third field is required.
            Dim parts = entry.Split({"!!"}, StringSplitOptions.None)
            If parts.Length >= 3 AndAlso
                (parts(1) = "ConnectionProfileName" OrElse
                 (parts(1).StartsWith("DataWarehouse", StringComparison.Ordinal) AndAlso
                  parts(1).EndsWith("Connection", StringComparison.Ordinal))) AndAlso
                parts(2) <> "" Then approve(parts(2))
        Next
    End Sub

    Private Function Files() As String()
        ' Only folders whose names are 32 hex digits count, so Store's ".tmp" staging folders are
        ' skipped. Take(2001) stops enumeration one past the limit, which is enough to detect
        ' overflow without walking every folder.
        Dim result = IO.Directory.EnumerateDirectories(root).Where(
            Function(folder) IsId(IO.Path.GetFileName(folder))).Take(2001).Select(
            Function(folder) IO.Path.Combine(folder, "version.json")).ToArray()
        If result.Length > MaxEntries Then Throw New McpException(
            "History exceeds its 2000-checkpoint limit; archive local history before continuing.")
        Return result
    End Function

    Private Function Load(path As String) As Checkpoint
        ' The path is resolved again relative to root before reading. The metadata file is capped
        ' at 16384 bytes.
        path = VdmMcpSchedulerFiles.Resolve(root, Net48.GetRelativePath(root, path), ".json")
        Dim entry = JsonSerializer.Deserialize(Of Checkpoint)(ReadLocked(path, 16384))
        ' The id inside the metadata must equal its own folder name, so a version.json copied into
        ' another folder is rejected.
        If entry Is Nothing OrElse entry.Version <> 2 OrElse entry.Id <> IO.Path.GetFileName(IO.Path.GetDirectoryName(path)) OrElse
            Not IsId(entry.Id) OrElse Not New String() {"view", "job"}.Contains(entry.Kind) Then _
            Throw New McpException("Invalid artifact version metadata.")
        ' The result is discarded; the call only applies Resolve's checks to the stored root and
        ' name.
        VdmMcpSchedulerFiles.Resolve(entry.Root, entry.Name, Extension(entry.Kind, entry.Name))
        ' The copy lives in the id folder under just the file-name part of the stored name, so any
        ' subdirectories in Name are dropped.
        Dim copyPath = VdmMcpSchedulerFiles.Resolve(root, IO.Path.Combine(entry.Id, IO.Path.GetFileName(entry.Name)),
                Extension(entry.Kind, entry.Name))
        ' Jobs are capped at 4 MiB and views at 16 MiB, the same limits used when reading live
        ' files.
        entry.Bytes = ReadLocked(copyPath,
            If(entry.Kind = "job", 4194304, 16777216))
        ' The copy is hashed again and must still match its recorded revision before it can be
        ' used.
        If Digest(entry.Bytes) <> entry.Revision Then _
            Throw New McpException("The saved version copy changed. It cannot be used as the original checkpoint.")
        Return entry
    End Function

    Private Shared Function Extension(kind As String, name As String) As String
        If kind = "job" Then Return ".vdmj"
        Return If(name IsNot Nothing AndAlso name.EndsWith(".vdmv", StringComparison.OrdinalIgnoreCase), ".vdmv", ".vdm")
    End Function

    Private Shared Function IsId(id As String) As Boolean
        ' Exactly 32 hex digits in either case, which is the Guid "N" format Store uses for ids.
        Return Not id Is Nothing AndAlso id.Length = 32 AndAlso id.All(AddressOf [Uri].IsHexDigit)
    End Function

    ''' <summary>
    ''' The metadata is loaded before access is checked, because the kind, and so the access rule,
    ''' comes from the stored entry. Write is true only for restore.
    ''' </summary>
    Private Function Selected(id As String, connectionId As String, Optional write As Boolean = False) As Checkpoint
        If Not IsId(id) Then Throw New McpException("Use a version_id returned by artifact history.")
        Dim entry = Load(VdmMcpSchedulerFiles.Resolve(root, IO.Path.Combine(id, "version.json"), ".json"))
        RequireAccess(entry.Kind, connectionId, write)
        ' A checkpoint is usable only while its recorded root equals the current source root for
        ' its kind. The comparison ignores case.
        If Not String.Equals(IO.Path.GetFullPath(SourceRoot(entry.Kind)), entry.Root, StringComparison.OrdinalIgnoreCase) Then _
            Throw New McpException("This checkpoint belongs to a different captured shared directory.")
        ' Connections referenced inside the stored bytes must also be approved for this caller.
        AuthorizeBytes(entry.Kind, entry.Bytes, Resolve(entry.Kind, entry.Name), connectionId)
        Return entry
    End Function

    Private Function Store(kind As String, name As String, bytes As Byte(), connectionId As String,
                           token As Threading.CancellationToken, Optional restoredFrom As String = Nothing) As Checkpoint
        ' storedName is relative to the source root, and it is the value used for matching
        ' existing entries and for naming the copy file.
        Dim path = Resolve(kind, name), storedName = Net48.GetRelativePath(SourceRoot(kind), path)
        AuthorizeBytes(kind, bytes, path, connectionId)
        Dim revision = Digest(bytes), existing = Files(), storage As Long
        ' This single pass sums storage and looks for a duplicate. When the same kind, root, name
        ' and revision already exist, the older entry is returned as-is and restoredFrom is not
        ' recorded.
        For Each file In existing
            token.ThrowIfCancellationRequested()
            Dim entry = Load(file)
            storage += New IO.FileInfo(file).Length + entry.Bytes.Length
            If entry.Kind = kind AndAlso
               String.Equals(entry.Root, IO.Path.GetFullPath(SourceRoot(kind)), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(entry.Name, storedName, StringComparison.OrdinalIgnoreCase) AndAlso
               entry.Revision = revision Then Return entry
        Next
        Dim result As New Checkpoint With {.Id = Guid.NewGuid().ToString("N"), .Kind = kind,
            .Name = storedName, .Root = IO.Path.GetFullPath(SourceRoot(kind)), .Revision = revision,
            .CreatedUtc = Date.UtcNow, .Bytes = bytes, .RestoredFrom = restoredFrom}
        Dim metadataBytes = JsonSerializer.SerializeToUtf8Bytes(result)
        ' This runs after the duplicate scan, so re-checkpointing unchanged content still succeeds
        ' when history is full. With 2000 entries, any new content throws.
        If existing.Length >= MaxEntries OrElse storage + metadataBytes.Length + bytes.Length > MaxStorage Then _
            Throw New McpException("Artifact history is full (2000 checkpoints / 512 MiB). " &
                "Existing checkpoints were retained; no automatic pruning occurred.")
        ' Staging happens in a ".tmp" folder whose name fails IsId, so Files never sees a
        ' half-written checkpoint.
        Dim temporary = IO.Path.Combine(root, Guid.NewGuid().ToString("N") & ".tmp"),
            copyPath = IO.Path.Combine(temporary, IO.Path.GetFileName(storedName)),
            metadataPath = IO.Path.Combine(temporary, "version.json")
        Try
            IO.Directory.CreateDirectory(temporary)
            ' CreateNew refuses an existing file. Flush(True) pushes the bytes through to disk
            ' before the folder is published.
            Using target As New IO.FileStream(copyPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                target.Write(bytes)
                target.Flush(True)
            End Using
            Using target As New IO.FileStream(metadataPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                target.Write(metadataBytes)
                target.Flush(True)
            End Using
            ' Cancellation and access are checked again after the slow writes. The folder is
            ' renamed to the id only if both checks still pass.
            token.ThrowIfCancellationRequested()
            RequireAccess(kind, connectionId)
            AuthorizeBytes(kind, bytes, path, connectionId)
            IO.Directory.Move(temporary, IO.Path.Combine(root, result.Id))
        Finally
            ' The staging folder still exists only when the move did not happen, so its files are
            ' removed first and then the empty folder.
            If IO.Directory.Exists(temporary) Then
                If IO.File.Exists(copyPath) Then IO.File.Delete(copyPath)
                If IO.File.Exists(metadataPath) Then IO.File.Delete(metadataPath)
                IO.Directory.Delete(temporary)
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' This is the client-facing projection. size_bytes comes from Bytes, so entries must come from
    ''' Load or Store.
    ''' </summary>
    Private Shared Function Metadata(entry As Checkpoint) As Object
        Return New With {.version_id = entry.Id, .artifact_kind = entry.Kind, .artifact_name = entry.Name,
            .expected_revision = entry.Revision, .created_utc = entry.CreatedUtc, .size_bytes = entry.Bytes.Length,
            .restored_from_version_id = entry.RestoredFrom}
    End Function

    Friend Function Run(operation As String, request As VdmMcpArtifactRequest, token As Threading.CancellationToken) As Object
        token.ThrowIfCancellationRequested()
        ' verify runs before the lease is taken, and the lease is held until the chosen operation
        ' returns or throws.
        verify() : Using Lease()
            Select Case operation
                Case "checkpoint"
                    RequireAccess(request.ArtifactKind, request.ConnectionId)
                    ' The caller must supply the digest it last read. A mismatch means the file
                    ' changed since then, and nothing is stored.
                    Dim bytes = ReadLocked(Resolve(request.ArtifactKind, request.ArtifactName),
                        If(request.ArtifactKind = "job", 4194304, 16777216))
                    If request.ExpectedRevision <> Digest(bytes) Then _
                        Throw New McpException("Artifact changed. Read its current source revision and " &
                            "reassess before checkpointing.")
                    Return New With {.checkpoint = Metadata(Store(request.ArtifactKind, request.ArtifactName, bytes, request.ConnectionId, token)), .native_file_changed = False, .sql_executed = False}
                Case "list"
                    RequireAccess(request.ArtifactKind, request.ConnectionId)
                    ' Normalizing the requested name relative to the source root makes it
                    ' comparable with stored Name values.
                    Dim relative = Net48.GetRelativePath(SourceRoot(request.ArtifactKind), Resolve(request.ArtifactKind, request.ArtifactName))
                    If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > 100 Then _
                        Throw New McpException("Use offset >= 0 and limit 1–100.")
                    Dim matchingEntries As New List(Of Checkpoint)
                    For Each file In Files()
                        token.ThrowIfCancellationRequested()
                        Dim entry = Load(file)
                        If entry.Kind = request.ArtifactKind AndAlso
                           String.Equals(entry.Root, IO.Path.GetFullPath(SourceRoot(entry.Kind)), StringComparison.OrdinalIgnoreCase) AndAlso
                           String.Equals(entry.Name, relative, StringComparison.OrdinalIgnoreCase) Then
                            ' Checkpoints whose stored bytes reference connections this caller
                            ' cannot approve are left out silently, including from total.
                            Try
                                AuthorizeBytes(entry.Kind, entry.Bytes, Resolve(entry.Kind, entry.Name), request.ConnectionId)
                                matchingEntries.Add(entry)
                            Catch ex As McpException
                            End Try
                        End If
                    Next
                    ' "missing" is reported when the live file is absent, and restore accepts the
                    ' same value as ExpectedSourceRevision.
                    Dim current = Resolve(request.ArtifactKind, request.ArtifactName), currentRevision = "missing"
                    If IO.File.Exists(current) Then
                        Dim currentBytes = ReadLocked(current,
                            If(request.ArtifactKind = "job", 4194304, 16777216))
                        AuthorizeBytes(request.ArtifactKind, currentBytes, current, request.ConnectionId)
                        currentRevision = Digest(currentBytes)
                    End If
                    ' Reassess ownership immediately before serializing the projected list.
                    verify()
                    ' The newest entries come first, with ties broken by id for stable paging.
                    ' With 45 matches, offset 0 and limit 20 give next_offset 20, while offset 40
                    ' gives 60, which is not below 45, so next_offset is null.
                    Dim page = matchingEntries.OrderByDescending(Function(e) e.CreatedUtc) _
                                      .ThenBy(Function(e) e.Id).Skip(request.Offset).Take(request.Limit).Select(
                                         Function(e) Metadata(e)).ToArray()
                    Return New With {.versions = page, .total = matchingEntries.Count,
                                     .offset = request.Offset, .limit = request.Limit,
                                     .next_offset = If(request.Offset + request.Limit < matchingEntries.Count,
                                                       CType(request.Offset + request.Limit, Integer?), CType(Nothing, Integer?)),
                                     .current_source_revision = currentRevision, .native_file_changed = False,
                                     .note = "Only MCP checkpoints are tracked. No retroactive desktop edit " &
                                     "history. Versions are ordinary native view/job file copies with separate " &
                                     "metadata; values/credentials are not projected. Save drafts under new filenames " &
                                     "before comparing."}
                Case "compare"
                    ' Each side passes Selected on its own, so both ids must load, verify and be
                    ' readable by this caller.
                    Dim left = Selected(request.VersionId, request.ConnectionId), right = Selected(request.RightVersionId, request.ConnectionId)
                    If left.Kind <> right.Kind Then Throw New McpException("Compare two versions of the same artifact kind.")
                    Dim comparison = VdmMcpArtifactComparison.Compare(left.Kind, left.Bytes, right.Bytes)
                    ' Both entries are selected again after the comparison, so access, root and
                    ' integrity are rechecked before anything is returned.
                    Selected(left.Id, request.ConnectionId) : Selected(right.Id, request.ConnectionId)
                    verify() : token.ThrowIfCancellationRequested()
                    Return New With {.left = Metadata(left), .right = Metadata(right),
                        .identical_bytes = left.Revision = right.Revision, .changes = comparison,
                        .sensitive_values_included = False, .safe_native_choices_included = True, .sql_executed = False, .rendered = False,
                        .job_executed = False,
                        .coverage = "Native record/section and supported job-setting comparisons. No SQL, " &
                        "parameter values/defaults, expressions, layout text, script bodies, email content, " &
                        "credentials or opaque payloads are returned. Opaque changes are identified, not " &
                        "interpreted. Save unsaved drafts as new files and checkpoint them first."}
                Case "restore"
                    ' Write access is requested, so restoring a job requires Manage.
                    Dim entry = Selected(request.VersionId, request.ConnectionId, True)
                    If Not request.Confirm Then Throw New McpException(
                        "Restore requires explicit user intent and confirm=true after reviewing the selected version.")
                    ' The caller must repeat both the checkpoint revision and the live file's
                    ' revision it last saw, and mismatches stop the restore.
                    If entry.Revision <> request.ExpectedRevision Then _
                        Throw New McpException("The selected checkpoint revision does not match.")
                    Dim destination = Resolve(entry.Kind, entry.Name)
                    Dim currentStream As IO.FileStream = Nothing
                    Try
                        Dim currentRevision = "missing"
                        If IO.File.Exists(destination) Then
                            ' The stream stays open with FileShare.Read until the outer Finally,
                            ' which keeps writers off the current file for the whole restore.
                            currentStream = New IO.FileStream(destination, IO.FileMode.Open,
                                IO.FileAccess.Read, IO.FileShare.Read)
                            If currentStream.Length > 16777216L Then _
                                Throw New McpException("Current source exceeds the native limit.")
                            Dim currentBytes(CInt(currentStream.Length - 1)) As Byte
                            currentStream.ReadExactly(currentBytes)
                            AuthorizeBytes(entry.Kind, currentBytes, destination, request.ConnectionId)
                            currentRevision = Digest(currentBytes)
                        End If
                        If currentRevision <> request.ExpectedSourceRevision Then _
                            Throw New McpException("The current source changed. List history again and reassess " &
                                "the selected restore; use 'missing' only for an explicitly missing source.")
                        ' This local root shadows the history field of the same name, so the
                        ' restore target is placed in the source directory.
                        Dim root = SourceRoot(entry.Kind)
                        ' ArtifactName is treated as the new file name, kept under the source root
                        ' with the destination's extension.
                        Dim extension = IO.Path.GetExtension(destination),
                            nativePath = VdmMcpSchedulerFiles.Resolve(root, request.ArtifactName, extension)
                        ' GetFileName strips directories, so a name containing a path part cannot
                        ' equal it and is rejected. The comparison ignores case.
                        If IO.Path.GetFileName(nativePath) <> request.ArtifactName Then _
                            Throw New McpException("Restore requires a new filename without subdirectories and the original native extension.")
                        IO.Directory.CreateDirectory(root)
                        Dim temporary = IO.Path.Combine(root, Guid.NewGuid().ToString("N") & ".tmp")
                        Try
                            Using target As New IO.FileStream(temporary, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                                target.Write(entry.Bytes)
                                target.Flush(True)
                            End Using
                            ' The temporary copy is written first. Cancellation and write access
                            ' are rechecked before the move makes it visible.
                            token.ThrowIfCancellationRequested()
                            RequireAccess(entry.Kind, request.ConnectionId, True)
                            AuthorizeBytes(entry.Kind, entry.Bytes, destination, request.ConnectionId)
                            ' False is passed as the third argument, matching the
                            ' overwritten=False reported below.
                            Net48.Move(temporary, nativePath, False)
                        Finally
                            If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
                        End Try
                        ' The lease is already held, so alreadyLocked is True. The new file's
                        ' checkpoint records entry.Id as its restoredFrom.
                        Return ObserveResult(New With {
                            .file_path = nativePath,
                            .restored = True,
                            .restored_from_version_id = entry.Id,
                            .revision = entry.Revision,
                            .byte_identical = True,
                            .overwritten = False,
                            .sql_executed = False,
                            .scheduled = False,
                            .job_executed = False,
                            .email_sent = False,
                            .displayed_in_vdm = False
                        }, entry.Kind, request.ConnectionId, Nothing, entry.Id, True, Nothing)
                    Finally
                        ' Disposal happens only after the restore and its checkpoint finish, which
                        ' releases the hold on the current file.
                        currentStream?.Dispose()
                    End Try
                Case Else : Throw New McpException("Unknown artifact-history operation.")
            End Select
        End Using
    End Function

    Friend Function ObserveResult(result As Object, kind As String, connectionId As String, Optional knownPath As String = Nothing, Optional restoredFrom As String = Nothing, Optional alreadyLocked As Boolean = False, Optional expectedSourceRevision As String = Nothing) As Object
        ' Snake-case naming lets the path and revision be read back as "file_path",
        ' "saved.file_path", "native_revision" or "source_revision".
        Dim node = JsonSerializer.SerializeToNode(result, New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.SnakeCaseLower}).AsObject()
        Dim path = If(knownPath, If(node("file_path")?.GetValue(Of String)(), TryCast(node("saved"), Nodes.JsonObject)?("file_path")?.GetValue(Of String)()))
        ' When no path is found, the original object is returned untouched rather than the JSON
        ' node.
        If path Is Nothing Then Return result
        Try
            RequireAccess(kind, connectionId) : Dim relative = Net48.GetRelativePath(SourceRoot(kind), path), resolved = Resolve(kind, relative)
            ' An explicit expectedSourceRevision wins, otherwise a revision reported in the result
            ' is used. With neither, the file is checkpointed without a revision check.
            Dim expected = If(expectedSourceRevision, If(node("native_revision")?.GetValue(Of String)(), node("source_revision")?.GetValue(Of String)()))
            Dim createCheckpoint As Func(Of Object) =
                Function()
                    Dim bytes = ReadLocked(resolved, If(kind = "job", 4194304, 16777216))
                    If expected IsNot Nothing AndAlso expected <> Digest(bytes) Then
                        Throw New McpException("Source changed before checkpoint capture.")
                    End If
                    ' CancellationToken.None is used so capture after a finished native operation
                    ' is not cancelled halfway.
                    Return Metadata(Store(kind, relative, bytes, connectionId, Threading.CancellationToken.None, restoredFrom))
                End Function
            Dim checkpointResult As Object
            ' Callers that already hold the lease must pass alreadyLocked. A second open of
            ' history.lock would fail with IOException and be reported as unavailable.
            If alreadyLocked Then
                checkpointResult = createCheckpoint()
            Else
                Using Lease()
                    checkpointResult = createCheckpoint()
                End Using
            End If
            node("artifact_history") = JsonSerializer.SerializeToNode(New With {.status = "checkpointed", .checkpoint = checkpointResult})
        Catch ex As Exception When TypeOf ex Is McpException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is CryptographicException OrElse TypeOf ex Is JsonException
            node("artifact_history") = JsonSerializer.SerializeToNode(New With {.status = "unavailable", .native_operation_succeeded = True, .action = "Keep this native result receipt; do not retry the save. History may be unconfigured, locked, full, stale or unavailable. Existing originals/checkpoints were not overwritten."})
        End Try
        Return node
    End Function

End Class
