' Validates view parameter definitions, finds ?Name? placeholders in SQL and replaces them with
' provider-specific bound parameters. Rewrite is the one scanner the other steps share: References
' collects names with it, Canonicalize respells them and Bind swaps each for a parameter marker,
' all while leaving comments and quoted text as they are. Resolve runs ValidateDefinitions again
' and turns supplied JSON into typed VdmMcpBoundValue entries, recording undefined and missing
' names rather than throwing. Bind needs a Values entry for every placeholder, so Undefined and
' Missing must be empty before it runs. Option Compare Text makes plain = string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Result of Resolve: typed values ready for Bind, plus the referenced names that could not be
''' bound.
''' </summary>
Friend NotInheritable Class VdmMcpParameterInput
    ''' <summary>
    ''' Keyed case-insensitively, so Bind can look up a placeholder whatever its spelling in the
    ''' SQL.
    ''' </summary>
    Friend Property Values As New Dictionary(Of String, VdmMcpBoundValue)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Referenced definitions with no usable value: required scalars that are absent, null or empty
    ''' text, and list parameters that are absent, null or an empty array.
    ''' </summary>
    Friend Property Missing As New List(Of VdmMcpViewParameter)
    Friend Property Undefined As New List(Of String)
End Class

Friend NotInheritable Class VdmMcpParameterService
    Private Shared ReadOnly namePattern As New Regex("^[A-Za-z_][A-Za-z0-9_]{0,63}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' \G anchors the match at the start index passed to Match, so only a token beginning exactly
    ''' at the current ? is accepted.
    ''' </summary>
    Private Shared ReadOnly tokenPattern As New Regex("\G\?(?<name>[A-Za-z_][A-Za-z0-9_]{0,63})\?", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Returns normalized copies rather than the inputs, and throws on the first rule broken. A
    ''' null sequence yields an empty list.
    ''' </summary>
    Friend Shared Function ValidateDefinitions(parameters As IEnumerable(Of VdmMcpViewParameter)) As List(Of VdmMcpViewParameter)
        Dim result As New List(Of VdmMcpViewParameter)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each definition In If(parameters, Enumerable.Empty(Of VdmMcpViewParameter)())
            ' The count check runs before adding, so the 101st definition throws. Names are unique
            ' ignoring case, so "Id" and "ID" collide.
            If result.Count >= 100 OrElse definition Is Nothing OrElse definition.Name Is Nothing OrElse Not namePattern.IsMatch(definition.Name) OrElse Not names.Add(definition.Name) Then Throw New ModelContextProtocol.McpException("Supply at most 100 parameters with unique names (letters, digits, underscores; start with a letter/underscore; at most 64 characters; omit ? delimiters).")
            Dim retained As New VdmMcpViewParameter With {.Name = definition.Name, .DataType = If(definition.DataType, "").ToLowerInvariant, .Description = If(definition.Description, ""), .Required = definition.Required, .DefaultValue = definition.DefaultValue, .IsList = definition.IsList, .ListParentheses = definition.ListParentheses}
            ' A required parameter with an empty default is treated as having no default, so
            ' Resolve reports it as missing instead of binding empty text.
            If retained.Required AndAlso retained.DefaultValue = "" Then retained.DefaultValue = Nothing
            If Not {"date", "datetime", "string", "integer", "decimal", "boolean"}.Contains(retained.DataType) Then Throw New ModelContextProtocol.McpException("Parameter data_type must be date, datetime, string, integer, decimal or boolean.")
            If retained.IsList Then
                ' This check also throws for an optional list whose default is an empty string,
                ' because only required definitions have "" cleared above.
                If retained.DefaultValue IsNot Nothing Then Throw New ModelContextProtocol.McpException("List parameters require explicit JSON array inputs; list default_value is unsupported.")
                If definition.ListOptions IsNot Nothing AndAlso definition.ListOptions.Count > 100 Then Throw New ModelContextProtocol.McpException("Supply at most 100 static list options.")
                retained.ListOptions = New List(Of VdmMcpParameterOption)
                For Each listOption In If(definition.ListOptions, New List(Of VdmMcpParameterOption))
                    ' Options are stored in a delimited text form, so any character used as a
                    ' separator is rejected in both value and description.
                    If listOption Is Nothing OrElse listOption.Value Is Nothing OrElse listOption.Description Is Nothing OrElse listOption.Description.Length > 512 OrElse {listOption.Value, listOption.Description}.Any(Function(text) text.IndexOfAny({ChrW(0), ChrW(13), ChrW(10), ","c}) >= 0 OrElse text.Contains("||") OrElse text.Contains("!!") OrElse text.Contains("<br/>")) Then Throw New ModelContextProtocol.McpException("Static list options must round-trip native Value/Description delimiters without commas, ||, !!, <br/> or line breaks.")
                    ' Each option value is parsed as the parameter's data type. For example,
                    ' option "abc" on an integer list throws here.
                    ConvertValue(retained, JsonSerializer.SerializeToElement(listOption.Value))
                    retained.ListOptions.Add(New VdmMcpParameterOption With {.Value = listOption.Value, .Description = listOption.Description})
                Next
            ElseIf definition.ListOptions IsNot Nothing AndAlso definition.ListOptions.Count > 0 Then
                Throw New ModelContextProtocol.McpException("list_options requires is_list=true.")
            End If
            If retained.Description.Length > 512 OrElse retained.Description.IndexOfAny({ChrW(0), ChrW(13), ChrW(10)}) >= 0 Then Throw New ModelContextProtocol.McpException("Parameter descriptions must be single-line text up to 512 characters.")
            ' Defaults are serialized to a JSON string and parsed exactly like a supplied string,
            ' so a date default must read yyyy-MM-dd.
            If retained.DefaultValue IsNot Nothing Then ConvertValue(retained, JsonSerializer.SerializeToElement(retained.DefaultValue))
            result.Add(retained)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies SQL through unchanged except for ?Name? tokens outside comments and quotes, which are
    ''' replaced by the callback's result. For "a = ?Id? -- ?X?" the callback runs once, for "Id".
    ''' </summary>
    Friend Shared Function Rewrite(sql As String, replacement As Func(Of String, String)) As String
        ' Every caller, including References and Bind, therefore validates the SQL before scanning
        ' it.
        VdmMcpQueryViewStore.ValidateSql(sql)
        Dim result As New StringBuilder
        Dim index As Integer = 0
        While index < sql.Length
            Dim start = index, current = sql(index)
            If index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "--" Then
                ' The line break itself is not consumed; it is copied on the next pass.
                While index < sql.Length AndAlso sql(index) <> ChrW(10) AndAlso sql(index) <> ChrW(13) : index += 1 : End While
            ElseIf index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "/*" Then
                Dim depth = 1 : index += 2
                While index < sql.Length AndAlso depth > 0
                    If index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "/*" Then
                        depth += 1 : index += 2
                    ElseIf index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "*/" Then
                        depth -= 1 : index += 2
                    Else
                        index += 1
                    End If
                End While
            ElseIf current = "'"c OrElse current = """"c OrElse current = "["c OrElse current = "`"c Then
                ' Brackets close with ], the other quotes with the same character. A doubled
                ' closing character is an escape and keeps the literal open, so 'it''s' is one
                ' literal.
                Dim closing = If(current = "["c, "]"c, current)
                index += 1
                While index < sql.Length
                    If sql(index) = closing Then
                        index += 1
                        If index < sql.Length AndAlso sql(index) = closing Then index += 1 Else Exit While
                    Else
                        index += 1
                    End If
                End While
                Dim literal = sql.Substring(start, index - start)
                ' Only a literal that is exactly one placeholder, such as '?Name?', is rejected;
                ' longer literals that contain ?Name? are copied as plain text.
                If current = "'"c AndAlso Regex.IsMatch(literal, "^'\?[A-Za-z_][A-Za-z0-9_]{0,63}\?'$", RegexOptions.CultureInvariant) Then Throw New ModelContextProtocol.McpException("Put ?Name? placeholders outside SQL quotes. MCP binds typed values and VDM supplies native quoting.")
            ElseIf current = "?"c Then
                ' A ? not followed by a valid name and closing ? is copied as an ordinary
                ' character, so positional ? markers already in the SQL pass through.
                Dim token = tokenPattern.Match(sql, index)
                If token.Success Then
                    result.Append(replacement(token.Groups("name").Value))
                    index += token.Length
                    ' Skips the shared append below, since the token was replaced rather than
                    ' copied.
                    Continue While
                End If
                index += 1
            Else
                index += 1
            End If
            ' Every non-token run, whether comment, literal or single character, is copied
            ' verbatim from start to the new index.
            result.Append(sql, start, index - start)
        End While
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Distinct placeholder names in order of first appearance, compared ignoring case; the first
    ''' spelling is kept. Returning the token unchanged makes the rewrite a pure scan.
    ''' </summary>
    Friend Shared Function References(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Rewrite(sql, Function(name As String)
                         If Not result.Contains(name, StringComparer.OrdinalIgnoreCase) Then result.Add(name)
                         Return "?" & name & "?"
                     End Function)
        Return result
    End Function

    ''' <summary>
    ''' Rewrites each query so placeholder names use the definition's spelling, for example
    ''' ?customerid? becomes ?CustomerId?. Names with no definition keep their own spelling.
    ''' ToDictionary throws if two definitions differ only in case.
    ''' </summary>
    Friend Shared Function Canonicalize(queries As List(Of VdmMcpViewQuery), parameters As List(Of VdmMcpViewParameter)) As List(Of VdmMcpViewQuery)
        Dim namesByKey = parameters.ToDictionary(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
        Return queries.Select(Function(query) New VdmMcpViewQuery With {.ConnectionId = query.ConnectionId, .MqName = query.MqName, .Sql = Rewrite(query.Sql, Function(name As String) "?" & (If(namesByKey.TryGetValue(name, Nothing), namesByKey(name).Name, name)) & "?")}).ToList()
    End Function

    ''' <summary>
    ''' Only placeholders that appear in the SQL are resolved; definitions that are not referenced
    ''' are ignored, but every supplied value must still match some definition.
    ''' </summary>
    Friend Shared Function Resolve(sql As String, definitions As IEnumerable(Of VdmMcpViewParameter), supplied As Dictionary(Of String, JsonElement)) As VdmMcpParameterInput
        Dim retained = ValidateDefinitions(definitions)
        Dim namesByKey = retained.ToDictionary(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
        Dim normalized As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        If supplied IsNot Nothing Then
            If supplied.Count > 100 Then Throw New ModelContextProtocol.McpException("Supply at most 100 parameter values.")
            For Each entry In supplied
                ' The incoming dictionary may compare keys exactly, so keys differing only in
                ' case, like "id" and "ID", are caught here.
                If normalized.TryAdd(entry.Key, entry.Value) = False Then Throw New ModelContextProtocol.McpException("Parameter values contain duplicate names.")
                If namesByKey.ContainsKey(entry.Key) = False Then Throw New ModelContextProtocol.McpException("A supplied value has no parameter definition: " & entry.Key)
            Next
        End If
        Dim result As New VdmMcpParameterInput
        For Each name In References(sql)
            Dim definition As VdmMcpViewParameter = Nothing
            ' Undefined names are collected and skipped rather than thrown, so the caller can
            ' report them together.
            If namesByKey.TryGetValue(name, definition) = False Then result.Undefined.Add(name) : Continue For
            Dim value As JsonElement
            Dim hasValue = normalized.TryGetValue(name, value)
            If definition.IsList Then
                ' Lists never use defaults, and an absent or empty list counts as missing whether
                ' or not the definition is required.
                If hasValue = False OrElse value.ValueKind = JsonValueKind.Null OrElse (value.ValueKind = JsonValueKind.Array AndAlso value.GetArrayLength = 0) Then
                    result.Missing.Add(definition)
                Else
                    ' Each element goes through ConvertValue, so [1, "2"] on an integer list binds
                    ' two Int64 values.
                    If value.ValueKind <> JsonValueKind.Array OrElse value.GetArrayLength > 100 Then Throw New ModelContextProtocol.McpException("List parameter " & name & " requires a JSON array of 1–100 typed scalar values.")
                    Dim items As New List(Of VdmMcpBoundValue)
                    For Each item In value.EnumerateArray
                        If item.ValueKind = JsonValueKind.Null Then Throw New ModelContextProtocol.McpException("List parameter elements cannot be null.")
                        items.Add(ConvertValue(definition, item))
                    Next
                    result.Values.Add(name, New VdmMcpBoundValue With {.Name = name, .Items = items, .ListParentheses = definition.ListParentheses})
                End If
            Else
                ' Defaults apply only when the key is absent; an explicit JSON null is not
                ' replaced by the default.
                If hasValue = False AndAlso definition.DefaultValue IsNot Nothing Then
                    value = JsonSerializer.SerializeToElement(definition.DefaultValue)
                    hasValue = True
                End If
                ' Empty text counts as missing only for required parameters; an optional string
                ' keeps "" as its value.
                If hasValue = False OrElse value.ValueKind = JsonValueKind.Null OrElse (value.ValueKind = JsonValueKind.String AndAlso value.GetString = "" AndAlso definition.Required) Then
                    If definition.Required Then result.Missing.Add(definition) : Continue For
                    ' An optional parameter with no value becomes JSON null, which ConvertValue
                    ' binds as DBNull.
                    value = JsonSerializer.SerializeToElement(Of Object)(Nothing)
                End If
                result.Values.Add(name, ConvertValue(definition, value))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a JSON value to a DbType and a CLR value, throwing with one shared message when the
    ''' value does not fit the declared type.
    ''' </summary>
    Private Shared Function ConvertValue(definition As VdmMcpViewParameter, value As JsonElement) As VdmMcpBoundValue
        Dim type As DbType
        Select Case definition.DataType
            Case "date" : type = DbType.Date
            Case "datetime" : type = DbType.DateTime2
            Case "string" : type = DbType.String
            ' Booleans travel as Int64 1 or 0.
            Case "integer", "boolean" : type = DbType.Int64
            Case "decimal" : type = DbType.Decimal
            Case Else : Throw New ModelContextProtocol.McpException("Unsupported parameter type.")
        End Select
        ' Null skips all checks and binds DBNull.
        Dim converted As Object = DBNull.Value
        If value.ValueKind <> JsonValueKind.Null Then
            ' Non-string values are parsed from their raw JSON text, so the number 12 is read as
            ' "12".
            Dim text = If(value.ValueKind = JsonValueKind.String, value.GetString, value.GetRawText)
            Dim ok = False
            Select Case definition.DataType
                Case "date", "datetime"
                    Dim date1 As Date
                    ' Exact formats only: "2024-01-31T08:00:00" and an optional fraction of up to
                    ' seven digits are accepted, while a time zone suffix or a space separator
                    ' fails.
                    Dim formats = If(definition.DataType = "date", {"yyyy-MM-dd"}, {"yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF"})
                    ok = value.ValueKind = JsonValueKind.String AndAlso Date.TryParseExact(text, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, date1)
                    converted = date1
                Case "string"
                    ' Strings must arrive as JSON strings; a JSON number for a string parameter is
                    ' rejected.
                    ok = value.ValueKind = JsonValueKind.String AndAlso text.Length <= 4000 AndAlso text.IndexOf(ChrW(0)) < 0
                    converted = text
                Case "integer"
                    Dim integer1 As Long
                    If value.ValueKind = JsonValueKind.True OrElse value.ValueKind = JsonValueKind.False Then
                        integer1 = If(value.GetBoolean, 1L, 0L)
                        ok = True
                    Else
                        ' Only a leading sign is allowed, so "1.0", "1e3", " 5" and values beyond
                        ' the Int64 range fail.
                        ok = (value.ValueKind = JsonValueKind.String OrElse value.ValueKind = JsonValueKind.Number) AndAlso Long.TryParse(text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, integer1)
                    End If
                    converted = integer1
                Case "boolean"
                    converted = If(BooleanValue(value, definition.Name), 1L, 0L)
                    ok = True
                Case "decimal"
                    Dim decimal1 As Decimal
                    ' Sign and decimal point only: "-12.50" parses, while "1,000" and the JSON
                    ' number 1e3 fail.
                    ok = (value.ValueKind = JsonValueKind.String OrElse value.ValueKind = JsonValueKind.Number) AndAlso Decimal.TryParse(text, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, decimal1)
                    converted = decimal1
            End Select
            If Not ok Then Throw New ModelContextProtocol.McpException("Invalid value for parameter " & definition.Name & " (" & definition.DataType & "). Use ISO yyyy-MM-dd dates or yyyy-MM-ddTHH:mm:ss datetimes, invariant numbers, and text up to 4000 characters.")
        End If
        Return New VdmMcpBoundValue With {.Name = definition.Name, .DataType = type, .Value = converted}
    End Function

    ''' <summary>
    ''' Accepts JSON true/false, the text true/false in any case, "1"/"0", and the integers 1 and 0;
    ''' anything else throws.
    ''' </summary>
    Friend Shared Function BooleanValue(value As JsonElement, name As String) As Boolean
        If value.ValueKind = JsonValueKind.True OrElse value.ValueKind = JsonValueKind.False Then Return value.GetBoolean()
        If value.ValueKind = JsonValueKind.String Then
            Dim text = value.GetString()
            If String.Equals(text, "true", StringComparison.OrdinalIgnoreCase) OrElse text = "1" Then Return True
            If String.Equals(text, "false", StringComparison.OrdinalIgnoreCase) OrElse text = "0" Then Return False
        ElseIf value.ValueKind = JsonValueKind.Number Then
            Dim number As Long
            If value.TryGetInt64(number) AndAlso (number = 0 OrElse number = 1) Then Return number = 1
        End If
        Throw New ModelContextProtocol.McpException("Invalid Boolean value for parameter " & name & ". Use JSON true/false, 1/0, or the text true/false/1/0; Boolean default_value uses that text. VDM stores Boolean parameters as native Integer 1/0.")
    End Function

    Friend Shared Function Bind(command As DbCommand, sql As String, values As Dictionary(Of String, VdmMcpBoundValue)) As String
        ' With no values the command is left untouched and the provider is never checked.
        If values.Count = 0 Then Return sql
        ' The provider is chosen by the connection's runtime type name, so command.Connection must
        ' be set.
        Dim providerName = command.Connection.GetType().FullName
        ' Positional providers take unnamed ? markers that match parameters by order, and
        ' Rewrite's left-to-right scan adds them in that order.
        Dim positional = {"System.Data.Odbc.OdbcConnection", "InterSystems.Data.CacheClient.CacheConnection", "InterSystems.Data.IRISClient.IRISConnection", "U2.Data.Client.U2Connection"}.Contains(providerName, StringComparer.Ordinal)
        Dim prefix = "@"
        Select Case providerName
            Case "Microsoft.Data.SqlClient.SqlConnection", "System.Data.SqlClient.SqlConnection", "Microsoft.Data.Sqlite.SqliteConnection", "MySql.Data.MySqlClient.MySqlConnection"
            Case "Oracle.ManagedDataAccess.Client.OracleConnection" : prefix = ":"
            Case "System.Data.Odbc.OdbcConnection", "InterSystems.Data.CacheClient.CacheConnection", "InterSystems.Data.IRISClient.IRISConnection", "U2.Data.Client.U2Connection"
            Case Else : Throw New ModelContextProtocol.McpException("Typed MCP parameter binding is not supported for this runtime provider yet. No SQL was sent.")
        End Select
        ' Shared by every call through the closure, so each occurrence, including repeats of one
        ' name, gets its own parameter with a rising number.
        Dim ordinal = 0
        Return Rewrite(sql, Function(name As String)
                                ' Values must hold every placeholder; a name missing here throws
                                ' from the dictionary lookup.
                                Dim bound = values(name)
                                If bound.Items IsNot Nothing Then
                                    ' ToArray forces the items to be bound now and in order,
                                    ' keeping ordinals in step with their position in the SQL.
                                    Dim joined = String.Join(", ", bound.Items.Select(Function(element) BindOne(command, sql, element, prefix, positional, providerName, ordinal)).ToArray())
                                    Return If(bound.ListParentheses, "(" & joined & ")", joined)
                                End If
                                Return BindOne(command, sql, bound, prefix, positional, providerName, ordinal)
                            End Function)
    End Function

    Private Shared Function BindOne(command As DbCommand, sql As String, value As VdmMcpBoundValue, prefix As String, positional As Boolean, provider As String, ByRef ordinal As Integer) As String
        ' The limit counts parameters across the whole query, including list items and repeated
        ' placeholders.
        If ordinal >= 2000 Then Throw New ModelContextProtocol.McpException("The query exceeds the 2000 bound-parameter limit; reduce list sizes or repeated placeholders.")
        Dim p = command.CreateParameter()
        p.ParameterName = "vdm_mcp_" & ordinal.ToString(CultureInfo.InvariantCulture)
        ' The prefix stays "@" for positional providers, so this check looks for "@vdm_mcp_N"
        ' anywhere in the SQL, comments included.
        If sql.Contains(prefix & p.ParameterName, StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("SQL uses a reserved vdm_mcp_ parameter name.")
        ordinal += 1
        ' For these providers DateTime2 is bound as DateTime.
        Dim anonymous = positional OrElse provider = "Oracle.ManagedDataAccess.Client.OracleConnection" OrElse provider = "MySql.Data.MySqlClient.MySqlConnection"
        p.DbType = If(value.DataType = DbType.DateTime2 AndAlso anonymous, DbType.DateTime, value.DataType)
        p.Value = value.Value
        ' A fixed size keeps every string parameter declared the same way, matching the
        ' 4000-character limit in ConvertValue.
        If value.DataType = DbType.String Then p.Size = 4000
        command.Parameters.Add(p)
        Return If(positional, "?", prefix & p.ParameterName)
    End Function
End Class
