' Exports the current report results grid to each file format the scheduler has switched on, after
' checking whether a scheduled alert returned any detail rows. Every enabled format runs the same
' steps in turn: build a file name, then write the file, either through a throwaway print preview
' composite or straight from the grid view. It then records the name for that format, queues it
' for later deletion, optionally attaches it to the master email, and logs an audit entry. Each
' format has its own error handler and its own pair of audit codes, so one failed export does not
' stop the others. DisposePreviewLinks releases the preview objects each time they are built.
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrintingLinks

Namespace VDM
Partial Public Class SchedulerExecution

    ''' <summary>
    ''' Exports whatever the grid currently shows and logs under
    ''' oVDMAlerts.SchedulerJob.Job.JobName, so both must already hold the job's data. It writes
    ''' state back to the per-format FName fields, oExportFileDelete and the master email list.
    ''' </summary>
    Private Sub SearchAlertsForScheduleAndSend()
        Try
            ' When scheduled export is switched off nothing happens at all: no usage counter, no
            ' audit entry and no files.
            If oExportScheduler.Enabled = True Then
                '*** Search and Run Alert(s) ASSOCIATED to a SCHEDULECODE.
                ' If there are no details in the results then do not run the snapshot.
                oVDMUsage.SchedulerDetails += 1
                ' The SchedulerDetails counter above is bumped on every enabled run, before this
                ' check. Exports are skipped only when both conditions hold. With
                ' blnHasScheduleCodeRetval True and DetailCount 0 the run is logged as no data.
                ' With the flag False, the exports below still run even when DetailCount is 0,
                ' producing files from whatever the grid holds.
                If blnHasScheduleCodeRetval = True AndAlso oVDMAlerts.DetailCount = 0 Then
                    ' The no-data path writes no files and leaves the grid's progress option
                    ' untouched; it only counts the skip and records audit code 10050.
                    oVDMUsage.SchedulerNoDataNoExport += 1
                    ' Handle the no data exports here.
                    LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm27, False, "", My.Resources.vdm22, 10050, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                Else
                    ' The export progress display is turned off while the files are written and
                    ' turned back on after the last format. Since each format catches its own
                    ' errors, a failed export still reaches that restore.
                    DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = False
                    ' Formats run in a fixed order: CSV, DOCX, HTML, MHT, PDF, RTF, Text, XLSX,
                    ' then XLS. Each is independent, so any subset may be enabled; with none
                    ' enabled, only the progress option toggles.
                    If oExportScheduler.CSV.Enabled = True Then
                        ' Each format has its own Try, so an error in naming, exporting or logging
                        ' one format is confined to that format.
                        Try
                            ' The sixth argument is the only one that differs between formats.
                            ' Every file is named from the same base name, location and date
                            ' settings, and each format passes the same DateValue.
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm28, oExportScheduler.DateValue)

                            ' UsePreviewExport chooses between two paths: wrapping the grid in a
                            ' print link and exporting the rendered document, or letting the grid
                            ' view export its data directly.
                            If oExportScheduler.UsePreviewExport = True Then

                                ' A fresh PrintingSystem and composite link are built for each
                                ' format on each run, so nothing from an earlier export's document
                                ' is carried over. They are released in the Finally below.
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                ' PrintableComponentLink is the link type that prints a printable
                                ' component such as a grid control.
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ' The link prints the grid control on the default VDMMain form
                                    ' instance, whereas the direct path exports through
                                    ' DvgReportResultsColumnView.
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)

                                    ' The composite renders the linked grid into its printing
                                    ' system document and writes it with the format's configured
                                    ' options.
                                    ItemComposite.ExportToCsv(sExportFileName, oExportScheduler.CSV.Options)
                                Finally
                                    ' Finally disposes the links and their printing system even if
                                    ' the export throws. The exception still reaches the format's
                                    ' Catch afterwards.
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                ' Direct path: the view writes its own data using the same options
                                ' object the preview path would use.
                                DvgReportResultsColumnView.ExportToCsv(sExportFileName, oExportScheduler.CSV.Options)
                            End If
                            ' Reached only when the export call returned without throwing. FName
                            ' then holds this run's path for the format, while a failed format
                            ' keeps whatever value it had before.
                            oExportScheduler.CSV.FName = sExportFileName
                            ' Every successfully written file is queued in oExportFileDelete,
                            ' whether or not it is also added to the master email.
                            oExportFileDelete.Add(sExportFileName)
                            ' bEmailMasterFile is checked separately in each format, so when it is
                            ' set, every successfully exported format is added, not just one.
                            If bEmailMasterFile = True Then
                                ' Master email files are grouped under the job's SSJobName, not
                                ' the JobName used in the audit entries.
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            ' Success is logged with the path appended to the vdm29 resource text.
                            ' Success codes run from 3043 to 3051 across the nine formats in
                            ' order.
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3043, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            ' Failure entries carry only the exception message and the format's
                            ' failure code, 3001 to 3009 in the same order. A failed format gets
                            ' no FName update, delete entry or email attachment, and the next
                            ' format still runs.
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3001, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' DOCX follows the same steps as CSV, with audit codes 3044 for success and
                    ' 3002 for failure.
                    If oExportScheduler.DOCX.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm36, oExportScheduler.DateValue)

                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToDocx(sExportFileName, oExportScheduler.DOCX.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToDocx(sExportFileName, oExportScheduler.DOCX.Options)
                            End If

                            oExportScheduler.DOCX.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3044, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3002, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' HTML uses codes 3045 and 3003. Like every format, it is attempted even if an
                    ' earlier format failed.
                    If oExportScheduler.HTML.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm37, oExportScheduler.DateValue)
                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToHtml(sExportFileName, oExportScheduler.HTML.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToHtml(sExportFileName, oExportScheduler.HTML.Options)
                            End If

                            oExportScheduler.HTML.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3045, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3003, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' MHT uses codes 3046 and 3004, with the same preview or direct choice as the
                    ' formats above.
                    If oExportScheduler.MHT.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm38, oExportScheduler.DateValue)

                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToMht(sExportFileName, oExportScheduler.MHT.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToMht(sExportFileName, oExportScheduler.MHT.Options)
                            End If

                            oExportScheduler.MHT.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3046, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3004, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' PDF uses codes 3047 and 3005. Its options object is passed unchanged from
                    ' oExportScheduler.PDF.Options on both paths.
                    If oExportScheduler.PDF.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm39, oExportScheduler.DateValue)

                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToPdf(sExportFileName, oExportScheduler.PDF.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToPdf(sExportFileName, oExportScheduler.PDF.Options)
                            End If

                            oExportScheduler.PDF.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3047, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3005, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' RTF uses codes 3048 and 3006.
                    If oExportScheduler.RTF.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm40, oExportScheduler.DateValue)
                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToRtf(sExportFileName, oExportScheduler.RTF.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToRtf(sExportFileName, oExportScheduler.RTF.Options)
                            End If

                            oExportScheduler.RTF.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3048, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3006, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' Text uses codes 3049 and 3007, and passes vdm16 as its format-specific
                    ' argument to CreateFileName.
                    If oExportScheduler.Text.Enabled = True Then
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm16, oExportScheduler.DateValue)
                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToText(sExportFileName, oExportScheduler.Text.Options)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToText(sExportFileName, oExportScheduler.Text.Options)
                            End If

                            oExportScheduler.Text.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3049, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3007, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    '  Excel 
                    If oExportScheduler.XLSX.Enabled = True Then
                        ' XLSX uses codes 3050 and 3008.
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm41, oExportScheduler.DateValue)

                            ' XlsxExportOptionsEx is a class, so oXLSXOptions refers to the same
                            ' object held in oExportScheduler.XLSX.Options. Anything set through
                            ' it persists on the scheduler's options, and both export paths use
                            ' that one object.
                            Dim oXLSXOptions As DevExpress.XtraPrinting.XlsxExportOptionsEx = oExportScheduler.XLSX.Options
                            oXLSXOptions.EncryptionOptions.Password = oExportScheduler.XLSX.Options.EncryptionOptions.Password
                            oXLSXOptions.EncryptionOptions.Type = oExportScheduler.XLSX.Options.EncryptionOptions.Type

                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    Dim ItemReports = ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToXlsx(sExportFileName, oXLSXOptions)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToXlsx(sExportFileName, oXLSXOptions)
                            End If

                            oExportScheduler.XLSX.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3050, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3008, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' XLS 
                    If oExportScheduler.XLS.Enabled = True Then
                        ' XLS uses codes 3051 and 3009, the last pair in the sequence.
                        Try
                            Dim sExportFileName As String = CreateFileName(oExportScheduler.FileName, oExportScheduler.ExportLocation, oExportScheduler.AddDateBefore, oExportScheduler.AddDateAfter, oExportScheduler.DateFormat, My.Resources.vdm42, oExportScheduler.DateValue)

                            ' Unlike XLSX, the XLS export builds a new options object. Only the
                            ' encryption password and type are copied from the configured XLS
                            ' options; every other setting takes the library default.
                            Dim oXLSOptions As New DevExpress.XtraPrinting.XlsExportOptions
                            oXLSOptions.EncryptionOptions.Password = oExportScheduler.XLS.Options.EncryptionOptions.Password
                            oXLSOptions.EncryptionOptions.Type = oExportScheduler.XLS.Options.EncryptionOptions.Type
                            If oExportScheduler.UsePreviewExport = True Then
                                Dim ItemComposite As New CompositeLink(New PrintingSystem())
                                Dim ItemResults As New DevExpress.XtraPrinting.PrintableComponentLink
                                Try
                                    ItemResults.Component = My.Forms.VDMMain.dvgReportResults
                                    ItemComposite.Links.Add(ItemResults)
                                    ItemComposite.ExportToXls(sExportFileName, oXLSOptions)
                                Finally
                                    DisposePreviewLinks(ItemComposite, ItemResults)
                                End Try
                            Else
                                DvgReportResultsColumnView.ExportToXls(sExportFileName, oXLSOptions)
                            End If

                            oExportScheduler.XLS.FName = sExportFileName
                            oExportFileDelete.Add(sExportFileName)
                            If bEmailMasterFile = True Then
                                oVDMAlerts.AddMasterEmailFile(oVDMAlerts.SchedulerJob.Job.SSJobName, sExportFileName)
                            End If

                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, My.Resources.vdm29 + sExportFileName, False, "", My.Resources.vdm22, 3051, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        Catch ex As Exception
                            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3009, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
                        End Try
                    End If

                    ' Restores the progress display that was turned off before the first format.
                    DvgReportResultsColumnView.OptionsPrint.ShowPrintExportProgress = True
                End If
            End If
        Catch ex As Exception
            ' Catches errors raised outside the per-format handlers and logs them with code 3010.
            ' These include errors from the counters, from the no-data audit entry, or from an
            ' audit call inside a format's Catch.
            LogAuditTrail(sDBMS, oVDMAlerts.SchedulerJob.Job.JobName, ex.Message, False, "", My.Resources.vdm30, 3010, CurrentOracleConnection.ReturnConnection(CurrentOracleConnection.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Releases one preview export's objects in order: the component link, the composite, then the
    ''' PrintingSystem passed to the composite's constructor. The printing system reference is taken
    ''' first so it is still at hand once the links are disposed.
    ''' </summary>
    Private Sub DisposePreviewLinks(ByVal oComposite As CompositeLink, ByVal oResults As PrintableComponentLink)
        Dim oPrintingSystem As IDisposable = oComposite.PrintingSystem
        ' The child link is disposed before the composite that contains it.
        oResults.Dispose()
        oComposite.Dispose()
        ' The null check lets the call finish when the composite exposes no printing system.
        If oPrintingSystem IsNot Nothing Then oPrintingSystem.Dispose()
    End Sub

End Class
End Namespace
