' Exports a finished scheduled report to each enabled file format, and can also print it and build
' a mail message from it. ExportReportToFile rebuilds an XtraReport from the text lines returned
' by RepEx.ReturnView by way of a temporary file. It then refreshes the report's data according to
' the VovFile extension, renders the pages with CreateDocument, and runs one block per enabled
' format. Each format block builds its own file name with CreateFileName, stores it in that
' format's FName, adds it to FailedExports and, when HasMaster is set, to the master mail list,
' and logs the result with its own code. A failure inside one format block is logged and the
' remaining formats still run, while errors outside those blocks go to the outer handler.
Option Compare Text

Imports System.IO

Imports CrystalDecisions.CrystalReports.Engine
Imports DevExpress.DataAccess.Sql
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraRichEdit.Layout.Engine
Imports VDM.VDMLicensingService
Namespace VDM
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Works only through class-level state such as RepEx, ExportSettings, CurrentJob, VovFile,
    ''' HasMaster, IsEmailProfile and ProfileName, and returns nothing. Results are reported through
    ''' the log, the FName fields, FailedExports, RepEx.AddMasterEmailFile and the em and messaged
    ''' fields.
    ''' </summary>
    Private Sub ExportReportToFile()

        Try
            If ExportSettings.Enabled Then
                ' Counted on every run with exporting enabled, before the no-data check, so
                ' SchedulerFinishedReport also includes reports that are then skipped.
                VDMUsage.SchedulerFinishedReport += 1
                ' Export is skipped only when the option is on and both counts are zero. For
                ' example, DetailCount 0 and SummaryCount 3 still exports. And evaluates both
                ' counts, unlike AndAlso.
                If DontExportNoDataReports AndAlso (RepEx.DetailCount = 0 And RepEx.SummaryCount = 0) Then
                    VDMUsage.SchedulerNoDataNoExport += 1
                    ' Logged with code 10055. No file, print or mail is produced for this run.
                    WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219530), False, "", gLanguage.Words(12980), 10055, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                Else
                    Dim rptView As ViewInfo
                    ' rptView.FinishedReport holds the report layout as a list of text lines,
                    ' which are written out to a file below.
                    rptView = RepEx.ReturnView()
                    ' Set before the layout is deserialized. It is a process-wide DevExpress
                    ' setting, so it stays changed for any later report loads.
                    DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.ReportLoadingRestrictionLevel = 0

                    Dim rwcount As Integer = 0
                    ' The path includes CurrentJob, so each job gets its own temporary file name.
                    ' The same expression is rebuilt for Kill below, so the two must stay
                    ' identical or the file is left behind.
                    Dim swF As New StreamWriter(Application.AppData & gLanguage.Words(28570) & CurrentJob & gLanguage.Words(96570))
                    ' Each entry is written with WriteLine, so every line ends with a line break.
                    ' An empty FinishedReport produces an empty file.
                    For rwcount = 0 To rptView.FinishedReport.Count - 1
                        swF.WriteLine(rptView.FinishedReport.Item(rwcount))
                    Next
                    ' The writer must be closed before deserializing so its buffered text reaches
                    ' the file and the file is released.
                    swF.Close()
                    Dim GReport As New XtraReport
                    ' GReport is filled by DeserializeReportFromFile, which is run inside
                    ' DeserializationSettings.InvokeTrusted so that the library permits
                    ' deserializing the layout.
                    DeserializationSettings.InvokeTrusted(Sub() DeserializeReportFromFile(GReport))
                    ' If deleting the temporary file throws, control jumps to the outer handler
                    ' and none of the formats are exported for this job.
                    Kill(Application.AppData & gLanguage.Words(28570) & CurrentJob & gLanguage.Words(96570))
                    Try
                        ' The refresh mode is chosen from the VovFile extension, and under Option
                        ' Compare Text these string comparisons ignore case. The second
                        ' RefreshData argument is True only for the second extension combined with
                        ' the matching VoVOption. A file with neither extension skips RefreshData
                        ' entirely.
                        If IO.Path.GetExtension(VovFile).ToUpper = gLanguage.Words(34148) Then
                            RefreshData(False, False, GReport, rptView)
                        ElseIf IO.Path.GetExtension(VovFile).ToUpper = gLanguage.Words(83557) Then
                            If RepEx.VoV.VoVOption = gLanguage.Words(28691) Then
                                RefreshData(False, True, GReport, rptView)
                            Else
                                RefreshData(False, False, GReport, rptView)
                            End If
                        End If
                    Catch ex As Exception
                        ' A refresh failure is logged with code 9017 but does not stop the export.
                        ' The report then goes out with whatever data it holds after
                        ' deserialization.
                        WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 9017, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                    End Try

                    ' Renders the pages once, before any export, print or mail step below uses
                    ' GReport.
                    GReport.CreateDocument()
                    ' CreateDirectory also creates any missing parent folders. If it throws, the
                    ' outer handler logs code 3099 and no format is written.
                    If Not Directory.Exists(ExportSettings.ExportLocation) Then
                        Dim sdir As DirectoryInfo = Directory.CreateDirectory(ExportSettings.ExportLocation)
                    End If


                    If ExportSettings.CSV.Enabled Then
                        Try
                            ' CreateFileName receives the base name, folder and date options plus
                            ' a per-format text argument. All formats share
                            ' ExportSettings.DateValue, so their names differ only through that
                            ' argument.
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219306), ExportSettings.DateValue)
                            ' When WebExport is set, the stored CsvExportOptions are not used and
                            ' Nothing is passed instead. Every format block follows this same
                            ' switch.
                            If Not RepEx.WebExport Then
                                GReport.ExportToCsv(FileName, CType(ExportSettings.CSV.Options, CsvExportOptions))
                            Else
                                GReport.ExportToCsv(FileName, Nothing)
                            End If
                            ' FName is assigned only after the export call returns, so it names a
                            ' file that was actually written. If the export throws, FName keeps
                            ' its earlier value.
                            ExportSettings.CSV.FName = FileName
                            ' In every format block, FailedExports, the master mail list and the
                            ' success log are updated only when the export call did not throw.
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            ' Log codes come in pairs per format, odd for success and even for
                            ' failure. They run from CSV 3081/3082 through DOCX, HTML, MHT, PDF,
                            ' RTF and Text to XLSX 3095/3096 and XLS 3097/3098, so one code
                            ' identifies both the format and the outcome.
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3081, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            ' The failure is logged and control continues with the next format
                            ' check, so one bad format does not block the others.
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3082, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.DOCX.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219315), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' The stored options are cast to DocxExportOptions. If the cast is
                                ' invalid, the exception lands in this block's handler and is
                                ' logged with code 3084.
                                GReport.ExportToDocx(FileName, CType(ExportSettings.DOCX.Options, DocxExportOptions))
                            Else
                                GReport.ExportToDocx(FileName, Nothing)
                            End If
                            ExportSettings.DOCX.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3083, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3084, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.HTML.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219326), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' Same pattern as CSV with HtmlExportOptions. Success is logged as
                                ' 3085 and failure as 3086.
                                GReport.ExportToHtml(FileName, CType(ExportSettings.HTML.Options, HtmlExportOptions))
                            Else
                                GReport.ExportToHtml(FileName, Nothing)
                            End If
                            ExportSettings.HTML.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3085, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3086, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.MHT.Enabled Then

                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219337), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' MHT output uses MhtExportOptions from the stored settings unless
                                ' WebExport is set.
                                GReport.ExportToMht(FileName, CType(ExportSettings.MHT.Options, MhtExportOptions))
                            Else
                                GReport.ExportToMht(FileName, Nothing)
                            End If
                            ExportSettings.MHT.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3087, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3088, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.PDF.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219346), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' PDF export has its own per-format name argument, so it does not
                                ' overwrite the other formats' files in the same folder.
                                GReport.ExportToPdf(FileName, CType(ExportSettings.PDF.Options, PdfExportOptions))
                            Else
                                GReport.ExportToPdf(FileName, Nothing)
                            End If
                            ExportSettings.PDF.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3089, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3090, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.RTF.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219355), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' RTF output follows the shared pattern, with codes 3091 and 3092.
                                GReport.ExportToRtf(FileName, CType(ExportSettings.RTF.Options, RtfExportOptions))
                            Else
                                GReport.ExportToRtf(FileName, Nothing)
                            End If
                            ExportSettings.RTF.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3091, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3092, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.Text.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(83830), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' The Text format is the only one whose name argument comes from a
                                ' word index outside the 2193xx/2192xx group used by the others.
                                GReport.ExportToText(FileName, CType(ExportSettings.Text.Options, TextExportOptions))
                            Else
                                GReport.ExportToText(FileName, Nothing)
                            End If
                            ExportSettings.Text.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3093, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3094, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.XLSX.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219209), ExportSettings.DateValue)
                            ' The XLSX options are prepared before the WebExport check, so this
                            ' setup runs even when Nothing is passed to the export.
                            Dim xOptions As XlsxExportOptionsEx = ExportSettings.XLSX.Options
                            xOptions.EncryptionOptions.Password = ExportSettings.XLSX.Options.EncryptionOptions.Password
                            xOptions.EncryptionOptions.Type = ExportSettings.XLSX.Options.EncryptionOptions.Type
                            ' Forces WYSIWYG export, so the sheet follows the page layout rendered
                            ' by CreateDocument rather than a data-only layout.
                            xOptions.ExportType = DevExpress.Export.ExportType.WYSIWYG
                            If Not RepEx.WebExport Then
                                ' The cast to XlsxExportOptions works because XlsxExportOptionsEx
                                ' derives from XlsxExportOptions in DevExpress.
                                GReport.ExportToXlsx(FileName, CType(xOptions, XlsxExportOptions))
                            Else
                                GReport.ExportToXlsx(FileName, Nothing)
                            End If
                            ExportSettings.XLSX.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3095, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3096, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    If ExportSettings.XLS.Enabled Then
                        Try
                            Dim FileName As String = CreateFileName(ExportSettings.FileName, ExportSettings.ExportLocation, ExportSettings.AddDateBefore, ExportSettings.AddDateAfter, ExportSettings.DateFormat, gLanguage.Words(219364), ExportSettings.DateValue)
                            If Not RepEx.WebExport Then
                                ' Unlike the XLSX block, the options here are prepared only when
                                ' WebExport is off.
                                Dim xOptions As XlsExportOptions = ExportSettings.XLS.Options
                                xOptions.EncryptionOptions.Password = ExportSettings.XLS.Options.EncryptionOptions.Password
                                xOptions.EncryptionOptions.Type = ExportSettings.XLS.Options.EncryptionOptions.Type
                                GReport.ExportToXls(FileName, xOptions)

                            Else
                                GReport.ExportToXls(FileName, Nothing)
                            End If
                            ExportSettings.XLS.FName = FileName
                            FailedExports.Add(FileName)
                            If HasMaster Then RepEx.AddMasterEmailFile(RepEx.SchedulerJob.Job.SSJobName, FileName)
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, gLanguage.Words(219220) & FileName, False, "", gLanguage.Words(12980), 3097, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3098, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If
                    ' Printing runs after all file exports. A print failure is logged with code
                    ' 6091 and does not affect the files already written.
                    If ExportSettings.EnablePrint Then
                        Try
                            ' Both dialogs are switched off so that Print sends the job straight
                            ' to ExportSettings.Printer without waiting on a margin warning or a
                            ' status window.
                            GReport.PrintingSystem.ShowMarginsWarning = False
                            GReport.PrintingSystem.ShowPrintStatusDialog = False
                            GReport.Print(ExportSettings.Printer)
                        Catch ex As Exception
                            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 6091, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                        End Try

                    End If

                    If IsEmailProfile Then
                        ' em and messaged are class-level fields, so the profile and the built
                        ' message are still available after this method returns.
                        em = VDMMain.GetEmailProfile(ProfileName)
                        ' The MailAddress constructor throws a FormatException for a malformed
                        ' em.From. That sends control to the outer handler, which logs code 3099.
                        Dim oFrom As New System.Net.Mail.MailAddress(em.From)
                        ' ExportToMail builds a MailMessage from the already rendered report,
                        ' using em.From and em.Recipient.
                        messaged = GReport.ExportToMail(em.From, em.Recipient, gLanguage.Words(219601))
                        ' The recipients and subject are cleared straight away, so messaged leaves
                        ' this method with no To addresses and an empty subject. The sender and
                        ' report content from ExportToMail remain.
                        messaged.To.Clear()
                        messaged.Subject = ""

                    End If
                End If
            End If
        Catch ex As Exception
            ' Catches everything outside the per-format and print handlers, including the
            ' temporary file, deserialization, CreateDocument, directory creation and mail setup.
            ' It logs code 3099, and the method then returns normally.
            WriteToLogFile(CurrentJob, RepEx.SchedulerJob.Job.JobName, ex.Message, False, "", gLanguage.Words(1749), 3099, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

        End Try


    End Sub
End Class
End Namespace
