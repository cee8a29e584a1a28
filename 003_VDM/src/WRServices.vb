' Wraps calls from this client to a remote reporting web API. Most functions build a small
' parameter object, serialize it to indented JSON with Newtonsoft.Json, post it synchronously
' through the HttpClient kept on the ConnectionSchema, and return a TableResult, a string list or
' the raw reply text. Each route is chosen by the connection's SelectedProduct flag: "True"
' selects the extapi paths and anything else selects the api paths. WROpenConnection with Reset
' True builds the shared client, handler and cookie container, then logs in; the later calls reuse
' that client, with its cookies and any bearer header. Option Compare Text makes every string
' comparison in the module case-insensitive, including the SelectedProduct checks.
Option Compare Text

Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Friend Module WRServices

    '---------------------------------------------------------------------------------------------------------------------
    ' Removes leading BOM/NUL characters from each line and joins the lines with CRLF.
    Friend Function SanitizeUploadedViewText(lines As String()) As String
        Dim builder As New StringBuilder()
        ' A Nothing array is treated as empty, so the result is an empty string rather than an
        ' exception; a Nothing element becomes an empty line.
        For Each line In If(lines, Array.Empty(Of String)())
            builder.Append((If(line, String.Empty)).TrimStart(ChrW(&HFEFF), ChrW(&H0)))
            ' CRLF is appended after every line, including the last, so the input {"a", "b"}
            ' yields "a\r\nb\r\n".
            builder.Append(vbCrLf)
        Next

        Return builder.ToString()

    End Function

    '---------------------------------------------------------------------------------------------------------------------

    Friend Function WRLoginParameters(definition As DatabaseConnection, companyId As String) As WROpenParameter

        'Encrypt user/password for api side auth
        Dim openParameters As New WROpenParameter With {
            .UserName = AES_Encrypt(definition.UserName, definition.APIKey),
            .Password = AES_Encrypt(definition.Password & SplitString & companyId, definition.APIKey)
            }
        ' Both fields are encrypted with the connection's APIKey. The password field holds
        ' Password, SplitString and companyId concatenated before encryption, so both travel in
        ' one value. UserName is used exactly as stored; no Windows identity is substituted here.
        Return openParameters

    End Function
    '---------------------------------------------------------------------------------------------------------------------
    'Functions used by the QuaneVo API to perform connections and return values


    Public Function WRStandardQuery(Con As DatabaseConnection, Query As String, client As System.Net.Http.HttpClient) As TableResult

        ' ConnectionName carries the connection's Database value, which is the only data-source
        ' identifier placed in the payload.
        Dim qParam As WRParameter = New WRParameter With {
        .Query = Query,
        .ConnectionName = Con.Database
    }

        'Send JSON payload to API
        Dim queryURL As String = ""
        ' Because of Option Compare Text, "True", "true" and "TRUE" all select the extapi route;
        ' any other value, including an empty one, selects the api route.
        If Con.SelectedProduct = "True" Then
            queryURL = Con.Server & "/extapi/VDMAPIQuaneVo/SendQuery"
        Else
            queryURL = Con.Server & "/api/VDM/SendQuery"
        End If

        ' Unlike the other functions here, this one builds an HttpRequestMessage so it can add a
        ' header to a single request, and it disposes both the request and the response through
        ' Using blocks.
        Using request As New HttpRequestMessage(HttpMethod.Post, queryURL)
            request.Content = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")
            ' The header is added to this request only, not to the client's DefaultRequestHeaders,
            ' so other calls on the same client don't send it.
            request.Headers.Add("X-QuaneVo-Result-Schema", "1")

            ' The caller supplies the HttpClient, so this call doesn't use Con.client.
            ' GetAwaiter().GetResult() blocks until the reply arrives and rethrows a network
            ' failure or timeout directly to the caller.
            Dim response As System.Net.Http.HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
            Using response
                ' The body is deserialized whatever the status code. An error body that isn't
                ' TableResult-shaped JSON makes JsonConvert throw.
                Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())
            End Using
        End Using

    End Function


    '-----------------
    'Opens and Publishes a View to VDM-WR

    Public Function WRPublishReport(Con As ConnectionSchema, ViewString As String) As String

        ' The view name comes from RunInfo.ReturnView() rather than from a parameter.
        ' Path.GetFileName cuts it to its last segment, so "C:\Views\Sales.view" is sent as
        ' "Sales.view".
        Dim pParam As New WRPublishParameter With {
        .ViewInfo = ViewString,
        .ViewName = System.IO.Path.GetFileName(RunInfo.ReturnView().ViewName)
    }

        Dim requestURL As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestURL = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/PublishReport"
        Else
            requestURL = Con.DConnection.Server & "/api/VDM/PublishReport"
        End If

        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(pParam, Formatting.Indented), Encoding.UTF8, "application/json")
        ' The status code is not checked. The raw reply body, success or error text alike, is
        ' returned to the caller as a string.
        Dim publishResponse As HttpResponseMessage = Con.client.PostAsync(requestURL, content).GetAwaiter().GetResult()

        Return publishResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

    End Function

    ''' <summary>
    ''' Sends the same request as the other overload, but the caller supplies the name.
    ''' Path.GetFileName still strips any directory part before sending.
    ''' </summary>
    Public Function WRPublishReport(Con As ConnectionSchema, ViewString As String, ViewName As String) As String

        Dim viewInfo As New WRPublishParameter With {
        .ViewInfo = ViewString,
        .ViewName = Path.GetFileName(ViewName)
    }

        Dim requestURL As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestURL = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/PublishReport"
        Else
            requestURL = Con.DConnection.Server & "/api/VDM/PublishReport"
        End If

        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")
        Dim publishResponse As HttpResponseMessage = Con.client.PostAsync(requestURL, content).GetAwaiter().GetResult()

        Return publishResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

    End Function

    ''' <summary>
    ''' Posts a UDFParameter to the RemoveUserDefinedField route and returns the reply body as text,
    ''' without checking the status.
    ''' </summary>
    Public Function WRUpdateUserUDF(Con As ConnectionSchema) As String

        Dim udfParam As New UDFParameter With {
        .definedFieldName = "Test3",
        .user = "Administrator"
    }


        Dim requestURL As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestURL = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/RemoveUserDefinedField"
        Else
            requestURL = Con.DConnection.Server & "/api/VDM/RemoveUserDefinedField"
        End If

        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(udfParam, Formatting.Indented), Encoding.UTF8, "application/json")
        Dim publishResponse As HttpResponseMessage = Con.client.PostAsync(requestURL, content).GetAwaiter().GetResult()

        Return publishResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

    End Function

    '---------------

    'Returns information about published reports in DB
    Public Function WRViewReports(Con As ConnectionSchema) As TableResult

        ' An empty WRPublishParameter is posted, so Con contributes only the server address and
        ' the client, along with whatever cookies and authorization header that client already
        ' holds.
        Dim viewInfo As New WRPublishParameter()

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/Reports"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/Reports"
        End If

        Dim reportResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        ' The reply is parsed without a status check. Any body that isn't valid TableResult JSON
        ' throws here.
        Dim ValueList As TableResult = JsonConvert.DeserializeObject(Of TableResult)(reportResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Return ValueList

    End Function
    ' Quick function to obtain the list of completed views for user.
    Public Function WRViewCompletedReports(Con As ConnectionSchema) As TableResult


        ' For a trusted connection the user sent is the current Windows identity in the form
        ' DOMAIN\name; otherwise it is the stored UserName. Both fields are encrypted with APIKey
        ' as in WRLoginParameters, but with VDMSettings.CompanyID in place of a companyId
        ' argument.
        Dim openParameters As New WROpenParameter With {
                .UserName = AES_Encrypt(If(Con.DConnection.Trusted, Environment.UserDomainName & "\" & Environment.UserName, Con.DConnection.UserName), Con.DConnection.APIKey),
                .Password = AES_Encrypt(Con.DConnection.Password & SplitString & VDMSettings.CompanyID, Con.DConnection.APIKey)
                }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/CompletedReports"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/CompletedReports"
        End If

        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(openParameters, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, content).GetAwaiter().GetResult()


        ' On failure the error body is written to the log, and the same body is still
        ' deserialized. The caller therefore gets a TableResult in both cases, unless the error
        ' text fails to parse.
        If loginResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            WriteLog(ProcessID, RunInfo.View.ViewName, loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult(), False, "WRViewCompletedReports", "Error", 8792, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        End If


    End Function

    ''' <summary>
    ''' Posts an empty WRPublishParameter and expects a JSON array of strings back.
    ''' </summary>
    Public Function WRViewConnections(Con As ConnectionSchema) As List(Of String)
        Dim viewInfo As New WRPublishParameter()

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/Connections"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/Connections"
        End If

        Dim reportResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()
        ' On failure the log records the request's HTTP method and URI rather than the body. The
        ' body is then still parsed as a string list, so non-JSON error text throws.
        If reportResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of List(Of String))(reportResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            WriteLog(ProcessID, RunInfo.View.ViewName, String.Concat(reportResponse.RequestMessage.Method, " ", reportResponse.RequestMessage.RequestUri), False, "WRViewConnections", "Error", 8922, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of List(Of String))(reportResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        End If

    End Function
    'Returns all UDF's for the entire company
    Public Function WRViewUDFS(Con As ConnectionSchema) As List(Of String)
        ' Follows the same request and failure handling as WRViewConnections, but uses the UDFS
        ' route.
        Dim viewInfo As New WRPublishParameter()

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/UDFS"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/UDFS"
        End If

        Dim reportResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()
        ' A failure is logged with the method and URI, and the reply is then parsed as a string
        ' list anyway.
        If reportResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of List(Of String))(reportResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            WriteLog(ProcessID, RunInfo.View.ViewName, String.Concat(reportResponse.RequestMessage.Method, " ", reportResponse.RequestMessage.RequestUri), False, "WRViewUDFS", "Error", 8925, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of List(Of String))(reportResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        End If

    End Function

    ' Gets the user defined fields specifically assigned to a user.
    Public Function WRViewUserUDFS(Con As ConnectionSchema) As List(Of VDMDefinedField)
        ' RealUser starts as DOMAIN\name for a trusted connection, but any non-empty stored
        ' UserName overrides it. A trusted connection with UserName "admin" therefore sends
        ' "admin".
        Dim RealUser As String = If(Con.DConnection.Trusted, Environment.UserDomainName & "\" & Environment.UserName, Con.DConnection.UserName)
        ' In VB a Nothing string compares equal to "", so a Nothing UserName leaves the Windows
        ' identity in place, just as an empty one does.
        If Con.DConnection.UserName <> "" Then
            RealUser = Con.DConnection.UserName
        End If
        Dim openParameters As New WROpenParameter With {
             .UserName = AES_Encrypt(RealUser, Con.DConnection.APIKey),
             .Password = AES_Encrypt(Con.DConnection.Password & SplitString & VDMSettings.CompanyID, Con.DConnection.APIKey)
             }


        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/UserUDF"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/UserUDF"
        End If

        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(openParameters, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, content).GetAwaiter().GetResult()
        ' On success the body is parsed as a list of VDMDefinedField. On failure the body is
        ' logged and then parsed the same way.
        If loginResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of List(Of VDMDefinedField))(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            WriteLog(ProcessID, RunInfo.View.ViewName, loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult(), False, "", "Error", 8972, Con, Nothing)

            Return JsonConvert.DeserializeObject(Of List(Of VDMDefinedField))(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        End If

    End Function

    ''' <summary>
    ''' Only ViewName is set, and it is sent as given. Unlike publishing, there is no
    ''' Path.GetFileName trimming, so a full path would be sent whole.
    ''' </summary>
    Public Function WROpenReport(Con As ConnectionSchema, ViewName As String) As TableResult
        Dim viewInfo As New WRPublishParameter With {
            .ViewName = ViewName
    }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/OpenReport"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/OpenReport"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim openResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        Return JsonConvert.DeserializeObject(Of TableResult)(openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function


    ''' <summary>
    ''' ViewID and StorageID are sent under the viewID and completedID properties of the request.
    ''' </summary>
    Public Function WROpenCompletedReport(Con As ConnectionSchema, ViewID As String, StorageID As String) As OpenCompletedResult
        Dim viewInfo As New OpenCompletedParameter() With {
            .viewID = ViewID,
            .completedID = StorageID
        }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/OpenCompletedReport"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/OpenCompletedReport"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(viewInfo, Formatting.Indented), Encoding.UTF8, "application/json")

        ' Progress is logged against the application's currently selected connection rather than
        ' Con, and under CQVFileName rather than the view name.
        WriteLog(ProcessID, CQVFileName, "Sending request for completed view/data.", False, "WROpenCompletedReport", "Info", 11472, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)


        Dim openResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        ' Only success writes the second log entry. Both branches deserialize the body the same
        ' way, so an error reply must also parse as OpenCompletedResult or the call throws.
        If openResponse.IsSuccessStatusCode Then
            WriteLog(ProcessID, CQVFileName, "Data recieved, deserializing. ", False, "WROpenCompletedReport", "Info", 11473, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)


            Return JsonConvert.DeserializeObject(Of OpenCompletedResult)(openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            Return JsonConvert.DeserializeObject(Of OpenCompletedResult)(openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())
        End If

    End Function

    Public Function WRTestConnection(Con As ConnectionSchema) As String

        'Send an empty JSON string as the body.
        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject("", Formatting.Indented), Encoding.UTF8, "application/json")

        ' Any exception, such as an unreachable server, a bad URL or a timeout, is swallowed and
        ' falls through to the final return. The caller sees the same "Error" text as for a
        ' non-success status and can't tell the two apart.
        Try
            Dim requestUrl As String = ""
            If Con.DConnection.SelectedProduct = "True" Then
                requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/TestConnection"
            Else
                requestUrl = Con.DConnection.Server & "/api/VDM/TestConnection"
            End If

            Dim openResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

            If openResponse.IsSuccessStatusCode Then
                ' On success the body is returned unparsed.
                Return openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Else
                Return "Error"
            End If

        Catch ex As Exception

        End Try

        Return "Error"

    End Function

    Public Function WROpenConnection(Con As ConnectionSchema, Reset As Boolean) As String


        'Opens a cookie contained connection to the WR API
        If Reset = True Then
            ' Reset disposes the old client and handler, if any, and builds new ones. The fresh
            ' CookieContainer drops the previous session's cookies, and the handler sends default
            ' Windows credentials only for trusted connections. Without Reset the existing
            ' Con.client is reused, so it must already exist.
            Con.client?.Dispose()
            Con.handler?.Dispose()
            Con.cookieContainer = New System.Net.CookieContainer()
            Con.handler = New System.Net.Http.HttpClientHandler() With {.CookieContainer = Con.cookieContainer, .UseDefaultCredentials = Con.DConnection.Trusted}
            Con.client = New System.Net.Http.HttpClient(Con.handler)
            ' This replaces HttpClient's default 100-second timeout, so slow queries and downloads
            ' on the shared client wait for up to 24 hours before failing.
            Con.client.Timeout = TimeSpan.FromHours(24)

        End If


        'Opens logn in to api and retrieves session cookie. Status can be returned.

        Dim openParameters As WROpenParameter = WRLoginParameters(Con.DConnection, VDMSettings.CompanyID)
        Dim requestUrl As String = ""

        ' SelectedProduct is checked before Trusted, so a trusted connection with SelectedProduct
        ' "True" still uses the extapi login. Otherwise trusted connections use LoginAD and all
        ' others use Login.
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIAuthentication/Login"
        ElseIf Con.DConnection.Trusted Then
            requestUrl = Con.DConnection.Server & "/api/VDMAccount/LoginAD"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDMAccount/Login"
        End If


        Dim json As String = JsonConvert.SerializeObject(openParameters, Formatting.Indented)
        Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(openParameters, Formatting.Indented), Encoding.UTF8, "application/json")
        ' The login response is kept on Con.openResponse rather than in a local variable, so it
        ' stays reachable through the connection object after this call.
        Con.openResponse = Con.client.PostAsync(requestUrl, content).GetAwaiter().GetResult()

        If Con.openResponse.IsSuccessStatusCode Then
            Dim openResult As String = Con.openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim vdmoToken As New OktaToken()
            ' If the body isn't token JSON, the exception is swallowed. vdmoToken then stays the
            ' fresh instance, or becomes Nothing for a "null" body, and no bearer header is set;
            ' the function still returns "Success".
            Try
                vdmoToken = JsonConvert.DeserializeObject(Of OktaToken)(openResult)
                Con.client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", vdmoToken.AccessToken)
            Catch ex As Exception

            End Try


            Dim cookieContainer = Con.cookieContainer.GetCookies(New Uri(requestUrl))


            ' "MFA" is returned only when a token parsed and its MFA flag is True. A failed parse
            ' or a Nothing token falls through to "Success".
            If vdmoToken IsNot Nothing AndAlso vdmoToken.MFA = True Then
                Return "MFA"
            Else
                Return "Success"
            End If

        Else
            ' A failed login returns the server's body text, so the caller distinguishes a failure
            ' from "Success" and "MFA" by the text alone.
            Return Con.openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        End If



    End Function

    Public Function WRGetDatabaseInformation(Con As ConnectionSchema) As TableResult

        ' Only ConnectionName is filled in, and the reply is parsed as a TableResult without any
        ' status check.
        Dim qParam As WRParameter = New WRParameter With {
       .ConnectionName = Con.DConnection.Database
   }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/GetDataSourceInformation"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/GetDataSourceInformation"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        Dim ValueList As TableResult = JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Return ValueList

    End Function

    Public Function WRGetWRInformation(Con As ConnectionSchema) As TableResult

        ' Follows the same pattern as WRGetDatabaseInformation, but uses the GetWRInformation
        ' route.
        Dim qParam As WRParameter = New WRParameter With {
       .ConnectionName = Con.DConnection.Database
   }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/GetWRInformation"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/GetWRInformation"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        Dim ValueList As TableResult = JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Return ValueList

    End Function

    Public Function WRGetSelectPlatformType(Con As ConnectionSchema) As String


        Dim qParam As WRParameter = New WRParameter With {
       .ConnectionName = Con.DConnection.Database
   }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/GetSelectPlatformType"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/GetSelectPlatformType"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        ' For extapi connections the answer is always "True", whether or not the request
        ' succeeded. On the api route a success returns the body text and a failure returns an
        ' empty string.
        If loginResponse.IsSuccessStatusCode Then
            If Con.DConnection.SelectedProduct = "True" Then
                Return "True"
            Else
                Dim completedCheck As String = loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                Return completedCheck
            End If


        Else
            If Con.DConnection.SelectedProduct = "True" Then
                Return "True"
            Else
                Return ""
            End If
        End If


    End Function


    Public Function WRGetSchema(Con As ConnectionSchema, TableType As String, TableName As String, TableSchema As String) As TableResult

        ' Narrows the schema request to a single table by filling in TableType, TableName and
        ' TableSchema along with the Database name.
        Dim qParam As WRParameter = New WRParameter With {
       .TableType = TableType,
       .TableName = TableName,
       .TableSchema = TableSchema,
       .ConnectionName = Con.DConnection.Database
   }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/GetSchema"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/GetSchema"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        Dim ValueList As TableResult = JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Return ValueList

    End Function
    Public Function WRGetSchema(Con As ConnectionSchema, TableType As String) As TableResult

        ' Sends only TableType and the Database name, leaving TableName and TableSchema unset;
        ' otherwise it matches the four-argument overload.
        Dim qParam As WRParameter = New WRParameter With {
       .TableType = TableType,
       .ConnectionName = Con.DConnection.Database
   }

        Dim requestUrl As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            requestUrl = Con.DConnection.Server & "/extapi/VDMAPIQuaneVo/GetSchema"
        Else
            requestUrl = Con.DConnection.Server & "/api/VDM/GetSchema"
        End If

        Dim json As StringContent = New StringContent(JsonConvert.SerializeObject(qParam, Formatting.Indented), Encoding.UTF8, "application/json")

        Dim loginResponse As HttpResponseMessage = Con.client.PostAsync(requestUrl, json).GetAwaiter().GetResult()

        Dim ValueList As TableResult = JsonConvert.DeserializeObject(Of TableResult)(loginResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Return ValueList

    End Function
End Module
