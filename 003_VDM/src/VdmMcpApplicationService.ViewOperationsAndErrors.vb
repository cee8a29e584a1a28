' Opens saved view files, edits query drafts and turns failures into structured MCP error results.
' OpenView reads a native view file. A query-only file becomes an ordinary query draft through
' CreateDraft. Any other file is registered as a draft that keeps the whole native document. The
' edit methods never change a draft in place: each builds a new query list and passes it to
' CreateDraft, carrying the lineage id forward. Most results pass through
' History(configuration).ObserveResult. VdmMcpApplicationErrors builds the error payloads, putting
' the same JSON in StructuredContent and in a text block.
Option Compare Text

Imports System.Data.Common
Imports System.Text.Json.Nodes
Imports System.Threading
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools, IVdmMcpEmailProfileTools, IVdmMcpSavedCalendarTools, IVdmMcpArtifactHistoryTools, IVdmMcpQueryFeedbackTools, IVdmMcpQuaneVoTools

    ''' <summary>
    ''' Cancellation is checked before and after the file read. Every connection the file references
    ''' goes through schemas.RequireApproval before any draft is created or returned.
    ''' </summary>
    Private Function OpenView(configuration As VdmMcpRuntimeConfiguration, connectionId As String, fileName As String, cancellationToken As CancellationToken) As Object
        cancellationToken.ThrowIfCancellationRequested()
        Dim native = VdmMcpNativeViewDocument.Read(configuration.ViewRoot, connectionId, fileName)
        cancellationToken.ThrowIfCancellationRequested()
        Dim sourceIds = native.ConnectionIds
        For Each sourceId In sourceIds
            schemas.RequireApproval(sourceId)
        Next
        Dim sections = native.Sections
        ' A query-only document is rebuilt as an editable query draft that keeps its saved path
        ' and parameters. Its native revision is passed to the history record.
        If native.QueryOnly Then Return History(configuration).ObserveResult(CreateDraft(configuration, connectionId, native.QueryDocument.Queries, native.SavedPath, native.QueryDocument.Parameters, Nothing),
                                                                             "view", connectionId, Nothing, Nothing, False, native.Revision)

        ' This draft holds the native document instead of a query list, so layouts, notes and
        ' unknown sections stay with it.
        Dim draft = New QueryDraft With {.Id = Guid.NewGuid().ToString("N"), .ConnectionId = connectionId,
                                         .SavedPath = native.SavedPath,
                                         .NativeDocument = native}
        SyncLock syncRoot
            ' The configuration is compared by reference under the lock. If the session was
            ' reconfigured while the file was being read, the draft is not registered in the new
            ' session.
            If Me.configuration IsNot configuration Then
                Throw New McpException("The MCP session changed; reopen the view.")
            End If
            ' Drafts are only added here, never removed, so the 101st view opened in a session
            ' fails.
            If drafts.Count >= 100 Then
                Throw New McpException("The MCP session already has 100 view drafts. Restart sharing to clear them.")
            End If
            drafts.Add(draft.Id, draft)
        End SyncLock

        ' finished_report_source is chosen in order: a VoV file gives the saved-dataset value.
        ' Otherwise a sections list containing "McpQueryView" gives "mcp_query_source", and any
        ' other list gives "unavailable_native_query_source".
        Dim result = New With {.view_id = draft.Id,
                               .connection_id = connectionId,
                               .saved = True,
                               .file_path = native.SavedPath,
                               .native_document = True,
                               .native_revision = native.Revision,
                               .sections = sections,
                               .is_vov = native.IsVoV,
                               .finished_report_source = If(native.IsVoV, "saved_vov_dataset_requires_use_saved_data",
                                                            If(sections.Contains("McpQueryView"), "mcp_query_source", "unavailable_native_query_source")),
                               .query_tools_supported = False,
                               .displayed_in_vdm = False,
                               .sql_executed = False,
                               .note = "The complete native file is retained, including layouts, notes and unknown sections. Use show_view_in_vdm only for an explicit desktop request. save_view creates an unchanged complete copy. Query-only editing/execution tools reject this document to avoid losing saved sections."}
        Return History(configuration).ObserveResult(result, "view", connectionId, Nothing, Nothing, False, Nothing)
    End Function

    ''' <summary>
    ''' GetDraft is called with the same False flag that SaveView uses, and the native document then
    ''' re-checks its source file.
    ''' </summary>
    Private Sub VerifyNativeSource(configuration As VdmMcpRuntimeConfiguration, connectionId As String, fileName As String)
        Dim draft = GetDraft(configuration, connectionId, fileName, False)
        draft.NativeDocument.VerifySource()
    End Sub

    ''' <summary>
    ''' The new query's connection defaults to the view's connection when queryConnectionId is
    ''' Nothing. The result is a new draft holding the old queries followed by the added one.
    ''' </summary>
    Private Function AddQueryToView(configuration As VdmMcpRuntimeConfiguration, connectionId As String,
                                    draftToken As String,
                                    queryConnectionId As String, sql As String, mqName As String,
                                    cancellationToken As CancellationToken) As Object
        cancellationToken.ThrowIfCancellationRequested()
        Dim draft = Me.GetDraft(configuration, connectionId, draftToken, True)
        Dim added = VdmMcpViewQuery.Parse(If(queryConnectionId, connectionId), sql, mqName, True)
        ' Zero parsed queries are rejected here as well as several.
        If added.Count <> 1 Then Throw New McpException("add_query_to_view accepts one query at a time.")

        ' If(draft.Lineage, draft.Id) keeps the root id. Editing original draft A gives B with
        ' lineage A, and editing B gives C whose lineage is still A.
        Return CreateDraft(configuration, connectionId, draft.Queries.Concat(added).ToList(), Nothing, draft.Parameters, If(draft.Lineage, draft.Id))
    End Function

    Private Function SetQueryName(configuration As VdmMcpRuntimeConfiguration, connectionId As String,
                                  draftToken As String, queryIndex As Integer, mqName As String,
                                  cancellationToken As CancellationToken) As Object
        cancellationToken.ThrowIfCancellationRequested()
        Dim draft = Me.GetDraft(configuration, connectionId, draftToken, True)
        ' query_index is 1-based, so a draft with 3 queries accepts 1 to 3.
        If queryIndex < 1 OrElse queryIndex > draft.Queries.Count Then Throw New McpException("query_index must identify an existing query, starting at 1.")

        ' The rename is applied to the Copy results, not to the query objects held by the existing
        ' draft.
        Dim queries = draft.Queries.Select(Function(query) query.Copy(Nothing)).ToList()
        queries(queryIndex - 1).MqName = mqName
        Return CreateDraft(configuration, connectionId, queries, Nothing, draft.Parameters,
                           If(draft.Lineage, draft.Id))
    End Function

    ''' <summary>
    ''' The validated list replaces the draft's parameters entirely. Optional SQL can replace one
    ''' query's text, and then every query must reference only defined parameters.
    ''' </summary>
    Private Function ModifyParameters(configuration As VdmMcpRuntimeConfiguration, connectionId As String,
                                      draftToken As String, parameters As List(Of VdmMcpViewParameter), applyToQueryIndex As Integer, sql As String,
                                      cancellationToken As CancellationToken) As Object
        cancellationToken.ThrowIfCancellationRequested()
        Dim draft = Me.GetDraft(configuration, connectionId, draftToken, True)
        Dim replacement = VdmMcpParameterService.ValidateDefinitions(parameters)
        ' The index is validated even when sql is Nothing and no query is replaced.
        If applyToQueryIndex < 1 OrElse applyToQueryIndex > draft.Queries.Count Then Throw New McpException("query_index must identify an existing query, starting at 1.")

        ' ToList gives a separate list, so replacing an element does not touch the draft's own
        ' list.
        Dim result As List(Of VdmMcpViewQuery) = draft.Queries.ToList()
        If sql IsNot Nothing Then
            VdmMcpQueryViewStore.ValidateSql(sql)
            result(applyToQueryIndex - 1) = result(applyToQueryIndex - 1).Copy(sql)
        End If
        ' The check runs after the SQL swap, so references in the new SQL are counted.
        RequireDefinedParameters(result, replacement)

        Return CreateDraft(configuration, connectionId, result, Nothing, replacement, If(draft.Lineage, draft.Id))
    End Function

    ''' <summary>
    ''' Returns True as soon as any name that References finds in the SQL is missing from the
    ''' defined set. The set's own comparer decides case sensitivity.
    ''' </summary>
    Private Shared Function ReferencesUndefinedParameter(query As VdmMcpViewQuery, defined As HashSet(Of String)) As Boolean
        Dim references = VdmMcpParameterService.References(query.Sql)
        Return references.Any(Function(name) Not defined.Contains(name))
    End Function

    ''' <summary>
    ''' A native draft is saved as a complete copy of its document. A query draft is checked for
    ''' defined parameters again and then written by VdmMcpQueryViewStore with the application
    ''' version.
    ''' </summary>
    Private Function SaveView(configuration As VdmMcpRuntimeConfiguration, connectionId As String,
                              draftToken As String, fileName As String, cancellationToken As CancellationToken) As Object
        cancellationToken.ThrowIfCancellationRequested()
        Dim draft = Me.GetDraft(configuration, connectionId, draftToken, False)

        If draft.NativeDocument IsNot Nothing Then
            Return History(configuration).ObserveResult(
                draft.NativeDocument.SaveCopy(configuration.ViewRoot, connectionId, fileName, cancellationToken),
                "view", connectionId, Nothing, Nothing, False, Nothing)
        End If

        RequireDefinedParameters(draft.Queries, draft.Parameters)
        Return History(configuration).ObserveResult(VdmMcpQueryViewStore.Save(
            configuration.ViewRoot, connectionId, Nothing, fileName, configuration.ApplicationVersion,
            cancellationToken, draft.Queries, draft.Parameters),
            "view", connectionId, Nothing, Nothing, False, Nothing)
    End Function

    Private Shared Function IsUndefinedParameter(name As String, defined As HashSet(Of String)) As Boolean
        Return Not defined.Contains(name)
    End Function

    ''' <summary>
    ''' The name match ignores case, so "Region" matches "REGION". A parameter with any default
    ''' value never counts.
    ''' </summary>
    Private Shared Function IsRequiredWithoutDefault(item As VdmMcpViewParameter, names As String()) As Boolean
        Return item.Required AndAlso item.DefaultValue Is Nothing AndAlso names.Contains(item.Name, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: the caller's action, then the transfer sources, then the
    ''' target path, and the native source file last.
    ''' </summary>
    Private Sub VerifyTransfer(verify As Action, native As VdmMcpNativeViewDocument, connectionId As String, root As String, fileName As String)
        verify.Invoke()
        RequireTransferSources(native, connectionId)
        ResolveTransferPath(root, fileName)
        native.VerifySource()
    End Sub

    ''' <summary>
    ''' The configuration is read without the lock through Volatile.Read. The approval revision
    ''' returned now must equal the one captured when the request began, or the request fails.
    ''' </summary>
    Private Sub VerifyQuaneVoSharing(configuration As VdmMcpRuntimeConfiguration, connectionId As String, approvalRevision As Long,
                                        cancellationToken As CancellationToken)
        cancellationToken.ThrowIfCancellationRequested()
        If Volatile.Read(Me.configuration) IsNot configuration OrElse schemas.RequireApproval(connectionId) <> approvalRevision Then
            Throw New McpException("MCP sharing changed during the QuaneVo request.")
        End If
    End Sub

End Class

Friend NotInheritable Class VdmMcpApplicationErrors

    ''' <summary>
    ''' Builds an error for a request rejected before execution, so sql_executed is False and retry
    ''' is not allowed. Each call gets a new diagnostic id.
    ''' </summary>
    Friend Shared Function Validation(tool As String, field As String, code As String, message As String,
                                      allowed As Object, nextAction As String,
                                      Optional category As String = "validation_error") As CallToolResult
        Dim structured = System.Text.Json.JsonSerializer.SerializeToElement(New With {
            .[error] = New With {.category = category,
                                 .code = code,
                                 .diagnostic_id = Guid.NewGuid().ToString("N"),
                                 .field = field,
                                 .message = message,
                                 .allowed_values = allowed,
                                 .next_action = nextAction},
            .tool = tool,
            .sql_executed = False,
            .execution_status = "rejected",
            .automatic_retry_allowed = False})
        ' The text block repeats the structured JSON verbatim, for clients that read only text
        ' content.
        Return New CallToolResult With {.IsError = True,
                                        .StructuredContent = structured,
                                        .Content = New ContentBlock() {New TextContentBlock() With {.Text = structured.GetRawText()}}}
    End Function

    Friend Shared Function Create(tool As String, failure As Exception) As CallToolResult
        Dim original = failure.GetBaseException()
        ' A DbException on the outer exception takes precedence over one found as the base
        ' exception.
        Dim sqlError = TryCast(failure, DbException)
        If sqlError Is Nothing Then
            sqlError = TryCast(original, DbException)
        End If
        Dim providerCode = If(sqlError?.ErrorCode, CType(Nothing, Integer?))
        Dim sqlNumber As Integer? = Nothing
        If TypeOf sqlError Is Microsoft.Data.SqlClient.SqlException Then
            sqlNumber = CType(sqlError, Microsoft.Data.SqlClient.SqlException).Number
        End If
        Dim stage = TryCast(failure.Data("VDM.MCP.execution_stage"), String)
        Dim sqlState = sqlError?.SqlState
        ' SqlState is kept only when it is exactly five ASCII letters or digits. For example,
        ' "42S02" is kept and "4200" is dropped.
        If sqlState IsNot Nothing AndAlso (sqlState.Length <> 5 OrElse Not sqlState.All(Function(ch) Net48.IsAsciiLetterOrDigit(ch))) Then sqlState = Nothing
        Dim category = "application_error"
        ' The first matching category wins: cancelled, then deadline, then connection stage, then
        ' database error, and "application_error" otherwise. Under Option Compare Text, the state
        ' and stage equality tests ignore case.
        If TypeOf original Is OperationCanceledException Then
            category = "cancelled"
        ElseIf TypeOf original Is TimeoutException OrElse sqlNumber = -2 OrElse sqlState = "HYT00" OrElse sqlState = "HYT01" Then
            category = "deadline_exceeded"
        ElseIf stage = "connection_open" OrElse stage IsNot Nothing AndAlso stage.StartsWith("mds_source", StringComparison.Ordinal) AndAlso stage.EndsWith("_connection_open", StringComparison.Ordinal) Then
            category = "connection_failed"
        ElseIf sqlError IsNot Nothing Then
            ' A missing number becomes 0, which is not in the list. State "42S02" has class "42"
            ' and gives "database_sql_error", while "08001" with no listed number gives
            ' "database_or_provider_error".
            Dim databaseError = {102, 156, 207, 208, 209, 4104, 8120, 8155}.Contains(sqlNumber.GetValueOrDefault())
            Dim recognizedState = sqlState IsNot Nothing AndAlso {"22", "23", "42"}.Contains(sqlState.Substring(0, 2))
            category = If(databaseError OrElse recognizedState, "database_sql_error", "database_or_provider_error")
        End If
        ' The origin is the topmost frame of the base exception. It is Nothing when no frames are
        ' available.
        Dim frame = New StackTrace(original, False).GetFrames()?.FirstOrDefault()?.GetMethod()
        Dim frameName = If(frame Is Nothing, Nothing, frame.DeclaringType?.FullName & "." & frame.Name)
        ' Tool names match case-sensitively. Only these tools get the report-specific message and
        ' source_sql_access.
        Dim executionTool = {"execute_query", "create_finished_report", "inspect_saved_finished_report", "create_visualize"}.Contains(tool, StringComparer.Ordinal)
        Dim message = If(executionTool,
                         "The report query or preview initialization failed. Execution completion is not confirmed. Database details are withheld; inspect the diagnostic metadata and current profile/schema before retrying.",
                         "VDM could not complete the operation. Completion is not confirmed. Inspect the diagnostic metadata and current state before retrying.")
        Dim structured = System.Text.Json.JsonSerializer.SerializeToElement(New With {
            .[error] = New With {.category = category,
                                 .code = category,
                                 .diagnostic_id = Guid.NewGuid().ToString("N"),
                                 .stage = stage,
                                 .sql_state = sqlState,
                                 .origin = frameName,
                                 .exception_type = original.GetType().FullName,
                                 .provider_error_code = providerCode,
                                 .database_error_number = sqlNumber,
                                 .message = message},
            .tool = tool,
            .execution_status = "failed",
            .execution_outcome = "not_confirmed",
            .sql_executed = CType(Nothing, Boolean?),
            .source_sql_access = If(executionTool, "profile_permissions", Nothing),
            .automatic_retry_allowed = False})
        ' repair_of is added only for execution tools and only when it parses as a 32-digit "N"
        ' Guid. The payload is reparsed into a JsonNode because the anonymous type cannot gain a
        ' property.
        Dim repairOf = TryCast(failure.Data("VDM.MCP.repair_of"), String)
        If executionTool AndAlso repairOf IsNot Nothing AndAlso Guid.TryParseExact(repairOf, "N", New Guid()) Then
            Dim content = JsonNode.Parse(structured.GetRawText()).AsObject()
            content("repair_of") = CType(repairOf, JsonNode)
            structured = System.Text.Json.JsonSerializer.SerializeToElement(content)
        End If
        Return New CallToolResult With {.IsError = True,
                                        .StructuredContent = structured,
                                        .Content = New ContentBlock() {New TextContentBlock() With {.Text = structured.GetRawText()}}}
    End Function
End Class
