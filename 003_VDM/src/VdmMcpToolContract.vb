' Tightens the input contracts of reflected MCP tools, checks each call against the tightened
' contract, then reports the outcome. Register finds every public VdmMcpTools method that has
' McpServerToolAttribute, builds its inner tool and wraps it. The constructor rewrites the
' generated JSON schema once and publishes it on the inner ProtocolTool, so clients see the same
' contract that ValidateArguments later enforces. InvokeCoreAsync sets an async-local session id,
' runs ValidateArguments, and forwards to the inner tool only when validation returns Nothing. It
' turns exceptions into error results and hands every outcome to Record for diagnostics and the
' activity callback. Option Compare Text makes every = string comparison in this file
' case-insensitive.
Option Compare Text
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports ModelContextProtocol.Protocol
Imports ModelContextProtocol.Server

''' <summary>
''' Wraps generated MCP tools with strict caller-facing input contracts
''' and local operator activity without changing explicit execution
''' relevant semantics.
''' </summary>
Friend NotInheritable Class VdmMcpToolContract
    Inherits DelegatingMcpServerTool

    ''' <summary>
    ''' Answers ContainsObject for describe_object checks and maps connection ids to diagnostic
    ''' connection and provider values in Record.
    ''' </summary>
    Private ReadOnly schemas As VdmMcpSchemaService
    ''' <summary>
    ''' Operator-facing activity sink; it receives a line when diagnostics recording fails or when a
    ''' failed result carries a diagnostic_id.
    ''' </summary>
    Private ReadOnly activity As Action(Of String)
    Private ReadOnly diagnostics As VdmMcpDiagnosticStore
    ''' <summary>
    ''' The final tightened schema, kept as an immutable element. ValidateArguments reads required
    ''' names, property bounds and enums from it.
    ''' </summary>
    Private ReadOnly contract As JsonElement
    ''' <summary>
    ''' AsyncLocal so the value follows one invocation's async flow; parallel calls on other flows
    ''' each see their own session id.
    ''' </summary>
    Private Shared ReadOnly feedbackSession As New AsyncLocal(Of String)
    ''' <summary>
    ''' Returns an empty string instead of Nothing when no wrapped invocation is running on the
    ''' current async flow.
    ''' </summary>
    Friend Shared ReadOnly Property FeedbackSessionId As String
        Get
            Return If(feedbackSession.Value, "")
        End Get
    End Property

    ''' <summary>
    ''' Rewrites the inner tool's generated schema by tool name and property name, then replaces the
    ''' inner tool's InputSchema with the result.
    ''' </summary>
    Private Sub New(inner As McpServerTool, schemas As VdmMcpSchemaService,
                    activity As Action(Of String), diagnostics As VdmMcpDiagnosticStore)
        MyBase.New(inner)
        Me.schemas = schemas
        Me.activity = activity
        Me.diagnostics = diagnostics
        ' Round-trips the schema through text to get a mutable JsonNode tree; the JsonElement form
        ' cannot be edited.
        Dim raw = JsonNode.Parse(inner.ProtocolTool.InputSchema.GetRawText())
        ' When the schema has no properties object, every per-property edit is skipped and only
        ' DescribeParameters and the final publish run.
        Dim properties = TryCast(raw("properties"), JsonObject)
        If properties IsNot Nothing Then
            If inner.ProtocolTool.Name = "submit_query_feedback" Then
                raw("additionalProperties") = False
                ' These direct indexers assume submit_query_feedback declares decision and
                ' user_request; the other tools' edits are guarded with IsNot Nothing.
                properties("decision")("enum") = New JsonArray("approve", "reject")
                properties("user_request")("maxLength") = 2000
            End If
            If properties("object_id") IsNot Nothing Then properties("object_id")("description") = "Opaque exact object_id from list_objects on this approved profile. Never construct an ID from schema/table names."
            ' Shared paging and size limits apply to any tool that declares these names, whatever
            ' the tool is.
            For Each limit In {"offset", "json_offset", "query_index", "limit", "max_rows", "timeout_seconds",
                                   "limit_per_category", "max_characters"}
                Dim bound = TryCast(properties(limit), JsonObject)
                If bound IsNot Nothing Then
                    ' Sets the minimum: 0 for offset and json_offset, 256 for max_characters, 1
                    ' for the rest. For example, limit gets 1..100 and query_index gets only a
                    ' minimum of 1.
                    bound("minimum") = If(limit = "offset" OrElse limit = "json_offset", 0, If(limit = "max_characters", 256, 1))
                    If limit = "limit" Then bound("maximum") = 100
                    If limit = "max_rows" Then bound("maximum") = 1_000
                    If limit = "timeout_seconds" Then bound("maximum") = 60
                    If limit = "limit_per_category" Then bound("maximum") = 25
                    If limit = "max_characters" Then bound("maximum") = 32_000
                End If
            Next
            If inner.ProtocolTool.Name = "get_vdm_mcp_help" Then
                ' Builds the full help catalog with empty access and no connections only to read
                ' its section ids, so the section enum always matches section_index, plus "all".
                Dim help = JsonSerializer.SerializeToElement(VdmMcpHelpCatalog.Build("all", New VdmMcpHelpAccess(), Array.Empty(Of VdmMcpHelpConnection)(), Nothing))
                Dim sections As New JsonArray("all")
                For Each section In help.GetProperty("section_index").EnumerateArray()
                    sections.Add(section.GetProperty("id").GetString())
                Next
                properties("section")("enum") = sections
            End If
            ' The log tools share fixed category and level vocabularies; process_id and the time
            ' bounds are edited only if the tool declares them.
            If {"list_vdm_log_files", "read_vdm_log", "list_vdm_log_runs", "get_vdm_log_summary"}.Contains(inner.ProtocolTool.Name) Then
                properties("category")("enum") = New JsonArray("all", "application", "scheduler", "web")
                If properties("level") IsNot Nothing Then properties("level")("enum") = New JsonArray("all", "info", "success", "warning", "error")
                If properties("process_id") IsNot Nothing Then properties("process_id")("minimum") = 0
                For Each timeName In {"from_local", "to_local"}
                    ' Replaces the whole property schema, dropping any generated description. Null
                    ' stays allowed, and the pattern needs seconds with up to seven fraction
                    ' digits and no Z or offset.
                    If properties(timeName) IsNot Nothing Then properties(timeName) = New JsonObject From {
                        {"type", New JsonArray("string", "null")},
                        {"description", "Native local time yyyy-MM-ddTHH:mm:ss[.fffffff], without Z or an offset. Use the returned time_zone."},
                        {"pattern", "^[0-9]{4}-[0-9]{2}-[0-9]{2}T[0-9]{2}:[0-9]{2}:[0-9]{2}(\.[0-9]{1,7})?$"}
                    }
                Next
            End If
            ' A line continuation puts this single assignment under the If; only these two tools
            ' get the view/job enum.
            If {"checkpoint_vdm_artifact", "list_vdm_artifact_history"}.Contains(inner.ProtocolTool.Name) Then _
                properties("artifact_kind")("enum") = New JsonArray("view", "job")
            If {"checkpoint_vdm_artifact", "list_vdm_artifact_history",
                "compare_vdm_artifact_versions", "restore_vdm_artifact_version"}.Contains(inner.ProtocolTool.Name) Then
                For Each versionName In {"version_id", "right_version_id"}
                    ' Version ids must be exactly 32 hex digits; a 31- or 33-character value fails
                    ' the anchored pattern.
                    If properties(versionName) IsNot Nothing Then properties(versionName)("pattern") = "^[0-9A-Fa-f]{32}$"
                Next
                If properties("expected_revision") IsNot Nothing Then _
                    properties("expected_revision")("pattern") = "^[0-9A-Fa-f]{64}$"
                ' A source revision is either a 64-hex-digit value or the literal word missing.
                If properties("expected_source_revision") IsNot Nothing Then _
                    properties("expected_source_revision")("pattern") = "^([0-9A-Fa-f]{64}|missing)$"
                If properties("artifact_name") IsNot Nothing Then _
                    properties("artifact_name")("maxLength") = 240
            End If
            ' Closing additionalProperties makes the advertised schema reject argument names that
            ' it does not list.
            If {"get_external_knowledge_status", "prepare_external_knowledge_index",
                "list_external_knowledge_documents", "get_external_knowledge_document",
                "set_external_knowledge_embeddings", "retrieve_external_query_knowledge"}.Contains(inner.ProtocolTool.Name) Then _
                raw("additionalProperties") = False
            If {"prepare_external_knowledge_index", "set_external_knowledge_embeddings",
                "retrieve_external_query_knowledge"}.Contains(inner.ProtocolTool.Name) Then
                ' These direct indexers assume all three tools declare embedding_space_id and
                ' dimensions; the optional fields below are guarded.
                properties("embedding_space_id")("minLength") = 1
                properties("embedding_space_id")("maxLength") = 200
                properties("dimensions")("minimum") = 1
                properties("dimensions")("maximum") = 4096
                If properties("source") IsNot Nothing Then properties("source")("enum") = New JsonArray("external", "native")
                If properties("user_request") IsNot Nothing Then
                    properties("user_request")("minLength") = 1
                    properties("user_request")("maxLength") = 16000
                End If
                If properties("query_vector") IsNot Nothing Then
                    properties("query_vector")("minItems") = 1
                    properties("query_vector")("maxItems") = 4096
                End If
                If properties("vectors") IsNot Nothing Then
                    properties("vectors")("minItems") = 1
                    properties("vectors")("maxItems") = 25
                End If
            End If
            If inner.ProtocolTool.Name = "get_external_knowledge_document" Then properties("text_offset")("minimum") = 0
            If inner.ProtocolTool.Name = "get_reserved_words" Then
                properties("context")("enum") = New JsonArray(VdmMcpReservedWordCatalog.Contexts.
                    Select(Function(item) CType(JsonValue.Create(item), JsonNode)).ToArray())
            End If
            If inner.ProtocolTool.Name = "set_master_job_jobs" Then properties("job_names")("maxItems") = 100
            If {"get_scheduler_job_output", "get_saved_finished_report_artifact"}.Contains(inner.ProtocolTool.Name) Then
                properties("offset_bytes")("minimum") = 0
                properties("max_bytes")("minimum") = 1
                ' 256 * 1024 caps one read at 262,144 bytes.
                properties("max_bytes")("maximum") = 256 * 1024
            End If
            If inner.ProtocolTool.Name = "get_saved_finished_report_pages" Then
                properties("pages")("minItems") = 1
                properties("pages")("maxItems") = 10
                ' One request asks for 1 to 10 distinct page numbers, each at least 1.
                properties("pages")("uniqueItems") = True
                properties("pages")("items")("minimum") = 1
            End If
            ' Email profile tools get a closed schema. Their settings object is rebuilt from
            ' VdmMcpEmailProfileFields.NativeNames, so only those setting names are advertised.
            If VdmMcpEmailProfileFields.Tools.Contains(inner.ProtocolTool.Name) Then
                raw("additionalProperties") = False
                If properties("transport") IsNot Nothing Then _
                    properties("transport")("enum") = New JsonArray("smtp", "microsoft_graph")
                If properties("settings") IsNot Nothing Then
                    Dim settingsProperties As New JsonObject()
                    For Each name In VdmMcpEmailProfileFields.NativeNames.Keys
                        ' For create_email_profile the transport setting is left out of the
                        ' settings object.
                        If name = "transport" AndAlso inner.ProtocolTool.Name = "create_email_profile" Then Continue For
                        ' Each setting defaults to a string of at most 4096 characters; the Select
                        ' replaces this with a typed schema for the port and SSL flag.
                        Dim prop As New JsonObject From {{"type", "string"}, {"maxLength", 4096}}
                        Select Case name
                            Case "smtp_port"
                                prop = New JsonObject From {{"type", "integer"}, {"minimum", 1}, {"maximum", 65535}}
                            Case "smtp_enable_ssl"
                                prop = New JsonObject From {{"type", "boolean"}}
                            Case "transport"
                                prop("enum") = New JsonArray("smtp", "microsoft_graph")
                        End Select
                        settingsProperties(name) = prop
                    Next
                    ' Settings may be null, and unknown setting names are not allowed.
                    ' ValidateArguments reads this object's properties to check each supplied
                    ' setting by name and type.
                    properties("settings") = New JsonObject From {
                        {"type", New JsonArray("object", "null")},
                        {"properties", settingsProperties},
                        {"additionalProperties", False},
                        {"description", "Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them. Omit a setting to preserve its current value."}
                    }
                End If
            End If
        End If
        ' Runs outside the block above but repeats its null guard on properties, so calendar edits
        ' also need a properties object.
        If properties IsNot Nothing AndAlso VdmMcpSavedCalendarFields.Tools.Contains(inner.ProtocolTool.Name) Then
            raw("additionalProperties") = False
            If properties("scope") IsNot Nothing Then _
                properties("scope")("enum") = New JsonArray("appointment", "series", "occurrence")
            If properties("occurrence_index") IsNot Nothing Then
                properties("occurrence_index")("minimum") = 0
                properties("occurrence_index")("maximum") = 10_000
            End If
            If properties("limit") IsNot Nothing Then
                properties("limit")("minimum") = 1
                properties("limit")("maximum") = 100
            End If
            If properties("operation") IsNot Nothing Then _
                properties("operation")("enum") = New JsonArray("update", "delete")
            If properties("settings") IsNot Nothing Then
                Dim settings As New JsonObject()
                ' Each listed name becomes a string of at most 250 characters, except description,
                ' which allows 16,384.
                For Each name In VdmMcpSavedCalendarFields.Names
                    settings(name) = New JsonObject From {
                        {"type", "string"}, {"maxLength", If(name = "description", 16_384, 250)}}
                Next
                ' If Names also contains any of these three names, the assignments below replace
                ' the string schema that the loop gave it.
                settings("duration_minutes") = New JsonObject From {
                    {"type", "integer"}, {"minimum", 1}, {"maximum", 10_080}}
                settings("job_names") = New JsonObject From {
                    {"type", "array"}, {"items", New JsonObject From {
                        {"type", "string"}
                    }}, {"minItems", 1}, {"maxItems", 50}, {"uniqueItems", True}}
                ' Only frequency is required in a recurrence object, and unknown recurrence keys
                ' are not allowed.
                settings("recurrence") = New JsonObject From {
                    {"type", "object"},
                    {"properties", New JsonObject From {
                        {"frequency", New JsonObject From {
                        {"type", "string"}, {"enum", New JsonArray("none", "daily", "weekly", "monthly", "yearly")}}},
                        {"interval", New JsonObject From {{"type", "integer"}, {"minimum", 1}, {"maximum", 99}}},
                        {"week_days", New JsonObject From {{"type", "array"},
                         {"items", New JsonObject From {
                            {"type", "string"}, {"enum", New JsonArray("Sunday", "Monday",
                                                                       "Tuesday", "Wednesday", "Thursday",
                                                                       "Friday", "Saturday")}}}}},
                        {"day_of_month", New JsonObject From {{"type", "integer"}, {"minimum", 1},
                         {"maximum", 31}}},
                        {"week_of_month", New JsonObject From {
                            {"type", "string"}, {"enum", New JsonArray("First", "Second", "Third",
                                                                       "Fourth", "Last")}}},
                        {"month", New JsonObject From {{"type", "integer"}, {"minimum", 1}, {"maximum", 12}}},
                        {"occurrence_count", New JsonObject From {{"type", "integer"}, {"minimum", 1},
                         {"maximum", 10_000}}},
                        {"until_date", New JsonObject From {{"type", "string"},
                         {"description", "yyyy-MM-dd; omit occurrence_count when using this range"}}}}},
                    {"additionalProperties", False}, {"required", New JsonArray("frequency")}}
                ' The patch object is closed, so ValidateArguments and the advertised schema both
                ' reject setting names outside this list.
                properties("settings") = New JsonObject From {
                    {"type", "object"}, {"properties", settings}, {"additionalProperties", False},
                    {"description", "Patch only requested settings. scope=occurrence permits text/start/duration/jobs only and remains a linked exception. Native IDs/history are read-only. Timing edits on a whole series with exceptions are refused."}}
            End If
        End If
        ' Runs after every tool-specific edit, so parameter-definition descriptions are added on
        ' top of the edits above, anywhere in the tree.
        DescribeParameters(raw)
        ' For these two scheduler tools, each parameter_values entry may be a plain scalar or an
        ' object that carries a mode.
        If properties IsNot Nothing AndAlso {"add_scheduler_job_execution", "update_scheduler_job"}.Contains(
            inner.ProtocolTool.Name) AndAlso properties("parameter_values") IsNot Nothing Then
            Dim choices As New JsonArray()
            For Each mode In {"fixed", "reserved", "saved_default"}
                ' Value types are a string for reserved and null for saved_default. The line below
                ' widens fixed to any scalar or null.
                Dim valueType As JsonNode = JsonValue.Create(If(mode = "fixed", "string", If(mode = "reserved", "string", "null")))
                If mode = "fixed" Then valueType = New JsonArray("string", "number", "boolean", "null")
                choices.Add(New JsonObject From {
                    {"type", "object"}, {"additionalProperties", False},
                    {"properties", New JsonObject From {
                        {"mode", New JsonObject From {{"type", "string"}, {"enum", New JsonArray(mode)}}},
                         {"value", New JsonObject From {{"type", valueType}}}}},
                    {"required", If(mode = "saved_default", New JsonArray("mode"),
                                    New JsonArray("mode", "value"))}})
            Next
            Dim parameterValue As New JsonObject From {
                {"oneOf", choices},
                {"description", "fixed/reserved require value. saved_default accepts only an omitted/null value. Reserved mode is for scalar date/datetime single-date tokens only."}}
            ' The outer oneOf separates a bare scalar from a mode object. Inside, the single-value
            ' mode enums make exactly one choice match.
            properties("parameter_values")("additionalProperties") = New JsonObject From {{
                "oneOf", New JsonArray(New JsonObject From {
                    {"type", New JsonArray("string", "number", "boolean", "null")}}, parameterValue)}}
        End If
        ' The same element is stored for validation and published on the inner tool, so the
        ' advertised and enforced contracts cannot drift apart.
        contract = JsonSerializer.SerializeToElement(raw)
        inner.ProtocolTool.InputSchema = contract
    End Sub

    ''' <summary>
    ''' Walks every object and array in the schema. Any object whose properties include both
    ''' data_type and is_list is treated as a query-parameter definition.
    ''' </summary>
    Private Shared Sub DescribeParameters(node As JsonNode)
        Dim current = TryCast(node, JsonObject)
        If current IsNot Nothing Then
            Dim properties = TryCast(current("properties"), JsonObject)
            If properties IsNot Nothing AndAlso properties("data_type") IsNot Nothing AndAlso properties("is_list") IsNot Nothing Then
                properties("data_type")("enum") =
                    New JsonArray("date", "datetime", "string", "integer", "decimal", "boolean")
                If properties("default_value_mode") IsNot Nothing Then
                    ' The enum includes JSON null alongside fixed and reserved.
                    properties("default_value_mode")("enum") = New JsonArray("fixed", "reserved", Nothing)
                    properties("default_value_mode")("description") = "fixed or reserved. Omit to infer reserved for a supported single-date token on a scalar date/datetime parameter; otherwise fixed. Reserved defaults stay unresolved until native VDM use. Direct MCP query execution requires a concrete value instead."
                End If
                properties("is_list")("description") = "True for a typed IN/list input. Supply a nonempty JSON array (1–100 elements); missing/empty lists request user input before opening a connection."
                ' Indexes list_parentheses without a guard, so it assumes every parameter
                ' definition with data_type and is_list also declares it.
                properties("list_parentheses")("description") = "With is_list=true: true (default) binds IN ?Name? and saves native IN; false binds IN (?Name?) and saves IN No Parenthesis. Values are always database parameters."
            End If
            ' Recurses into every member value, so nested definitions such as array items or the
            ' properties of sub-objects are reached.
            For Each item In current.ToArray()
                DescribeParameters(item.Value)
            Next
        ElseIf TypeOf node Is JsonArray Then
            For Each child In CType(node, JsonArray)
                DescribeParameters(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Wraps the Task-based core in a ValueTask to satisfy the base signature.
    ''' </summary>
    Public Overrides Function InvokeAsync(request As RequestContext(Of CallToolRequestParams),
                                          Optional cancellationToken As CancellationToken = Nothing) _
        As ValueTask(Of CallToolResult)
        Return New ValueTask(Of CallToolResult)(InvokeCoreAsync(request, cancellationToken))
    End Function

    ''' <summary>
    ''' Returns Nothing when the arguments pass, or an error result for the first failure. The
    ''' checks run in order: required names, email-profile rules, saved-calendar rules, generic
    ''' bounds, enums and timestamps, then the describe_object snapshot.
    ''' </summary>
    Private Function ValidateArguments(tool As String, arguments As IDictionary(Of String, JsonElement)) _
        As CallToolResult
        Dim requiredNames As JsonElement
        ' Only top-level required names are checked, and only for presence. A JSON null counts as
        ' present, while Nothing arguments fail on the first required name.
        If contract.TryGetProperty("required", requiredNames) Then
            For Each required In requiredNames.EnumerateArray()
                If arguments Is Nothing OrElse Not arguments.ContainsKey(required.GetString()) Then
                    Return VdmMcpApplicationErrors.Validation(tool, required.GetString(), "missing_argument",
                        "A required argument is missing.", Nothing, "Supply the required field from the tool input schema.",
                        "validation_error")
                End If
            Next
        End If
        ' Unlike the generic pass below, email profile tools reject any argument name that the
        ' contract does not advertise.
        If VdmMcpEmailProfileFields.Tools.Contains(tool) AndAlso arguments IsNot Nothing Then
            Dim properties As JsonElement
            If contract.TryGetProperty("properties", properties) Then
                For Each argument In arguments
                    Dim schemaProperty As JsonElement
                    If Not properties.TryGetProperty(argument.Key, schemaProperty) Then
                        Return VdmMcpApplicationErrors.Validation(tool, Nothing, "unsupported_argument",
                            "Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them.",
                            Nothing, "Use only the advertised non-secret setup arguments.", "validation_error")
                    End If
                    ' A null settings value is accepted here, matching the object-or-null type in
                    ' the schema.
                    If argument.Key = "settings" AndAlso argument.Value.ValueKind <> JsonValueKind.Null Then
                        If argument.Value.ValueKind <> JsonValueKind.Object Then _
                            Return VdmMcpApplicationErrors.Validation(tool, "settings", "invalid_argument",
                            "settings must be an object containing advertised non-secret fields.",
                            Nothing, "Read get_email_profile_instructions.", "validation_error")
                        ' The settings schema built in the constructor always has a properties
                        ' object for email tools, so GetProperty is expected to succeed.
                        Dim settingProperties = schemaProperty.GetProperty("properties")
                        For Each [property] In argument.Value.EnumerateObject()
                            Dim propertySchema As JsonElement
                            If Not settingProperties.TryGetProperty([property].Name, propertySchema) Then
                                Return VdmMcpApplicationErrors.Validation(tool, "settings",
                                    "unsupported_setting",
                                    "Never put SMTP passwords, Graph client secrets, access tokens or other secrets in MCP arguments or chat. Enter/change credentials locally in VDM's Email Profiles editor. MCP only configures non-secret SMTP or Microsoft Graph settings and preserves existing encrypted credential records without decoding them.",
                                    settingProperties.EnumerateObject().
                                    Select(Function(item) item.Name).ToArray(),
                                    "Remove unsupported fields. Enter credentials locally in VDM, never in MCP/chat.",
                                    "validation_error")
                            End If
                            Dim valid As Boolean = False
                            ' The type comes from the constructor-built setting schema, which is
                            ' always a single string, unlike the nullable arrays used elsewhere.
                            Select Case propertySchema.GetProperty("type").GetString()
                                Case "string"
                                    valid = [property].Value.ValueKind = JsonValueKind.String
                                Case "integer"
                                    ' integer only checks that the value is a JSON number;
                                    ' smtp_port, the one integer setting built here, gets its
                                    ' range check below.
                                    valid = [property].Value.ValueKind = JsonValueKind.Number
                                Case "boolean"
                                    valid = [property].Value.ValueKind = JsonValueKind.True OrElse
                                            [property].Value.ValueKind = JsonValueKind.False
                            End Select
                            Dim parsed As Integer
                            ' For example, 587 passes, 70000 parses but exceeds 65,535, and 25.5
                            ' fails TryGetInt32.
                            If [property].Name = "smtp_port" Then _
                                valid = valid AndAlso [property].Value.TryGetInt32(parsed) AndAlso
                                        parsed >= 1 AndAlso parsed <= 65_535
                            ' The 4096 limit counts UTF-16 code units of the string.
                            If valid AndAlso propertySchema.GetProperty("type").GetString() = "string" Then _
                                valid = [property].Value.GetString().Length <= 4096
                            If Not valid Then Return VdmMcpApplicationErrors.Validation(tool,
                                "settings." & [property].Name, "invalid_argument",
                                "Use the advertised setting type and bounds.",
                                Nothing, "Read get_email_profile_instructions and the tool schema; no profile was changed.",
                                "validation_error")
                        Next
                    End If
                Next
            End If
        End If
        ' Saved-calendar tools also reject unknown top-level names, but the hints and messages
        ' differ from the email rules.
        If VdmMcpSavedCalendarFields.Tools.Contains(tool) AndAlso arguments IsNot Nothing Then
            Dim properties As JsonElement
            If contract.TryGetProperty("properties", properties) Then
                For Each argument In arguments
                    Dim schemaProperty As JsonElement
                    If Not properties.TryGetProperty(argument.Key, schemaProperty) Then
                        Return VdmMcpApplicationErrors.Validation(tool, Nothing, "unsupported_argument",
                            "Use only advertised saved-calendar arguments.", Nothing,
                            "Read tool instructions and rediscover the saved appointment before editing.",
                            "validation_error")
                    End If
                    If argument.Key = "settings" Then
                        ' Unlike email profiles, a null settings value is rejected here because
                        ' ValueKind Null is not Object.
                        If argument.Value.ValueKind <> JsonValueKind.Object Then
                            Return VdmMcpApplicationErrors.Validation(tool, "settings", "invalid_argument",
                                "settings must be a non-secret settings object.", Nothing,
                                "Patch only the requested appointment fields.", "validation_error")
                        End If
                        For Each settingProperty In argument.Value.EnumerateObject()
                            ' Membership in VdmMcpSavedCalendarFields.Names is the only test;
                            ' setting value types and bounds are not checked in this loop.
                            If Not VdmMcpSavedCalendarFields.Names.Contains(settingProperty.Name) Then
                                Return VdmMcpApplicationErrors.Validation(tool, "settings",
                                    "unsupported_setting", "Native identity/history fields are not editable.",
                                    VdmMcpSavedCalendarFields.Names,
                                    "Use only the advertised settings; occurrence scope excludes recurrence/time_zone.",
                                    "validation_error")
                            End If
                        Next
                    End If
                Next
            End If
        End If
        ' The remaining checks inspect argument values, so with no arguments there is nothing left
        ' to reject.
        If arguments Is Nothing Then Return Nothing
        Dim contractProperties As JsonElement
        If contract.TryGetProperty("properties", contractProperties) Then
            For Each argument In arguments
                Dim schemaElement As JsonElement
                ' The generic pass skips names without an object schema, so extra arguments for
                ' other tools are left to the inner tool.
                If Not contractProperties.TryGetProperty(argument.Key, schemaElement) OrElse
                    schemaElement.ValueKind <> JsonValueKind.Object Then Continue For
                ' Only these three log tools get the timestamp parse; null is allowed because the
                ' schema type includes null.
                If (tool = "read_vdm_log" OrElse tool = "list_vdm_log_runs" OrElse
                    tool = "get_vdm_log_summary") AndAlso
                   (argument.Key = "from_local" OrElse argument.Key = "to_local") AndAlso
                   argument.Value.ValueKind <> JsonValueKind.Null Then
                    Dim parsed As Date
                    ' The first format takes whole seconds and the second takes one to seven
                    ' fraction digits. A value ending in Z or an offset matches neither and is
                    ' rejected.
                    If Not (argument.Value.ValueKind = JsonValueKind.String AndAlso
                            Date.TryParseExact(argument.Value.GetString(),
                                {"yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"},
                                Globalization.CultureInfo.InvariantCulture,
                                Globalization.DateTimeStyles.None, parsed)) Then
                        Return VdmMcpApplicationErrors.Validation(tool, argument.Key, "invalid_argument",
                            "Use an ISO local timestamp without a UTC suffix or offset.",
                            New With {.format = "yyyy-MM-ddTHH:mm:ss[.fffffff]"},
                            "Use the native log's reported local time zone, for example 2026-11-02T08:00:00.",
                            "validation_error")
                    End If
                End If
                Dim bound As JsonElement
                ' Any property with a minimum is treated as an Int32. For example, limit=150
                ' exceeds its maximum of 100, 2.5 fails TryGetInt32, and the string "10" fails the
                ' number check.
                If schemaElement.TryGetProperty("minimum", bound) Then
                    Dim value As Integer
                    Dim upper As JsonElement
                    If Not (argument.Value.ValueKind = JsonValueKind.Number AndAlso
                            argument.Value.TryGetInt32(value) AndAlso value >= bound.GetInt32() AndAlso
                            (Not schemaElement.TryGetProperty("maximum", upper) OrElse value <= upper.GetInt32())) Then
                        Return VdmMcpApplicationErrors.Validation(tool, argument.Key, "invalid_argument",
                            If(argument.Key = "query_index",
                               "query_index must identify an existing query, starting at 1.",
                               "The numeric argument is outside its supported bounds."),
                            New With {.minimum = bound.GetInt32(),
                                      .maximum = If(schemaElement.TryGetProperty("maximum", upper), upper.GetInt32(), CType(Nothing, Integer?))},
                            "Use the advertised bounds and returned pagination offsets.", "validation_error")
                    End If
                End If
                Dim choices As JsonElement
                ' Non-strings always fail. A string is trimmed and lowercased, and the = under
                ' Option Compare Text also compares case-insensitively, so " Error " matches
                ' error.
                If schemaElement.TryGetProperty("enum", choices) AndAlso (argument.Value.ValueKind <> JsonValueKind.String OrElse
                    Not choices.EnumerateArray().Any(Function(choice) choice.GetString() =
                        argument.Value.GetString().Trim().ToLowerInvariant())) Then _
                    Return VdmMcpApplicationErrors.Validation(tool, argument.Key, "invalid_argument",
                        "Use an advertised value for this argument.", choices,
                        If(tool = "get_reserved_words",
                           "Call get_reserved_words with context=all and choose an exact context_index id.",
                           "Read section_index from get_vdm_mcp_help with section=all."), "validation_error")
            Next
        End If
        Dim connectionId As JsonElement
        Dim objectId As JsonElement
        ' Runs only when both ids are strings; the approved schema snapshot in schemas decides
        ' whether the object exists.
        If tool = "describe_object" AndAlso arguments IsNot Nothing AndAlso
           arguments.TryGetValue("connection_id", connectionId) AndAlso
           connectionId.ValueKind = JsonValueKind.String AndAlso
           arguments.TryGetValue("object_id", objectId) AndAlso
           objectId.ValueKind = JsonValueKind.String AndAlso
           Not schemas.ContainsObject(connectionId.GetString(), objectId.GetString()) Then _
            Return VdmMcpApplicationErrors.Validation(tool, "object_id", "object_unavailable",
                "The object ID is not in the approved current schema snapshot.", Nothing,
                "Use list_connections for shared profiles, then list_objects on the requested profile and pass its exact object_id. Refresh schema if needed.",
                "validation_error")
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports one finished call. Diagnostic storage failures never replace the result and only
    ''' produce an activity line.
    ''' </summary>
    Private Sub Record(result As CallToolResult, arguments As IDictionary(Of String, JsonElement),
                       elapsed As Long)
        Dim connectionId As String = Nothing
        Dim argument As JsonElement
        If arguments IsNot Nothing AndAlso arguments.TryGetValue("connection_id", argument) AndAlso
            argument.ValueKind = JsonValueKind.String Then connectionId = argument.GetString()
        ' Called even when no connection_id string was supplied, so schemas decides the connection
        ' to record when there is none.
        connectionId = schemas.DiagnosticConnection(connectionId)
        If Not diagnostics.Record(Me.ProtocolTool.Name, connectionId, schemas.DiagnosticProvider(connectionId),
                                  elapsed, result) Then
            activity("MCP diagnostic recording unavailable; operation result retained.")
        End If
        ' Only error results with a structured error object that has a string diagnostic_id
        ' produce the extra activity line.
        If result.IsError.GetValueOrDefault() AndAlso result.StructuredContent.HasValue AndAlso
           result.StructuredContent.Value.ValueKind = JsonValueKind.Object Then
            Dim diagnosticError As JsonElement
            Dim diagnosticId As JsonElement
            If result.StructuredContent.Value.TryGetProperty("error", diagnosticError) AndAlso
               diagnosticError.ValueKind = JsonValueKind.Object AndAlso
               diagnosticError.TryGetProperty("diagnostic_id", diagnosticId) AndAlso
               diagnosticId.ValueKind = JsonValueKind.String Then _
                activity(Me.ProtocolTool.Name & " rejected/failed [" & diagnosticId.GetString() & "]")
        End If
    End Sub

    ''' <summary>
    ''' Times the whole call, including validation. Each path records the result exactly once:
    ''' cancellation records before rethrowing, and the other paths record after the Try.
    ''' </summary>
    Private Async Function InvokeCoreAsync(request As RequestContext(Of CallToolRequestParams),
                                           cancellationToken As CancellationToken) _
        As Task(Of CallToolResult)
        Dim watch = Stopwatch.StartNew()
        Dim toolName As String = Me.ProtocolTool.Name
        Dim arguments = request.Params.Arguments
        Dim result As CallToolResult = Nothing
        ' Saves the outer value so the Finally restores it, which keeps a nested wrapped call from
        ' leaving its session id on the caller's flow.
        Dim priorFeedbackSession = feedbackSession.Value
        Try
            ' Set before validation and invocation so code on this flow can read FeedbackSessionId
            ' during the call.
            feedbackSession.Value = request.Server.SessionId
            result = ValidateArguments(toolName, arguments)
            ' The inner tool runs only when validation produced no error result.
            If result Is Nothing Then _
                result = Await MyBase.InvokeAsync(request, cancellationToken).ConfigureAwait(False)
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            result = VdmMcpApplicationErrors.Create(toolName, ex)
            Record(result, arguments, watch.ElapsedMilliseconds)
            Throw
        Catch ex As ModelContextProtocol.McpException
            ' An MCP exception becomes a request_rejected validation result that carries the
            ' exception message.
            result = VdmMcpApplicationErrors.Validation(toolName, Nothing, "request_rejected", ex.Message,
                Nothing, "Review the tool contract and current state; correct the request before resubmitting.",
                "validation_error")
        Catch ex As Exception
            result = VdmMcpApplicationErrors.Create(toolName, ex)
        Finally
            feedbackSession.Value = priorFeedbackSession
        End Try
        Record(result, arguments, watch.ElapsedMilliseconds)
        Return result
    End Function

    ''' <summary>
    ''' Lazy iterator: the wrappers, and their schema rewrites, are created each time the sequence
    ''' is enumerated. Every wrapper shares the given tools instance as the target of its method.
    ''' </summary>
    Friend Shared Iterator Function Register(tools As VdmMcpTools, schemas As VdmMcpSchemaService,
                                             activity As Action(Of String),
                                             diagnostics As VdmMcpDiagnosticStore) _
        As IEnumerable(Of McpServerTool)
        ' GetMethods returns only public methods, so a non-public method with the attribute is
        ' never registered.
        For Each method In GetType(VdmMcpTools).GetMethods().Where(Function(item) _
                item.GetCustomAttribute(Of McpServerToolAttribute)() IsNot Nothing)
            Yield New VdmMcpToolContract(McpServerTool.Create(method, tools, Nothing), schemas,
                                         activity, diagnostics)
        Next
    End Function
End Class
