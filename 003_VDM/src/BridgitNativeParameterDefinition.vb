' Builds a JSON catalog of the editable ViewParameter settings, applies JSON setting patches to a
' copy of a parameter, and reports static wiring advisories for one parameter. The EditableNames
' whitelist drives everything. NativeProperties turns those names into property descriptors by
' reflection, and both DescribeCapabilities and ApplyPatch look settings up in that collection by
' name. ApplyPatch converts and sets values first and checks SQL afterwards, so the checks see the
' combined result of all supplied settings. DescribeWiring and RequireReadOnly only inspect text;
' no SQL is executed anywhere here. Option Compare Text makes plain = string comparisons in this
' file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Reflection
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitNativeParameterDefinition

    ''' <summary>
    ''' Whitelist and output order of authorable settings; names with no matching public
    ''' ViewParameter property are dropped by NativeProperties and so never appear in the catalog or
    ''' pass ApplyPatch.
    ''' </summary>
    Private Shared ReadOnly EditableNames() As String = {
        "Type", "DataType", "Description", "Required", "Enabled", "Dynamic",
        "DynamicQuery", "ObjectIdentifier", "RestrictList", "AllowValueEdit",
        "ResetOnSearch", "VariableFilter", "DateTimePickerType", "DateFormat",
        "TimeFormat", "DialogType", "PromptPage", "Order", "DefaultValue",
        "DynamicDefaultValue", "DefaultQueryValue", "UseQueryDefaultValueForScheduling",
        "EnabledByParameter", "ParameterValue", "EnabledByExpression",
        "AllowSuppressSQL", "SuppressValue", "SQLStatement",
        "QueryOverride_Enabled", "QueryOverride_Dynamic", "QueryOverride_Value",
        "QueryOverride_ParameterOverride",
        "QueryOverride_ParameterOverrideValue"
    }

    ''' <summary>
    ''' Walks the whitelist, skips absent or read-only descriptors, and emits each setting's display
    ''' name, CLR type name, description and converter choices, followed by fixed contract text for
    ''' callers.
    ''' </summary>
    Friend Shared Function DescribeCapabilities() As JsonObject
        Dim editable As New JsonArray()
        Dim properties = NativeProperties()
        For Each name As String In EditableNames
            ' The collection indexer yields Nothing for a name that has no descriptor, which the
            ' next line treats as "not editable".
            Dim p = properties(name)
            If p Is Nothing OrElse p.IsReadOnly Then Continue For
            Dim choiceList As New JsonArray()
            ' Choices are listed only when the converter offers standard values; for a Boolean
            ' property this gives "True" and "False", while free-text properties get an empty
            ' array.
            If p.Converter.GetStandardValuesSupported Then
                For Each c As Object In p.Converter.GetStandardValues()
                    choiceList.Add(Convert.ToString(c, Globalization.CultureInfo.InvariantCulture))
                Next
            End If
            Dim description = p.Description
            ' Extra authoring guidance is appended to the attribute-supplied description for these
            ' two settings only.
            If name = "Order" Then
                description &= " Authoring uses this as a 1-based insertion/move position; other prompts shift while retaining their relative order. Native positions remain contiguous and the UI list is synchronized without executing previews."
            ElseIf name = "ParameterValue" Then
                description &= " If EnabledByParameter names a VariableFilter=True selector, compare its selected named filter's resolved Statement (before nested parameter expansion), not the filter's name or displayed label. DataType=None preserves it exactly; for other data types native comparison also removes the configured ObjectIdentifier occurrences. For an ordinary controller compare its unquoted value."
            End If
            ' choices_exclusive tells callers whether ApplyPatch will insist on one of the listed
            ' choices or accept any convertible text.
            editable.Add(New JsonObject From {
                {"name", name},
                {"display_name", p.DisplayName},
                {"value_type", p.PropertyType.Name},
                {"description", description},
                {"choices", choiceList},
                {"choices_exclusive", p.Converter.GetStandardValuesExclusive()}
            })
        Next
        ' Choices is called here without a null or supported-values guard, so Type and DataType
        ' must resolve to descriptors whose converters list standard values.
        Return New JsonObject From {
            {"editable_settings", editable},
            {"native_types", Choices(properties("Type"))},
            {"native_data_types", Choices(properties("DataType"))},
            {"list_options", "Explicit static values and descriptions supplied by the user. Null preserves the list; [] clears it. Existing options and runtime selections remain local."},
            {"list_sql_contract", "Type=IN supplies its own parentheses at runtime: use IN ?Name?. Type=IN No Parenthesis omits them: use IN (?Name?). Scalar placeholders are single values. The model authors the predicate; the host never rewrites it."},
            {"dynamic_query_contract", "Dynamic=True uses DynamicQuery for the native value list. The first result column supplies the value; a second may supply its display description. Use real fields from current query/schema evidence. Lookup SQL is stored, never executed by definition tools; no lookup rows are returned to the model."},
            {"variable_filter_contract", "A true VDM variable filter is a named Statement in view.VariableFilters. Use configure_variable_filter to author these SQL fragments. A single-select Combobox with VariableFilter=True and static choices containing the exact filter names selects a fragment. Native prompting replaces its value with the selected Statement; the source query must contain that selector's ?Name? marker in a SQL-fragment position. Use DataType=None, ObjectIdentifier empty, Dynamic=False and AllowSuppressSQL=False for an ordinary fragment selector. A scalar equality/IN value position is not a fragment slot. Static choices may use these locally declared definition names, never lookup rows. An empty fragment may fail a required selector; choose a neutral fragment appropriate to the source slot when an all/none choice is authorized."},
            {"suppression_contract", "Suppression is separate from variable filters. AllowSuppressSQL=True compares the native formatted parameter value with SuppressValue. A match removes that parameter's ?Name? marker; otherwise the marker is replaced by SQLStatement, then remaining occurrences of the same marker in that fragment are replaced by the value. The marker must be placed in the source SQL where the entire optional fragment belongs, with connectors/parentheses valid when absent or present. Enabling suppression alone never makes an existing predicate optional. SuppressValue compares the native value, including ObjectIdentifier quoting for String/DateTime; EnabledByParameter uses a different, unquoted comparison."},
            {"enabled_by_contract", "EnabledByParameter is another existing parameter's exact name without question marks; ParameterValue is an exact comparison value after the controlling parameter's ObjectIdentifier has been removed. For a VariableFilter=True controller, native prompting has already replaced the selected filter name with its exact Statement before enabled-by runs. In that specific case ParameterValue must equal that resolved Statement, not the filter name/display label, with nested parameter markers and whitespace preserved before expansion. A normal DataType=None selector preserves the Statement exactly; if using an existing controller of another data type, account for native removal of its configured ObjectIdentifier occurrences from the comparison. Read the current named filter definitions to obtain it; do not execute SQL or use result rows to derive it. For ordinary controllers ParameterValue is a literal comparison, not SQL. Native WizardNext evaluates this dependency when moving between pages; place the controlling prompt on an earlier PromptPage and the dependent prompt on a later page. Same-page live toggling is not supported by this path. EnabledByExpression is read-only SQL; its first row/column is converted to Boolean during native prompting and is combined with the parameter dependency when both are configured. Initial wizard construction uses Enabled/EnabledByExpression, not EnabledByParameter. Keep dependencies on later pages, preserve ordinary Enabled settings unless changes are requested, and never treat a disabled prompt as removal of its source-query predicate. No condition SQL runs during authoring."},
            {"defaults_and_conditions", "DefaultValue, DefaultQueryValue, ParameterValue, SuppressValue and override values are write-only settings for explicit user requests, never inferred from data. DynamicDefaultValue makes DefaultValue a query; EnabledByExpression and a dynamic QueryOverride_Value are also SQL. Existing values/defaults are not exposed."},
            {"native_serialization_contract", "Multiline text is supported only for DefaultValue, DynamicQuery, EnabledByExpression, QueryOverride_Value, QueryOverride_ParameterOverride, QueryOverride_ParameterOverrideValue and named variable-filter Statements. Other native text fields, including Description, SQLStatement and ParameterValue, are single-line. The native !! record delimiter and NUL are unavailable in text; static option values/descriptions also cannot contain comma or double-pipe list delimiters. Use actual line breaks in supported fields, not the reserved <br/> saved-file marker. Unsupported inputs are rejected without rewriting supplied or existing values."},
            {"execution", "Native prompting, dynamic lookups, enabled/default/override queries and file dialogs remain in the existing runtime workflow. Authoring never invokes them or saves the view."}
        }
    End Function

    ''' <summary>
    ''' Creates a descriptor for each whitelisted name found by public property lookup. The
    ''' property's own attributes are copied onto it, so display name, description, converter and
    ''' read-only state come from those attributes.
    ''' </summary>
    Private Shared Function NativeProperties() As PropertyDescriptorCollection
        Dim descriptors As New List(Of PropertyDescriptor)()
        For Each name As String In EditableNames
            Dim [property] As PropertyInfo = GetType(ViewParameter).GetProperty(name)
            If [property] IsNot Nothing Then descriptors.Add(TypeDescriptor.CreateProperty(GetType(ViewParameter), name, [property].PropertyType, [property].GetCustomAttributes(True).OfType(Of Attribute)().ToArray()))
        Next
        ' The True argument makes the collection read-only; callers only index into it.
        Return New PropertyDescriptorCollection(descriptors.ToArray(), True)
    End Function

    ''' <summary>
    ''' Invariant-culture text of every standard value. Unlike DescribeCapabilities, it does not
    ''' first check GetStandardValuesSupported.
    ''' </summary>
    Private Shared Function Choices(prop As PropertyDescriptor) As JsonArray
        Dim result As New JsonArray()
        For Each c As Object In prop.Converter.GetStandardValues()
            result.Add(Convert.ToString(c, Globalization.CultureInfo.InvariantCulture))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns a modified copy. Each setting is shape-checked, whitelisted, converted and set in
    ''' turn; then positions, list options and SQL-bearing settings are validated against the final
    ''' state. Any failure throws ArgumentException, and the caller's original is left unchanged.
    ''' </summary>
    Friend Shared Function ApplyPatch(original As ViewParameter, settings As JsonArray, listOptions As JsonNode, isReadOnlySql As Func(Of String, Boolean)) As ViewParameter
        If original Is Nothing OrElse settings Is Nothing Then Throw New ArgumentException("Supply native settings from the capabilities catalog.")
        ' All writes go to the clone, so an exception partway through the loop leaves the caller's
        ' parameter untouched.
        Dim item = original.Clone()
        Dim properties = NativeProperties()
        ' Records which names were supplied, both to reject duplicates and to decide which later
        ' checks apply.
        Dim assigned As New HashSet(Of String)(StringComparer.Ordinal)
        For Each node As JsonNode In settings
            Dim o As JsonObject = TryCast(node, JsonObject)
            Dim name As String = Nothing
            Dim text As String = Nothing
            ' Each entry must have exactly the keys name and value, both JSON strings; an extra
            ' key, or an unquoted boolean or number such as true or 3, is rejected.
            If o Is Nothing OrElse o.Count <> 2 OrElse Not TryString(o("name"), name) OrElse Not TryString(o("value"), text) Then Throw New ArgumentException("Each setting needs exactly name and value strings.")
            ' Matching is ordinal, so "order" is rejected even though "Order" is listed; a second
            ' entry for the same name fails at assigned.Add.
            If Not EditableNames.Contains(name, StringComparer.Ordinal) OrElse Not assigned.Add(name) Then Throw New ArgumentException("Use distinct editable setting names returned by get_parameter_capabilities.")
            Dim prop = properties(name)
            If prop Is Nothing OrElse prop.IsReadOnly Then Throw New ArgumentException("The requested setting is not writable in the installed native parameter editor.")
            ' Only String-typed settings get the text check, and it runs before conversion so
            ' rejected text is never assigned.
            If prop.PropertyType Is GetType(String) Then NativeViewParameterRecords.ValidateSettingText(name, text)
            Try
                ' Parses with the invariant culture; for example "3" for Order becomes the integer
                ' 3 whatever the host culture.
                Dim value = prop.Converter.ConvertFromInvariantString(text)
                ' With exclusive choices, the converted value's text is matched to a choice
                ' ignoring case, and the choice object itself is stored so the canonical value is
                ' what gets set.
                If prop.Converter.GetStandardValuesExclusive() Then
                    Dim match = prop.Converter.GetStandardValues().Cast(Of Object)() _
                        .FirstOrDefault(Function(choice) String.Equals(Convert.ToString(choice, Globalization.CultureInfo.InvariantCulture), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase))
                    ' This bare exception is caught just below and replaced with the per-setting
                    ' message.
                    If match Is Nothing Then Throw New ArgumentException()
                    value = match
                End If
                prop.SetValue(item, value)
            Catch ex As Exception
                Throw New ArgumentException("Invalid native value for " & name & "; use the capabilities catalog's type and choices.")
            End Try
        Next
        ' Checked only when the setting was supplied, so an existing non-positive value is left
        ' alone; an Order of "0" converts fine but fails here.
        If (assigned.Contains("PromptPage") AndAlso item.PromptPage < 1) OrElse (assigned.Contains("Order") AndAlso item.Order < 1) Then
            Throw New ArgumentException("PromptPage and Order must be positive native display positions.")
        End If
        ' A JSON null or an omitted list arrives as Nothing and keeps the current list; an empty
        ' array clears it.
        If listOptions IsNot Nothing Then
            Dim optionNodes = TryCast(listOptions, JsonArray)
            If optionNodes Is Nothing Then Throw New ArgumentException("list_options must be an array or null.")
            Dim values As New List(Of ParameterValue)()
            For Each node As JsonNode In optionNodes
                Dim choice = TryCast(node, JsonObject)
                Dim value As String = Nothing
                Dim description As String = Nothing
                ' Each option needs exactly the value and description string keys, and nothing
                ' else.
                If choice Is Nothing OrElse choice.Count <> 2 OrElse Not TryString(choice("value"), value) OrElse Not TryString(choice("description"), description) Then Throw New ArgumentException("Each static option needs value and description strings.")
                NativeViewParameterRecords.ValidateListOption(value, description)
                values.Add(New ParameterValue With {.Value = value, .Description = description})
            Next
            ' The list is replaced only after every option has passed validation, so a bad option
            ' leaves the clone's list unchanged.
            item.ValueList = values
        End If
        ' DynamicQuery is checked when a non-blank query was supplied, or when the result is
        ' dynamic and either Dynamic or DynamicQuery was supplied. Setting Dynamic=True over a
        ' blank query therefore fails, because RequireReadOnly rejects blank SQL.
        If (assigned.Contains("DynamicQuery") AndAlso Not String.IsNullOrWhiteSpace(item.DynamicQuery)) OrElse (item.Dynamic AndAlso (assigned.Contains("DynamicQuery") OrElse assigned.Contains("Dynamic"))) Then RequireReadOnly(item.DynamicQuery, "DynamicQuery", isReadOnlySql)
        If assigned.Contains("EnabledByExpression") AndAlso Not String.IsNullOrWhiteSpace(item.EnabledByExpression) Then RequireReadOnly(item.EnabledByExpression, "EnabledByExpression", isReadOnlySql)
        ' SQLStatement holds a fragment, so it is prefixed to form a full statement for the
        ' checker: "AND x = 1" is checked as "SELECT 1 AND x = 1". A blank fragment is not
        ' checked.
        If assigned.Contains("SQLStatement") OrElse (assigned.Contains("AllowSuppressSQL") AndAlso item.AllowSuppressSQL) Then If Not String.IsNullOrWhiteSpace(item.SQLStatement) Then RequireReadOnly("SELECT 1 " & item.SQLStatement, "SQLStatement fragment", isReadOnlySql)
        ' DefaultValue counts as SQL only while DynamicDefaultValue is on; then a blank default is
        ' rejected.
        If item.DynamicDefaultValue Then If assigned.Contains("DefaultValue") OrElse assigned.Contains("DynamicDefaultValue") Then RequireReadOnly(item.DefaultValue, "DefaultValue", isReadOnlySql)
        ' QueryOverride_Value is checked when it is dynamic and any of the three override settings
        ' was supplied.
        If item.QueryOverride_Dynamic Then If assigned.Contains("QueryOverride_Value") OrElse assigned.Contains("QueryOverride_Dynamic") OrElse assigned.Contains("QueryOverride_Enabled") Then RequireReadOnly(item.QueryOverride_Value, "QueryOverride_Value", isReadOnlySql)
        Return item
    End Function

    ''' <summary>
    ''' Blank SQL, a missing checker, or a checker returning False all reject; with no checker
    ''' supplied, every SQL-bearing setting that reaches this check fails.
    ''' </summary>
    Private Shared Sub RequireReadOnly(sql As String, setting As String, check As Func(Of String, Boolean))
        If String.IsNullOrWhiteSpace(sql) OrElse check Is Nothing OrElse Not check(sql) Then Throw New ArgumentException(setting & " requires read-only SQL. It will be stored without execution.")
    End Sub

    ''' <summary>
    ''' True only for a JsonValue holding a string; a missing key gives a Nothing node, and a number
    ''' or boolean fails TryGetValue.
    ''' </summary>
    Friend Shared Function TryString(node As JsonNode, ByRef value As String) As Boolean
        Return TypeOf node Is JsonValue AndAlso DirectCast(node, JsonValue).TryGetValue(value)
    End Function

    ''' <summary>
    ''' Produces marker flags and text advisories from stored definitions alone, comparing strings
    ''' and page numbers; execution_tested is therefore always False.
    ''' </summary>
    Friend Shared Function DescribeWiring(
        parameter As ViewParameter,
        sourceSql As String,
        previewSql As String,
        parameters As IEnumerable(Of ViewParameter),
        Optional variableFilters As IEnumerable(Of VDMVariableFilter) = Nothing) As JsonObject
        ' Ordinal substring search for the parameter name as stored, so any occurrence counts; a
        ' blank or missing SQL string counts as no marker.
        Dim sourceMarker = If(sourceSql, "").Contains(parameter.Name, StringComparison.Ordinal)
        Dim previewMarker = If(previewSql, "").Contains(parameter.Name, StringComparison.Ordinal)
        Dim advisories As New JsonArray()
        ' A missing marker matters only for suppression or variable-filter selectors, whose
        ' behaviour depends on the marker's position in the SQL.
        If (parameter.AllowSuppressSQL OrElse parameter.VariableFilter) AndAlso Not sourceMarker Then
            advisories.Add(If(previewMarker,
                "The parameter marker is present only in the pending source-query preview.",
                "The parameter marker is absent from current source SQL. Its definition alone does not wire in a fragment."))
        End If
        If parameter.VariableFilter AndAlso parameter.AllowSuppressSQL Then
            advisories.Add("Variable-filter selection and SQL suppression are both enabled. These are separate features; confirm that their combination was requested.")
        End If

        Dim enabledByComparisonSource As String = "controller_value"
        If Not String.IsNullOrWhiteSpace(parameter.EnabledByParameter) Then
            ' Candidate names are trimmed of '?' before comparison, and under Option Compare Text
            ' the = comparison ignores case.
            Dim controllers = parameters.Where(Function(item) item IsNot Nothing AndAlso
                item.Name.Trim("?"c) = parameter.EnabledByParameter).ToList()
            ' Zero matches and duplicate matches give the same advisory, and the page and filter
            ' checks are skipped.
            If controllers.Count <> 1 Then
                advisories.Add("The enabled-by controller is not a unique existing parameter.")
            Else
                ' Equal pages are flagged as well; a controller on page 2 and a dependent on page
                ' 2 produce this advisory.
                If controllers(0).PromptPage >= parameter.PromptPage Then
                    advisories.Add("The enabled-by controller is not on an earlier prompt page. Native page navigation cannot provide same-page live dependency toggling.")
                End If
                If controllers(0).VariableFilter Then
                    enabledByComparisonSource = "resolved_variable_filter_statement"
                    ' Flags a ParameterValue that equals some filter's name but not that filter's
                    ' Statement, which suggests the name was used instead of the Statement.
                    ' Nothing supplied for the filters means there is nothing to match.
                    If If(variableFilters, Enumerable.Empty(Of VDMVariableFilter)()).Any(Function(filter) _
                            filter IsNot Nothing AndAlso
                            String.Equals(filter.Name, parameter.ParameterValue, StringComparison.Ordinal) AndAlso
                            Not String.Equals(filter.Statement, parameter.ParameterValue, StringComparison.Ordinal)) Then
                        advisories.Add("Enabled-by compares this variable-filter controller's resolved Statement, not its named choice. Set ParameterValue to the exact selected filter Statement, retaining nested placeholders; do not use its display name.")
                    End If
                End If
            End If
        End If

        ' Flags mirror the parameter's settings; enabled_by_comparison_source is
        ' "controller_value" unless a single matching controller is a variable-filter selector.
        Return New JsonObject From {
            {"source_contains_parameter_marker", sourceMarker},
            {"preview_contains_parameter_marker", previewMarker},
            {"variable_filter_selector", parameter.VariableFilter},
            {"suppression_enabled", parameter.AllowSuppressSQL},
            {"enabled_by_parameter", parameter.EnabledByParameter},
            {"enabled_by_comparison_source", enabledByComparisonSource},
            {"enabled_by_expression_configured", Not String.IsNullOrWhiteSpace(parameter.EnabledByExpression)},
            {"advisories", advisories},
            {"execution_tested", False}
        }
    End Function

End Class
