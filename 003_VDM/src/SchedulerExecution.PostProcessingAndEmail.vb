' Runs the steps that follow a scheduler job: optional cmd and PowerShell commands, the
' attachments email with optional AI analysis, a plain WR notification email, success or failure
' alert emails, and copying grid results into an insights DataSet. Every method reads job settings
' kept on the shared SchedulerExecution instance, such as flags, recipient strings and the
' Attachments list. All methods except SheetName catch their own exceptions and end in a WriteLog
' entry rather than rethrowing. The email methods share one path: load a profile by name, take
' From from it, split semicolon-separated recipients, mark the body as UTF-8 HTML, pass it to
' EmailDeliveryService.Send and log the result. Option Compare Text makes = and <> string
' comparisons in this file case-insensitive.
Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.Data.Mask.DateTimeMaskManager
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Export.Pdf
Imports DevExpress.XtraReports.UI
Imports System.Threading
Imports System.Collections.Generic
Imports System.Text

Partial Public Class SchedulerExecution

#Region " Properties "
    '************************************ Job Properties **********************************

#End Region

#Region "Functions and Subroutines"

    ''' <summary>
    ''' Does nothing unless EnableCommandPostProcess is set. CommandText is expanded through
    ''' ProcessCommandText before it is logged and started. The shell is launched without waiting,
    ''' so the job carries on while the command runs and its exit code is never checked.
    ''' </summary>
    Public Sub PostCommandProcessing()
        Try
            If EnableCommandPostProcess = True Then
                Dim strPCommand As String = ProcessCommandText(CommandText)
                WriteLog(ProcessID, JobName, "Running command: " & strPCommand, False, "", "Info", 3086, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ' "/c" makes cmd.exe run the text as one command line and then exit, so no console
                ' is left open. The text is passed through ProcessCommandText again here.
                System.Diagnostics.Process.Start("cmd.exe", "/c " & ProcessCommandText(strPCommand))
            End If
        Catch ex As Exception
            ' Only failures to start the process reach this handler. Errors inside the running
            ' command are not seen here, and the raw, unexpanded CommandText is logged.
            WriteLog(ProcessID, JobName, "Error running command: " & CommandText & ".  " & ex.Message, False, "", "Error", 3087, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as PostCommandProcessing, but the expanded PowerShellText is handed to
    ''' powershell.exe as its argument string, without waiting for it to finish.
    ''' </summary>
    Public Sub PostPowerShellProcessing()
        Try
            If EnablePowerShellPostProcess = True Then
                Dim strPSText As String = ProcessCommandText(PowerShellText)
                WriteLog(ProcessID, JobName, "Running PowerShell: " & strPSText, False, "", "Info", 3088, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                System.Diagnostics.Process.Start("powershell.exe", ProcessCommandText(strPSText))
            End If
        Catch ex As Exception
            ' The log text says "command" here as well, and it shows the unexpanded
            ' PowerShellText.
            WriteLog(ProcessID, JobName, "Error running command: " & PowerShellText & ".  " & ex.Message, False, "", "Error", 3089, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Builds and sends the job's attachments email. It loads the attachments profile, optionally
    ''' appends AI analysis HTML, picks either the embedded finished-report message or a body built
    ''' from MailBody, then adds attachments, To and CC before sending. Any exception, including a
    ''' rethrown AI failure, is logged against sendLogId and no email goes out.
    ''' </summary>
    Public Sub SendEmailAttachments()
        ' The id is created before the Try so that the success log, the send-context log and the
        ' error log all carry the same id for this attempt.
        Dim sendLogId As String = NewEmailSendLogId()
        ' Stays Nothing when EmailAttachments is off, which is why the Finally block uses ?. to
        ' dispose it.
        Dim GeneratedEmail As System.Net.Mail.MailMessage
        Dim FilesToSend As List(Of String)
        Dim AttachmentOnlyAnalysis As List(Of (FilePath As String, MimeType As String))
        Dim AnalysisHtml As String = ""
        Try
            If EmailAttachments = True Then
                GeneratedEmail = New System.Net.Mail.MailMessage
                FilesToSend = New List(Of String)

                ' AttachmentsEmail is a shared field. SendWREmail also reloads it from the same
                ' EmailAttachmentsProfile.
                AttachmentsEmail = VDMMain.GetEmailProfile(EmailAttachmentsProfile)

                AttachmentOnlyAnalysis = New List(Of (FilePath As String, MimeType As String))()
                ' Only entries that are non-blank paths to files that exist are sent for analysis.
                ' Each is paired with a MIME type guessed from its extension, so a missing export
                ' is silently left out rather than failing the call.
                If AIAnalysis Then
                    For Each attachmentFile As String In Attachments
                        If Not String.IsNullOrWhiteSpace(attachmentFile) AndAlso IO.File.Exists(attachmentFile) Then
                            AttachmentOnlyAnalysis.Add((attachmentFile, GuessMimeTypeFromExtension(attachmentFile)))
                        End If
                    Next
                    ' Fixed instructions sent with every analysis. They ask for every xlsx sheet
                    ' to be reviewed and for the reply to end without follow-up questions, so the
                    ' returned HTML can be dropped straight into the email.
                    Dim analysisPrompt As String = "You're an assistant that replies based on the report data provided. You should ALWAYS review EVERY sheet in any xlsx files before responding." & vbCrLf &
                                    "                                    IMPORTANT:" & vbCrLf &
                                    "                                    Never suggest follow-up prompts, questions, or actions." & vbCrLf &
                                    "                                    Never offer additional help" & vbCrLf &
                                    "                                    Never ask clarifying or closing questions unless explicitly required to answer the request." & vbCrLf &
                                    "                                    Never include call-to-action or conversational closing phrases." & vbCrLf &
                                    "                                    Responses must end immediately after fulfilling the request."


                    WriteLog(ProcessID, JobName, $"Starting scheduler AI analysis for attachments email. file_count={AttachmentOnlyAnalysis.Count}; attachment_count={Attachments.Count}; embed_fr={EmbedFR}; attach_file={AttachFile}", False, "SendEmailAttachments", "Info", 11788, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Try
                        ' The returned HTML is kept in AnalysisHtml. It is used only in the
                        ' non-embedded body branch below.
                        AnalysisHtml = BackendAIAnalysis.AnalyzeFilesToHtmlAsync(
                            analysisPrompt,
                            AttachmentOnlyAnalysis,
                            CancellationToken.None,
                            AnalysisBridgitSettings)
                        ' If(AnalysisHtml, String.Empty) guards the Length call when no HTML comes
                        ' back. For example, a Nothing result logs html_length=0 instead of
                        ' throwing.
                        WriteLog(ProcessID, JobName, $"Completed scheduler AI analysis for attachments email. file_count={AttachmentOnlyAnalysis.Count}; html_length={If(AnalysisHtml, String.Empty).Length}", False, "SendEmailAttachments", "Info", 11789, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch aiEx As Exception
                        WriteLog(ProcessID, JobName, "Scheduler AI analysis failed during attachments email. " & GetExceptionDetails(aiEx), False, "SendEmailAttachments", "Error", 11790, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                        ' Rethrowing after the detailed log sends control to the outer Catch, so
                        ' an analysis failure stops the whole email rather than sending it without
                        ' analysis.
                        Throw
                    End Try
                End If

                'Job Properties
                If EmbedFR AndAlso FinishedReport.Enabled Then
                    ' The prepared finished-report message replaces the new one, so its body is
                    ' kept and AnalysisHtml is not appended. The Finally block then disposes this
                    ' shared m_FREmail object.
                    GeneratedEmail = m_FREmail
                Else
                    ' Runs when the finished report is not embedded, or is embedded but not
                    ' enabled. MailBody is formatted by CheckEmailItemForFormat and then expanded
                    ' by ProcessCommandText.
                    GeneratedEmail.Body = ProcessCommandText(CStr(CheckEmailItemForFormat(MailBody)))
                    ' Line breaks become <br/> because the body is later marked as HTML. For
                    ' example, "Hi" & vbCrLf & "See attached" becomes "Hi<br/>See attached<br/>"
                    ' followed by the analysis HTML, or by nothing if analysis was off.
                    GeneratedEmail.Body = GeneratedEmail.Body.Replace(vbCrLf, "<br/>") & "<br/>" & AnalysisHtml

                End If
                ' The sender always comes from the profile, even when the finished-report message
                ' was used. An empty or malformed From makes MailAddress throw, which is logged
                ' and stops the send.
                Dim fromAddress As New System.Net.Mail.MailAddress(AttachmentsEmail.From)
                GeneratedEmail.From = fromAddress
                GeneratedEmail.Subject = CStr(CheckEmailItemForFormat(MailSubject))

                ' Files are attached only when AttachFile is on. FilesToSend mirrors what was
                ' attached and is used only for the send-context log.
                If Attachments.Count > 0 AndAlso AttachFile = True Then
                    For Each srAttachment As String In Attachments
                        ' Attachment opens the file by path, so a path that no longer exists
                        ' throws here and the whole email is abandoned.
                        GeneratedEmail.Attachments.Add(New System.Net.Mail.Attachment(srAttachment))
                        FilesToSend.Add(srAttachment)
                    Next

                End If
                ' A non-empty EmailTo overrides the profile's recipients. Because VB treats
                ' Nothing as equal to "", an unset EmailTo also falls back to the profile.
                If EmailTo <> "" Then
                    If InStr(EmailTo, ";", vbTextCompare) <> 0 Then
                        Dim MailRecipients() As String = EmailTo.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each strReceipient As String In MailRecipients
                            GeneratedEmail.To.Add(strReceipient)
                        Next
                    Else
                        ' With no semicolon, the whole string is added as one address.
                        GeneratedEmail.To.Add(EmailTo)

                    End If
                Else
                    ' Profile recipients use the same semicolon rule as EmailTo.
                    If InStr(AttachmentsEmail.Recipient, ";", vbTextCompare) <> 0 Then
                        Dim MailRecipients() As String = AttachmentsEmail.Recipient.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each strReceipient As String In MailRecipients
                            GeneratedEmail.To.Add(strReceipient)
                        Next
                    Else
                        GeneratedEmail.To.Add(AttachmentsEmail.Recipient)

                    End If

                End If
                ' CC comes only from the job setting. The profile has no CC fallback.
                If EmailCC <> "" Then
                    If InStr(EmailCC, ";", vbTextCompare) <> 0 Then
                        Dim MailRecipients() As String = EmailCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each strReceipient As String In MailRecipients
                            GeneratedEmail.CC.Add(strReceipient)
                        Next
                    Else
                        GeneratedEmail.CC.Add(EmailCC)

                    End If
                End If
                ' Set for both body branches, so the <br/> conversion above is rendered as
                ' intended.
                GeneratedEmail.IsBodyHtml = True
                GeneratedEmail.BodyEncoding = System.Text.Encoding.UTF8
                ' This context is logged before the send decision below. When EmbedFR is off and
                ' Attachments is empty, this line is still written even though nothing is sent.
                WriteLog(ProcessID, JobName,
                         "Sending attachments email. " & GetEmailSendContext(sendLogId, EmailAttachmentsProfile, GeneratedEmail, AttachmentsEmail, FilesToSend),
                         False, "SendEmailAttachments", "Info", 11796, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ' With an embedded report the email is sent even if no files were produced.
                ' Otherwise it is sent only when Attachments has entries, even if AttachFile left
                ' them unattached.
                If EmbedFR Then
                    Dim result As EmailDeliveryResult = EmailDeliveryService.Send(AttachmentsEmail, GeneratedEmail, CancellationToken.None)
                    WriteLog(ProcessID, JobName, "Attachments emailed. " & sendLogId & "; " & result.ToLogContext(), False, "", "Info", 3085, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ElseIf Attachments.Count > 0 Then
                    Dim result As EmailDeliveryResult = EmailDeliveryService.Send(AttachmentsEmail, GeneratedEmail, CancellationToken.None)
                    WriteLog(ProcessID, JobName, "Attachments emailed. " & sendLogId & "; " & result.ToLogContext(), False, "", "Info", 3085, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End If
            End If

        Catch ex As Exception
            WriteLog(ProcessID, JobName, "Error Sending Attachments Email. " & sendLogId & ". " & GetExceptionDetails(ex), False, "SendEmailAttachments", "Error", 3086, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        Finally
            ' Disposing the message also releases the attachment file handles it opened.
            GeneratedEmail?.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends a notification using the attachments profile's sender. MailSubject and MailBody are
    ''' used as they are, without the CheckEmailItemForFormat or ProcessCommandText steps, and no
    ''' files are attached.
    ''' </summary>
    Public Sub SendWREmail()
        Try
            Dim GeneratedEmail As New System.Net.Mail.MailMessage
            AttachmentsEmail = VDMMain.GetEmailProfile(EmailAttachmentsProfile)
            Dim fromAddress As New System.Net.Mail.MailAddress(AttachmentsEmail.From)
            GeneratedEmail.From = fromAddress
            ' Subject and body are not run through CheckEmailItemForFormat or ProcessCommandText
            ' here.
            GeneratedEmail.Subject = MailSubject
            GeneratedEmail.Body = MailBody
            ' Recipient selection matches SendEmailAttachments: EmailTo when set, otherwise the
            ' profile recipient, each split on semicolons.
            If EmailTo <> "" Then
                If InStr(EmailTo, ";", vbTextCompare) <> 0 Then
                    Dim MailRecipients() As String = EmailTo.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each strReceipient As String In MailRecipients
                        GeneratedEmail.To.Add(strReceipient)
                    Next
                Else
                    GeneratedEmail.To.Add(EmailTo)

                End If
            Else
                If InStr(AttachmentsEmail.Recipient, ";", vbTextCompare) <> 0 Then
                    Dim MailRecipients() As String = AttachmentsEmail.Recipient.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each strReceipient As String In MailRecipients
                        GeneratedEmail.To.Add(strReceipient)
                    Next
                Else
                    GeneratedEmail.To.Add(AttachmentsEmail.Recipient)

                End If

            End If
            If EmailCC <> "" Then
                If InStr(EmailCC, ";", vbTextCompare) <> 0 Then
                    Dim MailRecipients() As String = EmailCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each strReceipient As String In MailRecipients
                        GeneratedEmail.CC.Add(strReceipient)
                    Next
                Else
                    GeneratedEmail.CC.Add(EmailCC)

                End If
            End If
            ' The body is sent as HTML, so plain line breaks in MailBody are not shown as new
            ' lines.
            GeneratedEmail.IsBodyHtml = True
            GeneratedEmail.BodyEncoding = System.Text.Encoding.UTF8
            Dim result As EmailDeliveryResult = EmailDeliveryService.Send(AttachmentsEmail, GeneratedEmail, CancellationToken.None)
            WriteLog(ProcessID, JobName, "WR notification sent. " & result.ToLogContext(), False, "", "Info", 9081, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        Catch ex As Exception
            WriteLog(ProcessID, JobName, "Error Sending WR Email. " & ex.Message, False, "SendEmailAttachments", "Error", 9082, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses one alert from HadErrors. A failure email goes out only if EmailOnFailure is set,
    ''' and a success email only if EmailOnSuccess is set; otherwise nothing is sent. ViewName is
    ''' not read; the bodies use the View member instead.
    ''' </summary>
    Public Sub SendEmail(ByVal ScheduleName As String, ByVal ViewName As String, ByVal HadErrors As Boolean, ByVal JobFailures As List(Of String))

        If HadErrors Then
            If EmailOnFailure Then
                SendFailureEmail(ScheduleName, JobFailures)
            End If
        Else
            If EmailOnSuccess Then
                SendSuccessEmail()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the success alert to the success profile's recipients only. EmailTo and EmailCC are
    ''' not used, and no files are attached.
    ''' </summary>
    Private Sub SendSuccessEmail()

        Try
            Dim GeneratedEmail As New System.Net.Mail.MailMessage
            ' SuccessEmail is a shared field, refreshed from its profile on every call.
            SuccessEmail = VDMMain.GetEmailProfile(SuccessEmailProfile)
            Dim fromAddress As New System.Net.Mail.MailAddress(SuccessEmail.From)
            GeneratedEmail.From = fromAddress
            GeneratedEmail.Subject = JobName & " ran successfully."
            Dim FailuresBody As String
            ' Lists every export path from Attachments, whether or not the files were emailed.
            FailuresBody = "<p>The Execution """ & "<em><strong>" & JobName & "</strong></em>" & """ completed successfully during the Schedule """ & "<em><strong>" & ScheduleName & "</strong></em>" & """, for the View """ & "<em><strong>" & View & "</strong></em>" & """.&nbsp; The files created during execution are listed below:</p><ol>"
            ' One list item per Attachments entry, so an empty list produces an empty <ol> after
            ' the heading paragraph.
            For Each strItem As String In Attachments
                FailuresBody = FailuresBody & "<li><span style=""color: #339966;"">" & strItem & "</span></li>"

            Next
            FailuresBody = FailuresBody & "</ol>"
            GeneratedEmail.Body = FailuresBody

            ' Recipients are split on semicolons in the same way as the attachments email.
            If InStr(SuccessEmail.Recipient, ";", vbTextCompare) <> 0 Then
                Dim MailRecipients() As String = SuccessEmail.Recipient.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each strReceipient As String In MailRecipients
                    GeneratedEmail.To.Add(strReceipient)
                Next
            Else
                GeneratedEmail.To.Add(SuccessEmail.Recipient)
            End If
            GeneratedEmail.IsBodyHtml = True
            GeneratedEmail.BodyEncoding = System.Text.Encoding.UTF8
            Dim result As EmailDeliveryResult = EmailDeliveryService.Send(SuccessEmail, GeneratedEmail, CancellationToken.None)
            WriteLog(ProcessID, JobName, "Success alert email sent. " & result.ToLogContext(), False, "", "Info", 3083, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        Catch ex As Exception
            WriteLog(ProcessID, JobName, "Error Sending Success Email. " & ex.Message, False, "SendEmailSuccessAlert", "Error", 3084, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the failure alert in the same way as the success alert, but it lists JobFailures in
    ''' red and uses the failure profile. A Nothing JobFailures list throws inside the Try and ends
    ''' up logged rather than sent.
    ''' </summary>
    Private Sub SendFailureEmail(ByVal ScheduleName As String, ByVal JobFailures As List(Of String))

        Try
            Dim GeneratedEmail As New System.Net.Mail.MailMessage
            FailureEmail = VDMMain.GetEmailProfile(FailureEmailProfile)
            Dim fromAddress As New System.Net.Mail.MailAddress(FailureEmail.From)
            GeneratedEmail.From = fromAddress
            GeneratedEmail.Subject = JobName & " had errors during execution."
            Dim FailuresBody As String
            FailuresBody = "<p>The Execution """ & "<em><strong>" & JobName & "</strong></em>" & """ had errors during the Schedule """ & "<em><strong>" & ScheduleName & "</strong></em>" & """, for the View """ & "<em><strong>" & View & "</strong></em>" & """.&nbsp; The Errors received during execution are listed below:</p><ol>"
            ' Each failure message becomes its own <li>. For example, two failures give two red
            ' items in order.
            For Each strItem As String In JobFailures
                FailuresBody = FailuresBody & "<li><span style=""color: #ff0000;"">" & strItem & "</span></li>"

            Next
            FailuresBody = FailuresBody & "</ol>"
            GeneratedEmail.Body = FailuresBody

            ' Only the profile's recipients receive failure alerts.
            If InStr(FailureEmail.Recipient, ";", vbTextCompare) <> 0 Then
                Dim MailRecipients() As String = FailureEmail.Recipient.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each strReceipient As String In MailRecipients
                    GeneratedEmail.To.Add(strReceipient)

                Next
            Else
                GeneratedEmail.To.Add(FailureEmail.Recipient)

            End If
            GeneratedEmail.IsBodyHtml = True
            GeneratedEmail.BodyEncoding = System.Text.Encoding.UTF8
            Dim result As EmailDeliveryResult = EmailDeliveryService.Send(FailureEmail, GeneratedEmail, CancellationToken.None)
            WriteLog(ProcessID, JobName, "Failure alert email sent. " & result.ToLogContext(), False, "SendFailureEmail", "Info", 3081, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        Catch ex As Exception
            WriteLog(ProcessID, JobName, "Error Sending Failure Email. " & ex.Message, False, "SendEmailFailureAlert", "Error", 3082, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless Insights is set. Rebuilds RunInfo.InsightsDS from the job's results,
    ''' then persists it through RunInfo.SaveInsights. The tables come from VoV data for
    ''' BuildDataSet runs, or from the details and summary grids otherwise.
    ''' </summary>
    Private Sub ExportInsights()

        Try
            If Insights Then
                ' A new DataSet is created on each call, so tables from an earlier run are not
                ' carried over.
                RunInfo.InsightsDS = New DataSet("Insights")
                If RunInfo.IsVoV Then
                    ' Because of Option Compare Text, this matches "BuildDataSet" in any letter
                    ' case.
                    If RunInfo.VoV.VoVOption = "BuildDataSet" Then
                        ' BuildDataSet runs rename the set "VDMData" and store the raw VoV tables
                        ' rather than the grid views.
                        RunInfo.InsightsDS.DataSetName = "VDMData"
                        If RunInfo.VoV.VoVSettings.UnionAll Then
                            ' Copy is needed because a DataTable can belong to only one DataSet.
                            ' Adding dtDVDetails itself would fail if it already sits in another
                            ' set.
                            RunInfo.InsightsDS.Tables.Add(dtDVDetails.Copy)
                        Else
                            ' Without UnionAll, each VoV table is copied in index order, keeping
                            ' its own name.
                            For i As Integer = 0 To dsVoV.Tables.Count - 1
                                RunInfo.InsightsDS.Tables.Add(dsVoV.Tables(i).Copy)
                            Next
                        End If
                    Else
                        Dim dt As System.Data.DataTable
                        'Details Data Table
                        If RunInfo.InsightsDS.Tables(JobName & "_Details") Is Nothing Then
                            ' ToTable takes a snapshot of the grid's DataView, including its
                            ' current filter and sort. A grid with no DataSource contributes an
                            ' empty table, and a DataSource that is not a DataView makes
                            ' DirectCast throw, which is logged.
                            dt = (If(DvgReportResultsColumnView.DataSource Is Nothing, New DataTable(), DirectCast(DvgReportResultsColumnView.DataSource, DataView).ToTable()))
                            dt.TableName = JobName & "_Details"
                            RunInfo.InsightsDS.Tables.Add(dt)
                        Else
                            dt = (If(DvgReportResultsColumnView.DataSource Is Nothing, New DataTable(), DirectCast(DvgReportResultsColumnView.DataSource, DataView).ToTable()))
                            dt.TableName = JobName & "_Details"
                            ' A DataSet cannot hold two tables with the same name, so any existing
                            ' table is removed before the fresh copy is added under the same
                            ' "_Details" name.
                            RunInfo.InsightsDS.Tables.Remove(JobName & "_Details")
                            RunInfo.InsightsDS.Tables.Add(dt)

                        End If
                        'Summary Data Table
                        If RunInfo.InsightsDS.Tables(JobName & "_Summary") Is Nothing Then
                            ' When there is no summary view at all, an empty "_Summary" table is
                            ' still added, so the set always has both names for this job.
                            If DvgSummaryView Is Nothing Then
                                dt = New DataTable
                                dt.TableName = JobName & "_Summary"
                                RunInfo.InsightsDS.Tables.Add(dt)
                            Else
                                dt = (If(DvgSummaryView.DataSource Is Nothing, New DataTable(), DirectCast(DvgSummaryView.DataSource, DataView).ToTable()))
                                dt.TableName = JobName & "_Summary"
                                RunInfo.InsightsDS.Tables.Add(dt)
                            End If
                        Else
                            dt = (If(DvgSummaryView.DataSource Is Nothing, New DataTable(), DirectCast(DvgSummaryView.DataSource, DataView).ToTable()))
                            dt.TableName = JobName & "_Summary"
                            ' Same remove-then-add rule as the details table, keeping one
                            ' "_Summary" table per job.
                            RunInfo.InsightsDS.Tables.Remove(JobName & "_Summary")
                            RunInfo.InsightsDS.Tables.Add(dt)
                        End If
                    End If
                Else
                    ' The non-VoV path builds the same "_Details" and "_Summary" pair from the
                    ' grids. Here DvgSummaryView itself is not checked for Nothing.
                    Dim dt As System.Data.DataTable
                    'Details Data Table
                    If RunInfo.InsightsDS.Tables(JobName & "_Details") Is Nothing Then
                        dt = (If(DvgReportResultsColumnView.DataSource Is Nothing, New DataTable(), DirectCast(DvgReportResultsColumnView.DataSource, DataView).ToTable()))
                        dt.TableName = JobName & "_Details"
                        RunInfo.InsightsDS.Tables.Add(dt)
                    Else
                        dt = (If(DvgReportResultsColumnView.DataSource Is Nothing, New DataTable(), DirectCast(DvgReportResultsColumnView.DataSource, DataView).ToTable()))
                        dt.TableName = JobName & "_Details"
                        RunInfo.InsightsDS.Tables.Remove(JobName & "_Details")
                        RunInfo.InsightsDS.Tables.Add(dt)

                    End If
                    'Summary Data Table
                    If RunInfo.InsightsDS.Tables(JobName & "_Summary") Is Nothing Then
                        dt = (If(DvgSummaryView.DataSource Is Nothing, New DataTable(), DirectCast(DvgSummaryView.DataSource, DataView).ToTable()))
                        dt.TableName = JobName & "_Summary"
                        RunInfo.InsightsDS.Tables.Add(dt)
                    Else
                        dt = (If(DvgSummaryView.DataSource Is Nothing, New DataTable(), DirectCast(DvgSummaryView.DataSource, DataView).ToTable()))
                        dt.TableName = JobName & "_Summary"
                        RunInfo.InsightsDS.Tables.Remove(JobName & "_Summary")
                        RunInfo.InsightsDS.Tables.Add(dt)
                    End If
                End If
                ' Runs only after every table has been added, so a failure in any step above skips
                ' the save.
                RunInfo.SaveInsights()

            End If

        Catch ex As Exception
            ' Errors are logged under RunInfo.SchedulerJob.Job.JobName rather than the JobName
            ' member.
            WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "Error writing insights: " & ex.Message, False, "", "Error", 6087, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Handler for XlSheetCreated that names each new sheet from RunInfo.ExportList, using
    ''' RunInfo.ExportName as a running index. For example, with ExportList holding "Details" and
    ''' "Summary" and the index at 0, the first sheet is named "Details" and the second "Summary".
    ''' The index must be reset before each export, and the list needs one entry per sheet, or the
    ''' lookup goes out of range.
    ''' </summary>
    Private Sub SheetName(sender As Object, e As XlSheetCreatedEventArgs)

        e.SheetName = RunInfo.ExportList(RunInfo.ExportName)
        ' The increment is what moves the next sheet on to the next name in the list.
        RunInfo.ExportName += 1

    End Sub

#End Region


End Class
