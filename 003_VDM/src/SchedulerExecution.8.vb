Imports CoreWCF.Channels
Imports DevExpress.Pdf
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraReports.Design
Imports Microsoft.Identity.Client
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization.Metadata
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox

Partial Public Class SchedulerExecution

    ''' <summary>
    ''' Holds the per-format settings (Enabled, Options, FName) and the shared file name parts used
    ''' by every export below.
    ''' </summary>
    Private m_Details As ASDetails

    ''' <summary>
    ''' Exports the detail results grid once for each enabled format and records each file that is
    ''' written. Each format has its own Try block, so a failure in one format is logged and the
    ''' remaining formats still run. The outer Try only catches errors raised outside those blocks.
    ''' </summary>
    Private Sub ExportDetail()

        Try

            If m_Details.Enabled = True Then
                ' A file is skipped only when both conditions hold. A run with zero rows still
                ' exports if m_NoDataNoExport is False.
                If m_NoDataNoExport = True AndAlso GlobalVars.RunInfo.DetailCount = 0 Then
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Details)", False, "", "Info", 10050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                Else
                    ' The progress display stays off for the whole batch and is switched back on
                    ' below. Any new format block has to go between these two lines.
                    GlobalVars.DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = False
                    If m_Details.CSV.Enabled Then
                        Try
                            ' The file name is built from the same base settings for every format.
                            ' Only the extension differs, so one run can produce, for example,
                            ' name.csv and name.pdf side by side.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".csv", m_Details.DateValue)
                            ' With UsePreviewExport, the file comes from a printing-system
                            ' document built over the grid control. Otherwise the column view
                            ' exports directly. Both paths receive the same format options.
                            If m_Details.UsePreviewExport Then
                                ' A new PrintingSystem and CompositeLink are built for every
                                ' format, so no document state is shared between exports.
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                ' The link wraps the grid control, VDMMain.dvgReportResults, not
                                ' GlobalVars.DvgReportResultsColumnView, which the non-preview
                                ' path uses.
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToCsv(strFN, m_Details.CSV.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToCsv(strFN, m_Details.CSV.Options)
                            End If
                            ' FName, the attachment list and the email are updated only after the
                            ' export call returns. If the export throws, this file is not recorded
                            ' anywhere.
                            m_Details.CSV.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            ' Each format logs with its own pair of codes: info 3043–3051 and
                            ' error 3001–3009, in the same order as the blocks. Use a distinct
                            ' pair for any added format.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3043, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            ' Only the message is logged. The next format continues.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3001, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.DOCX.Enabled Then
                        Try
                            ' Same sequence as the CSV block: build the name, export, record
                            ' FName, attach, optionally email, then log.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".docx", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToDocx(strFN, m_Details.DOCX.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToDocx(strFN, m_Details.DOCX.Options)
                            End If
                            m_Details.DOCX.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3044, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3002, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.HTML.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .html extension.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".html", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToHtml(strFN, m_Details.HTML.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToHtml(strFN, m_Details.HTML.Options)
                            End If
                            m_Details.HTML.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3045, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3003, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.MHT.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .mht extension.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".mht", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToMht(strFN, m_Details.MHT.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToMht(strFN, m_Details.MHT.Options)
                            End If
                            m_Details.MHT.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3046, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3004, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.PDF.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .pdf extension.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".pdf", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToPdf(strFN, m_Details.PDF.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToPdf(strFN, m_Details.PDF.Options)
                            End If
                            m_Details.PDF.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3047, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3005, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.RTF.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .rtf extension.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".rtf", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToRtf(strFN, m_Details.RTF.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToRtf(strFN, m_Details.RTF.Options)
                            End If
                            m_Details.RTF.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3048, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3006, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.Text.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .txt extension.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".txt", m_Details.DateValue)
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToText(strFN, m_Details.Text.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToText(strFN, m_Details.Text.Options)
                            End If
                            m_Details.Text.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3049, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3007, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.XLSX.Enabled Then
                        Try
                            ' Same sequence as the CSV block, with the .xlsx extension. The
                            ' options object carries the encryption settings into the export.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".xlsx", m_Details.DateValue)
                            m_Details.XLSX.Options.EncryptionOptions.Password = m_Details.XLSX.Options.EncryptionOptions.Password
                            m_Details.XLSX.Options.EncryptionOptions.Type = m_Details.XLSX.Options.EncryptionOptions.Type
                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToXlsx(strFN, m_Details.XLSX.Options)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToXlsx(strFN, m_Details.XLSX.Options)
                            End If
                            m_Details.XLSX.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3008, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Details.XLS.Enabled Then
                        Try
                            ' XLS is the only format whose options are not passed straight from
                            ' m_Details. It uses the object returned by XlsOptionsForExport.
                            Dim strFN As String = CreateFileName(m_Details.FileName, m_Details.ExportLocation, m_Details.AddDateBefore, m_Details.AddDateAfter, m_Details.DateFormat, ".xls", m_Details.DateValue)
                            ' These returned options are what both export paths below receive, so
                            ' any change to the XLS settings has to reach them through this call.
                            Dim ProtectOptions = XlsOptionsForExport(m_Details.XLS)

                            If m_Details.UsePreviewExport Then
                                Dim l As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                plink1.Component = VDMMain.dvgReportResults
                                l.Links.Add(plink1)
                                l.ExportToXls(strFN, ProtectOptions)
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToXls(strFN, ProtectOptions)
                            End If
                            m_Details.XLS.FName = strFN
                            m_Attachments.Add(strFN)
                            If m_IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3051, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3009, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' This line is reached after all format blocks, whether each one succeeded or
                    ' failed, because their exceptions are caught inside.
                    GlobalVars.DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = True
                End If
            End If
        Catch ex As Exception
            ' Catches errors from the enabled and no-data checks and from the progress-option
            ' setting. The progress option is not switched back on from here.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3010, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub


End Class
