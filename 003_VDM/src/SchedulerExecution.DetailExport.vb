' Writes the scheduler job's detail result grid to files, one per enabled format, as part of the
' SchedulerExecution class. ExportDetail checks Details.Enabled and the no-data rule, turns off
' the grid's export progress display, and then runs nine independent format blocks in a fixed
' order: CSV, DOCX, HTML, MHT, PDF, RTF, Text, XLSX, XLS. Each block builds a file name through
' CreateFileName. It exports either through a temporary printing-system link or straight from the
' column view, depending on Details.UsePreviewExport. On success it records the path in the
' format's FName, in Attachments and, when IncludeInJobEmail is set, in the run's master email
' file list; every outcome is written through GlobalVars.WriteLog with a per-format message code.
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
    ''' Produces up to nine files from the same grid data, driven by the Details settings and the
    ''' class-level flags NoDataNoExport and IncludeInJobEmail. Results leave only through each
    ''' format's FName, Attachments and the run's master email list. Nothing is returned and no
    ''' exception leaves the method, because failures are only logged.
    ''' </summary>
    Private Sub ExportDetail()

        ' The outer handler catches errors raised outside the per-format blocks, such as in the
        ' checks below or while setting the progress option, and logs them with code 3010.
        Try

            ' When Details is disabled, the method does nothing and writes no log entry, unlike
            ' the no-data case below.
            If Details.Enabled = True Then
                ' A file is skipped only when both conditions hold. A run with zero rows still
                ' exports if NoDataNoExport is False.
                If NoDataNoExport = True AndAlso GlobalVars.RunInfo.DetailCount = 0 Then
                    ' This is logged as an Info entry with code 10050, not as an error. The grid's
                    ' progress option is left untouched because the export branch never starts.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Details)", False, "", "Info", 10050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                Else
                    ' Progress display is switched off for the whole batch and switched back on
                    ' only after the last format block. Each block handles its own errors, so the
                    ' restore is still reached when single formats fail.
                    GlobalVars.DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = False
                    ' Each format sits in its own Try, so a failing format is logged and the
                    ' remaining formats still run in the same fixed order.
                    If Details.CSV.Enabled Then
                        Try
                            ' All formats pass the same name, location and date settings to
                            ' CreateFileName and differ only in the extension argument. Enabling
                            ' CSV and PDF therefore yields two names built from identical inputs
                            ' except for .csv and .pdf.
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".csv", Details.DateValue)
                            ' UsePreviewExport chooses between exporting the printed layout of the
                            ' grid control through a printing-system link and exporting straight
                            ' from the column view. The same choice is made in every format block.
                            If Details.UsePreviewExport Then
                                ' The printing system, composite link and component link are
                                ' created anew for this format and disposed at End Using, so none
                                ' of them is shared between formats or kept after the export.
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    ' The link prints the control VDMMain.dvgReportResults, while
                                    ' the direct branch exports
                                    ' GlobalVars.DvgReportResultsColumnView instead.
                                    plink1.Component = VDMMain.dvgReportResults
                                    ' The composite link exports only what is in its Links
                                    ' collection, so the component link must be added before the
                                    ' export call.
                                    l.Links.Add(plink1)
                                    l.ExportToCsv(strFN, Details.CSV.Options)
                                End Using
                            Else
                                ' The direct export receives the same Details.CSV.Options object
                                ' as the preview branch.
                                GlobalVars.DvgReportResultsColumnView.ExportToCsv(strFN, Details.CSV.Options)
                            End If
                            ' FName, Attachments and the email list are updated only after the
                            ' export call returns. A failed export therefore leaves FName as it
                            ' was and adds the path nowhere.
                            Details.CSV.FName = strFN
                            ' Every exported file is added to Attachments, whether or not
                            ' IncludeInJobEmail is set.
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                ' The path is filed under the job's SSJobName, while the log
                                ' entries in this method use JobName.
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            ' Success and failure codes follow the format order. CSV logs 3043 on
                            ' success and 3001 on failure, and each later format adds one to both,
                            ' ending with XLS at 3051 and 3009.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3043, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            ' Only the exception message is logged, under the CSV failure code,
                            ' and the method moves on to the DOCX check.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3001, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' DOCX repeats the CSV steps with the .docx extension and
                    ' Details.DOCX.Options, logging 3044 on success and 3002 on failure.
                    If Details.DOCX.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".docx", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToDocx(strFN, Details.DOCX.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToDocx(strFN, Details.DOCX.Options)
                            End If
                            Details.DOCX.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3044, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3002, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' HTML repeats the same steps with the .html extension and
                    ' Details.HTML.Options, logging 3045 on success and 3003 on failure.
                    If Details.HTML.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".html", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToHtml(strFN, Details.HTML.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToHtml(strFN, Details.HTML.Options)
                            End If
                            Details.HTML.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3045, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3003, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' MHT repeats the same steps with the .mht extension and Details.MHT.Options,
                    ' logging 3046 on success and 3004 on failure.
                    If Details.MHT.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".mht", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToMht(strFN, Details.MHT.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToMht(strFN, Details.MHT.Options)
                            End If
                            Details.MHT.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3046, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3004, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' PDF repeats the same steps with the .pdf extension and Details.PDF.Options,
                    ' logging 3047 on success and 3005 on failure.
                    If Details.PDF.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".pdf", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToPdf(strFN, Details.PDF.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToPdf(strFN, Details.PDF.Options)
                            End If
                            Details.PDF.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3047, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3005, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' RTF repeats the same steps with the .rtf extension and Details.RTF.Options,
                    ' logging 3048 on success and 3006 on failure.
                    If Details.RTF.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".rtf", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToRtf(strFN, Details.RTF.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToRtf(strFN, Details.RTF.Options)
                            End If
                            Details.RTF.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3048, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3006, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' The Text settings produce a file with the .txt extension. The block logs
                    ' 3049 on success and 3007 on failure.
                    If Details.Text.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".txt", Details.DateValue)
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToText(strFN, Details.Text.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToText(strFN, Details.Text.Options)
                            End If
                            Details.Text.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3049, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3007, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' XLSX repeats the same steps with the .xlsx extension, logging 3050 on
                    ' success and 3008 on failure.
                    If Details.XLSX.Enabled Then
                        Try
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".xlsx", Details.DateValue)
                            Details.XLSX.Options.EncryptionOptions.Password = Details.XLSX.Options.EncryptionOptions.Password
                            Details.XLSX.Options.EncryptionOptions.Type = Details.XLSX.Options.EncryptionOptions.Type
                            ' Details.XLSX.Options, including its EncryptionOptions, is handed as
                            ' is to whichever export path is chosen.
                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    l.ExportToXlsx(strFN, Details.XLSX.Options)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToXlsx(strFN, Details.XLSX.Options)
                            End If
                            Details.XLSX.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3008, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If Details.XLS.Enabled Then
                        Try
                            ' XLS is the only format whose options are not passed straight from
                            ' Details. It uses the object returned by XlsOptionsForExport.
                            Dim strFN As String = CreateFileName(Details.FileName, Details.ExportLocation, Details.AddDateBefore, Details.AddDateAfter, Details.DateFormat, ".xls", Details.DateValue)
                            ' This is computed before the branch, so both export paths receive the
                            ' same object. An exception from XlsOptionsForExport is caught by this
                            ' block and logged as 3009, and no file is written.
                            Dim ProtectOptions = XlsOptionsForExport(Details.XLS)

                            If Details.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), l As New DevExpress.XtraPrintingLinks.CompositeLink(ps), plink1 As New DevExpress.XtraPrinting.PrintableComponentLink()
                                    plink1.Component = VDMMain.dvgReportResults
                                    l.Links.Add(plink1)
                                    ' Unlike the other formats, the preview path passes
                                    ' ProtectOptions rather than the format's own Options
                                    ' property.
                                    l.ExportToXls(strFN, ProtectOptions)
                                End Using
                            Else
                                GlobalVars.DvgReportResultsColumnView.ExportToXls(strFN, ProtectOptions)
                            End If
                            ' FName is stored on Details.XLS, the object given to
                            ' XlsOptionsForExport, not on ProtectOptions.
                            Details.XLS.FName = strFN
                            Attachments.Add(strFN)
                            If IncludeInJobEmail = True Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, strFN)
                            End If
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & strFN, False, "", "Info", 3051, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3009, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' Restores the progress display turned off before the format blocks. It runs
                    ' only in the export branch, so the disabled and no-data paths never change
                    ' the option.
                    GlobalVars.DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = True
                End If
            End If
        Catch ex As Exception
            ' Code 3010 marks errors caught here. Errors inside a format block are already logged
            ' with that format's code and never reach this handler.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3010, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub


End Class
