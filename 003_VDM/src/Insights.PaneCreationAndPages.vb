' Builds and switches the pages of the Insights navigation pane, with each page filled from saved
' layouts and data files. Selecting a page runs LoadPage; a page not yet built first evicts the
' oldest built page through ClearOldestPage, then creates a pane for each matching InsightsTable
' row. CreateViz writes a saved dashboard layout to a temporary file and loads it, and RefreshData
' binds fresh tables to the layout's data sources. CreatedPages and each page's Created flag are
' shared state that must change together. Option Compare Text makes every "=" string comparison
' here case-insensitive, including page names, control types and data source names.
Option Compare Text

Imports System.Net.Mail
Imports Newtonsoft.Json
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraGrid
Imports Microsoft.Web.WebView2.WinForms
Imports DevExpress.DashboardWin
Imports WinForms = System.Windows.Forms
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.DashboardCommon
Imports System.Text.Json
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraEditors
Imports Microsoft.Data.SqlClient
Imports DevExpress.XtraPivotGrid
Imports System.Xml
Imports DevExpress.XtraBars

Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' When True, page-selection events are ignored so that filling the pane does not trigger page
    ''' loads.
    ''' </summary>
    Dim Loading As Boolean
    ''' <summary>
    ''' Pages in the order they were built, oldest first; ClearOldestPage removes from index 0 and
    ''' LoadPage appends at the end.
    ''' </summary>
    Dim CreatedPages As New List(Of InsightsPage)

    ''' <summary>
    ''' Builds a DashboardViewer from layout XML stored as lines in Layout and adds it to
    ''' SelectedControl. Nothing is built when UseLayout is False. Any exception, including a
    ''' missing table inside RefreshData, is logged with code 9014 and not rethrown.
    ''' </summary>
    Private Sub CreateViz(ByVal UseLayout As Boolean, ByVal Layout As ArrayList, ByVal Datasource As DataSet, ByVal CurrentReport As ViewInfo)
        Dim sw As StreamWriter
        Dim ViewerLayout As Dashboard
        Dim ViewerControl As DashboardViewer
        Dim IsVoVDataset As Boolean
        Try
            If UseLayout = True Then
                BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                WriteLog(ProcessID, "", "Reading Visualize Layout", False, "", "Info", 9007, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ' LoadFromXml reads from a file, so the layout lines are written to a temporary
                ' file named after ProcessID. This keeps concurrent processes from sharing the
                ' file.
                sw = New StreamWriter((VDMSettings.AppData & "\TMP" & ProcessID & ".TXT"))
                Try
                    ' Each ArrayList entry is written as one line, so the entries must join into
                    ' one XML document.
                    For pct = 0 To Layout.Count - 1
                        sw.WriteLine(Layout(pct))
                    Next
                    sw.Close()
                    ViewerLayout = New Dashboard
                    ViewerControl = New DashboardViewer
                    ViewerControl.AllowPrintDashboardItems = True
                    ViewerControl.AllowInspectAggregatedData = True
                    ViewerControl.AllowInspectRawData = True
                    ViewerControl.Dock = DockStyle.Fill
                    ' Object data sources are kept as saved in the layout; RefreshData later
                    ' replaces their data by name.
                    ViewerControl.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs
                    ViewerLayout.LoadFromXml((VDMSettings.AppData & "\TMP" & ProcessID & ".TXT"))
                Finally
                    sw.Close()
                    ' The temporary file is deleted whether or not loading succeeded, so no layout
                    ' file is left in AppData.
                    Kill(VDMSettings.AppData & "\TMP" & ProcessID & ".TXT")
                End Try
                ' Only the "BuildDataset" option of a VoV report uses name-based table matching in
                ' RefreshData. Other VoV reports use the fixed Detail/Summary binding.
                If CurrentReport.IsVoV = True AndAlso CurrentReport.VoVOption = "BuildDataset" Then
                    IsVoVDataset = True
                End If
                ' Data is bound before the dashboard is assigned to the viewer, so the viewer
                ' first shows the new tables.
                ViewerLayout = RefreshData(CurrentReport.IsVoV, IsVoVDataset, ViewerLayout, Datasource)
                WriteLog(ProcessID, "", "Displaying Visualize", False, "", "Info", 9008, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                ViewerControl.Dashboard = ViewerLayout
                SelectedControl.Controls.Add(ViewerControl)
            End If

        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating Visualization: " & ex.Message, False, "", "Error", 9014, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the data behind the dashboard's object data sources and returns the same dashboard
    ''' instance. Tables are copied, so later disposal of the bound data leaves the caller's DataSet
    ''' intact. Each data source is converted to DashboardObjectDataSource, so another source type
    ''' throws.
    ''' </summary>
    Private Function RefreshData(ByVal IsVoV As Boolean, ByVal IsVoVDataset As Boolean, ByVal VDashboard As DevExpress.DashboardCommon.Dashboard, ByVal DataSource As DataSet) As DevExpress.DashboardCommon.Dashboard
        Dim Detail As DataTable
        Dim Summary As DataTable
        Dim DetailObject As DevExpress.DashboardCommon.DashboardObjectDataSource
        Dim SummaryObject As DevExpress.DashboardCommon.DashboardObjectDataSource
        If IsVoV = True Then
            If IsVoVDataset = False Then
                ' This fixed binding needs at least two tables: table 0 feeds the source named
                ' "Detail" and table 1 the source named "Summary". With fewer tables, Tables(1)
                ' throws.
                Detail = DataSource.Tables(0).Copy
                Detail.TableName = "Details"
                Summary = DataSource.Tables(1).Copy
                Summary.TableName = "Summary"
                DetailObject = New DevExpress.DashboardCommon.DashboardObjectDataSource
                DetailObject.DataSource = Detail
                DetailObject.Name = "Detail"
                SummaryObject = New DevExpress.DashboardCommon.DashboardObjectDataSource
                SummaryObject.DataSource = Summary
                SummaryObject.Name = "Summary"
                ' Data sources with any other name keep whatever data they already had.
                For pct = 0 To VDashboard.DataSources.Count - 1
                    Dim tempDash As DevExpress.DashboardCommon.DashboardObjectDataSource = VDashboard.DataSources(pct)
                    If VDashboard.DataSources(pct).Name = DetailObject.Name Then tempDash.DataSource = DetailObject.DataSource
                    If VDashboard.DataSources(pct).Name = SummaryObject.Name Then tempDash.DataSource = SummaryObject.DataSource
                Next
            Else
                ' BuildDataset mode: every table becomes a candidate named after its TableName, so
                ' a table "Sales" binds to a data source named "Sales" (or "sales").
                Dim Dash As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
                For pct = 0 To DataSource.Tables.Count - 1
                    DetailObject = New DevExpress.DashboardCommon.DashboardObjectDataSource
                    DetailObject.DataSource = DataSource.Tables(pct).Copy
                    DetailObject.Name = DataSource.Tables(pct).TableName
                    Dash.Add(DetailObject)
                Next
                ' For each dashboard data source, the first table with the same name wins and the
                ' inner loop stops. Sources with no matching table are left unchanged.
                For pct = 0 To VDashboard.DataSources.Count - 1
                    For pct1 = 0 To Dash.Count - 1
                        Dim tempDash As DevExpress.DashboardCommon.DashboardObjectDataSource = VDashboard.DataSources(pct)
                        If tempDash.Name = Dash(pct1).Name Then
                            tempDash.DataSource = Dash(pct1).DataSource
                            Exit For
                        End If
                    Next
                Next pct
            End If
        Else
            ' Non-VoV reports use the same fixed binding as the VoV non-dataset branch: table 0
            ' goes to "Detail" and table 1 to "Summary".
            Detail = DataSource.Tables(0).Copy
            Detail.TableName = "Details"
            Summary = DataSource.Tables(1).Copy
            Summary.TableName = "Summary"
            DetailObject = New DevExpress.DashboardCommon.DashboardObjectDataSource
            DetailObject.DataSource = Detail
            DetailObject.Name = "Detail"
            SummaryObject = New DevExpress.DashboardCommon.DashboardObjectDataSource
            SummaryObject.DataSource = Summary
            SummaryObject.Name = "Summary"
            For pct = 0 To VDashboard.DataSources.Count - 1
                Dim tempDash As DevExpress.DashboardCommon.DashboardObjectDataSource = VDashboard.DataSources(pct)
                If VDashboard.DataSources(pct).Name = DetailObject.Name Then tempDash.DataSource = DetailObject.DataSource
                If VDashboard.DataSources(pct).Name = SummaryObject.Name Then tempDash.DataSource = SummaryObject.DataSource
            Next
        End If
        Return VDashboard
    End Function
    ''' <summary>
    ''' Creates a pivot grid from a saved full layout and binds it to Datasource. Nothing is added
    ''' when UseLayout is False, and failures are logged with code 9011.
    ''' </summary>
    Private Sub CreatePivot(ByVal UseLayout As Boolean, ByVal Layout As MemoryStream, ByVal Datasource As DataTable)
        Dim xPivot As PivotGridControl
        Try
            If UseLayout = True Then
                WriteLog(ProcessID, "", "Displaying Pivot", False, "", "Info", 9010, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                xPivot = New PivotGridControl
                ' The layout is restored before the data source is set, so the restored fields are
                ' in place when data arrives.
                xPivot.RestoreLayoutFromStream(Layout, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                xPivot.Dock = DockStyle.Fill
                xPivot.DataSource = Datasource
                SelectedControl.Controls.Add(xPivot)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating Pivot: " & ex.Message, False, "", "Error", 9011, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub CreateGauge(ByVal UseLayout As Boolean, ByVal Layout As MemoryStream, ByVal Datasource As DataTable, ByVal View As ViewInfo)

    End Sub
    ''' <summary>
    ''' Sets the selected page to template "2" and rebuilds it; pages unknown to Settings are
    ''' ignored. Buttons 3 to 5 follow the same pattern with their own template number.
    ''' </summary>
    Private Sub BtnTemplate2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate2.ItemClick
        Dim CurrentNP As DevExpress.XtraBars.Navigation.NavigationPage = NavigationPaneInsights.SelectedPage
        Dim lay As InsightsPage = Settings.ReturnPage(CurrentNP.Name)
        If lay IsNot Nothing Then
            lay.Template = "2"
            CreateTemplate(lay, CurrentNP)
        End If
    End Sub
    ''' <summary>
    ''' Finds a navigation page by name, compared case-insensitively.
    ''' </summary>
    Private Function ReturnNavPage(ByVal Name As String) As Navigation.NavigationPage
        Dim ReturnNP As Navigation.NavigationPage
        For Each np As Navigation.NavigationPage In NavigationPaneInsights.Pages
            If np.Name = Name Then
                ReturnNP = np
                Exit For
            End If
        Next
        ' Returns Nothing when no page has that name.
        Return ReturnNP
    End Function
    ''' <summary>
    ''' Frees the oldest built page once the number of built pages reaches the InsightPages limit.
    ''' This keeps memory bounded while pages are visited.
    ''' </summary>
    Private Sub ClearOldestPage()
        ' Example: with InsightPages = 3 and three pages built, the first one is evicted before a
        ' fourth is built, so the count is 3 again after LoadPage adds it. A limit of 0 disables
        ' eviction.
        If CreatedPages.Count >= VDMsettings.InsightPages AndAlso VDMsettings.InsightPages <> 0 Then
            ' Clearing Created makes the next visit to that page rebuild it through LoadPage.
            Dim OutPage As InsightsPage = CreatedPages.Item(0)
            OutPage.Created = False
            CreatedPages.RemoveAt(0)
            For Each np As DevExpress.XtraBars.Navigation.NavigationPage In NavigationPaneInsights.Pages
                If np.Name = OutPage.Name Then
                    For Each c As Object In np.Controls
                        ' The child controls are copied into an ArrayList first, so removing
                        ' controls does not disturb the collection being enumerated.
                        For Each cc As Object In New System.Collections.ArrayList(CType(c, Control).Controls)
                            Try
                                If TypeOf cc Is GridControl Then
                                    ' Each inner Try swallows a failed cast when the bound data is
                                    ' not the expected type, so the control itself is still
                                    ' disposed.
                                    Try
                                        DirectCast(DirectCast(cc, GridControl).DataSource, DataTable).Dispose()
                                    Catch ex As Exception

                                    End Try
                                    DirectCast(cc, GridControl).Dispose()
                                ElseIf TypeOf cc Is PivotGridControl Then
                                    Try
                                        DirectCast(DirectCast(cc, PivotGridControl).DataSource, DataTable).Dispose()
                                    Catch ex As Exception

                                    End Try
                                    DirectCast(cc, PivotGridControl).Dispose()
                                ElseIf TypeOf cc Is DevExpress.XtraCharts.ChartControl Then
                                    Try
                                        DirectCast(DirectCast(cc, DevExpress.XtraCharts.ChartControl).DataSource, DataSet).Dispose()
                                    Catch ex As Exception

                                    End Try
                                    DirectCast(cc, DevExpress.XtraCharts.ChartControl).Dispose()
                                ElseIf TypeOf cc Is DevExpress.XtraPrinting.Preview.DocumentViewer Then
                                    Try
                                        Dim xrr As XtraReport = DirectCast(cc, DevExpress.XtraPrinting.Preview.DocumentViewer).DocumentSource
                                        If xrr.DataSource IsNot Nothing Then DirectCast(xrr.DataSource, DataSet).Dispose()
                                        xrr.DataSource = Nothing
                                    Catch ex As Exception

                                    End Try
                                    DirectCast(cc, DevExpress.XtraPrinting.Preview.DocumentViewer).Dispose()
                                ElseIf TypeOf cc Is DevExpress.DashboardWin.DashboardViewer Then
                                    Try
                                        For pct = 0 To DirectCast(cc, DevExpress.DashboardWin.DashboardViewer).Dashboard.DataSources.Count - 1
                                            DirectCast(DirectCast(DirectCast(cc, DevExpress.DashboardWin.DashboardViewer).Dashboard.DataSources(pct), DashboardObjectDataSource).DataSource, System.Data.DataTable).Dispose()
                                        Next
                                    Catch ex As Exception

                                    End Try
                                    DirectCast(cc, DevExpress.DashboardWin.DashboardViewer).Dispose()
                                End If
                                ' Each control is cleaned up in its own Try, so one failure does
                                ' not stop the cleanup of the rest.
                                np.Controls.Remove(cc)
                                cc = Nothing
                            Catch ex As Exception

                            End Try
                        Next
                    Next
                    ' Only the first page with a matching name is cleaned.
                    Exit For
                End If
            Next
        End If
        ' Runs on every call, even when nothing was evicted, so the memory of disposed controls
        ' and tables is reclaimed at once.
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Shows a navigation page. The first visit builds its panes; later visits only restore the
    ''' ribbon state that fits the page's first pane. The status caption is set either way.
    ''' </summary>
    Private Sub LoadPage(ByVal InsightPage As InsightsPage, ByVal Page As Navigation.NavigationPage)
        Settings.SelectedPage = InsightPage
        CurrentPageOnLoad = Page
        BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        PrintPreviewStaticItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        ' The evicted page may be any older page, but never this one, because this one is not yet
        ' in CreatedPages.
        If InsightPage.Created = False Then
            ClearOldestPage()
            ' Pane rows for this page are those whose column 0 equals the page name.
            Dim PreviewRows = From PageInfo In InsightsTable
                              Where PageInfo.Field(Of String)(0) = InsightPage.Name
                              Select PageInfo
            Using ph = ShowProgressPanel()
                For Each Pane In PreviewRows
                    ' Rows with no value in column 4 are skipped and produce no pane.
                    If Not IsDBNull(Pane.Item(4)) Then
                        ' A failing pane is skipped silently so the remaining panes still load.
                        Try
                            CreateOnLoad(Pane, True)
                        Catch ex As Exception

                        End Try
                    End If
                Next
                ' The page counts as built even if some panes failed, so it is not rebuilt until
                ' it is evicted.
                InsightPage.Created = True
                CreatedPages.Add(InsightPage)
            End Using
        Else
            ' The report ribbon is hidden and the viewer link cleared first, so they return only
            ' when the first pane is a finished report.
            RibbonPage2.Visible = False
            DocumentViewerRibbonController1.DocumentViewer = Nothing
            If InsightPage.Panes.Count > 0 Then
                If InsightPage.Panes(0).ControlType = "FinishedReport" Then
                    BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                    RibbonPage2.Visible = True
                    PrintPreviewStaticItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    ' The report viewer is expected as the first child of the page's first
                    ' control; without that the ribbon stays unlinked.
                    If Page.Controls.Count > 0 AndAlso Page.Controls(0).Controls.Count > 0 Then
                        DocumentViewerRibbonController1.DocumentViewer = Page.Controls(0).Controls(0)
                    End If
                ElseIf InsightPage.Panes(0).ControlType = "Visualization" Then
                    BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                Else
                    BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                End If
            End If
        End If
        ' The caption is built from the first pane's fields and stays empty for a page with no
        ' panes.
        Dim Status As String = ""
        If InsightPage.Panes.Count > 0 Then
            Status = "Job: " & InsightPage.Panes(0).Schedule & " View: " & InsightPage.Panes(0).View & " Execution: " & InsightPage.Panes(0).Execution & " Schedule: " & InsightPage.Panes(0).DataFile
        End If
        TxtStatus.Caption = Status
    End Sub
    ''' <summary>
    ''' Looks up the selected page's InsightsPage by name and loads it. Selection changes are
    ''' ignored while Loading is True.
    ''' </summary>
    Private Sub NavigationPaneInsights_SelectedPageChanged(sender As Object, e As DevExpress.XtraBars.Navigation.SelectedPageChangedEventArgs) Handles NavigationPaneInsights.SelectedPageChanged
        If Loading = False Then
            Dim selectedPage As Navigation.NavigationPage = DirectCast(e.Page, Navigation.NavigationPage)
            ' Only the first InsightsPage with a matching name is loaded; a page with no match
            ' does nothing.
            For Each InsightPage In Settings.Pages
                If selectedPage.Name = InsightPage.Name Then
                    LoadPage(InsightPage, selectedPage)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same as template 2, but sets template "3".
    ''' </summary>
    Private Sub BtnTemplate3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate3.ItemClick
        Dim CurrentNP As DevExpress.XtraBars.Navigation.NavigationPage = NavigationPaneInsights.SelectedPage
        Dim lay As InsightsPage = Settings.ReturnPage(CurrentNP.Name)
        If lay IsNot Nothing Then
            lay.Template = "3"
            CreateTemplate(lay, CurrentNP)
        End If
    End Sub

    ''' <summary>
    ''' Same as template 2, but sets template "4".
    ''' </summary>
    Private Sub BtnTemplate4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate4.ItemClick
        Dim CurrentNP As DevExpress.XtraBars.Navigation.NavigationPage = NavigationPaneInsights.SelectedPage
        Dim lay As InsightsPage = Settings.ReturnPage(CurrentNP.Name)
        If lay IsNot Nothing Then
            lay.Template = "4"
            CreateTemplate(lay, CurrentNP)
        End If
    End Sub

    ''' <summary>
    ''' Same as template 2, but sets template "5".
    ''' </summary>
    Private Sub BtnTemplate5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate5.ItemClick
        Dim CurrentNP As DevExpress.XtraBars.Navigation.NavigationPage = NavigationPaneInsights.SelectedPage
        Dim lay As InsightsPage = Settings.ReturnPage(CurrentNP.Name)
        If lay IsNot Nothing Then
            lay.Template = "5"
            CreateTemplate(lay, CurrentNP)
        End If
    End Sub

    ''' <summary>
    ''' Reads the newest XML file from the folder for a schedule, view and execution into a new
    ''' DataSet, and records the file's creation time on the pane.
    ''' </summary>
    Private Function LoadData(ByVal Pane As InsightsPane, ByVal ScheduleName As String, ByVal View As String, ByVal Execution As String) As DataSet
        Dim Ds As New DataSet
        ' Any failure is logged but not rethrown, including a missing directory, no XML file (First throws) or
        ' unreadable XML. The DataSet is then returned empty or partly filled, and callers get no
        ' error signal.
        Try
            ' The path is joined by plain concatenation, so InsightsDirectory must end with a path
            ' separator.
            Dim DirName As New DirectoryInfo(VDMsettings.InsightsDirectory & ScheduleName & "\" & View & "\" & Execution & "\")
            Dim Files() As IO.FileInfo = DirName.GetFiles("*.xml")
            ' The newest file is chosen by last write time; of files written at 10:00 and 11:00,
            ' the 11:00 file is read.
            Dim myFile As FileInfo = (From f In Files Order By f.LastWriteTime Descending).First
            ' DataFile holds the creation time of that file, not its write time; LoadPage shows it
            ' in the status caption.
            Pane.DataFile = myFile.CreationTime
            WriteLog(ProcessID, "", "Reading Data File: " & myFile.FullName, False, "", "Info", 9001, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Ds.ReadXml(myFile.FullName)
            WriteLog(ProcessID, "", "Data file read sucessfully.", False, "", "Info", 9003, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error reading Data File: " & ex.Message, False, "", "Error", 9001, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        End Try
        Return Ds
    End Function

End Class
