Option Compare Text
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server

''' <summary>
''' Adds schema facts and argument contracts to generated MCP tools and validates each call against
''' them before the tool runs.
''' </summary>
Friend NotInheritable Class VdmMcpToolContract
    Inherits DelegatingMcpServerTool

    Private ReadOnly schemas As VdmMcpSchemaService
    Private ReadOnly activity As Action(Of String)
    Private ReadOnly diagnostics As VdmMcpDiagnosticStore
    ''' <summary>
    ''' Final edited input schema. Because the same element is advertised and validated, a bound
    ''' added in the constructor is enforced with no second copy to keep in sync.
    ''' </summary>
    Private ReadOnly contract As JsonElement

    ''' <summary>
    ''' Lazy iterator: each enumeration creates new wrappers and calls McpServerTool.Create again.
    ''' GetMethods() without binding flags returns only public methods, so a non-public method
    ''' carrying McpServerToolAttribute is never registered.
    ''' </summary>
    Friend Shared Iterator Function Register(ByVal tools As VdmMcpTools, ByVal schemas As VdmMcpSchemaService, ByVal activity As Action(Of String), ByVal diagnostics As VdmMcpDiagnosticStore) As IEnumerable(Of McpServerTool)
        For Each method In GetType(VdmMcpTools).GetMethods().Where(Function(item) item.GetCustomAttribute(Of McpServerToolAttribute)() IsNot Nothing)
            Yield New VdmMcpToolContract(McpServerTool.Create(method, tools), schemas, activity, diagnostics)
        Next
    End Function

    Private Sub New(ByVal inner As McpServerTool, ByVal schemas As VdmMcpSchemaService, ByVal activity As Action(Of String), ByVal diagnostics As VdmMcpDiagnosticStore)
        MyBase.New(inner)
        Me.schemas = schemas : Me.activity = activity : Me.diagnostics = diagnostics

        Dim schema = JsonNode.Parse(inner.ProtocolTool.InputSchema.GetRawText())
        Dim properties = TryCast(schema("properties"), JsonObject)
        If properties IsNot Nothing Then
            If properties("object_id") IsNot Nothing Then properties("object_id")("description") = "Opaque exact object_id from list_objects on this approved profile. Never construct an ID from schema/table names."
            ' Integer bounds are keyed by parameter name for every tool. For example, limit gets
            ' minimum 1 and maximum 100, offset gets minimum 0 and no maximum, and query_index
            ' gets minimum 1 with no maximum.
            For Each name In {"offset", "json_offset", "query_index", "limit", "max_rows", "timeout_seconds", "limit_per_category", "max_characters"}
                Dim itemSchema = TryCast(properties(name), JsonObject)
                If itemSchema IsNot Nothing Then
                    itemSchema("minimum") = If(name = "offset" OrElse name = "json_offset", 0, If(name = "max_characters", 256, 1))
                    If name = "limit" Then itemSchema("maximum") = 100
                    If name = "max_rows" Then itemSchema("maximum") = 1000
                    If name = "timeout_seconds" Then itemSchema("maximum") = 60
                    If name = "limit_per_category" Then itemSchema("maximum") = 25
                    If name = "max_characters" Then itemSchema("maximum") = 32000
                End If
            Next
            ' The help catalog is built once per wrapper, here. Its section ids plus "all" become
            ' the allowed values of section, so adding a help section widens the enum without
            ' touching this code.
            If inner.ProtocolTool.Name = "get_vdm_mcp_help" Then
                Dim helpContract As JsonElement = JsonSerializer.SerializeToElement(VdmMcpHelpCatalog.Build("all", New VdmMcpHelpAccess(), Array.Empty(Of VdmMcpHelpConnection)()))
                Dim section As New JsonArray("all") : For Each item In helpContract.GetProperty("section_index").EnumerateArray() : section.Add(item.GetProperty("id").GetString()) : Next
                properties("section")("enum") = section
            End If
            ' These four log tools get fixed category and level vocabularies. The time filters are
            ' rewritten for all four, but ValidateArguments parses them only for the last three.
            If {"list_vdm_log_files", "read_vdm_log", "list_vdm_log_runs", "get_vdm_log_summary"}.Contains(inner.ProtocolTool.Name) Then
                properties("category")("enum") = New JsonArray("all", "application", "scheduler", "web")
                If properties("level") IsNot Nothing Then properties("level")("enum") = New JsonArray("all", "info", "success", "warning", "error")
                If properties("process_id") IsNot Nothing Then properties("process_id")("minimum") = 0
                For Each name In {"from_local", "to_local"}
                    If properties(name) IsNot Nothing Then
                        ' The whole property schema is replaced, discarding whatever the generator
                        ' produced, so the property accepts either a string matching the pattern
                        ' or null.
                        properties(name) = New JsonObject From {
                            {"type", New JsonArray("string", "null")},
                            {"description", "Native local time yyyy-MM-ddTHH:mm:ss[.fffffff], without Z or an offset. Use the returned time_zone."},
                            {"pattern", "^[0-9]{4}-[0-9]{2}-[0-9]{2}T[0-9]{2}:[0-9]{2}:[0-9]{2}(\.[0-9]{1,7})?$"}}
                    End If
                Next
            End If
            If inner.ProtocolTool.Name = "set_master_job_jobs" Then properties("job_names")("maxItems") = 100
        End If
        ' Runs after the edits above so that nested parameter definitions anywhere in the schema
        ' also receive their descriptions and enum.
        DescribeParameters(schema)
        contract = JsonSerializer.SerializeToElement(schema)
        ' Overwrites the inner tool's advertised schema, so clients see exactly the contract this
        ' wrapper validates against.
        inner.ProtocolTool.InputSchema = contract
    End Sub

    ''' <summary>
    ''' Recursively visits every object and array. Any object whose properties include both
    ''' data_type and is_list gets the data_type enum and the list descriptions. ToArray snapshots
    ''' the members before descending into them.
    ''' </summary>
    Private Shared Sub DescribeParameters(ByVal node As JsonNode)
        Dim obj As JsonObject = TryCast(node, JsonObject)
        If obj IsNot Nothing Then
            Dim properties = TryCast(obj("properties"), JsonObject)
            If properties IsNot Nothing AndAlso properties("data_type") IsNot Nothing AndAlso properties("is_list") IsNot Nothing Then
                properties("data_type")("enum") = New JsonArray("date", "datetime", "string", "integer", "decimal", "boolean")
                properties("is_list")("description") = "True for a typed IN/list input. Supply a nonempty JSON array (1–100 elements); missing/empty lists request user input before opening a connection."
                properties("list_parentheses")("description") = "With is_list=true: true (default) binds IN ?Name? and saves native IN; false binds IN (?Name?) and saves IN No Parenthesis. Values are always database parameters."
            End If
            For Each child In obj.ToArray() : DescribeParameters(child.Value) : Next
        ElseIf TypeOf node Is JsonArray Then
            For Each child In DirectCast(node, JsonArray) : DescribeParameters(child) : Next
        End If
    End Sub

    Public Overrides Function InvokeAsync(ByVal request As RequestContext(Of CallToolRequestParams), Optional ByVal cancellationToken As Threading.CancellationToken = Nothing) As ValueTask(Of CallToolResult)
        Return New ValueTask(Of CallToolResult)(InvokeCoreAsync(request, cancellationToken))
    End Function

    Private Async Function InvokeCoreAsync(ByVal request As RequestContext(Of CallToolRequestParams), ByVal cancellationToken As Threading.CancellationToken) As Task(Of CallToolResult)
        ' The timer starts before validation, so the recorded time also covers rejected calls.
        Dim timer = Stopwatch.StartNew(), tool = ProtocolTool.Name, arguments = request.Params.Arguments
        Dim result As CallToolResult = Nothing
        Try
            'Reject malformed arguments at the protocol boundary, before touching application state.
            result = ValidateArguments(tool, arguments)
            ' The wrapped tool runs only when validation returns Nothing. A failed check returns
            ' its error result without invoking the tool.
            If result Is Nothing Then result = Await MyBase.InvokeAsync(request, cancellationToken).ConfigureAwait(False)
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            result = VdmMcpApplicationErrors.Create(tool, ex)
            Record(result, arguments, timer.ElapsedMilliseconds)
            Throw
        Catch ex As McpException
            ' An McpException is reshaped into the same validation envelope that ValidateArguments
            ' produces, with code request_rejected.
            result = VdmMcpApplicationErrors.Validation(tool, Nothing, "request_rejected", ex.Message, Nothing,
                "Review the tool contract and current state; correct the request before resubmitting.", "validation_error")
        Catch ex As Exception
            result = VdmMcpApplicationErrors.Create(tool, ex)
        End Try
        ' Every path that does not rethrow reaches here, so each completed call is recorded
        ' exactly once.
        Record(result, arguments, timer.ElapsedMilliseconds)
        Return result
    End Function
    ''' <summary>
    ''' Records completed tool calls for diagnostics. A failed recording is reported to the activity log
    ''' and leaves the completed result unchanged.
    ''' </summary>
    Private Sub Record(ByVal result As CallToolResult, ByVal arguments As IDictionary(Of String, JsonElement), ByVal elapsed As Long)
        ' connection_id is used only when it is a JSON string; otherwise Nothing is passed on. The
        ' schema service then resolves it to the connection and provider names used for
        ' diagnostics.
        Dim connectionId As String = Nothing, value As JsonElement
        If arguments IsNot Nothing AndAlso arguments.TryGetValue("connection_id", value) AndAlso value.ValueKind = JsonValueKind.String Then
            connectionId = value.GetString()
        End If
        connectionId = schemas.DiagnosticConnection(connectionId)
        ' A False return only adds an activity message. The result is neither replaced nor marked
        ' as failed.
        If Not diagnostics.Record(ProtocolTool.Name, connectionId, schemas.DiagnosticProvider(connectionId), elapsed, result) Then
            activity("MCP diagnostic recording unavailable; operation result retained.")
        End If
        ' The activity line is written only when the error result has structured content shaped as
        ' {"error": {"diagnostic_id": "<string>"}}. Other error shapes are recorded but not
        ' echoed.
        If result.IsError.GetValueOrDefault AndAlso result.StructuredContent.HasValue Then
            Dim errorObject As JsonElement, diagnosticId As JsonElement
            If result.StructuredContent.Value.ValueKind = JsonValueKind.Object AndAlso result.StructuredContent.Value.TryGetProperty("error", errorObject) AndAlso errorObject.ValueKind = JsonValueKind.Object AndAlso errorObject.TryGetProperty("diagnostic_id", diagnosticId) AndAlso diagnosticId.ValueKind = JsonValueKind.String Then
                activity(ProtocolTool.Name & " rejected/failed [" & diagnosticId.GetString() & "]")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when all checks pass, otherwise the first failing check's error. Checks run
    ''' in order: required names, then each supplied argument in dictionary order, then the
    ''' describe_object snapshot check. Supplied names that are absent from properties are ignored.
    ''' </summary>
    Private Function ValidateArguments(ByVal tool As String, ByVal arguments As IDictionary(Of String, JsonElement)) As CallToolResult
        Dim required As JsonElement, properties As JsonElement
        If contract.TryGetProperty("required", required) Then
            For Each name In required.EnumerateArray()
                ' Only the presence of the key is tested, so a required argument sent as JSON null
                ' passes this step.
                If arguments Is Nothing OrElse Not arguments.ContainsKey(name.GetString()) Then Return VdmMcpApplicationErrors.Validation(tool, name.GetString(), "missing_argument", "A required argument is missing.", Nothing, "Supply the required field from the tool input schema.", "validation_error")
            Next
        End If
        If arguments IsNot Nothing AndAlso contract.TryGetProperty("properties", properties) Then
            For Each supplied In arguments
                Dim definition As JsonElement
                If properties.TryGetProperty(supplied.Key, definition) AndAlso definition.ValueKind = JsonValueKind.Object Then
                    'Time-window filters have one native format. Accept an absent filter or the
                    'canonical local timestamp without inventing a timezone or rewriting the caller.
                    If (tool = "read_vdm_log" OrElse tool = "list_vdm_log_runs" OrElse tool = "get_vdm_log_summary") AndAlso (supplied.Key = "from_local" OrElse supplied.Key = "to_local") AndAlso supplied.Value.ValueKind <> JsonValueKind.Null AndAlso
                       (supplied.Value.ValueKind <> JsonValueKind.String OrElse Not DateTime.TryParseExact(supplied.Value.GetString(), New String() {"yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing)) Then Return VdmMcpApplicationErrors.Validation(tool, supplied.Key, "invalid_argument", "Use an ISO local timestamp without a UTC suffix or offset.", New With {.format = "yyyy-MM-ddTHH:mm:ss[.fffffff]"}, "Use the native log's reported local time zone, for example 2026-11-02T08:00:00.", "validation_error")
                    Dim minimum As JsonElement, maximum As JsonElement, choices As JsonElement, value As Integer
                    ' Any property that has a minimum must be a JSON number that fits in Int32 and
                    ' lies within the bounds. For limit, 150 exceeds 100, while 2.5, "5" and null
                    ' fail the type test. The returned details carry the minimum and the maximum,
                    ' or null when there is no maximum.
                    If definition.TryGetProperty("minimum", minimum) AndAlso (supplied.Value.ValueKind <> JsonValueKind.Number OrElse Not supplied.Value.TryGetInt32(value) OrElse value < minimum.GetInt32() OrElse (definition.TryGetProperty("maximum", maximum) AndAlso value > maximum.GetInt32())) Then Return VdmMcpApplicationErrors.Validation(tool, supplied.Key, "invalid_argument", If(supplied.Key = "query_index", "query_index must identify an existing query, starting at 1.", "The numeric argument is outside its supported bounds."), New With {.minimum = minimum.GetInt32(), .maximum = If(definition.TryGetProperty("maximum", maximum), maximum.GetInt32(), CType(Nothing, Integer?))}, "Use the advertised bounds and returned pagination offsets.", "validation_error")
                    ' Enum values must be strings. The value is trimmed and lowercased for the
                    ' comparison only, so " Warning " passes for level, but the tool still
                    ' receives the caller's original text because the arguments are never
                    ' rewritten.
                    If definition.TryGetProperty("enum", choices) AndAlso (supplied.Value.ValueKind <> JsonValueKind.String OrElse Not choices.EnumerateArray().Any(Function(choice) choice.GetString() = supplied.Value.GetString().Trim().ToLowerInvariant())) Then Return VdmMcpApplicationErrors.Validation(tool, supplied.Key, "invalid_argument", "Use an advertised value for this argument.", choices, "Read section_index from get_vdm_mcp_help with section=all.", "validation_error")
                End If
            Next
        End If
        Dim connection As JsonElement, objectId As JsonElement
        ' Runs only for describe_object when both connection_id and object_id are strings. If
        ' either is missing or not a string, this check is skipped.
        If tool = "describe_object" AndAlso arguments IsNot Nothing AndAlso arguments.TryGetValue("connection_id", connection) AndAlso connection.ValueKind = JsonValueKind.String AndAlso arguments.TryGetValue("object_id", objectId) AndAlso objectId.ValueKind = JsonValueKind.String AndAlso Not schemas.ContainsObject(connection.GetString(), objectId.GetString()) Then
            'An unknown or stale object ID is a caller-correctable precondition.
            Return VdmMcpApplicationErrors.Validation(tool, "object_id", "object_unavailable", "The object ID is not in the approved current schema snapshot.", Nothing, "Use list_connections for shared profiles, then list_objects on the requested profile and pass its exact object_id. Refresh schema if needed.", "validation_error")
        End If
        Return Nothing
    End Function
End Class
