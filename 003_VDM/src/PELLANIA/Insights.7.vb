' Handles the ribbon commands of the Insights form. Select Data lists the XML data files for the
' selected pane's schedule, view and execution, newest first, and binds the chosen file's
' generated DataSet to the pane's grid, pivot, chart, dashboard or report control. Open, Save and
' Save As work through _DocumentFilePath, which decides whether Save asks for a path. _ClosingForm
' must be set before Close so the Closed handler can tell a return to the main form from a close
' that ends the application. Option Compare Text makes every string "=" and Select Case in this
' file ignore case.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraPivotGrid

Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Declared as Object, so member calls on it in the print preview handler are resolved at run
    ''' time.
    ''' </summary>
    Private _insightsView As Object
    ''' <summary>
    ''' An empty path means the document has not been saved yet, so Save is routed to Save As.
    ''' </summary>
    Private _DocumentFilePath As String
    ''' <summary>
    ''' Set just before Close when returning to the main form; Insights_Closed reads it to skip
    ''' exiting the application.
    ''' </summary>
    Private _ClosingForm As Boolean

    Private Sub InsightsSelectData_Click(sender As Object, e As ItemClickEventArgs) Handles BtnSelectData.ItemClick
        Try
            ' Nothing happens, not even the dialog, unless the selected page is created and has at
            ' least one pane; only the first pane is used.
            If _insightsSettings.SelectedPage.Panes.Count > 0 AndAlso _insightsSettings.SelectedPage.Created Then

                ' Counted before the dialog opens, so a cancelled selection is still counted.
                ICMMainForm.PELLANIAUsage.InsightsSelectData += 1
                Dim InsightsPane As InsightsPane = _insightsSettings.SelectedPage.Panes(0)


                Using FormInsightsDataSelection As New InsightsDataSelection
                ' No separator is inserted after InsightsDirectory, so that setting must end with
                ' one. For example, schedule "Daily.xml", view "Sales.xml" and execution "Run1"
                ' give the folder "Daily_JobSales_JobRun1_Job". A missing folder makes GetFiles
                ' throw, which the outer Catch reports.
                Dim DirectoryInfo As IO.DirectoryInfo = New IO.DirectoryInfo(ICMMainForm.PELLANIASettings.InsightsDirectory & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & "_Job" & IO.Path.GetFileNameWithoutExtension(InsightsPane.View) & "_Job" & IO.Path.GetFileNameWithoutExtension(InsightsPane.Execution) & "_Job")
                Dim files() As IO.FileInfo = DirectoryInfo.GetFiles("*.xml")
                ' Newest files come first, and the two lists below are filled in step, so index i
                ' of each describes the same file.
                Dim userFiles = From x In files Order By x.LastWriteTime Descending
                For Each file In userFiles
                    FormInsightsDataSelection.FileNames.Add(file.Name)
                    FormInsightsDataSelection.FileCreatedTimes.Add(file.LastWriteTime)
                Next

                Dim Result As DialogResult = FormInsightsDataSelection.ShowDialog
                ' A cancel is detected by Selection staying Nothing, not by the dialog result.
                If FormInsightsDataSelection.Selection Is Nothing Then Exit Sub
                ' Starts as Nothing so the Finally block can always pass it to CloseWait, even if
                ' ShowWait itself fails.
                Dim SplashScreen As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                Try
                    SplashScreen = ShowWait()
                    ' The branches below treat Tables(0) as the detail data and Tables(1) as the
                    ' summary data.
                    Dim DataSet As DataSet = GenerateInsightsData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution, FormInsightsDataSelection.Selection)
                    Select Case InsightsPane.ControlType
                        Case "GridControl"
                            ICMMainForm.PELLANIAUsage.InsightsDetail += 1
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            ' The grid must be the first child of the page's first child; any
                            ' other control type makes the assignment throw, and the outer Catch
                            ' reports it.
                            Dim GC1 As GridControl = PanePage.Controls(0).Controls(0)
                            GC1.DataSource = DataSet.Tables(0)

                        Case "GridControlSummary"
                            ICMMainForm.PELLANIAUsage.InsightsSummary += 1
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            Dim GC1 As GridControl = PanePage.Controls(0).Controls(0)
                            GC1.DataSource = DataSet.Tables(1)

                        Case "PivotGrid"
                            ICMMainForm.PELLANIAUsage.InsightsPivot += 1
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            Dim GC1 As PivotGridControl = PanePage.Controls(0).Controls(0)
                            GC1.DataSource = DataSet.Tables(0)

                        Case "chartControl"
                            ICMMainForm.PELLANIAUsage.InsightsChart += 1
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            Dim CC1 As DevExpress.XtraCharts.ChartControl = PanePage.Controls(0).Controls(0)
                            ' The old binding is cleared before the new DataSet is attached.
                            CC1.DataSource = Nothing
                            Dim CloneDataset As System.Data.DataSet = New DataSet
                            ' The tables are copied because a DataTable that already belongs to
                            ' one DataSet cannot be added to another. The copies are renamed so
                            ' the chart always sees the tables "Data" and "DataSummary", whatever
                            ' names the generated set used.
                            Dim CloneDataTable1 As DataTable = DataSet.Tables(0).Copy()
                            Dim CloneDataTable2 As DataTable = DataSet.Tables(1).Copy()
                            CloneDataTable1.TableName = "Data"
                            CloneDataTable2.TableName = "DataSummary"
                            CloneDataset.Tables.Add(CloneDataTable1)
                            CloneDataset.Tables.Add(CloneDataTable2)
                            CC1.DataSource = CloneDataset
                        Case "DashboardControl"
                            ICMMainForm.PELLANIAUsage.InsightsVisualization += 1
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            Dim DB1 As DevExpress.DashboardWin.DashboardViewer = PanePage.Controls(0).Controls(0)
                            Dim SchedulerJob As SchedulerJob = New SchedulerJob
                            Dim SchedulerExecution As SchedulerExecution = New SchedulerExecution
                            ' Opens the schedule file, e.g. InsightsDirectory & "Daily.xml", then
                            ' looks for the execution whose view file and job name match the pane.
                            SchedulerJob.Open(ICMMainForm.PELLANIASettings.InsightsDirectory & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & ".xml")
                            For Each View As SchedulerView In SchedulerJob.Views
                                If IO.Path.GetFileNameWithoutExtension(View.View) = IO.Path.GetFileNameWithoutExtension(InsightsPane.View) Then
                                    For Each Execution As SchedulerExecution In View.Executions
                                        If Execution.JobName = IO.Path.GetFileNameWithoutExtension(InsightsPane.Execution) Then
                                            SchedulerExecution = Execution
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next


                            ' The view definition file is named from the schedule and view, e.g.
                            ' "Daily_JobSales.xml".
                            Dim ViewInfo As ViewInfo = CreateViewInfoFromFile(ICMMainForm.PELLANIASettings.InsightsDirectory & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & "_Job" & IO.Path.GetFileNameWithoutExtension(InsightsPane.View) & ".xml", False, True, Nothing)
                            ' For a view of views with option "View", tables are bound to
                            ' dashboard data sources by matching names, and sources without a
                            ' matching table keep their data. Every other case binds the first two
                            ' tables by position, which needs at least two sources and two tables.
                            If ViewInfo.IsVoV Then
                                If ViewInfo.VoVOption = "View" Then
                                    For D1 As Integer = 0 To DB1.Dashboard.DataSources.Count - 1

                                        For D2 As Integer = 0 To DataSet.Tables.Count - 1
                                            ' This name match ignores case because of Option
                                            ' Compare Text.
                                            If DataSet.Tables(D2).TableName = DB1.Dashboard.DataSources(D1).Name Then
                                                DB1.Dashboard.DataSources(D1).Data = DataSet.Tables(D2)
                                            End If
                                        Next
                                    Next
                                Else
                                    DB1.Dashboard.DataSources(0).Data = DataSet.Tables(0)
                                    DB1.Dashboard.DataSources(1).Data = DataSet.Tables(1)
                                End If
                            Else
                                DB1.Dashboard.DataSources(0).Data = DataSet.Tables(0)
                                DB1.Dashboard.DataSources(1).Data = DataSet.Tables(1)
                            End If
                        Case "DocumentViewer"
                            ICMMainForm.PELLANIAUsage.InsightsFinishedReport += 1
                            Dim SchedulerJob As SchedulerJob = New SchedulerJob
                            Dim SchedulerExecution As SchedulerExecution = New SchedulerExecution
                            SchedulerJob.Open(ICMMainForm.PELLANIASettings.InsightsDirectory & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & ".xml")


                            For Each View As SchedulerView In SchedulerJob.Views
                                If IO.Path.GetFileNameWithoutExtension(View.View) = IO.Path.GetFileNameWithoutExtension(InsightsPane.View) Then
                                    For Each Execution As SchedulerExecution In View.Executions
                                        If Execution.JobName = IO.Path.GetFileNameWithoutExtension(InsightsPane.Execution) Then
                                            SchedulerExecution = Execution
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                            Dim ViewInfo As ViewInfo = CreateViewInfoFromFile(ICMMainForm.PELLANIASettings.InsightsDirectory & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & "_Job" & IO.Path.GetFileNameWithoutExtension(InsightsPane.View) & ".xml", False, True, Nothing)
                            Dim PanePage As NavigationPage = NavigationPaneInsights.SelectedPage
                            Dim DocumentViewer As DevExpress.XtraPrinting.Preview.DocumentViewer = PanePage.Controls(0).Controls(0)
                            ' The viewer must already hold an XtraReport; DirectCast throws for
                            ' any other document source.
                            Dim Report As DevExpress.XtraReports.UI.XtraReport = DirectCast(DocumentViewer.DocumentSource, DevExpress.XtraReports.UI.XtraReport)
                            ' The label is split on the literal two characters backslash and "n",
                            ' not on a line break; -1 means no limit on the number of parts. Each
                            ' part list goes to the child controls of every top-level report
                            ' control.
                            If SchedulerExecution.InsightsDateLabel <> "" Then
                                For Each ctl In Report.Controls
                                    SchedulerExecution_SetDateMessagePrefix(Split(SchedulerExecution.InsightsDateLabel, "\n", -1, CompareMethod.Text), ctl.controls, InsightsPane)
                                Next
                            End If
                            If ViewInfo.IsVoV Then
                                If ViewInfo.VoVOption = "View" Then
                                    SchedulerExecution.RefreshData(ViewInfo, DataSet, Report)
                                Else
                                    SchedulerExecution.RefreshData(ViewInfo, DataSet, Report)
                                End If

                            Else
                                SchedulerExecution.RefreshData(ViewInfo, DataSet, Report)
                            End If
                            ' Rebuilds the report pages so the viewer shows the refreshed data.
                            Report.CreateDocument()

                    End Select
                    ' Also runs when the control type matched no case above; in that case no
                    ' control is rebound.
                    TxtStatus.Caption = "Loaded data generated during schedule: " & IO.Path.GetFileNameWithoutExtension(InsightsPane.Schedule) & ", view: " & IO.Path.GetFileNameWithoutExtension(InsightsPane.View) & ", execution: " & IO.Path.GetFileNameWithoutExtension(InsightsPane.Execution) & " from file: " & InsightsPane.DataFile
                Finally
                    ' Closes the wait overlay whether generation and binding succeeded or threw.
                    CloseWait(SplashScreen)
                End Try
                End Using
            End If
        Catch ex As Exception
            ' Errors are reported with the method name and are not rethrown.
            ReportError(ex.Message, "InsightsSelectData_Click", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets a header icon on each grid column from the CLR type of the table column at the same
    ''' index. Columns are matched by position, not by name, and table columns beyond the view's
    ''' column count are skipped. Types not listed keep their current icon. For example, an Int64
    ''' column gets index 3 and a Double column gets 26, both aligned to the far side. A Nothing
    ''' table changes nothing.
    ''' </summary>
    Sub ApplyDetailDataTypeImages(Grid As GridControl, Table As DataTable)
        Dim View As GridView
        Try
            If Table IsNot Nothing Then
                Dim DataType As Type
                ' The assignment throws if the grid's main view is not a GridView; the Catch below
                ' handles that.
                View = Grid.MainView
                View.Images = SVGCollectionDatatypes
                For I As Integer = 0 To Table.Columns.Count - 1
                    If I > View.Columns.Count - 1 Then Continue For
                    DataType = Table.Columns(I).DataType
                    Select Case DataType
                        Case GetType(Decimal)
                            View.Columns(I).ImageIndex = 26
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Short)
                            View.Columns(I).ImageIndex = 3
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Int32)
                            View.Columns(I).ImageIndex = 3
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Int64)
                            View.Columns(I).ImageIndex = 3
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Double)
                            View.Columns(I).ImageIndex = 26
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Single)
                            View.Columns(I).ImageIndex = 26
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(String)
                            View.Columns(I).ImageIndex = 1
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Char)
                            View.Columns(I).ImageIndex = 1
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(DateTime)
                            View.Columns(I).ImageIndex = 2
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Date)
                            View.Columns(I).ImageIndex = 2
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(Boolean)
                            View.Columns(I).ImageIndex = 7
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                        Case GetType(TimeSpan)
                            View.Columns(I).ImageIndex = 6
                            View.Columns(I).ImageAlignment = StringAlignment.Far
                    End Select
                Next
            End If
        Catch ex As Exception
            ReportError(ex.Message, "ApplyDetailDataTypeImages", "")
            ' Besides the message box, writes a log entry with the current user, the current view
            ' name and the selected connection.
            ReportLog(ICMMainForm.CurrentUser, ICMMainForm.CurrentViewInfo.View.ViewName, "Error applying data type images: " & ex.Message, False, "ApplyDetailDataTypeImages", "Error", 801, ICMMainForm.Connections.ReturnConnection(ICMMainForm.Connections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Any dialog result other than Cancel passes the chosen file name to OpeningFile.
    ''' </summary>
    Private Sub BtnOpen_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnOpen.ItemClick
        Dim OpenFileDialog As New OpenFileDialog
        OpenFileDialog.InitialDirectory = ICMMainForm.PELLANIASettings.InsightsLayoutDirectory
        Dim Result As DialogResult = OpenFileDialog.ShowDialog
        If Result = DialogResult.Cancel Then
            Exit Sub
        Else
            OpeningFile(OpenFileDialog.FileName)
        End If
    End Sub

    Private Sub BtnSave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSave.ItemClick
        If _DocumentFilePath = "" Then
            SaveFileAs()
        Else
            SavingFile()
        End If
    End Sub


    Private Sub BtnSaveAs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveAs.ItemClick
        SaveFileAs()
    End Sub

    ''' <summary>
    ''' The main form is shown and its view item selected before this form closes. The flag is set
    ''' before Close because the Closed handler reads it.
    ''' </summary>
    Private Sub BtnReturnToMain_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnReturnToMain.ItemClick
        PELLANIAMain.Show()
        PELLANIAMain.NavBarMain.SelectedItem = PELLANIAMain.NavBarItemView
        _ClosingForm = True
        Close()
    End Sub

    Private Sub Insights_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' When LoadInsights is set, closing this form in any other way marks the application for
        ' exit and ends it.
        If ICMMainForm.PELLANIASettings.LoadInsights AndAlso Not _ClosingForm Then
            ICMMainForm.ExitApplication = True
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when a view object is set and has controls. A WPF DocumentViewer is skipped; for a
    ''' grid, pivot grid or chart the late-bound call below is made. Or evaluates all three type
    ''' tests.
    ''' </summary>
    Private Sub BtnPrintPreview_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPrintPreview.ItemClick
        Dim View As Object = _insightsView
        If _insightsView IsNot Nothing Then
            If _insightsView.Controls.Count > 0 Then
                Dim Z = _insightsView.CC9f9f0c226a46221eba189f8582ce3c14(0)
                If TypeOf Z Is System.Windows.Controls.DocumentViewer Then
                Else
                    If TypeOf Z Is GridControl Or TypeOf Z Is PivotGridControl Or TypeOf Z Is DevExpress.XtraCharts.ChartControl Then
                        Z.C5d8c4648c16de122ea9b979d0166f2b8()
                    End If
                End If
            End If
        End If
    End Sub
End Class
End Namespace
