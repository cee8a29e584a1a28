' Exports the job's summary grid to one file per enabled format, then records each saved path for
' attachment and, optionally, for the job's master email. ExportSummary reads every setting from
' Summary and first applies the no-data rule. It then turns off the grid view's export progress
' option and runs nine near-identical blocks that differ in file extension, options object and log
' codes. Each block builds a name with CreateFileName and writes the file, either through a
' temporary PrintingSystem and CompositeLink around the grid control or directly from the grid
' view. It then updates the format's FName, Attachments, the email list and the log. The progress
' option is switched back on after the last block.
Imports DevExpress.XtraGrid.Native
Imports DevExpress.XtraPrintingLinks
Imports System.IO
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports GlobalVars
Imports System.Text.Json
Imports DevExpress.XtraRichEdit

Partial Public Class SchedulerExecution

    ''' <summary>
    ''' Saves the summary grid once for each enabled format, in the fixed order CSV, DOCX, HTML,
    ''' MHT, PDF, RTF, Text, XLSX, XLS. Each format has its own Try, so a failure in one is logged
    ''' and the later formats still run. Nothing is saved and nothing is logged when
    ''' Summary.Enabled is False.
    ''' </summary>
    Private Sub ExportSummary()
        Try
            ' When Summary is disabled, control falls straight to End Try and the grid view's
            ' print options are never changed.
            If Summary.Enabled Then

                ' This check runs before the progress option is turned off, so leaving here needs
                ' no restore. With NoDataNoExport True and a SummaryCount of 0, one info entry
                ' with code 10051 is written and no format block runs. A non-zero count, or
                ' NoDataNoExport False, goes on to the exports.
                If NoDataNoExport AndAlso RunInfo.SummaryCount = 0 Then
                    WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName,
                      "No Data No Export (Summary)", False, "",
                      "Info", 10051, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Exit Sub
                End If

                'Disable the "Preparing report..." notification - DevExpress 19.2.* and higher
                GlobalVars.DvgSummaryView.OptionsPrint.ShowPrintExportProgress = False

                ' CSV block. Info and error codes rise by one per block in the fixed order: info
                ' runs 3052 to 3060 and error runs 3011 to 3019. For example, PDF, the fifth
                ' block, logs 3056 on success and 3015 on failure.
                If Summary.CSV.Enabled Then
                    Try
                        ' The name is built inside this block's Try, so a CreateFileName failure
                        ' is logged under this format's error code and skips only this export.
                        ' Only the extension argument differs between the nine calls.
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".csv", Summary.DateValue)
                        ' UsePreviewExport picks the same export path for all nine formats. There
                        ' is no per-format choice.
                        If Summary.UsePreviewExport Then
                            ' Fresh printing objects are made for each format. Using disposes all
                            ' three when the block ends, even if the export throws.
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                ' The link wraps the grid control on VDMMain, whereas the direct
                                ' path below exports from GlobalVars.DvgSummaryView.
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                ' The composite path receives the same Summary.CSV.Options object
                                ' as the direct path.
                                comp.ExportToCsv(FileName, Summary.CSV.Options)
                            End Using
                        Else
                            ' Direct path: the view writes the file itself, with its progress
                            ' option already off.
                            GlobalVars.DvgSummaryView.ExportToCsv(FileName, Summary.CSV.Options)
                        End If
                        ' FName, Attachments and the email list are updated only after the export
                        ' call returns. A failed format therefore keeps its previous FName and
                        ' adds no path.
                        Summary.CSV.FName = FileName
                        ' Every successful file goes into Attachments whatever IncludeInJobEmail
                        ' says. With three formats enabled, three paths are added in block order.
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            ' The email list is keyed by SSJobName, while every log call uses
                            ' JobName.
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3052, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        ' Only the exception message is logged, not the file name, so the code
                        ' (3011 here) is what identifies the failing format.
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3011, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' DOCX block, logging info 3053 or error 3012. It runs even when CSV failed,
                ' because each block has its own Try.
                If Summary.DOCX.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".docx", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                ' Same composite pattern as CSV, with the DOCX options.
                                comp.ExportToDocx(FileName, Summary.DOCX.Options)
                            End Using
                        Else
                            GlobalVars.DvgSummaryView.ExportToDocx(FileName, Summary.DOCX.Options)
                        End If
                        Summary.DOCX.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3053, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3012, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' HTML block, logging info 3054 or error 3013, with the ".html" extension.
                If Summary.HTML.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".html", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToHtml(FileName, Summary.HTML.Options)
                            End Using
                        Else
                            GlobalVars.DvgSummaryView.ExportToHtml(FileName, Summary.HTML.Options)
                        End If
                        Summary.HTML.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3054, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3013, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' MHT block, logging info 3055 or error 3014.
                If Summary.MHT.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".mht", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToMht(FileName, Summary.MHT.Options)
                            End Using
                        Else
                            ' Direct-path MHT export from the grid view.
                            GlobalVars.DvgSummaryView.ExportToMht(FileName, Summary.MHT.Options)
                        End If
                        Summary.MHT.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3055, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3014, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' PDF block, logging info 3056 or error 3015.
                If Summary.PDF.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".pdf", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToPdf(FileName, Summary.PDF.Options)
                            End Using
                        Else
                            ' The direct path passes Summary.PDF.Options unchanged.
                            GlobalVars.DvgSummaryView.ExportToPdf(FileName, Summary.PDF.Options)
                        End If
                        Summary.PDF.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3056, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3015, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' RTF block, logging info 3057 or error 3016.
                If Summary.RTF.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".rtf", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToRtf(FileName, Summary.RTF.Options)
                            End Using
                        Else
                            GlobalVars.DvgSummaryView.ExportToRtf(FileName, Summary.RTF.Options)
                        End If
                        Summary.RTF.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3057, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3016, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' Text block, logging info 3058 or error 3017. Its setting is named Text, but the
                ' file gets the ".txt" extension.
                If Summary.Text.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".txt", Summary.DateValue)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToText(FileName, Summary.Text.Options)
                            End Using
                        Else
                            ' The direct path writes plain text from the grid view.
                            GlobalVars.DvgSummaryView.ExportToText(FileName, Summary.Text.Options)
                        End If
                        Summary.Text.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3058, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3017, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' XLSX block, logging info 3059 or error 3018. Its options carry
                ' EncryptionOptions, whose Password and Type are taken from Summary.XLSX.Options.
                If Summary.XLSX.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".xlsx", Summary.DateValue)
                        Dim ExportOpt = Summary.XLSX.Options
                        ExportOpt.EncryptionOptions.Password = Summary.XLSX.Options.EncryptionOptions.Password
                        ExportOpt.EncryptionOptions.Type = Summary.XLSX.Options.EncryptionOptions.Type
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                ' Both XLSX paths receive ExportOpt rather than reading
                                ' Summary.XLSX.Options directly.
                                comp.ExportToXlsx(FileName, ExportOpt)
                            End Using
                        Else
                            GlobalVars.DvgSummaryView.ExportToXlsx(FileName, ExportOpt)
                        End If
                        Summary.XLSX.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3059, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3018, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' XLS block, the last of the nine, logging info 3060 or error 3019.
                If Summary.XLS.Enabled Then
                    Try
                        Dim FileName As String = CreateFileName(Summary.FileName, Summary.ExportLocation, Summary.AddDateBefore, Summary.AddDateAfter, Summary.DateFormat, ".xls", Summary.DateValue)
                        ' XLS is the only format whose options go through XlsOptionsForExport
                        ' instead of being passed straight from Summary. Both export paths below
                        ' receive that result.
                        Dim XLSExpOpt As XlsExportOptions = XlsOptionsForExport(Summary.XLS)
                        If Summary.UsePreviewExport Then
                            Using ps As New PrintingSystem(), comp As New CompositeLink(ps), link1 As New PrintableComponentLink()
                                link1.Component = VDMMain.dvgSummary
                                comp.Links.Add(link1)
                                comp.ExportToXls(FileName, XLSExpOpt)
                            End Using
                        Else
                            ' Direct-path XLS export with the options built by
                            ' XlsOptionsForExport.
                            GlobalVars.DvgSummaryView.ExportToXls(FileName, XLSExpOpt)
                        End If
                        ' This is the last per-format update. After it, only the progress option
                        ' remains to be restored.
                        Summary.XLS.FName = FileName
                        Attachments.Add(FileName)
                        If IncludeInJobEmail Then
                            RunInfo.AddMasterEmailFile(RunInfo.SchedulerJob.Job.SSJobName, FileName)
                        End If
                        ' A successful XLS export logs 3060, the highest info code in the
                        ' sequence.
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "File exported: " & FileName, False, "", "Info", 3060, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3019, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If

                ' This sets True regardless of the value the option held before the exports. It is
                ' reached only when no exception escapes to the outer Catch, which does not reset
                ' the option.
                GlobalVars.DvgSummaryView.OptionsPrint.ShowPrintExportProgress = True

            End If
        Catch ex As Exception
            ' Catches failures outside the per-format blocks, such as reading Summary settings
            ' or a logging call that throws. These are logged with code 3020.
            WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

End Class
