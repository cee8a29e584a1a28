' Turns the program's command-line arguments into startup state and, for web export requests, into
' a queued scheduler job. ProcessCommandLines takes the connection alias from the first argument
' up to its first slash and the mode from the second argument. It then fills shared fields such as
' CommandLineControl, WebAPISessionID, WebViewParameters and the WR user fields, and selects that
' connection. For WEB-EXPORT it calls SetWebExportJob, which loads the job description and copies
' its export settings onto a SchedulerExecution. That execution is added both to the scheduler
' view list and to RunInfo.SchedulerQueue. With eight arguments, the web parameter values are then
' written over the parameters of the first queued job.
Option Compare Text
Imports System.IO

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Within SetWebExportJob this field is hidden by the parameter of the same name, so that
    ''' method reads the parameter, not this table.
    ''' </summary>
    Private VDMSchedule As DataTable

    ''' <summary>
    ''' Builds one export execution from the job array and queues it. The execution reads
    ''' WRUserName, WebAPISessionID and CommandLineControl, so these must already hold the request's
    ''' values when this is called.
    ''' </summary>
    Private Sub SetWebExportJob(VDMSchedule() As String, Visualize As Boolean)
        Dim VDMAS As New SchedulerJob
        ' LoadASJobFromArray turns the positional fields into an AutoSchedulerJob. Its FileName
        ' drives the view path, the job name and every export file name below.
        Dim ASJob As AutoSchedulerJob = VDMAS.LoadASJobFromArray(VDMSchedule)
        Dim ssView As SchedulerView = New SchedulerView With {.View = ASJob.FileName}
        ' The view is added to the shared scheduler job before it is loaded, so it stays in that
        ' list even if loading throws.
        SchedulerVariables.ASJob.Views.Add(ssView)
        'Make View Object

        If File.Exists(ASJob.FileName) Then
            ssView.LegacyInfoView = CustomView.LoadView(ASJob.FileName, False, True, Nothing)
        Else
            ' A missing file does not stop the job; it gets a new ViewInfo in place of the saved
            ' view.
            ssView.LegacyInfoView = New ViewInfo
        End If

        ' Delivery and e-mail settings are copied one for one. The JobName set here from the file
        ' name is replaced by Web Export further down.
        Dim ssvJob As New SchedulerExecution With {.JobName = Path.GetFileNameWithoutExtension(ASJob.FileName), .ConnectionProfileName = ASJob.ConnectionProfile,
            .SeparateSession = ASJob.SeparateInstance, .EmailOnFailure = ASJob.EmailOnFailure, .FailureEmailProfile = ASJob.EmailFailureProfile, .EmailOnSuccess = ASJob.EmailOnSuccess, .SuccessEmailProfile = ASJob.EmailProfile,
            .EmailAttachments = ASJob.EmailDelivery, .EmailAttachmentsProfile = ASJob.SelectedEmailProfile, .EmailTo = ASJob.MailTo, .EmailCC = ASJob.MailCC, .MailBody = ASJob.MailBody,
            .MailSubject = ASJob.MailSubject, .NoDataNoExport = ASJob.NoDataNoExport}
        ' Each output section below (details, summary, pivot, chart, gauge, finished report) has
        ' its own enabled flag. They all share the same format switches, export folder and
        ' delimiter, so a format switched on in the job applies to every enabled section.
        ssvJob.Details.Enabled = ASJob.Details
        ' When OverWrite is False, a time stamp in DateFormat is added after each file name, so
        ' runs do not replace earlier files. When it is True, AddDateAfter keeps whatever value
        ' the new execution starts with.
        If ASJob.OverWrite = True Then
        Else
            ssvJob.Details.AddDateAfter = True
        End If
        ssvJob.Details.DateFormat = "MMddyyy_HHmmss"
        ' File names are the view's base name plus a section suffix. A view file Sales.xml gives
        ' Sales_AdvDetail here, and Sales_AdvSummary, Sales_AdvPivot, Sales_Chart, Sales_Gauge and
        ' Sales_FR below.
        ssvJob.Details.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_AdvDetail"
        ssvJob.Details.ExportLocation = ASJob.ExportLocation
        ssvJob.Details.PDF.Enabled = ASJob.AdvPDF
        ssvJob.Details.CSV.Enabled = ASJob.AdvCSV
        ssvJob.Details.XLS.Enabled = ASJob.AdvXLS
        ssvJob.Details.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.Details.Image.Enabled = ASJob.AdvPNG
        ssvJob.Details.Text.Enabled = ASJob.AdvText
        ' The text separator comes from the job's Delimiter and is set even when text export is
        ' off.
        ssvJob.Details.Text.Options.Separator = ASJob.Delimiter
        ssvJob.Details.RTF.Enabled = ASJob.AdvRTF
        ssvJob.Details.HTML.Enabled = ASJob.AdvHTML
        ssvJob.Summary.Enabled = ASJob.Summary
        If ASJob.OverWrite = True Then
        Else
            ssvJob.Summary.AddDateAfter = True
        End If
        ssvJob.Summary.DateFormat = "MMddyyy_HHmmss"
        ssvJob.Summary.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_AdvSummary"
        ssvJob.Summary.ExportLocation = ASJob.ExportLocation
        ssvJob.Summary.PDF.Enabled = ASJob.AdvPDF
        ssvJob.Summary.CSV.Enabled = ASJob.AdvCSV
        ssvJob.Summary.XLS.Enabled = ASJob.AdvXLS
        ssvJob.Summary.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.Summary.Image.Enabled = ASJob.AdvPNG
        ssvJob.Summary.Text.Enabled = ASJob.AdvText
        ssvJob.Summary.Text.Options.Separator = ASJob.Delimiter
        ssvJob.Summary.RTF.Enabled = ASJob.AdvRTF
        ssvJob.Summary.HTML.Enabled = ASJob.AdvHTML
        ssvJob.Pivot.Enabled = ASJob.AdvPivot
        If ASJob.OverWrite = True Then
        Else
            ssvJob.Pivot.AddDateAfter = True
        End If
        ssvJob.Pivot.DateFormat = "MMddyyy_HHmmss"
        ssvJob.Pivot.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_AdvPivot"
        ssvJob.Pivot.ExportLocation = ASJob.ExportLocation
        ssvJob.Pivot.PDF.Enabled = ASJob.AdvPDF
        ssvJob.Pivot.CSV.Enabled = ASJob.AdvCSV
        ssvJob.Pivot.XLS.Enabled = ASJob.AdvXLS
        ssvJob.Pivot.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.Pivot.Image.Enabled = ASJob.AdvPNG
        ssvJob.Pivot.Text.Enabled = ASJob.AdvText
        ssvJob.Pivot.Text.Options.Separator = ASJob.Delimiter
        ssvJob.Pivot.RTF.Enabled = ASJob.AdvRTF
        ssvJob.Pivot.HTML.Enabled = ASJob.AdvHTML

        ssvJob.Chart.Enabled = ASJob.AdvChart
        If ASJob.OverWrite = True Then
        Else
            ssvJob.Chart.AddDateAfter = True
        End If
        ssvJob.Chart.DateFormat = "MMddyyy_HHmmss"
        ssvJob.Chart.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_Chart"
        ssvJob.Chart.ExportLocation = ASJob.ExportLocation
        ssvJob.Chart.PDF.Enabled = ASJob.AdvPDF
        ssvJob.Chart.CSV.Enabled = ASJob.AdvCSV
        ssvJob.Chart.XLS.Enabled = ASJob.AdvXLS
        ssvJob.Chart.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.Chart.Image.Enabled = ASJob.AdvPNG
        ssvJob.Chart.Text.Enabled = ASJob.AdvText
        ssvJob.Chart.Text.Options.Separator = ASJob.Delimiter
        ssvJob.Chart.RTF.Enabled = ASJob.AdvRTF
        ssvJob.Chart.HTML.Enabled = ASJob.AdvHTML

        ssvJob.Gauge.Enabled = ASJob.Gauge
        If ASJob.OverWrite = True Then
        Else
            ssvJob.Gauge.AddDateAfter = True
        End If
        ssvJob.Gauge.DateFormat = "MMddyyy_HHmmss"
        ssvJob.Gauge.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_Gauge"
        ssvJob.Gauge.ExportLocation = ASJob.ExportLocation
        ssvJob.Gauge.PDF.Enabled = ASJob.AdvPDF
        ssvJob.Gauge.CSV.Enabled = ASJob.AdvCSV
        ssvJob.Gauge.XLS.Enabled = ASJob.AdvXLS
        ssvJob.Gauge.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.Gauge.Image.Enabled = ASJob.AdvPNG
        ssvJob.Gauge.Text.Enabled = ASJob.AdvText
        ssvJob.Gauge.Text.Options.Separator = ASJob.Delimiter
        ssvJob.Gauge.RTF.Enabled = ASJob.AdvRTF
        ssvJob.Gauge.HTML.Enabled = ASJob.AdvHTML
        ssvJob.FinishedReport.Enabled = ASJob.FinishedReport
        If ASJob.OverWrite = True Then
        Else
            ssvJob.FinishedReport.AddDateAfter = True
        End If
        ssvJob.FinishedReport.DateFormat = "MMddyyy_HHmmss"
        ssvJob.FinishedReport.FileName = Path.GetFileNameWithoutExtension(ASJob.FileName) & "_FR"
        ssvJob.FinishedReport.ExportLocation = ASJob.ExportLocation
        ssvJob.FinishedReport.PDF.Enabled = ASJob.AdvPDF
        ssvJob.FinishedReport.CSV.Enabled = ASJob.AdvCSV
        ssvJob.FinishedReport.XLS.Enabled = ASJob.AdvXLS
        ssvJob.FinishedReport.XLSX.Enabled = ASJob.AdvXLSX
        ssvJob.FinishedReport.Image.Enabled = ASJob.AdvPNG
        ssvJob.FinishedReport.Text.Enabled = ASJob.AdvText
        ssvJob.FinishedReport.Text.Options.Separator = ASJob.Delimiter
        ssvJob.FinishedReport.RTF.Enabled = ASJob.AdvRTF
        ssvJob.FinishedReport.HTML.Enabled = ASJob.AdvHTML
        ' Only the finished report gets printer and print settings here.
        ssvJob.FinishedReport.Printer = ASJob.AdvPrinter
        ssvJob.FinishedReport.EnablePrint = ASJob.AdvPrint
        Dim ssQueueJob As ASQueueJob
        ' Parameters start from clones of the view's parameters, and the values set below are
        ' written to the entries in ssvJob.Parameters.
        For Each viewparam As ViewParameter In ssView.LegacyInfoView.Parameters
            ssvJob.Parameters.Add(viewparam.Clone)
        Next
        For Each iparam As String In ASJob.LegacyParameters
            ' Each legacy entry is split on !! with empty parts dropped, and its first part is
            ' ignored. x!!Region!!West sets Region to West, while x!!Region or x!!Region!! sets
            ' Region to an empty value.
            Dim list As String() = iparam.Split(New String() {"!!"}, StringSplitOptions.RemoveEmptyEntries)
            Dim pname As String = ""
            Dim pvalue As String = ""
            ' With any other part count the name stays empty, so only a parameter with an empty
            ' name could match.
            Select Case list.Count
                Case 2
                    pname = list(1)

                Case 3
                    pname = list(1)
                    pvalue = list(2)
            End Select
            ' Only the first parameter with a matching name is set, and the match ignores case
            ' under Option Compare Text. A name that is not in the view is skipped.
            For Each viewparam As ViewParameter In ssvJob.Parameters
                If viewparam.Name = pname Then
                    viewparam.Value = pvalue
                    Exit For
                End If

            Next
        Next
        ' These settings mark the execution as a web export and tie it to the requesting user and
        ' session taken from the command line.
        ssvJob.WRType = "Export"
        ssvJob.JobName = "Web Export"
        ssvJob.View = ASJob.FileName
        ssvJob.WRUser = WRUserName
        ssvJob.WRSessionID = WebAPISessionID
        ' Under Option Compare Text, visualize in any case selects the Visualize export type;
        ' otherwise WRExportType keeps its starting value.
        If CommandLineControl = "Visualize" Then ssvJob.WRExportType = "Visualize"
        ssView.Executions.Add(ssvJob)
        ' The execution is kept in two places: under the view in the scheduler job, and wrapped in
        ' an ASQueueJob in RunInfo.SchedulerQueue. ProcessCommandLines later edits the parameters
        ' of Jobs(0) in that queue.
        ssQueueJob = New ASQueueJob With {.Job = ssvJob}
        ssQueueJob.Job.SSJobName = ssvJob.JobName
        RunInfo.SchedulerQueue.Jobs.Add(ssQueueJob)

    End Sub
    ''' <summary>
    ''' Reads the arguments by position. A single argument is a view to open. With two or more,
    ''' argument 0 up to its first slash names the connection and argument 1 picks the mode. Later
    ''' positions mean different things for each mode and count, and a count that a mode does not
    ''' list sets no control values.
    ''' </summary>
    Private Sub ProcessCommandLines()
        If CommandLineArgs.Count > 0 Then
            ' The count is logged through the connection that is selected before any connection
            ' from the arguments is opened.
            WriteLog(ProcessID, "", "Commands Detected, Count:" & CommandLineArgs.Count, False, "", "Info", 10002, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Select Case CommandLineArgs.Count
                Case 1
                    OpenCommandView = True
                    ' A single argument is taken as a view to open, with no mode or connection
                    ' handling.
                    CommandView = CommandLineArgs(0)
                Case Else
                    ' sSplit(0) is everything before the first slash: Prod/anything gives Prod,
                    ' and an argument with no slash is used whole.
                    Dim sSplit() As String = Split(CommandLineArgs(0), "/")
                    ' Select Case on strings also follows Option Compare Text, so the mode match
                    ' ignores case. A mode that is not listed does nothing.
                    Select Case CommandLineArgs(1).ToUpper
                        Case "RV"
                            ' RV is the only mode that checks for an empty alias. It then falls
                            ' back to a connection named Database Files, but only when no SQL
                            ' database is configured.
                            If sSplit(0) <> "" Then
                                AppConnections.AddConnection(sSplit(0))
                                AppConnections.OpenConnection(sSplit(0))
                                AppConnections.SetConnection(sSplit(0))
                            Else
                                If VDMSettings.SQLDatabase = "" Then
                                    Dim ndbcs As New ConnectionSchema
                                    ndbcs.ConnectionName = "Database Files"
                                    AppConnections.AddConnection(ndbcs)
                                    AppConnections.SetConnection("Database Files")
                                End If
                            End If
                            RunningAPI = True
                            ' RV and API share one layout: argument 2 is the control value, and an
                            ' optional argument 3 holds web view parameters separated by ||. Other
                            ' counts leave both unset.
                            Select Case CommandLineArgs.Count
                                Case 3

                                    CommandLineControl = CommandLineArgs(2)

                                Case 4
                                    CommandLineControl = CommandLineArgs(2)
                                    WebViewParameters = Split(CommandLineArgs(3), "||")
                            End Select
                        Case "API"
                            RunInfo.TypeDescription = "API"
                            RunningAPI = True
                            ' Unlike RV, API opens sSplit(0) even when it is empty.
                            AppConnections.AddConnection(sSplit(0))
                            AppConnections.OpenConnection(sSplit(0))
                            AppConnections.SetConnection(sSplit(0))
                            Select Case CommandLineArgs.Count
                                Case 3

                                    CommandLineControl = CommandLineArgs(2)

                                Case 4
                                    CommandLineControl = CommandLineArgs(2)
                                    WebViewParameters = Split(CommandLineArgs(3), "||")
                            End Select
                        ' DASHBOARD only selects the connection; RunningAPI and TypeDescription
                        ' keep their current values.
                        Case "DASHBOARD"
                            AppConnections.AddConnection(sSplit(0))
                            AppConnections.OpenConnection(sSplit(0))
                            AppConnections.SetConnection(sSplit(0))
                        Case "WEB-API"
                            RunInfo.TypeDescription = "WEB-API"
                            RunInfo.WebAPI = True
                            RunningAPI = True
                            ' WEB-API layouts: with 4 arguments, control and session; 5 adds
                            ' parameters in argument 4; 6 has the user in argument 4; 7 has
                            ' parameters in argument 4 and the user in 5. Argument 6 of a
                            ' seven-argument call is not read.
                            Select Case CommandLineArgs.Count
                                Case 4
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                Case 5
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    WebViewParameters = Split(CommandLineArgs(4), "||")
                                Case 6
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    ' The user argument is name!!email!!role. Fewer than three
                                    ' parts throws IndexOutOfRangeException, which is not caught
                                    ' here.
                                    Dim UserArray() As String = Split(CommandLineArgs(4), "!!")
                                    WRUserName = UserArray(0)
                                    WREmail = UserArray(1)
                                    WRRole = UserArray(2)
                                Case 7
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    WebViewParameters = Split(CommandLineArgs(4), "||")
                                    Dim UserArray() As String = Split(CommandLineArgs(5), "!!")
                                    WRUserName = UserArray(0)
                                    WREmail = UserArray(1)
                                    WRRole = UserArray(2)
                            End Select
                            ' The connection is selected after the arguments are parsed, whatever
                            ' the count.
                            AppConnections.AddConnection(sSplit(0))
                            AppConnections.OpenConnection(sSplit(0))
                            AppConnections.SetConnection(sSplit(0))
                        Case "WEB-EXPORT"
                            RunInfo.TypeDescription = "WEB-EXPORT"
                            RunningAPI = True
                            RunInfo.WebExport = True
                            ' This is logged before this mode opens its own connection, so it goes
                            ' through the connection already selected.
                            WriteLog(ProcessID, "", "Logging In - WEB-Export Request", False, "", "Info", 23, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            Select Case CommandLineArgs.Count
                                ' Seven arguments: control, session, user in argument 4, an unread
                                ' argument 5, and the job fields in argument 6.
                                Case 7
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    Dim UserArray() As String = Split(CommandLineArgs(4), "!!")
                                    WRUserName = UserArray(0)
                                    WREmail = UserArray(1)
                                    WRRole = UserArray(2)
                                    Dim vis As Boolean = False
                                    If CommandLineControl = "Visualize" Then
                                        vis = True
                                    End If
                                    ' The job is queued before the alias connection below is
                                    ' opened. The user and session fields it copies are set just
                                    ' above.
                                    SetWebExportJob(Split(CommandLineArgs(6), "!!"), vis)

                                ' Eight arguments add web view parameters in argument 4, which
                                ' moves the user to argument 5 and the job to argument 7.
                                Case 8
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    WebViewParameters = Split(CommandLineArgs(4), "||")
                                    Dim UserArray() As String = Split(CommandLineArgs(5), "!!")
                                    WRUserName = UserArray(0)
                                    WREmail = UserArray(1)
                                    WRRole = UserArray(2)
                                    Dim vis As Boolean = False
                                    If CommandLineControl = "Visualize" Then
                                        vis = True
                                    End If
                                    SetWebExportJob(Split(CommandLineArgs(7), "!!"), vis)

                                    ' The web values are written only to Jobs(0) of the queue; if
                                    ' no job is queued they are ignored.
                                    If RunInfo.SchedulerQueue.Jobs.Count > 0 Then
                                        ' Every web entry is tested against every job parameter,
                                        ' so when two entries name the same parameter the later
                                        ' one wins.
                                        For i = 0 To RunInfo.SchedulerQueue.Jobs(0).Job.Parameters.Count - 1
                                            For ii = 0 To WebViewParameters.Count - 1
                                                ' Each entry is Name!!Value. An entry without !! is
                                                ' skipped, and any parts after the second are
                                                ' ignored.
                                                Dim parray() As String = Split(WebViewParameters(ii), "!!")
                                                If parray.Count > 1 Then
                                                    ' Question marks are removed from the job's
                                                    ' parameter name before comparing, so a parameter
                                                    ' ?Region matches an entry named Region, in any
                                                    ' case.
                                                    If RunInfo.SchedulerQueue.Jobs(0).Job.Parameters(i).Name.Replace("?", "") = parray(0) Then
                                                        Dim cvParam As ViewParameter = RunInfo.SchedulerQueue.Jobs(0).Job.Parameters(i)
                                                        ' How the value is stored depends on the parameter's
                                                        ' Type and then on its DataType. A Type that is not
                                                        ' listed leaves the value unchanged.
                                                        Select Case cvParam.Type
                                                            Case "Combobox"
                                                                Select Case cvParam.DataType
                                                                    Case "None"
                                                                        cvParam.Value = parray(1)
                                                                    Case "String"
                                                                        ' For String and DateTime data, the identifier is
                                                                        ' stripped from the incoming text and then wrapped
                                                                        ' around it: with identifier ' the value O'Brien
                                                                        ' becomes 'OBrien'. With an empty identifier the
                                                                        ' text is stored as given.
                                                                        If cvParam.ObjectIdentifier <> "" Then
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1).Replace(cvParam.ObjectIdentifier, "") & cvParam.ObjectIdentifier
                                                                        Else
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1) & cvParam.ObjectIdentifier
                                                                        End If

                                                                    Case "DateTime"
                                                                        If cvParam.ObjectIdentifier <> "" Then
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1).Replace(cvParam.ObjectIdentifier, "") & cvParam.ObjectIdentifier
                                                                        Else
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1) & cvParam.ObjectIdentifier
                                                                        End If
                                                                    Case Else
                                                                        cvParam.Value = parray(1)
                                                                End Select

                                                            Case "Value"
                                                                Select Case cvParam.DataType
                                                                    Case "None"
                                                                        cvParam.Value = parray(1)
                                                                    Case "String"
                                                                        If cvParam.ObjectIdentifier <> "" Then
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1).Replace(cvParam.ObjectIdentifier, "") & cvParam.ObjectIdentifier
                                                                        Else
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1) & cvParam.ObjectIdentifier
                                                                        End If

                                                                    Case "DateTime"
                                                                        If cvParam.ObjectIdentifier <> "" Then
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1).Replace(cvParam.ObjectIdentifier, "") & cvParam.ObjectIdentifier
                                                                        Else
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1) & cvParam.ObjectIdentifier
                                                                        End If
                                                                    Case Else
                                                                        cvParam.Value = parray(1)
                                                                End Select
                                                            ' Date Time Picker differs from the other types only
                                                            ' for DateTime data, where the text is parsed and
                                                            ' reformatted.
                                                            Case "Date Time Picker"
                                                                Select Case cvParam.DataType
                                                                    Case "None"
                                                                        cvParam.Value = parray(1)
                                                                    Case "String"
                                                                        If cvParam.ObjectIdentifier <> "" Then
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1).Replace(cvParam.ObjectIdentifier, "") & cvParam.ObjectIdentifier
                                                                        Else
                                                                            cvParam.Value = cvParam.ObjectIdentifier & parray(1) & cvParam.ObjectIdentifier
                                                                        End If
                                                                    Case "DateTime"
                                                                        Dim mdate As Date
                                                                        Dim rmdate As Date
                                                                        ' An empty value is stored as empty, so no date is
                                                                        ' parsed.
                                                                        If parray(1) = "" Then
                                                                            cvParam.Value = parray(1)
                                                                        ElseIf cvParam.ObjectIdentifier <> "" Then
                                                                            ' CDate parses with the current culture and throws
                                                                            ' InvalidCastException on text it cannot read. The
                                                                            ' identifier is removed first, so quoted input can
                                                                            ' still parse.
                                                                            If parray(1) <> "" Then mdate = CDate(parray(1).Replace(cvParam.ObjectIdentifier, ""))
                                                                            ' With NLSDates the date is written as yyyy-MM-dd
                                                                            ' inside the identifiers. Otherwise the Date becomes
                                                                            ' text through Visual Basic's own Date-to-String
                                                                            ' conversion, which follows the current culture.
                                                                            If GlobalVars.VDMSettings.NLSDates Then
                                                                                cvParam.Value = cvParam.ObjectIdentifier & mdate.ToString("yyyy-MM-dd") & cvParam.ObjectIdentifier
                                                                            Else
                                                                                cvParam.Value = cvParam.ObjectIdentifier & mdate & cvParam.ObjectIdentifier
                                                                            End If

                                                                        Else
                                                                            ' Without an identifier the raw text is parsed and
                                                                            ' stored with nothing around it, in the same two
                                                                            ' formats.
                                                                            If parray(1) <> "" Then rmdate = CDate(parray(1))
                                                                            If GlobalVars.VDMSettings.NLSDates Then
                                                                                cvParam.Value = cvParam.ObjectIdentifier & rmdate.ToString("yyyy-MM-dd") & cvParam.ObjectIdentifier
                                                                            Else
                                                                                cvParam.Value = cvParam.ObjectIdentifier & rmdate & cvParam.ObjectIdentifier
                                                                            End If
                                                                        End If

                                                                    Case Else
                                                                        cvParam.Value = parray(1)
                                                                End Select
                                                            ' IN, IN No Parenthesis and Open Dialog take the
                                                            ' text as given, with no identifier handling.
                                                            Case "IN"
                                                                cvParam.Value = parray(1)
                                                            Case "IN No Parenthesis"
                                                                cvParam.Value = parray(1)
                                                            Case "Open Dialog"
                                                                cvParam.Value = parray(1)
                                                        End Select
                                                    End If
                                                End If
                                            Next
                                        Next

                                    End If
                            End Select

                            AppConnections.AddConnection(sSplit(0))
                            AppConnections.OpenConnection(sSplit(0))
                            AppConnections.SetConnection(sSplit(0))
                        Case "WEB-VIEW"
                            RunInfo.TypeDescription = "WEB-VIEW"
                            RunningAPI = True
                            ' WEB-VIEW reads arguments only when there are seven: control,
                            ' session, parameters in argument 4 and the user in 5. Argument 6 is
                            ' not read, and any other count sets nothing but the connection.
                            Select Case CommandLineArgs.Count
                                Case 7
                                    Dim ssvJob As New SchedulerExecution
                                    CommandLineControl = CommandLineArgs(2)
                                    WebAPISessionID = CommandLineArgs(3)
                                    WebViewParameters = Split(CommandLineArgs(4), "||")
                                    Dim UserArray() As String = Split(CommandLineArgs(5), "!!")
                                    WRUserName = UserArray(0)
                                    WREmail = UserArray(1)
                                    WRRole = UserArray(2)
                            End Select

                            AppConnections.AddConnection(sSplit(0))
                            AppConnections.OpenConnection(sSplit(0))
                            AppConnections.SetConnection(sSplit(0))
                        Case "API-KEY"
                            RunInfo.TypeDescription = "API-KEY"
                            'this command is different using path not alias, so we need to add it to connections and open the connection
                            'api key added to parameter 4
                            If CommandLineArgs.Count >= 3 Then
                                RunningAPI = True
                                AppConnections.AddConnection(sSplit(0))
                                AppConnections.OpenConnection(sSplit(0))
                                AppConnections.SetConnection(sSplit(0))
                                ' A control value is taken only with four arguments, and it comes
                                ' from argument 3, not argument 2 as in the other modes. Three
                                ' arguments just open the connection.
                                Select Case CommandLineArgs.Count

                                    Case 4
                                        CommandLineControl = CommandLineArgs(3)
                                End Select
                            End If
                        ' SS only records the session type; no connection or control value is set.
                        Case "SS"
                            RunInfo.TypeDescription = "Separate Session"
                    End Select
            End Select
        Else
            ' With no arguments at all, DatabaseRibbonPage becomes the selected page of l.
            l.SelectedPage = DatabaseRibbonPage
        End If
    End Sub

End Class
