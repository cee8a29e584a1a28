' Builds one Excel workbook for a scheduled job from the main form's detail grid, summary grid,
' pivot grid and chart when combined export is enabled. DoCreateReport either logs a no-data entry
' or stacks one printable link per selected section, in the configured order, into a composite
' link kept on the scheduler job, then writes it to a single xlsx file. The resulting path goes
' back to the settings object and into tasklist, is optionally queued as a master email
' attachment, and is logged. Option Compare Text makes the Select Case matching of section names
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraPrinting
Imports DevExpress.XtraEditors
Imports DevExpress.DataAccess.ConnectionParameters
Imports System.Data.OleDb
Imports Oracle.ManagedDataAccess.Client
Imports InterSystems.Data.CacheClient
Imports DevExpress.XtraRichEdit
Imports DevExpress.Pdf
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Wizard
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Data.PivotGrid.PivotDataProcessorHelperFunctions
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Data.Linq.Helpers
Imports DevExpress.XtraCharts.Native
Imports System.Data.SqlClient
Imports DevExpress.XtraPrintingLinks

Namespace VDM
Partial Public Class SchedulerExecution

    ''' <summary>
    ''' When True and the job has zero detail rows, no workbook is written and only a log entry is
    ''' made.
    ''' </summary>
    Private bNoDataNoExport As Boolean
    ''' <summary>
    ''' Collects the path of each workbook written, after the file is exported.
    ''' </summary>
    Private tasklist As List(Of String)
    ''' <summary>
    ''' When True, each exported path is also registered as a master email file under the job's
    ''' SSJobName.
    ''' </summary>
    Private bEmailMasterFile As Boolean
    ''' <summary>
    ''' Combined-export settings: enabled flag, per-section flags, section order, naming and
    ''' grid-line options; FName receives the written path.
    ''' </summary>
    Private ASCombinedMain As ASCombined

    Private Sub DoCreateReport()
        Try

            If Me.ASCombinedMain.Enabled Then

                ' The no-data check applies only when the flag is set; with the flag off, an empty
                ' result is still exported.
                If bNoDataNoExport AndAlso SchedulerCls.SchedulerJob.DetailCount = 0 Then
                    SchedulerCls.UsageStats.SchedulerNoDataNoExport += 1
                    SchedulerCls.CreateLogEntry(SchedulerCls.VDMConnectionString, SchedulerCls.SchedulerJob.SchedulerJob.Job.JobName, VDMForm.VDMDictionary.ReportResultsTitle, False, "", VDMForm.VDMDictionary.General, 10056, SchedulerCls.VDMSQLConnection.ReturnConnection(SchedulerCls.VDMSQLConnection.SelectedConnection))
                Else
                    Try
                        ' The path is built before any export objects exist, so a naming failure
                        ' is caught below and nothing is written.
                        Dim ExportFile As String = CreateFileName(ASCombinedMain.FileName, ASCombinedMain.ExportLocation, ASCombinedMain.AddDateBefore, ASCombinedMain.AddDateAfter, ASCombinedMain.DateFormat, VDMForm.VDMDictionary.PDFMakerNameDefault, "")

                        ' Export state on the job is replaced on every run so links and section
                        ' names from an earlier run do not carry over.
                        SchedulerCls.SchedulerJob.ExportList = New List(Of String)
                        SchedulerCls.SchedulerJob.ExportName = Nothing
                        SchedulerCls.SchedulerJob.ExportLink = New DevExpress.XtraPrintingLinks.CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                        ' The handler is attached before export so it is raised as ExportToXlsx
                        ' creates each sheet.
                        AddHandler SchedulerCls.SchedulerJob.ExportLink.PrintingSystem.XlSheetCreated, AddressOf PrintingSystem_XlSheetCreated

                        ' A section is added only when it appears in Order and its own flag is
                        ' True; Links follow Order, so Order of Chart then Details with both flags
                        ' on puts the chart first. Unmatched entries leave linkMain unused.
                        For i As Integer = 0 To ASCombinedMain.Order.Count - 1

                            Dim linkMain As New DevExpress.XtraPrinting.PrintableComponentLink

                            Select Case ASCombinedMain.Order(i)
                                Case VDMForm.VDMDictionary.Details
                                    If ASCombinedMain.Details Then
                                        linkMain.Component = My.Forms.VDMMain.dvgReportResults
                                        SchedulerCls.SchedulerJob.ExportList.Add(ASCombinedMain.Order(i))
                                        Dim LinkIndex As Integer = SchedulerCls.SchedulerJob.ExportLink.Links.Add(linkMain)
                                    End If
                                Case VDMForm.VDMDictionary.Summary
                                    If ASCombinedMain.Summary Then
                                        linkMain.Component = My.Forms.VDMMain.dvgSummary
                                        SchedulerCls.SchedulerJob.ExportList.Add(ASCombinedMain.Order(i))
                                        Dim LinkIndex As Integer = SchedulerCls.SchedulerJob.ExportLink.Links.Add(linkMain)
                                    End If

                                Case VDMForm.VDMDictionary.Pivot
                                    If ASCombinedMain.Pivot Then
                                        linkMain.Component = My.Forms.VDMMain.pvtDetails
                                        SchedulerCls.SchedulerJob.ExportList.Add(ASCombinedMain.Order(i))
                                        Dim LinkIndex As Integer = SchedulerCls.SchedulerJob.ExportLink.Links.Add(linkMain)
                                    End If

                                Case VDMForm.VDMDictionary.Chart
                                    If ASCombinedMain.Chart Then
                                        linkMain.Component = My.Forms.VDMMain.ChartControl1
                                        SchedulerCls.SchedulerJob.ExportList.Add(ASCombinedMain.Order(i))
                                        SchedulerCls.SchedulerJob.ExportLink.Links.Add(linkMain)
                                    End If

                            End Select

                        Next

                        ' SingleFilePageByPage writes each page to its own sheet in one file, and
                        ' WYSIWYG keeps the printed layout.
                        Dim xlsOptionsEx As New DevExpress.XtraPrinting.XlsxExportOptionsEx() With
                        {
                            .ExportMode = XlsxExportMode.SingleFilePageByPage,
                            .ExportType = DevExpress.Export.ExportType.WYSIWYG
                        }

                        If ASCombinedMain.ShowGridLines Then
                            xlsOptionsEx.ShowGridLines = True
                        Else
                            xlsOptionsEx.ShowGridLines = False
                        End If

                        ' Giving each link its own page before export is what places each section
                        ' on a separate sheet.
                        SchedulerCls.SchedulerJob.ExportLink.CreatePageForEachLink()
                        SchedulerCls.SchedulerJob.ExportLink.ExportToXlsx(ExportFile, xlsOptionsEx)

                        ASCombinedMain.FName = ExportFile
                        tasklist.Add(ExportFile)

                        ' Happens only after the file exists, so the attachment always points to a
                        ' written workbook.
                        If bEmailMasterFile Then
                            SchedulerCls.SchedulerJob.AddMasterEmailFile(SchedulerCls.SchedulerJob.SchedulerJob.Job.SSJobName, ExportFile)
                        End If

                        SchedulerCls.CreateLogEntry(SchedulerCls.VDMConnectionString, SchedulerCls.SchedulerJob.SchedulerJob.Job.JobName, VDMForm.VDMDictionary.PDFCreated & ExportFile, False, "", VDMForm.VDMDictionary.General, 10057, SchedulerCls.VDMSQLConnection.ReturnConnection(SchedulerCls.VDMSQLConnection.SelectedConnection))

                    Catch objException As Exception
                        ' Errors from naming, building links, exporting or bookkeeping are logged
                        ' here with code 10058, and the rest of this branch is skipped.
                        SchedulerCls.CreateLogEntry(SchedulerCls.VDMConnectionString, SchedulerCls.SchedulerJob.SchedulerJob.Job.JobName, objException.Message, False, "", VDMForm.VDMDictionary.Errors, 10058, SchedulerCls.VDMSQLConnection.ReturnConnection(SchedulerCls.VDMSQLConnection.SelectedConnection))
                    End Try
                End If

            End If

        Catch objException As Exception
            ' Catches errors outside the inner block, such as reading the settings or the no-data
            ' logging, under code 3010.
            SchedulerCls.CreateLogEntry(SchedulerCls.VDMConnectionString, SchedulerCls.SchedulerJob.SchedulerJob.Job.JobName, objException.Message, False, "", VDMForm.VDMDictionary.Errors, 3010, SchedulerCls.VDMSQLConnection.ReturnConnection(SchedulerCls.VDMSQLConnection.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
