' Option Compare Text makes every = and Select Case string test in this file ignore case,
' including the pane-name, view-name, execution-name and VoV option comparisons below. Handlers on
' the Insights ribbon form open an InsightsSelection dialog, then bind the chosen job, view and
' execution into the pane on the selected page whose name matches SelectedPanel, as a pivot,
' chart, visualization or finished report. Each handler loads the view's .SV definition, stores
' the selection on the pane, fetches its DataSet through One30OnePane, reinitializes the pane's
' dock container, renders the control and sets the nav item icon. All of this runs under an
' overlay splash that a Finally block closes. AddPage builds a layout-restored grid inside the
' selected panel, and GridMouseDown gives that grid its right-click pages menu.
Option Compare Text

Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraSplashScreen
Imports PELLANIA.TranslateEngine.TransFunctions
Imports PELLANIA.Mapping
Imports PELLANIA.TranslatorAssist
Imports PELLANIA.BaseForm
Imports VoVAI
Imports Http

Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds the page and pane model that every add handler searches through SelectedPage.Panes.
    ''' </summary>
    Dim InsightsSettings As InsightsSettings
    ''' <summary>
    ''' Typed as Object, so Name and ControlContainer are resolved by late binding at run time; when
    ''' it is Nothing, the add handlers skip binding and only rebuild the tree and Table.
    ''' </summary>
    Private SelectedPanel As Object
    ''' <summary>
    ''' Reloaded from WarehouseMapSet at the end of every add handler, whatever the dialog outcome.
    ''' </summary>
    Private Table As DataTable
    ''' <summary>
    ''' Nav entry whose icon is swapped to match the control type just bound into the selected pane.
    ''' </summary>
    Private SelectedNavItem As DevExpress.XtraNavBar.NavBarItem

    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnPrintPreview As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Binds a pivot into the selected pane; binding happens only when the dialog was neither
    ''' Canceled nor ClosedManually and a panel is selected.
    ''' </summary>
    Private Sub addpaneclick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddPivotGrid.ItemClick
        Dim frmSelection As New InsightsSelection
        frmSelection.ShowDialog()

        If Not frmSelection.Canceled Then
            If SelectedPanel IsNot Nothing Then
                If Not frmSelection.ClosedManually Then
                    Dim mysplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        mysplash = ShowOverlayForm()
                        ' The view file path is job folder plus view name, so job "Sales" and view
                        ' "Daily" give InsightsDirectory & "Sales\Daily.SV".
                        Dim Visual As ViewInfo = AddINSView(AppDirs.InsightsDirectory & frmSelection.InsightsASJob & "\" & frmSelection.InsightsASView & ".SV", False, True, Nothing)

                        ' Only the first pane whose name matches SelectedPanel (case-insensitive)
                        ' is updated, because of the Exit For below.
                        For Each p As InsightsPane In InsightsSettings.SelectedPage.Panes
                            If p.Name = SelectedPanel.Name Then
                                p.Execution = frmSelection.InsightsASExecution
                                p.Schedule = frmSelection.InsightsASJob
                                p.View = frmSelection.InsightsASView
                                p.ControlType = "Pivot"

                                ' The freshly loaded view info has its pivot Position reset to 0
                                ' before OnePivot receives it.
                                Visual.PivotInfo.Position = 0
                                ' The pane's Schedule, View and Execution were set just above, so
                                ' the data fetched here reflects the new selection; only the first
                                ' table feeds the pivot.
                                Dim ds As DataSet = One30OnePane(p, p.Schedule, p.View, p.Execution)

                                ' The dock container is reinitialized before the new control is
                                ' rendered into the pane.
                                SelectedPanel.ControlContainer.InitializeDock()
                                OnePivot(True, Visual.PivotInfo, ds.Tables(0))

                                SelectedNavItem.ImageOptions.SvgImage = SvgImageCollection1(GetControlTypeImage("Pivot"))
                                SelectedNavItem.ImageOptions.SmallImageSize = New Size(15, 15)

                                Exit For
                            End If
                        Next
                    Finally
                        ' Runs even if loading or rendering throws, so the overlay is never left
                        ' covering the form.
                        CloseOverlayForm(mysplash)
                    End Try
                End If

            End If



        End If
        ' Runs on every path, including cancel, so the tree and the warehouse map table are always
        ' refreshed after the dialog.
        createtree()
        Table = WarehouseMapSet()
    End Sub
    ''' <summary>
    ''' Same flow as the pivot handler, but renders a chart from a two-table DataSet.
    ''' </summary>
    Private Sub addchartclick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddChart.ItemClick
        Dim frmSelection As New InsightsSelection
        frmSelection.ShowDialog()

        If Not frmSelection.Canceled Then
            If SelectedPanel IsNot Nothing Then
                If Not frmSelection.ClosedManually Then
                    Dim mysplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        mysplash = ShowOverlayForm()
                        Dim Visual As ViewInfo = AddINSView(AppDirs.InsightsDirectory & frmSelection.InsightsASJob & "\" & frmSelection.InsightsASView & ".SV", False, True, Nothing)

                        For Each p As InsightsPane In InsightsSettings.SelectedPage.Panes
                            If p.Name = SelectedPanel.Name Then
                                p.Execution = frmSelection.InsightsASExecution
                                p.Schedule = frmSelection.InsightsASJob
                                p.View = frmSelection.InsightsASView
                                p.ControlType = "Chart"

                                Visual.ChartInfo.Position = 0

                                Dim ds As DataSet = One30OnePane(p, p.Schedule, p.View, p.Execution)
                                Dim ds2 As New DataSet
                                ' Copies are needed because a DataTable can belong to only one
                                ' DataSet, and renaming the copies leaves the fetched set
                                ' untouched.
                                Dim dt As DataTable = ds.Tables(0).Copy
                                Dim dt2 As DataTable = ds.Tables(1).Copy
                                ' The chart receives the first table under the name "Data" and the
                                ' second under "Styles", so the fetched set must hold at least two
                                ' tables.
                                dt.TableName = "Data"
                                dt2.TableName = "Styles"
                                ds2.Tables.Add(dt)
                                ds2.Tables.Add(dt2)

                                SelectedPanel.ControlContainer.InitializeDock()
                                OneChart(True, Visual.ChartInfo, ds2)

                                SelectedNavItem.ImageOptions.SvgImage = SvgImageCollection1(GetControlTypeImage("Chart"))
                                SelectedNavItem.ImageOptions.SmallImageSize = New Size(15, 15)

                                Exit For
                            End If

                        Next
                    Finally
                        CloseOverlayForm(mysplash)
                    End Try
                End If

            End If

        End If
        createtree()
        Table = WarehouseMapSet()
    End Sub
    Private Sub addgaugeclick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddGauge.ItemClick

    End Sub
    ''' <summary>
    ''' Unlike the other handlers, this loop has no Exit For, so every pane whose name matches is
    ''' rebound and re-rendered.
    ''' </summary>
    Private Sub addvisualizationclick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddVisualization.ItemClick
        Dim frmSelection As New InsightsSelection
        frmSelection.ShowDialog()

        If Not frmSelection.Canceled Then
            If SelectedPanel IsNot Nothing Then
                If Not frmSelection.ClosedManually Then
                    Dim mysplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        mysplash = ShowOverlayForm()
                        Dim Visual As ViewInfo = AddINSView(AppDirs.InsightsDirectory & frmSelection.InsightsASJob & "\" & frmSelection.InsightsASView & ".SV", False, True, Nothing)

                        For Each p As InsightsPane In InsightsSettings.SelectedPage.Panes
                            If p.Name = SelectedPanel.Name Then
                                p.Execution = frmSelection.InsightsASExecution
                                p.Schedule = frmSelection.InsightsASJob
                                p.View = frmSelection.InsightsASView
                                p.ControlType = "Visualization"

                                Dim ds As DataSet = One30OnePane(p, p.Schedule, p.View, p.Execution)

                                Dim ds2 As New DataSet
                                ' For VoV views the tables handed on depend on VoVOption; other
                                ' views get the same Data/Styles pair as the chart handler.
                                If Visual.IsVoV Then
                                    Dim vov As String = Visual.VoVOption
                                    Select Case vov
                                        Case "Tables"
                                            ' With UnionAll, only the first table is passed, and
                                            ' only when ActiveVoV's MergeColumns is off; when it
                                            ' is on, ds2 stays empty.
                                            If Visual.VoVSettings.UnionAll Then
                                                If Not ActiveVoV.VoV.VoVSettings.MergeColumns Then
                                                    ds2.Tables.Add(ds.Tables(0).Copy)
                                                End If

                                            Else
                                                ' Without UnionAll, every fetched table is copied
                                                ' under its original name.
                                                For Each dt As DataTable In ds.Tables
                                                    ds2.Tables.Add(dt.Copy)
                                                Next
                                            End If
                                        ' Any VoV option other than "Tables" (case-insensitive)
                                        ' falls back to the Data/Styles pair.
                                        Case Else
                                            Dim dt As DataTable = ds.Tables(0).Copy
                                            Dim dt2 As DataTable = ds.Tables(1).Copy
                                            dt.TableName = "Data"
                                            dt2.TableName = "Styles"
                                            ds2.Tables.Add(dt)
                                            ds2.Tables.Add(dt2)
                                    End Select
                                Else
                                    Dim dt As DataTable = ds.Tables(0).Copy
                                    Dim dt2 As DataTable = ds.Tables(1).Copy
                                    dt.TableName = "Data"
                                    dt2.TableName = "Styles"
                                    ds2.Tables.Add(dt)
                                    ds2.Tables.Add(dt2)
                                End If

                                SelectedPanel.ControlContainer.InitializeDock()
                                ' The full ViewInfo is passed alongside its Visualize settings and
                                ' the prepared tables.
                                OneVisualize(True, Visual.Visualize, ds2, Visual)

                                SelectedNavItem.ImageOptions.SvgImage = SvgImageCollection1(GetControlTypeImage("Visualization"))
                                SelectedNavItem.ImageOptions.SmallImageSize = New Size(15, 15)

                            End If
                        Next
                    Finally
                        CloseOverlayForm(mysplash)
                    End Try
                End If

            End If

        End If

        createtree()
        Table = WarehouseMapSet()
    End Sub
    ''' <summary>
    ''' Binds a finished report; besides the pane data, it looks up the matching scheduler execution
    ''' in the job file.
    ''' </summary>
    Private Sub addfinishedreportclick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddFinishedReport.ItemClick
        Dim frmSelection As New InsightsSelection
        frmSelection.ShowDialog()

        If Not frmSelection.Canceled Then
            If SelectedPanel IsNot Nothing Then
                If Not frmSelection.ClosedManually Then
                    Dim mysplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        mysplash = ShowOverlayForm()
                        Dim Visual As ViewInfo = AddINSView(AppDirs.InsightsDirectory & frmSelection.InsightsASJob & "\" & frmSelection.InsightsASView & ".SV", False, True, Nothing)

                        Dim JB As New SchedulerJob
                        ' The job file sits beside the job folder: job "Sales" opens
                        ' InsightsDirectory & "Sales.SV".
                        JB.Open(AppDirs.InsightsDirectory & frmSelection.InsightsASJob & ".SV")
                        ' Stays a new, empty SchedulerExecution when no view or execution matches,
                        ' so OneFinishedReport always receives an object.
                        Dim ex As New SchedulerExecution
                        For Each v As SchedulerView In JB.Views
                            ' View entries are compared without extension, so a stored "Daily.SV"
                            ' matches the selected "Daily".
                            If Path.GetFileNameWithoutExtension(v.View) = frmSelection.InsightsASView Then
                                For Each e1 As SchedulerExecution In v.Executions
                                    If e1.JobName = frmSelection.InsightsASExecution Then
                                        ex = e1
                                        Exit For
                                    End If
                                Next
                                ' The search stops at the first matching view even when none of
                                ' its executions matched.
                                Exit For
                            End If
                        Next

                        For Each p As InsightsPane In InsightsSettings.SelectedPage.Panes
                            If p.Name = SelectedPanel.Name Then
                                p.Execution = frmSelection.InsightsASExecution
                                p.Schedule = frmSelection.InsightsASJob
                                p.View = frmSelection.InsightsASView
                                p.ControlType = "Final Report"

                                Dim ds As DataSet = One30OnePane(p, p.Schedule, p.View, p.Execution)

                                Dim ds2 As New DataSet
                                ' Table selection mirrors the visualization handler: VoV option
                                ' "Tables" honours UnionAll and MergeColumns, and everything else
                                ' yields Data and Styles.
                                If Visual.IsVoV Then
                                    Dim vov As String = Visual.VoVOption
                                    Select Case vov
                                        Case "Tables"
                                            If Visual.VoVSettings.UnionAll Then
                                                If Not ActiveVoV.VoV.VoVSettings.MergeColumns Then
                                                    ds2.Tables.Add(ds.Tables(0).Copy)
                                                End If
                                            Else
                                                For Each dt As DataTable In ds.Tables
                                                    ds2.Tables.Add(dt.Copy)
                                                Next
                                            End If
                                        Case Else
                                            Dim dt As DataTable = ds.Tables(0).Copy
                                            Dim dt2 As DataTable = ds.Tables(1).Copy
                                            dt.TableName = "Data"
                                            dt2.TableName = "Styles"
                                            ds2.Tables.Add(dt)
                                            ds2.Tables.Add(dt2)
                                    End Select
                                Else
                                    Dim dt As DataTable = ds.Tables(0).Copy
                                    Dim dt2 As DataTable = ds.Tables(1).Copy
                                    dt.TableName = "Data"
                                    dt2.TableName = "Styles"
                                    ds2.Tables.Add(dt)
                                    ds2.Tables.Add(dt2)
                                End If

                                SelectedPanel.ControlContainer.InitializeDock()
                                ' The finished report also gets the pane itself and the execution
                                ' found above.
                                OneFinishedReport(p, True, Visual.FinishedReport, ds2, Visual, ex)

                                SelectedNavItem.ImageOptions.SvgImage = SvgImageCollection1(GetControlTypeImage("Final Report"))
                                SelectedNavItem.ImageOptions.SmallImageSize = New Size(15, 15)

                                Exit For
                            End If
                        Next
                    Finally
                        CloseOverlayForm(mysplash)
                    End Try
                End If

            End If

        End If

        createtree()
        Table = WarehouseMapSet()
    End Sub


    ''' <summary>
    ''' Right-click menu for pages, attached to grids that AddPage creates.
    ''' </summary>
    Private Sub GridMouseDown(sender As Object, e As MouseEventArgs)
        ' The click is hit-tested against the grid's main view in the grid's client coordinates.
        Dim hitInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = CType(CType(sender, GridControl).MainView.CalcHitInfo(New System.Drawing.Point(e.X, e.Y)), DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo)
        If hitInfo.InGroupRow Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' The popup opens at the cursor's screen position, and only for right clicks on
                ' group rows.
                Me.PopupMenuPages.ShowPopup(MousePosition)
            End If
        End If
    End Sub


    ''' <summary>
    ''' When result is False, nothing happens; otherwise a grid is added to the selected panel's
    ''' container.
    ''' </summary>
    Private Sub AddPage(result As Boolean, layoutStream As MemoryStream, sourceTable As DataTable)
        Try

            If result Then
                ' The page creation is logged before the grid is built, so it is recorded even if
                ' later steps throw.
                LogSystemEvent(LoggedUserName, "", "Insights Viewer", False, "", "Add New User Page", 9009, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

                ' A new GridControl needs a GridView registered in its ViewCollection and set as
                ' MainView before a layout can be restored into it.
                Dim t1 As New GridControl
                Dim gridView1 As New DevExpress.XtraGrid.Views.Grid.GridView()
                t1.ViewCollection.Add(gridView1)
                t1.MainView = gridView1


                ' The saved layout is restored before the data source is assigned, so columns bind
                ' to sourceTable under the restored layout.
                t1.MainView.RestoreLayoutFromStream(layoutStream, OptionsLayoutBase.FullLayout)
                t1.Dock = DockStyle.Fill
                t1.DataSource = sourceTable
                ' Connects this grid to GridMouseDown so group rows offer the pages menu.
                AddHandler CType(t1, System.Windows.Forms.Control).MouseDown, AddressOf GridMouseDown
                SelectedPanel.ControlContainer.AddControl(t1)
                ' Runs after the grid is in the container and bound, with the same table it
                ' displays.
                ApplyDetailDataTypeImages(t1, sourceTable)

                ' Print preview becomes available once a page grid exists.
                BtnPrintPreview.Visibility = BarItemVisibility.Always
            Else

            End If
        Catch ex As Exception
            ' Any failure while building the page is logged with its message and swallowed, so the
            ' caller sees no exception.
            LogSystemEvent(LoggedUserName, "", "Insights-" & ex.Message, False, "", "Insights Viewer", 9012, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
