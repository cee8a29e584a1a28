' Exports the scheduler's chart to every file format switched on in the chart settings. It does
' this by wrapping the main window's chart control in a landscape printing link with stretch
' sizing. When empty results are set to be skipped and the scheduler call has no detail rows, the
' method logs that and returns before creating anything. Each enabled format, in the fixed order
' DOCX, HTML, MHT, PDF, image, XLSX, XLS, gets a file name from CreateFileName and is written
' through the one shared link. The file is then added to the exported-file list, optionally
' attached to the job's master email, and logged. A failure in one format is logged on its own and
' the remaining formats still run.
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraCharts.Printing

Namespace PELLANIA
Partial Public Class SchedulerExecution

#Region " Fields - Private "
    ''' <summary>
    ''' When True, ExportChart returns without writing any file if the scheduler call reports zero
    ''' detail rows.
    ''' </summary>
    Private _skipWhenNoData As Boolean
    ''' <summary>
    ''' Receives the full path of each chart file whose export call returned without throwing. It
    ''' must already exist when ExportChart runs, or every format's Add throws and is logged as that
    ''' format's failure.
    ''' </summary>
    Private _exportedFiles As List(Of String)
    ''' <summary>
    ''' When True, each written file is also registered against the job's SSJobName for the master
    ''' email.
    ''' </summary>
    Private _addToMasterEmail As Boolean
#End Region

#Region " Methods - Friend "

    ''' <summary>
    ''' All settings are read from _chart through the With block. Every failure is turned into a
    ''' scheduler log entry, so the caller never sees an exception from here.
    ''' </summary>
    Private Sub ExportChart()
        Try
            With _chart
                ' A disabled chart is not counted, exported or logged.
                If .Enabled = True Then
                    ' The usage counter rises before the empty-data check, so skipped runs still
                    ' count as chart runs.
                    LicenseUsage.SchedulerChart += 1
                    If _skipWhenNoData = True Then
                        ' A skipped run is counted separately and logged with code 10053, and
                        ' nothing is created or disposed.
                        If _schedulercalls.DetailCount = 0 Then
                            LicenseUsage.SchedulerNoDataNoExport += 1
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219479), False, "", Language.GetText(12980), 10053, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                            Exit Sub
                        End If
                    End If
                    ' One printing system and link serve all seven formats, so the chart is
                    ' prepared once and rendered by the same link for each file.
                    Dim ps As New PrintingSystem()
                    Dim pcl As PrintableComponentLink = New PrintableComponentLink(ps) With {.Component = DirectCast(PELLANIAMain.ChartControl1, IBasePrintable), .Landscape = True}

                    ' Stretch sizing is set on the live chart control before any export, so it
                    ' applies to every format, and it stays set on the control after this method
                    ' ends.
                    PELLANIAMain.ChartControl1.OptionsPrint.SizeMode = PrintSizeMode.Stretch
                    '[20090226-1120]
                    If .DOCX.Enabled Then
                        Try
                            ' Every format passes the same name, location and date settings to
                            ' CreateFileName. Only the localized text in the sixth argument
                            ' differs between formats.
                            Dim docxFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219315), .DateValue))
                            ' PrintableComponentLink derives from LinkBase, so the TryCast yields
                            ' the same link object.
                            TryCast(pcl, LinkBase).ExportToDocx(docxFile, .DOCX.Options)
                            ' The written path is kept on the format's own settings as well as in
                            ' the shared list.
                            .DOCX.FName = docxFile
                            _exportedFiles.Add(docxFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, docxFile)
                            End If
                            ' Each format logs success with its own code (3070 for DOCX up to 3076
                            ' for XLS) and failure with a matching code (3031 up to 3037), so a
                            ' log entry identifies the format.
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + docxFile, False, "", Language.GetText(12980), 3070, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            ' Catching per format means a bad DOCX export still lets HTML, PDF and
                            ' the rest run. The failed file is neither listed nor added to the
                            ' master email.
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3031, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .HTML.Enabled Then
                        Try
                            ' Same steps as DOCX; only the name text, export call and log codes
                            ' change.
                            Dim htmlFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219326), .DateValue))
                            TryCast(pcl, LinkBase).ExportToHtml(htmlFile, .HTML.Options)
                            .HTML.FName = htmlFile
                            _exportedFiles.Add(htmlFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, htmlFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + htmlFile, False, "", Language.GetText(12980), 3071, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3032, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .MHT.Enabled Then
                        Try
                            ' MHT follows the same sequence, with codes 3072 and 3033.
                            Dim mhtFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219337), .DateValue))
                            TryCast(pcl, LinkBase).ExportToMht(mhtFile, .MHT.Options)
                            .MHT.FName = mhtFile
                            _exportedFiles.Add(mhtFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, mhtFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + mhtFile, False, "", Language.GetText(12980), 3072, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3033, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .PDF.Enabled Then
                        Try
                            ' PDF follows the same sequence, with codes 3073 and 3034.
                            Dim pdfFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219346), .DateValue))
                            TryCast(pcl, LinkBase).ExportToPdf(pdfFile, .PDF.Options)
                            .PDF.FName = pdfFile
                            _exportedFiles.Add(pdfFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, pdfFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + pdfFile, False, "", Language.GetText(12980), 3073, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3034, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .Image.Enabled Then
                        Try
                            ' The image format's enum name is appended to the localized text, so
                            ' the name passed to CreateFileName changes with the chosen format.
                            ' For example, a format of Png adds "Png".
                            Dim imageFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(16185) + .Image.Options.Format.ToString, .DateValue))
                            ' Image options come straight from the settings, with nothing
                            ' overridden.
                            TryCast(pcl, LinkBase).ExportToImage(imageFile, .Image.Options)
                            .Image.FName = imageFile
                            _exportedFiles.Add(imageFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, imageFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + imageFile, False, "", Language.GetText(12980), 3074, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3035, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .XLSX.Enabled Then
                        Try
                            Dim xlsxFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219209), .DateValue))
                            ' XlsxExportOptionsEx is a class, so o11 is the same object as the
                            ' stored XLSX options, and the changes below are made on the job's
                            ' settings themselves.
                            Dim o11 As XlsxExportOptionsEx = .XLSX.Options
                            o11.EncryptionOptions.Password = .XLSX.Options.EncryptionOptions.Password
                            o11.EncryptionOptions.Type = .XLSX.Options.EncryptionOptions.Type
                            ' WYSIWYG export is forced on every run, whatever export type the
                            ' settings held before.
                            o11.ExportType = DevExpress.Export.ExportType.WYSIWYG
                            TryCast(pcl, LinkBase).ExportToXlsx(xlsxFile, o11)
                            .XLSX.FName = xlsxFile
                            _exportedFiles.Add(xlsxFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, xlsxFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + xlsxFile, False, "", Language.GetText(12980), 3075, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3036, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    If .XLS.Enabled Then
                        Try
                            Dim xlsFile As String = CStr(CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, Language.GetText(219364), .DateValue))
                            ' The XLS options are likewise the stored object. Unlike XLSX, no
                            ' export type is forced here; only the encryption fields are assigned.
                            Dim o11 As XlsExportOptions = .XLS.Options
                            o11.EncryptionOptions.Password = .XLS.Options.EncryptionOptions.Password
                            o11.EncryptionOptions.Type = .XLS.Options.EncryptionOptions.Type
                            TryCast(pcl, LinkBase).ExportToXls(xlsFile, o11)
                            .XLS.FName = xlsFile
                            _exportedFiles.Add(xlsFile)
                            If _addToMasterEmail = True Then
                                _schedulercalls.AddMasterEmailFile(_schedulercalls.SchedulerJob.Job.SSJobName, xlsFile)
                            End If
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, Language.GetText(219220) + xlsFile, False, "", Language.GetText(12980), 3076, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        Catch ex As Exception
                            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3037, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
                        End Try
                    End If
                    ' Disposal happens only after all enabled formats have been tried. It is never
                    ' reached on the empty-data return, because nothing was created by then.
                    pcl.Dispose()
                    ps.Dispose()
                End If
            End With
        Catch ex As Exception
            ' Code 3038 marks an error outside the per-format blocks, such as one while building
            ' the link or reading the scheduler call.
            WriteSchedulerLog(SchedulerLogSource, _schedulercalls.SchedulerJob.Job.JobName, ex.Message, False, "", Language.GetText(1749), 3038, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try

    End Sub

#End Region

End Class
End Namespace
