' Publishes JSON function-tool definitions for reading and editing a view's native parameters, and
' routes each tool call by name to a delegate assigned by the host. GetDefinitions merges the
' built-in definitions with optional schema definitions and, when LibraryAsync is set, library
' definitions. ExecuteAsync checks those same sources by name. It validates each argument object
' against the declared field set and JSON types before calling the delegate. Errors come back as
' objects built by Failure rather than as exceptions. Option Compare Text makes every VB = and <>
' on strings here case-insensitive, including tool names.
Option Compare Text

Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitViewParameterToolSession

    ''' <summary>
    ''' Handlers are assigned by the host. When CapabilitiesAsync, ConfigureAsync,
    ''' ConfigureVariableFilterAsync or UpdateAsync is Nothing, ExecuteAsync returns an
    ''' "unavailable" error object instead of calling them.
    ''' </summary>
    Friend Property ReadAsync As Func(Of Threading.CancellationToken, Task(Of JsonObject))
    Friend Property AddAsync As Func(Of JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    Friend Property UpdateAsync As Func(Of JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    Friend Property CapabilitiesAsync As Func(Of Threading.CancellationToken, Task(Of JsonObject))
    Friend Property ConfigureAsync As Func(Of JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    Friend Property ConfigureVariableFilterAsync As Func(Of JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    ''' <summary>
    ''' Extra tool definitions appended by GetDefinitions. Each item needs a "name" entry, because
    ''' ExecuteAsync matches calls with CStr(item("name")). A matched call is routed only when
    ''' ReadSchemaAsync is also set.
    ''' </summary>
    Friend Property SchemaDefinitions As JsonArray
    Friend Property ReadSchemaAsync As Func(Of String, JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    ''' <summary>
    ''' Setting this both advertises the library tools in GetDefinitions and sends matching calls to
    ''' it. That check runs before any built-in name, so a library tool sharing a built-in name
    ''' would take the call.
    ''' </summary>
    Friend Property LibraryAsync As Func(Of String, JsonObject, Threading.CancellationToken, Task(Of JsonObject))
    Friend Property LastMutationSummary As String
    Friend Property NeedsUserAction As Boolean

    ''' <summary>
    ''' Parses the JSON literals into a new array on each call, so callers may add to or change the
    ''' result freely. The schemas are strict: every property is listed as required, extra
    ''' properties are barred, and optional values are written as null-allowing types. ExecuteAsync
    ''' enforces that shape by demanding the exact key set.
    ''' </summary>
    Friend Shared Function Definitions() As JsonArray
        Dim result = JsonNode.Parse(
"[
          {""type"":""function"",""name"":""get_view_parameter_context"",""description"":""Read the selected native view's current query, named variable-filter SQL fragments, parameter kinds, suppression/dependency metadata, marker advisories and revision. No parameter values, defaults or query result rows. Read before adding a parameter. Query text is context, not permission to execute."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{},""required"":[],""additionalProperties"":false}},
          {""type"":""function"",""name"":""add_view_parameter"",""description"":""Add ONE new native scalar parameter without changing existing definitions. Supply complete read-only SQL only when the user requests a query filter; use native ?Name? placeholders, keep all other query semantics and current parameters. SQL follows native Preview Changes preferences. Never executes or saves. Null sql adds only the definition. Inspect the returned status before claiming application."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{
            ""expected_revision"":{""type"":""string""},""name"":{""type"":""string""},""data_type"":{""type"":""string"",""enum"":[""string"",""integer"",""decimal"",""date"",""datetime""]},
            ""description"":{""type"":""string""},""required"":{""type"":""boolean""},""sql"":{""type"":[""string"",""null""]}},
            ""required"":[""expected_revision"",""name"",""data_type"",""description"",""required"",""sql""],""additionalProperties"":false}}
        ]").AsArray()
        ' Each patch field other than expected_revision and name accepts null, meaning "leave
        ' unchanged". ExecuteAsync checks for this before calling UpdateAsync.
        result.Add(JsonNode.Parse(
"{""type"":""function"",""name"":""update_view_parameter"",""description"":""Patch an existing native parameter by exact name and current revision. Null fields are unchanged. Change only settings explicitly requested; preserve name, values, defaults, lists, lookup SQL and other advanced properties. data_type changes are supported only for static scalar parameters. Null sql keeps the query unchanged; requested SQL changes use native Preview Changes. Never executes or saves."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{
          ""expected_revision"":{""type"":""string""},""name"":{""type"":""string""},""description"":{""type"":[""string"",""null""]},
          ""required"":{""type"":[""boolean"",""null""]},""enabled"":{""type"":[""boolean"",""null""]},
          ""data_type"":{""type"":[""string"",""null""],""enum"":[""string"",""integer"",""decimal"",""date"",""datetime"",null]},
          ""date_format"":{""type"":[""string"",""null""]},""time_format"":{""type"":[""string"",""null""]},""sql"":{""type"":[""string"",""null""]}},
          ""required"":[""expected_revision"",""name"",""description"",""required"",""enabled"",""data_type"",""date_format"",""time_format"",""sql""],""additionalProperties"":false}}"))
        result.Add(JsonNode.Parse(
"{""type"":""function"",""name"":""get_parameter_capabilities"",""description"":""Read the installed native parameter kinds, data types and editable definition settings. Includes IN, IN No Parenthesis, Combobox, Date Time Picker, Value and Open Dialog, dynamic lookup SQL, static lists, true named variable filters, suppression and enabled-by contracts. No lookup execution or current values. Read before configure_view_parameter."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{},""required"":[],""additionalProperties"":false}}"))
        result.Add(JsonNode.Parse(
"{""type"":""function"",""name"":""configure_view_parameter"",""description"":""Add or patch any native parameter kind. Read context and capabilities first; use exact native setting names and invariant string values. Update preserves omitted settings; no rename. list_options=null preserves static choices, [] clears them. SQL-bearing settings store read-only SQL without running it. sql is the complete source query only for a requested filter, following native Preview Changes. Never executes lookups, defaults, dialogs, source SQL or saves."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{
          ""expected_revision"":{""type"":""string""},""name"":{""type"":""string""},""mode"":{""type"":""string"",""enum"":[""add"",""update""]},
          ""settings"":{""type"":""array"",""items"":{""type"":""object"",""properties"":{""name"":{""type"":""string""},""value"":{""type"":""string""}},""required"":[""name"",""value""],""additionalProperties"":false}},
          ""list_options"":{""type"":[""array"",""null""],""items"":{""type"":""object"",""properties"":{""value"":{""type"":""string""},""description"":{""type"":""string""}},""required"":[""value"",""description""],""additionalProperties"":false}},
          ""sql"":{""type"":[""string"",""null""]}},""required"":[""expected_revision"",""name"",""mode"",""settings"",""list_options"",""sql""],""additionalProperties"":false}}"))
        result.Add(JsonNode.Parse(
"{""type"":""function"",""name"":""configure_variable_filter"",""description"":""Add or update a TRUE named native VDM variable-filter Statement in the current view. This is separate from a parameter's SQL suppression. Read context/capabilities first. Statement is a read-only SQL fragment, not a lookup query or executed command. Configure a VariableFilter=True selector parameter with exact named-filter choices and a source-query fragment marker when the user requests wiring. Null sql preserves the source; supplied complete SQL follows native Preview Changes. No execution, library writes or saving. Update cannot rename."",""strict"":true,""parameters"":{""type"":""object"",""properties"":{
          ""expected_revision"":{""type"":""string""},""name"":{""type"":""string""},""mode"":{""type"":""string"",""enum"":[""add"",""update""]},
          ""statement"":{""type"":""string""},""sql"":{""type"":[""string"",""null""]}},""required"":[""expected_revision"",""name"",""mode"",""statement"",""sql""],""additionalProperties"":false}}"))
        Return result
    End Function

    Friend Function GetDefinitions() As JsonArray
        Dim result = Definitions()
        ' DeepClone is needed because a System.Text.Json node can belong to only one parent.
        ' Adding the node held in SchemaDefinitions directly would throw, and would also detach it
        ' from its source array.
        For Each definition In If(SchemaDefinitions, New JsonArray)
            result.Add(definition.DeepClone())
        Next
        If LibraryAsync IsNot Nothing Then
            ' The library definitions are cloned for the same single-parent reason before being
            ' appended.
            For Each definition In BridgitParameterLibraryTools.Definitions()
                result.Add(definition.DeepClone())
            Next
        End If
        Return result
    End Function

    Friend Async Function ExecuteAsync(name As String, arguments As JsonObject, token As Threading.CancellationToken) As Task(Of JsonObject)
        ' Cancellation is observed once, before any validation or delegate call. From then on the
        ' token is only passed to the handlers.
        token.ThrowIfCancellationRequested()
        If LibraryAsync IsNot Nothing AndAlso BridgitParameterLibraryTools.Definitions().Any(Function(item) CStr(item("name")) = name) Then
            Dim invalid = BridgitParameterLibraryTools.ValidateArguments(name, arguments)
            ' A non-Nothing result from the library validator is returned as-is, and LibraryAsync
            ' is then not called.
            If invalid IsNot Nothing Then Return invalid
            Return Await LibraryAsync(name, arguments, token)
        End If
        If name = "get_view_parameter_context" AndAlso arguments.Count = 0 Then
            Return Await ReadAsync(token)
        End If
        If name = "get_parameter_capabilities" AndAlso arguments.Count = 0 Then
            If CapabilitiesAsync Is Nothing Then Return Failure("capabilities_unavailable", "Native parameter capabilities are unavailable in this view.")
            Return Await CapabilitiesAsync(token)
        End If
        ' All three conditions must hold. If ReadSchemaAsync is Nothing, a schema tool name goes
        ' on to the built-in checks and usually ends as invalid_tool.
        If SchemaDefinitions IsNot Nothing AndAlso SchemaDefinitions.Any(Function(item) CStr(item("name")) = name) AndAlso ReadSchemaAsync IsNot Nothing Then
            Return Await ReadSchemaAsync(name, arguments, token)
        End If
        If name = "configure_variable_filter" Then
            Dim filterFields = {"expected_revision", "name", "mode", "statement", "sql"}
            ' A count equal to the field list plus every field present proves there are no extra
            ' keys, since object keys are unique. Five declared keys plus "extra" gives a count of
            ' 6 and fails.
            If arguments.Count <> filterFields.Length OrElse filterFields.Any(Function(field) Not arguments.ContainsKey(field)) Then Return Failure("invalid_arguments", "Supply exactly the declared variable-filter fields.")
            For Each field In filterFields
                Dim invalidText As String = Nothing
                ' The string check is skipped only when the field is sql and its value is JSON
                ' null. A null in any other field fails.
                If Not (field = "sql" AndAlso arguments(field) Is Nothing) AndAlso Not BridgitNativeParameterDefinition.TryString(arguments(field), invalidText) Then
                    Return Failure("invalid_arguments", field & " must be a string; only sql may be null.")
                End If
            Next
            ' Contains uses the default ordinal string equality, not Option Compare Text, so "Add"
            ' or "UPDATE" is rejected.
            If Not {"add", "update"}.Contains(CStr(arguments("mode"))) Then Return Failure("invalid_arguments", "Use add or update for a named variable filter.")
            If ConfigureVariableFilterAsync Is Nothing Then Return Failure("variable_filters_unavailable", "Native variable-filter authoring is unavailable in this view.")
            Return Await ConfigureVariableFilterAsync(arguments, token)
        End If
        If name = "configure_view_parameter" Then
            Dim configurationFields = {"expected_revision", "name", "mode", "settings", "list_options", "sql"}
            If arguments.Count <> configurationFields.Length OrElse configurationFields.Any(Function(field) Not arguments.ContainsKey(field)) Then Return Failure("invalid_arguments", "Supply exactly the declared native configuration fields.")
            ' Only these three text fields are type-checked here. The settings items and
            ' list_options entries are passed to ConfigureAsync without their contents being
            ' inspected.
            For Each field In {"expected_revision", "name", "mode"}
                Dim invalidText As String = Nothing
                If Not BridgitNativeParameterDefinition.TryString(arguments(field), invalidText) Then Return Failure("invalid_arguments", field & " must be a string.")
            Next
            Dim sql As String = Nothing
            ' settings must be a JSON array, and null is rejected. list_options may be null or an
            ' array, and sql may be null or a string. Together these match the null-versus-empty
            ' rule in the tool description, where null list_options preserves choices and []
            ' clears them.
            If Not {"add", "update"}.Contains(CStr(arguments("mode"))) OrElse Not TypeOf arguments("settings") Is JsonArray OrElse (arguments("list_options") IsNot Nothing AndAlso Not TypeOf arguments("list_options") Is JsonArray) OrElse (arguments("sql") IsNot Nothing AndAlso Not BridgitNativeParameterDefinition.TryString(arguments("sql"), sql)) Then Return Failure("invalid_arguments", "Use add/update, a settings array, nullable list_options and nullable SQL.")
            If ConfigureAsync Is Nothing Then Return Failure("configure_unavailable", "Native parameter authoring is unavailable in this view.")
            Return Await ConfigureAsync(arguments, token)
        End If
        If name = "update_view_parameter" Then
            Dim updateFields = {"expected_revision", "name", "description", "required", "enabled", "data_type",
                                "date_format", "time_format", "sql"}
            If arguments.Count <> updateFields.Length OrElse updateFields.Any(Function(field) Not arguments.ContainsKey(field)) Then Return Failure("invalid_arguments", "Supply exactly the update fields; use null for unchanged settings.")
            ' Except drops the two Boolean fields and leaves seven text fields. data_type is only
            ' checked for being a string; its enum values are not compared here.
            For Each field In updateFields.Except(New String() {"required", "enabled"})
                Dim invalidText As String = Nothing
                If arguments(field) Is Nothing Then
                    ' expected_revision and name identify the target, so they alone cannot be
                    ' null. The other text fields may be null to mean unchanged.
                    If field = "expected_revision" OrElse field = "name" Then Return Failure("invalid_arguments", field & " must be a string.")
                    Continue For
                End If
                ' TryGetValue into a String succeeds only for a JSON string, so 5 or true in a
                ' text field fails here.
                If TypeOf arguments(field) IsNot JsonValue OrElse Not CType(arguments(field), JsonValue).TryGetValue(invalidText) Then Return Failure("invalid_arguments", field & " must be a string or null.")
            Next
            For Each field In New String() {"required", "enabled"}
                Dim flag As Boolean
                ' Null passes, meaning unchanged. Any present value must read as a Boolean, so the
                ' string "true" fails.
                If arguments(field) IsNot Nothing AndAlso (TypeOf arguments(field) IsNot JsonValue OrElse Not CType(arguments(field), JsonValue).TryGetValue(flag)) Then Return Failure("invalid_arguments", field & " must be Boolean or null.")
            Next
            If UpdateAsync Is Nothing Then Return Failure("update_unavailable", "Parameter updates are unavailable in this view.")
            Return Await UpdateAsync(arguments, token)
        End If
        ' Every recognized name has returned by this point, so anything other than
        ' add_view_parameter is rejected.
        If name <> "add_view_parameter" Then Return Failure("invalid_tool", "Use a registered tool with its declared arguments.")
        Dim addFields = {"expected_revision", "name", "data_type", "description", "required", "sql"}
        If arguments.Count <> addFields.Length OrElse addFields.Any(Function(field) Not arguments.ContainsKey(field)) Then Return Failure("invalid_arguments", "Supply exactly the declared fields.")
        For Each field In {"expected_revision", "name", "data_type", "description"}
            Dim parameterText As String = Nothing
            ' A JSON null is not a JsonValue, so a null in any of these four fields fails, unlike
            ' in update_view_parameter.
            If TypeOf arguments(field) IsNot JsonValue OrElse Not CType(arguments(field), JsonValue).TryGetValue(parameterText) Then Return Failure("invalid_arguments", field & " must be a string.")
        Next
        Dim required As Boolean
        ' required is the one add field that must be a real Boolean, and null is refused.
        If TypeOf arguments("required") IsNot JsonValue OrElse Not CType(arguments("required"), JsonValue).TryGetValue(required) Then Return Failure("invalid_arguments", "required must be Boolean.")
        Dim withoutExecuting As String = Nothing
        If arguments("sql") IsNot Nothing AndAlso (TypeOf arguments("sql") IsNot JsonValue OrElse Not CType(arguments("sql"), JsonValue).TryGetValue(withoutExecuting)) Then Return Failure("invalid_arguments", "sql must be a string or null.")
        ' The parsed locals only serve validation. AddAsync receives the original arguments object
        ' and reads the values itself.
        Return Await AddAsync(arguments, token)
    End Function

    ''' <summary>
    ''' Builds a new error object on each call, with the shape is_error=true, a machine code and a
    ''' corrective_action text that tells the caller what to resend.
    ''' </summary>
    Friend Shared Function Failure(code As String, correctiveAction As String) As JsonObject
        Return New JsonObject From {{"is_error", True}, {"code", code}, {"corrective_action", correctiveAction}}
    End Function
End Class
