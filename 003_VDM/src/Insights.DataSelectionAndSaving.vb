' Handles the Insights form's ribbon commands for loading a saved data file into the selected page
' and for keeping layouts on disk. Choosing data lists the XML files in the selected pane's
' schedule, view and execution folder, newest first, lets the user pick one, loads it into a
' DataSet and hands its tables to whichever grid, pivot grid, chart, dashboard or report the page
' hosts. The layout commands share SelectedLayout and SelectedLayoutFile: Save writes to the
' remembered file, and SaveAs first sets both from a dialog. Both also write the navigation bar
' under InsightsLayoutDirectory. The ChangesMade flag is set by Changes and cleared by
' ChangesSaved, and it drives the save prompt before a new layout is started or the form is
' closed. Option Compare Text makes the string comparisons and Select Case matching in this file
' ignore case.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.DashboardWin

Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set only by the return-to-main command, so that Insights_Closed can tell that close apart
    ''' from any other and skip exiting the application.
    ''' </summary>
    Private ReturningToMain As Boolean
    ''' <summary>
    ''' True after Changes marks the layout as edited, and False after ChangesSaved. Save and SaveAs
    ''' leave it True when their dialog is cancelled or their write fails, and the prompt handlers
    ''' use this to detect an unsuccessful save.
    ''' </summary>
    Private ChangesMade As Boolean

    ''' <summary>
    ''' Reloads the selected page from a data file the user picks. It acts only when the page has at
    ''' least one pane and has been created, and otherwise it does nothing.
    ''' </summary>
    Private Sub BtnSelectData_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSelectData.ItemClick
        Try
            If Settings.SelectedPage.Panes.Count > 0 Then
                If Settings.SelectedPage.Created Then
                    ' Only the first pane is used, and its Schedule, View and Execution names
                    ' choose both the data folder and what LoadData reads.
                    Dim Pane As InsightsPane = Settings.SelectedPage.Panes(0)

                    Dim DataSelection As New InsightsDataSelection

                    ' The folder path is built from the extension-less names. For example,
                    ' Schedule "Sales.xml", View "Daily.x" and Execution "Run1.xml" give
                    ' InsightsDirectory & "Sales\Daily\Run1\", so InsightsDirectory must already
                    ' end in a separator. A missing folder makes GetFiles throw, and the outer
                    ' Catch reports it.
                    Dim ScheduleDirectory = New DirectoryInfo(VDMSettings.InsightsDirectory & Path.GetFileNameWithoutExtension(Pane.Schedule) & "\" & Path.GetFileNameWithoutExtension(Pane.View) & "\" & Path.GetFileNameWithoutExtension(Pane.Execution) & "\")
                    Dim Files() = ScheduleDirectory.GetFiles("*.xml")

                    ' Sorting by newest write time puts the most recent file first. FileNames and
                    ' FileCreatedTimes are filled in step, so they share indexes, and the times
                    ' stored are last write times.
                    Dim QueueContentsFiles As IOrderedEnumerable(Of FileInfo) = Files.OrderByDescending(Function(f) f.LastWriteTime)

                    For Each FileInfo In QueueContentsFiles
                        DataSelection.FileNames.Add(FileInfo.Name)
                        DataSelection.FileCreatedTimes.Add(FileInfo.LastWriteTime)
                    Next

                    DataSelection.ShowDialog()
                    ' A Nothing Selection means the dialog closed without a choice. The dialog is
                    ' disposed here because the Finally below is not reached on this path.
                    If DataSelection.Selection Is Nothing Then
                        DataSelection.Dispose()
                        Exit Sub
                    End If
                    ' Declared before the inner Try so that its Finally can close whatever panel
                    ' was opened.
                    Dim SplashScreen As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

                    Try
                        SplashScreen = ShowProgressPanel()

                        ' The chosen file name selects the data. The cases below read Tables(0) as
                        ' the detail rows and Tables(1) as the summary rows, so ds must hold at
                        ' least those two tables.
                        Dim ds As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution, DataSelection.Selection)
                        ' Each case casts the first child of the first child of
                        ' NavigationPaneInsights.SelectedPage to the control type it expects, so a
                        ' page hosting a different control makes the cast throw into the outer
                        ' Catch.
                        Select Case Pane.ControlType
                            Case "DetailGrid"
                                Dim MyGrid As GridControl = NavigationPaneInsights.SelectedPage.Controls(0).Controls(0)
                                MyGrid.DataSource = ds.Tables(0)
                            Case "SummaryGrid"
                                Dim MyGrid As GridControl = NavigationPaneInsights.SelectedPage.Controls(0).Controls(0)
                                MyGrid.DataSource = ds.Tables(1)
                            Case "PivotGrid"
                                Dim MyGrid As PivotGridControl = NavigationPaneInsights.SelectedPage.Controls(0).Controls(0)
                                MyGrid.DataSource = ds.Tables(0)

                            Case "Chart"
                                Dim MyChart As ChartControl = NavigationPaneInsights.SelectedPage.Controls(0).Controls(0)
                                ' The chart is unbound first, and it then gets copies of both
                                ' tables, because a DataTable can belong to only one DataSet and
                                ' ds still owns the originals. The names Details and Summary are
                                ' the ones the chart's bindings see.
                                MyChart.DataSource = Nothing
                                Dim ChartReportData As New DataSet
                                Dim DetailTable As DataTable = ds.Tables(0).Copy
                                Dim SummaryTable As DataTable = ds.Tables(1).Copy
                                DetailTable.TableName = "Details"
                                SummaryTable.TableName = "Summary"
                                ChartReportData.Tables.Add(DetailTable)
                                ChartReportData.Tables.Add(SummaryTable)
                                MyChart.DataSource = ChartReportData

                            Case "Visualization"
                                Dim MyDashboard As DashboardViewer = NavigationPaneInsights.SelectedPage.Controls(0).Controls(0)


                                Dim SchedulerJob As New SchedulerJob
                                Dim SchedulerExecution As New SchedulerExecution
                                SchedulerJob.Open(VDMSettings.InsightsDirectory & Path.GetFileNameWithoutExtension(Pane.Schedule) & "\Layout")

                                For Each SchedulerViewX In SchedulerJob.Views
                                    If Path.GetFileNameWithoutExtension(SchedulerViewX.View) = Pane.View Then
                                        For Each SchedulerExecutionX In SchedulerViewX.Executions
                                            If SchedulerExecutionX.JobName = Path.GetFileNameWithoutExtension(Pane.Execution) Then
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next

                                'Set Data
                                Dim ppViewInfo As ViewInfo = CustomView.LoadView(VDMSettings.InsightsDirectory & Path.GetFileNameWithoutExtension(Pane.Schedule) & "\" & Path.GetFileNameWithoutExtension(Pane.View) & "\Layout", False, True, Nothing)
                                ' The view's Layout under the schedule and view folders decides
                                ' the binding. With a view of views built as a dataset, each
                                ' dashboard data source gets the table of ds whose name matches
                                ' its own (case ignored), and a source with no match keeps its old
                                ' data. In every other case the first two sources get the detail
                                ' and summary tables, so the dashboard needs at least two data
                                ' sources.
                                If ppViewInfo.IsVoV Then
                                    If ppViewInfo.VoVOption = "BuildDataset" Then

                                        For i = 0 To MyDashboard.Dashboard.DataSources.Count - 1
                                            For i1 = 0 To ds.Tables.Count - 1
                                                If ds.Tables(i1).TableName = MyDashboard.Dashboard.DataSources(i).Name Then
                                                    MyDashboard.Dashboard.DataSources(i).Data = ds.Tables(i1)
                                                End If
                                            Next

                                        Next
                                    Else
                                        MyDashboard.Dashboard.DataSources(0).Data = ds.Tables(0)
                                        MyDashboard.Dashboard.DataSources(1).Data = ds.Tables(1)
                                    End If
                                Else
                                    MyDashboard.Dashboard.DataSources(0).Data = ds.Tables(0)
                                    MyDashboard.Dashboard.DataSources(1).Data = ds.Tables(1)
                                End If


                            Case "FinishedReport"
                                ' The schedule's Layout job is searched for the view whose
                                ' extension-less name matches the pane's view, and then for the
                                ' execution whose JobName equals the extension-less execution file
                                ' name. With no match, SchedulerExecution stays the fresh instance
                                ' created here.
                                Dim SchedulerJob As New SchedulerJob
                                Dim SchedulerExecution As New SchedulerExecution
                                SchedulerJob.Open(VDMSettings.InsightsDirectory & Path.GetFileNameWithoutExtension(Pane.Schedule) & "\Layout")

                                For Each SchedulerViewX In SchedulerJob.Views
                                    If Path.GetFileNameWithoutExtension(SchedulerViewX.View) = Path.GetFileNameWithoutExtension(Pane.View) Then
                                        For Each SchedulerExecutionX In SchedulerViewX.Executions
                                            If SchedulerExecutionX.JobName = Path.GetFileNameWithoutExtension(Pane.Execution) Then
                                                SchedulerExecution = SchedulerExecutionX
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next

                                Dim MyViewInfo As ViewInfo = CustomView.LoadView(VDMSettings.InsightsDirectory & Path.GetFileNameWithoutExtension(Pane.Schedule) & "\" & Path.GetFileNameWithoutExtension(Pane.View) & "\Layout", False, True, Nothing)
                                ' The report being refreshed is the DocumentSource of the
                                ' DocumentViewer hosted on the page.
                                Dim MyReport As XtraReport = CType(NavigationPaneInsights.SelectedPage.Controls(0).Controls(0), DevExpress.XtraPrinting.Preview.DocumentViewer).DocumentSource
                                ' InsightsDateLabel is a comma-separated list. For example, "A,B"
                                ' is split into the two items A and B, which are passed to
                                ' SetDateLabel for the children of each top-level report control.
                                If SchedulerExecution.InsightsDateLabel <> "" Then
                                    For Each o In MyReport.Controls
                                        SetDateLabel(Split(SchedulerExecution.InsightsDateLabel, ","), o.Controls, Pane)
                                    Next
                                End If


                                If MyViewInfo.IsVoV Then
                                    If MyViewInfo.VoVOption = "BuildDataset" Then
                                        SchedulerExecution.RefreshData(MyViewInfo, ds, MyReport)
                                    Else
                                        SchedulerExecution.RefreshData(MyViewInfo, ds, MyReport)
                                    End If
                                Else
                                    SchedulerExecution.RefreshData(MyViewInfo, ds, MyReport)
                                End If

                                ' CreateDocument rebuilds the report pages so that the viewer
                                ' shows the refreshed data.
                                MyReport.CreateDocument()
                        End Select

                        ' The status text is set only after loading and binding finish, because
                        ' any exception jumps past it to the Catch.
                        Dim TemplateStatus As String = "Job: " & Path.GetFileNameWithoutExtension(Pane.Schedule) & " View: " & Path.GetFileNameWithoutExtension(Pane.View) & " Execution: " & Path.GetFileNameWithoutExtension(Pane.Execution) & " Schedule: " & Pane.DataFile
                        TxtStatus.Caption = TemplateStatus
                    Finally
                        ' Runs on success and on failure, closing the progress panel and disposing
                        ' the selection dialog.
                        CloseProgressPanel(SplashScreen)
                        DataSelection.Dispose()
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Errors from any step, such as a missing data folder or a hosted control of an
            ' unexpected type, are shown to the user instead of propagating out of the event
            ' handler.
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Puts a data type icon from SVGCollectionDatatypes on each grid column header, pairing grid
    ''' columns with table columns by position, so the view's columns must be in table order.
    ''' Decimal, Double and Single share one icon, the integer types share another, and String and
    ''' Char share a third, all aligned far. Types not listed, such as Byte or Guid, get no icon.
    ''' </summary>
    Public Sub ApplyDetailDataTypeImages(Grid As GridControl, Table As DataTable)
        Try

            ' A Nothing table leaves the grid untouched.
            If Not Table Is Nothing Then
                Dim MyView As GridView = Grid.MainView
                MyView.Images = SVGCollectionDatatypes
                For i = 0 To Table.Columns.Count - 1
                    ' Table columns beyond the view's column count are skipped rather than
                    ' indexing past the view's columns.
                    If i <= MyView.Columns.Count - 1 Then
                        Dim Type As Type = Table.Columns(i).DataType
                        If Type Is GetType(Decimal) Then
                            MyView.Columns(i).ImageIndex = 26
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Int16) Then
                            MyView.Columns(i).ImageIndex = 3
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Int32) Then
                            MyView.Columns(i).ImageIndex = 3
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Int64) Then
                            MyView.Columns(i).ImageIndex = 3
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Double) Then
                            MyView.Columns(i).ImageIndex = 26
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Single) Then
                            MyView.Columns(i).ImageIndex = 26
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(String) Then
                            MyView.Columns(i).ImageIndex = 1
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Char) Then
                            MyView.Columns(i).ImageIndex = 1
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(DateTime) Then
                            MyView.Columns(i).ImageIndex = 2
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Date) Then
                            MyView.Columns(i).ImageIndex = 2
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(Boolean) Then
                            MyView.Columns(i).ImageIndex = 7
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        ElseIf Type Is GetType(TimeSpan) Then
                            MyView.Columns(i).ImageIndex = 6
                            MyView.Columns(i).ImageAlignment = StringAlignment.Far
                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            ' Failures are recorded as a view error and logged as a warning with code 801 rather
            ' than raised, so the caller carries on.
            AddViewError(ex.Message, "ApplyDetailDataTypeImages", "")
            WriteLog(ProcessID, RunInfo.View.ViewName, "Failed applying detail grid datatypes. " & ex.Message, False, "ApplyDetailDataTypeImages", "Warning", 801, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub BtnOpen_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnOpen.ItemClick
        Dim FileOpen As New OpenFileDialog
        FileOpen.InitialDirectory = VDMSettings.InsightsLayoutDirectory
        ' Any result other than Cancel passes the chosen path to LoadLayouts. No filter is set, so
        ' any file can be picked.
        If FileOpen.ShowDialog <> DialogResult.Cancel Then
            LoadLayouts(FileOpen.FileName)
        End If
    End Sub

    Private Sub BtnSave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSave.ItemClick
        ' An empty SelectedLayout means the layout has never been saved or was reset by NewLayout,
        ' so there is no file to write yet and the user is asked for one.
        If SelectedLayout = "" Then
            SaveAs()
        Else
            Save()
        End If

    End Sub

    Private Sub BtnSaveAs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveAs.ItemClick
        SaveAs()
    End Sub

    Private Sub BtnReturnToMain_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnReturnToMain.ItemClick
        VDMMain.Show()
        VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        ' Set before Close so that Insights_Closed does not exit the application after the main
        ' window has been shown again.
        ReturningToMain = True
        Me.Close()
    End Sub

    Private Sub Insights_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' When LoadInsights is set, closing this form in any way other than returning to main sets
        ' CloseVDM and exits the whole application.
        If VDMSettings.LoadInsights Then
            If Not ReturningToMain Then
                CloseVDM = True
                Application.Exit()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens the ribbon print preview only when the selected control's first child is a grid, pivot
    ''' grid or chart. The call is late-bound through Object, and any other hosted control does
    ''' nothing.
    ''' </summary>
    Private Sub BtnPrintPreview_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPrintPreview.ItemClick
        If SelectedControl IsNot Nothing Then
            If SelectedControl.Controls.Count > 0 Then
                Dim MyPage As Object = SelectedControl.controls(0)
                If Not (TypeOf MyPage Is System.Windows.Controls.DocumentViewer) Then
                    If TypeOf MyPage Is GridControl Or TypeOf MyPage Is PivotGridControl Or TypeOf MyPage Is ChartControl Then
                        MyPage.ShowRibbonPrintPreview()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for a .vdmi file and then writes the pages table to it and the navigation bar beside
    ''' the other layouts. Cancelling the dialog changes nothing, so ChangesMade stays as it was.
    ''' </summary>
    Private Sub SaveAs()
        Dim SaveFile As New XtraSaveFileDialog
        SaveFile.InitialDirectory = VDMSettings.InsightsLayoutDirectory
        SaveFile.Filter = "Insight Layouts (*.vdmi)|*.vdmi"
        SaveFile.DefaultExt = ".vdmi"
        If SaveFile.ShowDialog <> DialogResult.Cancel Then
            Try

                ' Save later writes to the file picked in the dialog; the navigation layout stays
                ' in InsightsLayoutDirectory under this name.
                SelectedLayout = Path.GetFileNameWithoutExtension(SaveFile.FileName)
                SelectedLayoutFile = SaveFile.FileName

                ' The Navigation folder is created on first use so that SaveToXml has somewhere to
                ' write.
                If Not System.IO.Directory.Exists(VDMSettings.InsightsLayoutDirectory & "Navigation\") Then
                    System.IO.Directory.CreateDirectory(VDMSettings.InsightsLayoutDirectory & "Navigation\")
                End If

                '  Save pages
                Dim PageData As DataTable = UpdateInsightsTable()
                ' WriteSchema stores the column types along with the rows, so reading the file
                ' back restores typed columns.
                PageData.WriteXml(SaveFile.FileName, XmlWriteMode.WriteSchema)

                NavBarControlInsights.SaveToXml((VDMSettings.InsightsLayoutDirectory) & "Navigation\" & SelectedLayout & ".xml")
                ' Reached only after both writes succeed. On an exception the error is logged with
                ' code 7021 and not shown, and ChangesMade stays True, which is how callers see
                ' the failure.
                ChangesSaved()

            Catch ex As Exception
                WriteLog(ProcessID, "", "Error Saving Layout: " & ex.Message, False, "", "Error", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Writes to the remembered SelectedLayoutFile, so that file must be set whenever
    ''' SelectedLayout is non-empty. The usage counter rises before the write, so it also counts
    ''' attempts that fail.
    ''' </summary>
    Private Sub Save()
        Try
            GlobalVars.Usage.InsightsSaved += 1
            If Not System.IO.Directory.Exists(VDMSettings.InsightsLayoutDirectory & "Navigation\") Then
                System.IO.Directory.CreateDirectory(VDMSettings.InsightsLayoutDirectory & "Navigation\")
            End If

            '  Save pages
            Dim PageData As DataTable = UpdateInsightsTable()
            PageData.WriteXml(SelectedLayoutFile, XmlWriteMode.WriteSchema)

            ' The navigation file is named from SelectedLayout, not from the chosen path. For
            ' example, a layout saved as D:\x\Sales.vdmi pairs with Navigation\Sales.xml under
            ' InsightsLayoutDirectory.
            NavBarControlInsights.SaveToXml((VDMSettings.InsightsLayoutDirectory) & "Navigation\" & SelectedLayout & ".xml")
            ChangesSaved()

        Catch ex As Exception
            ' A failed save is logged with code 7020 and skips ChangesSaved, leaving the title
            ' marked and ChangesMade True.
            WriteLog(ProcessID, "", "Error Saving Layout: " & ex.Message, False, "", "Error", 7020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub Changes()
        ' Removing every asterisk before appending one keeps a single marker, so repeated calls on
        ' "Sales" still give "Sales*" rather than "Sales**".
        Me.Text = Me.Text.Replace("*", "") & "*"
        ChangesMade = True
    End Sub

    Private Sub ChangesSaved()
        ' Resets the title to the bare layout name, which is empty after NewLayout.
        Me.Text = SelectedLayout
        ChangesMade = False
    End Sub

    ''' <summary>Disposes the controls that Container holds; disposing takes each out of it.</summary>
    Private Shared Sub DisposeControls(Container As Control)
        ' Runs backwards because each disposed control leaves the collection, and a forward loop
        ' would skip the controls that shift down into freed indexes.
        For i = Container.Controls.Count - 1 To 0 Step -1
            Container.Controls(i).Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Returns the form to an empty, unsaved layout. It ends with ChangesSaved so that the empty
    ''' layout counts as unchanged and closing right away does not prompt.
    ''' </summary>
    Private Sub NewLayout()
        SelectedLayout = ""
        Settings = New InsightsSettings

        For Each page As DevExpress.XtraBars.Navigation.NavigationPageBase In NavigationPaneInsights.Pages
            DisposeControls(page)
            page.Controls.Clear()
        Next
        ' The pages are cleared only after the loop, which needs them still listed to dispose each
        ' one's controls.
        NavigationPaneInsights.Pages.Clear()

        NavBarControlInsights.Items.Clear()
        NavBarControlInsights.Groups.Clear()

        InsightsTable = New DataTable
        ChangesSaved()
    End Sub

    ''' <summary>
    ''' Starts a new layout, first offering to save any unsaved edits. Cancel keeps everything, and
    ''' No discards the edits.
    ''' </summary>
    Private Sub BtnNewLayout_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnNewLayout.ItemClick
        If ChangesMade Then
            Select Case ShowSaveChangesPrompt()
                Case DialogResult.Cancel
                    Exit Sub
                Case DialogResult.No
                    NewLayout()
                    Exit Sub
                Case DialogResult.Yes
                    If SelectedLayout = "" Then
                        SaveAs()
                    Else
                        Save()
                    End If
                    ' A cancelled SaveAs dialog or a logged save error both leave ChangesMade
                    ' True, so the current layout is kept rather than replaced.
                    If ChangesMade Then Exit Sub
                    NewLayout()
                    Exit Sub
            End Select
        Else
            NewLayout()
        End If
    End Sub

    ''' <summary>
    ''' Runs before Insights_Closed, so a close cancelled here never reaches the application exit
    ''' there.
    ''' </summary>
    Private Sub Insights_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If ChangesMade Then
            ' Cancel keeps the form open. No closes it without saving, and Yes saves and then lets
            ' the close continue only when the save succeeded.
            Select Case ShowSaveChangesPrompt()
                Case DialogResult.Yes
                    If SelectedLayout = "" Then
                        SaveAs()
                    Else
                        Save()
                    End If
                    ' ChangesMade is still True after a cancelled SaveAs dialog as well as after a
                    ' failed write, so both stop the close.
                    If ChangesMade Then e.Cancel = True
                Case DialogResult.No
                Case DialogResult.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub
End Class
