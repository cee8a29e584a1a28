' Reads a saved view file into a scheduler source, then edits and checks the parameter records of
' a scheduled job built from it. Read filters the view's lines and accepts only Advanced Query
' views. Definition is the single gate that turns a raw '!!'-separated parameter record into a
' typed parameter, and reading, editing, validating and describing all go through it.
' ExecutionParameters converts view parameter records into the job layout, whose index 20 holds
' the value. SetParameters writes that slot from JSON, ValidateParameterValue re-checks it and
' DescribeParameters reports it. Option Compare Text makes every string = and Select Case here
' case-insensitive, while Contains, StartsWith and Distinct follow their own comparers.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports ModelContextProtocol

''' <summary>
''' Outcome record of a scheduler draft check; Issues holds arbitrary objects, Warnings holds text,
''' and the SqlExecuted, EmailSent and Scheduled flags start False.
''' </summary>
Friend NotInheritable Class VdmMcpSchedulerValidation
    Public Property JobId As String
    Public Property ExpectedRevision As String
    Public Property ReadyToSave As Boolean
    Public Property NeedsInput As Boolean
    Public Property Issues As New List(Of Object)
    Public Property Warnings As New List(Of String)
    Public Property SqlExecuted As Boolean = False
    Public Property EmailSent As Boolean = False
    Public Property Scheduled As Boolean = False
End Class

''' <summary>
''' Parsed view used as a scheduled job's source: its document, parsed queries, parameter records
''' each starting at the name field, and the output components, which always begin with Details.
''' </summary>
Friend NotInheritable Class VdmMcpSchedulerSource
    Friend Property Document As VdmMcpNativeViewDocument
    Friend Property Queries As List(Of VdmMcpViewQuery)
    Friend Property Parameters As New List(Of String())
    Friend Property Components As New List(Of String) From {"Details"}

    Friend Shared Function Read(root As String, name As String, connectionId As String, approve As Action(Of String)) As VdmMcpSchedulerSource
        ' The primary connection is approved before the file is resolved, and each connection the
        ' document depends on is approved after reading, so an exception from approve ends the
        ' read before any parsing.
        approve(connectionId)
        Dim viewPath = VdmMcpSchedulerFiles.Resolve(root, name, ".vdm")
        Dim document = VdmMcpNativeViewDocument.Read(Path.GetDirectoryName(viewPath), connectionId, Path.GetFileName(viewPath))
        For Each dependency In document.ConnectionIds
            approve(dependency)
        Next
        Dim result As New VdmMcpSchedulerSource With {.Document = document}
        Dim records As New List(Of String)
        Dim stopLine As String = Nothing
        ' A line !!StartX!! opens a block that is skipped up to and including !!EndX!!; for
        ' example !!StartChartInfo!! splits into empty, StartChartInfo, empty and sets stopLine to
        ' !!EndChartInfo!!. The start test is case-sensitive but the end match is not.
        For Each line In document.Lines
            If stopLine IsNot Nothing Then
                If line = stopLine Then stopLine = Nothing
                Continue For
            End If
            Dim fields = line.Split(New String() {"!!"}, StringSplitOptions.None)
            ' Lines with fewer than three fields are kept neither as records nor as parameters.
            If fields.Length < 3 Then Continue For
            If fields(1).StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2) = "" Then
                stopLine = "!!End" & fields(1).Substring(5) & "!!"
                Continue For
            End If
            records.Add(line)
            ' A line !!Parameter!!?Id?!!Value!!False... splits into empty, Parameter, ?Id?, Value,
            ' False...; skipping two puts the name at index 0, the layout Definition expects.
            If fields(1) = "Parameter" Then result.Parameters.Add(fields.Skip(2).ToArray())
        Next
        If VdmMcpSchedulerDocument.Value(records, "UseAdvancedQuery") <> "True" Then Throw New McpException("This milestone supports saved Advanced Query views. Form/query-builder and View-of-Views execution definitions are unavailable here.")
        Dim splitter = VdmMcpSchedulerDocument.Value(records, "MultiQuerySplitter")
        If splitter <> "" AndAlso splitter <> ";;" Then Throw New McpException("Custom multi-query delimiters are unavailable in scheduler MCP drafts.")
        ' The stored SQL encodes line breaks as <br/>, so they are restored before the text is
        ' split into queries.
        Dim sql = VdmMcpSchedulerDocument.Value(records, "AdvancedDetails").Replace("<br/>", vbCrLf)
        result.Queries = VdmMcpViewQuery.Parse(connectionId, sql, Nothing, False)
        If document.Sections.Contains("McpQueryView") Then document.ReadDesignQuery(connectionId)
        ' The count limit is checked before the per-record checks run.
        If result.Parameters.Count > 100 Then Throw New McpException("A scheduler view supports at most 100 native parameters.")
        For Each item In result.Parameters
            Definition(item)
        Next
        Dim names = result.Parameters.Select(Function(fields) fields(0)).ToArray()
        ' Names are compared as stored, with their ? wrappers, ignoring case.
        If names.Distinct(StringComparer.OrdinalIgnoreCase).Count <> names.Length Then Throw New McpException("Duplicate view parameter definitions.")
        ' Components follow Details in this fixed order, each added only when its start section
        ' exists in the document.
        For Each component In {
                    (Name:="FinishedReport", Tag:="StartFinishedReport"),
                    (Name:="Chart", Tag:="StartChartInfo"),
                    (Name:="Pivot", Tag:="StartPivotInfo"),
                    (Name:="Summary", Tag:="StartSummaryInfo")}
            If document.Sections.Contains(component.Tag) Then result.Components.Add(component.Name)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns a typed parameter for the one scalar record shape this code can author and throws
    ''' for any other. With execution set, a 34- or 35-field job record is first mapped back to the
    ''' 34-field view layout by dropping the value slot at index 20 and appending False when 33
    ''' fields remain. Because fields is reassigned locally, the caller's array keeps its value
    ''' slot.
    ''' </summary>
    Friend Shared Function Definition(fields As String(), Optional execution As Boolean = False) As VdmMcpViewParameter
        If execution Then
            If fields.Length <> 34 AndAlso fields.Length <> 35 Then Throw New McpException("This native execution parameter has an unsupported legacy/advanced layout.")
            fields = fields.Take(20).Concat(fields.Skip(21)).ToArray()
            If fields.Length = 33 Then fields = fields.Concat({"False"}).ToArray()
        End If
        ' Rejects a record unless it has 34 fields, index 2 is False and the kind is Value or Date
        ' Time Picker in exact case. It must also have no True in the listed flag indexes and no
        ' text at 5, 14, 17, 26 or 30 to 32.
        If Not (fields.Length = 34 AndAlso fields(2) = "False" AndAlso New String() {"Value", "Date Time Picker"}.Contains(fields(1)) AndAlso
                    Not {12, 13, 24, 25, 27, 28, 29, 33}.Any(Function(index) String.Equals(fields(index), "True", StringComparison.OrdinalIgnoreCase)) AndAlso
                    fields(5) = "" AndAlso fields(14) = "" AndAlso fields(17) = "" AndAlso fields(26) = "" AndAlso
                    Not fields.Skip(30).Take(3).Any(Function(value) value <> "")) Then
            Throw New McpException("This view uses dynamic SQL, list, SQL override or conditional parameter behavior. It is preserved but not editable/schedulable by this MCP milestone; use scalar definitions with fixed or single-date reserved values.")
        End If
        Dim nativeType As String = fields(6)
        ' Index 6 holds the native type; DateTime becomes datetime only when index 20 reads Date
        ' and Time, otherwise date, and unknown types become unsupported.
        Dim dataType As String = If(nativeType = "DateTime", If(fields(20) = "Date and Time", "datetime", "date"),
                                    If(nativeType = "Integer", "integer",
                                    If(nativeType = "Decimal", "decimal",
                                    If(nativeType = "String", "string", "unsupported"))))
        Dim required As Boolean
        If Not Boolean.TryParse(fields(16), required) Then Throw New McpException("Invalid native parameter required setting.")
        ' The stored name is wrapped in ? characters, trimmed here so ?Id? becomes Id.
        Dim parameter As New VdmMcpViewParameter With {.Name = fields(0).Trim("?"c), .DataType = dataType, .Description = fields(8), .Required = required}
        VdmMcpParameterService.ValidateDefinitions(New VdmMcpViewParameter() {parameter})
        ' Numbers must carry no literal delimiter and all other types a single quote, matching how
        ' Literal writes values.
        If fields(7) <> If(dataType = "integer" OrElse dataType = "decimal", "", "'") Then Throw New McpException("The native parameter literal delimiter does not match its scalar data type.")
        Return parameter
    End Function

    ''' <summary>
    ''' Inserts an empty value slot at index 20 and keeps the next 13 fields, so a 34-field view
    ''' record yields 34 job fields with the last view field dropped; Definition with execution set
    ''' reverses this and supplies False for the dropped field.
    ''' </summary>
    Friend Shared Function ExecutionParameters(source As VdmMcpSchedulerSource) As IEnumerable(Of String)
        Return source.Parameters.Select(Function(fields)
                                            Dim execution = fields.Take(20).Concat({""}).Concat(fields.Skip(20).Take(13)).ToArray()
                                            Return "!!Parameter!!" & String.Join("!!", execution)
                                        End Function)
    End Function

    ''' <summary>
    ''' Writes supplied values into the value slot (index 20 after the name) and rewrites each
    ''' matching record in place. An input is either a bare JSON value or an object with mode and
    ''' value.
    ''' </summary>
    Friend Shared Sub SetParameters(records As List(Of String), values As Dictionary(Of String, JsonElement))
        ' Nothing supplied leaves the records untouched.
        If values Is Nothing Then Return
        If values.Count > 100 Then Throw New McpException("Set at most 100 parameters per call.")
        For Each supplied In values
            ' The lookup matches the ?name? wrapper ignoring case; if records repeat a name, only
            ' the first is changed.
            Dim index = records.FindIndex(Function(line) line.StartsWith("!!Parameter!!?" & supplied.Key & "?!!", StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New McpException("Unknown execution parameter: " & supplied.Key)
            Dim fields = records(index).Substring("!!Parameter!!".Length).Split(New String() {"!!"}, StringSplitOptions.None)
            Dim parameter As VdmMcpViewParameter = Definition(fields, True)
            Dim input = supplied.Value
            Dim mode As String = Nothing
            If input.ValueKind = JsonValueKind.Object Then
                Dim modeElement As JsonElement
                Dim valueElement As JsonElement
                Dim members = input.EnumerateObject().ToArray()
                ' An object may hold only mode and value, each at most once, and mode must be a
                ' string.
                If members.Any(Function(member) Not {"mode", "value"}.Contains(member.Name)) OrElse
                        members.Select(Function(member) member.Name).Distinct(StringComparer.Ordinal).Count() <> members.Length OrElse
                        Not input.TryGetProperty("mode", modeElement) OrElse modeElement.ValueKind <> JsonValueKind.String Then
                    Throw New McpException("Scheduled parameter inputs use only mode and value. mode is fixed, reserved or saved_default.")
                End If
                mode = modeElement.GetString()
                Dim hasValue = input.TryGetProperty("value", valueElement)
                ' This Select Case ignores case. Any mode other than saved_default, including an
                ' unknown one, takes the value here and is rejected further down unless it is
                ' fixed or reserved.
                Select Case mode
                    Case "saved_default"
                        If hasValue AndAlso valueElement.ValueKind <> JsonValueKind.Null Then Throw New McpException("saved_default accepts an omitted/null value only; it uses the saved execution definition's default.")
                        ' saved_default substitutes the saved default at index 3, or JSON null
                        ' when it is empty, and clears mode so it is inferred like a bare value; a
                        ' temporal default starting with @ thus becomes reserved.
                        input = JsonSerializer.SerializeToElement(If(fields(3) = "", Nothing, fields(3)))
                        mode = Nothing
                    Case Else
                        If Not hasValue Then Throw New McpException("fixed and reserved modes require value.")
                        input = valueElement
                End Select
            End If
            Dim temporal As Boolean = parameter.DataType = "date" OrElse parameter.DataType = "datetime"
            ' A bare string starting with @ on a date or datetime parameter is read as reserved;
            ' anything else, including numbers and null, is read as fixed.
            If mode Is Nothing Then mode = If(temporal AndAlso input.ValueKind = JsonValueKind.String AndAlso input.GetString().StartsWith("@", StringComparison.Ordinal), "reserved", "fixed")
            If mode = "reserved" Then
                If Not temporal OrElse input.ValueKind <> JsonValueKind.String OrElse Not VdmMcpParameterService.IsSingleDateReservedWord(input.GetString()) Then
                    Throw New McpException("A reserved scheduled value requires a scalar date/datetime parameter and one supported single-date token, without quotes. Ranges, contextual words, SQL and expressions are unsupported.")
                End If
                ' The reserved token is stored unquoted, which is how ValidateParameterValue and
                ' DescribeParameters tell it apart from a fixed literal.
                fields(20) = input.GetString()
                records(index) = "!!Parameter!!" & String.Join("!!", fields)
            ElseIf mode = "fixed" Then
                ' Binding resolves a one-parameter statement, SELECT ?Name?, so the shared
                ' resolver applies its type rules; if it yields no bound value, the slot is left
                ' empty.
                Dim scalar = VdmMcpParameterService.Resolve("SELECT ?" & parameter.Name & "?", New List(Of VdmMcpViewParameter) From {parameter},
                                                               New Dictionary(Of String, JsonElement) From {{parameter.Name, input}})
                Dim value As VdmMcpBoundValue = Nothing
                If scalar.Values.TryGetValue(parameter.Name, value) Then
                    fields(20) = Literal(value)
                Else
                    fields(20) = ""
                End If
                records(index) = "!!Parameter!!" & String.Join("!!", fields)
            Else
                Throw New McpException("Use mode=fixed, reserved or saved_default.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Re-checks a stored value slot without changing it. Empty values pass at once, and so do
    ''' single-date reserved tokens on temporal parameters. Other values are turned back into JSON
    ''' and resolved as in SetParameters, and any entry in Missing is reported as unresolved.
    ''' </summary>
    Friend Shared Sub ValidateParameterValue(fields As String())
        Dim parameter As VdmMcpViewParameter = Definition(fields, True)
        Dim value = fields(20)
        If value = "" OrElse ((parameter.DataType = "date" OrElse parameter.DataType = "datetime") AndAlso VdmMcpParameterService.IsSingleDateReservedWord(value)) Then
            Return
        End If
        Dim element As JsonElement
        ' This NULL test ignores case.
        If value = "NULL" Then
            element = JsonSerializer.SerializeToElement(CType(Nothing, String))
        ElseIf parameter.DataType = "string" OrElse parameter.DataType = "date" OrElse parameter.DataType = "datetime" Then
            ' A quoted literal must be one single-quoted run with embedded quotes doubled; 'it''s'
            ' unquotes to it's.
            If Not Regex.IsMatch(value, "^'(?:[^']|'')*'$", RegexOptions.CultureInvariant) Then Throw New McpException("Execution parameter " & parameter.Name & " must be a valid native quoted scalar, not SQL or a dynamic expression.")
            element = JsonSerializer.SerializeToElement(value.Substring(1, value.Length - 2).Replace("''", "'"))
            Dim parsedInstant As DateTime
            ' A datetime in the yyyy-MM-dd HH:mm:ss form that Literal writes, with optional
            ' fractional seconds, gets a T separator before resolution; text that does not parse
            ' passes through unchanged.
            If parameter.DataType = "datetime" AndAlso DateTime.TryParseExact(element.GetString(), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedInstant) Then element = JsonSerializer.SerializeToElement(parsedInstant.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture))
        Else
            ' Numeric literals are handed over as JSON strings.
            element = JsonSerializer.SerializeToElement(value)
        End If
        If VdmMcpParameterService.Resolve("SELECT ?" & parameter.Name & "?", New List(Of VdmMcpViewParameter) From {parameter},
                                                           New Dictionary(Of String, JsonElement) From {{parameter.Name, element}}).Missing.Count > 0 Then
            Throw New McpException("Required execution parameter is unresolved: " & parameter.Name)
        End If
    End Sub

    ''' <summary>
    ''' Renders a bound value as native text. DBNull becomes NULL and strings are single-quoted with
    ''' quotes doubled. Date keeps only yyyy-MM-dd and DateTime2 is cut to whole seconds. Other
    ''' types use invariant formatting, so 2.5 stays 2.5 in any culture.
    ''' </summary>
    Private Shared Function Literal(value As VdmMcpBoundValue) As String
        If value.Value Is DBNull.Value Then Return "NULL"
        Dim result As String
        Select Case value.DataType
            Case System.Data.DbType.String
                result = "'" & CStr(value.Value).Replace("'", "''") & "'"
            Case System.Data.DbType.Date, System.Data.DbType.DateTime2
                result = "'" & DirectCast(value.Value, DateTime).ToString(If(value.DataType = System.Data.DbType.Date, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture) & "'"
            Case Else
                result = Convert.ToString(value.Value, CultureInfo.InvariantCulture)
        End Select
        ' Text over 4096 characters, or text holding the !! separator, the <br/ line-break marker,
        ' NUL, CR or LF, would break the record when rejoined, so it is refused.
        If result.Length > 4096 OrElse result.Contains("!!") OrElse result.Contains("<br/") OrElse result.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New McpException("The parameter value cannot round-trip through the native job format.")
        Return result
    End Function

    ''' <summary>
    ''' Reports every parameter record, including ones Definition rejects, which are marked not
    ''' editable; the length guards stop short records from throwing.
    ''' </summary>
    Friend Shared Function DescribeParameters(records As List(Of String)) As Object()
        Return records _
            .Where(Function(line) line.StartsWith("!!Parameter!!", StringComparison.Ordinal)) _
            .Select(Function(line) As Object
                        Dim fields = line.Substring("!!Parameter!!".Length).Split(New String() {"!!"}, StringSplitOptions.None)
                        Dim editable = True
                        Try
                            Definition(fields, True)
                        Catch ex As McpException
                            editable = False
                        End Try
                        Dim defaultTemporal As Boolean = fields.Length > 6 AndAlso fields(6) = "DateTime"
                        Dim defaultValue = If(fields.Length > 20, fields(20), "")
                        Dim savedDefault = If(fields.Length > 3, fields(3), "")
                        ' The slot is missing when empty, reserved when a DateTime slot holds a
                        ' single-date token, and otherwise fixed; the saved default is classed the
                        ' same way, except that an empty default counts as fixed.
                        Dim mode = If(defaultValue = "", "missing", If(defaultTemporal AndAlso VdmMcpParameterService.IsSingleDateReservedWord(defaultValue), "reserved", "fixed"))
                        ' A warning is attached only to editable DateTime parameters with a fixed
                        ' non-NULL value, since that date repeats on every run; required is true
                        ' only when index 16 reads True.
                        Return New With {.name = fields(0).Trim("?"c),
                                         .native_type = If(fields.Length > 6, fields(6), "unknown"),
                                         .value = defaultValue,
                                         .value_representation = If(mode = "reserved", "native_runtime_rule", "native_literal"),
                                         .value_mode = mode,
                                         .mcp_authoring_supported = editable,
                                         .default_value = savedDefault,
                                         .default_value_mode = If(defaultTemporal AndAlso VdmMcpParameterService.IsSingleDateReservedWord(savedDefault), "reserved", "fixed"),
                                         .resolution = If(mode = "reserved", "native_runtime", If(mode = "missing", "unresolved", "fixed_value")),
                                         .fixed_date_warning = If(editable AndAlso defaultTemporal AndAlso mode = "fixed" AndAlso defaultValue <> "NULL", "This date is fixed in the job and will not advance on later runs. Use a single-date reserved word for a relative date.", Nothing),
                                         .required = fields.Length > 16 AndAlso fields(16) = "True"}
                    End Function).ToArray()
    End Function
End Class
