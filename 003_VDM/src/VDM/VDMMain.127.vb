' Option Compare Text makes every `=` and `Select Case` string test below case-insensitive. These
' are event handlers and ribbon actions on the main report form. A combined Excel export builds
' one composite printing link from chosen grids, pivot and chart, and names each sheet as it is
' created. Scheduler ribbon pages switch the navigation frames. New and Open report share one
' guard sequence: require a connection, refuse while Finished Reporting or Visualize is open, and
' offer to save unsaved changes. Opening then loads a stored definition, rebuilds the SQL
' statement and reconnects.
Option Compare Text

Imports DevExpress.DataAccess.Sql
Imports DevExpress.Utils
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors
Imports System.IO
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Data.ExpressionEditor
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraBars
Imports DevExpress.Data
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.Utils.Drawing
Imports System.Data.SqlClient
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraNavBar
Imports System.ComponentModel

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Events"

    Private Sub BtnExportTogether_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExportTogether.ItemClick
        Dim FilePath As String = ""

        SaveFileDialog1.Filter = "Excel files|*.xlsx"
        SaveFileDialog1.FileName = FilePath
        SaveFileDialog1.ShowDialog()
        FilePath = SaveFileDialog1.FileName
        ' A cancelled dialog leaves FileName at the empty string set just above, so an empty path
        ' means nothing is exported and the shared export state is left untouched.
        If FilePath = "" Then
            Exit Sub
        End If
        ' ExportList and the ExportName counter are shared with OnXlSheetCreated. They must be
        ' reset before each export so that sheet naming starts again at the first entry.
        CurrentInfo.ExportList = New List(Of String)
        CurrentInfo.ExportName = 0
        Dim pls As DevExpress.XtraPrinting.IPrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()
        CurrentInfo.ExportLink = New DevExpress.XtraPrintingLinks.CompositeLink(pls)
        Dim sheets As PrintingSystemBase = CurrentInfo.ExportLink.PrintingSystem
        ' The handler is attached to this export's own printing system, which is created fresh on
        ' each click, so it fires only for sheets of this export.
        AddHandler sheets.XlSheetCreated, AddressOf OnXlSheetCreated
        Dim comb As New CombinedExportForm
        Dim result As DialogResult
        result = comb.ShowDialog

        ' The list is read only after CombinedExportForm closes. If it is still empty, nothing is
        ' written, although a path was chosen.
        If CurrentInfo.ExportList.Count > 0 Then
            For i As Integer = 0 To CurrentInfo.ExportList.Count - 1
                Dim link1 As DevExpress.XtraPrinting.PrintableComponentLink = New DevExpress.XtraPrinting.PrintableComponentLink()
                ' Entries are matched case-insensitively under Option Compare Text. The order of
                ' ExportList sets the order of links, and so the order of sheets and their names.
                Select Case CurrentInfo.ExportList(i)
                    Case "ReportResults"
                        link1.Component = dvgReportResults
                    Case "Summary"
                        link1.Component = dvgSummary
                    Case "Details"
                        link1.Component = pvtDetails
                    Case "ChartView"
                        link1.Component = ChartControl1
                End Select
                CurrentInfo.ExportLink.Links.Add(link1)
            Next

            Dim xlsxopts As DevExpress.XtraPrinting.XlsxExportOptionsEx = New DevExpress.XtraPrinting.XlsxExportOptionsEx With
                {
                    .ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFilePageByPage,
                    .ExportType = DevExpress.Export.ExportType.WYSIWYG
                }
            Dim SplashForm As IOverlaySplashScreenHandle = Nothing
            Try
                SplashForm = StartWait()
                ' CreatePageForEachLink puts each component on its own page. With
                ' SingleFilePageByPage, those pages become separate sheets in one workbook.
                CurrentInfo.ExportLink.CreatePageForEachLink()
                CurrentInfo.ExportLink.ExportToXlsx(FilePath, xlsxopts)
            Catch ex As Exception
                XtraMessageBox.Show("Error - " + ex.Message)

            Finally
                ' Finally closes the wait overlay whether the export succeeded or an error message
                ' was shown.
                StopWait(SplashForm)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Names sheets in creation order: the nth sheet created takes the nth ExportList entry. For
    ''' example, the list {"Summary", "ChartView"} yields a sheet "Summary" and then a sheet
    ''' "ChartView". The counter is not checked against the list length.
    ''' </summary>
    Private Sub OnXlSheetCreated(ByVal sender As Object, ByVal e As DevExpress.XtraPrinting.XlSheetCreatedEventArgs)
        e.SheetName = CurrentInfo.ExportList(CurrentInfo.ExportName)
        CurrentInfo.ExportName += 1
    End Sub

    Private Sub LstSchedulerViews_ItemChecking(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ItemCheckingEventArgs) Handles LstSchedulerViews.ItemChecking
        Try
            ' Moves the selection to the item whose check box is changing, so the selection
            ' follows the check. Any error from setting the index is ignored.
            LstSchedulerViews.SelectedIndex = e.Index
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnShowUsers_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowUsers.ItemClick
    End Sub

    ' Using the last control in a category breaks the category.
    Private Sub ParameterGrid_RowChanged(ByVal sender As Object, ByVal e As DevExpress.XtraVerticalGrid.Events.RowChangedEventArgs) Handles ParameterGrid.RowChanged

        ' Only the pvgParameters row rebuilds the parameter panel. The panel is cleared first, so
        ' it stays empty when no parameter matches.
        If e.Row.Name = "pvgParameters" Then
            ParameterScrollableControl.Controls.Clear()

            Dim vi As ViewInfo
            vi = CurrentInfo.ReturnView()

            For t As Integer = 0 To vi.Parameters.Count - 1
                Dim vp As ViewParameter = vi.Parameters(t)

                ' The first parameter whose name, with " - Cat" removed, equals the selected list
                ' item wins. The test is case-insensitive, so "Region - Cat" matches a selected
                ' "region".
                If vp.Name.Replace(" - Cat", "") = ViewParameterListbox.SelectedItem Then
                    DisplayParameterHandling(vp)
                    Exit For
                End If
            Next

        End If
    End Sub

    Private Sub l_SelectedPageChanged(sender As Object, e As EventArgs) Handles l.SelectedPageChanged

        ' Both scheduler pages load the scheduler grids and show the auto-scheduler frame. They
        ' differ in the inner pane, the caption and which navigation item is made bold.
        If l.SelectedPage Is RbnPageSchedulerJob Then
            LoadSchedulerGrids()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneParameters
            lblSelectedPage.Text = "Job Scheduler"
            ShowJoBSchedulerGrid()
            NbiScheduleJob.Appearance.Font = New Font(NbiScheduleJob.Appearance.Font, FontStyle.Bold)
        ElseIf l.SelectedPage Is RbnPageCalendarOptions Then
            LoadSchedulerGrids()
            NavigationFrameMain.SelectedPage = NavPageAutoScheduler
            NavFrameAS.SelectedPage = NavPaneASSetup
            lblSelectedPage.Text = "Auto Scheduler"
            ShowJoBSchedulerGrid()
            nbiAutoScheduler.Appearance.Font = New Font(nbiAutoScheduler.Appearance.Font, FontStyle.Bold)
            ' Or evaluates both operands, so CurrentInfo.ServiceRunning() is called even when
            ' Sys.ServiceTables is already True.
            If (Sys.ServiceTables) Or (CurrentInfo.ServiceRunning()) Then
                ShowServiceJobs()
            End If
        End If

    End Sub

    Private Sub PropertyGridAll_CellValueChanging(ByVal sender As System.Object, ByVal e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridAll.CellValueChanging


    End Sub
#End Region
#Region "Ribbon Buttons"

    Private Sub BtnPublishWR_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPublishWR.ItemClick
        Try
            ' The publish dialog is modal. Its result is not used here, and any exception is
            ' reported as a message rather than propagated.
            Dim WRPub As New WRPublish
            Dim result As DialogResult = WRPub.ShowDialog()
        Catch ex As Exception
            XtraMessageBox.Show("Error - " + ex.Message)
        End Try

    End Sub

    Private Sub NewReport()
        ' The guards run in order: a connection must exist, then Finished Reporting and then
        ' Visualize must be closed. No report state changes until all three pass.
        If ConnectionSettings.Connections.Count = 0 Then
            Dim result As DialogResult = XtraMessageBox.Show("No database connections are defined.")
        Else
            If My.Forms.FinishedReporting.Visible Then
                Dim result As DialogResult = XtraMessageBox.Show("Please close Finished Reporting first.")
            ElseIf My.Forms.Visualize.Visible Then
                XtraMessageBox.Show("Please close Visualize first.")
            Else
                If ReportChanged Then
                    Dim yesNo As New VDMYesNoCancel
                    If CurrentFileName = "" Then
                        yesNo.LabelControl1.Text = "Save changes to the current report?"
                    Else
                        yesNo.LabelControl1.Text = "Save changes to " + Path.GetFileName(CurrentFileName) + " - Cat"
                    End If
                    yesNo.YesNoType = "Save"
                    Dim answer As DialogResult = yesNo.ShowDialog()
                    ' Response is a string and is compared case-insensitively. "Cancel", or any
                    ' unmatched answer, keeps the current report.
                    Select Case yesNo.Response
                        Case "Yes"
                            ' Saving runs through the save button's own handler. SaveCancelled is
                            ' read afterwards, so a save the user abandons leaves the current
                            ' report in place.
                            iSave.PerformClick()
                            If Not SaveCancelled Then
                                ResetReport()
                                StartNewReport()
                            End If
                        Case "No"
                            ResetReport()
                            StartNewReport()
                        Case "Cancel"
                    End Select
                Else
                    ResetReport()
                    StartNewReport()
                End If
                ' The file tree images are reset and the ribbon state refreshed whichever answer
                ' was given, including Cancel.
                If CurrentSettings.MultipleDatabase Then
                    ResetTVFilesImages()
                End If
                UpdateRibbonState()
            End If
        End If
    End Sub

    Private Sub OpenReport()
        If ConnectionSettings.Connections.Count = 0 Then
            Dim result As DialogResult = XtraMessageBox.Show("No database connections are defined.")
        Else
            If My.Forms.FinishedReporting.Visible Then
                Dim result As DialogResult = XtraMessageBox.Show("Please close Finished Reporting first.")
            ElseIf My.Forms.Visualize.Visible Then
                XtraMessageBox.Show("Please close Visualize first.")
            Else
                If ReportChanged Then
                    Dim yesNo As New VDMYesNoCancel
                    If CurrentFileName = "" Then
                        yesNo.LabelControl1.Text = "Save changes to the current report?"
                    Else
                        yesNo.LabelControl1.Text = "Save changes to " + Path.GetFileName(CurrentFileName) + " - Cat"
                    End If
                    yesNo.YesNoType = "Save"
                    Dim answer As DialogResult = yesNo.ShowDialog()
                    Select Case yesNo.Response
                        Case "Yes"
                            iSave.PerformClick()
                            If Not SaveCancelled Then
                                ResetReport()
                                ' The report is reset before the open dialog is shown, so closing
                                ' it without a selection leaves an empty report rather than the
                                ' previous one.
                                Dim openForm As New WROpen
                                Dim openResult As DialogResult = openForm.ShowDialog()
                                If openForm.SelectedReport <> "" Then
                                    Dim tr As TableResult = LoadReportDefinition(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), openForm.SelectedReport)
                                    ' Splitting on CRLF before LF keeps stray carriage returns out
                                    ' of the lines, and blank lines are dropped. For example,
                                    ' "A\r\n\r\nB" becomes {"A", "B"}.
                                    Dim lines() As String = tr.Result.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                                    ' SqlStatement is cleared so that SetAndCreateStatement builds
                                    ' the query only from the view just loaded.
                                    SqlStatement = ""
                                    CurrentInfo.View = LoadViewDefinition(openForm.SelectedReport, False, False, lines)
                                    SetAndCreateStatement()
                                    ' The definition is read from, and the report connected to,
                                    ' the same selected connection.
                                    ConnectToDatabase(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), False)
                                    ribbonPageExportNoPreview.Enabled = True
                                    ReportLoaded = True
                                    SetReportState()
                                    Text = GetFormText(CurrentInfo.View.ViewName) + " - Report"
                                End If
                            End If
                        Case "No"
                            ResetReport()
                            Dim openForm As New WROpen
                            Dim openResult As DialogResult = openForm.ShowDialog()
                            If openForm.SelectedReport <> "" Then
                                Dim tr As TableResult = LoadReportDefinition(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), openForm.SelectedReport)
                                Dim lines() As String = tr.Result.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                                SqlStatement = ""
                                CurrentInfo.View = LoadViewDefinition(openForm.SelectedReport, False, False, lines)
                                SetAndCreateStatement()
                                ConnectToDatabase(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), False)
                                ribbonPageExportNoPreview.Enabled = True
                                ReportLoaded = True
                                SetReportState()
                                Text = GetFormText(CurrentInfo.View.ViewName) + " - Report"
                            End If
                        Case "Cancel"
                    End Select
                Else
                    ResetReport()
                    Dim openForm As New WROpen
                    Dim openResult As DialogResult = openForm.ShowDialog()
                    If openForm.SelectedReport <> "" Then
                        Dim tr As TableResult = LoadReportDefinition(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), openForm.SelectedReport)
                        Dim lines() As String = tr.Result.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        SqlStatement = ""
                        CurrentInfo.View = LoadViewDefinition(openForm.SelectedReport, False, False, lines)
                        SetAndCreateStatement()
                        ConnectToDatabase(ConnectionSettings.ReturnConnection(ConnectionSettings.SelectedConnection), False)
                        ribbonPageExportNoPreview.Enabled = True
                        ReportLoaded = True
                        SetReportState()
                        Text = GetFormText(CurrentInfo.View.ViewName) + " - Report"
                    End If
                End If
                If CurrentSettings.MultipleDatabase Then
                    ResetTVFilesImages()
                End If
                UpdateRibbonState()
            End If
            ' This extension test runs after every path through the guards, including when a
            ' message was shown instead. ToUpper makes ".vov" and ".VOV" both match, so
            ' "Sales.vov" sets IsVoV.
            If Path.GetExtension(CurrentInfo.View.ViewName).ToUpper() = ".VOV" Then
                CurrentInfo.View.IsVoV = True
            End If
        End If
    End Sub

    Private Sub BtnOpenWR_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenWR.ItemClick
        Try
            ' Exceptions from opening are shown in a message, as Publish does.
            OpenReport()
        Catch ex As Exception
            XtraMessageBox.Show("Error - " + ex.Message)
        End Try
    End Sub

#End Region
End Class
End Namespace
