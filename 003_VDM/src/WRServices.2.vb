' Wraps each remote VDM operation in a blocking HTTP POST and returns the server's reply as a
' TableResult, a string list, a result object or raw text. Each method fills a parameter object
' and chooses an /extapi or /api route from SelectedProduct. It serializes the object to UTF-8
' JSON, posts it and deserializes the body. WROpenConnection must run first with Reset True: it
' creates the client, handler and cookie container that the other ConnectionSchema calls reuse,
' and it installs the bearer header they depend on. Credentials sent in a body are AES-encrypted
' with the connection's APIKey.
Option Compare Text

Imports BRATAREX.Models.Api
Imports Newtonsoft.Json
Imports System.Net.Http
Imports BRATAREX.Classes
Imports System.Text

''' <summary>
''' Option Compare Text makes every SelectedProduct = "True" test in this module case-insensitive,
''' so "true" or "TRUE" also selects the /extapi/VDMAPIQuaneVo routes. Any other value, including
''' an empty string, selects the /api/VDM routes.
''' </summary>
Module WRServices
#Region "Test and Open"
    ''' <summary>
    ''' Unlike the other calls, this one takes a bare DatabaseConnection and a caller-supplied
    ''' HttpClient. The request and response are disposed here.
    ''' </summary>
    Public Function WRStandardQuery(ByVal Con As DatabaseConnection, ByVal Query As String, ByVal client As HttpClient) As TableResult

        ' The query text goes out unchanged, and the connection is named by Con.Database. The
        ' server is left to decide which data source the query runs against.
        Dim pub = New WRParameter With {
.Query = Query,
.ConnectionName = Con.Database
}
        Dim putURI As String = ""

        If Con.SelectedProduct = "True" Then
            putURI = (Con.Server & "/extapi/VDMAPIQuaneVo/SendQuery")
        Else
            putURI = (Con.Server & "/api/VDM/SendQuery")

        End If

        Using request = New HttpRequestMessage(HttpMethod.Post, putURI)

            ' Formatting.Indented only adds whitespace, so the server sees the same JSON members
            ' as a compact form would give.
            request.Content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
            ' Among the calls in this module, only this one sends the result-schema header, and
            ' the value is always "1".
            request.Headers.Add("X-QuaneVo-Result-Schema", "1")
            ' The status code is never checked. A success body and an error body are both handed
            ' to the TableResult deserializer, so a failure surfaces either as a parse exception
            ' or as a result built from the error JSON.
            Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()

                ' The body is read and deserialized before the Using blocks end, so the response
                ' and request are disposed only after the TableResult exists.
                Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())
            End Using

        End Using

    End Function
    ''' <summary>
    ''' Returns the response body text as it arrives, for success and failure statuses alike. The
    ''' caller has to tell a publish confirmation from an error message by its content.
    ''' </summary>
    Public Function WRPublishReport(ByVal Con As ConnectionSchema, ByVal ViewString As String) As String

        ' Only the file name of the current return view is published. For example,
        ' C:\Views\Sales.cqv becomes Sales.cqv.
        Dim pub = New WRPublishParameter With {
.ViewInfo = ViewString,
.ViewName = System.IO.Path.GetFileName(GlobalVars.RunInfo.ReturnView.ViewName)
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/PublishReport")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/PublishReport")

        End If

        ' The request goes through Con.client, so it carries the bearer header and session cookies
        ' that WROpenConnection set up. Nothing here adds credentials of its own.
        Dim bodyContent = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, bodyContent).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        Dim output As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        Return output
    End Function
    ''' <summary>
    ''' This overload takes the view name from the caller instead of GlobalVars.RunInfo. It is
    ''' reduced to its file name the same way.
    ''' </summary>
    Public Function WRPublishReport(ByVal Con As ConnectionSchema, ByVal ViewString As String, ByVal ViewName As String) As String

        ' The caller's name may be a full path. For example, D:\Reports\Q1.cqv is sent as Q1.cqv,
        ' so the server never sees the local folder.
        Dim pub = New WRPublishParameter With {
.ViewInfo = ViewString,
.ViewName = System.IO.Path.GetFileName(ViewName)
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/PublishReport")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/PublishReport")

        End If

        Dim bodyContent = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, bodyContent).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        Dim output As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        Return output
    End Function
    ''' <summary>
    ''' The body always names the field "Test3" and the user "Administrator". From Con the call uses
    ''' only the server, the product switch and the logged-in client, and it posts to the
    ''' RemoveUserDefinedField route.
    ''' </summary>
    Public Function WRUpdateUserUDF(ByVal Con As ConnectionSchema) As String

        Dim pub = New UDFParameter With {
.definedFieldName = "Test3",
.user = "Administrator"
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/RemoveUserDefinedField")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/RemoveUserDefinedField")

        End If

        ' As with the publish calls, the raw body text is returned whatever the status code.
        Dim bodyContent = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, bodyContent).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        Dim output As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        Return output
    End Function
    Public Function WRViewReports(ByVal Con As ConnectionSchema) As TableResult

        ' An empty WRPublishParameter is posted just to satisfy the JSON body. The server
        ' identifies the user from the login session.
        Dim pub = New WRPublishParameter

        ' Serializing a parameterless WRPublishParameter yields an object whose members keep their
        ' default values.
        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim putURI As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/Reports")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/Reports")
        End If

        ' The status is not checked, so an error reply still goes to the TableResult deserializer.
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        Return JsonConvert.DeserializeObject(Of TableResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function
    Public Function WRViewCompletedReports(ByVal Con As ConnectionSchema) As TableResult

        Dim pub = New WROpenParameter With {
.UserName = AES.AES_Encrypt(If(Con.DConnection.Trusted, Environment.UserDomainName + "\" +
 Environment.UserName, Con.DConnection.UserName), Con.DConnection.APIKey),
.Password = AES.AES_Encrypt(Con.DConnection.Password + GlobalVars.SplitString + GlobalVars.VDMSettings.CompanyID, Con.DConnection.APIKey)
}
        Dim putURI As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/CompletedReports")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/CompletedReports")
        End If

        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        ' The body is read a second time on the error path. HttpClient buffers the whole response
        ' by default, so both reads return the same text.
        If (msgout) Then
            Return JsonConvert.DeserializeObject(Of TableResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            Dim output As String = responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            ' Failures are logged with the raw response body and event number 8792. This path
            ' reads GlobalVars.RunInfo.View, which must be set whenever an error can occur.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, output, False, "WRViewCompletedReports", "Error", 8792, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of TableResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        End If


    End Function
    ''' <summary>
    ''' Returns the server's connection names as a plain string list, with the same empty-body
    ''' request shape as WRViewReports.
    ''' </summary>
    Public Function WRViewConnections(ByVal Con As ConnectionSchema) As List(Of String)

        Dim pub = New WRPublishParameter

        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/Connections")

        Else
            putURI = (Con.DConnection.Server + "/api/VDM/Connections")
        End If


        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        If (msgout) Then
            Return JsonConvert.DeserializeObject(Of List(Of String))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            ' Unlike WRViewCompletedReports, the log records the HTTP method and request URI
            ' rather than the body, under event number 8922. The body is still deserialized and
            ' returned afterwards.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, responseObj.RequestMessage.Method.ToString() & " " & responseObj.RequestMessage.RequestUri.ToString(), False, "WRViewConnections", "Error", 8922, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of List(Of String))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())
        End If

    End Function
    ''' <summary>
    ''' Same request and error handling as WRViewConnections, but against the UDFS route and logged
    ''' under event number 8925.
    ''' </summary>
    Public Function WRViewUDFS(ByVal Con As ConnectionSchema) As List(Of String)

        Dim pub = New WRPublishParameter

        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim putURI As String = ""
        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/UDFS")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/UDFS")
        End If
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        If (msgout) Then
            Return JsonConvert.DeserializeObject(Of List(Of String))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, responseObj.RequestMessage.Method.ToString() & " " & responseObj.RequestMessage.RequestUri.ToString(), False, "WRViewUDFS", "Error", 8925, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of List(Of String))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())
        End If


    End Function
    Public Function WRViewUserUDFS(ByVal Con As ConnectionSchema) As List(Of VDMDefinedField)

        ' The trusted Windows identity is only a fallback. A non-empty stored UserName replaces it
        ' on the next lines.
        Dim userNamePass As String = If(Con.DConnection.Trusted, Environment.UserDomainName + "\" + System.Environment.UserName, Con.DConnection.UserName)
        If Not Con.DConnection.UserName = "" Then
            userNamePass = Con.DConnection.UserName
        End If
        ' The password part is built exactly as in WRViewCompletedReports: Password, SplitString
        ' and CompanyID, encrypted with APIKey.
        Dim pub = New WROpenParameter With {
.UserName = AES.AES_Encrypt(userNamePass, Con.DConnection.APIKey),
.Password = AES.AES_Encrypt(Con.DConnection.Password + GlobalVars.SplitString + GlobalVars.VDMSettings.CompanyID, Con.DConnection.APIKey)
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/UserUDF")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/UserUDF")
        End If

        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        If (msgout) Then
            Return JsonConvert.DeserializeObject(Of List(Of VDMDefinedField))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())


        Else
            ' The error log here passes an empty method name and event number 8972, and it records
            ' the response body.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult(), False, "", "Error", 8972, Con, Nothing)
            Return JsonConvert.DeserializeObject(Of List(Of VDMDefinedField))(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())


        End If

    End Function
    ''' <summary>
    ''' Unlike the publish calls, ViewName is sent exactly as given, with no reduction to a file
    ''' name.
    ''' </summary>
    Public Function WROpenReport(ByVal Con As ConnectionSchema, ByVal ViewName As String) As TableResult

        Dim pub = New WRPublishParameter With {
.ViewName = ViewName
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/OpenReport")

        Else
            putURI = (Con.DConnection.Server + "/api/VDM/OpenReport")
        End If

        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        Dim msgout As Boolean = responseObj.IsSuccessStatusCode
        Return JsonConvert.DeserializeObject(Of TableResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function
    Public Function WROpenCompletedReport(ByVal Con As ConnectionSchema, ByVal ViewID As String, ByVal StorageID As String) As OpenCompletedResult

        ' The caller's StorageID is sent in the completedID member, next to the viewID.
        Dim pub = New OpenCompletedParameter With {
.viewID = ViewID,
.completedID = StorageID
}
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/OpenCompletedReport")

        Else
            putURI = (Con.DConnection.Server + "/api/VDM/OpenCompletedReport")
        End If

        Dim contentObj = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")

        ' Both log entries here are written against the application's currently selected
        ' connection, not the Con passed in.
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Sending request for completed view/data.", False, "WROpenCompletedReport", "Info", 11472, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        ' The first log entry is written before the request is sent, so a hang or an exception
        ' during the post leaves only the "Sending request" entry behind.
        Dim responseObj As HttpResponseMessage = Con.client.PostAsync(putURI, contentObj).GetAwaiter().GetResult()
        If responseObj.IsSuccessStatusCode Then

            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Data recieved, deserializing. ", False, "WROpenCompletedReport", "Info", 11473, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            ' A second log entry marks the point between receiving the data and deserializing it.
            ' Together the two entries show whether time went to the transfer or to the parse.
            Return JsonConvert.DeserializeObject(Of OpenCompletedResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())

        Else
            ' A failure status writes no log entry, and the error body is deserialized into
            ' OpenCompletedResult just like a success body.
            Return JsonConvert.DeserializeObject(Of OpenCompletedResult)(responseObj.Content.ReadAsStringAsync().GetAwaiter().GetResult())


        End If


    End Function
    ''' <summary>
    ''' Returns the server's body text on success. Callers detect failure only by comparing the
    ''' result with "Error", so a server body that is literally Error cannot be told apart.
    ''' </summary>
    Public Function WRTestConnection(ByVal Con As ConnectionSchema) As String

        ' The body is the JSON encoding of an empty string, i.e. the two characters "".
        Dim content = New StringContent(JsonConvert.SerializeObject("", Formatting.Indented), Encoding.UTF8, "application/json")
        Try
            Dim putURI As String = ""

            ' A missing Con.DConnection or Con.client throws inside the Try and ends as "Error"
            ' rather than propagating.
            If Con.DConnection.SelectedProduct = "True" Then
                putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/TestConnection")

            Else
                putURI = (Con.DConnection.Server + "/api/VDM/TestConnection")

            End If
            Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
            ' Every failure, whether a non-success status or any exception while building or
            ' sending, collapses to the string "Error".
            If response.IsSuccessStatusCode Then
                Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Else
                Return "Error"
            End If

        Catch ex As Exception

        End Try

        Return "Error"

    End Function
    Public Function WROpenConnection(Con As ConnectionSchema, Reset As Boolean) As String

        ' With Reset False, Con.client and Con.cookieContainer must already exist. The cookie
        ' lookup after a successful login reads Con.cookieContainer directly.
        If Reset Then
            ' The old client is disposed before the handler it wraps. A reset then cannot leave a
            ' live client pointing at a disposed handler.
            If Con.client IsNot Nothing Then Con.client.Dispose()
            If Con.handler IsNot Nothing Then Con.handler.Dispose()
            ' A fresh cookie container drops every cookie from the previous session, so the login
            ' below starts without session cookies.
            Con.cookieContainer = New System.Net.CookieContainer()
            ' UseDefaultCredentials follows Trusted, so on trusted connections the Windows
            ' credentials of the current user are offered for integrated authentication.
            Con.handler = New HttpClientHandler() With {
.CookieContainer = Con.cookieContainer,
    .UseDefaultCredentials = Con.DConnection.Trusted
}
            Con.client = New HttpClient(Con.handler)
            ' All calls in this module block with GetAwaiter().GetResult(), so on this client the
            ' calling thread can wait up to 24 hours for one response.
            Con.client.Timeout = TimeSpan.FromHours(24)

        End If

        Dim pub = New WROpenParameter With {
.UserName = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey),
.Password = AES.AES_Encrypt(Con.DConnection.Password + GlobalVars.SplitString + GlobalVars.VDMSettings.CompanyID, Con.DConnection.APIKey)
}
        Dim putURI As String = ""

        ' The /extapi product has one Login route for both trusted and named users. Only the /api
        ' product switches to LoginAD for trusted connections.
        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIAuthentication/Login")
        Else
            If Con.DConnection.Trusted Then
                ' LoginAD is chosen only for /api trusted connections, where the handler supplies
                ' Windows credentials.
                putURI = (Con.DConnection.Server + "/api/VDMAccount/LoginAD")
            Else
                putURI = (Con.DConnection.Server + "/api/VDMAccount/Login")
            End If
        End If


        Dim jsonString = JsonConvert.SerializeObject(pub, Formatting.Indented)
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")

        ' Login seeds the state every later call in this module relies on. The bearer header is
        ' set on Con.client.DefaultRequestHeaders, and session cookies go into
        ' Con.cookieContainer. Calls such as WRViewReports send an empty body and carry no
        ' credentials of their own.
        Con.openResponse = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        If Con.openResponse.IsSuccessStatusCode Then
            Dim outputjson = Con.openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim oktaData = New OktaToken()
            ' If the body does not parse as an OktaToken, the exception is swallowed and no
            ' Authorization header is set. oktaData then keeps the freshly constructed instance.
            Try
                ' DeserializeObject can return Nothing, for example for a body of null. The next
                ' line then throws inside the Try, and the IsNot Nothing check below sends that
                ' case to "Success".
                oktaData = JsonConvert.DeserializeObject(Of OktaToken)(outputjson)
                ' Because the header goes on DefaultRequestHeaders, every later request through
                ' Con.client carries this token until the next reset or login replaces it.
                Con.client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", oktaData.AccessToken)
            Catch er As Exception

            End Try

            Dim baseUri = New Uri(putURI)
            Dim responceCookies = Con.cookieContainer.GetCookies(baseUri)
            ' Returns "MFA" when the token asks for a second factor, and "Success" otherwise. Any
            ' non-success status returns the raw response body instead.
            If oktaData IsNot Nothing AndAlso oktaData.MFA Then
                Return "MFA"
            Else
                Return "Success"
            End If

        Else
            Return Con.openResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        End If

    End Function
    ''' <summary>
    ''' Like the other information calls, the reply is deserialized without checking the status
    ''' code.
    ''' </summary>
    Public Function WRGetDatabaseInformation(ByVal Con As ConnectionSchema) As TableResult

        ' Schema and information requests name the data source by the connection's Database value,
        ' not by server or user.
        Dim pub = New WRParameter With {
        .ConnectionName = Con.DConnection.Database
        }
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/GetDataSourceInformation")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/GetDataSourceInformation")

        End If
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode

        Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function
    ''' <summary>
    ''' Same request shape as WRGetDatabaseInformation, with only the route changed.
    ''' </summary>
    Public Function WRGetWRInformation(ByVal Con As ConnectionSchema) As TableResult
        Dim pub = New WRParameter With {
        .ConnectionName = Con.DConnection.Database
        }
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/GetWRInformation")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/GetWRInformation")
        End If
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        ' The status is not checked before deserializing.
        Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function

    Public Function WRGetSelectPlatformType(ByVal Con As ConnectionSchema) As String
        ' The body names the data source by Database, as the information calls do.
        Dim pub = New WRParameter With {
        .ConnectionName = Con.DConnection.Database
        }
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/GetSelectPlatformType")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/GetSelectPlatformType")
        End If
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        If response.IsSuccessStatusCode Then
            ' On the /extapi product this always returns "True", whatever the status code. Only
            ' the /api product passes the response body back, or "" when the call fails.
            If Con.DConnection.SelectedProduct = "True" Then
                Return "True"
            Else
                Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            End If

        End If
        ' Reached only when the status is not a success.
        If Con.DConnection.SelectedProduct = "True" Then
            Return "True"
        Else
            Return ""
        End If


    End Function
    ''' <summary>
    ''' All three table identifiers are passed through exactly as given, together with the Database
    ''' value as ConnectionName.
    ''' </summary>
    Public Function WRGetSchema(ByVal Con As ConnectionSchema, TableType As String, TableName As String, TableSchema As String) As TableResult
        Dim pub = New WRParameter With {
        .TableType = TableType,
        .TableName = TableName,
        .TableSchema = TableSchema,
        .ConnectionName = Con.DConnection.Database
        }
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/GetSchema")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/GetSchema")
        End If
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        ' The reply is deserialized whatever the status, so a server error can come back as a
        ' TableResult built from the error JSON.
        Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function


    ''' <summary>
    ''' This overload leaves TableName and TableSchema unset, so they serialize as null. The server
    ''' is asked about the whole TableType rather than one table.
    ''' </summary>
    Public Function WRGetSchema(ByVal Con As ConnectionSchema, TableType As String) As TableResult
        ' The route and the response handling match the four-argument overload. Only the body
        ' differs.
        Dim pub = New WRParameter With {
        .TableType = TableType,
        .ConnectionName = Con.DConnection.Database
        }
        Dim putURI As String = ""

        If Con.DConnection.SelectedProduct = "True" Then
            putURI = (Con.DConnection.Server + "/extapi/VDMAPIQuaneVo/GetSchema")
        Else
            putURI = (Con.DConnection.Server + "/api/VDM/GetSchema")
        End If
        Dim content = New StringContent(JsonConvert.SerializeObject(pub, Formatting.Indented), System.Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Con.client.PostAsync(putURI, content).GetAwaiter().GetResult()
        Dim msgout As Boolean = response.IsSuccessStatusCode
        Return JsonConvert.DeserializeObject(Of TableResult)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())

    End Function
#End Region

End Module
