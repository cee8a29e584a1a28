' Builds three things for the main ribbon form: a flattened calendar detail report of scheduled
' jobs, a combined Excel workbook of the current results, and a rebuild of parameter editors when
' a parameter's type changes. The calendar report walks each appointment in SchedulerDataStorage1.
' It reads the Jobs custom field, taken from the recurrence pattern for a non-exception recurring
' series. It then opens each named job and writes one row per view execution. The combined export
' lets CombinedExportForm fill GlobalVars.RunInfo.ExportList, adds one printable link per chosen
' element, and names the sheets through GetMultiSheetExportName in link order. Option Compare Text
' makes every = string comparison here case-insensitive.
Option Compare Text

Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid
Imports Microsoft.Web.WebView2.WinForms
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports VDM.Core
Imports VDM.Core.UX
Imports VDM.Models
Imports VDM.Models.Scheduler
Imports VDM.Models.Security
Imports VDM.UserSession
Imports VDM.VDMForms.Scheduler

Namespace VDM.VDMForms

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Const ParameterLibraryDeleteMenuImageIndex As Integer = 15

    ''' <summary>
    ''' These are the designer controls the handlers share. dvgReportResults, dvgSummary, pvtDetails
    ''' and ChartControl1 are the components the combined export links to, and SchedulerDataStorage1
    ''' supplies the appointments for the calendar report.
    ''' </summary>
    Friend WithEvents dvgSummary As DevExpress.XtraGrid.GridControl
    Friend WithEvents pvtDetails As DevExpress.XtraPivotGrid.PivotGridControl
    Friend WithEvents ChartControl1 As DevExpress.XtraCharts.ChartControl
    Friend WithEvents ViewParameterListbox As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents ParameterGrid As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents ParameterScrollableControl As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SchedulerDataStorage1 As DevExpress.XtraScheduler.SchedulerDataStorage
    Friend WithEvents LstSchedulerViews As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents LstExecutions As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents dvgReportResults As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView

    ''' <summary>
    ''' Writes one row for each execution of each view of each job attached to an appointment. An
    ''' appointment with two jobs of three executions each gives six rows, and an appointment whose
    ''' Jobs field is Nothing gives none. The table is shown in a non-modal CalendarDetail form. Any
    ''' exception stops the whole build and is reported once.
    ''' </summary>
    Private Sub BtnCalendarDetail_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCalendarDetail.ItemClick
        Try
            Dim calendarTable As New DataTable

            ' Columns for display only. Do not add any invisible columns. Index should be the same as custom fields read in.
            calendarTable.Columns.Add("Schedule Name", GetType(String))
            calendarTable.Columns.Add("Schedule Note", GetType(String))
            ' Recurrence holds IsRecurring. Recurrence Type and Recurrence Info stay DBNull for
            ' rows whose appointment is not recurring, because only the recurring branch fills
            ' them.
            calendarTable.Columns.Add("Recurrence", GetType(Boolean))
            calendarTable.Columns.Add("Recurrence Type", GetType(String))
            calendarTable.Columns.Add("Recurrence Info", GetType(String))
            calendarTable.Columns.Add("Recurrence Exception", GetType(Boolean))
            ' Start Time, End Time and Next Runtime sit at indices 6, 7 and 8, and the date
            ' formats set after binding address those positions. Inserting a column before them
            ' shifts which columns get formatted.
            calendarTable.Columns.Add("Start Time", GetType(Date))
            calendarTable.Columns.Add("End Time", GetType(Date))
            calendarTable.Columns.Add("Next Runtime", GetType(Date))
            calendarTable.Columns.Add("Job Name", GetType(String))
            calendarTable.Columns.Add("View Name", GetType(String))
            calendarTable.Columns.Add("View Enabled", GetType(Boolean))
            calendarTable.Columns.Add("Execution Name", GetType(String))
            calendarTable.Columns.Add("Execution Enabled", GetType(Boolean))
            calendarTable.Columns.Add("Email On Failure", GetType(Boolean))
            calendarTable.Columns.Add("Failure Email Profile", GetType(String))
            calendarTable.Columns.Add("Email On Success", GetType(Boolean))
            calendarTable.Columns.Add("Success Email Profile", GetType(String))
            calendarTable.Columns.Add("Enable Email Delivery", GetType(Boolean))
            calendarTable.Columns.Add("EmailTo", GetType(String))
            calendarTable.Columns.Add("EmailCC", GetType(String))
            calendarTable.Columns.Add("Export Insights", GetType(Boolean))
            calendarTable.Columns.Add("No Data No Export", GetType(Boolean))
            ' Export Location and Export Filename hold concatenated "(Element:value)" segments,
            ' one for each enabled export element of the execution.
            calendarTable.Columns.Add("Export Location", GetType(String))
            calendarTable.Columns.Add("Export Filename", GetType(String))

            ' Step through appointments to build the schedule report
            For i As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                Dim Recurring As Boolean = False
                Dim LastRun As Date
                Dim FailedExecutions As List(Of String)
                Dim Jobs As String

                ' An appointment counts as recurring here only when it has a recurrence pattern
                ' and is not itself an exception. Exceptions and single appointments keep the
                ' values read from the item itself.
                If SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern IsNot Nothing AndAlso SchedulerDataStorage1.Appointments.Items(i).IsException = False Then
                    Recurring = True
                End If

                ' Custom fields are read from the appointment first. CDate throws on a LastRun
                ' value it cannot convert, which lands in the outer Catch and aborts the whole
                ' report.
                LastRun = CDate(DirectCast(SchedulerDataStorage1.Appointments.Items(i), IPersistentObject).CustomFields("LastRun"))
                FailedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(DirectCast(SchedulerDataStorage1.Appointments.Items(i), IPersistentObject).CustomFields("FailedExecutions"))
                Jobs = CStr(DirectCast(SchedulerDataStorage1.Appointments.Items(i), IPersistentObject).CustomFields("Jobs"))

                ' For a recurring series the values stored on the pattern object replace the
                ' item's, so the pattern's Jobs value decides which jobs are listed.
                If Recurring = True Then
                    LastRun = CDate(CType(SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern, IPersistentObject).CustomFields("LastRun"))
                    FailedExecutions = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(CType(SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern, IPersistentObject).CustomFields("FailedExecutions"))
                    Jobs = CStr(CType(SchedulerDataStorage1.Appointments.Items(i).RecurrencePattern, IPersistentObject).CustomFields("Jobs"))
                End If

                ' Computed once per appointment and repeated in every row it produces. An empty
                ' result is written as DBNull in Next Runtime.
                Dim nextRuntime As Date? = GetNextRuntime(SchedulerDataStorage1.Appointments.Items(i))

                If Not Jobs Is Nothing Then
                    ' Get sequencing so we can sort each item 
                    Dim JobNames() As String
                    ' Jobs holds job names separated by "|", so "A|B" opens job A and then job B.
                    ' An empty string still yields one empty name, which is passed to Open.
                    JobNames = Jobs.Split("|")

                    For Each Job In JobNames
                        Dim GetSchedJob As New SchedulerJob
                        Dim schedView As SchedulerView
                        Dim schedExec As SchedulerExecution

                        ' After Open, the nested loops walk the job's Views and each view's
                        ' Executions. A view with no executions contributes no rows.
                        GetSchedJob.Open(Job)
                        For Each schedView In GetSchedJob.Views
                            For Each schedExec In schedView.Executions
                                Dim DtRow As DataRow = calendarTable.NewRow
                                DtRow(0) = SchedulerDataStorage1.Appointments.Items(i).Subject
                                DtRow(1) = SchedulerDataStorage1.Appointments.Items(i).Description
                                DtRow(2) = SchedulerDataStorage1.Appointments.Items(i).IsRecurring
                                ' Recurrence text is written only when the item reports
                                ' IsRecurring and also has RecurrenceInfo. Otherwise columns 3 and
                                ' 4 stay DBNull.
                                If SchedulerDataStorage1.Appointments.Items(i).IsRecurring = True AndAlso SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo IsNot Nothing Then
                                    DtRow(3) = SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type.ToString
                                    ' The Select on RecurrenceInfo.Type picks the sentence.
                                    ' Minutely and Hourly match named members, and the remaining
                                    ' cases compare against numeric values. A type matching no
                                    ' case leaves Recurrence Info empty while Recurrence Type
                                    ' still shows its name.
                                    Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Type
                                        Case RecurrenceType.Minutely
                                            ' Minutely
                                            DtRow(4) = "Recur every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " minute(s)."
                                        Case RecurrenceType.Hourly
                                            ' Hourly
                                            DtRow(4) = "Recur every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " hour(s)."
                                        Case 0
                                            ' Daily
                                            If SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays = 62 Then
                                                DtRow(4) = "Recur every week day."
                                            Else
                                                DtRow(4) = "Recur every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " day(s)."
                                            End If
                                        ' The day part is WeekDays.ToString, so it shows enum
                                        ' member names rather than culture-formatted day names.
                                        Case 1
                                            ' Weekly
                                            DtRow(4) = "Recur every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " week(s) on " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & "."
                                        Case 2
                                            ' Monthly
                                            Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                Case 0
                                                    ' Day number
                                                    DtRow(4) = "Day " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & " of every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)."
                                                Case Else
                                                    DtRow(4) = "The " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " of every " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Periodicity & " month(s)."
                                            End Select
                                        Case 3
                                            ' Yearly
                                            Select Case SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth
                                                Case 0
                                                    ' Day number
                                                    DtRow(4) = "Every " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month, False) & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.DayNumber & "."
                                                Case Else
                                                    DtRow(4) = "The " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekOfMonth.ToString & " " & SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.WeekDays.ToString & " of " & MonthName(SchedulerDataStorage1.Appointments.Items(i).RecurrenceInfo.Month, False)
                                            End Select
                                    End Select


                                End If
                                DtRow(5) = SchedulerDataStorage1.Appointments.Items(i).IsException
                                DtRow(6) = SchedulerDataStorage1.Appointments.Items(i).Start
                                DtRow(7) = SchedulerDataStorage1.Appointments.Items(i).End

                                If nextRuntime.HasValue Then
                                    DtRow(8) = nextRuntime.Value
                                Else
                                    DtRow(8) = DBNull.Value
                                End If

                                ' Only the job name's file name without extension is shown, so a
                                ' name like "jobs\Daily.xml" displays as "Daily".
                                DtRow(9) = Path.GetFileNameWithoutExtension(GetSchedJob.Name)
                                DtRow(10) = schedView.View
                                DtRow(11) = schedView.Enabled
                                DtRow(12) = schedExec.JobName
                                DtRow(13) = schedExec.Enabled

                                DtRow(14) = schedExec.EmailOnFailure
                                DtRow(15) = schedExec.FailureEmailProfile
                                DtRow(16) = schedExec.EmailOnSuccess
                                DtRow(17) = schedExec.SuccessEmailProfile
                                ' The Enable Email Delivery column is filled from the execution's
                                ' EmailAttachments flag.
                                DtRow(18) = schedExec.EmailAttachments
                                DtRow(19) = schedExec.EmailTo
                                DtRow(20) = schedExec.EmailCC
                                DtRow(21) = schedExec.Insights
                                DtRow(22) = schedExec.NoDataNoExport


                                ' Segments are appended in the fixed order Details, Summary,
                                ' Chart, Pivot, Gauge, FinishedReport. With Details and Chart
                                ' enabled the result is "(Details:X)(Chart:Y)", and with none
                                ' enabled both columns are empty strings.
                                Dim ExportLoc As String = ""
                                Dim ExportFileName As String = ""
                                If schedExec.Details.Enabled Then
                                    ExportLoc = ExportLoc & "(Details:" & schedExec.Details.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(Details:" & schedExec.Details.FileName & ")"
                                End If
                                If schedExec.Summary.Enabled Then
                                    ExportLoc = ExportLoc & "(Summary:" & schedExec.Summary.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(Summary:" & schedExec.Summary.FileName & ")"
                                End If
                                If schedExec.Chart.Enabled Then
                                    ExportLoc = ExportLoc & "(Chart:" & schedExec.Chart.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(Chart:" & schedExec.Chart.FileName & ")"
                                End If
                                If schedExec.Pivot.Enabled Then
                                    ExportLoc = ExportLoc & "(Pivot:" & schedExec.Pivot.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(Pivot:" & schedExec.Pivot.FileName & ")"
                                End If
                                If schedExec.Gauge.Enabled Then
                                    ExportLoc = ExportLoc & "(Gauge:" & schedExec.Gauge.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(Gauge:" & schedExec.Gauge.FileName & ")"
                                End If
                                If schedExec.FinishedReport.Enabled Then
                                    ExportLoc = ExportLoc & "(FinishedReport:" & schedExec.FinishedReport.ExportLocation & ")"
                                    ExportFileName = ExportFileName & "(FinishedReport:" & schedExec.FinishedReport.FileName & ")"
                                End If

                                DtRow(23) = ExportLoc
                                DtRow(24) = ExportFileName
                                ' The row is added only inside the execution loop, so every row
                                ' pairs one appointment with one execution.
                                calendarTable.Rows.Add(DtRow)
                            Next
                        Next

                    Next
                End If
            Next

            ' Show form and set grid data source to data table
            Dim msg As New CalendarDetail
            ' Columns 6, 7 and 8 are addressed by position and match Start Time, End Time and Next
            ' Runtime in the table's column order.
            msg.dvgCalendarDetail.DataSource = calendarTable

            ' All three date columns get the same 12-hour month/day/year format with an AM/PM
            ' designator.
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(6).DisplayFormat.FormatType = FormatType.DateTime
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(6).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(7).DisplayFormat.FormatType = FormatType.DateTime
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(7).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(8).DisplayFormat.FormatType = FormatType.DateTime
            DirectCast(msg.dvgCalendarDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns(8).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"

            ' Columns are best-fitted after formatting. Show opens the form without blocking, so
            ' the form and its table outlive this handler.
            msg.GridView1.BestFitColumns()
            msg.Show()

        Catch ex As Exception
            ' The exception text is appended to a generic message, so a failure in any appointment
            ' or job ends the report with one box.
            DevExpress.XtraEditors.XtraMessageBox.Show("Error retrieving calendar information. Please contact your local administrator. " & ex.Message, "Error")
        End Try
    End Sub


    Private Sub LstExecutions_ItemChecking(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckingEventArgs) Handles LstExecutions.ItemChecking
        'We must set the selected index so the CheckedChanged event can update the selection item in the list
        Try
            ' Any exception from setting the index is caught and ignored, so checking an item
            ' never raises an error here.
            LstExecutions.SelectedIndex = e.Index

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes the chosen result elements into one .xlsx file, with one sheet per element or per
    ''' multi-query table. Cancelling the dialog, a blank path, or an empty ExportList after
    ''' CombinedExportForm closes ends the handler without writing anything.
    ''' </summary>
    Private Sub BtnExportTogether_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnExportTogether.ItemClick
        Dim exportSheetNames As List(Of String)
        SaveFileDialog1.Filter = "Excel Files (*.xlsx)|*.xlsx"
        ' The file name is cleared so the dialog does not offer the previous export's name.
        SaveFileDialog1.FileName = ""
        Dim FilePath As String
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

            FilePath = SaveFileDialog1.FileName
            If Not String.IsNullOrWhiteSpace(FilePath) Then

                ' ExportList is reset before the selection form runs, so only this run's choices
                ' are exported. The form is shown modally, so the Count check below sees what the
                ' user picked.
                GlobalVars.RunInfo.ExportList = New List(Of String)

                Using CombinedExportFrm As New CombinedExportForm
                    CombinedExportFrm.ShowDialog()
                End Using

                If GlobalVars.RunInfo.ExportList.Count <> 0 Then
                    exportSheetNames = New List(Of String)

                    Dim exportGridControls As New List(Of GridControl)
                    ' Declared outside the Try so that Finally can close the overlay. If
                    ' ShowProgressPanel itself fails, CloseProgressPanel receives Nothing.
                    Dim progressOverlay As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

                    ' Using disposes the PrintingSystem and CompositeLink after the Finally block
                    ' has released the temporary grids.
                    Using printingSystem As New PrintingSystem()
                        Using compositeLink As New CompositeLink(printingSystem)
                            Try
                                Dim sheetIndex As Integer
                                progressOverlay = ShowProgressPanel()

                                For Each ElementName As String In GlobalVars.RunInfo.ExportList

                                    ' Details expands into one sheet per table only for a
                                    ' multi-query run with at least one table. Otherwise Details
                                    ' exports the shared dvgReportResults grid like any other
                                    ' element.
                                    If ElementName = "Details" AndAlso
                                       GlobalVars.RunInfo.MultiQuery AndAlso
                                       GlobalVars.RunInfo.MultiQueryDS IsNot Nothing AndAlso
                                       GlobalVars.RunInfo.MultiQueryDS.Tables.Count > 0 Then

                                        For Each MultiTable As DataTable In GlobalVars.RunInfo.MultiQueryDS.Tables
                                            ' Each table gets its own off-screen grid, tracked in
                                            ' exportGridControls. The link needs the grid alive
                                            ' until ExportToXlsx, so disposal waits for Finally.
                                            Dim exportGrid As New GridControl()
                                            exportGridControls.Add(exportGrid)
                                            Dim exportView As New GridView(exportGrid)
                                            exportGrid.MainView = exportView
                                            ' A new BindingContext lets the unparented grid bind
                                            ' its data source, since no form supplies one.
                                            exportGrid.BindingContext = New BindingContext()
                                            ' A table with no columns is swapped for a one-column
                                            ' placeholder, so its sheet still exists and the sheet
                                            ' names stay aligned with the links.
                                            If MultiTable.Columns.Count = 0 Then
                                                Dim exportTable As New DataTable()
                                                exportTable.Columns.Add("No columns returned")
                                                exportGrid.DataSource = exportTable
                                            Else
                                                exportGrid.DataSource = MultiTable
                                            End If

                                            ' CreateControl and ForceInitialize make the grid load
                                            ' its data before PopulateColumns, so columns exist
                                            ' for best-fit and printing.
                                            exportGrid.CreateControl()
                                            exportGrid.ForceInitialize()
                                            exportView.PopulateColumns()
                                            exportView.OptionsView.ShowGroupPanel = False
                                            ' Auto width is turned off on screen and in print.
                                            ' BestFitMaxRowCount -1 makes BestFitColumns measure
                                            ' every row, so exported widths follow the whole
                                            ' content.
                                            exportView.OptionsView.ColumnAutoWidth = False
                                            exportView.OptionsPrint.AutoWidth = False
                                            exportView.OptionsView.BestFitMaxRowCount = -1
                                            exportView.BestFitColumns()

                                            compositeLink.Links.Add(New PrintableComponentLink() With {
                                                .Component = exportGrid
                                            })

                                            ' Names are added in the same order as links, so the
                                            ' XlSheetCreated handler can give the nth created
                                            ' sheet the nth name.
                                            exportSheetNames.Add(GetMultiSheetExportName(
                                                MultiTable.TableName,
                                                exportSheetNames))
                                        Next
                                    Else
                                        ' An element name matching none of the four cases still
                                        ' adds a link, without a component, and a sheet name,
                                        ' which keeps names and links in step.
                                        Dim link As New PrintableComponentLink()
                                        Select Case ElementName
                                            Case "Details"
                                                link.Component = dvgReportResults
                                            Case "Summary"
                                                link.Component = dvgSummary
                                            Case "Pivot"
                                                link.Component = pvtDetails
                                            Case "Chart"
                                                link.Component = ChartControl1
                                        End Select

                                        compositeLink.Links.Add(link)
                                        exportSheetNames.Add(GetMultiSheetExportName(
                                            ElementName,
                                            exportSheetNames))
                                    End If
                                Next

                                ' sheetIndex is captured by the lambda and advances once per
                                ' created sheet. Sheets beyond the name list keep their default
                                ' names.
                                sheetIndex = 0
                                AddHandler printingSystem.XlSheetCreated,
                                    Sub(sheetSender As Object, sheetArgs As XlSheetCreatedEventArgs)
                                        If sheetIndex < exportSheetNames.Count Then
                                            sheetArgs.SheetName = exportSheetNames(sheetIndex)
                                        End If
                                        sheetIndex += 1
                                    End Sub

                                ' SingleFilePageByPage, together with CreatePageForEachLink below,
                                ' puts each link on its own page and each page on its own
                                ' worksheet.
                                Dim options As New XlsxExportOptionsEx With {
                                    .ExportMode = XlsxExportMode.SingleFilePageByPage,
                                    .ExportType = DevExpress.Export.ExportType.WYSIWYG
                                }

                                compositeLink.CreatePageForEachLink()
                                compositeLink.ExportToXlsx(FilePath, options)

                            Catch ex As Exception
                                ' Any failure while building or writing the workbook produces one
                                ' message. Finally still disposes the temporary grids and closes
                                ' the overlay.
                                XtraMessageBox.Show("Unable to export the workbook. " & ex.Message, "Export Multi Sheet")
                            Finally
                                For Each exportGrid As GridControl In exportGridControls
                                    exportGrid.Dispose()
                                Next

                                CloseProgressPanel(progressOverlay)
                            End Try
                        End Using
                    End Using
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Turns a table or element name into a worksheet name that is unique, ignoring case, among
    ''' usedNames. The characters : \ / ? * [ ] and control characters become underscores, and
    ''' surrounding spaces and apostrophes are trimmed. An empty result becomes "Details", "History"
    ''' becomes "History_", and the name is cut to 31 characters. "Sales/Q1" becomes "Sales_Q1", and
    ''' a second "Sales_Q1" becomes "Sales_Q1 (2)".
    ''' </summary>
    Private Shared Function GetMultiSheetExportName(tableName As String, usedNames As List(Of String)) As String
        Dim candidateName As String
        ' Nothing is treated as an empty string, which later becomes "Details".
        Dim exportName As String = If(tableName, "")
        Dim duplicateIndex As Integer
        For Each invalidCharacter As Char In ":\/?*[]"
            exportName = exportName.Replace(invalidCharacter, "_"c)
        Next

        exportName = New String(exportName.Select(Function(character) If(Char.IsControl(character), "_"c, character)).ToArray())
        ' Whitespace is trimmed first and apostrophes at both ends second, so " 'Q1' " becomes Q1.
        exportName = exportName.Trim().Trim("'"c)
        If String.IsNullOrWhiteSpace(exportName) Then
            exportName = "Details"
        End If
        If String.Equals(exportName, "History", StringComparison.OrdinalIgnoreCase) Then
            exportName = "History_"
        End If

        ' 31 characters is the Excel worksheet name limit.
        If exportName.Length > 31 Then
            exportName = exportName.Substring(0, 31)
        End If

        ' Cutting to 31 characters can leave a trailing apostrophe, so apostrophes are stripped
        ' again after the cut.
        exportName = exportName.TrimEnd("'"c)

        candidateName = exportName
        duplicateIndex = 2
        ' Duplicates get " (2)", " (3)" and so on, with the base shortened so the suffixed name
        ' still fits in 31 characters. A 31-character base with the 4-character suffix " (2)"
        ' keeps its first 27 characters.
        Do While usedNames.Any(Function(name) String.Equals(name, candidateName, StringComparison.OrdinalIgnoreCase))
            Dim suffix As String = " (" & duplicateIndex.ToString(CultureInfo.InvariantCulture) & ")"
            candidateName = exportName.Substring(0, Math.Min(exportName.Length, 31 - suffix.Length)) & suffix
            duplicateIndex += 1
        Loop

        Return candidateName
    End Function

    Private Sub LstSchedulerViews_ItemChecking(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckingEventArgs) Handles LstSchedulerViews.ItemChecking
        'We must set the selected index so the CheckedChanged event can update the selection item in the list
        Try
            ' Any exception from setting the index is ignored, as in the executions list.
            LstSchedulerViews.SelectedIndex = e.Index

        Catch ex As Exception

        End Try

    End Sub


    Private Sub BtnShowUsers_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnShowUsers.ItemClick

    End Sub


    ''' <summary>
    ''' On a Type row change, the editor controls are rebuilt for the affected parameter. In the
    ''' parameter library that parameter is the grid's selected object. Otherwise it is the current
    ''' view's parameter that matches the list box selection.
    ''' </summary>
    Private Sub ParameterGrid_RowChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.RowChangedEventArgs) Handles ParameterGrid.RowChanged
        'If row is rowType then update parameter column with any new items

        If e.Row.Name = "rowType" Then

            ' In library editing, existing parameters are cleared before the rebuild and the
            ' parameter is persisted afterwards, so the new type is stored. Exit Sub keeps the
            ' view path below from also running.
            If IsEditingParameterLibraryParameter() Then
                ClearParameters()
                ParameterScrollableControl.Controls.Clear()
                CreateParameter(CType(ParameterGrid.SelectedObject, ViewParameter))
                PersistSelectedParameterLibraryParameter()
                Exit Sub
            End If

            ' The panel is cleared even when no parameter matches, which leaves it empty.
            ParameterScrollableControl.Controls.Clear()

            Dim vi As ViewInfo = GlobalVars.RunInfo.ReturnView()
            For i As Integer = 0 To vi.Parameters.Count - 1
                Dim p As ViewParameter = vi.Parameters(i)

                ' Every "?" is removed before comparing, so "?Region?" matches the list entry
                ' "Region". Option Compare Text makes the match case-insensitive, and only the
                ' first match is rebuilt.
                If p.Name.Replace("?", "") = ViewParameterListbox.SelectedItem Then

                    CreateParameter(p)
                    Exit For
                End If
            Next

        End If

    End Sub

End Class

End Namespace
