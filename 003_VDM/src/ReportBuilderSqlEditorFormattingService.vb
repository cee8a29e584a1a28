' Produces SQL for display in an editor. A deterministic formatter runs first, and its output is
' kept only if an external equivalence check accepts it. It is returned when every line fits
' within 220 characters. Otherwise the original SQL is posted to a configured responses endpoint
' with instructions to change only whitespace, and the reply is accepted only if it is both
' readable and equivalent. The outcome for any non-blank input is logged through the chat logger
' when a chat id is given.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class ReportBuilderSqlEditorFormattingService

    ''' <summary>
    ''' Read once when the class is initialized, so later changes to the setting are not seen here.
    ''' </summary>
    Private Shared ReadOnly OpenAiBaseUrl As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl
    ''' <summary>
    ''' Per-line limit used by IsReadableEditorSql; the model is asked for 180 characters, which
    ''' leaves margin under this bound.
    ''' </summary>
    Private Const MaximumReadableLineLength As Integer = 220

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns "" for null or blank input. The token is only passed to the HTTP call, and
    ''' TryFormatWithLlmAsync catches every exception, so a cancelled request comes back as "" and
    ''' the deterministic text is returned.
    ''' </summary>
    Friend Shared Async Function FormatForEditorAsync(sql As String, chatId As String, cancellationToken As Threading.CancellationToken) As Task(Of String)
        Dim originalSql = (If(sql, "")).Trim

        If String.IsNullOrWhiteSpace(originalSql) Then Return ""

        Dim deterministicSql As String = SqlDisplayFormatter.FormatForEditor(originalSql)

        ' Safety net: if the deterministic formatter changed the SQL in any
        ' way that might break execution, fall back to the original.
        If Not IsFormattingEquivalent(originalSql, deterministicSql) Then deterministicSql = originalSql

        If IsReadableEditorSql(deterministicSql) Then
            LogFormattingDecision(chatId, "deterministic", originalSql, deterministicSql, "")
            Return deterministicSql
        End If

        ' The model receives the original SQL, not the deterministic output; deterministicSql is
        ' passed along only for logging.
        Dim llmFormattedSql = Await TryFormatWithLlmAsync(originalSql, deterministicSql, chatId, cancellationToken).ConfigureAwait(False)

        ' Both checks run against the original, so a reply that drops or reorders tokens is
        ' rejected even when its lines are short.
        If IsReadableEditorSql(llmFormattedSql) AndAlso IsFormattingEquivalent(originalSql, llmFormattedSql) Then
            LogFormattingDecision(chatId, "llm_fallback", originalSql, llmFormattedSql, "")
            Return llmFormattedSql.Trim
        End If

        ' An empty reply means there was no key, the request failed, or no text was found; a
        ' non-empty one failed readability or equivalence.
        Dim decision As String = If(String.IsNullOrWhiteSpace(llmFormattedSql), "llm_fallback_unavailable", "llm_fallback_rejected")
        LogFormattingDecision(chatId, "deterministic_unreadable", originalSql, deterministicSql, decision)

        ' Falls back to the original if the deterministic text is blank.
        Return If(String.IsNullOrWhiteSpace(deterministicSql), originalSql, deterministicSql)
    End Function

    ''' <summary>
    ''' Line endings are normalized to LF and the whole text is trimmed before measuring; blank text
    ''' counts as unreadable.
    ''' </summary>
    Friend Shared Function IsReadableEditorSql(sql As String) As Boolean
        Dim text = (If(sql, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim

        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim lines = text.Split({ControlChars.Lf}, StringSplitOptions.None)

        ' A single-line response with most of a query's content on one line
        ' is still unreadable when it exceeds our limit.
        If lines.Length <= 1 AndAlso text.Length > MaximumReadableLineLength Then Return False

        ' Any single line over 220 characters fails the whole text; for example, one 221-character
        ' line rejects it even if all other lines are short.
        For Each line In lines

            If line.Length > MaximumReadableLineLength Then Return False

        Next

        Return True
    End Function

    Private Shared Async Function TryFormatWithLlmAsync(originalSql As String, deterministicSql As String, chatId As String, cancellationToken As Threading.CancellationToken) As Task(Of String)
        ' Without an API key no request is made, and the empty result is logged later as
        ' llm_fallback_unavailable.
        If String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_APIKey) Then Return ""

        Try
            Dim model = BridgitModelResolver.ResolveModel(BridgitChatType.ReportBuilder)
            Dim instructions = String.Join(vbLf, {
                "You format SQL for display in a VDM Advanced Query editor.",
                "Return only the formatted SQL text. Do not wrap it in Markdown fences.",
                "Preserve the supplied SQL dialect, operators, literals and VDM ?Parameter? placeholders exactly.",
                "Do not add, remove, reorder, rename, or rewrite any SQL token, literal, placeholder, expression, alias, table, column, function, operator, or comment.",
                "Only change whitespace, indentation, and line breaks to make the SQL readable.",
                "Keep each line at or below 180 characters when practical.",
                "If a block comment appears inside a derived expression, wrap the comment text and put the expression body on following lines."
            })
            Dim inputText = String.Join(vbLf, {
                "Format this SQL for readability without changing it:",
                "",
                originalSql
            })
            Dim request = New JObject From {
                {"model", model},
                {"instructions", instructions},
                {"input", inputText}
            }

            ' Reasoning and compaction settings for the ReportBuilder chat type are added to the
            ' body before it is serialized.
            BridgitReasoningSettings.ApplyToJObject(request, BridgitChatType.ReportBuilder)
            BridgitCompactionSettings.ApplyToJObject(request)

            ' A new client is created per call with a three-minute timeout; a timeout surfaces as
            ' an exception and is caught below.
            Using client As New Net.Http.HttpClient() With {
                .BaseAddress = New Uri(OpenAiBaseUrl),
                .Timeout = TimeSpan.FromMinutes(3)
            }

                ' The key goes as a Bearer token. ExpectContinue is off, so the body is sent
                ' immediately rather than after a 100-continue reply.
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", GlobalVars.VDMSettings.Bridgit_APIKey)
                client.DefaultRequestHeaders.ExpectContinue = False

                Using content As New StringContent(request.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
                    Using response = Await client.PostAsync("v1/responses", content, cancellationToken).ConfigureAwait(False)
                        Dim responseText = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)

                        ' A non-success status is logged with its numeric code and treated the
                        ' same as no reply.
                        If Not response.IsSuccessStatusCode Then
                            LogFormattingDecision(chatId, "llm_fallback_error", originalSql, deterministicSql, $"status={CInt(response.StatusCode)}")
                            Return ""
                        End If

                        Dim json = JObject.Parse(responseText)

                        ' A top-level output_text value is used when present; otherwise the output
                        ' array is searched. Fences are stripped in both cases.
                        Return StripSqlFences(If(json("output_text")?.ToString, ExtractOutputText(json)))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including JSON parsing, timeout or cancellation, is logged with the
            ' exception message and yields "".
            LogFormattingDecision(chatId, "llm_fallback_error", originalSql, deterministicSql, ex.Message)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-blank text from a content item of type output_text or text inside an
    ''' output item of type message, compared case-insensitively. Returns "" when the output array
    ''' is missing or nothing matches.
    ''' </summary>
    Private Shared Function ExtractOutputText(json As JObject) As String
        Dim output = TryCast(json?("output"), JArray)

        If output Is Nothing Then Return ""

        For Each item In output.OfType(Of JObject)()
            If Not String.Equals(item("type")?.ToString, "message", StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim message = TryCast(item("content"), JArray)

            If message Is Nothing Then Continue For

            For Each contentItem In message.OfType(Of JObject)()
                Dim contentType = contentItem("type")?.ToString

                If Not (String.Equals(contentType, "output_text", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(contentType, "text", StringComparison.OrdinalIgnoreCase)) Then Continue For

                Dim text = contentItem("text")?.ToString

                If Not String.IsNullOrWhiteSpace(text) Then Return text
            Next
        Next

        Return ""
    End Function

    Private Shared Function StripSqlFences(value As String) As String
        Dim text = (If(value, "")).Trim
        ' Matches only when the whole trimmed reply is one fence, optionally tagged sql; for
        ' example, ```sql, SELECT 1, ``` on separate lines yields SELECT 1. Replies with partial
        ' or several fences are returned as they are.
        Dim fenced = Regex.Match(text, "\A```(?:sql)?\s*(?<sql>[\s\S]*?)\s*```\z", RegexOptions.IgnoreCase)

        If fenced.Success Then Return fenced.Groups("sql").Value.Trim

        Return text
    End Function

    ''' <summary>
    ''' Delegates entirely to ReportBuilderSqlAuthority.FormattingEquivalent; both the deterministic
    ''' and the model output pass through it.
    ''' </summary>
    Friend Shared Function IsFormattingEquivalent(originalSql As String, formattedSql As String) As Boolean
        Return ReportBuilderSqlAuthority.FormattingEquivalent(originalSql, formattedSql)
    End Function

    Private Shared Function NormalizeCommentsForComparison(sql As String) As String
        ' Extracts block and line comments in order of appearance, collapses each comment's
        ' whitespace runs to one space, and joins them with LF.
        Dim commentLines = From match In Regex.Matches(If(sql, ""), "/\*[\s\S]*?\*/|--[^\r\n]*").Cast(Of Match)()
                           Select Regex.Replace(match.Value, "\s+", " ").Trim()

        Return String.Join(vbLf, commentLines)
    End Function

    ''' <summary>
    ''' Comment whitespace is first collapsed, then all whitespace outside quotes is removed; for
    ''' example, "SELECT  a -- my  note" becomes "SELECTa--mynote".
    ''' </summary>
    Private Shared Function BuildFormattingEquivalenceText(sql As String) As String
        Dim withoutWrappedBlockComments = Regex.Replace(
            If(sql, ""),
            "/\*[\s\S]*?\*/",
            Function(match) Regex.Replace(match.Value, "\s+", " ").Trim())
        Dim withoutWrappedLineComments = Regex.Replace(
            withoutWrappedBlockComments,
            "--[^\r\n]*",
            Function(match) Regex.Replace(match.Value, "\s+", " ").Trim())

        Return RemoveWhitespaceOutsideQuotedText(withoutWrappedLineComments)
    End Function

    ''' <summary>
    ''' Walks the text character by character with two flags. Inside '...', a doubled '' is copied
    ''' as an escaped quote and does not end the literal, while "..." ends at the next double quote.
    ''' Quoted text is copied verbatim and whitespace outside quotes is dropped; for example, a = 'x
    ''' y' becomes a='x  y'.
    ''' </summary>
    Private Shared Function RemoveWhitespaceOutsideQuotedText(sql As String) As String
        Dim result As New Text.StringBuilder()
        Dim insideSingleQuotedText As Boolean = False
        Dim insideDoubleQuotedText As Boolean = False
        Dim index As Integer = 0

        While index < If(sql, "").Length
            Dim current = sql(index)

            If insideSingleQuotedText Then
                result.Append(current)

                If current = "'"c Then
                    If index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                        result.Append("'"c)
                        index += 2

                        Continue While
                    End If

                    insideSingleQuotedText = False
                End If

                index += 1

                Continue While
            End If

            If insideDoubleQuotedText Then
                result.Append(current)

                If current = """"c Then insideDoubleQuotedText = False

                index += 1

                Continue While
            End If

            If current = "'"c Then
                result.Append(current)
                insideSingleQuotedText = True
                index += 1

                Continue While
            End If

            If current = """"c Then
                result.Append(current)
                insideDoubleQuotedText = True
                index += 1

                Continue While
            End If

            If Not Char.IsWhiteSpace(current) Then result.Append(current)

            index += 1
        End While

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Skips logging when there is no chat id. It records lengths, the longest line and readability
    ''' of the formatted text rather than the SQL itself.
    ''' </summary>
    Private Shared Sub LogFormattingDecision(chatId As String, decision As String, originalSql As String, formattedSql As String, reason As String)
        Try
            If String.IsNullOrWhiteSpace(chatId) Then Return

            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.sql_editor_formatting",
                New With {
                    .Decision = If(decision, ""),
                    .Reason = If(reason, ""),
                    .OriginalLength = (If(originalSql, "")).Length,
                    .FormattedLength = (If(formattedSql, "")).Length,
                    .LongestLine = MaxLineLength(formattedSql),
                    .Readable = IsReadableEditorSql(formattedSql)
                },
                "",
                ""
            )
        Catch
            ' Formatting result logging is diagnostic only and must not block
            ' recovery on an editor formatting failure.
        End Try
    End Sub

    ''' <summary>
    ''' Length of the longest line after normalizing line endings; 0 for null or empty input.
    ''' </summary>
    Private Shared Function MaxLineLength(sql As String) As Integer
        Dim text = (If(sql, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)

        If String.IsNullOrEmpty(text) Then Return 0

        Return text.Split({ControlChars.Lf}, StringSplitOptions.None).Select(Function(line) line.Length).DefaultIfEmpty(0).Max()
    End Function
End Class
