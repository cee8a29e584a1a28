' Exposes MCP tools for reviewing, saving and deleting saved calendar appointment changes, for
' checkpointing, listing, comparing and restoring view/job versions, and for inspecting connection
' schemas and setup status. Most async tools pack their arguments into a request object and pass
' an operation string through a small helper to ApplicationResultAsync. That method runs the work
' under a linked cancellation token with a time limit and turns any failure into a recorded error
' result. Result then shapes every returned value into a CallToolResult. Option Compare Text makes
' the string comparisons here case-insensitive, including the tool-name and Knowledge checks
' below.
Option Compare Text

Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Threading

Partial Friend NotInheritable Class VdmMcpTools

#Region "Saved calendar appointments"

    ''' <summary>
    ''' Read-only review. The helper always receives "validate", while the caller's update or delete
    ''' choice travels in request.Operation and defaults to "update".
    ''' </summary>
    <McpServerTool(Name:="validate_saved_calendar_appointment_change", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("Review operation=update or delete at the exact change revision. Returns current source/job/calendar revisions, locks, affected fields/records and native future occurrences including exceptions. Edits validate supported jobs/profile grants; deletion can remove broken schedules without running jobs. Whole-series deletion includes linked exceptions and target history. Active/unverified reservations block mutation. Calendar Browse/Manage required. No commits, jobs, email, marker clearing or service stops.")>
    Public Function ValidateSavedCalendarAppointmentChange(change_id As String, expected_revision As String, cancellationToken As CancellationToken, Optional operation As String = "update") As Task(Of CallToolResult)
        Return SavedCalendarResultAsync("validate_saved_calendar_appointment_change", "validate", New VdmMcpSavedCalendarRequest With {.ChangeId = change_id, .ExpectedRevision = expected_revision, .Operation = operation}, cancellationToken)
    End Function

    ''' <summary>
    ''' Saving sends no Operation in the request; the "save" operation string alone selects the
    ''' action. Confirm and both revisions are passed through unchecked for the application layer to
    ''' enforce.
    ''' </summary>
    <McpServerTool(Name:="save_saved_calendar_appointment", [ReadOnly]:=False, Destructive:=True, OpenWorld:=True)>
    <Description("Commit explicitly requested edits after reviewing operation=update. Requires Calendar Manage, confirm=true, current expected_revision and reviewed calendar_revision. Patches selected fields while preserving identity, history, exceptions and opaque data. Honors locks, rollback/SQL transactions and source/job revisions. Same accepted change_id returns its receipt; unknown commits block retry. No scheduler/Bridgit changes, emails, forms, service stops or job cancellation.")>
    Public Function SaveSavedCalendarAppointment(change_id As String, expected_revision As String, calendar_revision As String, confirm As Boolean, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        Return SavedCalendarResultAsync("save_saved_calendar_appointment", "save", New VdmMcpSavedCalendarRequest With {.ChangeId = change_id, .ExpectedRevision = expected_revision, .CalendarRevision = calendar_revision, .Confirm = confirm}, cancellationToken)
    End Function

    ''' <summary>
    ''' Delete builds the same request shape as save and differs only in the "delete" operation
    ''' string.
    ''' </summary>
    <McpServerTool(Name:="delete_saved_calendar_appointment", [ReadOnly]:=False, Destructive:=True, OpenWorld:=True)>
    <Description("Commit explicit deletion after reviewing operation=delete. Whole-series scope removes the parent and linked changed/deleted exceptions, including target history; unrelated appointments are retained. Requires Calendar Manage, confirm=true, current expected_revision and reviewed calendar_revision. Native locks/backups, SQL transactions and same-change receipts apply. No individual occurrence deletion, service stop, reservation clearing, running-job cancellation or Bridgit invocation.")>
    Public Function DeleteSavedCalendarAppointment(change_id As String, expected_revision As String, calendar_revision As String, confirm As Boolean, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        Return SavedCalendarResultAsync("delete_saved_calendar_appointment", "delete", New VdmMcpSavedCalendarRequest With {.ChangeId = change_id, .ExpectedRevision = expected_revision, .CalendarRevision = calendar_revision, .Confirm = confirm}, cancellationToken)
    End Function

    ''' <summary>
    ''' The DirectCast runs inside the lambda, so it runs within ApplicationResultAsync's Try. If
    ''' applicationTools does not implement IVdmMcpSavedCalendarTools, the InvalidCastException
    ''' becomes a recorded error result instead of escaping to the MCP host.
    ''' </summary>
    Private Function SavedCalendarResultAsync(tool As String, operation As String, request As VdmMcpSavedCalendarRequest, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        Return ApplicationResultAsync(tool, Function(token) DirectCast(applicationTools, IVdmMcpSavedCalendarTools).SavedCalendarAsync(operation, request, token), cancellationToken)
    End Function

    ''' <summary>
    ''' Unlike the saved-calendar and artifact helpers, this calls CalendarAsync on applicationTools
    ''' directly, with no interface cast.
    ''' </summary>
    Private Function CalendarResultAsync(tool As String, operation As String, request As VdmMcpCalendarRequest, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        Return ApplicationResultAsync(tool, Function(token) applicationTools.CalendarAsync(operation, request, token), cancellationToken)
    End Function

#End Region

#Region "Version history"

    <McpServerTool(Name:="checkpoint_vdm_artifact", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False)>
    <Description("Checkpoint an explicitly selected saved native view/job at its exact current SHA256 expected_revision. artifact_kind=view or job; artifact_name is relative to the configured Views or scheduler job directory, including .vdm/.vdmv/.vdmj. List history first for current_source_revision. Retains all original bytes/opaque sections as ordinary native files with separate JSON metadata in captured MCP diagnostics/ArtifactHistory. No native overwrite, SQL, rendering, forms, jobs or email. View profile approvals / Scheduler Browse apply. MCP opens and successful saves also attempt automatic checkpoints; inspect their artifact_history receipt. History covers checkpoints only, not retroactive desktop edits; bounded to 2000 entries/512 MiB, no automatic pruning.")>
    Public Function CheckpointVdmArtifact(connection_id As String, artifact_kind As String, artifact_name As String, expected_revision As String, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        ' Checkpointing sends no offset, limit or version IDs; only the connection, kind, name and
        ' expected revision identify the target.
        Return ArtifactResultAsync("checkpoint_vdm_artifact", "checkpoint", New VdmMcpArtifactRequest With {.ConnectionId = connection_id, .ArtifactKind = artifact_kind, .ArtifactName = artifact_name, .ExpectedRevision = expected_revision}, cancellationToken)
    End Function

    <McpServerTool(Name:="list_vdm_artifact_history", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("List MCP version copies for an exact native view/job filename relative to the captured shared directory; artifact_kind=view or job. Returns version IDs, SHA256 revisions, dates, sizes, restoration lineage, current_source_revision (or missing), offset/next_offset. All archived profile approvals and Scheduler Browse for jobs enforced. No values/credentials/payload text returned. Reading initializes only the MCP history folder/lock. Does not create a checkpoint or native file, execute, render or send email. Never promises history for edits not checkpointed.")>
    Public Function ListVdmArtifactHistory(connection_id As String, artifact_kind As String, artifact_name As String, Optional offset As Integer = 0, Optional limit As Integer = 50, Optional cancellationToken As CancellationToken = Nothing) As Task(Of CallToolResult)
        Return ArtifactResultAsync("list_vdm_artifact_history", "list", New VdmMcpArtifactRequest With {.ConnectionId = connection_id, .ArtifactKind = artifact_kind, .ArtifactName = artifact_name, .Offset = offset, .Limit = limit}, cancellationToken)
    End Function

    <McpServerTool(Name:="compare_vdm_artifact_versions", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("Compare two explicit immutable version_id checkpoints of the same artifact kind, including versions saved under different filenames. Returns changed native SQL/parameter/report/dashboard sections and supported job-setting property paths; opaque native changes are flagged without interpretation. Never returns SQL, literals, defaults, execution selections, script/layout/email text or credentials. Ordinal job view/execution matching and truncation coverage are explicit. To compare a current file: list/checkpoint at current revision first. Unsaved drafts must be saved as NEW files first. Rechecks all grants, no queries, report rendering, native edits, jobs, forms or emails.")>
    Public Function CompareVdmArtifactVersions(connection_id As String, version_id As String, right_version_id As String, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        ' Comparison identifies both sides only by version_id and right_version_id. Kind and name
        ' are not sent, which lets versions saved under different filenames be compared.
        Return ArtifactResultAsync("compare_vdm_artifact_versions", "compare", New VdmMcpArtifactRequest With {.ConnectionId = connection_id, .VersionId = version_id, .RightVersionId = right_version_id}, cancellationToken)
    End Function

    <McpServerTool(Name:="restore_vdm_artifact_version", [ReadOnly]:=False, Destructive:=False, OpenWorld:=False)>
    <Description("Restore an explicitly reviewed version_id as a NEW native filename only, using exact original bytes including all opaque sections. Requires confirm=true, selected checkpoint expected_revision and current expected_source_revision from list_vdm_artifact_history (literal missing only if source is explicitly missing). Stale sources, writer locks, existing destinations, traversal, wrong extensions and disabled grants reject. Views restore to Views/MCP; jobs to configured scheduler job directory with Manage. No in-place overwrite, desktop display, SQL, render, calendar activation, job execution, emails or model calls. Keep returned successful file receipt even if supplemental history reports unavailable; never blindly retry a successful save. Checkpoints are ordinary native view/job copies with separate metadata.")>
    Public Function RestoreVdmArtifactVersion(connection_id As String, version_id As String, expected_revision As String, expected_source_revision As String, artifact_name As String, confirm As Boolean, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        ' Here ArtifactName is the new destination filename. ExpectedRevision pins the chosen
        ' checkpoint and ExpectedSourceRevision pins the current source file.
        Return ArtifactResultAsync("restore_vdm_artifact_version", "restore", New VdmMcpArtifactRequest With {.ConnectionId = connection_id, .VersionId = version_id, .ExpectedRevision = expected_revision, .ExpectedSourceRevision = expected_source_revision, .ArtifactName = artifact_name, .Confirm = confirm}, cancellationToken)
    End Function

    ''' <summary>
    ''' Same cast pattern as the saved-calendar helper. An object without
    ''' IVdmMcpArtifactHistoryTools yields an error result from inside the Try.
    ''' </summary>
    Private Function ArtifactResultAsync(tool As String, operation As String, request As VdmMcpArtifactRequest, token As CancellationToken) As Task(Of CallToolResult)
        Return ApplicationResultAsync(tool, Function(t) DirectCast(applicationTools, IVdmMcpArtifactHistoryTools).ArtifactHistoryAsync(operation, request, t), token)
    End Function

#End Region

    ''' <summary>
    ''' Calls SchedulerAsync directly on applicationTools, like CalendarResultAsync, with the
    ''' standard 60-second limit.
    ''' </summary>
    Private Function SchedulerResultAsync(tool As String, operation As String, request As VdmMcpSchedulerRequest, cancellationToken As CancellationToken) As Task(Of CallToolResult)
        Return ApplicationResultAsync(tool, Function(token) applicationTools.SchedulerAsync(operation, request, token), cancellationToken)
    End Function

#Region "Schema inspection tools"

    <McpServerTool(Name:="get_connection_info", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("Get provider type, schema source, last refresh, object count and availability for an approved connection. State is at capture time. For a new query or report, use the readiness workflow in get_vdm_mcp_help section=views_queries to decide whether to ask for a refresh first.")>
    Public Function GetConnectionInfo(<Description("Exact connection_id from list_connections.")> connection_id As String) As CallToolResult
        ' The synchronous schema tools call service directly and go straight to Result. They get
        ' no timeout and no error mapping, so an exception from service reaches the MCP host as
        ' is.
        Return Result("get_connection_info", service.GetConnectionInfo(connection_id))
    End Function


    <McpServerTool(Name:="list_objects", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("List tables/database views in an approved schema snapshot. Filter is literal name/schema text, not SQL. Follow next_offset to paginate.")>
    Public Function ListObjects(connection_id As String, Optional filter As String = "", Optional offset As Integer = 0, Optional limit As Integer = 50) As CallToolResult
        Return Result("list_objects", service.ListObjects(connection_id, filter, offset, limit))
    End Function


    <McpServerTool(Name:="describe_object", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("Inspect columns and available key/relationship metadata using an exact object_id from list_objects. Both lists use offset/limit; follow next_offset or next_relationship_offset until null. Missing metadata is unknown, not absent.")>
    Public Function DescribeObject(connection_id As String, object_id As String, Optional offset As Integer = 0, Optional limit As Integer = 50) As CallToolResult
        Return Result("describe_object", service.DescribeObject(connection_id, object_id, offset, limit))
    End Function


    ''' <summary>
    ''' Shapes a tool's return value in three ways. A VdmMcpErrorOutput passes through unrecorded. A
    ''' finished report becomes JSON text plus one PNG block per chart. Any other value is
    ''' serialized to JSON and sent both as structured content and as text.
    ''' </summary>
    Private Function Result(tool As String, value As Object) As CallToolResult
        Dim [error] = TryCast(value, VdmMcpErrorOutput)
        If [error] IsNot Nothing Then
            Return [error].Result
        End If
        Dim report = TryCast(value, VdmMcpFinishedReportOutput)
        If report IsNot Nothing Then
            ' Serializing through Of Object uses the payload's runtime type. The structured
            ' content holds only this metadata; the chart images appear only in Content.
            Dim metadata = JsonSerializer.SerializeToElement(Of Object)(report.Payload, jsonOptions)
            Dim content As New List(Of ContentBlock) From {New TextContentBlock With {.Text = metadata.GetRawText()}}
            ' A report with two charts, for example, yields three content blocks: the metadata
            ' text followed by two image/png blocks in Images order.
            For Each chart In report.Images
                content.Add(ImageContentBlock.FromBytes(chart, "image/png"))
            Next
            record(tool & " completed")
            Return New CallToolResult With {.StructuredContent = metadata, .Content = content}
        End If
        ' This covers every value that is neither an error nor a report, including
        ' VdmMcpSetupStatus.Build output.
        Dim structured = JsonSerializer.SerializeToElement(Of Object)(value, jsonOptions)
        record(tool & " completed")
        Return New CallToolResult With {
            .StructuredContent = structured, .Content = New ContentBlock() {New TextContentBlock With {.Text = structured.GetRawText()}}}
    End Function

    ''' <summary>
    ''' Shared runner for the application-backed tools. It guards availability, bounds run time, and
    ''' sorts outcomes into rejected, cancelled, failed or completed records. Only unexpected
    ''' exceptions become error results; McpException and cancellation are rethrown.
    ''' </summary>
    Private Async Function ApplicationResultAsync(tool As String, action As Func(Of CancellationToken, Task(Of Object)), cancellationToken As CancellationToken) As Task(Of CallToolResult)
        ' This check sits outside the Try, so a host without application tools throws McpException
        ' without writing any record.
        If applicationTools Is Nothing Then Throw New McpException("VDM application tools are unavailable in this host.")
        ' The linked token cancels when the caller cancels, when the server token cancels, or when
        ' the timer below fires.
        Using linked = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, serverCancellation)
            ' Only refresh_schema and test_schema_discovery_query get 180 seconds; every other
            ' name gets 60. None of the tools in this file pass those two names, so all of them
            ' run under 60 seconds.
            linked.CancelAfter(TimeSpan.FromSeconds(If(tool = "refresh_schema" OrElse tool = "test_schema_discovery_query", 180, 60)))
            Try
                ' An already-cancelled caller or server token stops here before the action starts
                ' any work.
                linked.Token.ThrowIfCancellationRequested()
                ' Result runs inside the Try, so a serialization exception on the returned value
                ' also becomes an error result.
                Return Result(tool, Await action(linked.Token).ConfigureAwait(False))
            Catch ex As McpException
                ' McpException means a deliberate rejection. It is recorded and rethrown with its
                ' stack intact, not converted.
                [record](tool & " rejected") : Throw
            Catch ex As OperationCanceledException
                ' This also catches the CancelAfter timeout, since the timer cancels the same
                ' linked token. A timeout is therefore recorded as cancelled, not failed.
                [record](tool & " cancelled") : Throw
            Catch ex As Exception
                ' Any other exception becomes a structured error result. Its diagnostic_id is
                ' copied into the record so the log line can be matched to what the client
                ' received.
                Dim errorResult = VdmMcpApplicationErrors.Create(tool, ex)
                [record](tool & " failed [" & errorResult.StructuredContent.Value.GetProperty("error").GetProperty("diagnostic_id").GetString() & "] (" & ex.GetType().Name & ")")
                Return errorResult
            End Try
        End Using
    End Function

    <McpServerTool(Name:="get_vdm_setup_status", [ReadOnly]:=True, Destructive:=False, OpenWorld:=False)>
    <Description("Advisory guided-setup checklist; it never gates other tools. For each enabled profile returns state (ready, usable, needs_schema), usable_now, next_action (refresh_schema, wait_for_index_preparation, generate_embeddings, resolve_blocker or none), required (true only when MCP still needs a schema), blocker, optional suggestions (ask_for_examples) and schema/Knowledge/embedding coverage, plus overall.next_step and the compiled setup workflow. Embeddings and example reports are optional improvements. Read-only: never refreshes schema, embeds, imports, runs SQL, calls models or changes grants.")>
    Public Async Function GetVdmSetupStatus(cancellationToken As CancellationToken) As Task(Of CallToolResult)
        ' Only server shutdown is checked before work begins; the caller's token is first honoured
        ' inside the loop through linked.Token.
        serverCancellation.ThrowIfCancellationRequested()
        ' Without application tools a fresh VdmMcpHelpAccess is used, so status still reports
        ' schema facts from service.
        Dim help = If(applicationTools?.GetHelpAccess(), New VdmMcpHelpAccess())
        Dim setupProfiles As New List(Of Object)
        ' One 60-second budget covers the whole loop. Many slow profiles share it, rather than
        ' getting 60 seconds each.
        Using linked = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, serverCancellation)
            linked.CancelAfter(TimeSpan.FromSeconds(60))
            For Each profile In service.HelpConnections()
                ' Connection info is serialized per profile, so error outputs are embedded as JSON
                ' rather than short-circuited.
                Dim metadata = JsonSerializer.SerializeToElement(Of Object)(service.GetConnectionInfo(profile.ConnectionId), jsonOptions)
                Dim schema = Await ReadSetupEvidenceAsync("context", profile.ConnectionId, help, linked.Token).ConfigureAwait(False)
                ' Knowledge evidence is read only when the help access grants "manage", compared
                ' case-insensitively; otherwise an empty Evidence is passed so every profile still
                ' gets an entry.
                Dim knowledge = If(help.Knowledge = "manage", Await ReadSetupEvidenceAsync("external_status", profile.ConnectionId, help, linked.Token).ConfigureAwait(False), New VdmMcpSetupStatus.Evidence())
                setupProfiles.Add(VdmMcpSetupStatus.Profile(profile.ConnectionId, metadata, schema, knowledge, help.Knowledge))
            Next
        End Using
        ' Exceptions here are not mapped to error results the way ApplicationResultAsync maps
        ' them; they propagate to the MCP host.
        Return Result("get_vdm_setup_status", VdmMcpSetupStatus.Build(setupProfiles, help))
    End Function

#End Region

End Class
