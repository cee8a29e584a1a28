' Holds one scheduler job: its email settings, an AI-analysis flag with its settings object, and a
' list of SchedulerView objects, with ComponentModel attributes that group the properties for a
' property grid. Save writes a "!!Key!!value" text file at the path held in Name and then passes
' that path to each view's Save; Open reads the file back, reading the version from the first line
' and handing each block between the view start and end markers to SchedulerView.Open. Two
' functions build an AutoSchedulerJob, one from an array of "Key||value" strings and one from a
' file of "!!Key!!value" lines, without touching this job's own state. Option Compare Text makes
' the = and Select Case string tests below ignore case, but not StartsWith or EndsWith.
Option Compare Text
Imports System.ComponentModel
Imports System.IO

Public Class SchedulerJob
    ''' <summary>
    ''' Open appends to this list and never clears it, so opening a second file into the same
    ''' instance adds its views to the ones already loaded.
    ''' </summary>
    Private m_Views As New List(Of SchedulerView)
    ''' <summary>
    ''' Doubles as the file path: Save writes to it, Open sets it to the path it reads, and a failed
    ''' Open sets it to Nothing.
    ''' </summary>
    Private m_Name As String
    Private m_SendMasterEmail As Boolean
    ''' <summary>
    ''' The email strings start empty rather than Nothing, so a new job can be saved at once;
    ''' MailBody in particular must not be Nothing when Save runs, because Save calls Replace on it.
    ''' </summary>
    Private m_Email As String = ""
    Private m_EmailCC As String = ""
    Private m_EmailTo As String = ""
    Private m_EmailBody As String = ""
    Private m_EmailSubject As String = ""
    Private m_AIAnalysis As Boolean
    ''' <summary>
    ''' Hidden from the property grid because it holds the file path rather than a user setting.
    ''' </summary>
    <Browsable(False)>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    <Category("Email"), DisplayName("Include AI Analysis")>
    Public Property AIAnalysis() As Boolean
        Get
            Return m_AIAnalysis
        End Get
        Set(ByVal Value As Boolean)
            m_AIAnalysis = Value
        End Set
    End Property
    ''' <summary>
    ''' Save calls WriteLine on this object, so it must not be Nothing; the constructor fills it and
    ''' Open may replace it.
    ''' </summary>
    Private _AnalysisBridgitSettings As BridgeitSettings

    ''' <summary>
    ''' When the file has a JobAnalysisBridgitSettings line, Open replaces this object with the one
    ''' built by BridgeitSettings.FromJsonPart; otherwise the constructor's default stays.
    ''' </summary>
    <DisplayName("Analysis")>
    <Category("Email Setup")>
    Public Property AnalysisBridgitSettings As BridgeitSettings
        Get
            Return _AnalysisBridgitSettings
        End Get
        Set(value As BridgeitSettings)
            _AnalysisBridgitSettings = value
        End Set
    End Property
    ''' <summary>
    ''' Creating the settings here means a job that was never opened still has an Analysis-type
    ''' settings object for Save to write.
    ''' </summary>
    Public Sub New()
        'default to analysis ai settings
        AnalysisBridgitSettings = New BridgeitSettings(BridgitChatType.Analysis)
    End Sub
    <Category("Email Setup"), DisplayName("Enabled")>
    Public Property SendMasterEmail() As Boolean
        Get
            Return m_SendMasterEmail
        End Get
        Set(ByVal Value As Boolean)
            m_SendMasterEmail = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved under the "Email" key and shown in the grid as "Profile".
    ''' </summary>
    <Category("Email Setup"), DisplayName("Profile")>
    Public Property Email() As String
        Get
            Return m_Email
        End Get
        Set(ByVal Value As String)
            m_Email = Value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("CC")>
    Public Property EmailCC() As String
        Get
            Return m_EmailCC
        End Get
        Set(ByVal value As String)
            m_EmailCC = value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("To")>
    Public Property EmailTo() As String
        Get
            Return m_EmailTo
        End Get
        Set(ByVal value As String)
            m_EmailTo = value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("Body")>
    Public Property MailBody() As String
        Get
            Return m_EmailBody
        End Get
        Set(ByVal value As String)
            m_EmailBody = value
        End Set
    End Property
    <Category("Email Properties"), DisplayName("Subject")>
    Public Property MailSubject() As String
        Get
            Return m_EmailSubject
        End Get
        Set(ByVal value As String)
            m_EmailSubject = value
        End Set
    End Property
    ''' <summary>
    ''' The setter swaps the whole list; Open then appends to whatever list is in place.
    ''' </summary>
    <Browsable(False)>
    Public Property Views() As List(Of SchedulerView)
        Get
            Return m_Views
        End Get
        Set(ByVal value As List(Of SchedulerView))
            m_Views = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the header lines, closes the file, then saves the views; Name must hold a path first,
    ''' either from Open or from the property.
    ''' </summary>
    Public Sub Save()
        ' The StreamWriter(String) constructor creates or overwrites the file, and throws if
        ' m_Name is Nothing or empty, for example after a failed Open.
        Dim objWriter As New StreamWriter(m_Name)
        Try
        objWriter.Write("!!Version!!" & AppVersion().ToString & ControlChars.CrLf)
        ' Booleans concatenate as "True" or "False", which Open converts back by implicit
        ' conversion.
        objWriter.Write("!!SendMasterEmail!!" & m_SendMasterEmail & ControlChars.CrLf)
        objWriter.Write("!!Email!!" & m_Email & ControlChars.CrLf)
        objWriter.Write("!!EmailTo!!" & m_EmailTo & ControlChars.CrLf)
        objWriter.Write("!!EmailCC!!" & m_EmailCC & ControlChars.CrLf)
        objWriter.Write("!!EmailSubject!!" & m_EmailSubject & ControlChars.CrLf)
        ' Line breaks in the body become the "<br///>" token so the body stays on one line, and
        ' Open reverses it. The subject and body are read back whole; every other value is read
        ' back only up to the next "!!", so those values must not contain "!!".
        objWriter.Write("!!EmailBody!!" & m_EmailBody.Replace(vbCrLf, "<br///>") & ControlChars.CrLf)
        objWriter.Write("!!JobAIAnalysis!!" & m_AIAnalysis & ControlChars.CrLf)
        ' The key is passed without the "!!" markers; Open looks for a line that starts with
        ' "!!JobAnalysisBridgitSettings!!" and hands FromJsonPart the third "!!" piece.
        AnalysisBridgitSettings.WriteLine(objWriter, "JobAnalysisBridgitSettings")
        Finally
        ' Closing in Finally releases the file even if a write fails, and does so before each
        ' view's Save receives the same path.
        objWriter.Close()
        End Try
        For Each lSV In m_Views
            lSV.Save(m_Name)
        Next
    End Sub
    Public Sub Open(FileName As String)
        Try
            ' A missing or unreadable file throws here and ends in the Catch, with the job's
            ' fields left as they were.
            Dim V() As String = File.ReadAllLines(FileName)
            Dim Views As New List(Of List(Of String))
            ' Set before parsing so a later Save writes back to the file that was opened.
            m_Name = FileName
            Dim VersionParts() As String = Split(V(0), "!!")
            Dim VersionNumber As Version = New Version(VersionParts(2))
            For I As Integer = 1 To V.Count - 1
                ' The whole line must equal the marker, with case ignored under Option Compare
                ' Text.
                If V(I) = "!!StartSchedulerView!!" Then
                    'we found a view
                    Dim View As New List(Of String)
                    Do Until V(I) = "!!EndSchedulerView!!"
                        View.Add(V(I))
                        I += 1
                    Loop
                    View.Add(V(I))
                    Views.Add(View)
                Else
                    ' The key tests are separate Ifs, each prefix ending in "!!", so "!!Email!!"
                    ' does not match an "!!EmailTo!!" line; StartsWith here compares with case.
                    If V(I).StartsWith("!!SendMasterEmail!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            ' Implicit String-to-Boolean conversion accepts the "True" or "False"
                            ' that Save writes; an empty value throws on conversion and ends in
                            ' the Catch.
                            m_SendMasterEmail = Line(2)
                        End If
                    End If
                    If V(I).StartsWith("!!Email!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            m_Email = Line(2)
                        End If
                    End If
                    If V(I).StartsWith("!!EmailTo!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            m_EmailTo = Line(2)
                        End If
                    End If
                    If V(I).StartsWith("!!EmailCC!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            m_EmailCC = Line(2)
                        End If
                    End If
                    If V(I).StartsWith("!!EmailSubject!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            ' Substring keeps everything after the key, so
                            ' "!!EmailSubject!!Q1!!Sales" gives "Q1!!Sales", where Line(2) would
                            ' give only "Q1".
                            m_EmailSubject = V(I).Substring("!!EmailSubject!!".Length)
                        End If
                    End If
                    If V(I).StartsWith("!!EmailBody!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            ' Any literal "<br///>" typed into a body also comes back as a line
                            ' break, since the token is indistinguishable from an encoded one.
                            m_EmailBody = V(I).Substring("!!EmailBody!!".Length).Replace("<br///>", vbCrLf)
                        End If
                    End If
                    If V(I).StartsWith("!!JobAIAnalysis!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            m_AIAnalysis = Line(2)
                        End If
                    End If
                    If V(I).StartsWith("!!JobAnalysisBridgitSettings!!") Then
                        Dim Line() As String = Split(V(I), "!!")
                        If Line.Length > 2 Then
                            AnalysisBridgitSettings = BridgeitSettings.FromJsonPart(Line(2), BridgitChatType.Analysis)
                        End If
                    End If
                End If
            Next
            For I As Integer = 0 To Views.Count - 1
                Dim SV = New SchedulerView()
                SV.Open(Views(I), VersionNumber)
                m_Views.Add(SV)
            Next
        Catch ex As Exception
            ' Errors are logged, not rethrown. Fields read before the failure keep their new
            ' values, m_Name is cleared so a later Save cannot overwrite the file, and the caller
            ' is not told.
            m_Name = Nothing
            WriteLog(ProcessID, "", "Error opening Schedule Job: " & ex.Message, False, , "Error", 9150, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new AutoSchedulerJob from strings of the form "Key||value", skipping element 0;
    ''' unknown keys are ignored, and with no Try here, a string with no "||" makes V(1) throw to
    ''' the caller.
    ''' </summary>
    Public Function LoadASJobFromArray(VDMAutoSchedule() As String) As AutoSchedulerJob
        Dim ASJob As New AutoSchedulerJob
        For I As Integer = 1 To VDMAutoSchedule.Count - 1
            Dim V() As String
            ' Example: "ExportType||PDF" splits into "ExportType" and "PDF"; the key match in
            ' Select Case ignores case under Option Compare Text.
            V = Split(VDMAutoSchedule(I), "||")
            Select Case V(0)
                Case "VDMQV"
                    ASJob.FileName = V(1)
                Case "ExportLocation"
                    ASJob.ExportLocation = V(1)
                Case "ExportType"
                    ASJob.ExportType = V(1)
                Case "OverWrite"
                    ASJob.OverWrite = V(1)
                Case "Details"
                    ASJob.Details = V(1)
                Case "Summary"
                    ASJob.Summary = V(1)
                Case "Chart"
                    ASJob.Chart = V(1)
                Case "PDF"
                    ASJob.PDF = V(1)
                Case "Word"
                    ASJob.Word = V(1)
                Case "Excel"
                    ASJob.Excel = V(1)
                Case "HTML-E"
                    ASJob.HTML_E = V(1)
                Case "HTML-W"
                    ASJob.HTML_W = V(1)
                Case "Delimiter"
                    ASJob.Delimiter = V(1)
                Case "ColumnHeadings"
                    ASJob.ColumnHeadings = V(1)
                Case "ExcelPasswordEnabled"
                    ASJob.ExcelPasswordEnabled = V(1)
                Case "ExcelPassword"
                    ' Password fields and the database login user name pass through
                    ' PasswordDecoding before assignment; every other value is assigned as
                    ' written.
                    ASJob.ExcelPassword = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "EmailDelivery"
                    ASJob.EmailDelivery = V(1)
                Case "EnableEmailSSL"
                    ASJob.EmailSSL = V(1)
                Case "MailServer"
                    ASJob.MailServer = V(1)
                Case "MailServerPort"
                    ASJob.MailServerPort = V(1)
                Case "MailServerUserName"
                    ASJob.MailServerUserName = V(1)
                Case "MailServerPassword"
                    ASJob.MailServerPassword = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "To"
                    ASJob.MailTo = V(1)
                Case "CC"
                    ASJob.MailCC = V(1)
                Case "From"
                    ASJob.MailFrom = V(1)
                Case "Subject"
                    ASJob.MailSubject = V(1)
                Case "Body"
                    ' The body decodes the "<br///>" token into line breaks here, unlike the
                    ' legacy loader, which keeps the body as stored.
                    ASJob.MailBody = V(1).Replace("<br///>", vbCrLf)
                Case "FTPDelivery"
                    ASJob.FTP = V(1)
                Case "FTPType"
                    ASJob.FTPType = V(1)
                Case "FTPServer"
                    ASJob.FTPServer = V(1)
                Case "FTPUserName"
                    ASJob.FTPUserName = V(1)
                Case "FTPPassword"
                    ASJob.FTPPassword = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "Server"
                    ASJob.Connection.LoginServer = V(1)
                Case "Database"
                    ASJob.Connection.LoginDatabase = V(1)
                Case "DatabaseLoginUserName"
                    ASJob.Connection.LoginUserName = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "DatabaseLoginPassword"
                    ASJob.Connection.LoginPassword = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "TrustedConnection"
                    ASJob.Connection.LoginTrustedConnection = V(1)
                Case "ConnectionType"
                    ASJob.Connection.LoginConnectionType = V(1)
                Case "DSN"
                    ASJob.Connection.LoginDSN = V(1)
                Case "SelectProduct"
                    ASJob.Connection.LoginSelectProduct = V(1)
                Case "PrefixSchema"
                    ASJob.Connection.LoginPrefixSchema = V(1)
                Case "QuickLogon"
                    ASJob.Connection.LoginQuickLogon = V(1)
                Case "ViewParameter"
                    ' Only the value part goes into LegacyParameters here, while the legacy loader
                    ' adds the whole raw line.
                    ASJob.LegacyParameters.Add(V(1))
                Case "ConnectionProfile"
                    ASJob.ConnectionProfile = V(1)
                    ' Also sets the shared CurrentConnectionProfile, with a " | " suffix, so
                    ' "Sales" becomes "Sales | "; the legacy loader makes no such change.
                    CurrentConnectionProfile = V(1) & " | "
                Case "SeparateInstance"
                    ASJob.SeparateInstance = V(1)
                Case "SuccessAlert"
                    ASJob.EmailOnSuccess = V(1)
                Case "FailureAlert"
                    ASJob.EmailOnFailure = V(1)
                Case "EmailProfile"
                    ASJob.EmailProfile = V(1)
                Case "EmailFailureProfile"
                    ASJob.EmailFailureProfile = V(1)
                Case "UseEmailProfile"
                    ASJob.UseEmailProfile = V(1)
                Case "SelectedEmailProfile"
                    ASJob.SelectedEmailProfile = V(1)
                Case "AdvPDF"
                    ASJob.AdvPDF = V(1)
                Case "AdvCSV"
                    ASJob.AdvCSV = V(1)
                Case "AdvHTML"
                    ASJob.AdvHTML = V(1)
                Case "AdvRTF"
                    ASJob.AdvRTF = V(1)
                Case "AdvXLSX"
                    ASJob.AdvXLSX = V(1)
                Case "AdvXLS"
                    ASJob.AdvXLS = V(1)
                Case "AdvChart"
                    ASJob.AdvChart = V(1)
                ' The mixed-case key still matches "AdvGauge" or any other casing, because Select
                ' Case ignores case under Option Compare Text.
                Case "ADvgauge"
                    ASJob.Gauge = V(1)
                Case "AdvPivot"
                    ASJob.AdvPivot = V(1)
                Case "AdvPrint"
                    ASJob.AdvPrint = V(1)
                Case "AdvPrinter"
                    ASJob.AdvPrinter = V(1)
                Case "AdvText"
                    ASJob.AdvText = V(1)
                Case "AdvDelimiter"
                    ASJob.AdvDelimiter = V(1)
                Case "ShowHeader"
                    ASJob.ShowHeader = V(1)
                Case "Append"
                    ASJob.TextAppend = V(1)
                Case "SaveWithData"
                    ASJob.SaveWithData = V(1)
                Case "FinishedReport"
                    ASJob.FinishedReport = V(1)
                Case "AdvPNG"
                    ASJob.AdvPNG = V(1)
                Case "PDFPasswordProtect"
                    ASJob.PDFPasswordEnabled = V(1)
                Case "PDFPassword"
                    ASJob.PDFPassword = PasswordDecoding(V(1), "PASSWORD_KEY_PLACEHOLDER")
                Case "NoDataNoExport"
                    ASJob.NoDataNoExport = V(1)
                Case "TextExportMode"
                    ASJob.TextExportMode = V(1)
                Case "QuoteStringsWithSeparators"
                    ASJob.QuoteStringsWithSeparators = V(1)
                Case "Parameter"
                    ' Needs at least 12 pieces, with the name at piece 2 and the prompt page at
                    ' piece 11; the query override values at pieces 30 to 34 are optional and
                    ' default to False or an empty string when the string is shorter, and "<br/>"
                    ' in them becomes a line break.
                    Dim ViewParameter As New ViewParameter With {.Name = V(2), .Type = V(3), .Dynamic = V(4), .DefaultValue = V(5), .QueryOverride_Enabled = If(V.Length > 30, V(30), False), .QueryOverride_Dynamic = If(V.Length > 31, V(31), False), .QueryOverride_Value = If(V.Length > 32, V(32).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverride = If(V.Length > 33, V(33).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverrideValue = If(V.Length > 34, V(34).Replace("<br/>", vbCrLf), "")}
                    Dim CurrentParameterList() As String = Split(V(6), ",")
                    For J As Integer = 0 To CurrentParameterList.Count - 1
                        Dim CurrentParameter = Split(CurrentParameterList(J), "||")
                        If CurrentParameter.Count > 1 Then
                            ViewParameter.ValueList.Add(New ParameterValue With {.Value = CurrentParameter(0), .Description = CurrentParameter(1)})
                        Else
                            ViewParameter.ValueList.Add(New ParameterValue With {.Value = CurrentParameterList(J), .Description = ""})
                        End If
                    Next
                    ' The dynamic query uses the "<br/>" token for line breaks, not the "<br///>"
                    ' used for mail bodies.
                    ViewParameter.DynamicQuery = V(7).Replace("<br/>", vbCrLf)
                    ViewParameter.DataType = V(8)
                    ViewParameter.ObjectIdentifier = V(9)
                    ViewParameter.Description = V(10)
                    ViewParameter.PromptPage = V(11)
                    ASJob.Parameters.Add(ViewParameter)
            End Select
        Next
        Return ASJob
    End Function
    ''' <summary>
    ''' Only a name ending in "VDMAS", in any case because of ToUpper, is read; any other name
    ''' returns a new AutoSchedulerJob with only its defaults.
    ''' </summary>
    Public Function LoadASJobLegacy(FileName As String) As AutoSchedulerJob
        Dim ASJob As New AutoSchedulerJob
        If FileName.ToUpper.EndsWith("VDMAS") Then
            ' The job name is the file name without folder or extension, so "C:\Jobs\Daily.vdmas"
            ' gives "Daily".
            ASJob.JobName = IO.Path.GetFileNameWithoutExtension(FileName)
            Dim VDMAS() As String = IO.File.ReadAllLines(FileName)
            FileName = IO.Path.GetFileName(FileName)
            ' Starts at 0, unlike the array loader, because every line here holds a setting.
            For I As Integer = 0 To VDMAS.Count - 1
                Dim V() As String
                ' Example: "!!ExportType!!PDF" splits into "", "ExportType", "PDF", so the key is
                ' piece 1 and the value piece 2; a blank line has no piece 1 and throws to the
                ' caller.
                V = Split(VDMAS(I), "!!")
                Select Case V(1)
                    Case "VDMQV"
                        ASJob.FileName = V(2)
                    Case "ExportLocation"
                        ASJob.ExportLocation = V(2)
                    Case "ExportType"
                        ASJob.ExportType = V(2)
                    Case "OverWrite"
                        ASJob.OverWrite = V(2)
                    Case "Details"
                        ASJob.Details = V(2)
                    Case "Summary"
                        ASJob.Summary = V(2)
                    Case "Chart"
                        ASJob.Chart = V(2)
                    Case "PDF"
                        ASJob.PDF = V(2)
                    Case "Word"
                        ASJob.Word = V(2)
                    Case "Excel"
                        ASJob.Excel = V(2)
                    Case "HTML-E"
                        ASJob.HTML_E = V(2)
                    Case "HTML-W"
                        ASJob.HTML_W = V(2)
                    Case "Delimiter"
                        ASJob.Delimiter = V(2)
                    Case "ColumnHeadings"
                        ASJob.ColumnHeadings = V(2)
                    Case "ExcelPasswordEnabled"
                        ASJob.ExcelPasswordEnabled = V(2)
                    Case "ExcelPassword"
                        ASJob.ExcelPassword = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "EmailDelivery"
                        ASJob.EmailDelivery = V(2)
                    Case "EnableEmailSSL"
                        ASJob.EmailSSL = V(2)
                    Case "MailServer"
                        ASJob.MailServer = V(2)
                    Case "MailServerPort"
                        ASJob.MailServerPort = V(2)
                    Case "MailServerUserName"
                        ASJob.MailServerUserName = V(2)
                    Case "MailServerPassword"
                        ASJob.MailServerPassword = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "To"
                        ASJob.MailTo = V(2)
                    Case "CC"
                        ASJob.MailCC = V(2)
                    Case "From"
                        ASJob.MailFrom = V(2)
                    Case "Subject"
                        ASJob.MailSubject = V(2)
                    Case "Body"
                        ' The body is kept as stored, with no "<br///>" decoding.
                        ASJob.MailBody = V(2)
                    Case "FTPDelivery"
                        ASJob.FTP = V(2)
                    Case "FTPType"
                        ASJob.FTPType = V(2)
                    Case "FTPServer"
                        ASJob.FTPServer = V(2)
                    Case "FTPUserName"
                        ASJob.FTPUserName = V(2)
                    Case "FTPPassword"
                        ASJob.FTPPassword = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "Server"
                        ASJob.Connection.LoginServer = V(2)
                    Case "Database"
                        ASJob.Connection.LoginDatabase = V(2)
                    Case "DatabaseLoginUserName"
                        ASJob.Connection.LoginUserName = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "DatabaseLoginPassword"
                        ASJob.Connection.LoginPassword = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "TrustedConnection"
                        ASJob.Connection.LoginTrustedConnection = V(2)
                    Case "ConnectionType"
                        ASJob.Connection.LoginConnectionType = V(2)
                    Case "DSN"
                        ASJob.Connection.LoginDSN = V(2)
                    Case "SelectProduct"
                        ASJob.Connection.LoginSelectProduct = V(2)
                    Case "PrefixSchema"
                        ASJob.Connection.LoginPrefixSchema = V(2)
                    Case "QuickLogon"
                        ASJob.Connection.LoginQuickLogon = V(2)
                    Case "ViewParameter"
                        ' The whole raw line, including its "!!" markers, is kept rather than just
                        ' the value.
                        ASJob.LegacyParameters.Add(VDMAS(I))
                    Case "ConnectionProfile"
                        ' Unlike the array loader, this leaves CurrentConnectionProfile unchanged.
                        ASJob.ConnectionProfile = V(2)
                    Case "SeparateInstance"
                        ASJob.SeparateInstance = V(2)
                    Case "SuccessAlert"
                        ASJob.EmailOnSuccess = V(2)
                    Case "FailureAlert"
                        ASJob.EmailOnFailure = V(2)
                    Case "EmailProfile"
                        ASJob.EmailProfile = V(2)
                    Case "EmailFailureProfile"
                        ASJob.EmailFailureProfile = V(2)
                    Case "UseEmailProfile"
                        ASJob.UseEmailProfile = V(2)
                    Case "SelectedEmailProfile"
                        ASJob.SelectedEmailProfile = V(2)
                    Case "AdvPDF"
                        ASJob.AdvPDF = V(2)
                    Case "AdvCSV"
                        ASJob.AdvCSV = V(2)
                    Case "AdvHTML"
                        ASJob.AdvHTML = V(2)
                    Case "AdvRTF"
                        ASJob.AdvRTF = V(2)
                    Case "AdvXLSX"
                        ASJob.AdvXLSX = V(2)
                    Case "AdvXLS"
                        ASJob.AdvXLS = V(2)
                    Case "AdvChart"
                        ASJob.AdvChart = V(2)
                    Case "ADvgauge"
                        ASJob.Gauge = V(2)
                    Case "AdvPivot"
                        ASJob.AdvPivot = V(2)
                    Case "AdvPrint"
                        ASJob.AdvPrint = V(2)
                    Case "AdvPrinter"
                        ASJob.AdvPrinter = V(2)
                    Case "AdvText"
                        ASJob.AdvText = V(2)
                    Case "AdvDelimiter"
                        ASJob.AdvDelimiter = V(2)
                    Case "ShowHeader"
                        ASJob.ShowHeader = V(2)
                    Case "Append"
                        ASJob.TextAppend = V(2)
                    Case "SaveWithData"
                        ASJob.SaveWithData = V(2)
                    Case "FinishedReport"
                        ASJob.FinishedReport = V(2)
                    Case "AdvPNG"
                        ASJob.AdvPNG = V(2)
                    Case "PDFPasswordProtect"
                        ASJob.PDFPasswordEnabled = V(2)
                    Case "PDFPassword"
                        ASJob.PDFPassword = PasswordDecoding(V(2), "PASSWORD_KEY_PLACEHOLDER")
                    Case "NoDataNoExport"
                        ASJob.NoDataNoExport = V(2)
                    Case "TextExportMode"
                        ASJob.TextExportMode = V(2)
                    Case "QuoteStringsWithSeparators"
                        ASJob.QuoteStringsWithSeparators = V(2)
                    Case "Parameter"
                        ' The name is at piece 2 because piece 1 holds the key; this layout has no
                        ' query override fields.
                        Dim ViewParameter As New ViewParameter With {.Name = V(2), .Type = V(3), .Dynamic = V(4), .DefaultValue = V(5)}
                        ' Piece 6 holds comma-separated values, each optionally
                        ' "value||description"; because this line was split on "!!", the "||"
                        ' survives, so "1||North,2||South" gives the pairs (1, North) and (2,
                        ' South), and a bare "3" gets an empty description.
                        Dim CurrentParameterList() As String = Split(V(6), ",")
                        For J As Integer = 0 To CurrentParameterList.Count - 1
                            Dim CurrentParameter = Split(CurrentParameterList(J), "||")
                            If CurrentParameter.Count > 1 Then
                                ViewParameter.ValueList.Add(New ParameterValue With {.Value = CurrentParameter(0), .Description = CurrentParameter(1)})
                            Else
                                ViewParameter.ValueList.Add(New ParameterValue With {.Value = CurrentParameterList(J), .Description = ""})
                            End If
                        Next
                        ViewParameter.DynamicQuery = V(7).Replace("<br/>", vbCrLf)
                        ViewParameter.DataType = V(8)
                        ViewParameter.ObjectIdentifier = V(9)
                        ViewParameter.Description = V(10)
                        ViewParameter.PromptPage = V(11)
                        ASJob.Parameters.Add(ViewParameter)
                End Select
            Next
        End If
        ' Returned even when the file name did not match, in which case no setting has been read.
        Return ASJob
    End Function
End Class
