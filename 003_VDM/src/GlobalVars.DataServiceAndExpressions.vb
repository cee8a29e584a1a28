' Gathers module-level helpers for data-service calls, error and email diagnostics, report field
' lists, historical table links and expression lookup. Each DataService* function serializes a
' StandardParameters body with credentials encrypted under the connection's APIKey. It posts that
' body to a named endpoint under DataServiceConnector and passes the request to
' ReadStandardQueryResult for the JSON reply. Historical links flow from ReadHistoricalLinks
' through AddOrReplaceHistoricalLink and HistoricalLinkIndexOf into the selected connection's
' list, and CompactHistoricalLinks merges duplicates. Expression lookup tries the view's embedded
' copies first and falls back to .vdmex files. Option Compare Text makes string = comparisons in
' this file case-insensitive.
Option Compare Text

Partial Module GlobalVars

    ''' <summary>
    ''' Reduces HTML to plain text in a fixed order. Script and style blocks go first, together with
    ''' their contents, so code or CSS never ends up in the text. Other tags then become spaces.
    ''' Entities are decoded only after the tags are gone, so an encoded "&amp;lt;b&amp;gt;"
    ''' survives as literal text instead of being stripped. Example:
    ''' "&lt;p&gt;A&amp;amp;B&lt;/p&gt;\n&lt;p&gt;C&lt;/p&gt;" becomes " A&amp;amp;B   C " and then
    ''' "A&amp;B C". Nothing yields "".
    ''' </summary>
    Private Function StripAceHtml(Html As String) As String
        Dim Value As String = If(Html, "")
        ' (?is) makes the match ignore case and cross line breaks. The lazy .*? ends each block at
        ' its first closing tag, so two script blocks do not swallow the text between them.
        Value = System.Text.RegularExpressions.Regex.Replace(Value, "(?is)<script[^>]*>.*?</script>", " ")
        Value = System.Text.RegularExpressions.Regex.Replace(Value, "(?is)<style[^>]*>.*?</style>", " ")
        Value = System.Text.RegularExpressions.Regex.Replace(Value, "(?is)<[^>]+>", " ")
        Value = System.Net.WebUtility.HtmlDecode(Value)
        Value = System.Text.RegularExpressions.Regex.Replace(Value, "\s+", " ").Trim
        Return Value
    End Function

    ''' <summary>
    ''' Collapses whitespace runs to single spaces and cuts the text to MaxLength characters plus
    ''' "..." when it is longer. Example: "a  b\ncd" with MaxLength 3 becomes "a b cd" (6
    ''' characters) and then "a b...". The result can be up to MaxLength + 3 long, and a negative
    ''' MaxLength makes Substring throw.
    ''' </summary>
    Private Function ReturnAceLogPreview(Value As String, MaxLength As Integer) As String
        Dim Result As String = System.Text.RegularExpressions.Regex.Replace(If(Value, ""), "\s+", " ").Trim
        If Result.Length > MaxLength Then Result = Result.Substring(0, MaxLength) + "..."
        Return Result
    End Function

    ''' <summary>
    ''' Logging must never break the caller. The inner Try falls back to an empty view name when
    ''' reading RunInfo.View.ViewName throws, and the outer Try swallows any failure of WriteLog
    ''' itself. Entries go under the source "AceStandardQuery" with the caller's Type and ID.
    ''' </summary>
    Private Sub WriteAceStandardQueryLog(Message As String, Type As String, ID As Integer)
        Try
            Dim ViewName As String = ""
            Try
                ViewName = RunInfo.View.ViewName
            Catch
            End Try
            WriteLog(ProcessID, ViewName, Message, False, "AceStandardQuery", Type, ID, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the data service's JSON answer to Request. The response is closed also when the read
    ''' fails.
    ''' </summary>
    Private Function ReadStandardQueryResult(Request As System.Net.WebRequest) As StandardQueryResult
        ' GetResponse sends the request and blocks for the reply. For HTTP, a non-success status
        ' raises WebException here, so callers see failures as exceptions rather than as a result
        ' object. The reader is declared second, so it is disposed before the response.
        Using WResponse As System.Net.WebResponse = Request.GetResponse(), SR As New System.IO.StreamReader(WResponse.GetResponseStream())
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of StandardQueryResult)(SR.ReadToEnd())
        End Using
    End Function

    ''' <summary>
    ''' Each DataService* function follows the same sequence: build the endpoint URL, serialize the
    ''' credentials, set method and headers, write the body, then read the reply. The user name is
    ''' encrypted with the connection's APIKey. The password is joined to VDMSettings.CompanyID with
    ''' SplitString before encryption, so both travel in one field. This call sends no table values.
    ''' </summary>
    Public Function DataServiceConnectionOpen(Con As ConnectionSchema) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DConnection.DataServiceConnector + "/OpenConnection")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey), .Password = AES.AES_Encrypt(Con.DConnection.Password + SplitString + VDMSettings.CompanyID, Con.DConnection.APIKey), .TableName = Nothing, .TableSchema = Nothing, .TableType = Nothing}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        ' ContentLength must be the UTF-8 byte count, not the character count: "é" is one
        ' character but two bytes. The framework rejects a request whose written body does not
        ' match the declared length.
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        ' The body has to be written and its stream closed before GetResponse. Once the stream is
        ' obtained, Method, ContentType and ContentLength can no longer be changed.
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Same exchange as DataServiceConnectionOpen, sent to /LoadTables. The only difference is
    ''' TableType, the one table value filled in.
    ''' </summary>
    Public Function DataServiceLoadTables(Con As ConnectionSchema, TableType As String) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DConnection.DataServiceConnector + "/LoadTables")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey), .Password = AES.AES_Encrypt(Con.DConnection.Password + SplitString + VDMSettings.CompanyID, Con.DConnection.APIKey), .TableName = Nothing, .TableSchema = Nothing, .TableType = TableType}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Same exchange, sent to /ResolveHost, with no table values.
    ''' </summary>
    Public Function DataServiceResolveHost(Con As ConnectionSchema) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DConnection.DataServiceConnector + "/ResolveHost")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey), .Password = AES.AES_Encrypt(Con.DConnection.Password + SplitString + VDMSettings.CompanyID, Con.DConnection.APIKey), .TableName = Nothing, .TableSchema = Nothing, .TableType = Nothing}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Same exchange, sent to /LoadTableColumns. This is the one call that fills TableName,
    ''' TableSchema and TableType together to identify a single table.
    ''' </summary>
    Public Function DataServiceLoadTableColumns(Con As ConnectionSchema, TableName As String, TableSchema As String, TableType As String) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DConnection.DataServiceConnector + "/LoadTableColumns")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey), .Password = AES.AES_Encrypt(Con.DConnection.Password + SplitString + VDMSettings.CompanyID, Con.DConnection.APIKey), .TableName = TableName, .TableSchema = TableSchema, .TableType = TableType}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Takes a DatabaseConnection directly rather than a ConnectionSchema and adds the Query text
    ''' to the body. It sends empty strings instead of Nothing for the table values, so those keys
    ''' appear as "" in the JSON rather than as null.
    ''' </summary>
    Public Function DataServiceStandardQuery(Con As DatabaseConnection, Query As String) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DataServiceConnector + "/StandardQuery")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.UserName, Con.APIKey), .Password = AES.AES_Encrypt(Con.Password + SplitString + VDMSettings.CompanyID, Con.APIKey), .Query = Query, .TableName = "", .TableSchema = "", .TableType = ""}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Same exchange, sent to /DataSourceInformation, with no table values.
    ''' </summary>
    Public Function DataServiceDataSourceInformation(Con As ConnectionSchema) As StandardQueryResult
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(Con.DConnection.DataServiceConnector + "/DataSourceInformation")
        Dim JSONParameters As String
        JSONParameters = Newtonsoft.Json.JsonConvert.SerializeObject(New StandardParameters With {.Username = AES.AES_Encrypt(Con.DConnection.UserName, Con.DConnection.APIKey), .Password = AES.AES_Encrypt(Con.DConnection.Password + SplitString + VDMSettings.CompanyID, Con.DConnection.APIKey), .TableName = Nothing, .TableSchema = Nothing, .TableType = Nothing}, Newtonsoft.Json.Formatting.Indented)
        Request.Method = "POST"
        Dim iRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JSONParameters)
        Request.ContentType = "application/json; charset=utf-8"
        Request.ContentLength = iRequest.Length
        Dim DS As System.IO.Stream = Request.GetRequestStream()
        DS.Write(iRequest, 0, iRequest.Length)
        DS.Close()
        Return ReadStandardQueryResult(Request)
    End Function

    ''' <summary>
    ''' Stamps the shared Usage record with installation, application, version, operating system,
    ''' time and .NET version, then sends it. Usage is replaced by a fresh record starting now only
    ''' after a successful send, so a failed send keeps the gathered data for the next attempt. All
    ''' errors are swallowed.
    ''' </summary>
    Public Sub SendUsage()
        Try
            Usage.InstallationID = VDMSettings.ID
            Usage.ApplicationID = GetAppID()
            Usage.Version = AppVersion().ToString()
            Usage.OperatingSystem = System.Environment.OSVersion.VersionString
            Usage.ActivityDate = Date.Now
            Usage.DotNetVersion = DotNETVersion
            LicenseService.SendUsage(Usage)
            Usage = New VDMUsage()
            Usage.StartTime = Date.Now
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain from the outer exception (level 0) inward and writes one
    ''' block per level. The type-specific sections are checked independently, not as alternatives.
    ''' SmtpFailedRecipientsException derives from SmtpFailedRecipientException, which derives from
    ''' SmtpException, so one exception can print all three SMTP sections. Nothing returns an empty
    ''' string.
    ''' </summary>
    Public Function GetExceptionDetails(ex As Exception) As String
        If ex Is Nothing Then Return String.Empty

        Dim Output As New System.Text.StringBuilder()
        Dim Level As Integer = 0

        Do While Not ex Is Nothing
            Output.AppendLine(String.Format("--- Exception Level {0} ---", Level))
            Output.AppendLine(String.Format("Type: {0}", ex.GetType().FullName))
            Output.AppendLine(String.Format("Message: {0}", ex.Message))

            If Not String.IsNullOrWhiteSpace(ex.Source) Then
                Output.AppendLine(String.Format("Source: {0}", ex.Source))
            End If

            If Not ex.TargetSite Is Nothing Then
                Output.AppendLine(String.Format("Target Site: {0}", ex.TargetSite))
            End If

            ' SqlException carries the server's error number, state and severity class. Its Errors
            ' collection can hold several messages from one batch, and each is listed with its
            ' procedure and line.
            Dim SqlEx As Microsoft.Data.SqlClient.SqlException = TryCast(ex, Microsoft.Data.SqlClient.SqlException)
            If Not SqlEx Is Nothing Then
                Output.AppendLine(String.Format("SQL Error Number: {0}", SqlEx.Number))
                Output.AppendLine(String.Format("SQL State: {0}", SqlEx.State))
                Output.AppendLine(String.Format("SQL Class: {0}", SqlEx.Class))

                For Each SqlError As Microsoft.Data.SqlClient.SqlError In SqlEx.Errors
                    Output.AppendLine(
                        String.Format("SQL Error Detail: Number={0}, ", SqlError.Number) +
                        String.Format("Message={0}, ", SqlError.Message) +
                        String.Format("Procedure={0}, ", SqlError.Procedure) +
                        String.Format("Line={0}", SqlError.LineNumber)
                    )
                Next
            End If

            Dim SmtpEx As System.Net.Mail.SmtpException = TryCast(ex, System.Net.Mail.SmtpException)
            If Not SmtpEx Is Nothing Then
                Output.AppendLine(String.Format("SMTP Status Code: {0}", SmtpEx.StatusCode))
            End If

            Dim SmtpRecipientEx As System.Net.Mail.SmtpFailedRecipientException = TryCast(ex, System.Net.Mail.SmtpFailedRecipientException)
            If Not SmtpRecipientEx Is Nothing Then
                Output.AppendLine(String.Format("SMTP Failed Recipient: {0}", SmtpRecipientEx.FailedRecipient))
            End If

            Dim SmtpRecipientsEx As System.Net.Mail.SmtpFailedRecipientsException = TryCast(ex, System.Net.Mail.SmtpFailedRecipientsException)
            If Not SmtpRecipientsEx Is Nothing Then
                For Each FailedRecipient As System.Net.Mail.SmtpFailedRecipientException In SmtpRecipientsEx.InnerExceptions
                    Output.AppendLine(
                        String.Format("SMTP Failed Recipient Detail: Recipient={0}, StatusCode={1}, Message={2}", FailedRecipient.FailedRecipient, FailedRecipient.StatusCode, FailedRecipient.Message)
                    )
                Next
            End If

            ' Data holds caller-attached key/value pairs. Each value is formatted through
            ' String.Format, so a Nothing value prints as empty.
            If Not ex.Data Is Nothing AndAlso ex.Data.Count > 0 Then
                For Each Key As Object In ex.Data.Keys
                    Output.AppendLine(String.Format("Data[{0}]: {1}", Key, ex.Data(Key)))
                Next
            End If

            If Not String.IsNullOrWhiteSpace(ex.StackTrace) Then
                Output.AppendLine("Stack Trace:")
                Output.AppendLine(ex.StackTrace)
            End If

            ' Following only InnerException ends the loop at the innermost exception of this
            ' single chain.
            ex = ex.InnerException
            Level += 1
        Loop

        Return Output.ToString()
    End Function

    ''' <summary>
    ''' Builds a tag that correlates the log lines of one send. The GUID's 32-digit "N" form is cut
    ''' to its first 12 hex digits and upper-cased, giving "email_send_id=" followed by 12
    ''' characters.
    ''' </summary>
    Public Function NewEmailSendLogId() As String
        Return "email_send_id=" + Guid.NewGuid().ToString("N").Substring(0, 12).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Builds one log line of "; "-separated key=value pairs describing a send. Recipients and
    ''' subject are reduced to counts and a length, while the sender address is written in full.
    ''' SMTP host, port and SSL appear only for SMTP profiles. A null mail, profile or attachment
    ''' list omits its part, but attachment_count is always written.
    ''' </summary>
    Public Function GetEmailSendContext(logId As String, profileName As String, mail As System.Net.Mail.MailMessage, profile As EmailProfile, attachmentPaths As IEnumerable(Of String)) As String
        Dim Context As New System.Text.StringBuilder()
        Context.Append(logId)
        Context.Append(String.Format("; profile={0}", profileName))

        If Not profile Is Nothing Then
            Context.Append(String.Format("; transport={0}", profile.Transport))
            ' delivery_method is written as the fixed value Network, not read from the profile.
            If profile.Transport = EmailTransport.Smtp Then
                Context.Append(
                    String.Format(
                    "; smtp_host={0}; smtp_port={1}; ssl={2}; delivery_method={3}",
                    profile.MailServer,
                    profile.Port,
                    profile.SSL,
                    Net.Mail.SmtpDeliveryMethod.Network)
                )
            End If
        End If

        If Not mail Is Nothing Then
            Context.Append(String.Format("; from={0}", If(mail.From Is Nothing, String.Empty, mail.From.Address)))
            Context.Append(
                String.Format(
                "; to_count={0}; cc_count={1}; bcc_count={2}; subject_length={3}",
                mail.To.Count,
                mail.CC.Count,
                mail.Bcc.Count,
                If(mail.Subject, String.Empty).Length)
            )
        End If

        Dim AttachmentCount As Integer = 0
        Dim AttachmentSummaries As New List(Of String)

        ' Blank paths are skipped and not counted. Each remaining path logs its file name with its
        ' size, "(missing)", or the error text if the size lookup throws, so one bad path never
        ' aborts the summary. Example: "a\r.pdf" at 1024 bytes, "", and a missing "b\x.csv" give
        ' attachment_count=2; attachments=r.pdf (1024 bytes), x.csv (missing).
        If Not attachmentPaths Is Nothing Then
            For Each AttachmentPath As String In attachmentPaths
                If String.IsNullOrWhiteSpace(AttachmentPath) Then Continue For

                AttachmentCount += 1
                Dim Summary As String = System.IO.Path.GetFileName(AttachmentPath)

                Try
                    If System.IO.File.Exists(AttachmentPath) Then
                        Dim FileInfo As New System.IO.FileInfo(AttachmentPath)
                        Summary += String.Format(" ({0} bytes)", FileInfo.Length)
                    Else
                        Summary += " (missing)"
                    End If
                Catch ex As Exception
                    Summary += " (size unavailable: " + ex.Message + ")"
                End Try

                AttachmentSummaries.Add(Summary)
            Next
        End If

        Context.Append(String.Format("; attachment_count={0}", AttachmentCount))
        If AttachmentSummaries.Count > 0 Then
            Context.Append("; attachments=" + String.Join(", ", AttachmentSummaries))
        End If

        Return Context.ToString()
    End Function

    ''' <summary>
    ''' Reads the version of the assembly this module is compiled into, which is the version
    ''' SendUsage reports.
    ''' </summary>
    Public Function AppVersion() As Version
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Function

    ''' <summary>
    ''' For each field typed "Database Function", finds the first top-level TLFilter node whose
    ''' first column equals the field's CustomFunction and overwrites that column with the field's
    ''' Value(). Child nodes are not searched, and a function with no matching node is left
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateOldDatabaseFunctionsFSGS(Report As ViewInfo)
        For i = 0 To Report.ReportFields.Count - 1
            If Report.ReportFields(i).Type = "Database Function" Then
                For u = 0 To VDMMain.TLFilter.Nodes.Count - 1
                    Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.TLFilter.Nodes(u)
                    If Node.GetValue(0).ToString = Report.ReportFields(i).CustomFunction Then
                        Node.SetValue(0, Report.ReportFields(i).Value())
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts the occurrences of ch in Value; for example, "f(?, ?)" with '?' gives 2. Value must
    ''' not be Nothing.
    ''' </summary>
    Public Function GetExpressionParameterCount(Value As String, ch As Char) As Integer
        Dim Total As Integer = 0
        For Each Char1 In Value
            If Char1 = ch Then Total += 1
        Next
        Return Total
    End Function

    ''' <summary>
    ''' Replaces the single character at Index with ReplaceChar, which may be longer than one
    ''' character or empty. Example: ("a?c", "b", 1) gives "a" + "b" + "c" = "abc". Index must lie
    ''' between 0 and Length-1; any larger Index makes the second Substring throw.
    ''' </summary>
    Public Function ChangeCharacter(Value As String, ReplaceChar As String, Index As Integer) As String
        Dim First As String = Value.Substring(0, Index)
        Dim Second As String = Value.Substring(Index + 1)
        Return First + ReplaceChar + Second
    End Function

    ''' <summary>
    ''' Rebuilds the filter, group, summary and sort combo boxes from the view. Each field inserts
    ''' itself through InsertToList, and a field that throws is logged as warning 6192 while the
    ''' rest still load. Afterwards only the filter combo gets a "-" entry. It then gets one
    ''' "Table.Field" entry per column of every table whose Fields list exists, with ImageIndex
    ''' taken from the column's data type index.
    ''' </summary>
    Public Sub RepopulateFields(Report As ViewInfo, AddToList As Boolean)
        ' Clearing first keeps repeated calls, such as the one from RemoveField, from duplicating
        ' entries.
        VDMMain.cmbFilterFields.Items.Clear()
        VDMMain.cmbGroup.Items.Clear()
        VDMMain.CmbSummaryField.Items.Clear()
        VDMMain.cmbSortFields.Items.Clear()
        For Each Field In Report.ReportFields
            Try
                Field.InsertToList(AddToList, Report)
            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error adding report field. " + Field.Value(), False, "", "Warning", 6192, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        Next
        If HasMasterDeskTable = True Then
            AddMasterDesk()
        End If
        Dim NoDescriptionItem As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
        NoDescriptionItem.Description = "-"
        NoDescriptionItem.Value = "-"
        VDMMain.cmbFilterFields.Items.Add(NoDescriptionItem)
        For i = 0 To Report.ReportTables.Count - 1
            If Report.ReportTables(i).Fields Is Nothing = False Then
                For e = 0 To Report.ReportTables(i).Fields.Count - 1
                    Dim Item As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
                    Item.Value = Report.ReportTables(i).TableName + "." + Report.ReportTables(i).Fields(e).FieldName
                    Item.Description = Report.ReportTables(i).TableName + "." + Report.ReportTables(i).Fields(e).FieldName
                    Item.ImageIndex = CInt(Report.ReportTables(i).Fields(e).DataTypeIndex)
                    VDMMain.cmbFilterFields.Items.Add(Item)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the table links saved for the selected connection from LinkingDirectory + connection
    ''' name + "_Links.vdmlk", so the directory value must already end in a separator. Each line is
    ''' split on "!!". A line whose second part is "TableLink" supplies source table, source field,
    ''' destination table, destination field and type in parts 2 to 6. Because links go through
    ''' AddOrReplaceHistoricalLink, a later line replaces an earlier one with the same identity. If
    ''' the connection is not found, lines are parsed but kept nowhere. Any exception stops the read
    ''' and is logged as warning 1111.
    ''' </summary>
    Public Sub ReadHistoricalLinks()
        Try
            If IO.File.Exists(VDMSettings.LinkingDirectory + AppConnections.SelectedConnection + "_Links.vdmlk") = True Then
                Dim Connection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                Dim Read As String() = IO.File.ReadAllLines(VDMSettings.LinkingDirectory + AppConnections.SelectedConnection + "_Links.vdmlk")
                Dim Reader As New ArrayList
                Dim x As Integer = Read.Length
                Dim [ParamArray] As String()
                Dim counter As Integer = 0
                For Each line In Read
                    Reader.Add(line)
                Next
                Do Until counter = x
                    [ParamArray] = Split(CStr(Reader.Item(counter)), "!!", -1, CompareMethod.Text)
                    If [ParamArray].Count > 2 Then
                        If [ParamArray](1) = "TableLink" Then
                            Dim Link As New VDMTableLink
                            Link.SourceTable = [ParamArray](2)
                            Link.SourceField = [ParamArray](3)
                            Link.DestinationTable = [ParamArray](4)
                            Link.DestinationField = [ParamArray](5)
                            Link.Type = [ParamArray](6)
                            If Connection Is Nothing = False Then
                                AddOrReplaceHistoricalLink(Connection.HistoricalLinks, Link)
                            End If
                        End If
                    End If
                    counter += 1
                Loop
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading historical linking. " + ex.Message, False, "", "Warning", 1111, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts by identity. The first entry that Link shares identity with is removed, then Link is
    ''' appended, so a replaced link moves to the end. Only one existing match is removed; lists
    ''' that already hold duplicates are merged by CompactHistoricalLinks. Nothing for either
    ''' argument makes the call do nothing.
    ''' </summary>
    Public Sub AddOrReplaceHistoricalLink(HistoricalLinks As List(Of VDMTableLink), Link As VDMTableLink)
        If HistoricalLinks Is Nothing Then Exit Sub
        If Link Is Nothing Then Exit Sub

        Dim Existing As Integer = HistoricalLinkIndexOf(HistoricalLinks, Link)
        If Existing >= 0 Then
            HistoricalLinks.RemoveAt(Existing)
        End If

        HistoricalLinks.Add(Link)
    End Sub

    ''' <summary>
    ''' Scans linearly and returns the index of the first stored entry that Link shares identity
    ''' with. It returns -1 when none matches or either argument is Nothing. The check is called on
    ''' Link, with the stored entry as its argument.
    ''' </summary>
    Public Function HistoricalLinkIndexOf(HistoricalLinks As List(Of VDMTableLink), Link As VDMTableLink) As Integer
        If HistoricalLinks Is Nothing Then Return -1
        If Link Is Nothing Then Return -1

        For Counter = 0 To HistoricalLinks.Count - 1
            If Link.SharesHistoricalIdentity(HistoricalLinks(Counter)) Then
                Return Counter
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Replays every link through AddOrReplaceHistoricalLink into an empty list, so for each
    ''' identity the last occurrence wins and takes that occurrence's position. Example: [A old, B,
    ''' A new] grows as [A old], then [A old, B], then [B, A new]. The original list object is
    ''' refilled rather than replaced, so references held elsewhere see the result. A list with
    ''' fewer than two links cannot contain duplicates.
    ''' </summary>
    Public Sub CompactHistoricalLinks(HistoricalLinks As List(Of VDMTableLink))
        If HistoricalLinks Is Nothing Then Exit Sub
        If HistoricalLinks.Count < 2 Then Exit Sub

        Dim Compacted As New List(Of VDMTableLink)
        For Each Link As VDMTableLink In HistoricalLinks
            AddOrReplaceHistoricalLink(Compacted, Link)
        Next

        HistoricalLinks.Clear()
        HistoricalLinks.AddRange(Compacted)
    End Sub

    Public Function GetExpressionsConnection(Report As ViewInfo, Expression As String) As String
        Expression = Expression.Replace("@VDMEX.", "")
        Expression = "@VDMEX." + Expression
        For i = 0 To Report.ReportFields.Count - 1
            If Report.ReportFields(i).Value() = Expression Then
                If Report.ReportFields(i).Connection = "" Then
                    Return AppConnections.SelectedConnection
                End If
                Return Report.ReportFields(i).Connection
            End If
        Next
        Return AppConnections.SelectedConnection
    End Function

    ''' <summary>
    ''' Prefers the view's embedded copy, matched by Name, and turns its "/br" markers into line
    ''' breaks before returning it. Otherwise it logs warning 6123 and info 6124 and calls
    ''' ReadExpression. The file path is DefaultFormulasDirectory + database of the expression's
    ''' connection + "\" + bare name + ".vdmex". The embedded match compares Expression as given,
    ''' without the prefix normalization that GetExpressionsConnection applies.
    ''' </summary>
    Public Function ReadExpressionFromView(Report As ViewInfo, Expression As String) As VDMExpression
        Dim TempExpression As VDMExpression
        For i = 0 To Report.EmbededExpressions.Count - 1
            TempExpression = Report.EmbededExpressions(i)
            If TempExpression.Name = Expression Then
                TempExpression.Expression = TempExpression.Expression.Replace("/br", vbCrLf) 'custom expression upload is replaced when uploaded
                Return TempExpression
            End If
        Next
        TempExpression = New VDMExpression
        Dim Connection As String = AppConnections.ReturnDatabase(GetExpressionsConnection(Report, Expression))
        If TempExpression.Name = "" Then WriteLog(ProcessID, RunInfo.View.ViewName, "Could not find embedded expression in view: " + Expression, False, "", "Warning", 6123, AppConnections.ReturnConnection(GetExpressionsConnection(Report, Expression)), Nothing) : WriteLog(ProcessID, RunInfo.View.ViewName, "Attempting to read expression locally.", False, "", "Info", 6124, AppConnections.ReturnConnection(GetExpressionsConnection(Report, Expression)), Nothing) : TempExpression = ReadExpression(VDMSettings.DefaultFormulasDirectory + Connection + "\" + Expression.Replace("@VDMEX.", "") + ".vdmex", Expression)
        Return TempExpression
    End Function

    ''' <summary>
    ''' Expression here is a file path. Only the first line is read and split on "!!". Parts 1 and 2
    ''' are the detail and summary flags, part 3 is the text with "/br" turned into line breaks, and
    ''' part 4 is the data type. Part 0 is ignored, and Name comes from ExpressionName. A missing
    ''' file, a short line or a flag that CBool cannot convert is logged as warning 6125 and yields
    ''' a blank VDMExpression.
    ''' </summary>
    Public Function ReadExpression(Expression As String, ExpressionName As String) As VDMExpression
        Try
            Dim ln As String = IO.File.ReadAllLines(Expression)(0)
            Dim Parameters() As String = Split(ln, "!!", -1, CompareMethod.Text)
            Return New VDMExpression With {.Name = ExpressionName, .DetailExpression = CBool(Parameters(1)), .SummaryExpression = CBool(Parameters(2)), .Expression = Parameters(3).Replace("/br", vbCrLf), .DataType = Parameters(4)}
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Could not find expression locally: " + Expression, True, "", "Warning", 6125, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
        Return New VDMExpression
    End Function

    ''' <summary>
    ''' Removes the first field whose Value() equals FieldValue. For an Expression field it also
    ''' drops the embedded expression named by the field's Field. If that expression's text contains
    ''' "?", it also drops the first parameter whose name contains the bare expression name.
    ''' Afterwards the combo boxes are rebuilt without re-adding fields to lists.
    ''' </summary>
    Public Sub RemoveField(FieldValue As String, Report As ViewInfo)
        For Each Field In Report.ReportFields
            If Field.Value() = FieldValue Then
                If Field.Type = "Expression" Then
                    For e = 0 To Report.EmbededExpressions.Count - 1
                        Dim TempExp As VDMExpression = Report.EmbededExpressions(e)
                        If TempExp.Name = Field.Field Then
                            If TempExp.Expression.Contains("?") = True Then
                                For p = 0 To Report.Parameters.Count - 1
                                    If Report.Parameters(p).Name.Contains(TempExp.Name.ToString.Replace("@VDMEX.", "")) Then
                                        Report.Parameters.RemoveAt(p)
                                        Exit For
                                    End If
                                Next
                            End If
                            ' RemoveAt followed by Exit For, here and in the parameter loop, keeps
                            ' each For loop from running on with indexes that the removal has
                            ' shifted.
                            Report.EmbededExpressions.RemoveAt(e)
                            Exit For
                        End If
                    Next
                End If
                Report.ReportFields.Remove(Field)
                RepopulateFields(Report, False)
                ' Leaving the loop right after Remove means ReportFields is never enumerated
                ' further once it has changed.
                Exit For
            End If
        Next
    End Sub
End Module
