' Exports the job's chart control to every enabled file format (DOCX, HTML, MHT, PDF, image, XLSX,
' XLS) through one printing link built over VDMMain.ChartControl1. Each format follows the same
' path. It builds a file name with CreateFileName, exports, stores the name on that format's
' settings, adds the file to Attachments, and optionally registers it with the job's master email.
' It then writes an info log entry. A failure in one format is logged with its own error code and
' does not stop the formats after it. The whole export is skipped when the chart is disabled, or
' when NoDataNoExport is set and the run returned no detail rows.
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Printing
Imports DevExpress.XtraPivotGrid.ViewInfo
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Export.Pdf
Imports DevExpress.XtraRichEdit.Export

Partial Public Class SchedulerExecution



    ''' <summary>
    ''' Runs every enabled chart export in a fixed order: DOCX, HTML, MHT, PDF, image, XLSX, then
    ''' XLS. Results reach the rest of the job only through the FName properties, Attachments and
    ''' the master email list.
    ''' </summary>
    Private Sub ExportChart()
        Try
            If Chart.Enabled = True Then
                ' Returns before any printing objects exist, so there is nothing to dispose on
                ' this path. The no-data rule applies only when both conditions hold. With
                ' NoDataNoExport False, a run with zero detail rows still exports.
                If (NoDataNoExport = True) AndAlso (GlobalVars.RunInfo.DetailCount = 0) Then
                    WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Chart)", False, , "Info", 10053, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Return
                End If

                'set up printing system
                Dim ps As New PrintingSystem()

                ' One link serves all formats, so every file is rendered from the same chart
                ' component in landscape orientation.
                Dim compositeLink1 As New PrintableComponentLink(ps) With {.Component = VDMMain.ChartControl1, .Landscape = True}

                ' The size mode is set on the shared chart control itself, not on a copy. It
                ' therefore stays Stretch on VDMMain.ChartControl1 after this method returns.
                VDMMain.ChartControl1.OptionsPrint.SizeMode = PrintSizeMode.Stretch


                If Chart.DOCX.Enabled = True Then
                    ' Each format has its own Try so that an exception here is only logged and the
                    ' later formats still run. The info and error codes step by one per format.
                    ' For example, DOCX uses 3070 and 3031, and XLS uses 3076 and 3037.
                    Try
                        ' Every format calls CreateFileName with the same name, location and date
                        ' arguments. Only the extension passed in differs.
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".docx", Chart.DateValue)
                        compositeLink1.ExportToDocx(sOutputfile, Chart.DOCX.Options)
                        ' FName, the attachment and the email entry are updated only after the
                        ' export call returns. If the export throws, none of them is touched for
                        ' this format.
                        Chart.DOCX.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        ' Files go to Attachments in every case. They are added to the master
                        ' email list, keyed by the job's SSJobName, only when IncludeInJobEmail is
                        ' True.
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3070, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3031, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    End Try

                End If

                If Chart.HTML.Enabled = True Then
                    Try
                        ' Same sequence as DOCX, with the .html extension and codes 3071 and 3032.
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".html", Chart.DateValue)
                        compositeLink1.ExportToHtml(sOutputfile, Chart.HTML.Options)
                        Chart.HTML.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3071, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3032, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    End Try

                End If

                If Chart.MHT.Enabled = True Then
                    Try
                        ' Same sequence, with the .mht extension and codes 3072 and 3033.
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".mht", Chart.DateValue)
                        compositeLink1.ExportToMht(sOutputfile, Chart.MHT.Options)
                        Chart.MHT.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3072, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3033, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    End Try

                End If

                If Chart.PDF.Enabled = True Then
                    Try
                        ' Same sequence, with the .pdf extension and codes 3073 and 3034.
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".pdf", Chart.DateValue)
                        compositeLink1.ExportToPdf(sOutputfile, Chart.PDF.Options)
                        Chart.PDF.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3073, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3034, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    End Try

                End If

                If Chart.Image.Enabled = True Then
                    Try
                        ' The extension comes from the configured image format's ToString rather
                        ' than a fixed string. For example, a PNG format yields ".Png" with that
                        ' casing. Changing the image format therefore changes the file extension
                        ' too.
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, "." + Chart.Image.Options.Format.ToString, Chart.DateValue)
                        compositeLink1.ExportToImage(sOutputfile, Chart.Image.Options)
                        Chart.Image.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3074, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3035, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                    End Try

                End If

                If Chart.XLSX.Enabled = True Then
                    Try
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".xlsx", Chart.DateValue)
                        Dim Options As XlsxExportOptionsEx = Chart.XLSX.Options

                        ' The encryption password and type are read from Chart.XLSX.Options and
                        ' written to the Options local before export.
                        Options.EncryptionOptions.Password = Chart.XLSX.Options.EncryptionOptions.Password
                        Options.EncryptionOptions.Type = Chart.XLSX.Options.EncryptionOptions.Type
                        ' Forces the WYSIWYG export type, so the workbook follows the printed
                        ' layout of the chart whatever type the stored settings hold.
                        Options.ExportType = DevExpress.Export.ExportType.WYSIWYG

                        compositeLink1.ExportToXlsx(sOutputfile, Options)
                        Chart.XLSX.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3075, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3036, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                    End Try

                End If

                If Chart.XLS.Enabled = True Then
                    Try
                        Dim sOutputfile As String = CreateFileName(Chart.FileName, Chart.ExportLocation, Chart.AddDateBefore, Chart.AddDateAfter, Chart.DateFormat, ".xls", Chart.DateValue)
                        ' The XLS options come from XlsOptionsForExport, which receives the whole
                        ' XLS settings object, rather than being read directly from
                        ' Chart.XLS.Options as the other formats do.
                        Dim options = XlsOptionsForExport(Chart.XLS)

                        compositeLink1.ExportToXls(sOutputfile, options)
                        Chart.XLS.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail = True Then
                            GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)
                        End If
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " + sOutputfile, False, , "Info", 3076, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    Catch ex As Exception
                        WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3037, AppConnections.ReturnConnection(AppConnections.SelectedConnection))

                    End Try

                End If
                ' Disposal comes after all format blocks. Because per-format exceptions are caught
                ' inside their own blocks, a failed format does not skip this step.
                compositeLink1.Dispose()
                ps.Dispose()

            End If  ' If Chart.Enabled = True Then

        Catch ex As Exception
            ' Catches failures outside the per-format blocks, such as building the printing system
            ' or the link, and logs them under code 3038.
            WriteLog(ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, , "Error", 3038, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub

End Class
