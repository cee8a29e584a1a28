' Exports the pivot grid on the main form to every file format that Pivot enables, checking them
' in a fixed order from CSV through XLS. It skips all output when NoDataNoExport is set and the
' run has neither summary nor detail rows. Each format exports either straight from the pivot
' control or, when UsePreviewExport is set, through a temporary printing system and composite link
' that wrap the same control. A written file's path is stored on that format's settings, added to
' Attachments, optionally registered for the master job email, and logged. A failure in one format
' is logged under that format's own code and does not stop the later formats.
Partial Public Class SchedulerExecution

    ''' <summary>
    ''' It takes no arguments and returns nothing, reading all inputs from class members and
    ''' GlobalVars and reporting only through WriteLog, so a caller learns which formats succeeded
    ''' from the FName values and Attachments afterwards.
    ''' </summary>
    Private Sub ExportPivot()
        Try
            ' When Pivot.Enabled is False nothing is written, logged or attached, since every
            ' format flag below is read only inside this branch.
            If Pivot.Enabled Then
                ' One variable serves every format block, and each block assigns it from
                ' CreateFileName before using it, so a path never carries from one format into the
                ' next.
                Dim FileName As String

                ' The skip needs both counts to be zero. With SummaryCount 0 and DetailCount 5 the
                ' exports go ahead, and with both counts 0 but NoDataNoExport False they also go
                ' ahead and write files from an empty grid.
                If NoDataNoExport AndAlso (GlobalVars.RunInfo.SummaryCount = 0 And GlobalVars.RunInfo.DetailCount = 0) Then
                    ' This info entry with code 10052 is the only record of the skip, and
                    ' Attachments and every FName stay as they were.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Pivot)", False, "", "Info", 10052, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                Else
                    'Create file
                    If Pivot.CSV.Enabled Then
                        ' Each format has its own Try, so a CSV failure is logged under its own
                        ' code and the DOCX block and the later ones still run.
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".csv", Pivot.DateValue)
                            ' Preview export renders the pivot control through the printing
                            ' system, while the other branch calls the control's own export
                            ' method. Both branches write the same control, reached through the
                            ' main form's default instance.
                            If Pivot.UsePreviewExport Then
                                ' The printing system and the composite link are disposed when the
                                ' Using block ends, after the export call has returned, so every
                                ' format that uses preview export builds a new pair.
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    ' The component link wraps the pivot control so the composite
                                    ' link can render it as a printable document.
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    ' This is the composite link's only child, so the exported
                                    ' document contains only the pivot grid.
                                    PWComLink.Links.Add(PCLink)
                                    ' The export goes straight from the composite link to the
                                    ' file, and no preview window is shown here.
                                    PWComLink.ExportToCsv(FileName, Pivot.CSV.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToCsv(FileName, Pivot.CSV.Options)
                            End If
                            ' FName is set only after the export call returns without throwing. If
                            ' the export throws, control jumps to the Catch and FName keeps its
                            ' earlier value.
                            Pivot.CSV.FName = FileName

                            ' Attachments must already exist. It only grows here, so calling
                            ' this method twice in one run adds each file again.
                            Attachments.Add(FileName)

                            ' Registration with the master email happens once per written file. It
                            ' is keyed by SSJobName, while the log entries use JobName.
                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            ' Success codes run from 3061 to 3069 in format order, CSV through
                            ' XLS, and the matching error codes run from 3021 to 3029, so each log
                            ' entry identifies its format.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3061, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            ' Only the message text is logged and the exception is not rethrown,
                            ' so the method moves on to the next enabled format.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If

                    'Create file
                    If Pivot.DOCX.Enabled Then
                        ' DOCX follows the same steps as CSV, with its own options and the codes
                        ' 3062 and 3022.
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".docx", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToDocx(FileName, Pivot.DOCX.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToDocx(FileName, Pivot.DOCX.Options)
                            End If
                            ' If the DOCX export fails, the CSV file from the block above stays
                            ' attached, because each block adds only its own file.
                            Pivot.DOCX.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3062, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3022, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' HTML, MHT and PDF repeat the same steps with their own option objects,
                    ' logging 3063, 3064 and 3065 on success.
                    If Pivot.HTML.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".html", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToHtml(FileName, Pivot.HTML.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToHtml(FileName, Pivot.HTML.Options)
                            End If
                            Pivot.HTML.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3063, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3023, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If Pivot.MHT.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".mht", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToMht(FileName, Pivot.MHT.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToMht(FileName, Pivot.MHT.Options)
                            End If
                            Pivot.MHT.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3064, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3024, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If Pivot.PDF.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".pdf", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToPdf(FileName, Pivot.PDF.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToPdf(FileName, Pivot.PDF.Options)
                            End If
                            Pivot.PDF.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3065, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3025, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' RTF logs 3066 on success and 3026 on failure.
                    If Pivot.RTF.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".rtf", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToRtf(FileName, Pivot.RTF.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToRtf(FileName)
                            End If
                            Pivot.RTF.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3066, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3026, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If

                    ' Text export writes a .txt file and logs 3067 on success or 3027 on failure.
                    If Pivot.Text.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".txt", Pivot.DateValue)
                            If Pivot.UsePreviewExport Then
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToText(FileName, Pivot.Text.Options)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToText(FileName, Pivot.Text.Options)
                            End If
                            Pivot.Text.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3067, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3027, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    ' The XLSX block is the only one that changes its stored option object before
                    ' exporting.
                    If Pivot.XLSX.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".xlsx", Pivot.DateValue)
                            Pivot.XLSX.Options.EncryptionOptions.Password = Pivot.XLSX.Options.EncryptionOptions.Password
                            Pivot.XLSX.Options.EncryptionOptions.Type = Pivot.XLSX.Options.EncryptionOptions.Type
                            If Pivot.UsePreviewExport Then
                                ' In preview mode RawDataMode is turned off and ExportType is set
                                ' to WYSIWYG on Pivot.XLSX.Options itself. These values stay on
                                ' the object after this call and apply to any later export that
                                ' reads the same options, including a non-preview one.
                                Pivot.XLSX.Options.RawDataMode = False
                                Pivot.XLSX.Options.ExportType = DevExpress.Export.ExportType.WYSIWYG
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    ' The composite link receives the options as they were just
                                    ' adjusted.
                                    PWComLink.ExportToXlsx(FileName, Pivot.XLSX.Options)
                                End Using
                            Else
                                ' Without preview export the options are passed as stored, so the
                                ' mode settings are whatever the object already holds, which can
                                ' include values left by an earlier preview export.
                                VDMMain.pvtDetails.ExportToXlsx(FileName, Pivot.XLSX.Options)
                            End If
                            Pivot.XLSX.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3068, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3028, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                    If Pivot.XLS.Enabled Then
                        Try
                            'Create the file
                            FileName = CreateFileName(Pivot.FileName, Pivot.ExportLocation, Pivot.AddDateBefore, Pivot.AddDateAfter, Pivot.DateFormat, ".xls", Pivot.DateValue)
                            ' XLS options come from XlsOptionsForExport, built from the XLS
                            ' settings instead of being read directly, and the same opts object
                            ' serves both branches.
                            Dim opts As DevExpress.XtraPrinting.XlsExportOptions = XlsOptionsForExport(Pivot.XLS)
                            If Pivot.UsePreviewExport Then
                                ' Only the preview branch turns RawDataMode off. The direct branch
                                ' uses opts with whatever RawDataMode XlsOptionsForExport
                                ' returned.
                                opts.RawDataMode = False
                                Using ps As New DevExpress.XtraPrinting.PrintingSystem(), PWComLink As New DevExpress.XtraPrintingLinks.CompositeLink(ps)
                                    Dim PCLink As DevExpress.XtraPrinting.PrintableComponentLink
                                    PCLink = New DevExpress.XtraPrinting.PrintableComponentLink With {
                                        .Component = My.Forms.VDMMain.pvtDetails
                                    }

                                    PWComLink.Links.Add(PCLink)
                                    PWComLink.ExportToXls(FileName, opts)
                                End Using
                            Else
                                VDMMain.pvtDetails.ExportToXls(FileName, opts)
                            End If
                            ' XLS is the last format, so once this block finishes, Attachments has
                            ' gained one path for each format that exported without an error.
                            Pivot.XLS.FName = FileName

                            Attachments.Add(FileName)

                            If IncludeInJobEmail Then
                                GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, FileName)
                            End If

                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3069, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Catch ex As Exception
                            ' An XLS failure is logged as 3029 and the method still ends normally,
                            ' because this Catch handles it before the outer one can.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3029, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' This catches failures outside the per-format blocks, logged as 3030. An example is
            ' Pivot being Nothing, which throws on the Enabled check before any file is created.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3030, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try
    End Sub

End Class
