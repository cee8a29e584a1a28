' Builds the list of function-tool definitions that describe scheduler operations, each with a
' strict JSON Schema for its arguments. Definitions calls Add once per tool, and Add maps every
' parameter name to a schema through one nested If chain that uses the Text, Choice and Entries
' helpers. Every listed parameter is marked required. Optional inputs are instead typed as
' string-or-null, and extra properties are rejected. Option Compare Text makes the = comparisons
' on names in Add case-insensitive.
Option Compare Text

Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitSchedulerTools
    ''' <summary>
    ''' Returns a new array on each call, and the tools appear in the order of the Add calls below.
    ''' Each description string is copied verbatim into the output, and the trailing strings become
    ''' that tool's parameter names.
    ''' </summary>
    Friend Shared Function Definitions() As JsonArray
        Dim r As New JsonArray
        Add(r, "get_scheduler_context", "Discover captured native folders, saved connection profile names, the current view's saved/dirty status and revision, existing job drafts and native runtime-rule syntax. No rows or parameter values.")
        ' Because the tool name is get_scheduler_capabilities, Add gives this scope parameter four
        ' choices, including "all". Every other tool's scope parameter gets only job, view and
        ' execution.
        Add(r, "get_scheduler_capabilities", "Discover exact native setting paths, types, choices/defaults and write-only fields. Start with scope=all; then request relevant output/format options.", "scope", "output", "format")
        Add(r, "list_scheduler_resources", "List saved jobs/views or public email profile metadata. No credentials or database queries.", "resource", "profile_name", "offset", "limit")
        ' view_id and execution_id are nullable only for the four tools named in Add's final
        ' branch. Here view_name and connection_id fall through to plain non-null strings.
        Add(r, "inspect_scheduler_view", "Inspect a saved native view and all native parameter definition metadata without values, result rows or executing lookup/default SQL.", "view_name", "connection_id")
        Add(r, "save_current_view_for_scheduler",
        "Save the active source view as a NEW native .vdm in the regular Views folder using the user-supplied filename. Requires its current_revision. Never overwrites or saves data, opens a Designer or runs SQL.",
        "file_name", "current_revision")
        Add(r, "create_scheduler_job", "Create a detached native job draft. This does not save, schedule or execute it.", "job_name")
        Add(r, "open_scheduler_job", "Load an existing job as a detached draft for review/save-as-new. Preserve untouched native settings; the original file remains unchanged.", "job_name")
        Add(r, "get_scheduler_job", "Read a draft, its revision, views, executions, configured parameter flags and settings. Optional output/format gives current export options; no existing parameter values or passwords are returned.", "job_id", "view_id", "execution_id", "output", "format")
        Add(r, "add_scheduler_job_view", "Add an actual saved view to a job. Use the current revision and a real connection_id from discovery.", "job_id", "expected_revision", "view_name", "connection_id")
        Add(r, "add_scheduler_job_execution", "Add a named execution to a view; optionally copy another execution's settings and local inputs. Native parameter definitions are retained. settings are exact native paths with typed JSON encoded in value_json; parameter values are explicit user inputs, never guesses.", "job_id", "expected_revision", "view_id", "execution_name", "connection_id", "copy_from_execution_id", "settings", "parameter_values")
        Add(r, "update_scheduler_job",
        "Patch exact discovered settings at job/view/execution scope and explicit execution parameter values. Unspecified settings stay intact. No external actions occur. For secrets use collect_scheduler_local_inputs instead.",
        "job_id", "expected_revision", "scope", "view_id", "execution_id", "settings", "parameter_values")
        Add(r, "copy_current_scheduler_parameter_values",
        "Only on explicit user request, copy the current view's locally held selections to the exact matching saved source execution. Values stay local. Requires current_revision plus the job revision; do not use preview values as permanent inputs without user direction.",
        "job_id", "expected_revision", "view_id", "execution_id", "current_revision")
        Add(r, "collect_scheduler_local_inputs",
        "Open a local-only input dialog for selected execution parameters or write-only setting paths. Useful for sensitive values that must never reach the API. Empty parameter_names/secret_paths selects none. No dynamic lookup/default SQL is executed. Returns configured flags only. Cancellation leaves the draft unchanged.",
        "job_id", "expected_revision", "view_id", "execution_id", "scope", "parameter_names", "secret_paths")
        Add(r, "remove_scheduler_job_item", "Remove a requested view, or its selected execution, from the draft only. No saved file is deleted.", "job_id", "expected_revision", "view_id", "execution_id")
        Add(r, "validate_scheduler_job", "Validate actual native dependencies, source revisions, parameter requirements, exports/delivery/settings without execution. Missing inputs leave the draft incomplete.", "job_id", "expected_revision")
        Add(r, "save_scheduler_job",
        "After reviewing the configuration, validate and save a NEW native .vdmj under the configured scheduler folder. job_name is the user-supplied filename. No overwrite, calendar schedule, activation, run-now, email, export or model analysis. The persisted receipt is the deliverable.",
        "job_id", "expected_revision", "job_name")
        Return r
    End Function

    ''' <summary>
    ''' Each name becomes both a property and an entry in required. A repeated name would overwrite
    ''' its property but be listed twice in required.
    ''' </summary>
    Private Shared Sub Add(tools As JsonArray, name As String, description As String, ParamArray names As String())
        Dim props As New JsonObject, required As New JsonArray
        For Each n In names
            ' The schema is chosen by parameter name in order. offset becomes an integer from 0 to
            ' 100000, and limit becomes an integer from 1 to 100. Both minimum and maximum are
            ' picked by the same If(n = "offset", …) test.
            Dim s As JsonObject = If(n = "offset" OrElse n = "limit", New JsonObject From {{"type", "integer"}, {"minimum", If(n = "offset", 0, 1)}, {"maximum", If(n = "offset", 100000, 100)}},
                If(n = "scope", Choice(If(name = "get_scheduler_capabilities", New String() {"all", "job", "view", "execution"}, New String() {"job", "view", "execution"})),
                If(n = "resource", Choice(New String() {"jobs", "views", "email_profiles"}),
                If(n = "settings", Entries(New JsonObject From {{"path", Text(False)}, {"value_json", Text(False)}}),
                If(n = "parameter_values", (Function() As JsonObject
                                                ' The parameter_values schema is built inline. Each
                                                ' entry has a non-null name, a mode limited to three
                                                ' choices, and a nullable value_json. The guidance
                                                ' text is set as the description on the array
                                                ' itself, after Entries has made all three fields
                                                ' required.
                                                Dim p As New JsonObject : p.Add("name", Text(False)) : p.Add("mode", Choice(New String() {"literal", "reserved", "saved_default"})) : p.Add("value_json", Text(True)) : Dim e = Entries(p) : e("description") = "Only explicit user-supplied values. literal value_json is JSON scalar/list, reserved is a JSON string native token, saved_default uses null. Existing defaults/selections stay local. Never put sensitive source data in tool arguments; use local input instead." : Return e
                                            End Function)(),
                If(n = "parameter_names" OrElse n = "secret_paths", New JsonObject From {{"type", "array"}, {"items", Text(False)}, {"maxItems", 100}},
                Text(New String() {"profile_name", "output", "format", "copy_from_execution_id"}.Contains(n) OrElse (New String() {"view_id", "execution_id"}.Contains(n) AndAlso New String() {"get_scheduler_job", "update_scheduler_job", "collect_scheduler_local_inputs", "remove_scheduler_job_item"}.Contains(name)))))))))
            ' The indexer replaces any earlier schema stored for the same name.
            props(n) = s : required.Add(n)
        Next
        ' The tool is marked strict, and additionalProperties False rejects any argument that is
        ' not declared in props.
        tools.Add(New JsonObject From {{"type", "function"}, {"name", name}, {"description", description}, {"strict", True},
            {"parameters", New JsonObject From {{"type", "object"}, {"properties", props}, {"required", required}, {"additionalProperties", False}}}})
    End Sub

    Private Shared Function Text(nullable As Boolean) As JsonObject
        ' A nullable field gets the type array ["string","null"], which lets a required field
        ' still be sent as null. A non-nullable field gets the single type "string".
        Dim t As JsonNode = If(Not nullable, CType(JsonValue.Create("string"), JsonNode), New JsonArray From {"string", "null"})
        Return New JsonObject From {{"type", t}}
    End Function
    ''' <summary>
    ''' Restricts the value to exactly the given strings, in the order passed.
    ''' </summary>
    Private Shared Function Choice(values As String()) As JsonObject
        Return New JsonObject From {{"type", "string"}, {"enum", New JsonArray(values.Select(Function(item) CType(JsonValue.Create(item), JsonNode)).ToArray())}}
    End Function
    ''' <summary>
    ''' Wraps an object schema in an array of at most 100 items. Every key of properties is listed
    ''' as required, so fields that may be left empty must themselves allow null.
    ''' </summary>
    Private Shared Function Entries(properties As JsonObject) As JsonObject
        Return New JsonObject From {{"type", "array"}, {"maxItems", 100}, {"items", New JsonObject From {{"type", "object"}, {"properties", properties}, {"required", New JsonArray(properties.Select(Function(item) CType(JsonValue.Create(item.Key), JsonNode)).ToArray())}, {"additionalProperties", False}}}}
    End Function
End Class
