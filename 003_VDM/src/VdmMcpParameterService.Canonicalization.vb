' Normalizes and checks parameter definitions for MCP view queries, and provides one SQL scanner
' that the other methods reuse. ValidateDefinitions builds fresh definition objects and infers a
' default mode. It also test-converts fixed defaults and static list options through ConvertValue,
' so bad values fail when the definition is made. Rewrite walks the SQL text, skipping comments
' and quoted spans, and hands each ?Name? placeholder to a callback whose return text replaces it.
' References and Canonicalize are small callbacks over Rewrite: one collects distinct names and
' the other restores each name's defined spelling.
Option Compare Text
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class VdmMcpParameterService
    ''' <summary>
    ''' Returns new normalized objects rather than the inputs: data types are lowercased and a null
    ''' description becomes empty. A null sequence yields an empty list.
    ''' </summary>
    Friend Shared Function ValidateDefinitions(ByVal parameters As IEnumerable(Of VdmMcpViewParameter)) As List(Of VdmMcpViewParameter)
        Dim validated As New List(Of VdmMcpViewParameter)()
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In If(parameters, Enumerable.Empty(Of VdmMcpViewParameter)())
            ' The count check runs before the item is added, so the 101st item throws. Names must
            ' match namePattern, which allows at most 64 characters. names.Add returns False for a
            ' case-insensitive duplicate, so 'Id' and 'id' together throw.
            If validated.Count >= 100 OrElse item Is Nothing OrElse item.Name Is Nothing OrElse Not namePattern.IsMatch(item.Name) OrElse Not names.Add(item.Name) Then Throw New ModelContextProtocol.McpException("Supply at most 100 parameters with unique names (letters, digits, underscores; start with a letter/underscore; at most 64 characters; omit ? delimiters).")
            Dim definition As New VdmMcpViewParameter() With {.Name = item.Name, .DataType = If(item.DataType, "").ToLowerInvariant(), .Description = If(item.Description, ""), .Required = item.Required, .DefaultValue = item.DefaultValue, .DefaultValueMode = item.DefaultValueMode, .IsList = item.IsList, .ListParentheses = item.ListParentheses}
            ' Clearing an empty default on a required parameter makes Resolve see no default, so
            ' it reports the parameter as missing instead of binding an empty string.
            If definition.Required AndAlso definition.DefaultValue = "" Then definition.DefaultValue = Nothing
            If Not {"date", "datetime", "string", "integer", "decimal", "boolean"}.Contains(definition.DataType) Then Throw New ModelContextProtocol.McpException("Parameter data_type must be date, datetime, string, integer, decimal or boolean.")
            If definition.IsList Then
                If definition.DefaultValue IsNot Nothing Then Throw New ModelContextProtocol.McpException("List parameters require explicit JSON array inputs; list default_value is unsupported.")
                If item.ListOptions IsNot Nothing AndAlso item.ListOptions.Count > 100 Then Throw New ModelContextProtocol.McpException("Supply at most 100 static list options.")
                definition.ListOptions = New List(Of VdmMcpParameterOption)()
                For Each [option] In If(item.ListOptions, New List(Of VdmMcpParameterOption)())
                    ' Commas, ||, !!, <br/>, NUL and line breaks are refused in both value and
                    ' description, so each option round-trips through the delimited form named in
                    ' the error message as exactly one value/description pair.
                    If [option] Is Nothing OrElse [option].Value Is Nothing OrElse [option].Description Is Nothing OrElse [option].Description.Length > 512 OrElse {[option].Value, [option].Description}.Any(Function(text) text.IndexOfAny({ChrW(0), ChrW(13), ChrW(10), ","c}) >= 0 OrElse text.Contains("||") OrElse text.Contains("!!") OrElse text.Contains("<br/>")) Then Throw New ModelContextProtocol.McpException("Static list options must round-trip native Value/Description delimiters without commas, ||, !!, <br/> or line breaks.")
                    ' Test-converts the option value as a JSON string under the parameter's type
                    ' and discards the result. An integer list offering the option 'abc' therefore
                    ' throws here.
                    ConvertValue(definition, Text.Json.JsonSerializer.SerializeToElement([option].Value))
                    definition.ListOptions.Add(New VdmMcpParameterOption() With {.Value = [option].Value, .Description = [option].Description})
                Next
            ElseIf item.ListOptions IsNot Nothing AndAlso item.ListOptions.Count > 0 Then
                ' Static options apply only to lists. An empty options list on a scalar parameter
                ' is accepted.
                Throw New ModelContextProtocol.McpException("list_options requires is_list=true.")
            End If
            If definition.Description.Length > 512 OrElse definition.Description.IndexOfAny({ChrW(0), ChrW(13),
ChrW(10)}) >= 0 Then Throw New ModelContextProtocol.McpException("Parameter descriptions must be single-line text up to 512 characters.")
            Dim temporal = definition.DataType = "date" OrElse definition.DataType = "datetime"
            ' When no mode is given, a date or datetime parameter whose default is a reserved
            ' token, such as @Date, becomes reserved. Anything else, including a null default,
            ' becomes fixed.
            If definition.DefaultValueMode Is Nothing Then definition.DefaultValueMode = If(temporal AndAlso IsSingleDateReservedWord(definition.DefaultValue), "reserved", "fixed")
            If Not {"fixed", "reserved"}.Contains(definition.DefaultValueMode) Then Throw New ModelContextProtocol.McpException("default_value_mode must be fixed or reserved.")
            If definition.DefaultValueMode = "reserved" Then
                ' Reserved mode is allowed only for a scalar date or datetime parameter whose
                ' default is exactly one token that IsSingleDateReservedWord accepts.
                If Not temporal OrElse definition.IsList OrElse Not IsSingleDateReservedWord(definition.DefaultValue) Then Throw New ModelContextProtocol.McpException("Reserved defaults require a scalar date/datetime parameter and one supported single-date token, without quotes. Range/contextual tokens, SQL and composed expressions are unsupported.")
            ElseIf definition.DefaultValue IsNot Nothing Then
                ' A fixed default is serialized as a JSON string and run through ConvertValue. For
                ' example, default '12.5' on an integer parameter fails here rather than at query
                ' time.
                ConvertValue(definition, Text.Json.JsonSerializer.SerializeToElement(definition.DefaultValue))
            End If
            validated.Add(definition)
        Next
        Return validated
    End Function
    Friend Shared Function IsSingleDateReservedWord(ByVal value As String) As Boolean
        If value Is Nothing OrElse value.Length > 80 Then Return False
        Return Regex.IsMatch(value, "\A(?:@(?:Date|FirstDayThisMonth|LastDayThisMonth|LastDayofLastMonth)|@LastDay[0-9]{1,4}Months(?:Ago|Out)|@(?:[1-9]|[12][0-9]|3[01]|0[1-9])Day[0-9]{1,4}Months(?:Ago|Out)|@[0-9]{1,6}Days(?:Ago|Out)|@Today[0-9]{1,6}Years(?:Ago|Out)|@[1-4]Quarter[0-9]{1,4}Years(?:Ago|Out)(?:StartDate|EndDate)|@[0-9]{1,6}(?:Years|Months|Weeks)(?:Ago|Out)(?:StartDate|EndDate))\z", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Copies the SQL span by span and replaces only ?Name? placeholders with the callback's
    ''' result. Comments and quoted literals or identifiers are consumed as whole spans, so
    ''' placeholder-like text inside them never reaches the callback. For 'a = ?Id? -- ?x?' the
    ''' callback runs once, with 'Id'.
    ''' </summary>
    Friend Shared Function Rewrite(ByVal sql As String, ByVal replacement As Func(Of String, String)) As String
        ' ValidateSql runs before any scanning, so every caller of Rewrite, including References
        ' and Bind, goes through that check.
        VdmMcpQueryViewStore.ValidateSql(sql)
        Dim result As New Text.StringBuilder()
        Dim index = 0
        While index < sql.Length
            Dim start = index
            Dim current = sql(index)
            ' A line comment stops before the line break, which is then copied as ordinary text.
            If index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "--" Then
                While index < sql.Length AndAlso sql(index) <> ChrW(10) AndAlso sql(index) <> ChrW(13)
                    index += 1
                End While
            ElseIf index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "/*" Then
                Dim depth = 1
                index += 2
                While index < sql.Length AndAlso depth > 0
                    If index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "/*" Then
                        depth += 1
                        index += 2
                    ElseIf index + 1 < sql.Length AndAlso sql.Substring(index, 2) = "*/" Then
                        depth -= 1
                        index += 2
                    Else
                        index += 1
                    End If
                End While
            ElseIf current = ChrW(39) OrElse current = ChrW(34) OrElse current = "["c OrElse current = "`"c Then
                ' Single quotes, double quotes, backticks and brackets each open a span. A doubled
                ' closing character such as '' or ]] is an escape and stays inside the span. An
                ' unclosed span runs to the end of the text.
                Dim closing = If(current = "["c, "]"c, current)
                index += 1
                While index < sql.Length
                    If sql(index) = closing Then
                        index += 1
                        If index < sql.Length AndAlso sql(index) = closing Then
                            index += 1
                        Else
                            Exit While
                        End If
                    Else
                        index += 1
                    End If
                End While
                Dim quoted = sql.Substring(start, index - start)
                ' A string literal that is exactly one placeholder, like '?Name?', is refused.
                ' Placeholders mixed with other text inside quotes are simply copied.
                If current = ChrW(39) AndAlso Regex.IsMatch(quoted, "^'\?[A-Za-z_][A-Za-z0-9_]{0,63}\?'$", RegexOptions.CultureInvariant) Then Throw New ModelContextProtocol.McpException("Put ?Name? placeholders outside SQL quotes. MCP binds typed values and VDM supplies native quoting.")
            ElseIf current = "?"c Then
                ' tokenPattern is anchored with \G, so the match succeeds only at this '?'. A lone
                ' '?', or one not followed by a valid name and a closing '?', is copied as a
                ' single character.
                Dim match = tokenPattern.Match(sql, index)
                If match.Success Then
                    result.Append(replacement(match.Groups("name").Value))
                    index += match.Length
                    Continue While
                End If
                index += 1
            Else
                index += 1
            End If
            ' Each branch that does not Continue appends exactly the span it consumed, so all
            ' non-placeholder text is reproduced character for character.
            result.Append(sql, start, index - start)
        End While
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Runs Rewrite only for its callback and discards the rewritten string. The callback records
    ''' each distinct name once, in first-seen order and ignoring case, and returns the token
    ''' unchanged. For '?Id? + ?id? + ?X?' the result is Id, X.
    ''' </summary>
    Friend Shared Function References(ByVal sql As String) As List(Of String)
        Dim names As New List(Of String)()
        Rewrite(sql, Function(name)
                         If Not names.Contains(name, StringComparer.OrdinalIgnoreCase) Then names.Add(name)
                         Return "?" & name & "?"
                     End Function)
        Return names
    End Function

    Friend Shared Function Canonicalize(ByVal queries As List(Of VdmMcpViewQuery), ByVal parameters As List(Of VdmMcpViewParameter)) As List(Of VdmMcpViewQuery)
        ' ToDictionary keys the names case-insensitively and throws if two definitions share a
        ' name.
        Dim parameterByName = parameters.ToDictionary(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
        Return queries.Select(Function(query) query.Copy(Rewrite(query.Sql, Function(name)
                                                                                Dim definition As VdmMcpViewParameter = Nothing
                                                                                ' A placeholder that matches a definition is
                                                                                ' respelled with the definition's name, so ?ID?
                                                                                ' becomes ?Id? when the definition is Id. Unknown
                                                                                ' names keep their spelling.
                                                                                Return "?" & If(parameterByName.TryGetValue(name, definition), definition.Name, name) & "?"
                                                                            End Function))).ToList()
    End Function
End Class
