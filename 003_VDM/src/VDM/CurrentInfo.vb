' Holds the shared state of the current run: the active view and its alternate ViewInfo, the
' scheduler queue and job, export settings and counters, and per-job lists of files to mail.
' Master emails take three calls in order. AddMasterEmail registers one MasterEmailFile per job
' name, AddMasterEmailFile appends exported paths to it, and SendEmailAttachments mails them
' through a named email profile. ReadFR and GetFRDataSet build a report and its data set from the
' view that ReturnView picks and from DataInfo's filtered binding table. SaveInsights prunes old
' files and then writes InsightsDS to a time-stamped file in a folder derived from the scheduler
' job.
Option Compare Text
Imports DevExpress.XtraScheduler
Imports System.Net.Mail
Imports System.Text
Imports System.IO

Namespace VDM
Public Class CurrentInfo
    ''' <summary>
    ''' ReturnView picks between _View and _VoV according to _IsVoV. All three start as fresh
    ''' ViewInfo objects, so their properties return an object until a caller assigns another value.
    ''' </summary>
    Private _View As New ViewInfo
    Private _VoV As New ViewInfo
    Private _VoVBuilder As New ViewInfo

    Private _IsVoV As Boolean
    Private _SchedulerQ As New ASQueue
    Private _SchedulerJob As ASQueueJob
    Private _SchedulerLastRun As Date

    Private _Type As String
    Private _Schedule As Boolean
    Private _SS As Boolean
    Private _TypeDescription As String
    Private _Masterjob As Boolean
    ''' <summary>
    ''' Written to disk with its schema by SaveInsights.
    ''' </summary>
    Private _InsightsDS As New DataSet("Insights")
    Private _ServiceProcess As Boolean
    Private _ServiceApmnts As New List(Of Appointment)
    Private _SummaryCount As Integer
    Private _DetailCount As Integer
    Private _SchedulesThatRan As New List(Of Appointment)
    Private _CalendarStatus As String
    Private _SingleExportCalendar As Boolean
    Private _VoVQueue As New VoVQueue
    Private _ScheduleTimes As New List(Of Date)
    Private _AskForOPTIONS As Boolean
    Private _WebExport As Boolean
    Private _WebAPI As Boolean
    Private _ExportLink As DevExpress.XtraPrintingLinks.CompositeLink
    Private _ExportList As New List(Of String)
    Private _ExportName As Integer
    Private _MultiQery As Boolean = False
    Private _MultiQeryDS As DataSet = New DataSet
    Private _TaskProcess As Boolean

    ''' <summary>
    ''' AddMasterEmail keeps at most one entry per job name. Option Compare Text makes the AsJobName
    ''' lookups case-insensitive, so "Sales" and "SALES" match the same entry.
    ''' </summary>
    Public JobMasterEmails As New List(Of MasterEmailFile)
    Public LastJobRan As String
    Public Sub AddMasterEmailFile(Job As String, File As String)

        ' Only the first matching entry receives the path. If AddMasterEmail has not registered
        ' the job, the path is not stored anywhere, so registration must come first.
        For Each l In JobMasterEmails
            If l.AsJobName = Job Then
                ' ExportList is created on the first file added, because AddMasterEmail does not
                ' set it.
                If l.ExportList Is Nothing Then l.ExportList = New List(Of String)
                l.ExportList.Add(File)
                Exit For
            End If
        Next

    End Sub
    Public Sub AddMasterEmail(Job As String, Email As String, EmailTo As String, EmailCC As String, EmailSubject As String, EmailBody As String)

        ' The first registration wins. A later call for the same job, in any letter case, leaves
        ' the existing addresses, subject and body unchanged.
        For Each l In JobMasterEmails
            If l.AsJobName = Job Then Exit Sub
        Next

        JobMasterEmails.Add(New MasterEmailFile With {.AsJobName = Job, .Email = Email, .EmailTo = EmailTo, .EmailCC = EmailCC, .EmailSubject = EmailSubject, .EmailBody = EmailBody})

    End Sub
    Public Sub SendEmailAttachments(EmailProfile As String, Job As String)
        Try

            ' If no entry matches Job, l stays a new empty MasterEmailFile. Its ExportList then
            ' becomes an empty list and the Count check skips sending, so nothing is mailed.
            Dim l As New MasterEmailFile
            For Each t In JobMasterEmails
                If t.AsJobName = Job Then l = t : Exit For
            Next
            If l.ExportList Is Nothing Then l.ExportList = New List(Of String)


            ' A message is built and sent only when at least one file path is queued for this job.
            If l.ExportList.Count > 0 Then

                Using xMailMessage As New MailMessage
                Using xSmtpClient As New SmtpClient
                ' The profile supplies the sender address, mail server, port, credentials and SSL
                ' flag used below.
                Dim EProfile = VDMMain.GetEmailProfile(EmailProfile)

                xMailMessage.Body = l.EmailBody
                Dim xf As New MailAddress(EProfile.From)
                xMailMessage.From = xf
                xMailMessage.Subject = l.EmailSubject

                If l.ExportList.Count > 0 Then
                    For Each d As String In l.ExportList
                        ' Each path is opened as an attachment. A missing file throws, which the
                        ' Catch below logs, and no mail is sent.
                        xMailMessage.Attachments.Add(New System.Net.Mail.Attachment(d))
                    Next
                End If


                If l.EmailTo <> "" Then
                    If InStr(l.EmailTo, ";") Then
                        Dim l1() = l.EmailTo.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each l2 As String In l1
                            xMailMessage.To.Add(l2)
                        Next
                    Else
                        xMailMessage.To.Add(l.EmailTo)
                    End If
                End If

                If l.EmailCC <> "" Then
                    If InStr(l.EmailCC, ";") Then
                        Dim l1() = l.EmailCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each l2 As String In l1
                            xMailMessage.CC.Add(l2)
                        Next
                    Else
                        xMailMessage.CC.Add(l.EmailCC)
                    End If
                End If

                ' The stored body is sent as HTML encoded in UTF-8.
                xMailMessage.IsBodyHtml = True
                xMailMessage.BodyEncoding = Encoding.UTF8
                xSmtpClient.Host = EProfile.MailServer
                xSmtpClient.Port = EProfile.Port
                xSmtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
                xSmtpClient.Credentials = New Net.NetworkCredential(EProfile.UserName, EProfile.Password)
                xSmtpClient.EnableSsl = EProfile.SSL

                ' Sending inside both Using blocks means the message and its attachment streams
                ' are disposed right after Send, which releases the exported files.
                If l.ExportList.Count > 0 Then xSmtpClient.Send(xMailMessage)
                End Using
                End Using

            End If

        Catch ex As Exception
            ' Any failure is logged against the job with code 11795 and is not rethrown, so the
            ' caller carries on.
            SaveError(LogID, Job, "Error Sending Master Email Attachments. " & ex.Message, False, "SendEmailAttachments", "Error", 11795, DataInfo.ReturnConnection(DataInfo.SelectedConnection))
        End Try


    End Sub
    ''' <summary>
    ''' Rebuilds a report from layout text held line by line in Layout. The report's DisplayName is
    ''' the current view's file name without its extension. An empty Layout returns that blank
    ''' report.
    ''' </summary>
    Public Function ReadFR(Layout As ArrayList) As DevExpress.XtraReports.UI.XtraReport
        'Assign it to the report in case we have no layout
        Dim lrpt As DevExpress.XtraReports.UI.XtraReport
        Dim LView = Current.ReturnView

        lrpt = New DevExpress.XtraReports.UI.XtraReport

        lrpt.DisplayName = Path.GetFileNameWithoutExtension(LView.ViewName)

        If Layout.Count = 0 Then Return lrpt

        Dim FoundLinux As Boolean

        ' The whole layout takes the temp-file path if any item contains this marker text.
        ' Otherwise the items are loaded as XML from memory.
        For Each o In Layout
            If o.ToString.Contains("â€â€â€”” no Server Side XtraReports Extensions") Then FoundLinux = True : Exit For
        Next

        If FoundLinux Then

            ' The temp file is named after LogID in Options.AppData. WriteLine keeps each item on
            ' its own line, unlike the other branch, which joins the items.
            Dim sw As New StreamWriter(Options.AppData & "\" & LogID & ".tmp")
            For i As Integer = 0 To Layout.Count - 1
                sw.WriteLine(Layout(i))
            Next
            sw.Close()

            Try
                ' InvokeTrusted runs the load with DevExpress deserialization treated as trusted
                ' for this call only.
                DevExpress.Utils.DeserializationSettings.InvokeTrusted(
                        Sub()
                            lrpt.LoadLayout(Options.AppData & "\" & LogID & ".tmp")
                        End Sub
                        )

            Catch ex As Exception
                'Some report types such as WebLayouts will always result in an exception. This
                'is an expected result.
                Return lrpt
            End Try


            ' This line is reached only when LoadLayout succeeds, because the Catch returns before
            ' it.
            Kill(Options.AppData & "\" & LogID & ".tmp")

        Else
            Dim ms As New MemoryStream
            Dim encoding As New UTF8Encoding
            Dim lstr As String = ""
            For i As Integer = 0 To Layout.Count - 1
                ' Items are joined with no separator, so {"<a>", "</a>"} becomes "<a></a>".
                lstr = lstr & Layout.Item(i)
            Next
            Dim bytes = encoding.GetBytes(lstr)
            ms.Write(bytes, 0, bytes.Length)
            ' The stream is rewound after writing so LoadLayoutFromXml reads from the first byte.
            ms.Position = 0
            DevExpress.Utils.DeserializationSettings.InvokeTrusted(
                      Sub()
                          lrpt.LoadLayoutFromXml(ms, False)
                      End Sub
                      )

        End If

        Return lrpt

    End Function
    ''' <summary>
    ''' Builds the data set a report binds to, named "VDMDataSet", from copies of the live tables. A
    ''' DataTable can belong to only one DataSet, so adding an original that already sits in another
    ''' set would throw.
    ''' </summary>
    Public Function GetFRDataSet() As DataSet

        Dim lDs As New DataSet

        If View.IsVoV Then
            ' Matching is case-insensitive under Option Compare Text. With "Union All", the result
            ' depends on two settings. If UnionAll is set and Current.VoV does not merge columns,
            ' the set holds only the filtered table under its own name. If UnionAll is set and
            ' columns are merged, the set is empty. If UnionAll is not set, the set holds a copy
            ' of each table in BindingTables.
            Select Case View.VoVOption
                Case "Union All"
                    If View.VoVSettings.UnionAll Then
                        If Not Current.VoV.VoVSettings.MergeColumns Then
                            lDs.Tables.Add(DataInfo.BindingTableFiltered.Copy)

                        End If

                    Else
                        For Each d As DataTable In BindingTables.Tables
                            lDs.Tables.Add(d.Copy)
                        Next

                    End If
                Case Else
                    ' Every other case yields two tables: the filtered rows as "Data" and
                    ' PivotArraysTable as "PCT".
                    Dim dt1 = DataInfo.BindingTableFiltered.Copy
                    Dim dt2 = PivotArraysTable.Copy
                    dt1.TableName = "Data"
                    dt2.TableName = "PCT"
                    lDs.Tables.Add(dt1)
                    lDs.Tables.Add(dt2)
            End Select
        Else
            Dim dt1 = DataInfo.BindingTableFiltered.Copy
            Dim dt2 = PivotArraysTable.Copy
            dt1.TableName = "Data"
            dt2.TableName = "PCT"
            lDs.Tables.Add(dt1)
            lDs.Tables.Add(dt2)
        End If

        lDs.DataSetName = "VDMDataSet"
        Return lDs

    End Function
    Public Property SingleExportCalendar As Boolean
        Get
            Return _SingleExportCalendar
        End Get
        Set(value As Boolean)
            _SingleExportCalendar = value

        End Set
    End Property
    ''' <summary>
    ''' Reports whether the Windows service named by ReturnServiceName is in the Running state.
    ''' </summary>
    Public Function ServiceRunning() As Boolean

        Dim sn = ReturnServiceName()

        Using l As New System.ServiceProcess.ServiceController(sn)

        ' Reading Status throws when the service is not installed, and that returns False. Any
        ' other status falls to the end of the function, where Visual Basic returns False by
        ' default.
        Try
            'see if I can get status, if not, then assume server is not running
            'this would indicate it is not installed
            If l.Status = System.ServiceProcess.ServiceControllerStatus.Running Then Return True
        Catch
            Return False
        End Try
        End Using
    End Function
    Public Property CalendarStatus As String
        Get
            Return _CalendarStatus
        End Get
        Set(value As String)
            _CalendarStatus = value
        End Set
    End Property
    Public Property MultiQuery As Boolean
        Get
            Return _MultiQery
        End Get
        Set(value As Boolean)
            _MultiQery = value

        End Set
    End Property
    Public Property MultiQueryDS As DataSet
        Get
            Return _MultiQeryDS

        End Get
        Set(value As DataSet)
            _MultiQeryDS = value

        End Set
    End Property
    ''' <summary>
    ''' Maps the product name case-insensitively, so "demo vdm" gives "DEMO VDM Service". Any name
    ''' other than the two listed gets the Case Else name.
    ''' </summary>
    Public Function ReturnServiceName() As String

        Select Case Application.ProductName
            Case "VDM"
                Return "VDM Service"
            Case "DEMO VDM"
                Return "DEMO VDM Service"
            Case Else
                Return "VDM for Beta (VERSION) Service"

        End Select


    End Function
    Public Property SchedulesThatRan As List(Of Appointment)
        Get
            Return _SchedulesThatRan
        End Get
        Set(value As List(Of Appointment))
            _SchedulesThatRan = value
        End Set
    End Property
    Public Property SummaryCount As Integer
        Get
            Return _SummaryCount
        End Get
        Set(value As Integer)
            _SummaryCount = value
        End Set
    End Property
    Public Property DetailCount As Integer
        Get
            Return _DetailCount
        End Get
        Set(value As Integer)
            _DetailCount = value
        End Set
    End Property
    Public Property ServiceApmnts As List(Of Appointment)
        Get
            Return _ServiceApmnts
        End Get
        Set(value As List(Of Appointment))
            _ServiceApmnts = value
        End Set
    End Property
    Public Property ServiceProcess As Boolean
        Get
            Return _ServiceProcess
        End Get
        Set(value As Boolean)
            _ServiceProcess = value
        End Set
    End Property
    Public Property TaskProcess As Boolean
        Get
            Return _TaskProcess
        End Get
        Set(value As Boolean)
            _TaskProcess = value

        End Set
    End Property
    ''' <summary>
    ''' Removes insights files older than the job's retention period from the job's insights folder.
    ''' </summary>
    Private Sub DeleteInsights()

        Try

            ' The folder is InsightsDataLocation followed by the extension-less names of
            ' SSJobName, View and JobName, each followed by "-". For example, "C:\I\" with
            ' "C:\s\A.x", "C:\v\B.y" and "J" gives "C:\I\A-B-J-".
            Dim di = New IO.DirectoryInfo(SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.View) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.JobName) & "-")

            Dim diar1 As IO.FileInfo() = di.GetFiles()
            Dim dra As IO.FileInfo

            For Each dra In diar1

                ' A file goes once its creation time plus InsightsDataDuration days is before now.
                ' With a duration of 7, a file created 10 days ago is deleted. A duration of 0 or
                ' less keeps every file.
                If dra.CreationTime.AddDays(SchedulerJob.Job.InsightsDataDuration) < Date.Now Then

                    If SchedulerJob.Job.InsightsDataDuration > 0 Then
                        dra.Delete()
                    End If

                End If

            Next

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Requires SchedulerJob to be set, because every path here is built from SchedulerJob.Job.
    ''' </summary>
    Public Sub SaveInsights()

        Try
            ' The folder is created before DeleteInsights runs so that its GetFiles call finds a
            ' directory.
            If Not IO.Directory.Exists(SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.View) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.JobName) & "-") Then
                Dim folder = IO.Directory.CreateDirectory(SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.View) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.JobName) & "-")

            End If

            ' Pruning runs before the write, so the new file is never a candidate for deletion.
            DeleteInsights()

            'save the schema and data
            Dim insightsFile As String = SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.View) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.JobName) & "-\" & Date.Now.ToString("yyyy-MM-dd-HH-mm-ss") & ".insights"
            ' WriteSchema stores the table structure with the data, so the file can be read back
            ' with its column types.
            InsightsDS.WriteXml(insightsFile, XmlWriteMode.WriteSchema)
            'copy the schedule and view files
            IO.File.Copy(SchedulerJob.Job.View, SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-" & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.View) & "-View.png", True)
            IO.File.Copy(SchedulerJob.Job.SSJobName, SchedulerJob.Job.InsightsDataLocation & IO.Path.GetFileNameWithoutExtension(SchedulerJob.Job.SSJobName) & "-View.png", True)

            ' Success is logged with code 9021 and failure with code 9020. Neither case rethrows.
            SaveError(LogID, Current.SchedulerJob.Job.JobName, "Insights data saved to " & insightsFile, False, "", "INSIGHTS", 9021, DataInfo.ReturnConnection(DataInfo.SelectedConnection))

        Catch ex As Exception
            SaveError(LogID, Current.SchedulerJob.Job.JobName, "Error saving Insights Data - " & ex.Message, False, "", "INSIGHTS", 9020, DataInfo.ReturnConnection(DataInfo.SelectedConnection))

        End Try


    End Sub
    Public Property InsightsDS As DataSet
        Get
            Return _InsightsDS
        End Get
        Set(value As DataSet)
            _InsightsDS = value
        End Set
    End Property
    Public Property MasterJob As Boolean
        Get
            Return _Masterjob
        End Get
        Set(value As Boolean)
            _Masterjob = value
        End Set
    End Property
    Public Property TypeDescription As String
        Get
            Return _TypeDescription
        End Get
        Set(value As String)
            _TypeDescription = value
        End Set
    End Property
    Public Property SS As Boolean
        Get
            Return _SS
        End Get
        Set(value As Boolean)
            _SS = value
        End Set
    End Property
    Public Property Schedule As Boolean
        Get
            Return _Schedule
        End Get
        Set(value As Boolean)
            _Schedule = value
        End Set
    End Property
    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property
    Public Property SchedulerLastRun As Date
        Get
            Return _SchedulerLastRun
        End Get
        Set(value As Date)
            _SchedulerLastRun = value
        End Set
    End Property
    Public Property SchedulerJob As ASQueueJob
        Get
            Return _SchedulerJob
        End Get
        Set(value As ASQueueJob)
            _SchedulerJob = value
        End Set
    End Property
    Public Property SchedulerQueue As ASQueue
        Get
            Return _SchedulerQ
        End Get
        Set(value As ASQueue)
            _SchedulerQ = value
        End Set
    End Property

    Public Property VoVQ As VoVQueue
        Get
            Return _VoVQueue

        End Get
        Set(value As VoVQueue)
            _VoVQueue = value

        End Set
    End Property
    Public Property IsVoV As Boolean
        Get
            Return _IsVoV
        End Get
        Set(value As Boolean)
            _IsVoV = value
        End Set
    End Property

    Public Property ScheduleTimes As List(Of Date)
        Get
            Return _ScheduleTimes
        End Get
        Set(value As List(Of Date))
            _ScheduleTimes = value

        End Set
    End Property
    Public Property AskForOPTIONS As Boolean
        Get
            Return _AskForOPTIONS
        End Get
        Set(value As Boolean)
            _AskForOPTIONS = value

        End Set
    End Property
    Public Property WebExport As Boolean
        Get
            Return _WebExport
        End Get
        Set(value As Boolean)
            _WebExport = value

        End Set
    End Property
    Public Property WebAPI As Boolean
        Get
            Return _WebAPI

        End Get
        Set(value As Boolean)
            _WebAPI = value

        End Set
    End Property
    Public Property ExportLink As DevExpress.XtraPrintingLinks.CompositeLink
        Get
            Return _ExportLink

        End Get
        Set(value As DevExpress.XtraPrintingLinks.CompositeLink)
            _ExportLink = value

        End Set
    End Property
    ''' <summary>
    ''' Holds export file paths for the run. It is separate from the per-job ExportList kept in each
    ''' MasterEmailFile.
    ''' </summary>
    Public Property ExportList As List(Of String)
        Get

            Return _ExportList

        End Get
        Set(value As List(Of String))
            _ExportList = value

        End Set
    End Property
    Public Property ExportName As Integer
        Get
            Return _ExportName

        End Get
        Set(value As Integer)
            _ExportName = value

        End Set
    End Property
    Public Property VoVBuilder As ViewInfo
        Get
            Return _VoVBuilder
        End Get
        Set(value As ViewInfo)
            _VoVBuilder = value
        End Set
    End Property

    Public Property VoV As ViewInfo
        Get
            Return _VoV
        End Get
        Set(value As ViewInfo)
            _VoV = value
        End Set
    End Property
    Public Property View As ViewInfo
        Get
            Return _View
        End Get
        Set(value As ViewInfo)
            _View = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the view the rest of the code should act on. The View property always returns _View,
    ''' whatever _IsVoV holds.
    ''' </summary>
    Public Function ReturnView() As ViewInfo
        If _IsVoV Then
            Return _VoV
        Else
            Return _View
        End If

    End Function

End Class
End Namespace
