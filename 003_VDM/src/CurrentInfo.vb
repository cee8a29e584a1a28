' Holds the state of one reporting run: the active view or view-of-views, the scheduler queue and
' job, insights data, the export list and per-job master email batches. Master email work follows
' a fixed order: AddMasterEmail registers a job's recipients and text, AddMasterEmailFile appends
' exported files to it, and SendEmailAttachments takes the entry out, optionally runs an AI
' analysis over the files, and mails them. GetFRDataSet and ReadFR build a report's data and
' layout from shared state in GlobalVars. SaveInsights writes the insights DataSet under a folder
' keyed by the scheduler job. ServiceSettings reads and writes an OPTIONS location in a mapped
' config file, and SettingsProvider supplies a custom type descriptor for Settings. Option Compare
' Text makes every = string comparison in this file case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Mail
Imports System.Text
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraReports.UI

Public Class CurrentInfo
    Private m_View As ViewInfo
    Private m_VoV As ViewInfo
    Private m_VoVBuilder As ViewInfo
    ''' <summary>
    ''' ReturnView uses this flag to choose between m_VoV and m_View. It is separate from
    ''' View.IsVoV, which is the flag GetFRDataSet reads.
    ''' </summary>
    Private m_IsVoV As Boolean
    Private m_SchedulerQueue As ASQueue
    Private m_SchedulerJob As ASQueueJob
    Private m_SchedulerLastRun As Date
    Private m_Type As String
    Private m_Scheduler As Boolean
    Private m_SS As Boolean
    Private m_TypeDescription As String
    Private m_MasterJob As Boolean

    Private m_InsightsDS As DataSet
    Private m_ServiceProcess As Boolean
    Private m_ServiceApmnts As List(Of DevExpress.XtraScheduler.Appointment)
    Private m_DetailCount As Integer
    Private m_SummaryCount As Integer
    Private m_SchedulesThatRan As List(Of DevExpress.XtraScheduler.Appointment)
    Private m_CalendarStatus As String
    Private m_SingleExportCalendar As Boolean
    Private m_MultiQuery As Boolean
    Private m_MultiQueryDS As DataSet

    ''' <summary>
    ''' RPT process
    ''' </summary>
    Private m_TaskProcess As Boolean

    ''' <summary>
    ''' Pending master email batches, at most one per job name. AddMasterEmail adds entries and
    ''' SendEmailAttachments removes them once they are sent or found.
    ''' </summary>
    Public JobMasterEmails As List(Of MasterEmailFile)
    Public LastJobRan As String
    Private m_VoVQ As VoVQueue

    Private m_ScheduleTimes As List(Of Date)

    Private m_AskForOPTIONS As Boolean
    Private m_WebExport As Boolean
    Private m_WebAPI As Boolean

    ''' <summary>
    ''' Appends an exported file to the batch already registered for Job. If no batch matches, the
    ''' file is dropped without notice, so AddMasterEmail must run first.
    ''' </summary>
    Public Sub AddMasterEmailFile(Job As String, File As String)
        For Each EMF In JobMasterEmails
            ' The stored name may carry the !!MasterJobs!! marker. For example, a stored
            ' "!!MasterJobs!!Sales" matches Job "sales", because the marker is stripped and the
            ' comparison is case-insensitive.
            If EMF.AsJobName.Replace("!!MasterJobs!!", "") = Job Then
                ' Entries created by AddMasterEmail start with no list, so the first file creates
                ' it.
                If EMF.ExportList Is Nothing Then
                    EMF.ExportList = New List(Of String)
                End If
                EMF.ExportList.Add(File)
                ' Only the first matching batch receives the file.
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Stores an initializes data for a master job
    ''' </summary>
    Public Sub AddMasterEmail(Job As String, Email As String, EmailTo As String, EmailCC As String, EmailSubject As String, EmailBody As String, settings As BridgeitSettings, doAnalysis As Boolean)
        ' A job that is already registered keeps its first settings, and later calls for the same
        ' name change nothing.
        For Each EMF In JobMasterEmails
            If EMF.AsJobName.Replace("!!MasterJobs!!", "") = Job Then
                Return
            End If
        Next
        JobMasterEmails.Add(New MasterEmailFile With {.AsJobName = Job, .Email = Email, .EmailTo = EmailTo, .EmailCC = EmailCC, .EmailSubject = EmailSubject, .EmailBody = EmailBody, .AnalysisBridgitSettings = settings, .DoAnalysis = doAnalysis})
    End Sub
    ''' <summary>
    ''' Sends one email for Job's batch with every exported file attached, and appends AI analysis
    ''' to the body when the batch asked for it. EmailSendId ties the start, result and error log
    ''' lines of this send together. Any failure, including a failed analysis, is logged with that
    ''' id instead of being raised to the caller.
    ''' </summary>
    Public Sub SendEmailAttachments(EmailProfile As String, Job As String, Optional LogSchedulerJob As ASQueueJob = Nothing)
        Dim EmailSendId = GlobalVars.NewEmailSendLogId()
        Try
            Dim emailFile As New MasterEmailFile
            ' Taking the entry out before sending means a second call for the same job finds
            ' nothing and sends nothing, even if this send fails.
            For Each emailEntry In JobMasterEmails
                If emailEntry.AsJobName.Replace("!!MasterJobs!!", "") = Job Then
                    emailFile = emailEntry
                    JobMasterEmails.Remove(emailFile)
                    ' Leaving the loop right after Remove stops enumeration from going on over the
                    ' list it just changed.
                    Exit For
                End If
            Next
            ' When no batch matched, emailFile is still the blank instance made above, so its list
            ' is empty and nothing is sent.
            If emailFile.ExportList Is Nothing Then
                emailFile.ExportList = New List(Of String)
            End If
            If emailFile.ExportList.Count > 0 Then
                ' Disposing the message also releases the attachment file handles it opened.
                Using email As New MailMessage
                Dim attachedFiles = New List(Of String)
                Dim profile = VDMMain.GetEmailProfile(EmailProfile)

                email.Body = emailFile.EmailBody
                Dim analysisFiles = New List(Of (FileName As String, MimeType As String))()
                Dim analysis As String = ""
                If emailFile.DoAnalysis Then
                    ' Only non-blank paths of files that exist go to analysis, while every entry
                    ' in the list is still attached below.
                    For Each exportedFile In emailFile.ExportList
                        If Not String.IsNullOrWhiteSpace(exportedFile) AndAlso File.Exists(exportedFile) Then
                            analysisFiles.Add((exportedFile, GlobalVars.GuessMimeTypeFromExtension(exportedFile)))
                        End If
                    Next
                    ' These instructions make the analysis read every sheet of any xlsx file and
                    ' end its answer without offers, questions or closing phrases, because the
                    ' text is pasted straight into the email body.
                    Dim systemPrompt As String = "You're an assistant that replies based on the report data provided. You should ALWAYS review EVERY sheet in any xlsx files before responding.
                                    IMPORTANT:
                                    Never suggest follow-up prompts, questions, or actions.
                                    Never offer additional help
                                    Never ask clarifying or closing questions unless explicitly required to answer the request.
                                    Never include call-to-action or conversational closing phrases.
                                    Responses must end immediately after fulfilling the request."
                    GlobalVars.WriteLog(GlobalVars.ProcessID, Job, $"Starting master email AI analysis. file_count={analysisFiles.Count}; export_count={emailFile.ExportList.Count}; email_profile={EmailProfile}", False, "SendEmailAttachments", "Info", 11791, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
                    Try

                        ' The analysis runs to completion with no cancellation. Its HTML result is
                        ' used as a plain string.
                        analysis = BackendAIAnalysis.AnalyzeFilesToHtmlAsync(systemPrompt, analysisFiles, Threading.CancellationToken.None, emailFile.AnalysisBridgitSettings)
                        GlobalVars.WriteLog(GlobalVars.ProcessID, Job, $"Completed master email AI analysis. file_count={analysisFiles.Count}; html_length={(If(analysis, String.Empty)).Length}", False, "SendEmailAttachments", "Info", 11792, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
                    Catch analysisEx As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, Job, "Master email AI analysis failed. " & GlobalVars.GetExceptionDetails(analysisEx), False, "SendEmailAttachments", "Error", 11793, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
                        ' Rethrowing skips the send, so a failed analysis means no email at all.
                        ' The outer handler then logs the error a second time with the send id.
                        Throw
                    End Try
                    ' The body is sent as HTML, so the line break only separates the two parts in
                    ' the source, and the analysis HTML renders after the original body.
                    email.Body = emailFile.EmailBody & vbCrLf + analysis
                End If


                ' The sender address comes from the named email profile, not from the batch.
                Dim from_address As New MailAddress(profile.From)
                email.From = from_address

                email.Subject = emailFile.EmailSubject

                If emailFile.ExportList.Count > 0 Then
                    For Each attachmentFile In emailFile.ExportList
                        ' The Attachment constructor opens the file, so a missing path throws here
                        ' and the outer handler logs it.
                        email.Attachments.Add(New Attachment(attachmentFile))
                        attachedFiles.Add(attachmentFile)
                    Next
                End If

                If emailFile.EmailTo <> "" Then
                    If InStr(emailFile.EmailTo, ";") Then
                        Dim tos() = emailFile.EmailTo.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each toEmail In tos
                            email.To.Add(toEmail)
                        Next
                    Else
                        email.To.Add(emailFile.EmailTo)
                    End If
                End If
                If emailFile.EmailCC <> "" Then
                    If InStr(emailFile.EmailCC, ";") Then
                        Dim tos() = emailFile.EmailCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each toEmail In tos
                            email.CC.Add(toEmail)
                        Next
                    Else
                        email.CC.Add(emailFile.EmailCC)
                    End If
                End If


                ' Both the stored body and any analysis are treated as HTML.
                email.IsBodyHtml = True

                email.BodyEncoding = System.Text.Encoding.UTF8
                If emailFile.ExportList.Count > 0 Then
                    GlobalVars.WriteLog(GlobalVars.ProcessID, Job, "Sending master email attachments. " & GlobalVars.GetEmailSendContext(EmailSendId, EmailProfile, email, profile, attachedFiles), False, "SendEmailAttachments", "Info", 11797, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
                    ' Delivery goes through the profile's settings. Its result is written to the
                    ' log, which is the only place the outcome is kept.
                    Dim masterAttachmentResult = EmailDeliveryService.Send(profile, email, Threading.CancellationToken.None)
                    GlobalVars.WriteLog(GlobalVars.ProcessID, Job, "Master email attachments emailed. " & EmailSendId & "; " & masterAttachmentResult.ToLogContext, False, "SendEmailAttachments", "Info", 11794, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
                End If
                End Using
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, Job, "Error Sending Master Email Attachments. " & EmailSendId & ". " & GlobalVars.GetExceptionDetails(ex), False, "SendEmailAttachments", "Error", 11795, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), LogSchedulerJob)
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty report named after the current view's file when Layout is empty, and
    ''' otherwise the report loaded from Layout.
    ''' </summary>
    Public Function ReadFR(Layout As ArrayList) As DevExpress.XtraReports.UI.XtraReport
        Dim VI As ViewInfo
        Dim FR As DevExpress.XtraReports.UI.XtraReport

        VI = Nothing
        ' The view comes from the global run state's ReturnView, not from this instance.
        VI = GlobalVars.RunInfo.ReturnView()

        FR = New DevExpress.XtraReports.UI.XtraReport
        ' For example, a view file "C:\Views\Sales.vdm" gives the display name "Sales".
        FR.DisplayName = System.IO.Path.GetFileNameWithoutExtension(VI.ViewName)
        If Layout.Count = 0 Then

            Return FR
        Else
            ' The loaded report replaces the blank one, so the display name set above is not
            ' carried over.
            FR = ReportLayoutLoader.LoadReportXtraReport(Layout)

            Return FR
        End If

    End Function

    ''' <summary>
    ''' Builds the DataSet named "VDMData" that a report binds to. Every table is a copy, because a
    ''' DataTable can belong to only one DataSet, and copying also lets tables be renamed without
    ''' touching the live binding tables.
    ''' </summary>
    Public Function GetFRDataSet() As DataSet

        Dim dsAll As New DataSet

        ' Three outcomes are possible. A view-of-views that builds a data set gets either its
        ' merged table or every sub-view table. Any other view gets a Details and a Summary table.
        If View.IsVoV Then
            If View.VoVOption = "BuildDataSet" Then
                If View.VoVSettings.UnionAll Then
                    ' With UnionAll, the single combined binding table is added only when columns
                    ' are not merged, and that setting is read from the global run's VoV. When
                    ' columns are merged, the returned set holds no tables.
                    If GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns = False Then
                        dsAll.Tables.Add(GlobalVars.AppConnections.BindingTableFiltered.Copy())
                    End If
                Else
                    ' Without UnionAll, each table from the global view-of-views data set is
                    ' copied with its own name.
                    For Each dt As DataTable In GlobalVars.dsVoV.Tables
                        dsAll.Tables.Add(dt.Copy())
                    Next
                End If
            Else
                ' Both the filtered detail rows and the filtered summary are included, renamed so
                ' report layouts can refer to fixed names.
                Dim dtDetails As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                Dim dtSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy()
                dtDetails.TableName = "Details"
                dtSummary.TableName = "Summary"
                dsAll.Tables.Add(dtDetails)
                dsAll.Tables.Add(dtSummary)
            End If
        Else
            Dim dtDetails As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
            Dim dtSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy()
            dtDetails.TableName = "Details"
            dtSummary.TableName = "Summary"
            dsAll.Tables.Add(dtDetails)
            dsAll.Tables.Add(dtSummary)


        End If
        dsAll.DataSetName = "VDMData"

        Return dsAll
    End Function
    Public Property SingleExportCalendar() As Boolean
        Get
            Return m_SingleExportCalendar
        End Get
        Set(value As Boolean)
            m_SingleExportCalendar = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the scheduler service named by ReturnServiceName reports Running.
    ''' </summary>
    Public Function ServiceRunning() As Boolean
        Dim ServiceName = ReturnServiceName()
        Using serviceStatus As New System.ServiceProcess.ServiceController(ServiceName)
        Try
            ' Reading Status of a service that is not installed, or that cannot be queried,
            ' throws, and that case gives False.
            If serviceStatus.Status = System.ServiceProcess.ServiceControllerStatus.Running Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        End Using
        ' Nothing converts to False for a Boolean, so a service that exists but is stopped or
        ' pending also gives False.
        Return Nothing
    End Function

    Public Property CalendarStatus() As String
        Get
            Return m_CalendarStatus
        End Get
        Set(value As String)
            m_CalendarStatus = value
        End Set
    End Property

    Public Property MultiQuery() As Boolean
        Get
            Return m_MultiQuery
        End Get
        Set(value As Boolean)
            m_MultiQuery = value
        End Set
    End Property

    Public Property MultiQueryDS() As DataSet
        Get
            Return m_MultiQueryDS
        End Get
        Set(value As DataSet)
            m_MultiQueryDS = value
        End Set
    End Property
    ''' <summary>
    ''' Maps the running application's product name, compared case-insensitively, to the Windows
    ''' service name its scheduler is installed under. Any unrecognised name falls to the default
    ''' service name.
    ''' </summary>
    Public Function ReturnServiceName() As String

        Select Case Application.ProductName
            Case "Ontario Reports™"
                Return "Ontario Reports Scheduler Service"
            Case "Analytics"
                Return "Analytics Scheduler Service"
            Case Else
                Return "NorvaVel VDM Scheduler Service"
        End Select

    End Function

    Public Property SchedulesThatRan() As List(Of DevExpress.XtraScheduler.Appointment)
        Get
            Return m_SchedulesThatRan
        End Get
        Set(value As List(Of DevExpress.XtraScheduler.Appointment))
            m_SchedulesThatRan = value
        End Set
    End Property
    Public Property SummaryCount() As Integer
        Get
            Return m_SummaryCount
        End Get
        Set(value As Integer)
            m_SummaryCount = value
        End Set
    End Property

    Public Property DetailCount() As Integer
        Get
            Return m_DetailCount
        End Get
        Set(value As Integer)
            m_DetailCount = value
        End Set
    End Property
    Public Property ServiceApmnts() As List(Of DevExpress.XtraScheduler.Appointment)
        Get
            Return m_ServiceApmnts
        End Get
        Set(value As List(Of DevExpress.XtraScheduler.Appointment))
            m_ServiceApmnts = value
        End Set
    End Property

    Public Property ServiceProcess() As Boolean
        Get
            Return m_ServiceProcess
        End Get
        Set(value As Boolean)
            m_ServiceProcess = value
        End Set
    End Property
    Public Property TaskProcess() As Boolean
        Get
            Return m_TaskProcess
        End Get
        Set(value As Boolean)
            m_TaskProcess = value
        End Set
    End Property

    ''' <summary>
    ''' Deletes files older than the job's InsightsDataDuration, in days, from the job's insights
    ''' folder. Any error, such as a missing folder, is swallowed, so SaveInsights goes on.
    ''' </summary>
    Private Sub ClearOldInsightsFiles()
        Dim ImportDirectory As DirectoryInfo
        Dim ImportedFiles() As FileInfo
        Dim impFile As FileInfo

        Try
            ' The folder is InsightsDataLocation followed by the stems of the SS job, view and job
            ' file names. The location is joined by plain concatenation, so it must already end
            ' with a separator.
            ImportDirectory = New DirectoryInfo(m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.View) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.JobName) + "\")
            ImportedFiles = ImportDirectory.GetFiles()

            For Each impFile In ImportedFiles
                ' A file expires when its creation time plus the duration is before now. For
                ' example, with a duration of 7, a file created 10 days ago is deleted.
                If impFile.CreationTime.AddDays(Me.m_SchedulerJob.Job.InsightsDataDuration) < Date.Now() Then
                    ' A duration of zero or less keeps every file, whatever its age.
                    If Me.m_SchedulerJob.Job.InsightsDataDuration > 0 Then
                        impFile.Delete()
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores one timestamped snapshot of InsightsDS for the scheduler job and keeps copies of the
    ''' job's layout files next to it. m_SchedulerJob must be set first. Any failure is logged, and
    ''' the steps after it are skipped.
    ''' </summary>
    Public Sub SaveInsights()
        Try
            ' Creates the per-job folder that ClearOldInsightsFiles and the snapshot write rely
            ' on.
            If Not System.IO.Directory.Exists(m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.View) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.JobName) + "\") Then
                System.IO.Directory.CreateDirectory(m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.View) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.JobName) + "\")
            End If

            ' Old snapshots are pruned before the new one is written, so the new file is never a
            ' candidate.
            ClearOldInsightsFiles()

            ' The file name uses MMddyyyy_hhmmssfff, where hh is the 12-hour hour and fff is
            ' milliseconds.
            Dim insightsFile As String = m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.View) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.JobName) + "\" + Date.Now().ToString("MMddyyyy_hhmmssfff") + ".xml"
            ' The schema is written with the data, so the file can be read back into a DataSet
            ' with its column types intact.
            m_InsightsDS.WriteXml(insightsFile, XmlWriteMode.WriteSchema)

            ' The view file is copied, overwriting any earlier copy, to a file named Layout in the
            ' view-level folder.
            File.Copy(m_SchedulerJob.Job.View, m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\" + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.View) + "\Layout", True)
            ' The SS job file is copied to a file named Layout one level higher, in the SS-job
            ' folder. Both copies replace earlier ones on each run.
            File.Copy(m_SchedulerJob.Job.SSJobName, m_SchedulerJob.Job.InsightsDataLocation + System.IO.Path.GetFileNameWithoutExtension(m_SchedulerJob.Job.SSJobName) + "\Layout", True)

            ' The job name is logged through the global run state, not m_SchedulerJob.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "Export Insights Finished, file: " + insightsFile, False, "", "Info", 9021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "Error writing insights: " & ex.Message, False, "", "Error", 9020, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub
    Public Property InsightsDS() As DataSet
        Get
            Return m_InsightsDS
        End Get
        Set(value As DataSet)
            m_InsightsDS = value
        End Set
    End Property

    Public Property MasterJob() As Boolean
        Get
            Return m_MasterJob
        End Get
        Set(value As Boolean)
            m_MasterJob = value
        End Set
    End Property

    Public Property TypeDescription() As String
        Get
            Return m_TypeDescription
        End Get
        Set(value As String)
            m_TypeDescription = value
        End Set
    End Property


    Public Property SS() As Boolean
        Get
            Return m_SS
        End Get
        Set(value As Boolean)
            m_SS = value
        End Set
    End Property
    Public Property Schedule() As Boolean
        Get
            Return m_Scheduler
        End Get
        Set(value As Boolean)
            m_Scheduler = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value
        End Set
    End Property

    Public Property SchedulerLastRun() As Date
        Get
            Return m_SchedulerLastRun
        End Get
        Set(value As Date)
            m_SchedulerLastRun = value
        End Set
    End Property

    Public Property SchedulerJob() As ASQueueJob
        Get
            Return m_SchedulerJob
        End Get
        Set(value As ASQueueJob)
            m_SchedulerJob = value
        End Set
    End Property

    Public Property SchedulerQueue() As ASQueue
        Get
            Return m_SchedulerQueue
        End Get
        Set(value As ASQueue)
            m_SchedulerQueue = value
        End Set
    End Property

    Public Property VoVQ() As VoVQueue
        Get
            Return m_VoVQ
        End Get
        Set(value As VoVQueue)
            m_VoVQ = value
        End Set
    End Property
    Public Property IsVoV() As Boolean
        Get
            Return m_IsVoV
        End Get
        Set(value As Boolean)
            m_IsVoV = value
        End Set
    End Property
    Public Property ScheduleTimes() As List(Of Date)
        Get
            Return m_ScheduleTimes
        End Get
        Set(value As List(Of Date))
            m_ScheduleTimes = value
        End Set
    End Property
    Public Property AskForOPTIONS() As Boolean
        Get
            Return m_AskForOPTIONS
        End Get
        Set(value As Boolean)
            m_AskForOPTIONS = value
        End Set
    End Property
    Public Property WebExport() As Boolean
        Get
            Return m_WebExport
        End Get
        Set(value As Boolean)
            m_WebExport = value
        End Set
    End Property

    Public Property WebAPI() As Boolean
        Get
            Return m_WebAPI
        End Get
        Set(value As Boolean)
            m_WebAPI = value
        End Set
    End Property
    Private m_ExportLink As CompositeLink
    Private m_ExportList As List(Of String)
    Private m_ExportName As Integer
    Public Property ExportLink() As CompositeLink
        Get
            Return m_ExportLink
        End Get
        Set(value As CompositeLink)
            m_ExportLink = value
        End Set
    End Property
    Public Property ExportList() As List(Of String)
        Get
            Return m_ExportList
        End Get
        Set(value As List(Of String))
            m_ExportList = value
        End Set
    End Property
    Public Property ExportName() As Integer
        Get
            Return m_ExportName
        End Get
        Set(value As Integer)
            m_ExportName = value
        End Set
    End Property
    ''' <summary>
    ''' Creates every collection and view holder up front, so callers such as AddMasterEmail and
    ''' ReturnView never meet Nothing on a fresh instance.
    ''' </summary>
    Sub New()

        JobMasterEmails = New List(Of MasterEmailFile)

        m_SchedulerQueue = New ASQueue
        m_View = New ViewInfo
        m_VoV = New ViewInfo
        m_VoVBuilder = New ViewInfo
        m_VoVQ = New VoVQueue

        ' The insights set is named "Insights", and SaveInsights writes it out under that name.
        m_InsightsDS = New DataSet("Insights")
        m_ServiceApmnts = New List(Of DevExpress.XtraScheduler.Appointment)
        m_SchedulesThatRan = New List(Of DevExpress.XtraScheduler.Appointment)

        m_ScheduleTimes = New List(Of Date)

        m_ExportList = New List(Of String)

        m_MultiQuery = False
        m_MultiQueryDS = New DataSet

    End Sub
    Public Property VoVBuilder() As ViewInfo
        Get
            Return m_VoVBuilder
        End Get
        Set(value As ViewInfo)
            m_VoVBuilder = value
        End Set
    End Property
    Public Property VoV() As ViewInfo
        Get
            Return m_VoV
        End Get
        Set(value As ViewInfo)
            m_VoV = value
        End Set
    End Property
    Public Property View() As ViewInfo
        Get
            Return m_View
        End Get
        Set(value As ViewInfo)
            m_View = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the view-of-views holder when IsVoV is set, and the plain view otherwise.
    ''' </summary>
    Public Function ReturnView() As ViewInfo
        If m_IsVoV Then
            Return m_VoV
        Else
            Return m_View
        End If

    End Function

End Class
''' <summary>
''' Holds the OPTIONS location for the scheduler in two forms: as written in the config file, and
''' with environment variables expanded for use.
''' </summary>
Public Class ServiceSettings

    Private m_OPTIONSLocation As String
    ''' <summary>
    ''' The expanded path, set only through OPTIONSLocationRaw.
    ''' </summary>
    Public OPTIONSLocation As String
    Private m_Config As System.Configuration.Configuration


    ''' <summary>
    ''' Setting the raw value also refreshes OPTIONSLocation. For example, "%ProgramData%\Opts" is
    ''' stored as given here, and the public field gets the path with the variable replaced.
    ''' </summary>
    Public Property OPTIONSLocationRaw() As String
        Get
            Return m_OPTIONSLocation
        End Get
        Set(value As String)

            OPTIONSLocation = System.Environment.ExpandEnvironmentVariables(value)

            ' Save writes this raw form, so variables stay unexpanded in the file.
            m_OPTIONSLocation = value
        End Set
    End Property

    ''' <summary>
    ''' A missing file, or one without the AutoScheduler settings section, leaves the current values
    ''' as they are.
    ''' </summary>
    Public Sub Load(FileName As String)
        If System.IO.File.Exists(FileName) Then
            Dim configMap As New System.Configuration.ExeConfigurationFileMap
            configMap.ExeConfigFilename = FileName
            m_Config = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(configMap, System.Configuration.ConfigurationUserLevel.None)
            Dim csSection As System.Configuration.ClientSettingsSection = DirectCast(m_Config.GetSection("userSettings/AutoScheduler.My.MySettings"), System.Configuration.ClientSettingsSection)
            If csSection Is Nothing Then Return
            For Each element As System.Configuration.SettingElement In csSection.Settings
                ' Load sets the value through the property, so OPTIONSLocation gets the expanded
                ' form of the loaded value.
                If element.Name = "OPTIONS" Then OPTIONSLocationRaw = element.Value.ValueXml.InnerText
            Next
        End If
    End Sub

    ''' <summary>
    ''' The file is not checked for existence first. If it has no settings section or no OPTIONS
    ''' element, nothing is added and the value is not stored.
    ''' </summary>
    Public Sub Save(FileName As String)
        ' Opens FileName as a standalone exe configuration, so settings can be edited in a file
        ' other than this process's own config.
        Dim configMap As New System.Configuration.ExeConfigurationFileMap
        configMap.ExeConfigFilename = FileName
        m_Config = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(configMap, System.Configuration.ConfigurationUserLevel.None)
        Dim csSection As System.Configuration.ClientSettingsSection = DirectCast(m_Config.GetSection("userSettings/AutoScheduler.My.MySettings"), System.Configuration.ClientSettingsSection)
        If csSection Is Nothing Then Return
        For Each element As System.Configuration.SettingElement In csSection.Settings
            ' The OPTIONS name is matched case-insensitively, and the raw value is written back.
            If element.Name = "OPTIONS" Then element.Value.ValueXml.InnerText = m_OPTIONSLocation
        Next
        ' Full mode with forceSaveAll writes every property of the configuration, not just changed
        ' ones.
        m_Config.Save(Configuration.ConfigurationSaveMode.Full, True)
    End Sub

    Public Property Config() As System.Configuration.Configuration
        Get
            Return m_Config
        End Get
        Set(value As Configuration.Configuration)
            m_Config = value
        End Set
    End Property
End Class
''' <summary>
''' Lets Settings be described by SettingsDescriptor, wrapped around the descriptor that the default
''' provider would give.
''' </summary>
Public Class SettingsProvider
    Inherits TypeDescriptionProvider
    ''' <summary>
    ''' The provider is captured once, when the class is first used, and every descriptor request
    ''' falls back to it.
    ''' </summary>
    Private Shared ReadOnly baseProv As TypeDescriptionProvider = TypeDescriptor.GetProvider(GetType(Settings))
    Public Sub New()
        MyBase.New(baseProv)
    End Sub

    ''' <summary>
    ''' Each request wraps the base provider's descriptor for the same type and instance, so
    ''' SettingsDescriptor starts from the default description of Settings.
    ''' </summary>
    Public Overrides Function GetTypeDescriptor(objectType As Type, instance As Object) As ICustomTypeDescriptor
        Return New SettingsDescriptor(MyBase.GetTypeDescriptor(objectType, instance))
    End Function
End Class
