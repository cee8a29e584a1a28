' Finds VDM parameter placeholders written as ?Name? in generated SQL and replaces them with SQL
' literals, either from values the user supplied or from values recovered out of an earlier query.
' ApplySuppliedValues extracts the placeholders, builds a token-to-literal map from the context's
' supplied values, and substitutes through the shared compiled pattern. The repair path picks a
' source query (chat registry first, then the request context, then a callback). It then maps each
' placeholder in the repaired SQL to an @ date token or to the value the source query compared
' against the same column and operator. External decisions come through the callbacks object, and
' an absent delegate makes its check false or its lookup empty.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderVdmParameterService
    ''' <summary>
    ''' Group 1 captures the bare name, which must start with a letter, so "?StartDate?" matches but
    ''' "?1x?" and "? x ?" do not. match.Value keeps the surrounding question marks.
    ''' </summary>
    Private Shared ReadOnly VdmParameterPlaceholderPattern As New Regex("\?([A-Za-z][A-Za-z0-9_]*)\?", RegexOptions.Compiled)
    ''' <summary>
    ''' Never Nothing after construction, though each delegate inside it may be.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderVdmParameterCallbacks

    Friend Sub New(callbacks As ReportBuilderVdmParameterCallbacks)
        ' An empty callbacks object makes every delegate wrapper at the end of the class return
        ' False or "".
        _callbacks = If(callbacks, New ReportBuilderVdmParameterCallbacks())
    End Sub

    ''' <summary>
    ''' Returns the same instance it was given. The only change is defaulting sqlDisposition to
    ''' "apply", and that happens only for a "query" intent with SQL that holds at least one
    ''' placeholder, is not review_only, and is not bypassed by the callback.
    ''' </summary>
    Friend Function ConvertParameterizedQueryToValueRequest(contract As ReportBuilderAssistantPayload, Optional context As ReportBuilderRequestContext = Nothing) As ReportBuilderAssistantPayload
        If contract Is Nothing _
           OrElse Not String.Equals(If(contract.intent, ""), "query", StringComparison.OrdinalIgnoreCase) _
           OrElse String.IsNullOrWhiteSpace(contract.sql) Then
            Return contract
        End If

        ' Checked trimmed and case-insensitively, before any placeholder scan, so "  Review_Only "
        ' also leaves the contract untouched.
        If String.Equals(If(contract.sqlDisposition, "").Trim(), "review_only", StringComparison.OrdinalIgnoreCase) Then
            Return contract
        End If

        If ShouldBypassParameterizedValueRequest(context, contract.sql) Then
            Return contract
        End If

        Dim parameters = ExtractParameterPlaceholders(contract.sql)
        If parameters.Count = 0 Then
            Return contract
        End If

        ' Only a blank disposition is filled in. Any explicit value other than review_only is kept
        ' as it is.
        If String.IsNullOrWhiteSpace(contract.sqlDisposition) Then contract.sqlDisposition = "apply"

        Return contract
    End Function

    ''' <summary>
    ''' Returns distinct tokens with their question marks, in order of first occurrence, comparing
    ''' case-insensitively and keeping the first spelling. For example, "?Region? ... ?region?
    ''' ?Year?" gives ["?Region?", "?Year?"].
    ''' </summary>
    Friend Function ExtractParameterPlaceholders(sql As String) As List(Of String)
        Dim parameters As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then
            Return parameters
        End If

        For Each match As Match In VdmParameterPlaceholderPattern.Matches(sql)
            If match.Success AndAlso match.Groups.Count >= 2 Then
                Dim paramName = match.Groups(1).Value.Trim()
                If Not String.IsNullOrWhiteSpace(paramName) Then
                    Dim token = $"?{paramName}?"
                    If Not parameters.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                        parameters.Add(token)
                    End If
                End If
            End If
        Next

        Return parameters
    End Function

    ''' <summary>
    ''' Merges entries by normalized name (trimmed, question marks stripped, case-insensitive) and
    ''' drops entries with no name or no non-blank values. Values are deduplicated only when a later
    ''' entry merges into an earlier one. For example, {"?Region?", ["East", " east "]} followed by
    ''' {"region", ["West", "EAST"]} gives one entry "Region" with ["East", "east", "West"].
    ''' </summary>
    Friend Function NormalizeParameterValues(values As IEnumerable(Of VdmParameterValuePayload)) As List(Of VdmParameterValuePayload)
        Dim canonical As New List(Of VdmParameterValuePayload)()
        If values Is Nothing Then Return canonical

        For Each value In values
            Dim parameterName = If(value Is Nothing, "", NormalizeParameterName(value.parameterName))
            If String.IsNullOrWhiteSpace(parameterName) Then Continue For

            Dim uniqueValues = (If(value?.values, New List(Of String)()) _
                .Select(Function(v) If(v, "").Trim()) _
                .Where(Function(v) Not String.IsNullOrWhiteSpace(v)) _
                .ToList())
            If uniqueValues.Count = 0 Then Continue For

            ' The merged entry keeps the name spelling of the first entry seen for that parameter.
            Dim existing = canonical.FirstOrDefault(Function(item) String.Equals(item.parameterName, parameterName, StringComparison.OrdinalIgnoreCase))
            If existing Is Nothing Then
                canonical.Add(New VdmParameterValuePayload With {
                    .parameterName = parameterName,
                    .values = uniqueValues
                })
                Continue For
            End If

            For Each uniqueValue In uniqueValues
                If Not existing.values.Contains(uniqueValue, StringComparer.OrdinalIgnoreCase) Then
                    existing.values.Add(uniqueValue)
                End If
            Next
        Next

        Return canonical
    End Function

    ''' <summary>
    ''' The result is always trimmed. Placeholders with no supplied value stay in the SQL unchanged,
    ''' and nothing is logged unless at least one substitution was built.
    ''' </summary>
    Friend Function ApplySuppliedValues(context As ReportBuilderRequestContext, sql As String) As String
        Dim trimmedSql As String = If(sql, "").Trim()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(trimmedSql) Then
            Return trimmedSql
        End If

        Dim parameters = ExtractParameterPlaceholders(trimmedSql)
        If parameters.Count = 0 Then
            Return trimmedSql
        End If

        Dim substitutions = BuildSuppliedParameterValueMap(context, trimmedSql, parameters)
        If substitutions.Count = 0 Then
            Return trimmedSql
        End If

        ' The map is OrdinalIgnoreCase, so a later "?region?" is replaced with the literal built
        ' for the first-seen "?Region?".
        Dim resolvedSql = VdmParameterPlaceholderPattern.Replace(trimmedSql, Function(match)
                                                                                 Dim matchedToken As String = match.Value
                                                                                 Dim replacement As String = Nothing
                                                                                 If substitutions.TryGetValue(matchedToken, replacement) Then
                                                                                     Return replacement
                                                                                 End If

                                                                                 Return matchedToken
                                                                             End Function)
        ' Logs the substituted parameter tokens together with the request text, but not the
        ' literal values that were inserted.
        BridgitChatLogger.LogEvent(context.ChatId, "reportbuilder.vdm_parameter_values_applied", New With {
            .parameters = substitutions.Keys.ToList(),
            .userMessage = context.LatestUserMessage,
            .effectiveUserRequest = context.EffectiveUserRequest
        }, context.ConnectionName, BridgitChatType.ReportBuilder.ToString())
        Return resolvedSql
    End Function

    ''' <summary>
    ''' Returns the same fixed sentence whatever parameters and actionText are passed.
    ''' </summary>
    Friend Function BuildValueRequest(parameters As IReadOnlyList(Of String), Optional actionText As String = "apply this query") As String
        Return "I preserved the VDM parameter placeholders in the SQL for the normal VDM runtime path."
    End Function

    Friend Function PreserveRepairDateTokens(context As ReportBuilderRequestContext, repairedSql As String) As String
        Dim safeRepairedSql As String = If(repairedSql, "").Trim()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(safeRepairedSql) Then
            Return safeRepairedSql
        End If

        Dim sourceSql As String = ResolveRepairParameterSourceSql(context)
        If String.IsNullOrWhiteSpace(sourceSql) Then
            Return safeRepairedSql
        End If

        For Each dateTokenText In ExtractAdvancedQueryDateTokens(sourceSql)
            Dim sourceToken As String = dateTokenText
            ' Drops the leading "@". This is safe because every token returned by
            ' ExtractAdvancedQueryDateTokens starts with "@".
            Dim baseToken As String = sourceToken.Substring(1)
            ' The lookarounds stop a match that is glued to an adjacent identifier character, such
            ' as "x?LastMonth?".
            safeRepairedSql = Regex.Replace(
                safeRepairedSql,
                $"(?<![A-Za-z0-9_])\?{Regex.Escape(baseToken)}\?(?![A-Za-z0-9_])",
                sourceToken,
                RegexOptions.IgnoreCase)
            ' The quoted-literal form is replaced without boundary checks, so any "'LastMonth'" in
            ' any letter case becomes the bare token.
            safeRepairedSql = Regex.Replace(
                safeRepairedSql,
                $"'{Regex.Escape(baseToken)}'",
                sourceToken,
                RegexOptions.IgnoreCase)
        Next

        Return safeRepairedSql.Trim()
    End Function

    ''' <summary>
    ''' Returns distinct @ tokens that pass IsAdvancedQueryDateToken, in order of first occurrence,
    ''' compared case-insensitively.
    ''' </summary>
    Friend Function ExtractAdvancedQueryDateTokens(sql As String) As List(Of String)
        Dim results As New List(Of String)()
        If String.IsNullOrWhiteSpace(sql) Then
            Return results
        End If

        For Each match As Match In Regex.Matches(sql, "(?<![A-Za-z0-9_])@[A-Za-z0-9_]+(?![A-Za-z0-9_])")
            Dim tokenText As String = match.Value.Trim()
            If IsAdvancedQueryDateToken(tokenText) AndAlso Not results.Contains(tokenText, StringComparer.OrdinalIgnoreCase) Then
                results.Add(tokenText)
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Works only when the repaired SQL has placeholders and the source SQL has none. The source
    ''' must hold concrete values to copy back, otherwise the repaired SQL is returned trimmed.
    ''' </summary>
    Friend Function PreserveRepairParameterValues(context As ReportBuilderRequestContext, repairedSql As String) As String
        Dim safeRepairedSql As String = If(repairedSql, "").Trim()
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(safeRepairedSql) OrElse ExtractParameterPlaceholders(safeRepairedSql).Count = 0 Then
            Return safeRepairedSql
        End If

        Dim sourceSql As String = ResolveRepairParameterSourceSql(context)
        If String.IsNullOrWhiteSpace(sourceSql) OrElse ExtractParameterPlaceholders(sourceSql).Count > 0 Then
            Return safeRepairedSql
        End If

        Dim substitutions = BuildParameterValueMapFromSql(safeRepairedSql, sourceSql)
        If substitutions.Count = 0 Then
            Return safeRepairedSql
        End If

        ' Placeholders with no recovered value are left as they are, and the whole result is
        ' trimmed.
        Return VdmParameterPlaceholderPattern.Replace(
            safeRepairedSql,
            Function(match)
                Dim tokenText As String = match.Value
                Dim replacement As String = Nothing
                If substitutions.TryGetValue(tokenText, replacement) AndAlso Not String.IsNullOrWhiteSpace(replacement) Then
                    Return replacement
                End If

                Return tokenText
            End Function).Trim()
    End Function

    ''' <summary>
    ''' Keys are the full tokens with their question marks. A parameter is skipped when it has no
    ''' supplied values or its formatted literal comes out blank.
    ''' </summary>
    Private Function BuildSuppliedParameterValueMap(context As ReportBuilderRequestContext, sql As String, parameters As IReadOnlyList(Of String)) As Dictionary(Of String, String)
        Dim substitutions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If context Is Nothing OrElse parameters Is Nothing Then
            Return substitutions
        End If

        For Each parameterToken In parameters
            Dim values = ResolveSuppliedParameterValues(context, parameterToken)
            If values.Count = 0 Then Continue For

            Dim formatted = FormatSuppliedParameterSqlLiteral(sql, parameterToken, values)
            If Not String.IsNullOrWhiteSpace(formatted) Then
                substitutions(parameterToken) = formatted
            End If
        Next

        Return substitutions
    End Function

    Private Function ResolveSuppliedParameterValues(context As ReportBuilderRequestContext, parameterToken As String) As List(Of String)
        Dim results As New List(Of String)()
        Dim parameterName = NormalizeParameterName(parameterToken)
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(parameterName) Then
            Return results
        End If

        ' The first supplied entry whose normalized name matches wins, so a supplied name of
        ' "Region" matches the token "?Region?". Later entries with the same name are ignored
        ' here.
        Dim supplied As VdmParameterValuePayload = (If(context.SuppliedVdmParameterValues, New List(Of VdmParameterValuePayload)()) _
            .FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(NormalizeParameterName(item.parameterName), parameterName, StringComparison.OrdinalIgnoreCase)))
        If supplied Is Nothing OrElse supplied.values Is Nothing Then
            Return results
        End If

        Return supplied.values _
            .Select(Function(value) CleanSuppliedParameterValue(value)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .ToList()
    End Function

    Private Shared Function NormalizeParameterName(parameterToken As String) As String
        Return (If(parameterToken, "")).Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Trims, then repeatedly strips trailing periods and semicolons. For example, " 42.; " becomes
    ''' "42.;", then "42.", then "42", and "Acme Inc." becomes "Acme Inc".
    ''' </summary>
    Private Shared Function CleanSuppliedParameterValue(value As String) As String
        Dim cleaned As String = (If(value, "")).Trim()
        Do While cleaned.EndsWith(".", StringComparison.Ordinal) OrElse cleaned.EndsWith(";", StringComparison.Ordinal)
            cleaned = cleaned.Substring(0, cleaned.Length - 1).Trim()
        Loop
        Return cleaned
    End Function

    ''' <summary>
    ''' List form applies when the SQL uses IN or NOT IN before the token, or when more than one
    ''' value was supplied. Otherwise only the first value is used and any others are ignored.
    ''' </summary>
    Private Function FormatSuppliedParameterSqlLiteral(sql As String, parameterToken As String, suppliedValues As IReadOnlyList(Of String)) As String
        If suppliedValues Is Nothing OrElse suppliedValues.Count = 0 Then
            Return ""
        End If

        If ShouldFormatParameterAsList(sql, parameterToken, suppliedValues) Then
            Dim literals As List(Of String) = suppliedValues _
                .Select(Function(item) FormatSingleSuppliedParameterValue(item)) _
                .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                .ToList()
            If literals.Count = 0 Then Return ""
            ' For example, values ["East", "5"] give "('East', 5)". If every value formats blank,
            ' "" is returned and the placeholder is left unreplaced.
            Return $"({String.Join(", ", literals)})"
        End If

        Return FormatSingleSuppliedParameterValue(suppliedValues(0))
    End Function

    Private Shared Function ShouldFormatParameterAsList(sql As String, parameterToken As String, suppliedValues As IReadOnlyList(Of String)) As Boolean
        ' Case-insensitive and allows whitespace and newlines. "Region NOT IN ?Region?" forces
        ' list form even for a single value, so "East" becomes "('East')".
        If Regex.IsMatch(If(sql, ""), $"(?is)\b(?:NOT\s+)?IN\s*{Regex.Escape(parameterToken)}") Then
            Return True
        End If

        Return suppliedValues.Count > 1
    End Function

    Private Shared Function FormatSingleSuppliedParameterValue(value As String) As String
        Dim cleaned As String = CleanSuppliedParameterValue(value)
        If String.IsNullOrWhiteSpace(cleaned) Then
            Return ""
        End If

        ' An already quoted value is unescaped and then re-escaped, so both "'O''Brien'" and
        ' "'O'Brien'" become "'O''Brien'" rather than doubling the quotes twice.
        If cleaned.Length >= 2 AndAlso cleaned.StartsWith("'", StringComparison.Ordinal) AndAlso cleaned.EndsWith("'", StringComparison.Ordinal) Then
            Dim inner As String = cleaned.Substring(1, cleaned.Length - 2).Replace("''", "'")
            Return $"'{inner.Replace("'", "''")}'"
        End If

        ' Integers and decimals with an optional sign, such as "-12.5", are inserted unquoted.
        If Regex.IsMatch(cleaned, "^[-+]?\d+(?:\.\d+)?$") Then
            Return cleaned
        End If

        ' Values shaped like yyyy-mm-dd, with an optional time, are quoted. They need no escaping
        ' because the pattern admits no quote characters.
        If Regex.IsMatch(cleaned, "^\d{4}-\d{2}-\d{2}(?:[ T]\d{2}:\d{2}(?::\d{2})?)?$") Then
            Return $"'{cleaned}'"
        End If

        ' Anything else becomes a string literal with embedded single quotes doubled, so "it's"
        ' becomes "'it''s'".
        Return $"'{cleaned.Replace("'", "''")}'"
    End Function

    ''' <summary>
    ''' Priority order is: the chat's pending failed repair SQL, the chat's last applied SQL, the
    ''' chat's last generated SQL, the request context's last applied SQL, and finally the
    ''' conversation callback. Each candidate must pass LooksLikeReadOnlySql, which is always false
    ''' when that callback is absent, leaving only the last step.
    ''' </summary>
    Private Function ResolveRepairParameterSourceSql(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(context.ChatId) Then
            Dim chatContext As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(context.ChatId, chatContext) AndAlso chatContext IsNot Nothing Then
                If LooksLikeReadOnlySql(chatContext.PendingRepairFailedSql) Then
                    Return chatContext.PendingRepairFailedSql.Trim()
                End If

                If chatContext.WorkingContext?.CurrentSqlState IsNot Nothing AndAlso LooksLikeReadOnlySql(chatContext.WorkingContext.CurrentSqlState.LastAppliedSql) Then
                    Return chatContext.WorkingContext.CurrentSqlState.LastAppliedSql.Trim()
                End If

                If LooksLikeReadOnlySql(chatContext.LastGeneratedSql) Then
                    Return chatContext.LastGeneratedSql.Trim()
                End If
            End If
        End If

        If context.WorkingContext?.CurrentSqlState IsNot Nothing AndAlso LooksLikeReadOnlySql(context.WorkingContext.CurrentSqlState.LastAppliedSql) Then
            Return context.WorkingContext.CurrentSqlState.LastAppliedSql.Trim()
        End If

        Return ResolveExistingConversationSql(context)
    End Function

    ''' <summary>
    ''' A date token from the source takes precedence. Predicate matching is tried only when no
    ''' qualifying @ token is found, and unresolved placeholders are left out of the map.
    ''' </summary>
    Private Function BuildParameterValueMapFromSql(parameterizedSql As String, sourceSql As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each parameterToken In ExtractParameterPlaceholders(parameterizedSql)
            Dim resolved As String = ResolveDateTokenFromSourceSql(sourceSql, parameterToken)
            If String.IsNullOrWhiteSpace(resolved) Then
                resolved = ResolveParameterValueFromSql(parameterizedSql, sourceSql, parameterToken)
            End If

            If Not String.IsNullOrWhiteSpace(resolved) Then
                values(parameterToken) = resolved
            End If
        Next

        Return values
    End Function

    Private Function ResolveDateTokenFromSourceSql(sourceSql As String, parameterToken As String) As String
        If String.IsNullOrWhiteSpace(sourceSql) OrElse String.IsNullOrWhiteSpace(parameterToken) Then
            Return ""
        End If

        Dim parameterName = NormalizeParameterName(parameterToken)
        If String.IsNullOrWhiteSpace(parameterName) Then
            Return ""
        End If

        Dim sourceToken As String = $"@{parameterName}"
        If Not IsAdvancedQueryDateToken(sourceToken) Then
            Return ""
        End If

        Dim sourceTokenPattern As String = $"(?<![A-Za-z0-9_]){Regex.Escape(sourceToken)}(?![A-Za-z0-9_])"
        If Regex.IsMatch(sourceSql, sourceTokenPattern, RegexOptions.IgnoreCase) Then
            Return sourceToken
        End If

        Return ""
    End Function

    Private Shared Function IsAdvancedQueryDateToken(token As String) As Boolean
        Dim normalizedToken As String = (If(token, "")).Trim().ToUpperInvariant()
        If Not normalizedToken.StartsWith("@", StringComparison.Ordinal) Then
            Return False
        End If

        Return Regex.IsMatch(normalizedToken, "^(?:@DATE|@.*(?:DAY|DAYS|WEEK|WEEKS|MONTH|MONTHS|QUARTER|QUARTERS|YEAR|YEARS|TODAY).*)$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Finds the predicate around the placeholder, then finds the same predicate in the source. For
    ''' example, "o.Region = ?Region?" captures lhs "o.Region" and op "=", and a source of "o.Region
    ''' = 'East'" yields "'East'". Only the first occurrence of each form is tried, with the
    ''' placeholder on the right first and on the left second.
    ''' </summary>
    Private Function ResolveParameterValueFromSql(parameterizedSql As String, sourceSql As String, parameterToken As String) As String
        Dim escapedToken As String = Regex.Escape(parameterToken)
        Dim operandPattern As String = "(?:(?:\b[A-Za-z_][A-Za-z0-9_$#]*\b)\s*\.\s*)?\b[A-Za-z_][A-Za-z0-9_$#]*\b"
        ' Multiword operators are listed before their single-word forms, so "NOT IN" is captured
        ' whole rather than as an operand "NOT" followed by "IN".
        Dim operatorPattern As String = "NOT\s+IN|IN|NOT\s+LIKE|LIKE|<>|!=|>=|<=|=|>|<"
        Dim leftPattern As String = $"(?is)(?<lhs>{operandPattern})\s*(?<op>{operatorPattern})\s*{escapedToken}"
        Dim leftMatch As Match = Regex.Match(parameterizedSql, leftPattern)
        If leftMatch.Success Then
            Dim resolved As String = ResolveRightHandPredicateValue(sourceSql, leftMatch.Groups("lhs").Value, leftMatch.Groups("op").Value)
            If Not String.IsNullOrWhiteSpace(resolved) Then
                Return resolved
            End If
        End If

        Dim rightPattern As String = $"(?is){escapedToken}\s*(?<op>{operatorPattern})\s*(?<rhs>{operandPattern})"
        Dim rightMatch As Match = Regex.Match(parameterizedSql, rightPattern)
        If rightMatch.Success Then
            Dim resolved As String = ResolveLeftHandPredicateValue(sourceSql, rightMatch.Groups("op").Value, rightMatch.Groups("rhs").Value)
            If Not String.IsNullOrWhiteSpace(resolved) Then
                Return resolved
            End If
        End If

        Return ""
    End Function

    Private Shared Function ResolveRightHandPredicateValue(sourceSql As String, leftExpression As String, operatorText As String) As String
        ' The column and operator must match the source in the same order. The captured value
        ' keeps its SQL form, such as quotes or parentheses, so it can replace the placeholder
        ' directly.
        Dim pattern As String = $"(?is){BuildSqlExpressionPattern(leftExpression)}\s*{BuildSqlOperatorPattern(operatorText)}\s*(?<value>{SqlPredicateValuePattern()})"
        Dim match As Match = Regex.Match(sourceSql, pattern)
        If match.Success Then
            Return match.Groups("value").Value.Trim()
        End If

        Return ""
    End Function

    Private Shared Function ResolveLeftHandPredicateValue(sourceSql As String, operatorText As String, rightExpression As String) As String
        Dim pattern As String = $"(?is)(?<value>{SqlPredicateValuePattern()})\s*{BuildSqlOperatorPattern(operatorText)}\s*{BuildSqlExpressionPattern(rightExpression)}"
        Dim match As Match = Regex.Match(sourceSql, pattern)
        If match.Success Then
            Return match.Groups("value").Value.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Strips all whitespace first, so "o . Region" becomes "o.Region" and matches with optional
    ''' spaces around the dot. Names with three parts are escaped whole and need an exact match. A
    ''' blank expression yields "(?!)", which never matches, so the lookup returns "".
    ''' </summary>
    Private Shared Function BuildSqlExpressionPattern(expression As String) As String
        Dim normalizedExpression As String = Regex.Replace((If(expression, "")).Trim(), "\s+", "")
        If String.IsNullOrWhiteSpace(normalizedExpression) Then
            Return "(?!)"
        End If

        Dim parts As String() = normalizedExpression.Split("."c)
        If parts.Length = 2 Then
            Return $"\b{Regex.Escape(parts(0))}\b\s*\.\s*\b{Regex.Escape(parts(1))}\b"
        End If

        Return $"\b{Regex.Escape(normalizedExpression)}\b"
    End Function

    ''' <summary>
    ''' "NOT IN" and "NOT LIKE" accept any whitespace between the words, and every other operator is
    ''' matched literally.
    ''' </summary>
    Private Shared Function BuildSqlOperatorPattern(operatorText As String) As String
        Dim normalizedOperator As String = Regex.Replace((If(operatorText, "")).Trim(), "\s+", " ").ToUpperInvariant()
        Select Case normalizedOperator
            Case "NOT IN"
                Return "NOT\s+IN"
            Case "NOT LIKE"
                Return "NOT\s+LIKE"
            Case Else
                Return Regex.Escape(normalizedOperator)
        End Select
    End Function

    ''' <summary>
    ''' Alternatives are tried in order: a parenthesized list (no nested parentheses), a quoted
    ''' string with doubled quotes, a brace literal, an unquoted yyyy-mm-dd date, a signed number,
    ''' and an identifier with an optional qualifier. The date comes before the number so its
    ''' leading year is not taken alone.
    ''' </summary>
    Private Shared Function SqlPredicateValuePattern() As String
        Return "\([^\)]*\)|'(?:''|[^'])*'|\{[^\}]*\}|\d{4}-\d{2}-\d{2}|[-+]?\d+(?:\.\d+)?|[A-Za-z_][A-Za-z0-9_$#]*(?:\s*\.\s*[A-Za-z_][A-Za-z0-9_$#]*)?"
    End Function

    ''' <summary>
    ''' False when no bypass callback is set, so parameterized queries then proceed to the
    ''' placeholder check.
    ''' </summary>
    Private Function ShouldBypassParameterizedValueRequest(context As ReportBuilderRequestContext, sql As String) As Boolean
        Return _callbacks.ShouldBypassParameterizedValueRequest IsNot Nothing _
            AndAlso _callbacks.ShouldBypassParameterizedValueRequest(context, sql)
    End Function

    Private Function LooksLikeReadOnlySql(value As String) As Boolean
        Return _callbacks.LooksLikeReadOnlySql IsNot Nothing AndAlso _callbacks.LooksLikeReadOnlySql(value)
    End Function

    ''' <summary>
    ''' "" when no callback is set, which makes ResolveRepairParameterSourceSql report no source
    ''' SQL.
    ''' </summary>
    Private Function ResolveExistingConversationSql(context As ReportBuilderRequestContext) As String
        If _callbacks.ResolveExistingConversationSql Is Nothing Then
            Return ""
        End If

        Return _callbacks.ResolveExistingConversationSql(context)
    End Function
End Class
