' Builds one Excel workbook from the result views that a scheduled job has enabled for combined
' export. The views go in the configured order, and each becomes a link in a DevExpress composite
' link. The links are laid out one page per link and exported page by page into a single .xlsx
' file. After a successful export the file is recorded on CombinedExport and added to the
' attachments, and it can also be added to the job's master email. XlsOptionsForExport separately
' clones an export's XLS options and carries over their encryption settings.
Option Compare Text

Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraPrinting

Partial Public Class SchedulerExecution

#Region "Email Variables"

#End Region

#Region "Export Variables"



#End Region

#Region "Misc Variables"


#End Region

#Region "Report Variables"


#End Region

#Region "Export Calls"

#Region "Combined"

    ''' <summary>
    ''' Errors inside the export are logged with code 10058, and anything failing outside it with
    ''' 3010, so neither case stops the scheduler run.
    ''' </summary>
    Private Sub ExportCombined()
        Try
            If CombinedExport.Enabled Then
                ' When NoDataNoExport is set and the run has zero detail rows, only an info entry
                ' is logged, and no file is made or attached.
                If NoDataNoExport AndAlso GlobalVars.RunInfo.DetailCount = 0 Then
                    WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "No Data No Export (Combined)", False, "", "Info", 10056, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                Else
                    Try
                        ' The extension is fixed to .xlsx here because the combined output is
                        ' always a workbook.
                        Dim sOutputfile As String = CreateFileName(CombinedExport.FileName, CombinedExport.ExportLocation, CombinedExport.AddDateBefore, CombinedExport.AddDateAfter, CombinedExport.DateFormat, ".xlsx", "")
                        ' The list and the counter are reset before the XlSheetCreated handler is
                        ' attached, so each combined export starts from an empty list and zero.
                        GlobalVars.RunInfo.ExportList = New List(Of String)
                        GlobalVars.RunInfo.ExportName = 0
                        GlobalVars.RunInfo.ExportLink = New CompositeLink(New PrintingSystem())
                        AddHandler GlobalVars.RunInfo.ExportLink.PrintingSystem.XlSheetCreated, AddressOf SheetName
                        ' The Order entries set the sequence of the links. Under Option Compare
                        ' Text the Select Case matches them regardless of letter case. A view is
                        ' added only when its flag is on, and names matching no Case are skipped.
                        ' ExportList stays index-aligned with the links because both are added
                        ' together.
                        For y As Integer = 0 To CombinedExport.Order.Count - 1
                            Dim ComponentLink As PrintableComponentLink = New PrintableComponentLink
                            Select Case CombinedExport.Order(y)
                                Case "Details"
                                    If CombinedExport.Details Then
                                        ComponentLink.Component = VDMMain.dvgReportResults
                                        GlobalVars.RunInfo.ExportList.Add(CombinedExport.Order(y))
                                        GlobalVars.RunInfo.ExportLink.Links.Add(ComponentLink)
                                    End If
                                Case "Summary"
                                    If CombinedExport.Summary Then
                                        ComponentLink.Component = VDMMain.dvgSummary
                                        GlobalVars.RunInfo.ExportList.Add(CombinedExport.Order(y))
                                        GlobalVars.RunInfo.ExportLink.Links.Add(ComponentLink)
                                    End If
                                Case "Pivot"
                                    If CombinedExport.Pivot Then
                                        ComponentLink.Component = VDMMain.pvtDetails
                                        GlobalVars.RunInfo.ExportList.Add(CombinedExport.Order(y))
                                        GlobalVars.RunInfo.ExportLink.Links.Add(ComponentLink)
                                    End If
                                Case "Chart"
                                    If CombinedExport.Chart Then
                                        ComponentLink.Component = VDMMain.ChartControl1
                                        GlobalVars.RunInfo.ExportList.Add(CombinedExport.Order(y))
                                        GlobalVars.RunInfo.ExportLink.Links.Add(ComponentLink)
                                    End If
                            End Select
                        Next

                        ' SingleFilePageByPage writes each page to its own worksheet, so combined
                        ' with one page per link, each included view gets its own sheet.
                        Dim XlsxOptionCombined As XlsxExportOptionsEx = New XlsxExportOptionsEx With {.ExportMode = XlsxExportMode.SingleFilePageByPage, .ExportType = DevExpress.Export.ExportType.WYSIWYG}
                        If CombinedExport.ShowGridLines Then XlsxOptionCombined.ShowGridLines = True Else XlsxOptionCombined.ShowGridLines = False
                        ' The pages must be created before ExportToXlsx, or the composite link has
                        ' nothing laid out to export.
                        GlobalVars.RunInfo.ExportLink.CreatePageForEachLink()
                        GlobalVars.RunInfo.ExportLink.ExportToXlsx(sOutputfile, XlsxOptionCombined)

                        ' FName and the attachment are set only after the export call returns
                        ' without error.
                        CombinedExport.FName = sOutputfile
                        Attachments.Add(sOutputfile)
                        If IncludeInJobEmail Then GlobalVars.RunInfo.AddMasterEmailFile(GlobalVars.RunInfo.SchedulerJob.Job.SSJobName, sOutputfile)

                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "File exported: " & sOutputfile, False, "", "Info", 10057, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Catch ex As Exception
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 10058, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                End If
            End If
        Catch ex As Exception
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, ex.Message, False, "", "Error", 3010, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Shared Function XlsOptionsForExport(ByVal export As ASXLS) As XlsExportOptions
        ' The password and encryption type are assigned explicitly after the clone, so the
        ' returned options carry the same encryption settings as the source export.
        Dim Result As XLSOptions = export.Options.Clone
        Result.EncryptionOptions.Password = export.Options.EncryptionOptions.Password
        Result.EncryptionOptions.Type = export.Options.EncryptionOptions.Type
        Return Result
    End Function

#End Region

#End Region

End Class
