' Loads a saved view for scheduling, approves each connection it names and keeps its top-level
' records while skipping every Start/End block. It rejects views that are not Advanced Query or
' that use a custom splitter, then checks that each native parameter is a static scalar. Parameter
' records are split on "!!". The execution layout adds a value slot at index 20, which
' ExecutionParameters creates empty, SetParameters fills with a literal, ValidateParameterValue
' reads back and DescribeParameters reports. Option Compare Text makes the `=`, `<>` and Select
' Case string tests here ignore case, while the calls marked Ordinal keep exact case.
Option Compare Text

Imports System.Text.Json

''' <summary>
''' Result shape for a scheduler draft check; the three action flags start as False.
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

Friend NotInheritable Class VdmMcpSchedulerSource
    Friend Property Document As VdmMcpNativeViewDocument
    Friend Property Queries As List(Of VdmMcpViewQuery)
    Friend Property Parameters As New List(Of String())
    ''' <summary>
    ''' Starts with "Details" for every view; Read appends one entry per extra section it finds.
    ''' </summary>
    Friend Property Components As New List(Of String) From {"Details"}

    ''' <summary>
    ''' Calls approve on the requested connection before the file is resolved, and again on each
    ''' connection the document references before any record is parsed.
    ''' </summary>
    Friend Shared Function Read(root As String, name As String, connectionId As String, approve As Action(Of String)) As VdmMcpSchedulerSource
        approve(connectionId)
        Dim viewPath = VdmMcpSchedulerFiles.Resolve(root, name, ".vdm")
        Dim viewDocument = VdmMcpNativeViewDocument.Read(IO.Path.GetDirectoryName(viewPath), connectionId, IO.Path.GetFileName(viewPath))
        For Each referencedConnection In viewDocument.ConnectionIds : approve(referencedConnection) : Next
        Dim source As New VdmMcpSchedulerSource With {.Document = viewDocument}
        ' ending holds the End marker of the block being skipped; Nothing means the loop is at top
        ' level.
        Dim content As New List(Of String), ending As String = Nothing
        For Each recordLine In viewDocument.Lines
            If ending IsNot Nothing Then
                If recordLine = ending Then ending = Nothing
            Else
                ' A record such as "!!StartChartInfo!!" splits into "", "StartChartInfo" and "",
                ' so rf(1) is the tag. Lines with fewer than three pieces are dropped.
                Dim rf = recordLine.Split("!!")
                If rf.Length >= 3 Then
                    ' A block opens only when nothing follows the Start tag; Substring(5) removes
                    ' "Start", so the skip runs until "!!EndChartInfo!!".
                    If rf(1).StartsWith("Start", StringComparison.Ordinal) AndAlso rf(2) = "" Then
                        ending = "!!End" & rf(1).Substring(5) & "!!"
                    Else
                        content.Add(recordLine)
                        ' Only the fields after the tag are stored, so fields(0) is the name with
                        ' its question marks, such as "?Start?".
                        If rf(1) = "Parameter" Then source.Parameters.Add(rf.Skip(2).ToArray())
                    End If
                End If
            End If
        Next
        ' Under text comparison "true" also passes this check.
        If VdmMcpSchedulerDocument.Value(content, "UseAdvancedQuery") <> "True" Then Throw New ModelContextProtocol.McpException(
            "This milestone supports saved Advanced Query views. Form/query-builder and View-of-Views execution definitions are unavailable here.")
        Dim splitter = VdmMcpSchedulerDocument.Value(content, "MultiQuerySplitter")
        If splitter <> "" AndAlso splitter <> ";;" Then Throw New ModelContextProtocol.McpException(
            "Custom multi-query delimiters are unavailable in scheduler MCP drafts.")
        ' Line breaks are stored as "<br/>" and restored before parsing, which is why Literal
        ' rejects "<br/" and CR/LF.
        Dim details = VdmMcpSchedulerDocument.Value(content, "AdvancedDetails").Replace("<br/>", vbCrLf)
        source.Queries = VdmMcpViewQuery.Parse(connectionId, details, Nothing)
        If viewDocument.Sections.Contains("McpQueryView") Then viewDocument.ReadDesignQuery(connectionId)
        ' The count cap is checked before any definition is validated.
        If source.Parameters.Count > 100 Then Throw New ModelContextProtocol.McpException(
            "A scheduler view supports at most 100 native parameters.")
        ' The returned definition is discarded; this loop only lets Definition throw on
        ' unsupported layouts.
        For Each fields In source.Parameters : Definition(fields) : Next
        Dim names = source.Parameters.Select(Function(fields) fields(0)).ToArray()
        ' Names are compared untrimmed and case-insensitively, so "?a?" and "?A?" count as
        ' duplicates.
        If names.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> names.Length Then Throw New ModelContextProtocol.McpException(
            "Duplicate view parameter definitions.")
        ' Each pair maps a component name to the Start section that signals it.
        For Each map In {
            ("FinishedReport", "StartFinishedReport"), ("Chart", "StartChartInfo"),
            ("Pivot", "StartPivotInfo"), ("Summary", "StartSummaryInfo")}
            If viewDocument.Sections.Contains(map.Item2) Then source.Components.Add(map.Item1)
        Next
        Return source
    End Function

    ''' <summary>
    ''' A stored definition has 34 fields. Execution records have 34 or 35 fields, with the value at
    ''' index 20. Removing index 20 gives 33 or 34 fields, and a 33-field result gets "False"
    ''' appended, so the checks below always see the stored layout. The reassignment builds a new
    ''' array, so the caller's array keeps its value slot.
    ''' </summary>
    Friend Shared Function Definition(fields As String(), Optional execution As Boolean = False) As VdmMcpViewParameter
        If execution Then
            If fields.Length <> 34 AndAlso fields.Length <> 35 Then Throw New ModelContextProtocol.McpException(
                "This native execution parameter has an unsupported legacy/advanced layout.")
            fields = fields.Take(20).Concat(fields.Skip(21)).ToArray()
            If fields.Length = 33 Then fields = fields.Concat({"False"}).ToArray()
        End If
        ' The empty Then branch accepts only static scalar definitions. They must be non-dynamic,
        ' of type Value or Date Time Picker, with none of the listed flags True and with the
        ' override fields 5, 14, 17, 26 and 30–32 blank. Anything else throws.
        If fields.Length = 34 AndAlso fields(2) = "False" AndAlso
                {"Value", "Date Time Picker"}.Contains(fields(1)) AndAlso
                Not {12, 13, 24, 25, 27, 28, 29, 33}.Any(Function(index) String.Equals(fields(index), "True", StringComparison.OrdinalIgnoreCase)) AndAlso
                fields(5) = "" AndAlso fields(14) = "" AndAlso fields(17) = "" AndAlso fields(26) = "" AndAlso
                Not fields.Skip(30).Take(3).Any(Function(value) value <> "") Then
        Else : Throw New ModelContextProtocol.McpException(
                "This view uses dynamic, list, SQL override, conditional or relative-date parameter behavior. " &
                "It is preserved but not editable/schedulable by this MCP milestone; use static scalar definitions.")
        End If
        Dim dataType As String
        Select Case fields(6)
            ' For DateTime, stored field 20 chooses between a date and a datetime type.
            Case "DateTime" : dataType = If(fields(20) = "Date and Time", "datetime", "date")
            Case "Integer" : dataType = "integer"
            Case "Decimal" : dataType = "decimal"
            Case "String" : dataType = "string"
            Case Else : dataType = "unsupported"
        End Select
        Dim required As Boolean
        ' Field 16 must be a .NET Boolean string, such as "True" or "false".
        If Not Boolean.TryParse(fields(16), required) Then Throw New ModelContextProtocol.McpException(
            "Invalid native parameter required setting.")
        Dim parameter As New VdmMcpViewParameter With {
            .Name = fields(0).Trim("?"c), .DataType = dataType, .Description = fields(8), .Required = required}
        VdmMcpParameterService.ValidateDefinitions({parameter})
        ' Numeric parameters use no delimiter and all other types use a single quote, so field 7
        ' must match.
        Dim expectedDelimiter = If(dataType = "integer" OrElse dataType = "decimal", "", "'")
        If fields(7) <> expectedDelimiter Then Throw New ModelContextProtocol.McpException(
            "The native parameter literal delimiter does not match its scalar data type.")
        Return parameter
    End Function

    ''' <summary>
    ''' Each record is built from the first 20 stored fields, an empty value slot, then fields
    ''' 20–32. Stored field 33 is dropped, and Definition restores it as "False" when it reads the
    ''' record.
    ''' </summary>
    Friend Shared Function ExecutionParameters(source As VdmMcpSchedulerSource) As IEnumerable(Of String)
        Return source.Parameters.Select(Function(fields)
                                            Dim record = fields.Take(20).Concat({""}) _
                                                .Concat(fields.Skip(20).Take(13)).ToArray()
                                            Return "!!Parameter!!" & String.Join("!!", record)
                                        End Function)
    End Function

    ''' <summary>
    ''' Keys are names without question marks, matched case-insensitively against the first record
    ''' with that prefix. Each value is bound through the parameter service with a one-parameter
    ''' SELECT, so its type conversion applies.
    ''' </summary>
    Friend Shared Sub SetParameters(records As List(Of String), values As Dictionary(Of String, JsonElement))
        If values Is Nothing Then Exit Sub
        If values.Count > 100 Then Throw New ModelContextProtocol.McpException(
            "Set at most 100 parameters per call.")
        For Each item In values
            Dim index = records.FindIndex(Function(line)
                                              Return line.StartsWith("!!Parameter!!?" & item.Key & "?!!",
                                                  StringComparison.OrdinalIgnoreCase)
                                          End Function)
            If index < 0 Then Throw New ModelContextProtocol.McpException("Unknown execution parameter: " & item.Key)
            ' This array keeps the execution layout, so fields(20) below is the value slot.
            Dim fields = records(index).Substring("!!Parameter!!".Length).Split("!!")
            Dim parameterDefinition = Definition(fields, True)
            Dim resolved = VdmMcpParameterService.Resolve(
                "SELECT ?" & parameterDefinition.Name & "?", {parameterDefinition}.ToList(), New Dictionary(Of String, JsonElement) From {
                    {parameterDefinition.Name, item.Value}})
            Dim bound As VdmMcpBoundValue = Nothing
            ' When the service binds nothing, the slot is cleared to "" rather than keeping the
            ' old literal.
            If resolved.Values.TryGetValue(parameterDefinition.Name, bound) Then fields(20) = Literal(bound) Else fields(20) = ""
            records(index) = "!!Parameter!!" & String.Join("!!", fields)
        Next
    End Sub

    Friend Shared Sub ValidateParameterValue(fields As String())
        Dim parameter = Definition(fields, True)
        Dim text = fields(20)
        ' An empty slot means no value is set and returns before the required check.
        If text = "" Then Exit Sub
        Dim value As JsonElement
        If text = "NULL" Then
            ' The native literal NULL becomes a JSON null, so the service's required handling
            ' decides the result.
            value = JsonSerializer.SerializeToElement(CStr(Nothing))
        ElseIf parameter.DataType = "string" OrElse parameter.DataType = "date" OrElse parameter.DataType = "datetime" Then
            ' The whole text must be one single-quoted literal with inner quotes doubled; for
            ' example, 'O''Brien' unquotes to O'Brien.
            If Not System.Text.RegularExpressions.Regex.IsMatch(text, "^'(?:[^']|'')*'$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) Then Throw New ModelContextProtocol.McpException(
                "Execution parameter " & parameter.Name & " must be a valid native quoted scalar, not SQL or a dynamic expression.")
            value = JsonSerializer.SerializeToElement(text.Substring(1, text.Length - 2).Replace("''", "'"))
        Else
            ' Numeric text is passed as a JSON string, and the service's conversion decides
            ' whether it is valid.
            value = JsonSerializer.SerializeToElement(text)
        End If
        If VdmMcpParameterService.Resolve("SELECT ?" & parameter.Name & "?", {parameter}.ToList(),
                New Dictionary(Of String, JsonElement) From {{parameter.Name, value}}).Missing.Count > 0 Then Throw New ModelContextProtocol.McpException(
            "Required execution parameter is unresolved: " & parameter.Name)
    End Sub

    ''' <summary>
    ''' Builds the text form that SetParameters stores. DBNull becomes an unquoted NULL and returns
    ''' before the format check. Strings are quoted with inner quotes doubled. Dates use invariant
    ''' formats, such as '2024-01-31' or '2024-01-31 13:05:00'. Other values use invariant ToString,
    ''' so 1.5 becomes "1.5" in every culture.
    ''' </summary>
    Private Shared Function Literal(value As VdmMcpBoundValue) As String
        Dim text As String
        If value.Value Is DBNull.Value Then
            Return "NULL"
        ElseIf value.DataType = Data.DbType.String Then
            text = "'" & CStr(value.Value).Replace("'", "''") & "'"
        ElseIf value.DataType = Data.DbType.Date OrElse value.DataType = Data.DbType.DateTime2 Then
            text = "'" & DirectCast(value.Value, Date).ToString(
                If(value.DataType = Data.DbType.Date, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"),
                Globalization.CultureInfo.InvariantCulture) & "'"
        Else
            text = Convert.ToString(value.Value, Globalization.CultureInfo.InvariantCulture)
        End If
        ' "!!" would split the field, and "<br/", NUL, CR or LF would break the line-based record
        ' on reload.
        If text.Length > 4096 OrElse text.Contains("!!", StringComparison.Ordinal) OrElse
           text.Contains("<br/", StringComparison.Ordinal) OrElse text.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then
            Throw New ModelContextProtocol.McpException(
                "The parameter value cannot round-trip through the native job format.")
        End If
        Return text
    End Function

    ''' <summary>
    ''' Records shorter than expected yield "unknown", an empty value or false instead of throwing.
    ''' Required is true only for field 16 equal to "True" in any case.
    ''' </summary>
    Friend Shared Function DescribeParameters(records As List(Of String)) As Object()
        Return records.Where(Function(line) line.StartsWith("!!Parameter!!", StringComparison.Ordinal)).
            Select(Function(line)
                       Dim fields = line.Substring("!!Parameter!!".Length).Split("!!")
                       Return New With {.name = fields(0).Trim("?"c),
                           .data_type = If(fields.Length > 6, fields(6), "unknown"),
                           .execution_value = If(fields.Length > 20, fields(20), ""),
                           .execution_value_kind = "native_literal",
                           .required = fields.Length > 16 AndAlso fields(16) = "True"}
                   End Function).ToArray()
    End Function
End Class
