Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Holds the pivot export settings: the enabled flag, file naming, location, date stamping, the
    ''' preview switch, and per-format options and recorded file names.
    ''' </summary>
    Private m_Pivot As ASPivot

    ''' <summary>
    ''' Exports the pivot grid pvtDetails on the main form's default instance once for each enabled
    ''' format. The grid must already hold the run's data when this is called. The formats run in a
    ''' fixed order: CSV, DOCX, HTML, MHT, PDF, RTF, Text, XLSX, XLS. Attachments and e-mail files
    ''' are added in that same order.
    ''' </summary>
    Private Sub ExportPivot()
        ' Each exported file is added to the list, the e-mail and the log only after its own
        ' export succeeds. Files that were written before a later failure stay recorded.
        Try
            ' When the pivot export is disabled, nothing is created, logged or attached.
            If m_Pivot.Enabled Then
                Dim FileName As String

                ' Export is skipped only when the flag is set and both the summary count and the
                ' detail count are zero. With one row in either count, every enabled format is
                ' exported. With the flag off, the counts are never consulted.
                If m_NoDataNoExport AndAlso (GlobalVars.RunInfo.SummaryCount = 0 And GlobalVars.RunInfo.DetailCount = 0) Then
                    ' Logged as Info with code 10052, so a skipped export does not show up as an
                    ' error.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Pivot)", False, "", "Info", 10052, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                Else
                    'Create file
                    If m_Pivot.CSV.Enabled Then
                        ' Each format has its own Try. A failure in one format is logged with that
                        ' format's error code (3021 for CSV up to 3029 for XLS), and the remaining
                        ' formats are still attempted.
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".csv", m_Pivot.DateValue)
                            ' With preview export on, the grid is rendered through a new printing
                            ' system wrapped in a composite link and written from that document.
                            ' With it off, the grid's own export method writes the file.
                            If m_Pivot.UsePreviewExport Then
                                ' A new printing system and link are built for every format, so
                                ' nothing from one format's rendering carries into the next.
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                ' The composite link holds only the pivot grid's link, so the
                                ' exported document contains the grid alone.
                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToCsv(FileName, m_Pivot.CSV.Options)
                            Else
                                VDMMain.pvtDetails.ExportToCsv(FileName, m_Pivot.CSV.Options)
                            End If
                            ' This runs only after the export call returns without an exception.
                            ' When an export fails, FName keeps whatever value it held before, and
                            ' no attachment or e-mail entry is added for that format.
                            m_Pivot.CSV.FName = FileName

                            ' m_Attachments must already exist. It only grows here, so calling
                            ' this method twice in one run adds each file again.
                            m_Attachments.Add(FileName)

                            ' The master e-mail entry is keyed by SSJobName, while the log entries
                            ' use JobName.
                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            ' Success codes run from 3061 for CSV to 3069 for XLS, one per format,
                            ' matching the 3021 to 3029 error codes.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3061, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            ' Only the exception message is logged. The method carries on with the
                            ' next enabled format.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If

                    'Create file
                    If m_Pivot.DOCX.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".docx", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToDocx(FileName, m_Pivot.DOCX.Options)
                            Else
                                VDMMain.pvtDetails.ExportToDocx(FileName, m_Pivot.DOCX.Options)
                            End If
                            m_Pivot.DOCX.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3062, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3022, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.HTML.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".html", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToHtml(FileName, m_Pivot.HTML.Options)
                            Else
                                VDMMain.pvtDetails.ExportToHtml(FileName, m_Pivot.HTML.Options)
                            End If
                            m_Pivot.HTML.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3063, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3023, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.MHT.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".mht", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToMht(FileName, m_Pivot.MHT.Options)
                            Else
                                VDMMain.pvtDetails.ExportToMht(FileName, m_Pivot.MHT.Options)
                            End If
                            m_Pivot.MHT.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3064, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3024, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.PDF.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".pdf", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToPdf(FileName, m_Pivot.PDF.Options)
                            Else
                                VDMMain.pvtDetails.ExportToPdf(FileName, m_Pivot.PDF.Options)
                            End If
                            m_Pivot.PDF.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3065, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3025, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.RTF.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".rtf", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToRtf(FileName, m_Pivot.RTF.Options)
                            Else
                                VDMMain.pvtDetails.ExportToRtf(FileName)
                            End If
                            m_Pivot.RTF.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3066, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3026, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If

                    If m_Pivot.Text.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".txt", m_Pivot.DateValue)
                            If m_Pivot.UsePreviewExport Then
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToText(FileName, m_Pivot.Text.Options)
                            Else
                                VDMMain.pvtDetails.ExportToText(FileName, m_Pivot.Text.Options)
                            End If
                            m_Pivot.Text.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3067, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3027, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.XLSX.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".xlsx", m_Pivot.DateValue)
                            m_Pivot.XLSX.Options.EncryptionOptions.Password = m_Pivot.XLSX.Options.EncryptionOptions.Password
                            m_Pivot.XLSX.Options.EncryptionOptions.Type = m_Pivot.XLSX.Options.EncryptionOptions.Type
                            ' In preview mode the XLSX export is forced to a non-raw, WYSIWYG
                            ' layout before the document is rendered.
                            If m_Pivot.UsePreviewExport Then
                                ' These two settings are written into the stored XLSX options, not
                                ' a local copy, so they stay in effect for every later export that
                                ' uses the same options object.
                                m_Pivot.XLSX.Options.RawDataMode = False
                                m_Pivot.XLSX.Options.ExportType = DevExpress.Export.ExportType.WYSIWYG
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToXlsx(FileName, m_Pivot.XLSX.Options)
                            Else
                                VDMMain.pvtDetails.ExportToXlsx(FileName, m_Pivot.XLSX.Options)
                            End If
                            m_Pivot.XLSX.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3068, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3028, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If m_Pivot.XLS.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(m_Pivot.FileName, m_Pivot.ExportLocation, m_Pivot.AddDateBefore, m_Pivot.AddDateAfter, m_Pivot.DateFormat, ".xls", m_Pivot.DateValue)
                            ' XLS is the only format whose options are passed through
                            ' XlsOptionsForExport instead of being handed over as stored. Both
                            ' export paths below then use the returned object.
                            Dim opts As DevExpress.XtraPrinting.XlsExportOptions = XlsOptionsForExport(m_Pivot.XLS)
                            If m_Pivot.UsePreviewExport Then
                                ' Raw data mode is switched off only on the preview path. The
                                ' direct grid export keeps whatever the options returned by
                                ' XlsOptionsForExport already carry.
                                opts.RawDataMode = False
                                Dim PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                    .Component = My.Forms.VDMMain.pvtDetails
                                }

                                PWComLink.Links.Add(PCLink)
                                PWComLink.ExportToXls(FileName, opts)
                            Else
                                VDMMain.pvtDetails.ExportToXls(FileName, opts)
                            End If
                            m_Pivot.XLS.FName = FileName

                            m_Attachments.Add(FileName)

                            If m_IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3069, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3029, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' This catches failures outside the per-format blocks, logged as 3030. An example is
            ' m_Pivot being Nothing, which throws on the Enabled check before any file is created.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3030, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

End Class
