' Builds and unloads the pages of the Insights navigation pane and rebinds dashboards to copied
' offline tables. Selecting a page looks it up by name in gridPages; on the first visit
' CreateInsightsPage fills it from the matching rows of DashboardParameterCopyTable, and on later
' visits it only adjusts the print-preview and ribbon items. InsightPages keeps built pages in
' load order, so CloseInsightsPage empties the oldest one once the configured limit is reached.
' Option Compare Text makes every name comparison below case-insensitive.
Option Compare Text

Imports System.IO

Imports DevExpress.XtraScheduler.Native
Imports DevExpress.RichEdit.Export.Rtf
Imports DevExpress.XtraGrid
Imports DevExpress.XtraReports.UI
Imports DevExpress.DashboardWin
Imports DevExpress.Utils
Imports Oracle.ManagedDataAccess.Client

Imports DevExpress.XtraBars
Imports DevExpress.XtraSplashScreen
Imports DevExpress.DataProcessing
Imports DevExpress.DataAccess.DataFederation
Imports DevExpress.DataAccess
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports System.Windows.Forms
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.Dashboard
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.XtraScheduler
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.ViewerData
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraCharts
Imports System.IO.Compression

Imports System.ServiceProcess
Imports U2.Data.Client
Imports U2.Data.Client.PooledConnection
Imports U2.Data.Client.ConnectionFormSettings
Imports U2.Data.Client.ViewConnection

Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.CacheTypes

Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents TxtStatus As DevExpress.XtraBars.BarStaticItem

#Region "Variables"
    ''' <summary>
    ''' Holds the configured insight pages; ReturnPage and Pages map a navigation page name to its
    ''' InsightsPage.
    ''' </summary>
    Dim gridPages As InsightsSettings
    ''' <summary>
    ''' While True, SelectedPageChanged builds nothing.
    ''' </summary>
    Dim isUpdating As Boolean
    ''' <summary>
    ''' Set by CreateInsightsPage; the template button handlers declare a local of the same name, so
    ''' they never update this field.
    ''' </summary>
    Dim currentPage As NavigationPage
    ''' <summary>
    ''' Late-bound: DrawInsightsViewPivot calls dockMaterial.AddPanel on it.
    ''' </summary>
    Dim offl9 As Object
    ''' <summary>
    ''' Each row is one pane definition: column 1 holds the owning page name and column 4 must be
    ''' non-null for the pane to be built.
    ''' </summary>
    Dim DashboardParameterCopyTable As DataTable
    ''' <summary>
    ''' Built pages in load order; index 0 is the oldest and is the first one unloaded.
    ''' </summary>
    Dim InsightPages As List(Of InsightsPage)

    ''' <summary>
    ''' Points the dashboard's object data sources at copies of the tables in dset, matched by data
    ''' source name, and returns the same dashboard instance it was given. Every data source in dash
    ''' must be a DashboardObjectDataSource, or the CType casts throw. Copies are used so the
    ''' dashboard never shares table instances with dset.
    ''' </summary>
    Private Function ChangeDataSourceOffLine(ByVal createDuplicate As Boolean, isInsightsPage As Boolean, dash As DevExpress.DashboardCommon.Dashboard, dset As DataSet) As DevExpress.DashboardCommon.Dashboard
        If createDuplicate = True Then
            ' This branch relies on position: dset must hold at least two tables, with employee
            ' info first and timesheet lines second.
            If isInsightsPage = False Then
                ' SET UP OFFLINE DASHBOARD
                Dim tableEmployeeInfoOffline As DataTable = dset.Tables(0).Copy

                tableEmployeeInfoOffline.TableName = "EMPLOYEE_INFO"

                Dim tableTimesheetLinesOffline As DataTable = dset.Tables(1).Copy

                tableTimesheetLinesOffline.TableName = "TIMESHEET_LINES"

                Dim dataSourceEmployeeInfoOffline As DashboardObjectDataSource = New DashboardObjectDataSource With {
                        .DataSource = tableEmployeeInfoOffline,
                        .Name = "EMPLOYEE_INFO"
                        }

                Dim dataSourceTimeSheetLinessOffline As DashboardObjectDataSource = New DashboardObjectDataSource With {
                        .DataSource = tableTimesheetLinesOffline,
                        .Name = "TIMESHEET_LINES"
                        }

                ' The two DashboardObjectDataSource objects above only carry a table and a name;
                ' only their DataSource values reach the dashboard. Sources with other names keep
                ' their current data.
                For i As Integer = 0 To dash.DataSources.Count - 1 Step 1

                    Dim ds As DashboardObjectDataSource = CType(dash.DataSources(i), DashboardObjectDataSource)

                    If CType(dash.DataSources(i), DashboardObjectDataSource).Name = dataSourceEmployeeInfoOffline.Name Then
                        ds.DataSource = CType(dataSourceEmployeeInfoOffline, ObjectDataSource).DataSource
                    End If

                    If CType(dash.DataSources(i), DashboardObjectDataSource).Name = dataSourceTimeSheetLinessOffline.Name Then
                        ds.DataSource = CType(dataSourceTimeSheetLinessOffline, ObjectDataSource).DataSource
                    End If

                Next
            Else
                ' One candidate per table, named by the table's own TableName. For example, a
                ' table named SALES binds to a dashboard source named sales, because the
                ' comparison ignores case.
                Dim arrDash As New List(Of DashboardObjectDataSource)

                For t As Integer = 0 To dset.Tables.Count - 1 Step 1
                    Dim dataSource As DashboardObjectDataSource = New DashboardObjectDataSource With {
                        .DataSource = dset.Tables(t).Copy,
                        .Name = dset.Tables(t).TableName
                        }

                    arrDash.Add(dataSource)
                Next


                For i As Integer = 0 To dash.DataSources.Count - 1 Step 1

                    ' The first candidate with a matching name wins (Exit For). A dashboard source
                    ' with no matching table keeps its old data.
                    For t As Integer = 0 To arrDash.Count - 1 Step 1
                        Dim ds As DashboardObjectDataSource = CType(dash.DataSources(i), DashboardObjectDataSource)
                        If ds.Name = arrDash(t).Name Then
                            CType(ds, ObjectDataSource).DataSource = (CType(arrDash(t), ObjectDataSource)).DataSource
                            Exit For
                        End If
                    Next

                Next
            End If

        Else
            ' Performs the same two-table binding as the non-Insights duplicate branch.
            Dim tableEmployeeInfoOffline As DataTable = dset.Tables(0).Copy

            tableEmployeeInfoOffline.TableName = "EMPLOYEE_INFO"

            Dim tableTimesheetLinesOffline As DataTable = dset.Tables(1).Copy

            tableTimesheetLinesOffline.TableName = "TIMESHEET_LINES"

            Dim dataSourceEmployeeInfoOffline As DashboardObjectDataSource = New DashboardObjectDataSource With {
                        .DataSource = tableEmployeeInfoOffline,
                        .Name = "EMPLOYEE_INFO"
                    }

            Dim dataSourceTimeSheetLinessOffline As DashboardObjectDataSource = New DashboardObjectDataSource With {
                        .DataSource = tableTimesheetLinesOffline,
                        .Name = "TIMESHEET_LINES"
                    }

            For i As Integer = 0 To dash.DataSources.Count - 1 Step 1
                Dim ds As DashboardObjectDataSource = CType(dash.DataSources(i), DashboardObjectDataSource)
                If CType(dash.DataSources(i), DashboardObjectDataSource).Name = dataSourceEmployeeInfoOffline.Name Then
                    CType(ds, ObjectDataSource).DataSource = CType(dataSourceEmployeeInfoOffline, ObjectDataSource).DataSource
                End If
                If CType(dash.DataSources(i), DashboardObjectDataSource).Name = dataSourceTimeSheetLinessOffline.Name Then
                    CType(ds, ObjectDataSource).DataSource = CType(dataSourceTimeSheetLinessOffline, ObjectDataSource).DataSource

                End If
            Next

        End If

        Return dash
    End Function

    ''' <summary>
    ''' Only the offline path builds anything. In that path the layout is restored from memStream
    ''' before the table is attached, so the stream must be positioned at the start of a saved
    ''' layout. Any failure is reported through MZ.CheckSystem with code 9011 instead of
    ''' propagating.
    ''' </summary>
    Private Sub DrawInsightsViewPivot(ByVal isOffline As Boolean, memStream As MemoryStream, dset As DataTable)

        Try
            If isOffline = True Then
                MZ.CheckSystem(MZ.CurrentUser, "", "content != nothing", False, "", "9010", 9010, MZ.ConnectionString.ReturnConnection(MZ.ConnectionString.SelectedConnection))

                Dim pivot As New PivotGridControl

                pivot.RestoreLayoutFromStream(memStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                pivot.Dock = DockStyle.Fill
                pivot.DataSource = dset

                offl9.dockMaterial.AddPanel(pivot)
            End If
        Catch ex As Exception
            MZ.CheckSystem(MZ.CurrentUser, "", "Create Pivot Error:" & ex.Message, False, "", "9011", 9011, MZ.ConnectionString.ReturnConnection(MZ.ConnectionString.SelectedConnection))
        End Try

    End Sub

    Private Sub DrawInsightsViewGrid(ByVal isOffline As Boolean, memStream As MemoryStream, dset As DataTable, vInfo As ViewInfo)

    End Sub

#End Region
    Private Sub BtnTemplate2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate2.ItemClick
        Dim currentPage As NavigationPage = NavigationPaneInsights.SelectedPage
        ' If the selected page has no entry in gridPages, the click does nothing.
        Dim ourInsight As InsightsPage = gridPages.ReturnPage(currentPage.Name)

        If Not ourInsight Is Nothing Then
            ' Stores the template name on the page model; updateInsightsPage applies it to the
            ' visible page.
            ourInsight.Template = "Single"
            updateInsightsPage(ourInsight, currentPage)
        End If
    End Sub

    Private Sub BtnTemplate3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate3.ItemClick
        Dim currentPage As NavigationPage = NavigationPaneInsights.SelectedPage
        Dim ourInsight As InsightsPage = gridPages.ReturnPage(currentPage.Name)

        If Not ourInsight Is Nothing Then
            ourInsight.Template = "Triple"
            updateInsightsPage(ourInsight, currentPage)
        End If
    End Sub

    Private Sub BtnTemplate4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate4.ItemClick
        Dim currentPage As NavigationPage = NavigationPaneInsights.SelectedPage
        Dim ourInsight As InsightsPage = gridPages.ReturnPage(currentPage.Name)

        If Not ourInsight Is Nothing Then
            ourInsight.Template = "Quadruple"
            updateInsightsPage(ourInsight, currentPage)
        End If

    End Sub


    ''' <summary>
    ''' Linear search over the pane's pages. It returns the first page whose name matches, ignoring
    ''' case, or Nothing when none does.
    ''' </summary>
    Private Function GetPage(name As String) As Navigation.NavigationPage
        For Each p As NavigationPage In NavigationPaneInsights.Pages
            If p.Name = name Then
                Return (p)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unloads at most one page per call: the oldest in InsightPages. It does so only when the
    ''' count has reached MZ.CalendarDays.InsightPages, and a limit of 0 disables unloading. For
    ''' example, with a limit of 3 and three pages loaded, index 0 is removed and marked not
    ''' created, so selecting it again rebuilds it.
    ''' </summary>
    Private Sub CloseInsightsPage()
        Dim currentInsightPage As InsightsPage
        If InsightPages.Count >= MZ.CalendarDays.InsightPages AndAlso MZ.CalendarDays.InsightPages <> 0 Then
            currentInsightPage = InsightPages(0)
            ' Clearing Created forces CreateInsightsPage to rebuild this page on its next visit.
            currentInsightPage.Created = False

            '**************** remove page from list (allow one page to be unloaded) *********************
            InsightPages.RemoveAt(0)
            For Each pge As NavigationPage In NavigationPaneInsights.Pages
                If pge.Name = currentInsightPage.Name Then
                    '**************** remove all controls from pges (empty pages) ***************************
                    For Each ctrl In pge.Controls

                        ' GetControls is called late-bound on each top-level control. Every child
                        ' is handled in its own Try, so one failing child does not stop the
                        ' others.
                        For Each content In ctrl.GetControls

                            Try
                                'Dispose the datasource of the child controls
                                Select Case True

                                    Case TypeOf content Is GridControl
                                        Try
                                            ' Only a DataTable source is disposed; any other
                                            ' source type, or a null source, makes the cast fail,
                                            ' and the empty Catch skips it.
                                            CType(CType(content, GridControl).DataSource, DataTable).Dispose()
                                        Catch ex As Exception

                                        End Try

                                        CType(content, GridControl).Dispose()

                                    Case TypeOf content Is PivotGridControl
                                        Try
                                            CType(CType(content, PivotGridControl).DataSource, DataTable).Dispose()
                                        Catch ex As Exception

                                        End Try
                                        CType(content, PivotGridControl).Dispose()

                                    Case TypeOf content Is ChartControl


                                        Try
                                            ' Chart sources are expected to be DataSets, unlike
                                            ' the DataTables used by grids and pivots.
                                            CType(CType(content, ChartControl).DataSource, DataSet).Dispose()
                                        Catch ex As Exception

                                        End Try
                                        CType(content, ChartControl).Dispose()


                                    Case TypeOf content Is DocumentViewer

                                        Try
                                            Dim v As XtraReport = CType(CType(content, DocumentViewer).DocumentSource, XtraReport)
                                            If Not v.DataSource Is Nothing Then
                                                ' The report's DataSet is disposed and the reference
                                                ' cleared before the viewer itself is disposed.
                                                CType(v.DataSource, DataSet).Dispose()
                                            End If
                                            v.DataSource = Nothing
                                        Catch ex As Exception

                                        End Try

                                        CType(content, DocumentViewer).Dispose()

                                    Case TypeOf content Is DashboardViewer

                                        Try
                                            ' Disposes the object behind every dashboard data
                                            ' source. If a source is not a
                                            ' DashboardObjectDataSource, the loop stops at that
                                            ' point and the later sources are left as they are.
                                            For p As Integer = 0 To CType(content, DashboardViewer).Dashboard.DataSources.Count - 1
                                                CType(CType(content, DashboardViewer).Dashboard.DataSources(p), DashboardObjectDataSource).DataSource.Dispose()
                                            Next
                                        Catch ex As Exception

                                        End Try

                                        CType(content, DashboardViewer).Dispose()
                                End Select

                                '*********************** remove controls from panel ************************************
                                pge.Controls.Remove(content)
                                content = Nothing
                            Catch ex As Exception

                            End Try
                        Next
                    Next
                    Exit For
                End If
            Next
        End If
        ' Runs on every call, even when no page was unloaded.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Builds the page on its first visit or after it was unloaded, and otherwise only syncs the
    ''' ribbon to the page's first pane. In both cases it finishes by writing the first pane's
    ''' details to the status bar.
    ''' </summary>
    Private Sub CreateInsightsPage(ourInsightsPage As InsightsPage, thisPage As NavigationPage)
        gridPages.SelectedPage = ourInsightsPage
        currentPage = thisPage
        PrintPreviewStaticItem1.Visibility = BarItemVisibility.Never
        '***************************************Add all items needed for a new page if they do not exist on the page*******************
        If ourInsightsPage.Created = False Then

            ' Runs before the new page is added, so the limit check counts only pages that are
            ' already loaded.
            CloseInsightsPage() 'close page here as well

            ' The query is deferred, so it is evaluated by the For Each below. Name matching here
            ' ignores case.
            Dim gridRows As IEnumerable(Of DataRow) = From row In DashboardParameterCopyTable
                                                      Where row(1) = ourInsightsPage.Name
                                                      Select row

            ' Stays Nothing if ShowProgressPanel throws; the Finally block still passes it to
            ' CloseProgressPanel.
            Dim overlayHandle As IOverlaySplashScreenHandle = Nothing
            Try
                overlayHandle = ShowProgressPanel()

                For Each insightPage In gridRows

                    If IsDBNull(insightPage(4)) = False Then
                        ' Each pane is built in its own Try, so one bad row does not stop the
                        ' rest. The page is still marked created even when every row fails.
                        Try
                            CreateInsightsViewPivot(insightPage, True)
                        Catch ex As Exception

                        End Try
                    End If
                Next

                ourInsightsPage.Created = True

                InsightPages.Add(ourInsightsPage)
            Finally
                CloseProgressPanel(overlayHandle)
            End Try
        Else
            ' Reached only on a revisit. On a first visit, the ribbon page and the viewer binding
            ' keep whatever state they had before.
            RibbonPage2.Visible = False
            DocumentViewerRibbonController1.DocumentViewer = Nothing
            If ourInsightsPage.Panes.Count > 0 Then

                ' Only the first pane decides the ribbon state. A page with no panes leaves
                ' BtnPrintPreview as it was.
                If ourInsightsPage.Panes(0).ControlType = "PrintPreview" Then

                    BtnPrintPreview.Visibility = BarItemVisibility.Never
                    RibbonPage2.Visible = True
                    PrintPreviewStaticItem1.Visibility = BarItemVisibility.Always

                    If thisPage.Controls.Count > 0 Then
                        If thisPage.Controls(0).Controls.Count > 0 Then
                            ' Assumes the viewer is the first child of the page's first control.
                            ' If some other control sits there, the cast throws.
                            DocumentViewerRibbonController1.DocumentViewer = CType(thisPage.Controls(0).Controls(0), DevExpress.XtraPrinting.Preview.DocumentViewer)
                        End If
                    End If

                ElseIf ourInsightsPage.Panes(0).ControlType = "Dashboard" Then
                    BtnPrintPreview.Visibility = BarItemVisibility.Never
                Else
                    BtnPrintPreview.Visibility = BarItemVisibility.Always

                End If
            End If
        End If
        '*************************************************************************************************************


        Dim captionText As String = ""
        If ourInsightsPage.Panes.Count > 0 Then
            ' For example, a pane with Schedule S1, View V2, Execution P3 and DataFile F.csv
            ' produces "Sch: S1  View: V2  Proc: P3  File: F.csv". A page with no panes clears the
            ' caption.
            captionText = "Sch: " & ourInsightsPage.Panes(0).Schedule & "  View: " & ourInsightsPage.Panes(0).View & "  Proc: " & ourInsightsPage.Panes(0).Execution & "  File: " & ourInsightsPage.Panes(0).DataFile
        End If

        TxtStatus.Caption = captionText
    End Sub

    Private Sub NavigationPaneInsights_SelectedPageChanged(sender As Object, e As SelectedPageChangedEventArgs) Handles NavigationPaneInsights.SelectedPageChanged

        ' Builds the first gridPages entry whose name matches the selected page, ignoring case.
        ' Pages with no entry are ignored.
        If isUpdating = False Then
            For Each p As InsightsPage In gridPages.Pages
                If CType(e.Page, NavigationPage).Name = p.Name Then
                    CreateInsightsPage(p, CType(e.Page, NavigationPage))
                    Exit For
                End If

            Next

        End If

    End Sub
End Class
End Namespace
