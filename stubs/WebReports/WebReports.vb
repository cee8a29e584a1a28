' Stands in for the web reports service that 003's web publishing and web connection type call (api/VDMAccount/Login, api/VDM/..., and the extapi routes of its API-key product): a local server on 127.0.0.1:PORT that checks the user given at start, keeps published views and completed runs in its data folder and hands schema and queries on to the MySQL databases its connections name.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports MySql.Data.MySqlClient

Public Module WebReports
    ' 003 joins the password and its company ID with this text before it encrypts them (WRServices.WRLoginParameters).
    Private Const SplitString As String = "Br!dgeW0rksSplITSTRING"
    ' The names a completed run's folder holds beside its view.
    Private ReadOnly RunFiles As String() = {"Output.json", "Output.xml", "Parameters.json", "Message.txt"}
    Private ReadOnly Connections As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Sessions As New Dictionary(Of String, (User As String, Route As String, Expires As Date))
    Private UserName, Password, ReportsFolder, CompletedFolder, FieldsFile As String
    Private ApiKey As String = ""
    Private ProductVersion As String = GetType(WebReports).Assembly.GetName().Version.ToString(3)

    ''' <summary>WebReports PORT --user NAME --password PASSWORD --connection NAME=CONNECTIONSTRING [--connection ...] [--apikey KEY] [--appkey COMPANYID+LICENCEKEY] [--data DIR] [--version X.Y.Z].
    ''' With --appkey the connection strings are the ones App Settings (WRConnectionForm) encrypts with that text.</summary>
    Public Function Main(args As String()) As Integer
        Dim port As Integer, data = "WebReportsData", appKey As String = Nothing, named As New List(Of String)
        For i = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--user" : UserName = args(i + 1)
                Case "--password" : Password = args(i + 1)
                Case "--apikey" : ApiKey = args(i + 1)
                Case "--appkey" : appKey = args(i + 1)
                Case "--connection" : named.Add(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--version" : ProductVersion = args(i + 1)
            End Select
        Next
        If args.Length = 0 OrElse Not Integer.TryParse(args(0), port) OrElse UserName Is Nothing OrElse Password Is Nothing OrElse Not named.All(Function(n) n.IndexOf("="c) > 0) OrElse named.Count = 0 Then
            Console.Error.WriteLine("usage: WebReports PORT --user NAME --password PASSWORD --connection NAME=CONNECTIONSTRING [--connection ...] [--apikey KEY] [--appkey COMPANYID+LICENCEKEY] [--data DIR] [--version X.Y.Z]")
            Return 2
        End If
        For Each item In named
            Dim value = item.Substring(item.IndexOf("="c) + 1)
            Connections(item.Substring(0, item.IndexOf("="c))) = If(appKey Is Nothing, value, Decrypt(value, appKey))
        Next
        ReportsFolder = Path.Combine(data, "Reports")
        CompletedFolder = Path.Combine(data, "Completed")
        FieldsFile = Path.Combine(data, "UserFields.tsv")
        Directory.CreateDirectory(ReportsFolder)
        Directory.CreateDirectory(CompletedFolder)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Web reports stand-in listening on http://127.0.0.1:{port}/ (connections: {String.Join(", ", Connections.Keys)}; data: {Path.GetFullPath(data)})")
        Do
            Dim context = listener.GetContext()
            Task.Run(Sub() Serve(context))
        Loop
    End Function

    Private Sub Serve(context As HttpListenerContext)
        Dim response = context.Response
        Try
            Dim body As JObject
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = If(TryCast(JsonConvert.DeserializeObject(Of JToken)(reader.ReadToEnd()), JObject), New JObject())
            End Using
            Dim parts = context.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Select Case If(parts.Length = 3 AndAlso context.Request.HttpMethod = "POST", parts(0) & "/" & parts(1), "")
                Case "api/VDMAccount", "extapi/VDMAPIAuthentication"
                    If parts(2) = "Login" OrElse parts(2) = "LoginAD" Then
                        Login(response, parts, body)
                    Else
                        WriteText(response, 404, "No such call: " & context.Request.Url.AbsolutePath)
                    End If
                Case "api/VDM", "extapi/VDMAPIQuaneVo"
                    Dim session = FindSession(context.Request.Headers("Authorization"))
                    If session.User Is Nothing Then
                        WriteJson(response, 401, Message("Authorization has been denied for this request."))
                    Else
                        Answer(context, parts(2), body, session)
                    End If
                Case Else
                    WriteText(response, 404, $"No such call: {context.Request.HttpMethod} {context.Request.Url.AbsolutePath}")
            End Select
        Catch failure As Exception
            Try
                WriteJson(response, 500, Message(failure.Message))
            Catch
            End Try
        Finally
            Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath} {response.StatusCode}")
            Try
                response.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>The user and password come AES-encrypted with the connection's API key, the password followed by the split text and the company ID.</summary>
    Private Sub Login(response As HttpListenerResponse, parts As String(), body As JObject)
        Dim user = Decrypt(body.Value(Of String)("UserName"), ApiKey)
        Dim secret = If(Decrypt(body.Value(Of String)("Password"), ApiKey), "").Split({SplitString}, StringSplitOptions.None)(0)
        If Not String.Equals(user, UserName, StringComparison.OrdinalIgnoreCase) OrElse secret <> Password Then
            WriteText(response, 401, "Invalid user name or password.")
            Return
        End If
        Dim token = Guid.NewGuid().ToString("N"), expires = Date.UtcNow.AddHours(8)
        SyncLock Sessions
            Sessions(token) = (UserName, parts(0), expires)
        End SyncLock
        WriteJson(response, 200, New JObject From {{"LoginMethod", parts(2)}, {"AccessToken", token}, {"expires_in", 8 * 3600}, {"ExpiresAt", expires}, {"Scope", parts(0)}, {"token_type", "Bearer"}, {"MFA", False}})
    End Sub

    Private Function FindSession(authorization As String) As (User As String, Route As String, Expires As Date)
        Dim found As (User As String, Route As String, Expires As Date) = Nothing
        Dim token = If(authorization, "").Replace("Bearer ", "").Trim()
        SyncLock Sessions
            If Sessions.TryGetValue(token, found) AndAlso found.Expires < Date.UtcNow Then
                Sessions.Remove(token)
                found = Nothing
            End If
        End SyncLock
        Return found
    End Function

    Private Sub Answer(context As HttpListenerContext, action As String, body As JObject, session As (User As String, Route As String, Expires As Date))
        Dim response = context.Response
        Dim name = body.Value(Of String)("ConnectionName")
        Select Case action
            Case "Connections"
                WriteJson(response, 200, New JArray(Connections.Keys))
            Case "GetSchema"
                ' ADO.NET restrictions: catalog, schema, table.
                Database(response, name, Function(con) Table(con.GetSchema(body.Value(Of String)("TableType"), {Nothing, body.Value(Of String)("TableSchema"), body.Value(Of String)("TableName")}), False))
            Case "SendQuery"
                Database(response, name, Function(con)
                                             Dim rows As New DataTable()
                                             Using adapter As New MySqlDataAdapter(body.Value(Of String)("Query"), con)
                                                 adapter.Fill(rows)
                                             End Using
                                             Return Table(rows, context.Request.Headers("X-QuaneVo-Result-Schema") = "1")
                                         End Function)
            Case "GetDataSourceInformation"
                Database(response, name, Function(con) Table(con.GetSchema("DataSourceInformation"), False))
            Case "TestConnection"
                For Each connectionString In Connections.Values
                    Using con As New MySqlConnection(connectionString)
                        con.Open()
                    End Using
                Next
                WriteText(response, 200, "Success")
            Case "GetSelectPlatformType"
                ' "True" when the session logged in through the API-key product's routes.
                If Connections.ContainsKey(If(name, "")) Then WriteText(response, 200, (session.Route = "extapi").ToString()) Else WriteText(response, 404, $"No connection named '{name}'.")
            Case "GetWRInformation"
                WriteJson(response, 200, TableResult(JsonConvert.SerializeObject({New With {.Version = ProductVersion, .UserName = session.User, .Connections = Connections.Count}})))
            Case "PublishReport"
                Dim viewName = Path.GetFileName(If(body.Value(Of String)("ViewName"), ""))
                If viewName = "" Then
                    WriteText(response, 400, "The view has no name.")
                Else
                    File.WriteAllText(Path.Combine(ReportsFolder, viewName), If(body.Value(Of String)("ViewInfo"), ""))
                    WriteText(response, 200, "Success")
                End If
            Case "Reports"
                ' The Open dialog (WRServices.WRViewReports) reads ViewName; MCP's QuaneVo client reads Name and Category. The stand-in keeps no categories.
                Dim rows = New DirectoryInfo(ReportsFolder).GetFiles().OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).Select(Function(f) New With {.ViewName = f.Name, .Published = f.LastWriteTimeUtc, .Size = f.Length, .Name = f.Name, .Category = CStr(Nothing)})
                WriteJson(response, 200, TableResult(JsonConvert.SerializeObject(rows)))
            Case "OpenReport"
                Dim view = Path.Combine(ReportsFolder, Path.GetFileName(If(body.Value(Of String)("ViewName"), "")))
                If File.Exists(view) Then WriteJson(response, 200, TableResult(File.ReadAllText(view))) Else WriteJson(response, 404, Message($"The view '{body.Value(Of String)("ViewName")}' is not published."))
            Case "CompletedReports"
                ' A completed run is a folder (its storage ID) that holds the view run and what RunFiles names.
                Dim rows = New DirectoryInfo(CompletedFolder).GetDirectories().OrderBy(Function(d) d.Name).SelectMany(
                    Function(d) d.GetFiles().Where(Function(f) Not RunFiles.Contains(f.Name)).Take(1).Select(Function(f) New With {.ViewID = f.Name, .StorageID = d.Name, .Completed = d.LastWriteTimeUtc}))
                WriteJson(response, 200, TableResult(JsonConvert.SerializeObject(rows)))
            Case "OpenCompletedReport"
                Dim run = Path.Combine(CompletedFolder, Path.GetFileName(If(body.Value(Of String)("completedID"), "")))
                Dim view = Path.Combine(run, Path.GetFileName(If(body.Value(Of String)("viewID"), "")))
                Dim part = Function(file As String) If(IO.File.Exists(Path.Combine(run, file)), IO.File.ReadAllText(Path.Combine(run, file)), Nothing)
                If Not File.Exists(view) Then
                    WriteJson(response, 404, Message($"No completed run '{body.Value(Of String)("completedID")}' of '{body.Value(Of String)("viewID")}'."))
                Else
                    WriteJson(response, 200, New JObject From {{"Message", If(part("Message.txt"), "Success")}, {"View", File.ReadAllText(view)}, {"Output", part("Output.json")}, {"OutputXml", part("Output.xml")}, {"Parameters", If(part("Parameters.json"), "[]")}})
                End If
            Case "UDFS"
                WriteJson(response, 200, New JArray(Fields().Select(Function(f) f(1)).Distinct()))
            Case "UserUDF"
                WriteJson(response, 200, New JArray(Fields().Where(Function(f) String.Equals(f(0), session.User, StringComparison.OrdinalIgnoreCase)).Select(Function(f) New JObject From {{"QueryValue", f(1)}, {"Value", f(2)}})))
            Case "RemoveUserDefinedField"
                SyncLock Sessions
                    Dim all = Fields()
                    Dim kept = all.Where(Function(f) Not (String.Equals(f(0), body.Value(Of String)("user"), StringComparison.OrdinalIgnoreCase) AndAlso f(1) = body.Value(Of String)("definedFieldName"))).ToList()
                    If kept.Count = all.Count Then
                        WriteText(response, 404, $"User '{body.Value(Of String)("user")}' has no field '{body.Value(Of String)("definedFieldName")}'.")
                    Else
                        File.WriteAllLines(FieldsFile, kept.Select(Function(f) String.Join(vbTab, f)))
                        WriteText(response, 200, "Success")
                    End If
                End SyncLock
            Case Else
                WriteText(response, 404, "No such call: " & context.Request.Url.AbsolutePath)
        End Select
    End Sub

    ''' <summary>The user-defined fields: lines of user, the text a query holds (QueryValue) and the user's value, tab-separated.</summary>
    Private Function Fields() As List(Of String())
        If Not File.Exists(FieldsFile) Then Return New List(Of String())
        Return File.ReadAllLines(FieldsFile).Select(Function(line) line.Split(ControlChars.Tab)).Where(Function(f) f.Length = 3).ToList()
    End Function

    Private Sub Database(response As HttpListenerResponse, name As String, work As Func(Of MySqlConnection, JObject))
        Dim connectionString As String = Nothing
        If Not Connections.TryGetValue(If(name, ""), connectionString) Then
            WriteJson(response, 404, Message($"No connection named '{name}'."))
            Return
        End If
        Try
            Using con As New MySqlConnection(connectionString)
                con.Open()
                WriteJson(response, 200, work(con))
            End Using
        Catch failure As MySqlException
            WriteJson(response, 400, Message(failure.Message))
        End Try
    End Sub

    ''' <summary>Rows as 003 reads them (TableResult): Result holds them as JSON, with their column types (schema version 1) when the caller asks;
    ''' the connections are MySQL ones, the type's name as 003 gives it.</summary>
    Private Function Table(rows As DataTable, withSchema As Boolean) As JObject
        Dim result = TableResult(JsonConvert.SerializeObject(rows))
        result("ConnectionType") = "MySQL"
        If withSchema Then
            result("Schema") = New JObject From {{"Version", 1}, {"Columns", New JArray(rows.Columns.Cast(Of DataColumn)().Select(
                Function(c) New JObject From {{"Name", c.ColumnName}, {"DataType", c.DataType.FullName}, {"DateTimeMode", If(c.DataType Is GetType(Date), CInt(c.DateTimeMode), CType(Nothing, Integer?))}}))}}
        End If
        Return result
    End Function

    Private Function TableResult(json As String) As JObject
        Return New JObject From {{"Result", json}, {"Message", "Success"}}
    End Function

    Private Function Message(text As String) As JObject
        Return New JObject From {{"Message", text}}
    End Function

    ''' <summary>The AES (ECB) that 003's AES_Encrypt writes: its key is the MD5 of the pass text between two salts, laid twice into 32 bytes.
    ''' Nothing when the text isn't encrypted with that pass.</summary>
    Private Function Decrypt(text As String, pass As String) As String
        Try
            Dim digest = MD5.Create().ComputeHash(Encoding.ASCII.GetBytes("YOUR_SALT_PREFIX" & pass & "YOUR_SALT_SUFFIX"))
            Dim key(31) As Byte
            Array.Copy(digest, 0, key, 0, 16)
            Array.Copy(digest, 0, key, 15, 16)
            Using cipher = Aes.Create()
                cipher.Key = key
                cipher.Mode = CipherMode.ECB
                Dim data = Convert.FromBase64String(text)
                Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub WriteJson(response As HttpListenerResponse, status As Integer, json As JToken)
        WriteText(response, status, json.ToString(Formatting.None), "application/json")
    End Sub

    Private Sub WriteText(response As HttpListenerResponse, status As Integer, text As String, Optional contentType As String = "text/plain")
        Dim bytes = Encoding.UTF8.GetBytes(text)
        response.StatusCode = status
        response.ContentType = contentType & "; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
