' Turns caller-supplied JSON values into typed, provider-specific command parameters for a
' parameterized SQL query. Resolve validates the definitions and checks the supplied names. It
' then walks the placeholders the SQL references and sorts each one into undefined, missing or
' bound, using ConvertValue for per-type parsing. Bind rewrites each placeholder into a provider
' marker and adds matching DbParameters to the command, so it needs a bound value for every
' placeholder left in the SQL. The two Regex fields are shared with the scanner methods of the
' same class.
Option Compare Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class VdmMcpParameterService
    ''' <summary>
    ''' A letter or underscore followed by up to 63 letters, digits or underscores, so 64 characters
    ''' at most.
    ''' </summary>
    Private Shared ReadOnly namePattern As New Regex("^[A-Za-z_][A-Za-z0-9_]{0,63}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Same name rule wrapped in ?...?. \G ties the match to the start position passed to Match,
    ''' which lets Rewrite test one '?' at a time.
    ''' </summary>
    Private Shared ReadOnly tokenPattern As New Regex("\G\?(?<name>[A-Za-z_][A-Za-z0-9_]{0,63})\?", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Records undefined and missing parameters instead of throwing for them. Names the SQL
    ''' references without a definition go to Undefined, and definitions with no usable value go to
    ''' Missing. Errors in supplied values (too many, duplicates, unknown names, bad types) do
    ''' throw. Only placeholders that appear in the SQL are resolved.
    ''' </summary>
    Friend Shared Function Resolve(ByVal sql As String, ByVal definitions As IEnumerable(Of VdmMcpViewParameter), ByVal supplied As Dictionary(Of String, JsonElement)) As VdmMcpParameterInput
        Dim validated = ValidateDefinitions(definitions)
        Dim parameterByName = validated.ToDictionary(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
        Dim suppliedByName As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        If supplied IsNot Nothing Then
            If supplied.Count > 100 Then Throw New ModelContextProtocol.McpException("Supply at most 100 parameter values.")
            For Each value In supplied
                ' Keys differing only by case, such as 'Id' and 'id', collide in the
                ' case-insensitive dictionary and are rejected. Each key must also name a
                ' definition, even if the SQL does not use it.
                If Not suppliedByName.TryAdd(value.Key, value.Value) Then Throw New ModelContextProtocol.McpException("Parameter values contain duplicate names.")
                If Not parameterByName.ContainsKey(value.Key) Then Throw New ModelContextProtocol.McpException("A supplied value has no parameter definition: " & value.Key)
            Next
        End If
        Dim input As New VdmMcpParameterInput()
        For Each name In References(sql)
            Dim definition As VdmMcpViewParameter = Nothing
            If Not parameterByName.TryGetValue(name, definition) Then
                input.Undefined.Add(name)
            Else
                Dim value As JsonElement
                Dim hasSupplied = suppliedByName.TryGetValue(name, value)
                If definition.IsList Then
                    ' For a list, no value, JSON null or an empty array counts as missing. List
                    ' definitions carry no defaults, because ValidateDefinitions refuses them.
                    If Not hasSupplied OrElse value.ValueKind = JsonValueKind.Null OrElse (value.ValueKind = JsonValueKind.Array AndAlso value.GetArrayLength() = 0) Then
                        input.Missing.Add(definition)
                    ElseIf value.ValueKind <> JsonValueKind.Array OrElse value.GetArrayLength() > 100 Then
                        ' A non-array value, or an array of more than 100 elements, is an error
                        ' rather than a missing value.
                        Throw New ModelContextProtocol.McpException("List parameter " & name & " requires a JSON array of 1–100 typed scalar values.")
                    Else
                        Dim values As New List(Of VdmMcpBoundValue)()
                        For Each item In value.EnumerateArray()
                            If item.ValueKind = JsonValueKind.Null Then Throw New ModelContextProtocol.McpException("List parameter elements cannot be null.")
                            ' Each element is converted separately, so one bad element such as "x"
                            ' in an integer list fails the whole call.
                            values.Add(ConvertValue(definition, item))
                        Next
                        ' Items holds the converted elements, which Bind expands into one marker
                        ' per element.
                        input.Values.Add(name, New VdmMcpBoundValue() With {.Name = name, .Items = values, .ListParentheses = definition.ListParentheses})
                    End If
                Else
                    ' A fixed default replaces an absent value by being serialized as a JSON
                    ' string, the same form ValidateDefinitions checked. A reserved default is not
                    ' bound here; the parameter is reported as missing.
                    If Not hasSupplied AndAlso definition.DefaultValue IsNot Nothing Then
                        If definition.DefaultValueMode = "reserved" Then
                            input.Missing.Add(definition)
                            Continue For
                        End If
                        value = JsonSerializer.SerializeToElement(definition.DefaultValue)
                        hasSupplied = True
                    End If
                    ' An absent or null value, or an empty string on a required parameter, ends
                    ' here: required parameters go to Missing and optional ones bind a typed
                    ' DBNull. An empty string on an optional parameter reaches ConvertValue, which
                    ' binds '' for the string type and throws for the other types.
                    If Not hasSupplied OrElse value.ValueKind = JsonValueKind.Null OrElse (value.ValueKind = JsonValueKind.String AndAlso value.GetString() = "" AndAlso definition.Required) Then
                        If definition.Required Then
                            input.Missing.Add(definition)
                            Continue For
                        End If
                        ' A JSON null makes ConvertValue return DBNull with the parameter's
                        ' DbType.
                        value = JsonSerializer.SerializeToElement(CType(Nothing, Object))
                    End If
                    input.Values.Add(name, ConvertValue(definition, value))
                End If
            End If
        Next
        Return input
    End Function

    ''' <summary>
    ''' Maps the declared type to a DbType, then parses the element strictly in the invariant
    ''' culture; invalid input throws. Boolean is stored as Int64 1 or 0. JSON null returns DBNull
    ''' before any parsing.
    ''' </summary>
    Private Shared Function ConvertValue(ByVal definition As VdmMcpViewParameter, ByVal value As JsonElement) As VdmMcpBoundValue
        Dim parameterType As DbType
        Dim bindValue As Object
        Select Case definition.DataType
            Case "date" : parameterType = DbType.Date
            Case "datetime" : parameterType = DbType.DateTime2
            Case "string" : parameterType = DbType.String
            Case "integer", "boolean" : parameterType = DbType.Int64
            Case "decimal" : parameterType = DbType.Decimal
            Case Else : Throw New ModelContextProtocol.McpException("Unsupported parameter type.")
        End Select
        bindValue = DBNull.Value
        If value.ValueKind = JsonValueKind.Null Then Return New VdmMcpBoundValue() With {.Name = definition.Name, .DataType = parameterType, .Value = bindValue}
        ' Strings are parsed from their content and other kinds from their raw JSON text, so the
        ' number 42 and the string "42" both yield '42'.
        Dim text = If(value.ValueKind = JsonValueKind.String, value.GetString(), value.GetRawText())
        Dim valid = False
        Select Case definition.DataType
            Case "date", "datetime"
                ' Dates must be exactly yyyy-MM-dd. Datetimes need the T separator and seconds,
                ' and allow up to seven optional fractional digits. Only JSON strings are
                ' accepted.
                Dim values = If(definition.DataType = "date", New String() {"yyyy-MM-dd"}, New String() {"yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF"})
                Dim parsed As Date
                valid = value.ValueKind = JsonValueKind.String AndAlso Date.TryParseExact(text, values, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed)
                bindValue = parsed
            Case "string"
                ' Text over 4000 characters or containing NUL is refused; 4000 matches the
                ' parameter Size set in BindOne.
                valid = value.ValueKind = JsonValueKind.String AndAlso text.Length <= 4000 AndAlso text.IndexOf(ChrW(0)) < 0
                bindValue = text
            Case "integer"
                Dim parsed As Long
                ' JSON true/false become 1/0. Otherwise only an optional leading sign and digits
                ' parse, so '1.0', ' 5' and 1e3 are rejected.
                If value.ValueKind = JsonValueKind.True OrElse value.ValueKind = JsonValueKind.False Then
                    parsed = If(value.GetBoolean(), 1, 0)
                    valid = True
                Else
                    valid = (value.ValueKind = JsonValueKind.String OrElse value.ValueKind = JsonValueKind.Number) AndAlso
Long.TryParse(text, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, parsed)
                End If
                bindValue = parsed
            Case "boolean"
                ' BooleanValue throws its own message for input it does not recognize, so valid is
                ' set without a check.
                bindValue = If(BooleanValue(value, definition.Name), CLng(1), CLng(0))
                valid = True
            Case "decimal"
                Dim parsed As Decimal
                ' A sign and a decimal point are allowed, but not thousands separators or
                ' exponents, so '1,000' and 1.5e3 are rejected.
                valid = (value.ValueKind = JsonValueKind.String OrElse value.ValueKind = JsonValueKind.Number) AndAlso
Decimal.TryParse(text, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, parsed)
                bindValue = parsed
        End Select
        If Not valid Then Throw New ModelContextProtocol.McpException("Invalid value for parameter " & definition.Name &
 " (" & definition.DataType & "). Use ISO yyyy-MM-dd dates or yyyy-MM-ddTHH:mm:ss datetimes, invariant numbers, and text up to 4000 characters.")
        Return New VdmMcpBoundValue() With {.Name = definition.Name, .DataType = parameterType, .Value = bindValue}
    End Function

    ''' <summary>
    ''' Accepts JSON true/false, the strings true or false in any case, '1' or '0', and the integers
    ''' 0 or 1. Anything else, such as 2 or 'yes', throws.
    ''' </summary>
    Friend Shared Function BooleanValue(ByVal value As JsonElement, ByVal name As String) As Boolean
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

    Friend Shared Function Bind(ByVal command As Data.Common.DbCommand, ByVal sql As String,
                                ByVal values As Dictionary(Of String, VdmMcpBoundValue)) As String
        ' With nothing to bind, the SQL is returned unchanged and no parameters are added.
        If values.Count = 0 Then Return sql
        Dim provider = command.Connection.GetType().FullName
        ' Positional providers get bare '?' markers matched by position, so parameters must be
        ' added in the order their markers appear.
        Dim positional = {"System.Data.Odbc.OdbcConnection", "InterSystems.Data.CacheClient.CacheConnection", "InterSystems.Data.IRISClient.IRISConnection", "U2.Data.Client.U2Connection"}.Contains(provider, StringComparer.Ordinal)
        Dim prefix = "@"
        Select Case provider
            Case "Microsoft.Data.SqlClient.SqlConnection", "System.Data.SqlClient.SqlConnection", "Microsoft.Data.Sqlite.SqliteConnection", "MySql.Data.MySqlClient.MySqlConnection"
            Case "Oracle.ManagedDataAccess.Client.OracleConnection"
                prefix = ":"
            Case "System.Data.Odbc.OdbcConnection", "InterSystems.Data.CacheClient.CacheConnection", "InterSystems.Data.IRISClient.IRISConnection", "U2.Data.Client.U2Connection"
            Case Else
                ' Unsupported providers fail before any parameter is added or SQL is rewritten.
                Throw New ModelContextProtocol.McpException("Typed MCP parameter binding is not supported for this runtime provider yet. No SQL was sent.")
        End Select
        ' The ordinal is passed by reference to every BindOne call, list elements included, so
        ' names and positions run 0, 1, 2 across the whole statement.
        Dim ordinal = 0
        Return Rewrite(sql, Function(name)
                                Dim value = values(name)
                                If value.Items IsNot Nothing Then
                                    Dim bound = String.Join(", ", value.Items.Select(Function(element) BindOne(command, sql, element, prefix, positional, provider, ordinal)).ToArray())
                                    Return If(value.ListParentheses, "(" & bound & ")", bound)
                                End If
                                Return BindOne(command, sql, value, prefix, positional, provider, ordinal)
                            End Function)
    End Function

    ''' <summary>
    ''' Creates one parameter named vdm_mcp_N, advances the shared ordinal and returns the
    ''' parameter's marker.
    ''' </summary>
    Private Shared Function BindOne(ByVal command As Data.Common.DbCommand, ByVal sql As String, ByVal value As VdmMcpBoundValue,
                                    ByVal prefix As String, ByVal positional As Boolean, ByVal provider As String, ByRef ordinal As Integer) As String
        ' Ordinals 0 through 1999 are allowed, so the 2001st value throws.
        If ordinal >= 2000 Then Throw New ModelContextProtocol.McpException("The query exceeds the 2000 bound-parameter limit; reduce list sizes or repeated placeholders.")
        Dim parameter = command.CreateParameter()
        parameter.ParameterName = "vdm_mcp_" & ordinal.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Refuses SQL that already contains the generated marker text, such as '@vdm_mcp_0',
        ' compared ignoring case, so the generated name cannot collide with existing text.
        If sql.Contains(prefix & parameter.ParameterName, StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("SQL uses a reserved vdm_mcp_ parameter name.")
        ordinal += 1
        ' DateTime2 becomes DateTime for Oracle, MySQL and every positional provider; the other
        ' providers keep DateTime2.
        parameter.DbType = If(value.DataType = DbType.DateTime2 AndAlso If(provider = "Oracle.ManagedDataAccess.Client.OracleConnection" OrElse provider = "MySql.Data.MySqlClient.MySqlConnection", True, positional), DbType.DateTime, value.DataType)
        parameter.Value = value.Value
        ' This fixed size matches the 4000-character limit in ConvertValue.
        If value.DataType = DbType.String Then parameter.Size = 4000
        command.Parameters.Add(parameter)
        Return If(positional, "?", prefix & parameter.ParameterName)
    End Function
End Class
