' Appends diagnostic events as single-line JSON records to activity.jsonl in a configured
' directory. Record pulls error fields out of a tool call result, and RecordQueryCharacters logs
' queries whose nonbreaking-space description is non-empty. Both route through Append, which
' serializes writes and rotates the file. With no directory, nothing is written and both report
' success.
Option Compare Text

Imports System.Text.Json

Friend NotInheritable Class VdmMcpDiagnosticStore
    Private ReadOnly directory As String
    ''' <summary>
    ''' Shared rather than per instance, so stores aimed at the same directory cannot interleave
    ''' lines or rotate mid-append.
    ''' </summary>
    Private Shared ReadOnly gate As New Object
    Friend Sub New(Optional directory As String = Nothing)
        Me.directory = directory
    End Sub

    Friend Function Record(tool As String, profile As String, provider As String, elapsed As Long, result As ModelContextProtocol.Protocol.CallToolResult) As Boolean
        Dim errorElement As JsonElement
        ' An empty or missing directory turns recording off while still returning True to the
        ' caller.
        If String.IsNullOrEmpty(directory) Then Return True
        ' Missing structured content yields a default element whose ValueKind is Undefined, so
        ' hasError ends up False and every error field below is null.
        Dim structured As JsonElement = result.StructuredContent.GetValueOrDefault()
        Dim hasError = structured.ValueKind = JsonValueKind.Object AndAlso structured.TryGetProperty("error", errorElement) AndAlso errorElement.ValueKind = JsonValueKind.Object
        Dim diagnosticIdValue, categoryValue, codeValue, exceptionTypeValue, stageValue, sqlStateValue, originValue, providerErrorCodeValue, databaseErrorNumberValue As JsonElement
        ' Anonymous property names become JSON keys, with UtcNow taken from the member name.
        ' Identifiers are read as strings, while stage through database_error_number are copied as
        ' raw JSON elements of any kind, each falling back to JSON null when absent.
        Return Append(New With {
            DateTimeOffset.UtcNow,
            tool,
            profile,
            provider,
            elapsed,
            .is_error = result.IsError.GetValueOrDefault(),
            .diagnostic_id = If(hasError AndAlso errorElement.TryGetProperty("diagnostic_id", diagnosticIdValue), diagnosticIdValue.GetString(), Nothing),
            .category = If(hasError AndAlso errorElement.TryGetProperty("category", categoryValue), categoryValue.GetString(), Nothing),
            .code = If(hasError AndAlso errorElement.TryGetProperty("code", codeValue), codeValue.GetString(), Nothing),
            .exception_type = If(hasError AndAlso errorElement.TryGetProperty("exception_type", exceptionTypeValue), exceptionTypeValue.GetString(), Nothing),
            .stage = If(hasError AndAlso errorElement.TryGetProperty("stage", stageValue), stageValue, JsonSerializer.SerializeToElement(Of Object)(Nothing)),
            .sql_state = If(hasError AndAlso errorElement.TryGetProperty("sql_state", sqlStateValue), sqlStateValue, JsonSerializer.SerializeToElement(Of Object)(Nothing)),
            .origin = If(hasError AndAlso errorElement.TryGetProperty("origin", originValue), originValue, JsonSerializer.SerializeToElement(Of Object)(Nothing)),
            .provider_error_code = If(hasError AndAlso errorElement.TryGetProperty("provider_error_code", providerErrorCodeValue), providerErrorCodeValue, JsonSerializer.SerializeToElement(Of Object)(Nothing)),
            .database_error_number = If(hasError AndAlso errorElement.TryGetProperty("database_error_number", databaseErrorNumberValue), databaseErrorNumberValue, JsonSerializer.SerializeToElement(Of Object)(Nothing))
        })
    End Function

    Friend Function RecordQueryCharacters(profile As String, provider As String, sql As String) As Boolean
        Dim detail = AdvancedQuerySqlNormalizer.DescribeNonbreakingSpaces(sql)
        ' A query yielding an empty description writes no event and still counts as success.
        If String.IsNullOrEmpty(directory) OrElse detail = "" Then Return True
        Return Append(New With {
            DateTimeOffset.UtcNow,
            .event_id = 18474,
            .level = "Info",
            .code = "query_nonbreaking_spaces",
            .stage = "query_execution",
            profile,
            provider,
            detail
        })
    End Function

    Private Function Append(entry As Object) As Boolean
        Try
            SyncLock gate
                IO.Directory.CreateDirectory(directory)
                Dim path = IO.Path.Combine(directory, "activity.jsonl")
                ' At or above 1,048,576 bytes the current log is moved to activity.previous.jsonl,
                ' so the append below starts a fresh file.
                If IO.File.Exists(path) AndAlso New IO.FileInfo(path).Length >= 1024 * 1024 Then Net48.Move(path, IO.Path.Combine(directory, "activity.previous.jsonl"), True)
                ' UTF-8 without a byte-order mark keeps the first line parseable as plain JSON.
                IO.File.AppendAllText(path, JsonSerializer.Serialize(entry) & Environment.NewLine, New Text.UTF8Encoding(False))
            End SyncLock
            Return True
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
    End Function
End Class
