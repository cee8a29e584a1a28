' Holds a scheduled set of SchedulerView items plus master email settings, persists them to a
' line-based text file and rebuilds them from it, and separately parses AutoSchedulerJob
' definitions from either a string array or a legacy .vdmjob file. Save writes a header line and
' one key||value line per email setting, then hands the same path to each view. Open reverses
' this: it reads the header values directly, gathers every [View]...[EndView] block, and passes
' each block with the header's version to a new SchedulerView. The two AutoSchedulerJob loaders do
' not touch this instance's fields; they map each recognised key onto a new job and ignore the
' rest. Under Option Compare Text, the = comparisons and Select Case keys here match regardless of
' case, while StartsWith and EndsWith are not affected by that option.
Option Compare Text
Imports System.IO
Imports System.ComponentModel

Namespace VDM
Public Class SchedulerJob
    ''' <summary>
    ''' Views owned by this job, in file order. Open appends to this list rather than replacing it,
    ''' so any views already present stay ahead of the loaded ones.
    ''' </summary>
    Private mViews As New List(Of SchedulerView)
    ''' <summary>
    ''' Full path of the schedule file. Save writes to it, Open sets it, and Name exposes the same
    ''' value.
    ''' </summary>
    Private moFileName As String
    Private mblnSendMasterEmail As Boolean
    Private mstrEmail As String = ""
    Private mstrEmailCC As String = ""
    Private mstrEmailTo As String = ""
    Private mstrEmailSubject As String = ""
    ''' <summary>
    ''' Save calls Replace on this field, so it must not be Nothing when Save runs; the empty-string
    ''' default covers a job that never had a body set.
    ''' </summary>
    Private mstrMailBody As String = ""
    ''' <summary>
    ''' Hidden from the property grid. After Open it holds the full path passed in, which Save then
    ''' reuses as its target.
    ''' </summary>
    <Browsable(False)>
    Public Property Name As String
        Get
            Return moFileName
        End Get
        Set(ByVal value As String)
            moFileName = value
        End Set
    End Property
    ''' <summary>
    ''' Category and DisplayName group this flag under Email Setup as Enabled when the object is
    ''' shown in a PropertyGrid. Save writes it as the SendMasterEmail line.
    ''' </summary>
    <Category("Email Setup"), DisplayName("Enabled")>
    Public Property SendMasterEmail As Boolean
        Get
            Return mblnSendMasterEmail
        End Get
        Set(ByVal value As Boolean)
            mblnSendMasterEmail = value
        End Set
    End Property
    <Category("Email Setup"), DisplayName("Profile")>
    Public Property Email As String
        Get
            Return mstrEmail
        End Get
        Set(ByVal value As String)
            mstrEmail = value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("CC")>
    Public Property EmailCC As String
        Get
            Return mstrEmailCC
        End Get
        Set(ByVal value As String)
            mstrEmailCC = value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("To")>
    Public Property EmailTo As String
        Get
            Return mstrEmailTo
        End Get
        Set(ByVal value As String)
            mstrEmailTo = value
        End Set
    End Property
    ''' <summary>
    ''' The body may hold line breaks. Save stores each CRLF as ~~ so the body stays on one line,
    ''' and Open turns ~~ back into CRLF.
    ''' </summary>
    <Category("Email Properties"), DisplayName("Body")>
    Public Property MailBody As String
        Get
            Return mstrMailBody
        End Get
        Set(ByVal value As String)
            mstrMailBody = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by mstrEmailSubject and stored under the EmailSubject key, not MailSubject.
    ''' </summary>
    <Category("Email Properties"), DisplayName("Subject")>
    Public Property MailSubject As String
        Get
            Return mstrEmailSubject
        End Get
        Set(ByVal value As String)
            mstrEmailSubject = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the caller's list itself, so later changes the caller makes to that list
    ''' are seen by Save.
    ''' </summary>
    <Browsable(False)>
    Public Property Views As List(Of SchedulerView)
        Get
            Return mViews
        End Get
        Set(ByVal value As List(Of SchedulerView))
            mViews = value
        End Set
    End Property
    ''' <summary>
    ''' Rewrites the file at the current path. A StreamWriter built from a path alone truncates any
    ''' existing file, so the header always starts from scratch. Each line uses a double bar, so the
    ''' value sits at index 2 once Open splits on a single bar; for example, EmailTo||x splits into
    ''' EmailTo, an empty field, and x. The path must already be set, by Open or through Name.
    ''' </summary>
    Public Sub Save()
        Dim oFile As New StreamWriter(moFileName)
        ' The header's third bar-separated field is the application version. Open parses it with
        ' the Version constructor and gives it to every view.
        oFile.Write("'VDMSchedule||" & Application.ProductVersion & vbCrLf)
        oFile.Write("SendMasterEmail||" & mblnSendMasterEmail & vbCrLf)
        oFile.Write("Email||" & mstrEmail & vbCrLf)
        oFile.Write("EmailTo||" & mstrEmailTo & vbCrLf)
        oFile.Write("EmailCC||" & mstrEmailCC & vbCrLf)
        oFile.Write("EmailSubject||" & mstrEmailSubject & vbCrLf)
        ' Only CRLF pairs are encoded. A ~~ that the user typed in the body comes back as a line
        ' break after Open.
        oFile.Write("EmailBody||" & mstrMailBody.Replace(vbCrLf, "~~") & vbCrLf)
        ' The writer is closed before the views run, so the file is no longer held open when each
        ' view's Save receives the same path.
        oFile.Close()
        ' Views are handed the path in list order after the header is complete.
        For Each oView In mViews
            oView.Save(moFileName)
        Next
    End Sub
    ''' <summary>
    ''' Loads a file written by Save. Any error is caught and logged with code 9150 instead of being
    ''' thrown, so the caller gets no signal of failure. Fields set before the error keep their new
    ''' values.
    ''' </summary>
    Public Sub Open(FileName As String)
        Try
            Dim strJobContents() As String
            ' The first line must be the header. An empty file fails on index 0 and ends in the
            ' Catch.
            strJobContents = File.ReadAllLines(FileName)
            Dim strViews As New List(Of List(Of String))
            moFileName = FileName
            Dim strHeaderArray() As String
            strHeaderArray = Split(strJobContents(0), "|")
            ' The header splits on single bars into three fields, with the version text third. A
            ' header with fewer fields or unparsable version text throws here, before any setting
            ' is read.
            Dim Version As New Version(strHeaderArray(2))
            ' Scanning starts at the second line. View blocks are only collected here; they are
            ' opened after the scan, once the whole file has been read.
            For i = 1 To strJobContents.Count - 1
                ' Under Option Compare Text this also matches [view] or [VIEW].
                If strJobContents(i) = "[View]" Then
                    Dim oList As New List(Of String)
                    ' Consumes the block including both markers and leaves i on [EndView], so the
                    ' For loop's increment moves past it. A block with no [EndView] runs off the
                    ' end of the array and ends in the Catch, with no views added.
                    Do Until strJobContents(i) = "[EndView]"
                        oList.Add(strJobContents(i))
                        i += 1
                    Loop
                    oList.Add(strJobContents(i))
                    strViews.Add(oList)
                Else
                    ' Each non-view line is tested against every prefix. The trailing bar keeps
                    ' the prefixes apart: EmailTo||x does not match Email| because its sixth
                    ' character is T, not a bar.
                    If strJobContents(i).StartsWith("SendMasterEmail|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        ' A line with no value part leaves the field at its current value.
                        If sArray.Length > 2 Then
                            ' CBool accepts the True or False text that Save writes. Other text
                            ' throws and ends in the Catch.
                            mblnSendMasterEmail = CBool(sArray(2))
                        End If
                    End If
                    If strJobContents(i).StartsWith("Email|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        If sArray.Length > 2 Then
                            mstrEmail = sArray(2)
                        End If
                    End If
                    If strJobContents(i).StartsWith("EmailTo|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        If sArray.Length > 2 Then
                            mstrEmailTo = sArray(2)
                        End If
                    End If
                    If strJobContents(i).StartsWith("EmailCC|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        If sArray.Length > 2 Then
                            mstrEmailCC = sArray(2)
                        End If
                    End If
                    If strJobContents(i).StartsWith("EmailSubject|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        If sArray.Length > 2 Then
                            mstrEmailSubject = sArray(2)
                        End If
                    End If
                    If strJobContents(i).StartsWith("EmailBody|") Then
                        Dim sArray() As String = Split(strJobContents(i), "|")
                        If sArray.Length > 2 Then
                            ' Undoes Save's encoding by turning each ~~ back into CRLF.
                            mstrMailBody = sArray(2).Replace("~~", vbCrLf)
                        End If
                    End If
                End If
            Next
            ' Each collected block, markers included, goes with the header version to a fresh
            ' SchedulerView, which is appended in file order.
            For i = 0 To strViews.Count - 1
                Dim oView As New SchedulerView
                oView.Open(strViews(i), Version)
                mViews.Add(oView)
            Next
        Catch ex As Exception
            ' The error is logged against the selected connection profile rather than rethrown.
            ToErrorLog(ErrorLogTarget, "", "Error loading scheduler : " & ex.Message, False, "", "Scheduler", 9150, ConnectionProfiles.ReturnConnection(ConnectionProfiles.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new AutoSchedulerJob from key|value strings, skipping element 0 of the array.
    ''' Unknown keys are ignored, and a repeated key overwrites the earlier value, except
    ''' ViewParameters and ViewParam, which add an entry each time. Nothing is caught here, so a
    ''' line with no value field, a non-Boolean flag or a non-numeric PromptPage throws to the
    ''' caller.
    ''' </summary>
    Public Function LoadASJobFromArray(ByVal VDMAutoSchedule() As String) As AutoSchedulerJob
        Dim Job As New AutoSchedulerJob
        For Slot = 1 To VDMAutoSchedule.Count - 1
            Dim aPARMS() As String
            aPARMS = Split(VDMAutoSchedule(Slot), "|")
            ' Case labels compare regardless of case under Option Compare Text, so filename also
            ' sets FileName.
            Select Case aPARMS(0)
                Case "FileName"
                    Job.FileName = aPARMS(1)
                Case "ExportLocation"
                    Job.ExportLocation = aPARMS(1)
                Case "ExportType"
                    Job.ExportType = aPARMS(1)
                Case "Overwrite"
                    Job.OverWrite = CBool(aPARMS(1))
                Case "Details"
                    Job.Details = CBool(aPARMS(1))
                Case "Summary"
                    Job.Summary = CBool(aPARMS(1))
                Case "Chart"
                    Job.Chart = CBool(aPARMS(1))
                Case "PDF"
                    Job.PDF = CBool(aPARMS(1))
                Case "Word"
                    Job.Word = CBool(aPARMS(1))
                Case "Excel"
                    Job.Excel = CBool(aPARMS(1))
                Case "HTML_E"
                    Job.HTML_E = CBool(aPARMS(1))
                Case "HTML_W"
                    Job.HTML_W = CBool(aPARMS(1))
                Case "Delimiter"
                    Job.Delimiter = aPARMS(1)
                Case "Column Headings"
                    Job.ColumnHeadings = CBool(aPARMS(1))
                Case "ExcelPasswordEnabled"
                    Job.ExcelPasswordEnabled = CBool(aPARMS(1))
                Case "ExcelPassword"
                    ' Secret values are passed through crypto7.Decrypt with the same fixed second
                    ' argument before being stored. The other password keys and LoginUsername
                    ' below follow the same pattern.
                    Job.ExcelPassword = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "EmailDelivery"
                    Job.EmailDelivery = CBool(aPARMS(1))
                Case "EmailSSL"
                    Job.EmailSSL = CBool(aPARMS(1))
                Case "MailServer"
                    Job.MailServer = aPARMS(1)
                Case "MailServerPort"
                    Job.MailServerPort = aPARMS(1)
                Case "MailServerUserName"
                    Job.MailServerUserName = aPARMS(1)
                Case "MailServerPassword"
                    Job.MailServerPassword = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "MailTo"
                    Job.MailTo = aPARMS(1)
                Case "MailCC"
                    Job.MailCC = aPARMS(1)
                Case "MailFrom"
                    Job.MailFrom = aPARMS(1)
                Case "MailSubject"
                    Job.MailSubject = aPARMS(1)
                Case "MailBody"
                    ' ~~ in the stored body becomes CRLF, matching the encoding Save uses for the
                    ' schedule body.
                    Job.MailBody = aPARMS(1).Replace("~~", vbCrLf)
                Case "FTP"
                    Job.FTP = CBool(aPARMS(1))
                Case "FTPType"
                    Job.FTPType = aPARMS(1)
                Case "FTPServer"
                    Job.FTPServer = aPARMS(1)
                Case "FTPUserName"
                    Job.FTPUserName = aPARMS(1)
                Case "FTPPassword"
                    Job.FTPPassword = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "LoginServer"
                    Job.Connection.LoginServer = aPARMS(1)
                Case "LoginDatabase"
                    Job.Connection.LoginDatabase = aPARMS(1)
                Case "LoginUsername"
                    Job.Connection.LoginUserName = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "LoginPassword"
                    Job.Connection.LoginPassword = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "LoginTrustedConnection"
                    Job.Connection.LoginTrustedConnection = CBool(aPARMS(1))
                Case "LoginConnectionType"
                    Job.Connection.LoginConnectionType = aPARMS(1)
                Case "LoginDSN"
                    Job.Connection.LoginDSN = aPARMS(1)
                Case "LoginSelectProduct"
                    Job.Connection.LoginSelectProduct = aPARMS(1)
                Case "LoginPrefixSchema"
                    Job.Connection.LoginPrefixSchema = CBool(aPARMS(1))
                Case "LoginQuickLogon"
                    Job.Connection.LoginQuickLogon = CBool(aPARMS(1))
                Case "ViewParameters"
                    ' Only the value field is kept here, not the whole line.
                    Job.LegacyParameters.Add(aPARMS(1))
                Case "ConnectionProfile"
                    Job.ConnectionProfile = aPARMS(1)
                    ' Also sets the shared SchedulerViewProfile by adding a suffix to the profile
                    ' name, so profile Sales gives Sales_SchedulerView.
                    SchedulerViewProfile = aPARMS(1) & "_SchedulerView"
                Case "SeparateInstance"
                    Job.SeparateInstance = CBool(aPARMS(1))
                Case "EmailOnSuccess"
                    Job.EmailOnSuccess = CBool(aPARMS(1))
                Case "EmailOnFailure"
                    Job.EmailOnFailure = CBool(aPARMS(1))
                Case "EmailProfile"
                    Job.EmailProfile = aPARMS(1)
                Case "EmailFailureProfile"
                    Job.EmailFailureProfile = aPARMS(1)
                Case "UseEmailProfile"
                    Job.UseEmailProfile = CBool(aPARMS(1))
                Case "SelectedEmailProfile"
                    Job.SelectedEmailProfile = aPARMS(1)
                Case "AdvPDF"
                    Job.AdvPDF = CBool(aPARMS(1))
                Case "AdvCSV"
                    Job.AdvCSV = CBool(aPARMS(1))
                Case "AdvHTML"
                    Job.AdvHTML = CBool(aPARMS(1))
                Case "AdvRTF"
                    Job.AdvRTF = CBool(aPARMS(1))
                Case "AdvXLSX"
                    Job.AdvXLSX = CBool(aPARMS(1))
                Case "AdvXLS"
                    Job.AdvXLS = CBool(aPARMS(1))
                Case "AdvChart"
                    Job.AdvChart = CBool(aPARMS(1))
                Case "Gauge"
                    Job.Gauge = CBool(aPARMS(1))
                Case "AdvPivot"
                    Job.AdvPivot = CBool(aPARMS(1))
                Case "AdvPrint"
                    Job.AdvPrint = CBool(aPARMS(1))
                Case "AdvPrinter"
                    Job.AdvPrinter = aPARMS(1)
                Case "AdvText"
                    Job.AdvText = CBool(aPARMS(1))
                Case "AdvDelimiter"
                    Job.AdvDelimiter = aPARMS(1)
                Case "ShowHeader"
                    Job.ShowHeader = CBool(aPARMS(1))
                Case "TextAppend"
                    Job.TextAppend = CBool(aPARMS(1))
                Case "SaveWithData"
                    Job.SaveWithData = CBool(aPARMS(1))
                Case "FinishedReport"
                    Job.FinishedReport = CBool(aPARMS(1))
                Case "AdvPNG"
                    Job.AdvPNG = CBool(aPARMS(1))
                Case "PDFPasswordEnabled"
                    Job.PDFPasswordEnabled = CBool(aPARMS(1))
                Case "PDFPassword"
                    Job.PDFPassword = crypto7.Decrypt(aPARMS(1), "ENCRYPTION_KEY_PLACEHOLDER")
                Case "NoDataNoExport"
                    Job.NoDataNoExport = CBool(aPARMS(1))
                Case "TextExportMode"
                    Job.TextExportMode = aPARMS(1)
                Case "QuoteStringsWithSeparators"
                    Job.QuoteStringsWithSeparators = CBool(aPARMS(1))
                Case "ViewParam"
                    ' ViewParam fields are read from index 2 onward; index 1 is not read. Indexes
                    ' 2 through 11 are required. Indexes 30 to 34 are optional and default to
                    ' False or empty when the line is shorter.
                    Dim Param As New ViewParameter
                    Param.Name = aPARMS(2)
                    Param.Type = aPARMS(3)
                    Param.Dynamic = CBool(aPARMS(4))
                    Param.DefaultValue = aPARMS(5)
                    Param.QueryOverride_Enabled = If(aPARMS.Count > 30, CBool(aPARMS(30)), False)
                    Param.QueryOverride_Dynamic = If(aPARMS.Count > 31, CBool(aPARMS(31)), False)
                    ' ~~ in the override text becomes CRLF, as for the body and the dynamic query.
                    Param.QueryOverride_Value = If(aPARMS.Count > 32, aPARMS(32).Replace("~~", vbCrLf), "")
                    Param.QueryOverride_ParameterOverride = If(aPARMS.Count > 33, aPARMS(33).Replace("~~", vbCrLf), "")
                    Param.QueryOverride_ParameterOverrideValue = If(aPARMS.Count > 34, aPARMS(34).Replace("~~", vbCrLf), "")
                    ' #%# separates the allowed values, so A#%#B gives two ParameterValue entries.
                    ' An empty field still gives one entry with an empty value, because Split
                    ' returns a single element for empty input.
                    Dim aList() As String = Split(aPARMS(6), "#%#")
                    For I = 0 To aList.Count - 1
                        Dim aDesc() As String = Split(aList(I), "|")
                        If aDesc.Count > 1 Then
                            Param.ValueList.Add(New ParameterValue With {.Value = aDesc(0), .Description = aDesc(1)})
                        Else
                            Param.ValueList.Add(New ParameterValue With {.Value = aList(I), .Description = ""})
                        End If
                    Next
                    Param.DynamicQuery = aPARMS(7).Replace("~~", vbCrLf)
                    Param.DataType = aPARMS(8)
                    Param.ObjectIdentifier = aPARMS(9)
                    Param.Description = aPARMS(10)
                    ' CInt throws on non-numeric text, and that error reaches the caller.
                    Param.PromptPage = CInt(aPARMS(11))
                    Job.Parameters.Add(Param)
            End Select
        Next
        Return Job
    End Function
    ''' <summary>
    ''' Reads a .vdmjob file whose lines carry the key in the second bar field and the value in the
    ''' third. The extension check goes through ToUpper, so it ignores case. Any other extension
    ''' yields an empty job with no JobName.
    ''' </summary>
    Public Function LoadASJobLegacy(ByVal FileName As String) As AutoSchedulerJob
        Dim Job As New AutoSchedulerJob
        If FileName.ToUpper.EndsWith(".VDMJOB") Then
            ' JobName is taken from the full path before FileName is reduced to its file-name
            ' part.
            Job.JobName = Path.GetFileNameWithoutExtension(FileName)
            Dim JobContents() As String = File.ReadAllLines(FileName)
            FileName = Path.GetFileName(FileName)
            Dim aPARMS() As String
            For Slot = 0 To JobContents.Count - 1
                ' Every line needs at least two bar fields or aPARMS(1) throws. A blank line
                ' splits to a single field and fails here, and nothing in this method catches it.
                aPARMS = Split(JobContents(Slot), "|")
                Select Case aPARMS(1)
                    Case "FileName"
                        Job.FileName = aPARMS(2)
                    Case "ExportLocation"
                        Job.ExportLocation = aPARMS(2)
                    Case "ExportType"
                        Job.ExportType = aPARMS(2)
                    Case "Overwrite"
                        Job.OverWrite = CBool(aPARMS(2))
                    Case "Details"
                        Job.Details = CBool(aPARMS(2))
                    Case "Summary"
                        Job.Summary = CBool(aPARMS(2))
                    Case "Chart"
                        Job.Chart = CBool(aPARMS(2))
                    Case "PDF"
                        Job.PDF = CBool(aPARMS(2))
                    Case "Word"
                        Job.Word = CBool(aPARMS(2))
                    Case "Excel"
                        Job.Excel = CBool(aPARMS(2))
                    Case "HTML_E"
                        Job.HTML_E = CBool(aPARMS(2))
                    Case "HTML_W"
                        Job.HTML_W = CBool(aPARMS(2))
                    Case "Delimiter"
                        Job.Delimiter = aPARMS(2)
                    Case "Column Headings"
                        Job.ColumnHeadings = CBool(aPARMS(2))
                    Case "ExcelPasswordEnabled"
                        Job.ExcelPasswordEnabled = CBool(aPARMS(2))
                    Case "ExcelPassword"
                        Job.ExcelPassword = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "EmailDelivery"
                        Job.EmailDelivery = CBool(aPARMS(2))
                    Case "EmailSSL"
                        Job.EmailSSL = CBool(aPARMS(2))
                    Case "MailServer"
                        Job.MailServer = aPARMS(2)
                    Case "MailServerPort"
                        Job.MailServerPort = aPARMS(2)
                    Case "MailServerUserName"
                        Job.MailServerUserName = aPARMS(2)
                    Case "MailServerPassword"
                        Job.MailServerPassword = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "MailTo"
                        Job.MailTo = aPARMS(2)
                    Case "MailCC"
                        Job.MailCC = aPARMS(2)
                    Case "MailFrom"
                        Job.MailFrom = aPARMS(2)
                    Case "MailSubject"
                        Job.MailSubject = aPARMS(2)
                    Case "MailBody"
                        ' Unlike in the array loader, the body is kept as stored, with no ~~
                        ' conversion.
                        Job.MailBody = aPARMS(2)
                    Case "FTP"
                        Job.FTP = CBool(aPARMS(2))
                    Case "FTPType"
                        Job.FTPType = aPARMS(2)
                    Case "FTPServer"
                        Job.FTPServer = aPARMS(2)
                    Case "FTPUserName"
                        Job.FTPUserName = aPARMS(2)
                    Case "FTPPassword"
                        Job.FTPPassword = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "LoginServer"
                        Job.Connection.LoginServer = aPARMS(2)
                    Case "LoginDatabase"
                        Job.Connection.LoginDatabase = aPARMS(2)
                    Case "LoginUsername"
                        Job.Connection.LoginUserName = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "LoginPassword"
                        Job.Connection.LoginPassword = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "LoginTrustedConnection"
                        Job.Connection.LoginTrustedConnection = CBool(aPARMS(2))
                    Case "LoginConnectionType"
                        Job.Connection.LoginConnectionType = aPARMS(2)
                    Case "LoginDSN"
                        Job.Connection.LoginDSN = aPARMS(2)
                    Case "LoginSelectProduct"
                        Job.Connection.LoginSelectProduct = aPARMS(2)
                    Case "LoginPrefixSchema"
                        Job.Connection.LoginPrefixSchema = CBool(aPARMS(2))
                    Case "LoginQuickLogon"
                        Job.Connection.LoginQuickLogon = CBool(aPARMS(2))
                    Case "ViewParameters"
                        ' The whole original line goes into LegacyParameters, not just the value
                        ' field.
                        Job.LegacyParameters.Add(JobContents(Slot))
                    Case "ConnectionProfile"
                        ' Only the job field is set here; SchedulerViewProfile is left as it was.
                        Job.ConnectionProfile = aPARMS(2)
                    Case "SeparateInstance"
                        Job.SeparateInstance = CBool(aPARMS(2))
                    Case "EmailOnSuccess"
                        Job.EmailOnSuccess = CBool(aPARMS(2))
                    Case "EmailOnFailure"
                        Job.EmailOnFailure = CBool(aPARMS(2))
                    Case "EmailProfile"
                        Job.EmailProfile = aPARMS(2)
                    Case "EmailFailureProfile"
                        Job.EmailFailureProfile = aPARMS(2)
                    Case "UseEmailProfile"
                        Job.UseEmailProfile = CBool(aPARMS(2))
                    Case "SelectedEmailProfile"
                        Job.SelectedEmailProfile = aPARMS(2)
                    Case "AdvPDF"
                        Job.AdvPDF = CBool(aPARMS(2))
                    Case "AdvCSV"
                        Job.AdvCSV = CBool(aPARMS(2))
                    Case "AdvHTML"
                        Job.AdvHTML = CBool(aPARMS(2))
                    Case "AdvRTF"
                        Job.AdvRTF = CBool(aPARMS(2))
                    Case "AdvXLSX"
                        Job.AdvXLSX = CBool(aPARMS(2))
                    Case "AdvXLS"
                        Job.AdvXLS = CBool(aPARMS(2))
                    Case "AdvChart"
                        Job.AdvChart = CBool(aPARMS(2))
                    Case "Gauge"
                        Job.Gauge = CBool(aPARMS(2))
                    Case "AdvPivot"
                        Job.AdvPivot = CBool(aPARMS(2))
                    Case "AdvPrint"
                        Job.AdvPrint = CBool(aPARMS(2))
                    Case "AdvPrinter"
                        Job.AdvPrinter = aPARMS(2)
                    Case "AdvText"
                        Job.AdvText = CBool(aPARMS(2))
                    Case "AdvDelimiter"
                        Job.AdvDelimiter = aPARMS(2)
                    Case "ShowHeader"
                        Job.ShowHeader = CBool(aPARMS(2))
                    Case "TextAppend"
                        Job.TextAppend = CBool(aPARMS(2))
                    Case "SaveWithData"
                        Job.SaveWithData = CBool(aPARMS(2))
                    Case "FinishedReport"
                        Job.FinishedReport = CBool(aPARMS(2))
                    Case "AdvPNG"
                        Job.AdvPNG = CBool(aPARMS(2))
                    Case "PDFPasswordEnabled"
                        Job.PDFPasswordEnabled = CBool(aPARMS(2))
                    Case "PDFPassword"
                        Job.PDFPassword = crypto7.Decrypt(aPARMS(2), "ENCRYPTION_KEY_PLACEHOLDER")
                    Case "NoDataNoExport"
                        Job.NoDataNoExport = CBool(aPARMS(2))
                    Case "TextExportMode"
                        Job.TextExportMode = aPARMS(2)
                    Case "QuoteStringsWithSeparators"
                        Job.QuoteStringsWithSeparators = CBool(aPARMS(2))
                    Case "ViewParam"
                        ' Uses the same field layout as the array loader's ViewParam, but without
                        ' the optional query override fields at indexes 30 to 34.
                        Dim Param As New ViewParameter With {.Name = aPARMS(2), .Type = aPARMS(3), .Dynamic = CBool(aPARMS(4)), .DefaultValue = aPARMS(5)}
                        Dim aList() As String = Split(aPARMS(6), "#%#")
                        For I = 0 To aList.Count - 1
                            Dim aDesc() As String = Split(aList(I), "|")
                            If aDesc.Count > 1 Then
                                Param.ValueList.Add(New ParameterValue With {.Value = aDesc(0), .Description = aDesc(1)})
                            Else
                                Param.ValueList.Add(New ParameterValue With {.Value = aList(I), .Description = ""})
                            End If
                        Next
                        Param.DynamicQuery = aPARMS(7).Replace("~~", vbCrLf)
                        Param.DataType = aPARMS(8)
                        Param.ObjectIdentifier = aPARMS(9)
                        Param.Description = aPARMS(10)
                        Param.PromptPage = CInt(aPARMS(11))
                        Job.Parameters.Add(Param)
                End Select
            Next
        End If
        ' The job is returned even when no line matched, so an empty file and a wrong extension
        ' give the same kind of result.
        Return Job
    End Function
End Class
End Namespace
