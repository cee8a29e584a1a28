' Builds a scheduled job's finished report from its saved layout, fills it with data and writes it
' to each enabled output format, then optionally prints it and turns it into an e-mail body.
' ExportFinishedReport runs its steps in a fixed order: load the layout, refresh the data, create
' the document, run the per-format exports, print, and finally build the mail message. Because of
' this order, every output comes from one generated document. Each written file is recorded in the
' format's FName, in the shared Attachments list, in FRAttachments for this report only, and in
' the job's master e-mail when IncludeInJobEmail is set. Export is a separate path that writes the
' detail grid's view to XLSX. Option Compare Text makes every = string comparison here
' case-insensitive.
Option Compare Text

Imports System.Configuration
Imports DevExpress.Export
Imports DevExpress.Utils.Drawing.Animation.Internal
Imports DevExpress.XtraGrid.Views.Base

Partial Public Class SchedulerExecution

    ''' <summary>
    ''' Returns nothing and lets no exception escape. Each format has its own Try, so a failed
    ''' format is logged and the others still run. A failure outside those blocks, such as loading
    ''' the layout, creating the document or folder, or setting up the mail, ends the method and is
    ''' logged under 3099. Success and error codes pair up per format: an odd code for success and
    ''' the next even code for its error, from 3081/3082 for CSV to 3097/3098 for XLS.
    ''' </summary>
    Private Sub ExportFinishedReport()
        Try
            If FinishedReport.Enabled Then
                ' FRAttachments is recreated on every enabled run, so it holds only this run's
                ' files. It is reset before the no-data check, so a skipped run leaves it empty
                ' rather than holding files from an earlier run.
                FRAttachments = New List(Of String)

                If NoDataNoExport Then
                    ' And evaluates both counts, and the skip happens only when both are zero; for
                    ' example, 0 detail rows with 3 summary rows still exports.
                    If GlobalVars.RunInfo.DetailCount = 0 And GlobalVars.RunInfo.SummaryCount = 0 Then
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Finished Report)", False, "", "Info", 10055, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        Return
                    End If
                End If
                Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView
                Dim Report As New DevExpress.XtraReports.UI.XtraReport
                ' The layout comes from the current view's FinishedReport setting; if loading it
                ' throws, the outer handler logs 3099 and no format is written.
                Report = ReportLayoutLoader.LoadReportXtraReport(CurrentView.FinishedReport)
                Try
                    ' The refresh depends on the job file's extension. .VDM refreshes with the
                    ' second flag False. .VDMV passes True only when the VoV option is
                    ' BuildDataSet. Any other extension makes no RefreshData call at all.
                    If System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                        RefreshData(False, False, Report, CurrentView)
                    Else
                        If System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                            If GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" Then
                                RefreshData(False, True, Report, CurrentView)
                            Else
                                RefreshData(False, False, Report, CurrentView)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A refresh failure is logged under 9017 but not rethrown, so the document is
                    ' still created and exported with whatever data the report then holds.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 9017, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                End Try
                ' CreateDocument builds the pages once here, and the ExportTo calls, Print and
                ' ExportToMail below all work from this document, so every output shows the same
                ' content.
                Report.CreateDocument()
                ' The folder is created before any format runs; if creating it fails, the outer
                ' handler takes over and no format is exported.
                If Not System.IO.Directory.Exists(FinishedReport.ExportLocation) Then System.IO.Directory.CreateDirectory(FinishedReport.ExportLocation)

                If FinishedReport.CSV.Enabled Then
                    Try
                        ' Every format passes the same name, location and date settings to
                        ' CreateFileName and changes only the extension, so the enabled outputs
                        ' share one base name.
                        Dim UserProvidedFileName As String = CreateFileName(Me.FinishedReport.FileName, FinishedReport.ExportLocation, Me.FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, Me.FinishedReport.DateFormat, ".csv", FinishedReport.DateValue)
                        ' For a web export the stored per-format options are ignored and the
                        ' library defaults are used; every format below repeats this split.
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToCsv(UserProvidedFileName, FinishedReport.CSV.Options)
                        Else
                            Report.ExportToCsv(UserProvidedFileName)
                        End If
                        ' FName is set only after the export call returns, so a format whose
                        ' export throws keeps its earlier FName and is added to no list.
                        FinishedReport.CSV.FName = UserProvidedFileName
                        ' Attachments is never reset here and gathers files across steps, so it
                        ' must already exist before this method runs. If it is Nothing, the file
                        ' is still written and FName is set, but the error is logged under this
                        ' format's error code.
                        Attachments.Add(UserProvidedFileName)
                        ' FRAttachments gathers only this report's files, while Attachments may
                        ' also hold files from other steps.
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            ' Also registers the file with the job-wide master e-mail under the
                            ' job's SSJobName.
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3081, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        ' The file may already be on disk when this is logged, for instance when
                        ' the export succeeded but adding it to a list failed.
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3082, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' DOCX, HTML, MHT, PDF, RTF and Text follow the CSV pattern exactly; only the
                ' extension, export call, options and log codes change.
                If FinishedReport.DOCX.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".docx", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToDocx(UserProvidedFileName, FinishedReport.DOCX.Options)
                        Else
                            Report.ExportToDocx(UserProvidedFileName)
                        End If
                        FinishedReport.DOCX.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3083, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3084, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.HTML.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".html", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToHtml(UserProvidedFileName, FinishedReport.HTML.Options)
                        Else
                            Report.ExportToHtml(UserProvidedFileName)
                        End If
                        FinishedReport.HTML.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3085, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3086, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.MHT.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".mht", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToMht(UserProvidedFileName, FinishedReport.MHT.Options)
                        Else
                            Report.ExportToMht(UserProvidedFileName)
                        End If
                        FinishedReport.MHT.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3087, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3088, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.PDF.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".pdf", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToPdf(UserProvidedFileName, FinishedReport.PDF.Options)
                        Else
                            Report.ExportToPdf(UserProvidedFileName)
                        End If
                        FinishedReport.PDF.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3089, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3090, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.RTF.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".rtf", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToRtf(UserProvidedFileName, FinishedReport.RTF.Options)
                        Else
                            Report.ExportToRtf(UserProvidedFileName)
                        End If
                        FinishedReport.RTF.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3091, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3092, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.Text.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".txt", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToText(UserProvidedFileName, FinishedReport.Text.Options)
                        Else
                            Report.ExportToText(UserProvidedFileName)
                        End If
                        FinishedReport.Text.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3093, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3094, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.XLSX.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, FinishedReport.AddDateBefore, FinishedReport.AddDateAfter, FinishedReport.DateFormat, ".xlsx", FinishedReport.DateValue)
                        ' Unlike the other formats, XLSX adjusts its stored options before
                        ' exporting. ExportType is forced to WYSIWYG whatever was saved, so the
                        ' sheet follows the report's printed layout rather than a data-aware
                        ' export.
                        Dim xlsxOptions As DevExpress.XtraPrinting.XlsxExportOptionsEx = FinishedReport.XLSX.Options
                        With xlsxOptions
                            .EncryptionOptions.Password = FinishedReport.XLSX.Options.EncryptionOptions.Password
                            .EncryptionOptions.Type = FinishedReport.XLSX.Options.EncryptionOptions.Type
                            .ExportType = DevExpress.Export.ExportType.WYSIWYG
                        End With
                        ' The adjusted options are used only outside a web export; the web path
                        ' again uses the library defaults.
                        If Not GlobalVars.RunInfo.WebExport Then
                            Report.ExportToXlsx(UserProvidedFileName, xlsxOptions)
                        Else
                            Report.ExportToXlsx(UserProvidedFileName)
                        End If
                        FinishedReport.XLSX.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3095, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3096, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.XLS.Enabled Then
                    Try
                        Dim UserProvidedFileName As String = CreateFileName(FinishedReport.FileName, FinishedReport.ExportLocation, Me.FinishedReport.AddDateBefore, Me.FinishedReport.AddDateAfter, Me.FinishedReport.DateFormat, ".xls", FinishedReport.DateValue)
                        If Not GlobalVars.RunInfo.WebExport Then
                            ' XLS options are built by XlsOptionsForExport from the format's
                            ' settings, and only on the path that uses them.
                            Dim xlsOptions As DevExpress.XtraPrinting.XlsExportOptions = XlsOptionsForExport(FinishedReport.XLS)
                            Report.ExportToXls(UserProvidedFileName, xlsOptions)
                        Else
                            Report.ExportToXls(UserProvidedFileName)
                        End If
                        FinishedReport.XLS.FName = UserProvidedFileName
                        Attachments.Add(UserProvidedFileName)
                        FRAttachments.Add(UserProvidedFileName)
                        If Me.IncludeInJobEmail Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, UserProvidedFileName)
                        End If
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & UserProvidedFileName, False, "", "Info", 3097, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3098, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                If FinishedReport.EnablePrint Then
                    Try
                        ' Both dialogs are switched off so an unattended run is not held up by a
                        ' margins warning or a print progress window.
                        Report.PrintingSystem.ShowMarginsWarning = False
                        Report.PrintingSystem.ShowPrintStatusDialog = False
                        ' Printing runs after all file exports and goes to the configured printer.
                        ' A print failure is logged under 6091 and leaves the exported files and
                        ' lists as they are.
                        Report.Print(FinishedReport.Printer)
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 6091, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If
                If Me.EmbedFR Then
                    ' Test safe addressing in case no email is configured
                    ' which it shouldn't ever get here since the form sheet
                    ' won't enabled embed SQL data until an email profile
                    ' with a valid email is selected but leave it for now.
                    AttachmentsEmail = VDMMain.GetEmailProfile(Me.EmailAttachmentsProfile)
                    ' The MailAddress constructor throws if From is not a usable address. That
                    ' skips the mail setup, and the outer handler logs it under 3099.
                    Dim frm As New System.Net.Mail.MailAddress(AttachmentsEmail.From)
                    ' ExportToMail turns the generated document into a mail message with the
                    ' report as its body. The recipient and the placeholder subject "Test" are
                    ' cleared on the next lines, so m_FREmail keeps the report body with no
                    ' addressing.
                    Me.m_FREmail = Report.ExportToMail(AttachmentsEmail.From, AttachmentsEmail.Recipient, "Test")
                    m_FREmail.To.Clear()
                    m_FREmail.Subject = ""
                End If
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3099, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the detail grid's view to XLSX only when both the details export and its XLSX format
    ''' are enabled. Any failure is passed to the caller. The file is not added to any
    ''' attachment list or to the job e-mail.
    ''' </summary>
    Public Sub Export(TemplateOption As String)
        Try
            If Me.Details.Enabled AndAlso Me.Details.XLSX.Enabled Then
                ' The file name is built from the Details settings, not from FinishedReport.
                ' Unlike ExportFinishedReport, this path does not create ExportLocation first.
                GlobalVars.DvgReportResultsColumnView.ExportToXlsx(CreateFileName(Me.Details.FileName, Me.Details.ExportLocation, Me.Details.AddDateBefore, Me.Details.AddDateAfter, Me.Details.DateFormat, ".xlsx", Me.Details.DateValue), Me.Details.XLSX.Options)
            End If
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace, so
            ' the caller sees where the export failed.
            Throw
        End Try
    End Sub
End Class
