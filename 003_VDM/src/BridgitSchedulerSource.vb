' Loads a saved scheduler view and turns its parameters into execution records whose values can be
' bound from JSON input. Read keeps only the view's top-level lines and collects its raw parameter
' definitions and variable-filter texts. It also requires an Advanced Query that uses the default
' ";;" splitter. ExecutionParameters converts each saved definition into a "!!Parameter!!" record
' by inserting an empty value field. SetParameters then fills that value field, and
' DescribeParameters and ParameterApplies read the records back. Definition checks the field
' layout on every one of these paths, and ValidateDefinitionSql sends any SQL embedded in the
' saved definitions to a caller-supplied validator.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one loaded source view; Read builds it, and the shared members below work on records
''' derived from it.
''' </summary>
Friend NotInheritable Class BridgitSchedulerSource

    Friend Property Document As VdmMcpNativeViewDocument
    ''' <summary>
    ''' Each entry is a saved parameter definition with the leading empty field and the "Parameter"
    ''' tag dropped, so index 0 is the name; Read accepts only 34-field entries.
    ''' </summary>
    Friend Property Queries As New List(Of VdmMcpViewQuery)
    Friend Property Parameters As New List(Of String())
    ''' <summary>
    ''' Starts with "Details"; Read appends one name for each recognised section the view contains.
    ''' </summary>
    Friend Property Components As New List(Of String) From {"Details"}
    ''' <summary>
    ''' Keys are matched ordinally, so filter names are case-sensitive.
    ''' </summary>
    Friend Property VariableFilters As New Dictionary(Of String, String)(StringComparer.Ordinal)

    ''' <summary>
    ''' The caller's connection is approved before the file is resolved, and every connection the
    ''' view refers to is approved after it is parsed; an exception from approve aborts the load.
    ''' </summary>
    Friend Shared Function Read(root As String, name As String, connectionId As String, approve As Action(Of String)) As BridgitSchedulerSource
        approve(connectionId)
        Dim source = VdmMcpSchedulerFiles.Resolve(root, name, ".vdm")
        Dim dataModel = BridgitSchedulerNativeView.Read(Path.GetDirectoryName(source), connectionId, Path.GetFileName(source))
        For Each connection In dataModel.ConnectionIds
            approve(connection)
        Next

        Dim result As New BridgitSchedulerSource With {.Document = dataModel}
        Dim baseLines As New List(Of String)
        Dim closingLine As String = Nothing
        ' Nested sections are skipped wholesale. For example, the line "!!StartChartInfo!!" splits
        ' into {"", "StartChartInfo", ""}, so every line up to "!!EndChartInfo!!" is ignored.
        ' Under Option Compare Text, that closing match is case-insensitive.
        For Each line In dataModel.Lines
            If closingLine IsNot Nothing Then
                If line = closingLine Then closingLine = Nothing
                Continue For
            End If

            Dim fields = line.Split({"!!"}, StringSplitOptions.None)
            ' Lines without at least two "!!" delimiters never reach baseLines.
            If fields.Length < 3 Then Continue For

            ' StartsWith is ordinal here, so only "Start" with that exact case opens a skipped
            ' section; Substring(5) drops the "Start" prefix.
            If fields(1).StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2) = "" Then
                closingLine = "!!End" & fields(1).Substring(5) & "!!"
            Else
                baseLines.Add(line)
                If fields(1) = "Parameter" Then result.Parameters.Add(fields.Skip(2).ToArray)
                ' Dictionary.Add throws if two filters share a name, and stored texts have their
                ' "<br/>" markers turned back into CRLF.
                If fields(1) = "VariableFilter" AndAlso fields.Length = 4 Then result.VariableFilters.Add(fields(2), fields(3).Replace("<br/>", vbCrLf))
            End If
        Next

        ' The comparison is case-insensitive under Option Compare Text.
        If VdmMcpSchedulerDocument.Value(baseLines, "UseAdvancedQuery") <> "True" Then
            Throw New ModelContextProtocol.McpException("This first job-authoring pass needs a saved Advanced Query view. Native structured/View-of-Views sources remain available through VDM's existing scheduler setup.")
        End If
        Dim splitter = VdmMcpSchedulerDocument.Value(baseLines, "MultiQuerySplitter")
        If splitter <> "" AndAlso splitter <> ";;" Then
            Throw New ModelContextProtocol.McpException("Custom multi-query delimiters require native scheduler review; the source was not rewritten.")
        End If
        result.Queries = VdmMcpViewQuery.Parse(connectionId, VdmMcpSchedulerDocument.Value(baseLines, "AdvancedDetails").Replace("<br/>", vbCrLf), Nothing, False)
        ' The count limit is checked before any definition is parsed.
        If result.Parameters.Count > 100 Then Throw New ModelContextProtocol.McpException("Use at most 100 native parameters per source view.")
        For Each parameter As String() In result.Parameters
            Definition(parameter)
        Next
        ' Duplicates are compared case-insensitively on the raw name field, before the "?"
        ' wrappers are trimmed.
        If result.Parameters.Select(Function(fields) fields(0)).Distinct(StringComparer.OrdinalIgnoreCase).Count <> result.Parameters.Count Then Throw New ModelContextProtocol.McpException("The saved view has duplicate parameter names.")

        For Each component In {("FinishedReport", "StartFinishedReport"), ("Chart", "StartChartInfo"), ("Pivot", "StartPivotInfo"), ("Summary", "StartSummaryInfo")}
            If dataModel.Sections.Contains(component.Item2) Then result.Components.Add(component.Item1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Saved definitions have 34 fields. Execution records have 35 because ExecutionParameters
    ''' inserts the value at index 20. That insertion shifts the later Boolean positions by one,
    ''' which offset corrects, while indexes below 20 stay put.
    ''' </summary>
    Friend Shared Function Definition(fields As String(), Optional execution As Boolean = False) As BridgitSchedulerParameter
        If fields Is Nothing OrElse (Not execution AndAlso fields.Length <> 34) OrElse (execution AndAlso fields.Length <> 34 AndAlso fields.Length <> 35) Then Throw New ModelContextProtocol.McpException("Unsupported native parameter layout; no fields were dropped.")
        ' Enumerable.Contains uses the default ordinal comparer, so kind and type names must match
        ' exactly in case.
        If Not {"IN", "IN No Parenthesis", "Combobox", "Date Time Picker", "Value", "Open Dialog"}.Contains(fields(1)) OrElse Not {"None", "String", "DateTime", "Decimal", "Integer"}.Contains(fields(6)) Then Throw New ModelContextProtocol.McpException("Unsupported native parameter kind/data type.")
        Dim required As Boolean
        If Not Boolean.TryParse(fields(16), required) Then Throw New ModelContextProtocol.McpException("Invalid native parameter required setting.")
        Dim offset = If(execution, 1, 0)
        For Each index In {2, 11, 12, 13, 24 + offset, 25 + offset, 27 + offset, 28 + offset, 29 + offset}
            Dim flag As Boolean
            If Not Boolean.TryParse(fields(index), flag) Then Throw New ModelContextProtocol.McpException("A native parameter has an unsupported Boolean layout; its definition was not replaced.")
        Next
        ' The name loses its "?" wrappers, so "?Region?" becomes "Region".
        Return New BridgitSchedulerParameter With {.Name = fields(0).Trim("?"c), .DataType = fields(6), .Required = required}
    End Function

    Friend Shared Function ExecutionParameters(source As BridgitSchedulerSource) As IEnumerable(Of String)
        ' For example, a 34-field definition becomes its first 20 fields, an empty value and the
        ' remaining 14, prefixed with "!!Parameter!!". The new record therefore reports
        ' value_configured as false.
        Return source.Parameters.Select(Function(fields) "!!Parameter!!" & String.Join("!!", fields.Take(20).Concat({""}).Concat(fields.Skip(20))))
    End Function

    ''' <summary>
    ''' A Nothing dictionary changes nothing. Each key is matched to a record case-insensitively
    ''' after trimming "?". Records for earlier keys stay updated if a later key throws.
    ''' </summary>
    Friend Shared Sub SetParameters(records As List(Of String), values As Dictionary(Of String, JsonElement), source As BridgitSchedulerSource)
        If values Is Nothing Then Return
        For Each item In values
            Dim name = item.Key.Trim("?"c)
            Dim index = records.FindIndex(Function(line) line.StartsWith("!!Parameter!!?" & name & "?!!", StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New ModelContextProtocol.McpException("Choose an actual execution parameter name from its metadata.")
            Dim fields = records(index).Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None)
            ' The execution layout is confirmed before any field index below is trusted.
            Definition(fields, True)

            Dim value = item.Value
            Dim mode = "literal"
            ' An object must be exactly {mode, value}; any other JSON shape is bound as a literal.
            If value.ValueKind = JsonValueKind.Object Then
                If value.EnumerateObject().Count <> 2 OrElse Not value.TryGetProperty("mode", Nothing) OrElse Not value.TryGetProperty("value", Nothing) Then Throw New ModelContextProtocol.McpException("Parameter inputs require mode and value only.")
                mode = value.GetProperty("mode").GetString()
                value = value.GetProperty("value")
            End If

            Dim boundValue As String
            Select Case mode
                Case "saved_default"
                    If value.ValueKind <> JsonValueKind.Null Then Throw New ModelContextProtocol.McpException("saved_default takes value=null; the definition remains local.")
                    ' The default comes from the saved definition (index 3), not from the
                    ' execution record. Single throws if no definition, or more than one, matches
                    ' the trimmed name.
                    Dim defaultDefinition = source.Parameters.Single(Function(candidate) candidate(0).Trim("?"c).Equals(name, StringComparison.OrdinalIgnoreCase))
                    If defaultDefinition(25) = "True" Then Throw New ModelContextProtocol.McpException("This default is SQL; setup never executes it. Supply another value or use local input.")
                    If fields(12) = "True" Then
                        If Not source.VariableFilters.TryGetValue(defaultDefinition(3), boundValue) Then Throw New ModelContextProtocol.McpException("The saved default is not a named variable-filter choice.")
                    ElseIf {"IN", "IN No Parenthesis"}.Contains(fields(1)) Then
                        ' Each comma-separated part is formatted separately, so "1,2" on an
                        ' Integer IN parameter becomes "(1,2)". With a quote character of ' on a
                        ' String parameter, "a,b" becomes "('a','b')".
                        Dim items = String.Join(",", defaultDefinition(3).Split(","c).Select(Function(part) Scalar(part, fields)))
                        boundValue = If(fields(1) = "IN", "(" & items & ")", items)
                    Else
                        boundValue = Scalar(defaultDefinition(3), fields)
                    End If
                Case "reserved"
                    If value.ValueKind <> JsonValueKind.String Then Throw New ModelContextProtocol.McpException("Native reserved rules require a string token.")
                    boundValue = value.GetString()
                    ' Each reserved pattern must match the whole token, ignoring case; the token
                    ' is stored as text and not evaluated.
                    If Not New GlobalVars.NonRangedReservedWords().ReservedWords.Any(Function(pattern) Regex.IsMatch(boundValue, "\A(?:" & pattern & ")\z", RegexOptions.IgnoreCase)) Then Throw New ModelContextProtocol.McpException("Use an exact native reserved token from the scheduler context; it is saved without evaluating today's date.")
                Case "native_local"
                    ' Host-supplied local selections skip Scalar formatting but still pass the
                    ' round-trip and SQL checks below.
                    If value.ValueKind <> JsonValueKind.String Then Throw New ModelContextProtocol.McpException("Native local selections must be copied by the host, never inferred by the model.")
                    boundValue = value.GetString()
                Case "literal"
                    ' A null literal clears the stored value.
                    If value.ValueKind = JsonValueKind.Null Then
                        boundValue = ""
                    ElseIf {"IN", "IN No Parenthesis"}.Contains(fields(1)) Then
                        If value.ValueKind <> JsonValueKind.Array OrElse value.GetArrayLength() < 1 OrElse value.GetArrayLength() > 1000 Then Throw New ModelContextProtocol.McpException("IN parameters require a nonempty JSON array, up to 1000 explicit values.")
                        ' Each array element must be a JSON scalar and is formatted for the
                        ' parameter's declared type before joining.
                        Dim listValues = String.Join(",", value.EnumerateArray().Select(Function(element) Scalar(JsonScalar(element), fields)))
                        boundValue = If(fields(1) = "IN", "(" & listValues & ")", listValues)
                    ElseIf fields(12) = "True" Then
                        ' Here the input names a variable filter, and the filter's stored text
                        ' becomes the bound value.
                        Dim selectionName = JsonScalar(value)
                        If Not source.VariableFilters.TryGetValue(selectionName, boundValue) Then Throw New ModelContextProtocol.McpException("Select a named variable-filter definition from the source metadata.")
                    Else
                        boundValue = Scalar(JsonScalar(value), fields)
                    End If
                Case Else
                    Throw New ModelContextProtocol.McpException("Use literal, reserved or saved_default. Local native input is host-only.")
            End Select

            ' Records are single lines split on "!!", so CR, LF, NUL, the delimiter or a trailing
            ' "!" would corrupt the record when it is read back.
            If boundValue.Length > 16384 OrElse boundValue.Contains("!!") OrElse boundValue.EndsWith("!", StringComparison.Ordinal) OrElse boundValue.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New ModelContextProtocol.McpException("This input cannot round-trip through the native execution format.")
            ' The record is rewritten only after the SQL check passes, so a rejected value leaves
            ' that record unchanged.
            fields(20) = boundValue
            ValidateParameterValue(fields)
            records(index) = "!!Parameter!!" & String.Join("!!", fields)
        Next
    End Sub

    ''' <summary>
    ''' Strings are taken unquoted; numbers keep their raw JSON text, so 1.50 stays "1.50".
    ''' </summary>
    Private Shared Function JsonScalar(value As JsonElement) As String
        If {JsonValueKind.String, JsonValueKind.Number, JsonValueKind.True, JsonValueKind.False}.Contains(value.ValueKind) = False Then Throw New ModelContextProtocol.McpException("Use a typed scalar value or the declared list input.")
        Return If(value.ValueKind = JsonValueKind.String, value.GetString(), value.ToString())
    End Function

    ''' <summary>
    ''' Index 6 is the declared type and index 7 the quote character, and an empty input returns ""
    ''' unquoted. Integers are normalised, so "+007" becomes "7". Decimals accept thousands
    ''' separators, so "1,234.50" becomes "1234.50".
    ''' </summary>
    Private Shared Function Scalar(value As String, fields As String()) As String
        If String.IsNullOrEmpty(value) Then Return ""
        If fields(6) = "Integer" Then
            Dim number As Long
            If Not Long.TryParse(value, Globalization.NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then Throw New ModelContextProtocol.McpException("An Integer parameter needs an integer value.")
            Return number.ToString(CultureInfo.InvariantCulture)
        End If
        If fields(6) = "Decimal" Then
            Dim number As Decimal
            If Not Decimal.TryParse(value, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Throw New ModelContextProtocol.McpException("A Decimal parameter needs a decimal value.")
            Return number.ToString(CultureInfo.InvariantCulture)
        End If
        If fields(6) = "DateTime" Then
            Dim instant As Date
            If Not Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, instant) Then Throw New ModelContextProtocol.McpException("Use an unambiguous date/time or an explicit native reserved rule.")
            ' The date format comes from execution fields 21 to 23. "Time" uses 23 alone.
            ' Otherwise 22 is used, or "yyyy-MM-dd" when 22 is empty, with " " and 23 appended for
            ' "Date and Time".
            Dim format = If(fields(21) = "Time", fields(23), If(fields(22) = "", "yyyy-MM-dd", fields(22)) & If(fields(21) = "Date and Time", " " & fields(23), ""))
            value = instant.ToString(format, CultureInfo.InvariantCulture)
        End If
        ' Quote characters inside the value are doubled, so with ' as the quote, it's becomes
        ' 'it''s'. A "None" type or an empty quote setting returns the value bare.
        Return If(fields(6) = "None" OrElse fields(7) = "", value, fields(7) & value.Replace(fields(7), fields(7) & fields(7)) & fields(7))
    End Function

    Friend Shared Sub ValidateParameterValue(fields As String())
        Definition(fields, True)
        ' A non-empty value is placed after "SELECT " and must pass the read-only check of
        ' ReportBuilderSqlSafetyService.
        If fields(20) <> "" AndAlso Not ReportBuilderSqlSafetyService.IsReadOnlySelectSql("SELECT " & fields(20)) Then Throw New ModelContextProtocol.McpException("A native parameter value or fragment contains a database-changing command.")
    End Sub

    ''' <summary>
    ''' Without a controlling parameter (index 17), the enabled flag at index 11 decides. A
    ''' controller name that matches no record counts as applying.
    ''' </summary>
    Friend Shared Function ParameterApplies(records As List(Of String), fields As String()) As Boolean
        If fields(17) = "" Then Return fields(11) = "True"
        Dim controller = records.FirstOrDefault(Function(line) line.StartsWith("!!Parameter!!?" & fields(17).Trim("?"c) & "?!!", StringComparison.OrdinalIgnoreCase))
        If controller Is Nothing Then Return True
        Dim controllerFields = controller.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None)
        Dim controllingValue = controllerFields(20)
        ' Every quote character is stripped from the controller's value unless it is a variable
        ' filter or untyped. For example, "'Yes'" becomes "Yes", which then equals "yes" at index
        ' 18 under Option Compare Text.
        If controllerFields(12) <> "True" AndAlso controllerFields(6) <> "None" AndAlso controllerFields(7) <> "" Then controllingValue = controllingValue.Replace(controllerFields(7), "")
        Return controllingValue = fields(18)
    End Function

    Friend Shared Function DescribeParameters(records As List(Of String)) As Object()
        ' Only execution records are accepted, because Definition is called in execution mode and
        ' rejects a bare 34-field saved definition.
        Return records.Where(Function(line) line.StartsWith("!!Parameter!!", StringComparison.Ordinal)).Select(Function(line) As Object
                                                                                                                       Dim fields = line.Substring("!!Parameter!!".Length).Split({"!!"}, StringSplitOptions.None)
                                                                                                                       Dim parameter = Definition(fields, True)
                                                                                                                       Return New With {.name = parameter.Name, .native_type = parameter.DataType, .kind = fields(1), .required = parameter.Required, .value_configured = fields(20) <> "", .dynamic = fields(2) = "True", .variable_filter = fields(12) = "True", .enabled_by_parameter = fields(17), .applies = ParameterApplies(records, fields), .prompt_page = fields(9)}
                                                                                                                   End Function).ToArray
    End Function

    ''' <summary>
    ''' Walks the saved 34-field definitions and variable filters. Each SQL text has "&lt;br/&gt;"
    ''' restored, gets a "SELECT 1 " prefix when it is a fragment, and is passed through
    ''' VdmMcpParameterService.Rewrite with a callback that yields "NULL" for every name before
    ''' reaching validate. Blank texts are skipped.
    ''' </summary>
    Friend Sub ValidateDefinitionSql(connection As String, validate As Action(Of String, String))
        Dim catalog = Sub(text As String, fragment As Boolean)
                          If String.IsNullOrWhiteSpace(text) Then Return
                          validate(connection, VdmMcpParameterService.Rewrite((If(fragment, "SELECT 1 ", "") & text.Replace("<br/>", vbCrLf)), Function(name As String) "NULL"))
                      End Sub
        For Each fields In Parameters
            ' Text at index 5 is checked only when the dynamic flag at 2 is set, and the default
            ' at 3 only when flag 25 is set. Index 26 is always checked, 14 is checked as a
            ' fragment under flag 13, and 30 only when 28 and 29 are both set.
            If fields(2) = "True" Then catalog(fields(5), False)
            If fields(25) = "True" Then catalog(fields(3), False)
            catalog(fields(26), False)
            If fields(13) = "True" Then catalog(fields(14), True)
            If fields(28) = "True" AndAlso fields(29) = "True" Then catalog(fields(30), False)
        Next
        For Each selection In VariableFilters.Values
            catalog(selection, True)
        Next
    End Sub
End Class

''' <summary>
''' Carries the trimmed name, declared type and required flag that Definition returns after
''' validating a layout.
''' </summary>
Friend NotInheritable Class BridgitSchedulerParameter
    Friend Property Name As String
    Friend Property DataType As String
    Friend Property Required As Boolean
End Class
