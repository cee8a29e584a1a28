' Lists, reads and publishes QuaneVo report views through JSON POST requests to a server taken
' from a saved profile. The constructor checks the profile and fixes a base address. Each public
' operation sets a 45-second limit linked to the caller's token, logs in afresh through
' ConnectAsync, and sends one request through SendAsync with its own response-size cap. It then
' disposes the client. The caller's verify delegate runs before and after login and again before
' results are returned, so the caller can abort the work by throwing.
Option Compare Text

Imports System.Net

Friend NotInheritable Class VdmMcpQuaneVoClient

    Private ReadOnly endpoint As Uri
    Private ReadOnly definition As DatabaseConnection
    Private ReadOnly companyId As String

    Friend Sub New(definition As DatabaseConnection, companyId As String)

        ' Option Compare Text makes the = and <> tests below case-insensitive. A null definition
        ' fails the type test through ?. and throws the McpException.
        Dim server As Uri = Nothing
        ' The profile type must be QuaneVo. The server must use HTTPS, or plain HTTP only on
        ' loopback, with no user info, query or fragment. A trailing slash is forced so relative
        ' routes resolve beneath the server path rather than replacing its last segment.
        If Not String.Equals(definition?.Type, "QuaneVo", StringComparison.OrdinalIgnoreCase) OrElse
           Not Uri.TryCreate(If(definition?.Server, "").TrimEnd("/"c) & "/", UriKind.Absolute, server) OrElse
           Not (server.Scheme = Uri.UriSchemeHttps OrElse (server.Scheme = Uri.UriSchemeHttp AndAlso server.IsLoopback)) OrElse
           server.UserInfo <> "" OrElse server.Query <> "" OrElse server.Fragment <> "" Then
            Throw New ModelContextProtocol.McpException("Use a saved QuaneVo profile with a valid HTTPS server address, or local loopback HTTP for development.")
        End If

        endpoint = server
        Me.definition = definition
        Me.companyId = companyId
    End Sub

    ''' <summary>
    ''' Picks the route family per call: with a developer profile, "OpenReport" becomes
    ''' "extapi/VDMAPIQuaneVo/OpenReport", and otherwise "api/VDM/OpenReport".
    ''' </summary>
    Private Function ReportRoute(action As String) As String
        Return If(UsesDeveloperApi, "extapi/VDMAPIQuaneVo/", "api/VDM/") & action
    End Function

    Private Function UsesDeveloperApi() As Boolean
        ' Only the text "True", in any case, selects the developer routes; Nothing or any other
        ' value selects the standard ones.
        Return String.Equals(definition.SelectedProduct, "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unwraps the server envelope: Message must be "Success" and Result must be present, and the
    ''' inner Result string is returned. A JSON null fails the check through ?., while malformed
    ''' JSON surfaces as the serializer's own exception.
    ''' </summary>
    Private Shared Function ReadReportResult(text As String) As String
        Dim result = System.Text.Json.JsonSerializer.Deserialize(Of TableResult)(text, JsonOptions)
        If Not String.Equals(result?.Message, "Success", StringComparison.OrdinalIgnoreCase) OrElse result.Result Is Nothing Then
            Throw New ModelContextProtocol.McpException("QuaneVo could not retrieve the requested view or catalog. Check the selected profile, report name and permissions.")
        End If
        Return result.Result
    End Function

    Private NotInheritable Class ReportListing
        Public Property Name As String
        Public Property Category As String
    End Class

    Private NotInheritable Class LoginResult
        Public Property AccessToken As String
        Public Property MFA As Boolean
    End Class

    ''' <summary>
    ''' Case-insensitive matching lets server fields such as "accessToken" bind to these PascalCase
    ''' properties.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New System.Text.Json.JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    Private Async Function ConnectAsync(verify As Action, token As Threading.CancellationToken) As Task(Of Net.Http.HttpClient)

        ' Checked before any network work, so an already-invalid caller costs no login.
        verify()

        ' A redirect is not followed and so fails the success check in SendAsync. The per-client
        ' cookie container keeps any session cookie set at login for the request that follows, and
        ' Trusted profiles send the process's default credentials.
        Dim handler As New Net.Http.HttpClientHandler() With {
            .AllowAutoRedirect = False,
            .UseDefaultCredentials = definition.Trusted,
            .CookieContainer = New CookieContainer()
        }
        Dim client As New Net.Http.HttpClient(handler)

        Try
            ' Developer profiles use the extapi login; otherwise Trusted profiles use LoginAD and
            ' the rest use the plain login.
            Dim loginRoute As String = If(UsesDeveloperApi, "extapi/VDMAPIAuthentication/Login",
                                          If(definition.Trusted, "api/VDMAccount/LoginAD", "api/VDMAccount/Login"))
            Dim parameter = WRServices.WRLoginParameters(definition, companyId)

            Dim response = Await SendAsync(client, loginRoute, parameter, 65536, token).ConfigureAwait(False)
            ' Only a JSON object reply is parsed. Any other successful reply leaves the client
            ' authenticated by cookies alone, with no bearer header.
            If response.TrimStart().StartsWith("{", StringComparison.Ordinal) Then
                Dim login = System.Text.Json.JsonSerializer.Deserialize(Of LoginResult)(response, JsonOptions)
                If login?.MFA Then Throw New ModelContextProtocol.McpException("The saved QuaneVo profile requires interactive authentication.")
                If Not String.IsNullOrWhiteSpace(login?.AccessToken) Then
                    client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", login.AccessToken)
                End If
            End If

            ' Checked again because login may take a while and the caller's state may have
            ' changed.
            verify()
            Return client
        Catch
            client.Dispose()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the response as a stream after the headers arrive, so the size cap can stop a large
    ''' body early.
    ''' </summary>
    Private Async Function SendAsync(client As Net.Http.HttpClient, route As String, body As Object, maximumBytes As Integer, token As Threading.CancellationToken) As Task(Of String)

        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, New Uri(endpoint, route))
            request.Content = New Net.Http.StringContent(System.Text.Json.JsonSerializer.Serialize(body), Text.Encoding.UTF8, "application/json")

            Using response = Await client.SendAsync(request, Net.Http.HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw New ModelContextProtocol.McpException("QuaneVo rejected the request (HTTP " & CInt(response.StatusCode).ToString(Globalization.CultureInfo.InvariantCulture) & "). Check the selected profile and its QuaneVo permissions.")
                End If

                ' A missing Content-Length gives Nothing, which the If treats as false, so only a
                ' declared length is checked here.
                If response.Content.Headers.ContentLength > maximumBytes Then
                    Throw New ModelContextProtocol.McpException("QuaneVo returned more data than this transfer supports.")
                End If

                Using stream = Await response.Content.ReadAsStreamAsync(token).ConfigureAwait(False)
                    Using buffer As New IO.MemoryStream()
                        Dim chunk = New Byte(16383) {}

                        Do
                            Dim read = Await stream.ReadAsync(chunk.AsMemory(), token).ConfigureAwait(False)
                            If read = 0 Then Exit Do
                            ' Guards against a missing or understated length. With a cap of 65536,
                            ' 60000 bytes buffered and a read of 16384, the total 76384 exceeds
                            ' the cap and throws; reaching exactly the cap is allowed.
                            If buffer.Length + read > maximumBytes Then
                                Throw New ModelContextProtocol.McpException("QuaneVo returned more data than this transfer supports.")
                            End If
                            buffer.Write(chunk, 0, read)
                        Loop

                        ' GetBuffer avoids a copy but may hold unused capacity, hence the explicit
                        ' Length. A leading byte-order mark is stripped.
                        Return Text.Encoding.UTF8.GetString(buffer.GetBuffer(), 0, CInt(buffer.Length)).TrimStart(ChrW(&HFEFF))
                    End Using
                End Using
            End Using
        End Using

    End Function

    Friend Async Function ListAsync(search As String, offset As Integer, limit As Integer, verify As Action, token As Threading.CancellationToken) As Task(Of Object)

        If offset < 0 OrElse limit < 1 OrElse limit > 100 OrElse If(search, "").Length > 200 Then
            Throw New ModelContextProtocol.McpException("Use a search up to 200 characters, offset >= 0, and limit 1 through 100.")
        End If

        Using timeout = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            timeout.CancelAfter(TimeSpan.FromSeconds(45))

            Using client = Await ConnectAsync(verify, timeout.Token).ConfigureAwait(False)
                ' A null ViewName requests the whole catalogue, capped at 8 MB.
                Dim text = Await SendAsync(client, ReportRoute("Reports"), New With {.ViewName = CStr(Nothing)}, 8388608, timeout.Token).ConfigureAwait(False)
                Dim rows = System.Text.Json.JsonSerializer.Deserialize(Of List(Of ReportListing))(ReadReportResult(text), JsonOptions)

                If rows Is Nothing Then Throw New ModelContextProtocol.McpException("QuaneVo returned an invalid view list.")
                ' Null rows and blank names are dropped, and an empty search matches every name.
                ' Sorting before paging keeps offsets consistent between calls over the same
                ' catalogue.
                Dim filtered = rows _
                    .Where(Function(row) row IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(row.Name) AndAlso row.Name.Contains(If(search, ""), StringComparison.OrdinalIgnoreCase)) _
                    .OrderBy(Function(row) row.Name, StringComparer.OrdinalIgnoreCase).ToArray()
                Dim values = filtered.Skip(offset).Take(limit) _
                    .Select(Function(row) New With {.report_name = row.Name, .category = row.Category}).ToArray()

                verify()
                ' For example, with 250 matches, offset 200 and limit 100, 50 views return, 250 >=
                ' 250 holds and next_offset is null; offset 0 would give next_offset 100. CLng
                ' keeps the test from overflowing when offset is near Integer.MaxValue.
                Return New With {
                    .views = values,
                    .total = filtered.Length,
                    .offset = offset,
                    .next_offset = If(CLng(offset) + values.Length >= filtered.Length, CType(Nothing, Integer?), offset + values.Length)
                }
            End Using
        End Using

    End Function

    Friend Async Function OpenAsync(reportName As String, verify As Action, token As Threading.CancellationToken) As Task(Of String)

        ' The name must be non-blank, at most 240 characters and free of control characters before
        ' any connection is made.
        If String.IsNullOrWhiteSpace(reportName) OrElse reportName.Length > 240 OrElse reportName.Any(Function(ch) Char.IsControl(ch)) Then
            Throw New ModelContextProtocol.McpException("Supply the exact QuaneVo report_name from list_quanevo_views.")
        End If

        Using timeout = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            timeout.CancelAfter(TimeSpan.FromSeconds(45))

            Using client = Await ConnectAsync(verify, timeout.Token).ConfigureAwait(False)
                ' A view definition may be large, so this transfer allows up to 64 MB.
                Dim text = Await SendAsync(client, ReportRoute("OpenReport"), New WRPublishParameter() With {.ViewName = reportName}, 67108864, timeout.Token).ConfigureAwait(False)
                verify()
                Return ReadReportResult(text)
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Unlike the other operations, neither argument is checked here before upload.
    ''' </summary>
    Friend Async Function PublishAsync(reportName As String, viewText As String, verify As Action, token As Threading.CancellationToken) As Task

        Using timeout = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            timeout.CancelAfter(TimeSpan.FromSeconds(45))

            Using client = Await ConnectAsync(verify, timeout.Token).ConfigureAwait(False)
                ' Last check before the upload is sent.
                verify()
                Dim response As String
                Try
                    response = Await SendAsync(client, ReportRoute("PublishReport"),
                                               New WRPublishParameter() With {.ViewName = reportName, .ViewInfo = viewText},
                                               65536, timeout.Token).ConfigureAwait(False)
                    ' The confirmation may come as a JSON string such as "Success" in quotes, or
                    ' as bare text; quoted replies are decoded first.
                    If response.Trim().StartsWith("""", StringComparison.Ordinal) Then
                        response = System.Text.Json.JsonSerializer.Deserialize(Of String)(response)
                    End If
                    If String.Equals((If(response, "")).Trim(), "Success", StringComparison.OrdinalIgnoreCase) Then Return
                Catch ex As Exception When TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex Is IO.IOException OrElse
                                           TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is System.Text.Json.JsonException OrElse
                                           TypeOf ex Is ModelContextProtocol.McpException
                End Try

                ' Reached on any reply other than Success and on the swallowed transport, timeout,
                ' JSON and McpException failures. These cases share one message because the upload
                ' may have been applied even though no confirmation arrived.
                Throw New ModelContextProtocol.McpException("QuaneVo did not confirm publication. Check whether the definition of '" & reportName & "' on the selected profile matches this upload before retrying.")
            End Using
        End Using

    End Function

End Class
