Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports ModelContextProtocol

''' <summary>
''' Executes SELECT statements through the InterProse ACE report runner.
''' </summary>
Friend NotInheritable Class VdmMcpAceConnection
    Inherits VdmMcpReportServiceConnection

    Friend Const ConnectorName As String = "InterProse ACE"
    Friend Shared ReadOnly ProviderType As String = GetType(VdmMcpAceConnection).FullName

    Private ReadOnly endpoint As Uri
    Private ReadOnly parameterName As String

    ''' <summary>
    ''' Builds a connection that carries the ACE query as a JSON request parameter.
    ''' </summary>
    ''' <param name="server">Configured ACE report-runner URL.</param>
    ''' <param name="report">Configured ACE report identifier.</param>
    ''' <param name="apiKey">Configured ACE API key.</param>
    ''' <param name="customer">Configured ACE customer identifier.</param>
    ''' <param name="parameterName">Query parameter name used for schema-qualified SELECT statements.</param>
    ''' <param name="transport">Optional HTTP transport.</param>
    Friend Sub New(server As String, report As String, apiKey As String, customer As String, parameterName As String, Optional transport As HttpClient = Nothing)
        MyBase.New(ConnectorName, transport)
        Dim baseEndpoint As Uri = Nothing
        If Not TryGetHttpsEndpoint(server, baseEndpoint) _
                OrElse String.IsNullOrWhiteSpace(report) OrElse String.IsNullOrWhiteSpace(apiKey) _
                OrElse String.IsNullOrWhiteSpace(customer) OrElse String.IsNullOrWhiteSpace(parameterName) Then
            Throw New McpException("The ACE profile needs an HTTPS report-runner URL, report identifier, API key, customer ID and query parameter name. Check the saved profile in VDM.")
        End If
        Dim endpointBuilder = New UriBuilder(baseEndpoint)
        ' Escaping stops "&" or "=" in configured values from splitting or adding query
        ' parameters.
        endpointBuilder.Query = "identifier=" + Uri.EscapeDataString(report) _
            + "&apiKey=" + Uri.EscapeDataString(apiKey) _
            + "&customerID=" + Uri.EscapeDataString(customer) _
            + "&type=CUSTOM&generate=true"
        endpoint = endpointBuilder.Uri
        Me.parameterName = parameterName
    End Sub

    ''' <summary>
    ''' Distinguishes ACE report profiles by endpoint, report and query parameter without leaking credentials.
    ''' </summary>
    Friend Overrides ReadOnly Property TargetFingerprint As String
        Get
            ' The endpoint includes the API key in its query, so the key appears only inside the
            ' hash. The NUL separator keeps different endpoint and parameter pairs from joining
            ' into the same input.
            Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(endpoint.AbsoluteUri + vbNullChar + parameterName)))
        End Get
    End Property

    ''' <summary>
    ''' Converts the ACE report envelope into an in-memory table.
    ''' </summary>
    ''' <param name="report">Parsed ACE JSON response.</param>
    ''' <param name="token">Cancellation token checked between rows.</param>
    ''' <returns>Rows exposed by the ACE <c>rows</c> property.</returns>
    Private Shared Function ReadRows(report As JsonElement, token As Threading.CancellationToken) As DataTable
        Dim rows As JsonElement
        If report.ValueKind <> JsonValueKind.Object OrElse Not report.TryGetProperty("rows", rows) OrElse rows.ValueKind <> JsonValueKind.Array Then Throw New AceReportException()

        Dim columnTypes = New Dictionary(Of String, Type)(StringComparer.Ordinal)
        Dim rowProperties = New HashSet(Of String)(StringComparer.Ordinal)
        For Each row In rows.EnumerateArray()
            token.ThrowIfCancellationRequested()
            If row.ValueKind <> JsonValueKind.Object Then Throw New AceReportException()
            ' Duplicates are checked per row, because the same names are expected to repeat across
            ' rows.
            rowProperties.Clear()
            For Each properties In row.EnumerateObject()
                ' Each name becomes a column key, so blank names and names repeated within one row
                ' are rejected rather than letting a later value overwrite an earlier one.
                If String.IsNullOrWhiteSpace(properties.Name) OrElse Not rowProperties.Add(properties.Name) Then Throw New AceReportException()
                Dim valueType = GetValueType(properties.Value)
                Dim existingType As Type = Nothing
                If columnTypes.TryGetValue(properties.Name, existingType) Then
                    ' A null on either side leaves the recorded type as it is, and two different
                    ' non-null types widen the column to String. A column first seen as null keeps
                    ' Nothing even if later values are typed, so it becomes String.
                    If Not existingType Is Nothing AndAlso Not valueType Is Nothing AndAlso Not ReferenceEquals(existingType, valueType) Then columnTypes(properties.Name) = GetType(String)
                Else
                    columnTypes(properties.Name) = valueType
                    ' Checked as each new name appears, so a response with too many columns fails
                    ' before the rest of the array is scanned.
                    If columnTypes.Count > MaxResponseColumns Then Throw New AceReportException()
                End If
            Next
        Next
        ' Caps total cells at two million. Every row counts as at least one cell, so an array of
        ' empty objects is still limited. For example, 100,000 rows by 25 columns gives 2,500,000
        ' cells and is rejected. CLng keeps the product from overflowing Integer.
        If CLng(rows.GetArrayLength()) * Math.Max(columnTypes.Count, 1) > 2000000L Then Throw New AceReportException()

        Dim result = New DataTable() With {.Locale = CultureInfo.InvariantCulture}
        Dim columnOrdinals = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each column In columnTypes
            columnOrdinals.Add(column.Key, result.Columns.Add(column.Key, If(column.Value, GetType(String))).Ordinal)
        Next

        For Each row In rows.EnumerateArray()
            token.ThrowIfCancellationRequested()
            Dim record = result.NewRow()
            For Each cell As JsonProperty In row.EnumerateObject()
                ' The first pass recorded every name, so this lookup always finds an ordinal.
                Dim columnOrdinal = columnOrdinals(cell.Name)
                Select Case cell.Value.ValueKind
                    Case JsonValueKind.String
                        record(columnOrdinal) = cell.Value.GetString()
                    Case JsonValueKind.Null
                        ' A skipped null leaves the cell at the row's default DBNull.
                        Continue For
                    Case Else
                        Dim columnType = result.Columns(columnOrdinal).DataType
                        If columnType Is GetType(Decimal) Then
                            ' A column is Decimal only if every non-null value passed
                            ' TryGetDecimal, so GetDecimal here does not fail.
                            record(columnOrdinal) = cell.Value.GetDecimal()
                        ElseIf columnType Is GetType(Boolean) Then
                            record(columnOrdinal) = cell.Value.GetBoolean()
                        Else
                            ' Numbers outside Decimal range and values in widened columns keep
                            ' their raw JSON text.
                            record(columnOrdinal) = cell.Value.GetRawText()
                        End If
                End Select
            Next
            result.Rows.Add(record)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a JSON value kind to the .NET type used by the result table.
    ''' </summary>
    ''' <param name="value">JSON value inspected for schema inference.</param>
    ''' <returns><c>Nothing</c> for explicit null values.</returns>
    Private Shared Function GetValueType(value As JsonElement) As Type
        Select Case value.ValueKind
            Case JsonValueKind.Null
                Return Nothing
            Case JsonValueKind.True, JsonValueKind.False
                Return GetType(Boolean)
            Case JsonValueKind.Number
                Dim number As Decimal
                If value.TryGetDecimal(number) Then Return GetType(Decimal)
        End Select
        Return GetType(String)
    End Function

    ''' <summary>
    ''' Signals malformed or unsafe ACE report payloads without exposing response content.
    ''' </summary>
    Private NotInheritable Class AceReportException
        Inherits DbException

        Friend Sub New()
            MyBase.New("The ACE report runner did not return a usable JSON result within the response size limit.")
        End Sub
    End Class

    ''' <summary>
    ''' Opens one generated ACE report request and returns its result rows.
    ''' </summary>
    ''' <param name="sql">Schema-qualified SELECT statement sent as the configured parameter.</param>
    ''' <param name="token">Propagated query cancellation token.</param>
    ''' <returns>Read-only data reader over the ACE result rows.</returns>
    Protected Overrides Async Function ReadReportAsync(sql As String, token As Threading.CancellationToken) As Task(Of DbDataReader)
        ' The body is a one-element array, for example [{"name":"q","value":"SELECT ..."}].
        Dim request = JsonSerializer.Serialize({New With {Key .name = parameterName, Key .value = sql}})
        Try
            Using requestContent = New StringContent(request, Encoding.UTF8, "application/json")
                Using message = New HttpRequestMessage(HttpMethod.Post, endpoint) With {.Content = requestContent}
                    Using response = Await Transport.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                        ' The error raised for a failed status carries neither the status nor the
                        ' response body.
                        If Not response.IsSuccessStatusCode Then Throw New AceReportException()
                        ' ACE performs real reporting work before returning, so headers can precede the result body.
                        Await response.Content.LoadIntoBufferAsync(16777216L, token).ConfigureAwait(False)
                        Using responseStream As Stream = Await response.Content.ReadAsStreamAsync(token).ConfigureAwait(False)
                            Using document = Await JsonDocument.ParseAsync(responseStream, New JsonDocumentOptions(), token).ConfigureAwait(False)
                                ' The table is fully built before the JsonDocument is disposed, so
                                ' the returned reader does not depend on it.
                                Return ReadRows(document.RootElement, token).CreateDataReader()
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As HttpRequestException
            ' Cancellation surfaces as OperationCanceledException and is not reported as a bad
            ' response.
            token.ThrowIfCancellationRequested()
            Throw New AceReportException()
        Catch ex As IOException
            token.ThrowIfCancellationRequested()
            Throw New AceReportException()
        Catch ex As JsonException
            ' Replaced so parser messages cannot echo response content.
            Throw New AceReportException()
        End Try
    End Function
End Class
