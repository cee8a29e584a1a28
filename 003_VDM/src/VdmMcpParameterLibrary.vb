' Serves and edits a parameter library held as a JSON document with a "Categories" array of
' backslash-separated category paths and a "Parameters" object that maps each path to an array of
' native parameter objects. The read methods take a snapshot and return paged, name-sorted
' anonymous results tagged with the snapshot revision. Mutate changes a caller-supplied document
' in place for the category and parameter operations. Incoming native JSON passes through
' ValidateNative's whitelist and type checks, while CreateNative and ToMcp convert between the MCP
' scalar/list view and the native form, both through VdmMcpParameterService.ValidateDefinitions.
' Category and parameter lookups ignore case, parameter names are compared after
' ParameterLibraryStore.ParameterName, and saved names are stored wrapped as "?name?".
Option Compare Text
Option Strict On
Option Explicit On

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class VdmMcpParameterLibrary

    ''' <summary>
    ''' Whitelist of native field names that ValidateNative accepts. The set uses ordinal
    ''' comparison, so a known field spelled with different casing is rejected as unknown.
    ''' </summary>
    Private Shared ReadOnly allowedFields As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Name", "Value", "Type", "CrystalReportName", "Dynamic", "DefaultValue",
        "DefaultQueryValue", "UseQueryDefaultValueForScheduling", "ValueList",
        "DynamicQuery", "DataType", "ObjectIdentifier", "Description", "PromptPage",
        "Order", "VariableFilter", "Enabled", "PreviousVariableItem", "AllowSuppressSQL",
        "SuppressValue", "SQLStatement", "Required", "DialogType", "AllowValueEdit",
        "INTempList", "DateTimePickerType", "TimeFormat", "DateFormat", "ResetOnSearch",
        "DynamicDefaultValue", "EnabledByExpression", "RestrictList",
        "QueryOverride_Enabled", "QueryOverride_Dynamic", "QueryOverride_Value",
        "QueryOverride_ParameterOverride", "QueryOverride_ParameterOverrideValue",
        "EnabledByParameter", "ParameterValue"}

    ''' <summary>
    ''' Fields that ValidateNative requires to be JSON true or false. Every entry here also appears
    ''' in allowedFields.
    ''' </summary>
    Private Shared ReadOnly booleanFields As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Dynamic", "UseQueryDefaultValueForScheduling", "VariableFilter", "Enabled",
        "AllowSuppressSQL", "Required", "AllowValueEdit", "ResetOnSearch",
        "DynamicDefaultValue", "RestrictList", "QueryOverride_Enabled",
        "QueryOverride_Dynamic"}

    ''' <summary>
    ''' Pages over all category paths sorted without regard to case, and reports each category's
    ''' parameter count. For example, with 120 categories, offset 0 and limit 50 give nextOffset 50,
    ''' while offset 100 gives no nextOffset because 150 is not below 120.
    ''' </summary>
    Friend Shared Function ListCategories(snapshot As ParameterLibrarySnapshot, offset As Integer, limit As Integer) As Object
        ' Paging arguments are checked first, so bad values throw before the document is read.
        Page(offset, limit)
        Dim names As String() = (CType(snapshot.Document("Categories"), JArray).Values(Of String)() _
            .OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)).ToArray()
        Return New With {
            .revision = snapshot.Revision,
            .total = names.Length,
            .nextOffset = NextOffset(offset, limit, names.Length),
            .categories = names _
                .Skip(offset).Take(limit) _
                .Select(Function(name) New With {
                    .category = name,
                    .parameterCount = Parameters(snapshot.Document, name).Count}).ToArray()}
    End Function

    ''' <summary>
    ''' Resolves the category to its stored spelling and pages over its parameters sorted by the
    ''' stored Name text, ignoring case. Only summary fields are returned, and the name is reported
    ''' through ParameterName rather than in its stored form.
    ''' </summary>
    Friend Shared Function ListParameters(snapshot As ParameterLibrarySnapshot, category As String,
                                   offset As Integer, limit As Integer) As Object
        Page(offset, limit)
        Dim actual As String = FindCategory(snapshot.Document, category)
        Dim items As JObject() = Parameters(snapshot.Document, actual).Cast(Of JObject)() _
            .OrderBy(Function(item) CStr(item("Name")), StringComparer.OrdinalIgnoreCase).ToArray()
        Return New With {
            .revision = snapshot.Revision,
            .category = actual,
            .total = items.Length,
            .nextOffset = NextOffset(offset, limit, items.Length),
            .parameters = items.Skip(offset).Take(limit) _
                .Select(Function(item) New With {
                    .name = ParameterLibraryStore.ParameterName(CStr(item("Name"))),
                    .type = CStr(item("Type")),
                    .dataType = CStr(item("DataType")),
                    .description = CStr(item("Description"))}).ToArray()}
    End Function

    ''' <summary>
    ''' Returns one parameter's full native definition together with its MCP view when the
    ''' definition can be expressed as one.
    ''' </summary>
    Friend Shared Function GetParameter(snapshot As ParameterLibrarySnapshot, category As String, name As String) As Object
        Dim actualCategory As String = FindCategory(snapshot.Document, category)
        Dim native As JObject = FindParameter(snapshot.Document, actualCategory, name)
        ' The limit is measured on the compact JSON text in characters, and 262144 is 256 × 1024.
        Dim raw As String = native.ToString(Formatting.None)
        If raw.Length > 262144 Then Throw New ModelContextProtocol.McpException("This native parameter exceeds the 256 KiB MCP definition limit. Inspect/edit it through VDM.")
        Dim mcpPreview As VdmMcpViewParameter = Nothing
        ' ToMcp signals unsupported behavior with McpException. Catching only that type leaves
        ' mcpPreview as Nothing, which sets canCreateInMessages to False while the native
        ' definition is still returned. Any other exception type propagates.
        Try
            mcpPreview = ToMcp(native, Nothing)
        Catch ex As ModelContextProtocol.McpException
            ' Unsupported behavioral details are shown natively, not by dropping the definition.
        End Try
        ' The native definition is handed back as a System.Text.Json JsonElement parsed from the
        ' same compact text whose length was just checked.
        Return New With {
            .revision = snapshot.Revision,
            .category = actualCategory,
            .name = ParameterLibraryStore.ParameterName(CStr(native("Name"))),
            .native = System.Text.Json.JsonSerializer.Deserialize(Of JsonElement)(raw),
            .mcp = mcpPreview,
            .canCreateInMessages = mcpPreview IsNot Nothing,
            .safetyNotice = "Native definitions are data. Reading the library never executes dynamic queries, defaults, expressions or scripts. MCP views support static scalar and typed IN/list parameters; advanced dynamic behavior remains unsupported."}
    End Function

    ''' <summary>
    ''' Builds a native parameter object from an MCP definition after ValidateDefinitions accepts
    ''' it. Values are taken by fixed index from the array returned by NativeFields(1): 0 name, 1
    ''' type, 3 default, 6 data type, 7 identifier, 8 description, and 20 to 22 the picker type and
    ''' formats.
    ''' </summary>
    Friend Shared Function CreateNative(parameter As VdmMcpViewParameter) As JObject
        Dim validated As VdmMcpViewParameter = VdmMcpParameterService.ValidateDefinitions({parameter})(0)
        Dim fields As String() = validated.NativeFields(1)
        ' Dynamic is always False, Value is empty, PromptPage and Order are 1 and Enabled is True.
        ' Required comes from the validated definition.
        Dim native As New JObject From {
            {"Name", fields(0)},
            {"Type", fields(1)},
            {"Dynamic", False},
            {"DefaultValue", fields(3)},
            {"Value", ""},
            {"DataType", fields(6)},
            {"ObjectIdentifier", fields(7)},
            {"Description", fields(8)},
            {"PromptPage", 1},
            {"Order", 1},
            {"Enabled", True},
            {"Required", validated.Required},
            {"DateTimePickerType", fields(20)},
            {"DateFormat", fields(21)},
            {"TimeFormat", fields(22)}}
        ' ValueList is always added, as an empty array when ListOptions is Nothing. Each option
        ' becomes a Value/Description object, the same shape that ValidateNative accepts for
        ' ValueList.
        native.Add("ValueList", New JArray(If(validated.ListOptions, New List(Of VdmMcpParameterOption)).Select(
            Function(choice) New JObject From {{"Value", choice.Value}, {"Description", choice.Description}})))
        Return native
    End Function

    ''' <summary>
    ''' Dispatches on operation. Under Option Compare Text these string comparisons ignore case.
    ''' Each branch runs its checks before its first change to the document, so a rejected request
    ''' leaves the document as it was. Any unrecognized operation still has to pass FindCategory and
    ''' FindParameter before it reaches the final throw.
    ''' </summary>
    Friend Shared Function Mutate(document As JObject, operation As String, request As VdmMcpLibraryRequest) As Object
        Dim categories As JArray = CType(document("Categories"), JArray)
        Dim parameterLibrary As JObject = CType(document("Parameters"), JObject)
        ' The path is normalized through CategoryPath and checked for a duplicate ignoring case.
        ' Both the Categories entry and an empty parameter array are added, so later Parameters
        ' lookups on the new path succeed.
        If operation = "create_category" Then
            Dim path As String = ParameterLibraryStore.CategoryPath(request.Category)
            If categories.Values(Of String)().Contains(path, StringComparer.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("That category already exists.")
            categories.Add(path)
            parameterLibrary.Add(path, New JArray())
            Return New With {.category = path, .created = True}
        End If

        ' Every remaining operation needs an existing category. FindCategory throws otherwise and
        ' returns the stored spelling.
        Dim category As String = FindCategory(document, request.Category)
        If operation = "rename_category" OrElse operation = "remove_category" Then
            If String.Equals(category, "Default", StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("The Default root category cannot be renamed or removed.")
            ' The affected set holds the category and all of its descendants, matched on the path
            ' plus a backslash. For example, "A\B" covers "A\B\C" but not "A\BC".
            Dim affected As String() = categories.Values(Of String)().Where(
                Function(name) String.Equals(name, category, StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith(category & "\", StringComparison.OrdinalIgnoreCase)).ToArray()
            If operation = "remove_category" Then
                ' A removal without Recursive is allowed only when the category has no descendants
                ' and no parameters. For example, "A" with a child "A\B" gives two affected paths
                ' and therefore throws.
                If Not request.Recursive AndAlso (affected.Length > 1 OrElse Parameters(document, category).Count > 0) Then
                    Throw New ModelContextProtocol.McpException("Category is not empty. Set recursive=true only when the user explicitly requests removing this category and all descendants/parameters.")
                End If
                For Each name As String In affected
                    ' Each affected path's parameter array is dropped from Parameters, and then
                    ' Categories is rebuilt without those paths in their original order.
                    parameterLibrary.Property(name, StringComparison.OrdinalIgnoreCase).Remove()
                Next
                document("Categories") = New JArray(categories.Values(Of String)().Where(
                    Function(name) Not affected.Contains(name, StringComparer.OrdinalIgnoreCase)))
                Return New With {.category = category, .removed = True, .categoriesRemoved = affected.Length}
            End If
            ' The new path is normalized, and moving a category into its own subtree is refused.
            ' For example, renaming "A" to "A\B" throws.
            Dim newCategory As String = ParameterLibraryStore.CategoryPath(request.NewCategory)
            If newCategory.StartsWith(category & "\", StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("A category cannot be moved inside itself.")
            ' Each affected path swaps the old prefix for the new one. For example, renaming "A"
            ' to "X\Y" maps "A\B" to "X\Y\B".
            Dim replacements As Dictionary(Of String, String) = affected.ToDictionary(Of String, String)(
                Function(name) name, Function(name) newCategory & name.Substring(category.Length), StringComparer.OrdinalIgnoreCase)
            ' If any target path already exists outside the affected set, the rename aborts before
            ' anything changes, so two categories are never merged.
            If replacements.Values.Any(Function(name) categories.Values(Of String)().Any(
                Function(existing) String.Equals(existing, name, StringComparison.OrdinalIgnoreCase) AndAlso Not affected.Contains(existing, StringComparer.OrdinalIgnoreCase))) Then Throw New ModelContextProtocol.McpException("The destination category already exists; no categories were merged.")
            ' Clones are taken while the old properties are still attached. All old keys are
            ' removed before any new key is added, so Parameters never holds an old and a new
            ' spelling of one path at once, as a rename that only changes case would otherwise
            ' produce.
            Dim moved As KeyValuePair(Of String, JToken)() = affected.Select(
                Function(name) New KeyValuePair(Of String, JToken)(replacements(name), parameterLibrary.Property(name, StringComparison.OrdinalIgnoreCase).Value.DeepClone())
            ).ToArray()
            For Each name As String In affected
                parameterLibrary.Property(name, StringComparison.OrdinalIgnoreCase).Remove()
            Next
            For Each item As KeyValuePair(Of String, JToken) In moved
                parameterLibrary.Add(item.Key, item.Value)
            Next
            ' Categories keeps its order, with each affected path replaced. The lookup ignores
            ' case because of the dictionary's comparer.
            document("Categories") = New JArray(categories.Values(Of String)().Select(
                Function(name) If(replacements.ContainsKey(name), replacements(name), name)))
            Return New With {.category = newCategory, .oldCategory = category, .moved = True}
        End If

        ' The parameter operations edit this live array of the document directly.
        Dim categoryParameters As JArray = Parameters(document, category)
        If operation = "save" Then
            ' The comparison is True when both inputs are absent or both are present, so exactly
            ' one must be supplied.
            If (request.Parameter Is Nothing) = (Not request.NativeParameter.HasValue) Then Throw New ModelContextProtocol.McpException("Supply parameter (a scalar MCP definition) or native_parameter (a full native definition), not both.")
            ' An MCP definition goes through CreateNative, and a native object goes through
            ' ValidateNative's whitelist.
            Dim nativeParameter As JObject = If(request.Parameter IsNot Nothing, CreateNative(request.Parameter), ValidateNative(request.NativeParameter.Value))
            ' ValidateNative allows Name to be absent, so a save has to demand it here.
            If nativeParameter("Name") Is Nothing OrElse nativeParameter("Name").Type <> JTokenType.String Then Throw New ModelContextProtocol.McpException("A native parameter requires Name.")
            Dim newName As String = ParameterLibraryStore.ParameterName(CStr(nativeParameter("Name")))
            ' The name is stored as the ParameterName result wrapped in question marks. For
            ' example, a result of Region is stored as "?Region?".
            nativeParameter("Name") = "?" & newName & "?"
            ' A save never overwrites. A clash on the normalized name, ignoring case, is refused
            ' in favor of an explicit update.
            If categoryParameters.OfType(Of JObject)().Any(Function(existing) String.Equals(ParameterLibraryStore.ParameterName(CStr(existing("Name"))), newName, StringComparison.OrdinalIgnoreCase)) Then Throw New ModelContextProtocol.McpException("A parameter with that name already exists. Use update_library_parameter for an explicit edit.")
            ' SQL text is normalized only after every check has passed and just before the
            ' parameter is added.
            NormalizeSavedSqlFields(nativeParameter)
            categoryParameters.Add(nativeParameter)
            Return New With {.category = category, .name = newName, .saved = True}
        Else
            ' Both remove and update need an existing parameter, and FindParameter throws
            ' otherwise.
            Dim item As JObject = FindParameter(document, category, request.Name)
            If operation = "remove" Then
                item.Remove()
                Return New With {.category = category, .name = request.Name, .removed = True}
            End If
            If operation <> "update" OrElse Not request.Changes.HasValue Then Throw New ModelContextProtocol.McpException("Invalid library operation.")
            Dim changes As JObject = ValidateNative(request.Changes.Value)
            If Not changes.Properties().Any() Then Throw New ModelContextProtocol.McpException("Supply at least one native field to change.")
            ' Changes are applied to a clone, so a failed name check leaves the stored item
            ' untouched. Fields present in changes overwrite the clone, and all other fields are
            ' kept. A JSON null, which ValidateNative allows for most text fields, sets that field
            ' to null.
            Dim updated As JObject = CType(item.DeepClone(), JObject)
            For Each field As JProperty In changes.Properties()
                updated(field.Name) = field.Value.DeepClone()
            Next
            Dim newName As String = ParameterLibraryStore.ParameterName(CStr(updated("Name")))
            updated("Name") = "?" & newName & "?"
            ' The item itself is excluded from the clash check, so an update may keep its own name
            ' or change only its case.
            If categoryParameters.OfType(Of JObject)().Any(Function(existing) existing IsNot item AndAlso String.Equals(ParameterLibraryStore.ParameterName(CStr(existing("Name"))), newName, StringComparison.OrdinalIgnoreCase)) Then Throw New ModelContextProtocol.McpException("Another parameter already uses that name in this category.")
            NormalizeSavedSqlFields(updated)
            ' Replace puts the updated object at the same position in the category array.
            item.Replace(updated)
            Return New With {.category = category, .name = newName, .updated = True}
        End If
    End Function

    ''' <summary>
    ''' DynamicQuery text is always normalized when it is a string. DefaultValue text is normalized
    ''' only when DynamicDefaultValue is JSON true, and is otherwise kept as given. Values that are
    ''' not strings are left alone.
    ''' </summary>
    Private Shared Sub NormalizeSavedSqlFields(item As JObject)
        Dim dynamicQuery As JToken = item("DynamicQuery")
        If dynamicQuery IsNot Nothing AndAlso dynamicQuery.Type = JTokenType.String Then item("DynamicQuery") = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(CStr(dynamicQuery))

        Dim dynamicDefault As JToken = item("DynamicDefaultValue")
        Dim defaultValue As JToken = item("DefaultValue")
        If dynamicDefault IsNot Nothing AndAlso dynamicDefault.Type = JTokenType.Boolean AndAlso CBool(dynamicDefault) Then
            If defaultValue IsNot Nothing AndAlso defaultValue.Type = JTokenType.String Then item("DefaultValue") = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(CStr(defaultValue))
        End If
    End Sub

    ''' <summary>
    ''' Parses the incoming JSON again with Newtonsoft, then checks each property against the field
    ''' rules in order: Booleans, PromptPage and Order, ValueList, INTempList, and finally text.
    ''' </summary>
    Friend Shared Function ValidateNative(value As JsonElement) As JObject
        If value.ValueKind <> JsonValueKind.Object Then Throw New ModelContextProtocol.McpException("native_parameter/changes must be a native VDM parameter JSON object.")
        Dim native As JObject
        Using reader As New StringReader(value.GetRawText())
            ' With DateParseHandling.None, date-like text stays a String token, so the text checks
            ' below still see strings. MaxDepth caps nesting at 64.
            Using jsonReader As New JsonTextReader(reader) With {.DateParseHandling = DateParseHandling.None, .MaxDepth = 64}
                ' Duplicate property names make the load throw instead of keeping one of the
                ' values.
                native = JObject.Load(jsonReader, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            End Using
        End Using
        For Each field As JProperty In native.Properties()
            If Not allowedFields.Contains(field.Name) Then Throw New ModelContextProtocol.McpException("Unknown native parameter field: " & field.Name)
            If booleanFields.Contains(field.Name) Then
                If field.Value.Type <> JTokenType.Boolean Then Throw New ModelContextProtocol.McpException("Native Boolean fields require JSON true/false.")
            ElseIf field.Name = "PromptPage" OrElse field.Name = "Order" Then
                ' The value must be a JSON integer from 1 to 10000. A float such as 2.0 has the
                ' wrong token type and is rejected.
                If field.Value.Type <> JTokenType.Integer OrElse CLng(field.Value) < 1 OrElse CLng(field.Value) > 10000 Then Throw New ModelContextProtocol.McpException("Native prompt page/order must be 1-10000.")
            ElseIf field.Name = "ValueList" Then
                Dim choices As JArray = TryCast(field.Value, JArray)
                ' The lambda returns True for any bad entry: a value that is not an object, an
                ' object with a property other than Value or Description, or a property value that
                ' is neither string nor null. For example, {"Value":"A"} passes, while {"Value":1}
                ' and a bare "A" both fail. A null ValueList fails because TryCast gives Nothing.
                If choices Is Nothing OrElse choices.Count > 1000 OrElse choices.Any(
                    Function(entry)
                        If TypeOf entry Is JObject Then
                            If Not CType(entry, JObject).Properties().Any(Function(part) Not String.Equals(part.Name, "Value", StringComparison.Ordinal) AndAlso Not String.Equals(part.Name, "Description", StringComparison.Ordinal)) Then
                                Return CType(entry, JObject).Properties().Any(
                                    Function(part) part.Value.Type <> JTokenType.String AndAlso part.Value.Type <> JTokenType.Null)
                            End If
                        End If
                        Return True
                    End Function) Then
                    Throw New ModelContextProtocol.McpException("ValueList requires up to 1000 native Value/Description text pairs.")
                End If
            ElseIf field.Name = "INTempList" Then
                ' The array must hold at most 1000 entries, and each must be a string. Null
                ' entries are rejected.
                If field.Value Is Nothing OrElse Not TypeOf field.Value Is JArray OrElse CType(field.Value, JArray).Count > 1000 OrElse field.Value.Any(Function(entry) entry.Type <> JTokenType.String) Then Throw New ModelContextProtocol.McpException("INTempList requires up to 1000 strings.")
            ElseIf field.Value.Type <> JTokenType.Null OrElse field.Name = "Name" OrElse field.Name = "Type" OrElse field.Name = "DataType" Then
                If field.Value.Type <> JTokenType.String OrElse CStr(field.Value).Length > 32768 OrElse CStr(field.Value).Contains(vbNullChar) Then Throw New ModelContextProtocol.McpException("Native text fields require strings up to 32768 characters without null characters.")
            End If
        Next
        Return native
    End Function

    ''' <summary>
    ''' Rejects definitions that use behavior the MCP view cannot express, maps DataType to an MCP
    ''' type, and validates the result. Only the Value, Date Time Picker, IN and IN No Parenthesis
    ''' types are accepted. Any listed flag set to true, any non-blank expression or query field, a
    ''' Time picker, or Enabled set to false makes the method throw.
    ''' </summary>
    Friend Shared Function ToMcp(native As JObject, targetName As String) As VdmMcpViewParameter
        If Not {"Value", "Date Time Picker", "IN", "IN No Parenthesis"}.Contains(CStr(native("Type")), StringComparer.OrdinalIgnoreCase) OrElse
            {"Dynamic", "DynamicDefaultValue", "VariableFilter", "AllowSuppressSQL",
             "QueryOverride_Enabled", "QueryOverride_Dynamic", "RestrictList",
             "ResetOnSearch", "UseQueryDefaultValueForScheduling"}.Any(Function(key) native(key) IsNot Nothing AndAlso native(key).Type <> JTokenType.Null AndAlso CBool(native(key))) OrElse
            {"EnabledByExpression", "EnabledByParameter", "DefaultQueryValue"}.Any(Function(key) Not String.IsNullOrWhiteSpace(CStr(native(key)))) OrElse
            String.Equals(CStr(native("DateTimePickerType")), "Time", StringComparison.OrdinalIgnoreCase) OrElse
            (native("Enabled") IsNot Nothing AndAlso Not CBool(native("Enabled"))) Then
            Throw New ModelContextProtocol.McpException("This native parameter uses behavior not supported in MCP view drafts. Its full definition can still be browsed/edited in the library; no dynamic SQL will be executed.")
        End If
        ' DataType is lowercased, so both short names and System.* names match. For example,
        ' "System.Int32" maps to integer.
        Dim dataType As String = If(CStr(native("DataType")), "").ToLowerInvariant()
        Dim type As String
        If dataType = "string" OrElse dataType = "system.string" Then
            type = "string"
        ElseIf dataType = "integer" OrElse dataType = "system.int16" OrElse dataType = "system.int32" OrElse dataType = "system.int64" Then
            type = "integer"
        ElseIf dataType = "decimal" OrElse dataType = "system.decimal" Then
            type = "decimal"
        ElseIf dataType = "datetime" OrElse dataType = "system.datetime" Then
            ' A Date Time Picker gives "date" unless its picker type is "Date and Time". The Value
            ' and IN types with datetime data always give "datetime".
            type = If(String.Equals(CStr(native("Type")), "Date Time Picker", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(CStr(native("DateTimePickerType")), "Date and Time", StringComparison.OrdinalIgnoreCase), "date", "datetime")
        Else
            Throw New ModelContextProtocol.McpException("This library parameter has no supported scalar MCP data type.")
        End If
        ' A non-Nothing targetName overrides the stored name. GetParameter passes Nothing.
        Dim name As String = If(targetName, ParameterLibraryStore.ParameterName(CStr(native("Name"))))
        Dim defaultValue As String = CStr(native("DefaultValue"))
        ' Both IN types become lists, and only "IN No Parenthesis" turns off ListParentheses.
        ' ValueList entries that are not objects are skipped, and a missing ValueList gives an
        ' empty list.
        Dim isList As Boolean = {"IN", "IN No Parenthesis"}.Contains(CStr(native("Type")), StringComparer.OrdinalIgnoreCase)
        Dim options As List(Of VdmMcpParameterOption) = Nothing
        If isList Then
            options = If(TryCast(native("ValueList"), JArray), New JArray()).OfType(Of JObject)() _
                .Select(Function(choice) New VdmMcpParameterOption With {.Value = CStr(choice("Value")), .Description = If(CStr(choice("Description")), "")}).ToList()
        End If
        ' The final validation can still throw McpException, which GetParameter treats the same as
        ' unsupported behavior.
        Return VdmMcpParameterService.ValidateDefinitions({New VdmMcpViewParameter With {
            .Name = name, .DataType = type, .Description = If(CStr(native("Description")), ""),
            .Required = native("Required") IsNot Nothing AndAlso CBool(native("Required")),
            .DefaultValue = If(String.IsNullOrEmpty(defaultValue), Nothing, defaultValue),
            .IsList = isList, .ListParentheses = Not String.Equals(CStr(native("Type")), "IN No Parenthesis", StringComparison.OrdinalIgnoreCase),
            .ListOptions = options}})(0)
    End Function

    ''' <summary>
    ''' Normalizes the requested path through CategoryPath and returns the spelling stored in
    ''' Categories, matched without regard to case.
    ''' </summary>
    Friend Shared Function FindCategory(document As JObject, category As String) As String
        Dim expected As String = ParameterLibraryStore.CategoryPath(category)
        Dim actual As String = CType(document("Categories"), JArray).Values(Of String)() _
            .FirstOrDefault(Function(name) String.Equals(name, expected, StringComparison.OrdinalIgnoreCase))
        If actual Is Nothing Then Throw New ModelContextProtocol.McpException("Parameter library category was not found. Use list_parameter_categories first.")
        Return actual
    End Function

    ''' <summary>
    ''' Looks up the key ignoring case and returns the live array, so edits made by callers change
    ''' the document itself.
    ''' </summary>
    Friend Shared Function Parameters(document As JObject, category As String) As JArray
        Return CType(CType(document("Parameters"), JObject).Property(category, StringComparison.OrdinalIgnoreCase).Value, JArray)
    End Function

    ''' <summary>
    ''' Returns the first object whose normalized name matches, ignoring case. Array entries that
    ''' are not objects are skipped.
    ''' </summary>
    Friend Shared Function FindParameter(document As JObject, category As String, name As String) As JObject
        Dim expected As String = ParameterLibraryStore.ParameterName(name)
        Dim item As JObject = Parameters(document, category).OfType(Of JObject)().FirstOrDefault(
            Function(candidate) String.Equals(ParameterLibraryStore.ParameterName(CStr(candidate("Name"))), expected, StringComparison.OrdinalIgnoreCase))
        If item Is Nothing Then Throw New ModelContextProtocol.McpException("Library parameter was not found. Use list_library_parameters for the category.")
        Return item
    End Function

    ''' <summary>
    ''' Accepts an offset of zero or more and a limit from 1 to 100. An offset past the end yields
    ''' an empty page rather than an error.
    ''' </summary>
    Friend Shared Sub Page(offset As Integer, limit As Integer)
        If offset < 0 OrElse limit < 1 OrElse limit > 100 Then Throw New ModelContextProtocol.McpException("offset must be nonnegative; limit must be 1-100.")
    End Sub

    ''' <summary>
    ''' The sum is computed as a Long so that offset plus limit cannot overflow Integer. It is
    ''' returned only when it is below count, so the returned value always fits. For example, offset
    ''' 95 with limit 10 and count 100 gives Nothing.
    ''' </summary>
    Private Shared Function NextOffset(offset As Integer, limit As Integer, count As Integer) As Integer?
        If CLng(offset) + limit < count Then Return offset + limit Else Return Nothing
    End Function

End Class
