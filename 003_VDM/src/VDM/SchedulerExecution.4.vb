' Sends a scheduled run's emails and launches its optional post-processing commands, all driven by
' the private fields below. SendEmail picks between the failure and success notices; the success
' notice goes through the notification profile, while SendEmailAttachments and SendWREmail mail
' through the report profile. Each send reloads its profile by name before building the message.
' PostCommandProcessing, PostPowerShellProcessing, SendEmailAttachments, SendWREmail and
' SendEmailSuccess catch their own exceptions and only log a warning, so a failed send or launch
' does not stop the caller. Option Compare Text makes the string equality tests here
' case-insensitive.
Option Compare Text

Namespace VDM
Partial Public Class SchedulerExecution
    Private BatchID As String
    ''' <summary>
    ''' Its Enabled flag, together with DisplayWarning, decides whether SendEmailAttachments mails
    ''' the prebuilt WarningMessage instead of a new body.
    ''' </summary>
    Private FinishedReport As ASFinishedReport
    ''' <summary>
    ''' Report file paths: attached when EmbedAttachments is set and listed in the success body.
    ''' When EmbedFR is not set, an empty list stops the attachment mail.
    ''' </summary>
    Private ReportFiles As List(Of String)
    Private EmailSuccess As Boolean
    Private EmailFailures As Boolean
    Private EmailAttachments As Boolean
    Private DisplayWarning As Boolean
    ''' <summary>
    ''' NotificationEmails and ReportEmails are names passed to VDMMain.GetEmailProfile, which loads
    ''' NotificationProfile and ReportProfile at send time, so both profile fields are overwritten
    ''' on each send.
    ''' </summary>
    Private NotificationEmails As String
    Private ReportEmails As String
    Private SchedName As String
    Private NotificationProfile As EmailProfile
    Private ReportProfile As EmailProfile
    Private Subject As String
    Private Body As String
    Private PostCommPath As String
    Private PostPowerShellPath As String
    Private RunPostCommand As Boolean
    Private RunPostPowerShell As Boolean
    ''' <summary>
    ''' Recipients and CC are semicolon-separated lists. A non-empty Recipients replaces the report
    ''' profile's own recipient list, and CC is added on top.
    ''' </summary>
    Private Recipients As String
    Private CC As String
    Private EmbedAttachments As Boolean
    ''' <summary>
    ''' Prebuilt message held by this object; SendEmailAttachments fills in its sender, subject and
    ''' addresses but never disposes it.
    ''' </summary>
    Private WarningMessage As System.Net.Mail.MailMessage

    ''' <summary>
    ''' Runs only when RunPostCommand is set. It counts the run and expands the parameters in
    ''' PostCommPath, then passes the result through ParameterProcessing again as the argument to
    ''' cmd.exe /c. Process.Start returns once the process is launched, so the command's exit code
    ''' and output are not checked here. A launch failure is logged quoting the unexpanded
    ''' PostCommPath.
    ''' </summary>
    Public Sub PostCommandProcessing()
        Try
            If RunPostCommand = True Then
                UsageStats.SchedulerPostCommand += 1
                Dim OutputParams As String = ParameterProcessing(PostCommPath)
                LogWrite(ViewName, SchedName, "Performing post-processing command: " + OutputParams, False, "", EntryType.Informational, 3086, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
                Dim PostComm As Process = Process.Start("cmd.exe", "/c " + ParameterProcessing(OutputParams))
            End If
        Catch ex As Exception
            LogWrite(ViewName, SchedName, "Error performing post-processing command: " + PostCommPath + " - " + ex.Message, False, "", EntryType.Warning, 3087, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same pattern for PowerShell. The expanded PostPowerShellPath becomes
    ''' powershell.exe's whole argument string, so it can carry switches as well as a script path.
    ''' </summary>
    Public Sub PostPowerShellProcessing()
        Try
            If RunPostPowerShell = True Then
                UsageStats.SchedulerPostPowerShell += 1
                Dim OutputParams As String = ParameterProcessing(PostPowerShellPath)
                LogWrite(ViewName, SchedName, "Performing post-processing command: " + OutputParams, False, "", EntryType.Informational, 3088, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
                Process.Start("powershell.exe", ParameterProcessing(OutputParams))
            End If
        Catch ex As Exception
            LogWrite(ViewName, SchedName, "Error performing post-processing command: " + PostPowerShellPath + " - " + ex.Message, False, "", EntryType.Warning, 3089, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Mails the report files through the report profile. Message is declared outside the Try so
    ''' the Finally block can dispose it even when building or sending throws.
    ''' </summary>
    Public Sub SendEmailAttachments()
        Dim Message As System.Net.Mail.MailMessage = Nothing
        Try
            If EmailAttachments Then
                Message = New System.Net.Mail.MailMessage()
                Using SMTP As New System.Net.Mail.SmtpClient()

                ReportProfile = VDMMain.GetEmailProfile(ReportEmails)

                ' With a warning pending on an enabled report, the prebuilt WarningMessage is used
                ' and keeps its own body. Otherwise the body is Body with variables and then
                ' parameters expanded.
                If DisplayWarning = True AndAlso FinishedReport.Enabled Then
                    Message = Me.WarningMessage
                Else
                    Message.Body = ParameterProcessing(CStr(ProcessVariables(Body)))
                    ' String.Replace is ordinal, so only the exact lowercase "<br>" is removed,
                    ' whatever Option Compare says.
                    Message.Body = Message.Body.Replace("<br>", "")

                End If
                Dim From As New System.Net.Mail.MailAddress(ReportProfile.From)
                Message.From = From
                Message.Subject = CStr(ProcessVariables(Subject))
                ' Each path is opened as a file attachment. A missing or locked file throws here,
                ' and the whole send is abandoned and logged.
                If ReportFiles.Count > 0 AndAlso EmbedAttachments Then
                    For Each Attachment In ReportFiles
                        Message.Attachments.Add(New System.Net.Mail.Attachment(Attachment))
                    Next
                End If

                ' A non-empty Recipients overrides the profile. For example, two addresses joined
                ' by ";;" add exactly two To entries.
                If Not Recipients = "" Then
                    ' InStr returns the position of ";" and any nonzero position counts as True. A
                    ' trailing or doubled ";" yields an empty entry, which is dropped because
                    ' MailAddressCollection.Add throws on an empty string.
                    If InStr(Recipients, ";", CompareMethod.Text) Then
                        Dim listelist = Recipients.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For Each var In listelist
                            Message.To.Add(var)
                        Next
                    Else
                        Message.To.Add(Recipients)
                    End If
                Else
                    ' Without an explicit list, the report profile's Recipient field supplies the
                    ' To addresses, split on ";".
                    If InStr(ReportProfile.Recipient, ";", CompareMethod.Text) Then
                        Dim recipientlist = ReportProfile.Recipient.Split(New Char() {";"c})
                        For Each var In recipientlist
                            Message.To.Add(var)
                        Next
                    Else
                        Message.To.Add(ReportProfile.Recipient)
                    End If
                End If

                ' CC comes only from the CC field; the profile offers no CC fallback.
                If Not CC = "" Then
                    If InStr(CC, ";", CompareMethod.Text) Then
                        Dim listelist = CC.Split(New Char() {";"c})
                        For Each var In listelist
                            Message.CC.Add(var)
                        Next
                    Else
                        Message.CC.Add(CC)
                    End If
                End If


                ' The body is sent as HTML in UTF-8. Server, port, credentials and SSL all come
                ' from the report profile loaded above.
                Message.IsBodyHtml = True
                Message.BodyEncoding = System.Text.Encoding.UTF8
                SMTP.Host = ReportProfile.MailServer
                SMTP.Port = ReportProfile.Port
                SMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                SMTP.Credentials = New System.Net.NetworkCredential(ReportProfile.UserName, ReportProfile.Password)
                SMTP.EnableSsl = ReportProfile.SSL
                ' With EmbedFR set, the mail goes out even when there are no report files.
                ' Otherwise an empty ReportFiles means nothing is sent and nothing is logged.
                If Me.EmbedFR Then
                    SMTP.Send(Message)
                    LogWrite(ViewName, SchedName, "Email Sent - Reporting Services Log below embedded as text", False, "", EntryType.Informational, 3085, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
                Else
                    If ReportFiles.Count > 0 Then
                        SMTP.Send(Message)
                        LogWrite(ViewName, SchedName, "Email Sent - Reporting Services Log below embedded as text", False, "", EntryType.Informational, 3085, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
                    End If
                End If


                End Using
            End If
        Catch ex As Exception
            LogWrite(ViewName, SchedName, "Error sending email: " + ex.Message, False, "FIX:N/A", EntryType.Warning, 3086, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
        Finally
            ' The WarningMessage is skipped so later sends can reuse it. Disposing the other
            ' messages also releases their attachments' handles on the report files.
            If Message IsNot Nothing AndAlso Message IsNot Me.WarningMessage Then Message.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends a notice through the report profile using Subject and Body exactly as stored, with no
    ''' variable or parameter expansion and no attachments. Addressing follows the same Recipients,
    ''' profile and CC rules as SendEmailAttachments, and the send is unconditional.
    ''' </summary>
    Public Sub SendWREmail()
        Try
            Dim Message As New System.Net.Mail.MailMessage()
            Using SMTP As New System.Net.Mail.SmtpClient()

            ReportProfile = VDMMain.GetEmailProfile(ReportEmails)

            Dim From As New System.Net.Mail.MailAddress(ReportProfile.From)
            Message.From = From
            Message.Subject = Subject
            Message.Body = Body
            If Not Recipients = "" Then
                If InStr(Recipients, ";", CompareMethod.Text) Then
                    Dim listelist = Recipients.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each var In listelist
                        Message.To.Add(var)
                    Next
                Else
                    Message.To.Add(Recipients)
                End If
            Else
                If InStr(ReportProfile.Recipient, ";", CompareMethod.Text) Then
                    Dim recipientlist = ReportProfile.Recipient.Split(New Char() {";"c})
                    For Each var In recipientlist
                        Message.To.Add(var)
                    Next
                Else
                    Message.To.Add(ReportProfile.Recipient)
                End If
            End If

            If Not CC = "" Then
                If InStr(CC, ";", CompareMethod.Text) Then
                    Dim listelist = CC.Split(New Char() {";"c})
                    For Each var In listelist
                        Message.CC.Add(var)
                    Next
                Else
                    Message.CC.Add(CC)
                End If
            End If

            Message.IsBodyHtml = True
            Message.BodyEncoding = System.Text.Encoding.UTF8
            SMTP.Host = ReportProfile.MailServer
            SMTP.Port = ReportProfile.Port
            SMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            SMTP.Credentials = New System.Net.NetworkCredential(ReportProfile.UserName, ReportProfile.Password)
            SMTP.EnableSsl = ReportProfile.SSL
            SMTP.Send(Message)
            LogWrite(ViewName, SchedName, "Email Notification Sent", False, "", EntryType.Informational, 9081, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
            End Using
        Catch ex As Exception
            LogWrite(ViewName, SchedName, "Error sending email notification: " + ex.Message, False, "FIX:N/A", EntryType.Warning, 9082, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
        End Try

    End Sub
    ''' <summary>
    ''' Chooses one notice per run. When HadErrors is True, the failure mail goes out only if
    ''' EmailFailures is set, and it receives ScheduleName and JobFailures. Otherwise the success
    ''' mail goes out only if EmailSuccess is set. With the relevant flag off, nothing is sent.
    ''' </summary>
    Public Sub SendEmail(ByVal ScheduleName As String, ByVal ViewName As String, ByVal HadErrors As Boolean, ByVal JobFailures As List(Of String))
        'Send the emails
        If HadErrors Then
            If EmailFailures Then
                SendEmailFailure(ScheduleName, JobFailures)
            End If
        Else
            If EmailSuccess Then
                SendEmailSuccess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the success notice through the notification profile, always to that profile's
    ''' Recipient list and with no CC.
    ''' </summary>
    Private Sub SendEmailSuccess()
        Try
            Dim Message As New System.Net.Mail.MailMessage()
            Using SMTP As New System.Net.Mail.SmtpClient()

            NotificationProfile = VDMMain.GetEmailProfile(NotificationEmails)

            Dim From As New System.Net.Mail.MailAddress(NotificationProfile.From)
            Message.From = From
            Message.Subject = SchedName + " completed successfully"
            Dim g As String

            ' The body names the schedule, its configuration and BatchID, then adds one line per
            ' report file. An empty ReportFiles leaves only the header lines.
            g = "Retrieval of the data from VDM was successful." & vbCrLf & "Subtype " + SchedName + " was created for configuration " + ScheduleName + " into the DB below." & vbCrLf + Me.BatchID + vbCrLf

            For Each job In ReportFiles
                g = g + "Report file created: " + job + " " & vbCrLf
            Next
            g = g + "]]"
            Message.Body = g

            ' Several addresses are split on ";" as in the other senders; a single address is
            ' added whole.
            If InStr(NotificationProfile.Recipient, ";", CompareMethod.Text) Then
                Dim recipientlist = NotificationProfile.Recipient.Split(New Char() {";"c})
                For Each var In recipientlist
                    Message.To.Add(var)
                Next
            Else
                Message.To.Add(NotificationProfile.Recipient)
            End If
            Message.IsBodyHtml = True
            Message.BodyEncoding = System.Text.Encoding.UTF8
            SMTP.Host = NotificationProfile.MailServer
            SMTP.Port = NotificationProfile.Port
            SMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            SMTP.Credentials = New System.Net.NetworkCredential(NotificationProfile.UserName, NotificationProfile.Password)
            SMTP.EnableSsl = NotificationProfile.SSL
            SMTP.Send(Message)
            LogWrite(ViewName, SchedName, "Success Email Sent", False, "", EntryType.Informational, 3083, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
            End Using
        Catch ex As Exception
            ' The failure is logged and not rethrown, so SendEmail's caller sees no error.
            LogWrite(ViewName, SchedName, "Error sending success email: " + ex.Message, False, "", EntryType.Warning, 3084, SelectConnections.ReturnConnection(SelectConnections.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
