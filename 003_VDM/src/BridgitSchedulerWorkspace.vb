' Routes scheduler tool calls from a model conversation to a BridgitSchedulerJobService after
' checking each call's arguments against the registered tool schema. CreateSession builds a
' session whose ExecuteToolAsync first runs verify and validates the arguments. It then answers
' the context and current-view tools directly, hands the local-input tools to a callback, or maps
' the tool name to a service operation. Draft changes and successful saves can be pushed to a
' native editor through the optional publish callback, and saves are kept as receipts so that
' repeating one replays the earlier response. Expected failures become Failure objects that set
' NeedsUserAction instead of throwing. Option Compare Text makes the = and Select Case string
' tests case-insensitive, but array Contains checks stay ordinal.
Option Compare Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitSchedulerWorkspace
    Friend ReadOnly Configuration As VdmMcpRuntimeConfiguration
    ''' <summary>
    ''' Keys are the profile names offered to the model. Each value is handed to the read-only SQL
    ''' check as the provider for that profile.
    ''' </summary>
    Friend ReadOnly Profiles As IReadOnlyDictionary(Of String, String)
    Friend ReadOnly Service As BridgitSchedulerJobService
    ''' <summary>
    ''' Only its presence is read here, and get_scheduler_context reports it as
    ''' native_job_editor_prepared.
    ''' </summary>
    Friend Property EditorRevision As String
    ''' <summary>
    ''' Saved responses keyed by job id, revision and job name. The dictionary belongs to the
    ''' workspace, so every session created by CreateSession shares it.
    ''' </summary>
    Private ReadOnly receipts As New Dictionary(Of String, JsonObject)(StringComparer.Ordinal)

    Friend Sub New(runtimeConfiguration As VdmMcpRuntimeConfiguration, providers As IReadOnlyDictionary(Of String, String))
        Configuration = runtimeConfiguration
        Profiles = providers
        ' The service receives two approval callbacks. The first accepts a profile only. The
        ' second also requires the SQL to be read-only for that profile's provider.
        Service = New BridgitSchedulerJobService(
            runtimeConfiguration,
            Sub(profile) Approve(profile),
            Sub(profile, sql)
                ' Approve runs first so that the Profiles(profile) lookup below cannot fail on an
                ' unknown name.
                Approve(profile)
                If Not ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(Profiles(profile), sql) Then
                    Throw New ModelContextProtocol.McpException("The saved source contains a database-changing or unsupported executable command.")
                End If
            End Sub)
    End Sub

    Private Sub Approve(profile As String)
        ' A Nothing profile or a name missing from Profiles is turned away with a message pointing
        ' the model back to the context tool.
        If profile Is Nothing OrElse Not Profiles.ContainsKey(profile) Then Throw New ModelContextProtocol.McpException("Choose an actual saved desktop connection profile from get_scheduler_context.")
    End Sub

    ''' <summary>
    ''' verify runs before each tool call and is also passed into Service.RunAsync. publish may be
    ''' Nothing, and then no editor refresh is attempted.
    ''' </summary>
    Friend Function CreateSession(context As Func(Of Threading.CancellationToken, Task(Of JsonObject)), currentViewTool As Func(Of String, JsonObject, Threading.CancellationToken, Task(Of JsonObject)), verify As Action, localInputs As Func(Of VdmMcpSchedulerRequest, JsonObject, Threading.CancellationToken, Task(Of JsonObject)), Optional publish As Func(Of VdmMcpSchedulerDocument, String, Threading.CancellationToken, Task(Of JsonObject)) = Nothing) As BridgitSchedulerToolSession
        Dim session As New BridgitSchedulerToolSession()
        session.ExecuteToolAsync = Async Function(name, args, token)
                                       token.ThrowIfCancellationRequested()
                                       Try
                                           verify()
                                           ' Schema validation happens before any dispatch, so
                                           ' even the context tool rejects undeclared or mistyped
                                           ' fields.
                                           ValidateArguments(name, args)
                                           If name = "get_scheduler_context" Then
                                               Dim contextResult = Await context(token).ConfigureAwait(False)
                                               ' The callback's context is enriched with workspace
                                               ' facts: the roots, the profile names with no
                                               ' provider values, draft summaries and reserved-word
                                               ' patterns.
                                               contextResult("job_root") = Configuration.SchedulerJobRoot
                                               contextResult("view_root") = Configuration.SchedulerViewRoot
                                               contextResult("connection_profiles") = JsonSerializer.SerializeToNode(Profiles.Keys.ToArray)
                                               contextResult("drafts") = JsonSerializer.SerializeToNode(Service.DraftSummaries)
                                               contextResult("native_runtime_rule_patterns") = JsonSerializer.SerializeToNode(New GlobalVars.NonRangedReservedWords().ReservedWords)
                                               ' These flags are fixed here: calendar_available and
                                               ' parameter_values_included are always False in this
                                               ' response.
                                               contextResult("calendar_available") = False
                                               contextResult("native_job_editor_prepared") = EditorRevision IsNot Nothing
                                               contextResult("parameter_values_included") = False
                                               Return contextResult
                                           ElseIf name = "save_current_view_for_scheduler" Then
                                               Return Await currentViewTool(name, args, token).ConfigureAwait(False)
                                           End If
                                           Dim request = RequestFrom(args)
                                           ' A settings path that the service marks as secret
                                           ' rejects the whole call, keeping passwords out of
                                           ' model arguments.
                                           If request.Settings IsNot Nothing AndAlso request.Settings.Keys.Any(Function(path) Service.IsSecretSetting(request.Scope, path)) Then Throw New ModelContextProtocol.McpException("Collect write-only passwords through collect_scheduler_local_inputs; do not send them through model tool arguments.")
                                           If name = "copy_current_scheduler_parameter_values" OrElse name = "collect_scheduler_local_inputs" Then
                                               Dim localInputResult = Await localInputs(request, args, token).ConfigureAwait(False)
                                               ' The flag is set when the callback reports an error
                                               ' or explicitly asks for user action, and it is
                                               ' False otherwise.
                                               session.NeedsUserAction = localInputResult("is_error") IsNot Nothing OrElse If(localInputResult("requires_user_action")?.GetValue(Of Boolean)(), False)
                                               Return localInputResult
                                           End If
                                           Dim operation As String = Nothing
                                           Select Case name
                                               Case "get_scheduler_capabilities" : operation = "capabilities"
                                               ' Only the resource "email_profiles" selects its own
                                               ' operation. Any other value, including the default
                                               ' "jobs", becomes "discover".
                                               Case "list_scheduler_resources" : operation = If(request.Resource = "email_profiles", "email_profiles", "discover")
                                               Case "inspect_scheduler_view" : operation = "inspect_view"
                                               Case "create_scheduler_job" : operation = "create"
                                               Case "open_scheduler_job" : operation = "open"
                                               Case "get_scheduler_job" : operation = "get"
                                               Case "add_scheduler_job_view" : operation = "add_view"
                                               Case "add_scheduler_job_execution" : operation = "add_execution"
                                               Case "update_scheduler_job" : operation = "update"
                                               Case "remove_scheduler_job_item" : operation = "remove"
                                               Case "validate_scheduler_job" : operation = "validate"
                                               Case "save_scheduler_job" : operation = "save"
                                               Case Else : Throw New ModelContextProtocol.McpException("Use only registered scheduler tools.")
                                           End Select
                                           ' The receipt key joins three request fields. For
                                           ' example, job "j1", revision "r3" and name "Daily"
                                           ' give "j1:r3:Daily", and absent fields join as empty
                                           ' text.
                                           Dim receiptKey = request.JobId & ":" & request.ExpectedRevision & ":" & request.JobName
                                           ' A repeated save with the same key returns a copy of
                                           ' the stored response without calling the service
                                           ' again. The deep clone keeps callers from altering the
                                           ' stored receipt.
                                           If operation = "save" AndAlso receipts.ContainsKey(receiptKey) Then Return receipts(receiptKey).DeepClone.AsObject
                                           Dim result = Await Service.RunAsync(operation, request, verify, token).ConfigureAwait(False)
                                           Dim responseObject = JsonSerializer.SerializeToNode(result).AsObject()
                                           ' Draft-changing operations get a summary stating that
                                           ' nothing was saved, scheduled or run. Create reads
                                           ' "created", open reads "opened as a copy", and the
                                           ' rest read "updated".
                                           If {"create", "open", "add_view", "add_execution", "update", "remove"}.Contains(operation) Then responseObject("summary") = String.Concat("The native job draft was ", If(operation = "create", "created", If(operation = "open", "opened as a copy", "updated")), ". It has not been saved or scheduled; no query or delivery ran.")
                                           If operation = "save" AndAlso TypeOf responseObject("saved") Is JsonObject Then
                                               responseObject("summary") = "Saved the native job to " & CStr(responseObject("saved")("file_path")) & ". It is not scheduled or activated; no query, export or email ran."
                                               ' The receipt is stored before the editor refresh,
                                               ' so a save stays replayable even if the refresh is
                                               ' cancelled.
                                               receipts(receiptKey) = DirectCast(responseObject.DeepClone(), JsonObject)
                                           End If
                                           ' The serialized result is checked under both the
                                           ' snake_case and the PascalCase field name. Either one
                                           ' being true sets NeedsUserAction.
                                           session.NeedsUserAction = If(responseObject("needs_input")?.GetValue(Of Boolean)(), False) OrElse (responseObject("NeedsInput")?.GetValue(Of Boolean)()).GetValueOrDefault()
                                           ' Publishing follows the same operations that get a
                                           ' draft summary, plus a save whose response contains a
                                           ' saved object.
                                           If publish IsNot Nothing AndAlso (({"create", "open", "add_view", "add_execution", "update", "remove"}.Contains(operation)) OrElse (operation = "save" AndAlso TypeOf responseObject("saved") Is JsonObject)) Then
                                               Dim editor As JsonObject
                                               Try
                                                   ' The editor document is taken from the job id and
                                                   ' revision in this response, so it reflects the
                                                   ' state the operation just produced.
                                                   Dim candidate = Service.EditorDocument(CStr(responseObject("job_id")), CStr(responseObject("expected_revision")))
                                                   editor = Await publish(candidate, If(operation = "save", CStr(responseObject("saved")?("file_path")), Nothing), token).ConfigureAwait(False)
                                               Catch ex As OperationCanceledException
                                                   Throw
                                               Catch ex As Exception
                                                   editor = BridgitSchedulerToolSession.Failure("native_editor_refresh_failed", If(operation = "save", "The native job file was saved, but its editor could not be refreshed. The confirmed saved file remains available for review.", "The conversation draft was updated, but the native Job editor could not be refreshed. The draft was retained; review the editor before continuing."))
                                               End Try
                                               responseObject("native_editor") = editor
                                               ' displayed_in_vdm is true exactly when the editor
                                               ' result carries no is_error field.
                                               responseObject("displayed_in_vdm") = editor("is_error") Is Nothing
                                               If editor("is_error") IsNot Nothing Then
                                                   session.NeedsUserAction = True
                                                   responseObject("requires_user_action") = True
                                                   responseObject("summary") = CStr(responseObject("summary")) & " " & CStr(editor("corrective_action"))
                                               End If
                                           End If
                                           ' The receipt is stored again so that a replayed save
                                           ' also includes native_editor and any appended
                                           ' corrective text.
                                           If operation = "save" AndAlso TypeOf responseObject("saved") Is JsonObject Then receipts(receiptKey) = DirectCast(responseObject.DeepClone(), JsonObject)
                                           Return responseObject
                                       Catch ex As OperationCanceledException
                                           Throw
                                       Catch ex As ModelContextProtocol.McpException
                                           session.NeedsUserAction = True
                                           Return BridgitSchedulerToolSession.Failure("invalid_job_configuration", ex.Message)
                                       Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException
                                           session.NeedsUserAction = True
                                           Return BridgitSchedulerToolSession.Failure("invalid_arguments", "Use the declared tool fields/types and the latest discovered revision. No completed save is confirmed.")
                                       Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                                           session.NeedsUserAction = True
                                           Return BridgitSchedulerToolSession.Failure("job_files_unavailable", "The native job/view files could not be read or saved. Check configured folders and file access; no completed save is confirmed.")
                                       End Try
                                   End Function
        Return session
    End Function

    Friend Shared Function RequestFrom(args As JsonObject) As VdmMcpSchedulerRequest
        ' Absent fields become Nothing. scope defaults to "execution", resource to "jobs", offset
        ' to 0 and limit to 50.
        Return New VdmMcpSchedulerRequest With {
            .JobId = CStr(args("job_id")),
            .ExpectedRevision = CStr(args("expected_revision")),
            .JobName = CStr(args("job_name")),
            .ViewName = CStr(args("view_name")),
            .ViewId = CStr(args("view_id")),
            .ExecutionId = CStr(args("execution_id")),
            .ExecutionName = CStr(args("execution_name")),
            .ConnectionId = CStr(args("connection_id")),
            .CopyFromExecutionId = CStr(args("copy_from_execution_id")),
            .Scope = If(CStr(args("scope")), "execution"), .Output = CStr(args("output")), .Format = CStr(args("format")),
            .Resource = If(CStr(args("resource")), "jobs"),
            .ProfileName = CStr(args("profile_name")),
            .Offset = If(args("offset") Is Nothing, 0, args("offset").GetValue(Of Integer)),
            .Limit = If(args("limit") Is Nothing, 50, args("limit").GetValue(Of Integer)),
            .Settings = Values(args("settings"), False),
            .ParameterValues = Values(args("parameter_values"), True)}
    End Function

    ''' <summary>
    ''' Turns an array of entries into a case-insensitive dictionary of JSON values. Entries are
    ''' keyed by name for parameters and by path for settings.
    ''' </summary>
    Private Shared Function Values(node As JsonNode, parameter As Boolean) As Dictionary(Of String, JsonElement)
        If node Is Nothing Then Return Nothing
        Dim result As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        For Each item In node.AsArray()
            Dim key As String = If(parameter, CStr(item("name")), CStr(item("path")))
            ' A missing value_json is read as the JSON literal null.
            Dim valueText As String = If(CStr(item("value_json")), "null")
            ' The size limit is applied before parsing, so an oversized value is rejected without
            ' being parsed.
            If valueText.Length > 32768 Then Throw New ModelContextProtocol.McpException("Input exceeds native authoring limits.")
            Dim value As JsonNode = JsonNode.Parse(valueText)
            If parameter Then
                Dim mode As String = CStr(item("mode"))
                ' The check is ordinal, so "Literal" is rejected even under Option Compare Text.
                If Not {"literal", "reserved", "saved_default"}.Contains(mode) Then Throw New ModelContextProtocol.McpException("Choose literal, reserved or saved_default; local native values are host-only.")
                ' Parameters keep their mode next to the value. For example, name Region,
                ' value_json "\"West\"" and mode literal give {"mode":"literal","value":"West"}.
                value = New JsonObject From {{"mode", mode}, {"value", value}}
            End If
            ' Keys differing only in case collide here, and Add throws ArgumentException.
            result.Add(key, JsonSerializer.SerializeToElement(value))
        Next
        ' An empty array yields Nothing, the same result as an absent field.
        Return If(result.Count = 0, Nothing, result)
    End Function

    Private Shared Sub ValidateArguments(name As String, args As JsonObject)
        ' The tool name is matched case-insensitively because of Option Compare Text.
        Dim definition = BridgitSchedulerTools.Definitions().OfType(Of JsonObject).FirstOrDefault(Function(item) CStr(item("name")) = name)
        ' The limit counts the characters of the whole argument object serialized as JSON.
        If definition Is Nothing OrElse args.ToJsonString.Length > 131072 Then Throw New ModelContextProtocol.McpException("Use a registered tool within native input limits.")
        ValidateNode(args, definition("parameters"))
    End Sub

    ''' <summary>
    ''' Checks a value against a small schema subset: type, enum, properties, maxItems, items,
    ''' minimum and maximum.
    ''' </summary>
    Private Shared Sub ValidateNode(value As JsonNode, schema As JsonNode)
        ' "type" may be a single string or an array, so that a field can also allow "null".
        Dim declaredTypes As String() = If(TypeOf schema("type") Is JsonArray,
            schema("type").AsArray().Select(Function(item) CStr(item)).ToArray(), New String() {CStr(schema("type"))})
        If value Is Nothing Then
            If Not declaredTypes.Contains("null") Then Throw New ModelContextProtocol.McpException("A required tool field is null.")
        Else
            Dim actual As String
            ' Every JSON number counts as "integer", and every other scalar, including true and
            ' false, counts as "boolean".
            Select Case value.GetValueKind()
                Case JsonValueKind.Number : actual = "integer"
                Case JsonValueKind.String : actual = "string"
                Case JsonValueKind.Array : actual = "array"
                Case JsonValueKind.Object : actual = "object"
                Case Else : actual = "boolean"
            End Select
            If Not declaredTypes.Contains(actual) Then Throw New ModelContextProtocol.McpException("A tool field has the wrong JSON type.")
            Dim allowedValues = schema("enum")
            ' Enum membership uses deep JSON equality against each allowed value.
            If allowedValues IsNot Nothing AndAlso Not allowedValues.AsArray().Any(Function(item) JsonNode.DeepEquals(item, value)) Then Throw New ModelContextProtocol.McpException("Choose a declared tool field value.")
            If actual = "object" Then
                Dim properties = schema("properties").AsObject()
                ' The field count must equal the declared count and no unknown key may appear.
                ' Every declared field must therefore be sent, with null where absent.
                If value.AsObject().Count <> properties.Count OrElse value.AsObject().Any(Function(item) Not properties.ContainsKey(item.Key)) Then Throw New ModelContextProtocol.McpException("Supply exactly the declared tool fields, using null only where allowed.")
                For Each item In properties
                    ValidateNode(value(item.Key), item.Value)
                Next
            ElseIf actual = "array" AndAlso value.AsArray().Count > CInt(schema("maxItems")) Then
                Throw New ModelContextProtocol.McpException("Too many tool entries.")
            ElseIf actual = "array" Then
                For Each item In value.AsArray()
                    ValidateNode(item, schema("items"))
                Next
            ElseIf actual = "integer" Then
                Dim numberValue = value.GetValue(Of Integer)()
                ' The value must lie within the inclusive minimum and maximum. For example, with
                ' bounds 0 to 200, a limit of 500 is rejected.
                If numberValue < CInt(schema("minimum")) OrElse numberValue > CInt(schema("maximum")) Then Throw New ModelContextProtocol.McpException("Use the declared pagination bounds.")
            End If
        End If
    End Sub
End Class
