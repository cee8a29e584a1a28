' Implements the assistant tools that add or patch parameter definitions and variable filters on
' the view that is currently open. Each handler resolves a context from the assistant id and
' passes its body to context.SessionStore.ExecuteExclusive, which dispatches it to the main UI
' thread through context.DispatchToMainUiAsync. Inside, the body rejects a stale view or revision
' and validates the name, type and uniqueness. It refuses type or query changes while
' pendingAdvancedQueryPreviewSql is set and checks any supplied SQL with
' IsReportBuilderSqlDataProtected. Only then does it publish the definition and return
' context.Complete's response. Validation problems come back as
' BridgitViewParameterToolSession.Failure results rather than exceptions, and Option Compare Text
' makes every String = and <> below case-insensitive.
Option Compare Text

Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    #Region "Bridgit View Parameter Tool Session"

    ''' <summary>
    ''' Adds a new static scalar parameter whose type is one of five plain kinds; the name is stored
    ''' wrapped in ? delimiters.
    ''' </summary>
    Private Function ExecuteCreateViewParameterTool(arguments As JsonObject, className As String, token As CancellationToken) As Task(Of JsonObject)
        ' The context is resolved once, before the exclusive run, and every later check and
        ' mutation uses this same context object.
        Dim context = GetBridgitReportExtractionEntry().ActiveContextFactory(RequireAssistantId(arguments))
        Return context.SessionStore.ExecuteExclusive(
            className,
            Function(toolToken)
                Return context.DispatchToMainUiAsync(
                    Function()
                        token.ThrowIfCancellationRequested()
                        ' Nothing has been changed yet, so a failure here leaves the view
                        ' untouched; because of Option Compare Text, the revision comparison
                        ' ignores case.
                        If Not context.IsCurrent() OrElse CStr(arguments("expected_revision")) <> context.RevisionToken Then Return BridgitViewParameterToolSession.Failure("stale_view", "The view/revision changed. No parameter was added; restart from the current view.")
                        ' Trim("?"c) strips every leading and trailing ?, so " ?Region? " becomes
                        ' "Region", and "Region" is what the later checks use.
                        Dim name = CStr(arguments("name")).Trim().Trim("?"c)
                        ' The first character plus 0 to 63 more gives the 1-64 length limit, so
                        ' "_x1" passes and "1x" fails.
                        If Not Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]{0,63}$") Then Return BridgitViewParameterToolSession.Failure("invalid_name", "Use a native parameter name of 1-64 letters, digits or underscores, starting with a letter or underscore.")
                        Dim dataType = CStr(arguments("data_type"))
                        ' Array Contains uses ordinal equality, so "String" is rejected here even
                        ' though the later = tests would match it case-insensitively.
                        If Not {"string", "integer", "decimal", "date", "datetime"}.Contains(dataType) Then Return BridgitViewParameterToolSession.Failure("invalid_type", "Use string, integer, decimal, date or datetime.")
                        ' Duplicates are found ignoring case and the ? delimiters, so an existing
                        ' "?REGION?" blocks "region"; a null Parameters list counts as empty and
                        ' null entries are skipped.
                        If If(context.ViewInfo.Parameters, New List(Of ViewParameter)).Any(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name.Trim("?"c), name, StringComparison.OrdinalIgnoreCase)) Then Return BridgitViewParameterToolSession.Failure("parameter_exists", "That parameter already exists. Existing definitions cannot be overwritten by this tool.")
                        ' A JSON null or absent sql means a definition-only addition, while an
                        ' empty or blank string is not treated as null and is rejected below.
                        Dim sql = If(arguments("sql") Is Nothing, Nothing, CStr(arguments("sql")))
                        ' For an add, any pending preview blocks the request, whether or not sql
                        ' was supplied.
                        If Not String.IsNullOrWhiteSpace(pendingAdvancedQueryPreviewSql) Then Return BridgitViewParameterToolSession.Failure("preview_pending", "Complete or discard the current Preview Changes before adding another parameter/query change.")
                        If sql IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(sql) OrElse Not IsReportBuilderSqlDataProtected(TryCast(builderAiChat?.Tag, String), context.DataSource, sql, "view_parameter_tool")) Then Return BridgitViewParameterToolSession.Failure("query_not_read_only", "Supply a read-only query or null for a definition-only addition.")
                        Try
                            ' ValidateSettingText signals bad native text with ArgumentException,
                            ' which is turned into an invalid_native_format failure instead of
                            ' escaping the tool.
                            NativeViewParameterRecords.ValidateSettingText("Description", CStr(arguments("description")))
                        Catch ex As ArgumentException
                            Return BridgitViewParameterToolSession.Failure("invalid_native_format", ex.Message)
                        End Try
                        ' Mapping: integer and decimal get an empty identifier and Value type;
                        ' string gets ' and Value; date and datetime both become DateTime with '
                        ' and Date Time Picker. Order is the largest existing order plus one, so
                        ' orders 1, 3, 2 give 4 and a null list gives 1.
                        Dim parameter = New ViewParameter() With {
                            .Name = $"?{name}?",
                            .Description = CStr(arguments("description")),
                            .Required = CBool(arguments("required")),
                            .Order = If(context.ViewInfo.Parameters IsNot Nothing, context.ViewInfo.Parameters.Where(Function(item) item IsNot Nothing).Select(Function(item) item.Order).DefaultIfEmpty(0).Max() + 1, 1),
                            .DataType = If(dataType = "string", "String", If(dataType = "integer", "Integer", If(dataType = "decimal", "Decimal", "DateTime"))),
                            .ObjectIdentifier = If(dataType = "integer" OrElse dataType = "decimal", "", "'"),
                            .Type = If(dataType = "date" OrElse dataType = "datetime", "Date Time Picker", "Value"),
                            .DateTimePickerType = If(dataType = "datetime", "Date and Time", "Date")
                        }
                        ' A Nothing previous definition marks this as a new parameter, and a
                        ' Nothing order argument means no explicit reorder.
                        PublishBridgitParameterDefinition(context.ViewInfo, Nothing, parameter, Nothing)
                        ' Complete receives the action label, the bare name, the optional SQL and
                        ' the built definition, and produces the tool's JSON response.
                        Return context.Complete("Added", name, sql, parameter)
                    End Function, token)
            End Function)
    End Function

    ''' <summary>
    ''' Patches an existing parameter: each non-null argument overwrites one setting, and null
    ''' arguments leave that setting unchanged.
    ''' </summary>
    Private Function ExecuteUpdateViewParameterTool(arguments As JsonObject, className As String, token As CancellationToken) As Task(Of JsonObject)
        Dim context = GetBridgitReportExtractionEntry().ActiveContextFactory(RequireAssistantId(arguments))
        Return context.SessionStore.ExecuteExclusive(
            className,
            Function(toolToken)
                Return context.DispatchToMainUiAsync(
                    Function()
                        token.ThrowIfCancellationRequested()
                        If Not context.IsCurrent() OrElse CStr(arguments("expected_revision")) <> context.RevisionToken Then Return BridgitViewParameterToolSession.Failure("stale_view", "The view/revision changed. Inspect the current view again before editing.")
                        Dim name = CStr(arguments("name")).Trim().Trim("?"c)
                        Dim matches = If(context.ViewInfo.Parameters, New List(Of ViewParameter)).Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name.Trim("?"c), name, StringComparison.OrdinalIgnoreCase)).ToList()
                        ' Zero matches, or several entries that differ only in case or ?
                        ' delimiters, both fail, so an update never guesses which definition is
                        ' meant.
                        If matches.Count <> 1 Then Return BridgitViewParameterToolSession.Failure("parameter_not_unique", "Use an exact existing parameter name returned by get_view_parameter_context.")
                        Dim existing = matches(0)
                        ' The name is replaced with the stored spelling, so the response echoes
                        ' "Region" even if the caller sent "?region?".
                        name = existing.Name.Trim("?"c)
                        Dim dataType = If(arguments("data_type") Is Nothing, Nothing, CStr(arguments("data_type")))
                        ' A type change is allowed only on a non-dynamic parameter whose Type is
                        ' exactly Value or Date Time Picker (ordinal Contains); other patches skip
                        ' this test.
                        If dataType IsNot Nothing AndAlso (Not {"string", "integer", "decimal", "date", "datetime"}.Contains(dataType) OrElse Not {"Value", "Date Time Picker"}.Contains(existing.Type) OrElse existing.Dynamic) Then Return BridgitViewParameterToolSession.Failure("unsupported_type_change", "Type changes support static scalar parameters only. Other settings can be patched without changing their native type or dynamic behavior.")
                        Dim sql = If(arguments("sql") Is Nothing, Nothing, CStr(arguments("sql")))

                        ' Unlike an add, a pending preview blocks only type or query changes, so a
                        ' description, required, enabled or format patch still goes through.
                        If (sql IsNot Nothing OrElse dataType IsNot Nothing) AndAlso Not String.IsNullOrWhiteSpace(pendingAdvancedQueryPreviewSql) Then Return BridgitViewParameterToolSession.Failure("preview_pending", "Complete the existing SQL preview before changing a parameter type or query.")
                        If sql IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(sql) OrElse Not IsReportBuilderSqlDataProtected(TryCast(builderAiChat?.Tag, String), context.DataSource, sql, "view_parameter_update")) Then Return BridgitViewParameterToolSession.Failure("query_not_read_only", "Supply read-only SQL or null to keep the query unchanged.")

                        Dim fields = {"description", "required", "enabled", "data_type", "date_format", "time_format", "sql"}
                        ' "sql" is one of the seven fields, so a patch that only supplies source
                        ' SQL is accepted.
                        If fields.All(Function([field]) arguments([field]) Is Nothing) Then Return BridgitViewParameterToolSession.Failure("empty_patch", "Specify at least one requested setting; leave other fields null.")
                        Try
                            ' Maps argument keys to native setting names; the first invalid value
                            ' throws and ends the loop before any later field is checked.
                            For Each responseField In New Dictionary(Of String, String) From {{"description", "Description"}, {"date_format", "DateFormat"}, {"time_format", "TimeFormat"}}
                                If arguments(responseField.Key) IsNot Nothing Then NativeViewParameterRecords.ValidateSettingText(responseField.Value, CStr(arguments(responseField.Key)))
                            Next
                        Catch ex As ArgumentException
                            Return BridgitViewParameterToolSession.Failure("invalid_native_format", ex.Message)
                        End Try

                        ' The patch is applied to a clone, so existing keeps its old values and
                        ' the publish step receives both the old and the new definition.
                        Dim parameter = existing.Clone()
                        If arguments("description") IsNot Nothing Then parameter.Description = CStr(arguments("description"))
                        If arguments("required") IsNot Nothing Then parameter.Required = CBool(arguments("required"))
                        If arguments("enabled") IsNot Nothing Then parameter.Enabled = CBool(arguments("enabled"))
                        If dataType IsNot Nothing Then
                            parameter.DataType = If(dataType = "string", "String", If(dataType = "integer", "Integer", If(dataType = "decimal", "Decimal", "DateTime")))
                            parameter.ObjectIdentifier = If(dataType = "integer" OrElse dataType = "decimal", "", "'")
                            parameter.Type = If(dataType = "date" OrElse dataType = "datetime", "Date Time Picker", "Value")
                            ' DateTimePickerType is reset only for date kinds; switching to string
                            ' or a number keeps whatever picker type the clone already had.
                            If parameter.Type = "Date Time Picker" Then parameter.DateTimePickerType = If(dataType = "datetime", "Date and Time", "Date")
                        End If
                        If arguments("date_format") IsNot Nothing Then parameter.DateFormat = CStr(arguments("date_format"))
                        If arguments("time_format") IsNot Nothing Then parameter.TimeFormat = CStr(arguments("time_format"))
                        ' Passing existing as the previous definition tells the publish step which
                        ' entry the new definition replaces.
                        PublishBridgitParameterDefinition(context.ViewInfo, existing, parameter, Nothing)
                        Return context.Complete("Updated", name, sql, parameter)
                    End Function, token)
            End Function)
    End Function

    ''' <summary>
    ''' Read-only tool: it checks only IsCurrent, not a revision, because it changes nothing and
    ''' just returns the static capability description.
    ''' </summary>
    Private Function ExecuteDescribeParameterCapabilitiesTool(arguments As JsonObject, token As CancellationToken) As Task(Of JsonObject)
        Dim context = GetBridgitReportExtractionEntry().ActiveContextFactory(RequireAssistantId(arguments))
        Return context.SessionStore.ExecuteExclusive(
            NameOf(ExecuteDescribeParameterCapabilitiesTool),
            Function(toolToken) context.DispatchToMainUiAsync(
                Function()
                    token.ThrowIfCancellationRequested()
                    If Not context.IsCurrent() Then Return BridgitViewParameterToolSession.Failure("stale_view", "The source view changed; restart from its current context.")
                    Return BridgitNativeParameterDefinition.DescribeCapabilities()
                End Function, token))
    End Function

    ''' <summary>
    ''' A general add-or-update driven by a settings array and list_options; any mode other than
    ''' "add" (case-insensitive), including a missing one, is an update.
    ''' </summary>
    Private Function ExecuteConfigureViewParameterTool(arguments As JsonObject, className As String, token As CancellationToken) As Task(Of JsonObject)
        Dim context = GetBridgitReportExtractionEntry().ActiveContextFactory(RequireAssistantId(arguments))
        Return context.SessionStore.ExecuteExclusive(
            className,
            Function(toolToken)
                Return context.DispatchToMainUiAsync(
                    Function()
                        token.ThrowIfCancellationRequested()
                        If Not context.IsCurrent() OrElse CStr(arguments("expected_revision")) <> context.RevisionToken Then Return BridgitViewParameterToolSession.Failure("stale_view", "The view/revision changed. No definition was changed; restart from the current view.")
                        Dim name = CStr(arguments("name")).Trim().Trim("?"c)
                        Dim add = CStr(arguments("mode")) = "add"
                        Dim existing = If(context.ViewInfo.Parameters, New List(Of ViewParameter)).Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name.Trim("?"c), name, StringComparison.OrdinalIgnoreCase)).ToList()
                        ' Only adds are held to the native name pattern; an update accepts any
                        ' name that matches exactly one existing definition.
                        If add AndAlso Not Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]{0,63}$") Then Return BridgitViewParameterToolSession.Failure("invalid_name", "Use a native name of 1-64 letters, digits or underscores, starting with a letter or underscore.")
                        If add AndAlso existing.Count > 0 Then Return BridgitViewParameterToolSession.Failure("parameter_exists", "Use update for the exact existing definition; add cannot overwrite it.")
                        If Not add AndAlso existing.Count <> 1 Then Return BridgitViewParameterToolSession.Failure("parameter_not_unique", "Use an exact existing name from get_view_parameter_context.")

                        Dim settings = CType(arguments("settings"), JsonArray)
                        Dim sql = If(arguments("sql") Is Nothing, Nothing, CStr(arguments("sql")))
                        ' At least one of settings, list_options or sql must be present, otherwise
                        ' the call fails as empty_patch.
                        If settings.Count = 0 AndAlso arguments("list_options") Is Nothing AndAlso sql Is Nothing Then Return BridgitViewParameterToolSession.Failure("empty_patch", "Specify the requested native settings, choices or source filter.")
                        ' A pending preview blocks an add, a SQL change, or a setting named Type
                        ' or DataType; TryCast keeps non-object array items from throwing here.
                        If (add OrElse sql IsNot Nothing OrElse settings.Any(Function(item) CStr(TryCast(item, JsonObject)?("name")) = "Type" OrElse CStr(TryCast(item, JsonObject)?("name")) = "DataType")) AndAlso Not String.IsNullOrWhiteSpace(pendingAdvancedQueryPreviewSql) Then Return BridgitViewParameterToolSession.Failure("preview_pending", "Complete or discard the current source-query preview before adding definitions or changing their type/query.")
                        If sql IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(sql) OrElse Not IsReportBuilderSqlDataProtected(TryCast(builderAiChat?.Tag, String), context.DataSource, sql, "view_parameter_configure")) Then Return BridgitViewParameterToolSession.Failure("query_not_read_only", "Supply read-only source SQL or null to keep it unchanged.")

                        ' For an update, existing.First() is safe because the check above
                        ' guaranteed exactly one match.
                        Dim existingParameter = If(add, Nothing, existing.First())
                        ' An add starts from a blank ViewParameter that receives its delimited
                        ' name and the next order (largest existing plus one) before the patch is
                        ' applied.
                        Dim previous = If(add, New ViewParameter(), existingParameter)
                        If add Then
                            previous.Name = $"?{name}?"
                            previous.Order = If(context.ViewInfo.Parameters, New List(Of ViewParameter)).Where(Function(item) item IsNot Nothing).Select(Function(item) item.Order).DefaultIfEmpty(0).Max() + 1
                        End If
                        Dim parameter As ViewParameter
                        Try
                            ' ApplyPatch builds the resulting definition from the starting one,
                            ' the settings, list_options and the field-name predicate for this
                            ' context; ArgumentException becomes invalid_definition.
                            parameter = BridgitNativeParameterDefinition.ApplyPatch(previous, settings, arguments("list_options"), BridgitWorkflowToolHandlers.IsAllowedFieldNameFor(context))
                        Catch ex As ArgumentException
                            Return BridgitViewParameterToolSession.Failure("invalid_definition", ex.Message)
                        End Try
                        ' An explicit order is forwarded only when the settings contain an entry
                        ' named "Order"; otherwise Nothing lets publishing keep the current
                        ' position.
                        Dim orderValue As Integer? = If(settings.Any(Function(item) CStr(item("name")) = "Order"), CType(parameter.Order, Integer?), Nothing)
                        PublishBridgitParameterDefinition(context.ViewInfo,
                                                          If(add, Nothing, previous),
                                                          parameter,
                                                          orderValue)
                        ' The common response is extended with the resulting kind and dynamic
                        ' flag, and lookup_sql_executed is always False because this tool never
                        ' runs lookup SQL.
                        Dim response = context.Complete(If(add, "Added", "Updated"), name, sql, parameter)
                        response("kind") = parameter.Type
                        response("dynamic") = parameter.Dynamic
                        response("lookup_sql_executed") = False
                        Return response
                    End Function, token)
            End Function)
    End Function

    ''' <summary>
    ''' Adds or replaces a named variable filter, then updates ViewInfo.VariableFilters and the
    ''' filter list and property grid directly instead of calling PublishBridgitParameterDefinition.
    ''' </summary>
    Private Function ExecuteConfigureVariableFilterTool(arguments As JsonObject, className As String, token As CancellationToken) As Task(Of JsonObject)
        Dim context = GetBridgitReportExtractionEntry().ActiveContextFactory(RequireAssistantId(arguments))
        Return context.SessionStore.ExecuteExclusive(
            className,
            Function(toolToken)
                Return context.DispatchToMainUiAsync(
                    Function()
                        token.ThrowIfCancellationRequested()
                        If Not context.IsCurrent() OrElse CStr(arguments("expected_revision")) <> context.RevisionToken Then Return BridgitViewParameterToolSession.Failure("stale_view", "The view, parameters or variable filters changed. Restart from the current context.")
                        Dim name = CStr(arguments("name")).Trim()
                        ' Variable-filter names are only trimmed, never stripped of ?, and must
                        ' not be blank, contain control characters or contain the "!!" record
                        ' delimiter.
                        If String.IsNullOrWhiteSpace(name) OrElse name.Contains("!!", StringComparison.Ordinal) OrElse name.Any(AddressOf Char.IsControl) Then Return BridgitViewParameterToolSession.Failure("invalid_name", "Use a nonempty native variable-filter name without control characters or the native !! record delimiter.")
                        Dim add = CStr(arguments("mode")) = "add"
                        ' Matching ignores case but not delimiters, so an add of "Sales" fails if
                        ' "SALES" already exists.
                        Dim existing = If(context.ViewInfo.VariableFilters, New List(Of VDMVariableFilter)).Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)).ToList()
                        If add AndAlso existing.Count > 0 Then Return BridgitViewParameterToolSession.Failure("variable_filter_exists", "Add cannot overwrite a named variable filter. Use update with its current name/revision.")
                        If Not add AndAlso existing.Count <> 1 Then Return BridgitViewParameterToolSession.Failure("variable_filter_not_unique", "Use an exact existing variable-filter name from the current context.")
                        Dim statement = CStr(arguments("statement"))
                        Try
                            NativeViewParameterRecords.ValidateSettingText("VariableFilterStatement", statement)
                        Catch ex As ArgumentException
                            Return BridgitViewParameterToolSession.Failure("invalid_native_format", ex.Message)
                        End Try
                        ' The fragment is tested as a complete query: statement "WHERE x = 1" is
                        ' checked as "SELECT 1 WHERE x = 1", so a fragment that makes this not a
                        ' read-only select is rejected.
                        If Not ReportBuilderSqlSafetyService.IsReadOnlySelectSql("SELECT 1 " & statement) Then Return BridgitViewParameterToolSession.Failure("fragment_not_read_only", "Variable-filter statements may contain read-only SQL fragments, never database-changing commands.")
                        Dim sql = If(arguments("sql") Is Nothing, Nothing, CStr(arguments("sql")))
                        ' A pending preview blocks this tool only when source SQL is supplied; a
                        ' statement-only change still proceeds.
                        If sql IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pendingAdvancedQueryPreviewSql) Then Return BridgitViewParameterToolSession.Failure("preview_pending", "Complete or discard the existing source-query preview first.")
                        If sql IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(sql) OrElse Not IsReportBuilderSqlDataProtected(TryCast(builderAiChat?.Tag, String), context.DataSource, sql, "variable_filter_tool")) Then Return BridgitViewParameterToolSession.Failure("query_not_read_only", "Supply read-only source SQL, or null to leave it unchanged.")
                        ' An update keeps the stored name's spelling, so the list-box entry and
                        ' the selection below still match it.
                        Dim filter = New VDMVariableFilter() With {
                            .Name = If(add, name, existing(0).Name),
                            .Statement = statement
                        }
                        ' A null filter list is created on first use so that both the add and the
                        ' update path can index into it.
                        If context.ViewInfo.VariableFilters Is Nothing Then context.ViewInfo.VariableFilters = New List(Of VDMVariableFilter)
                        ' The flag is reset in Finally, so it cannot stay set if a list or grid
                        ' update throws.
                        updatingBridgitParameterSettings = True
                        Try
                            If add Then
                                context.ViewInfo.VariableFilters.Add(filter)
                                If lstVariableFilters IsNot Nothing Then lstVariableFilters.Items.Add(filter.Name)
                            Else
                                ' The replacement takes the old entry's index, so the filter keeps
                                ' its position in the list.
                                context.ViewInfo.VariableFilters(context.ViewInfo.VariableFilters.IndexOf(existing(0))) = filter
                            End If
                            ' Selection is moved to the new filter in the global state, the form
                            ' field, the list box and the property grid, and any library-node
                            ' selection is cleared.
                            GlobalVars.SelectedVariableFilter = filter
                            SelectedVariableFilterName = filter.Name
                            selectedVariableFilterLibraryNode = Nothing
                            If lstVariableFilters IsNot Nothing Then lstVariableFilters.SelectedItem = filter.Name
                            If PropertyGridVariableFilters IsNot Nothing Then
                                PropertyGridVariableFilters.SelectedObject = filter
                                PropertyGridVariableFilters.Refresh()
                            End If
                        Finally
                            updatingBridgitParameterSettings = False
                        End Try
                        ' The second argument here is the literal "variable_filter", and the
                        ' filter's stored name is passed in the slot the parameter tools use for
                        ' the name.
                        Return context.Complete(If(add, "Added", "Updated"), "variable_filter", filter.Name, sql)
                    End Function, token)
            End Function)
    End Function
    #End Region
End Class
