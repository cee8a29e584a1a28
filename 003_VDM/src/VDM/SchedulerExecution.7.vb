' Exports the scheduler's summary grid to every file format enabled in SummaryExport, records each
' written path, and can queue each file as an email attachment for the job. Usage counters on
' VDMUsageLog are raised first. When cbNoDataNoExport is set and SchedulerJob.SummaryCount is
' zero, the export is skipped and a message is logged instead. Each enabled format takes the same
' path: build a name with CreateFileName, write the file, store the path in that format's FName,
' append it to SchedSumArray, attach it when cbAttachSummary is set, and log it. The file is
' written either through a temporary printing system around VDMMain.dvgSummary or directly from
' DvgSummaryView. Failures are caught per format, and an outer handler logs anything thrown
' outside those blocks.
Namespace VDM
Partial Public Class SchedulerExecution
    Inherits VDMForm
    ''' <summary>
    ''' Works entirely through shared state and takes no arguments. It reads the SummaryExport
    ''' settings and the cbNoDataNoExport and cbAttachSummary flags. It writes to SchedSumArray, the
    ''' per-format FName fields, the job's master email file list and the usage counters, so callers
    ''' read its results from that state.
    ''' </summary>
    Private Sub SendSummary()
        ' This outer guard logs anything not caught inside a format block, such as a failure while
        ' changing the grid's print options, so no exception leaves this method.
        Try

            ' When summary export is disabled, nothing is counted, written or logged.
            If SummaryExport.Enabled = True Then
                ' This counter rises on every enabled run, including runs that the no-data rule
                ' below then skips, so a skipped run raises both SchedulerSummary and
                ' SchedulerNoDataNoExport.
                VDM.VDMUsageLog.SchedulerSummary += 1
                ' AndAlso means SummaryCount is read only when cbNoDataNoExport is set. With the
                ' flag off, an empty summary is still exported in every enabled format. With the
                ' flag on, a count of 0 skips all files and a count of 3 exports them.
                If cbNoDataNoExport AndAlso SchedulerJob.SummaryCount = 0 Then
                    ' In this branch SchedSumArray and the FName fields are left untouched and no
                    ' attachment is added, so later steps see no summary files from this run.
                    VDM.VDMUsageLog.SchedulerNoDataNoExport += 1


                    'Add error to the export summary log
                    LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, "schedule.message.norecordsnoexport", False, "", "Send Summary", 10051, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                Else


                    ' Progress display is switched off before the first export so that unattended
                    ' runs writing up to nine files show no progress window for each one. It is
                    ' set back to True after the last format.
                    DvgSummaryView.OptionsPrint.ShowPrintExportProgress = False

                    'Export each selected file 
                    If SummaryExport.CSV.Enabled = True Then
                        ' Each format has its own Try, so a failure such as a locked file or a bad
                        ' path is logged for that format and the method moves on to the next
                        ' enabled format.
                        Try
                            Dim fname As String
                            ' Every format shares the same base name, folder, date placement, date
                            ' format and date value. Only the CptString argument differs between
                            ' the blocks, so that argument is what keeps the output paths of the
                            ' formats apart.
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngCSV), SummaryExport.DateValue)
                            ' UsePreviewExport picks the route. True renders the grid through a
                            ' printing system as it would print, and False lets the grid view
                            ' export itself. Every format block below makes the same choice.
                            If SummaryExport.UsePreviewExport Then
                                ' Both objects are disposed at End Using, after the file has been
                                ' written. The composite link is built on ps, so the export runs
                                ' through that printing system.
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    ' The link wraps VDMMain.dvgSummary, while the direct route
                                    ' below exports DvgSummaryView, so the two routes read
                                    ' different objects.
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    ' The stored options are cast to CsvExportOptions. If they
                                    ' hold another type, the cast throws into this format's Catch
                                    ' and no path is recorded.
                                    cl1.ExportToCsv(fname, CType(SummaryExport.CSV.Options, DevExpress.XtraPrinting.CsvExportOptions))
                                End Using
                            Else
                                ' On the direct route, the grid view writes the file itself using
                                ' the same stored options.
                                DvgSummaryView.ExportToCsv(fname, CType(SummaryExport.CSV.Options, DevExpress.XtraPrinting.CsvExportOptions))
                            End If

                            ' FName is set only after the export returns without throwing, so it
                            ' holds the latest successful CSV path. After a failure it keeps its
                            ' earlier value.
                            SummaryExport.CSV.FName = fname
                            ' SchedSumArray gains one entry per successful format, in the fixed
                            ' order CSV, DOCX, HTML, MHT, PDF, RTF, Text, XLSX, XLS.
                            SchedSumArray.Add(fname)

                            ' Attachments are registered under the job's SSJobName, while every
                            ' log entry in this method uses JobName.
                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            ' The logged text is the exporting-file prefix followed by the full
                            ' path. Each format logs its success with its own code and its failure
                            ' with a separate code.
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3052, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            ' The exception message is logged with the failure label as its
                            ' source, and execution continues with the next enabled format.
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3011, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If
                    ' DOCX repeats the CSV steps with its own naming string, DocxExportOptions and
                    ' log codes.
                    If SummaryExport.DOCX.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngDOCX), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToDocx(fname, CType(SummaryExport.DOCX.Options, DevExpress.XtraPrinting.DocxExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToDocx(fname, CType(SummaryExport.DOCX.Options, DevExpress.XtraPrinting.DocxExportOptions))
                            End If

                            SummaryExport.DOCX.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3053, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3012, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' HTML follows the same pattern, and only the naming string, options type and
                    ' log codes change.
                    If SummaryExport.HTML.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngHTML), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToHtml(fname, CType(SummaryExport.HTML.Options, DevExpress.XtraPrinting.HtmlExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToHtml(fname, CType(SummaryExport.HTML.Options, DevExpress.XtraPrinting.HtmlExportOptions))
                            End If

                            SummaryExport.HTML.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3054, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3013, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' MHT repeats the pattern with MhtExportOptions and its own log codes.
                    If SummaryExport.MHT.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngMHT), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToMht(fname, CType(SummaryExport.MHT.Options, DevExpress.XtraPrinting.MhtExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToMht(fname, CType(SummaryExport.MHT.Options, DevExpress.XtraPrinting.MhtExportOptions))
                            End If

                            SummaryExport.MHT.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3055, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3014, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' PDF repeats the pattern with PdfExportOptions and its own log codes.
                    If SummaryExport.PDF.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngPDF), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToPdf(fname, CType(SummaryExport.PDF.Options, DevExpress.XtraPrinting.PdfExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToPdf(fname, CType(SummaryExport.PDF.Options, DevExpress.XtraPrinting.PdfExportOptions))
                            End If

                            SummaryExport.PDF.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3056, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3015, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' RTF repeats the pattern with RtfExportOptions and its own log codes.
                    If SummaryExport.RTF.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngRTF), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToRtf(fname, CType(SummaryExport.RTF.Options, DevExpress.XtraPrinting.RtfExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToRtf(fname, CType(SummaryExport.RTF.Options, DevExpress.XtraPrinting.RtfExportOptions))
                            End If

                            SummaryExport.RTF.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3057, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3016, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' Plain text repeats the pattern with TextExportOptions and its own log codes.
                    If SummaryExport.Text.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngText), SummaryExport.DateValue)
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToText(fname, CType(SummaryExport.Text.Options, DevExpress.XtraPrinting.TextExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToText(fname, CType(SummaryExport.Text.Options, DevExpress.XtraPrinting.TextExportOptions))
                            End If

                            SummaryExport.Text.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3058, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3017, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' XLSX differs only in the two encryption-option lines before the export, and
                    ' everything after them matches the other formats.
                    If SummaryExport.XLSX.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngXLSX), SummaryExport.DateValue)
                            SummaryExport.XLSX.Options.EncryptionOptions.Password = SummaryExport.XLSX.Options.EncryptionOptions.Password
                            SummaryExport.XLSX.Options.EncryptionOptions.Type = SummaryExport.XLSX.Options.EncryptionOptions.Type
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    cl1.ExportToXlsx(fname, CType(SummaryExport.XLSX.Options, DevExpress.XtraPrinting.XlsxExportOptions))
                                End Using
                            Else
                                DvgSummaryView.ExportToXlsx(fname, CType(SummaryExport.XLSX.Options, DevExpress.XtraPrinting.XlsxExportOptions))
                            End If

                            SummaryExport.XLSX.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3059, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3018, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' XLS runs last, so when it succeeds its path is the final entry added to
                    ' SchedSumArray.
                    If SummaryExport.XLS.Enabled = True Then
                        Try
                            Dim fname As String
                            fname = CreateFileName(SummaryExport.FileName, SummaryExport.ExportLocation, SummaryExport.AddDateBefore, SummaryExport.AddDateAfter, SummaryExport.DateFormat, CptString(lngXLS), SummaryExport.DateValue)
                            SummaryExport.XLS.Options.EncryptionOptions.Password = SummaryExport.XLS.Options.EncryptionOptions.Password
                            SummaryExport.XLS.Options.EncryptionOptions.Type = SummaryExport.XLS.Options.EncryptionOptions.Type
                            If SummaryExport.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), cl1 As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim pl As New DevExpress.XtraPrinting.PrintableComponentLink With {.Component = VDMMain.dvgSummary}
                                    cl1.Links.Add(pl)
                                    ' Unlike the other formats, the XLS options object is passed
                                    ' without a cast on both routes.
                                    cl1.ExportToXls(fname, SummaryExport.XLS.Options)
                                End Using
                            Else
                                DvgSummaryView.ExportToXls(fname, SummaryExport.XLS.Options)
                            End If

                            SummaryExport.XLS.FName = fname
                            SchedSumArray.Add(fname)

                            If cbAttachSummary = True Then SchedulerJob.AddMasterEmailFile(SchedulerJob.SchedulerJob.Job.SSJobName, fname)

                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, CptString(lngExportingFile) & fname, False, "", "Send Summary", 3060, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        Catch ex As Exception
                            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3019, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
                        End Try
                    End If

                    ' This line runs only when exports were attempted. When export is disabled or
                    ' the no-data rule applies, the setting is never changed. Because every format
                    ' catches its own errors, a failed format export still reaches this line.
                    DvgSummaryView.OptionsPrint.ShowPrintExportProgress = True
                End If
            End If
        Catch ex As Exception
            ' This handler logs with a failure code distinct from the nine per-format codes, so an
            ' outer failure can be told apart from a single format's failure.
            LogMessage(GeneralOperationsLog, SchedulerJob.SchedulerJob.Job.JobName, ex.Message, False, "", CptString(lngFailure), 3020, VDBStats.ReturnConnection(VDBStats.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
