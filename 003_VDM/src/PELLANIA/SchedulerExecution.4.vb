' Sends a notification email and builds an insights dataset after an unattended scheduled run, and
' names sheets during export. CreateMail loads the named email profile, writes a plain-text UTF-8
' message that lists the exported file paths, and sends it over SMTP with the profile's
' credentials. It logs success or failure and never rethrows. CreateInsights, only when
' DeleteSchedule is set, rebuilds CurrentInfo.InsightsDS from either the view-of-views data or
' snapshots of the result and summary grids, then saves it. GridControl_ExportList names each
' sheet created during export from CurrentInfo.ExportList, advancing the shared ExportName
' counter. Option Compare Text makes string comparisons here case-insensitive, so "data view" also
' matches the VoVOption test.
Option Compare Text

Imports DevExpress.XtraPrinting
Imports System.Net.Mail
Imports System.Net
Imports PELLANIA.Common
Imports PELLANIA.PELLANIAForm
Imports PELLANIA.ETLGUI.Forms
Imports PELLANIA.ETLGUI.Forms.ReportExecution
Imports PELLANIA.CacheLibrary
Imports PELLANIA.JobApplicationInterface
Imports PELLANIA.XTRAGrid
Imports PELLANIA.ETLGUI.Components
Imports PELLANIA.PELLANIALicensingService
Imports PELLANIA.ETLClientLibrary

Namespace PELLANIA
Partial Public Class SchedulerExecution

    Dim ApplicationID As String
    ''' <summary>
    ''' Used as the mail subject prefix, as the log entry's subject, and as the prefix when
    ''' CreateInsights looks up and removes existing tables.
    ''' </summary>
    Dim Subject As String
    Dim EmailProfileName As String
    ''' <summary>
    ''' Overwritten on every CreateMail call with the profile looked up by EmailProfileName.
    ''' </summary>
    Dim Profile As EmailProfile

    ''' <summary>
    ''' Both Using blocks dispose the message and the SMTP client once the send finishes or throws;
    ''' any exception is logged as a warning and swallowed, so the caller carries on.
    ''' </summary>
    Private Sub CreateMail(strFileName As String, FilePaths As List(Of String))
        Try
            Using mail As New MailMessage                 'declaring of our mail message object
            Using _smtp As New SmtpClient
            Dim Body As String
            Profile = PELLANIAMain.GetEmailProfile(EmailProfileName)
            Dim MAilAdd As New MailAddress(Profile.From)
            mail.From = MAilAdd
            mail.Subject = Subject & CommonAPI.FieldNames.UnattendedExecution
            ' The body is the subject and file name joined with FieldNames labels; each path in
            ' FilePaths is then added on its own line, set off by blank lines.
            Body = CommonAPI.FieldNames.ExportedFileName & Subject & vbCrLf + strFileName & CommonAPI.FieldNames.SendBy & ApplicationID & _
                   CommonAPI.FieldNames.DesktopName & vbCrLf
            For Each FilePath In FilePaths
                Body &= vbCrLf & FilePath & vbCrLf
            Next
            Body &= CommonAPI.FieldNames.UnSignedNotification

            mail.Body = Body

            ' InStr returns a 1-based position, or 0 when absent, and any nonzero position counts
            ' as True. With "a@x;b@y;" the split gives "a@x", "b@y" and "", and the trailing blank
            ' is skipped by the Trim test.
            If InStr(Profile.Recipient, ";") Then
                Dim EmailAddresses() As String
                EmailAddresses = Profile.Recipient.Split(CChar(";"))
                For Each EmailAddress In EmailAddresses
                    If EmailAddress.Trim <> "" Then
                        mail.To.Add(EmailAddress)
                    End If
                Next
            Else
                ' A recipient with no semicolon is added as a single address.
                mail.To.Add(Profile.Recipient)
            End If

            mail.IsBodyHtml = False
            mail.BodyEncoding = System.Text.UTF8Encoding.UTF8
            _smtp.Host = Profile.MailServer
            ' CInt throws on a non-numeric port; the outer Catch turns that into a logged warning,
            ' and no mail is sent.
            _smtp.Port = CInt(Profile.Port)
            _smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            _smtp.Credentials = New NetworkCredential(Profile.UserName, Profile.Password)
            _smtp.EnableSsl = Profile.SSL
            _smtp.Send(mail)
            ' This entry is written only after Send returns, so it records a successful handoff to
            ' the server.
            CommonClass.ErrorLogNew(EnumEvents.EventId.PELLANIAUnattendedEmail, Subject, "Email sent", False, "", "", EnumEvents.EventId.Info, ConnectionInfo.ReturnConnection(ConnectionInfo.SelectedConnection))
            End Using
            End Using
        Catch ex As Exception
            CommonClass.ErrorLogNew(EnumEvents.EventId.PELLANIAUnattendedEmail, Subject, "Error while sending mail: " & ex.Message, False, "", "", EnumEvents.EventId.Warning, ConnectionInfo.ReturnConnection(ConnectionInfo.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Gate for CreateInsights: when False, no usage is counted and no insights are built or saved.
    ''' </summary>
    Dim DeleteSchedule As Boolean
    Private Sub CreateInsights()
        Try
            If DeleteSchedule Then

                ' The scheduler-insights counter is incremented on the usage object fetched from
                ' the licensing proxy.
                Dim CurrentUsage As PELLANIALicensingService.PELLANIAUsage = PELLANIAServiceProxy.GetUsage
                With CurrentUsage
                    .SchedulerInsights += 1
                End With
                ' A fresh DataSet replaces any earlier insights on each run.
                CurrentInfo.InsightsDS = New DataSet("Insights")
                If CurrentInfo.IsVoV Then
                    If CurrentInfo.VoV.VoVOption = "Data View" Then
                        CurrentInfo.InsightsDS.DataSetName = "Data"
                        If CurrentInfo.VoV.VoVSettings.UnionAll Then
                            ' A DataTable can belong to only one DataSet, so copies are added
                            ' rather than the originals.
                            CurrentInfo.InsightsDS.Tables.Add(dsFinalVoVData.Copy)
                        Else
                            For i = 0 To dsAllVoVData.Tables.Count - 1
                                CurrentInfo.InsightsDS.Tables.Add(dsAllVoVData.Tables(i).Copy)
                            Next
                        End If
                    Else
                        ' The existing table is looked up and removed under the Subject-based
                        ' name, while the replacement is named from JobName.
                        If CurrentInfo.InsightsDS.Tables(Subject & "View") Is Nothing Then
                            Dim dtView As DataTable
                            If (DvgReportResultsColumnView.DataSource Is Nothing) Then
                                dtView = New DataTable
                            Else
                                ' ToTable snapshots the rows the view currently exposes, with its
                                ' filter and sort applied. A DataSource that is not a DataView
                                ' throws InvalidCastException, which the outer Catch logs as an
                                ' error.
                                dtView = CType(DvgReportResultsColumnView.DataSource, DataView).ToTable
                            End If
                            dtView.TableName = JobName & "View"
                            CurrentInfo.InsightsDS.Tables.Add(dtView)
                        Else

                            Dim dtView As DataTable
                            If (DvgReportResultsColumnView.DataSource Is Nothing) Then
                                dtView = New DataTable
                            Else
                                dtView = CType(DvgReportResultsColumnView.DataSource, DataView).ToTable
                            End If
                            dtView.TableName = JobName & "View"
                            CurrentInfo.InsightsDS.Tables.Remove(Subject & "View")
                            CurrentInfo.InsightsDS.Tables.Add(dtView)
                        End If


                        If CurrentInfo.InsightsDS.Tables(Subject & "Summary") Is Nothing Then
                            ' In this branch a missing summary view yields an empty, JobName-named
                            ' summary table instead of an exception.
                            If DvgSummaryView Is Nothing Then
                                Dim dtSummary As New DataTable
                                dtSummary.TableName = JobName & "Summary"
                                CurrentInfo.InsightsDS.Tables.Add(dtSummary)
                            Else

                                Dim dtSummary As DataTable
                                If (DvgSummaryView.DataSource Is Nothing) Then
                                    dtSummary = New DataTable
                                Else
                                    dtSummary = CType(DvgSummaryView.DataSource, DataView).ToTable
                                End If
                                dtSummary.TableName = JobName & "Summary"
                                CurrentInfo.InsightsDS.Tables.Add(dtSummary)
                            End If
                        Else

                            Dim dtSummary As DataTable
                            If (DvgSummaryView.DataSource Is Nothing) Then
                                dtSummary = New DataTable
                            Else
                                dtSummary = CType(DvgSummaryView.DataSource, DataView).ToTable
                            End If
                            dtSummary.TableName = JobName & "Summary"
                            CurrentInfo.InsightsDS.Tables.Remove(Subject & "Summary")
                            CurrentInfo.InsightsDS.Tables.Add(dtSummary)
                        End If
                    End If
                Else
                    ' Without view-of-views data, the result and summary grids are snapshotted the
                    ' same way as in the non-"Data View" branch above.
                    If CurrentInfo.InsightsDS.Tables(Subject & "View") Is Nothing Then
                        Dim dtView As DataTable
                        If (DvgReportResultsColumnView.DataSource Is Nothing) Then
                            dtView = New DataTable
                        Else
                            dtView = CType(DvgReportResultsColumnView.DataSource, DataView).ToTable
                        End If
                        dtView.TableName = JobName & "View"
                        CurrentInfo.InsightsDS.Tables.Add(dtView)
                    Else

                        Dim dtView As DataTable
                        If (DvgReportResultsColumnView.DataSource Is Nothing) Then
                            dtView = New DataTable
                        Else
                            dtView = CType(DvgReportResultsColumnView.DataSource, DataView).ToTable
                        End If
                        dtView.TableName = JobName & "View"
                        CurrentInfo.InsightsDS.Tables.Remove(Subject & "View")
                        CurrentInfo.InsightsDS.Tables.Add(dtView)
                    End If

                    If CurrentInfo.InsightsDS.Tables(Subject & "Summary") Is Nothing Then

                        Dim dtSummary As DataTable
                        If (DvgSummaryView.DataSource Is Nothing) Then
                            dtSummary = New DataTable
                        Else
                            dtSummary = CType(DvgSummaryView.DataSource, DataView).ToTable
                        End If
                        dtSummary.TableName = JobName & "Summary"
                        CurrentInfo.InsightsDS.Tables.Add(dtSummary)
                    Else

                        Dim dtSummary As DataTable
                        If (DvgSummaryView.DataSource Is Nothing) Then
                            dtSummary = New DataTable
                        Else
                            dtSummary = CType(DvgSummaryView.DataSource, DataView).ToTable
                        End If
                        dtSummary.TableName = JobName & "Summary"
                        CurrentInfo.InsightsDS.Tables.Remove(Subject & "Summary")
                        CurrentInfo.InsightsDS.Tables.Add(dtSummary)
                    End If
                End If
                ' Runs only after every table has been added; any exception before this point
                ' skips the save, and the error is logged under the scheduler job's name.
                CurrentInfo.SaveInsights()
            End If
        Catch ex As Exception
            CommonClass.ErrorLogNew(EnumEvents.EventId.PELLANIAUnattendedEmail, CurrentInfo.SchedulerJob.Job.JobName, "CreateInsights - " & ex.Message, False, "", "", EnumEvents.EventId.Error, ConnectionInfo.ReturnConnection(ConnectionInfo.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Handles each sheet created during an XLSX export. With ExportName at 0, the first sheet
    ''' takes ExportList(0) and the counter becomes 1, so the next sheet takes ExportList(1). The
    ''' counter is never reset here, so it must hold the index of the first name before the export
    ''' starts.
    ''' </summary>
    Private Sub GridControl_ExportList(sender As Object, e As XlSheetCreatedEventArgs)
        e.SheetName = CurrentInfo.ExportList(CurrentInfo.ExportName)
        CurrentInfo.ExportName += 1
    End Sub
End Class
End Namespace
