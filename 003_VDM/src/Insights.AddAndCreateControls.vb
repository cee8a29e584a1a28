' Lets the user attach a saved Insights view to the pane selected on the current page and builds
' the matching DevExpress control inside it. Each Add handler works the same way: it shows the
' InsightsSelection dialog and loads the chosen view's layout from the Insights directory. It then
' writes job, view, execution and control type onto the pane whose name equals
' SelectedControl.Name, clears SelectedControl, hands the layout and loaded data to a Create
' routine, and updates SelectedLink's icon. SelectedControl and SelectedLink must be set before a
' handler runs. Option Compare Text makes every = string comparison here case-insensitive,
' including pane names and option values.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraNavBar.ViewInfo
Imports DevExpress.XtraBars
Imports System.Configuration
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.Printing
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Data.PivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.DataAccess.Native.Excel
Imports DevExpress.XtraRichEdit
Imports PELLANIA.PELLANIACommon.Classes.ControlDefinitions
Imports PELLANIA.PELLANIACommon.Classes.CrossCuttingLogic
Imports PELLANIA.PELLANIACommon.Classes.Structures
Imports PELLANIA.PELLANIACommon.Classes.PELLANIACore
Imports System.Text.RegularExpressions


Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Container pane currently chosen by the user. It is late-bound, so its Name and Controls are
    ''' resolved at run time. The Add handlers match its Name against pane names, and the Create
    ''' routines add their new control to its Controls.
    ''' </summary>
    Private SelectedControl As Object

    ''' <summary>
    ''' CreateFR points this controller at each new DocumentViewer so the report ribbon commands act
    ''' on the report just shown.
    ''' </summary>
    Friend WithEvents DocumentViewerRibbonController1 As DevExpress.XtraPrinting.Preview.DocumentViewerRibbonController
    ''' <summary>
    ''' CreateFR hides this item whenever a finished report is displayed.
    ''' </summary>
    Friend WithEvents PrintPreviewStaticItem1 As DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem

#Region "Add Controls"
    ''' <summary>
    ''' Assigns a pivot grid view to the selected pane. A Canceled or ClosedManually dialog, or no
    ''' SelectedControl, leaves the pane and its contents untouched.
    ''' </summary>
    Private Sub BtnAddPivotGrid_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddPivotGrid.ItemClick
        Dim CustomData As New InsightsSelection
        CustomData.ShowDialog()
        If CustomData.Canceled Then

        Else
            If SelectedControl Is Nothing Then

            ElseIf CustomData.ClosedManually Then

            Else
                Dim progressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                Try
                    progressPanel = ShowProgressPanel()

                    ' The job name is appended directly to InsightsDirectory, so that setting must
                    ' end with a path separator. For job Sales and view Monthly the path ends in
                    ' Sales\Monthly\Layout.
                    Dim InsightsASView As ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & CustomData.InsightsASJob & "\" & CustomData.InsightsASView & "\Layout", False, True, Nothing)

                    ' Only the first pane whose name equals SelectedControl.Name is updated; Exit
                    ' For stops the search. If no pane matches, SelectedControl is neither cleared
                    ' nor rebuilt.
                    For Each Pane As InsightsPane In Settings.SelectedPage.Panes
                        If Pane.Name = SelectedControl.Name Then
                            Pane.Execution = CustomData.InsightsASExecution
                            Pane.Schedule = CustomData.InsightsASJob
                            Pane.View = CustomData.InsightsASView
                            Pane.ControlType = "PivotGrid"
                            ' Reposition the stream
                            InsightsASView.PivotInfo.Position = 0
                            ' LoadData receives the pane with its new Schedule, View and Execution
                            ' already set; only the first table of its result is used by the
                            ' pivot.
                            Dim LoadedData As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)



                            ' Clearing first leaves SelectedControl holding just the new control,
                            ' because the Create routines add rather than replace.
                            SelectedControl.Controls.Clear()
                            CreatePivot(True, InsightsASView.PivotInfo, LoadedData.Tables(0))
                            SelectedLink.ImageOptions.SvgImage = SvgImageCollection1.Item(ReturnImage("PivotGrid"))
                            SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)
                            Exit For
                        End If
                    Next
                Finally
                    ' Finally closes the overlay even when loading throws; such an exception then
                    ' leaves the handler without reaching Changes.
                    CloseProgressPanel(progressPanel)
                End Try

            End If
        End If

        ' Changes and UpdateInsightsTable also run after a cancelled or closed dialog, so they are
        ' reached on every path that does not throw.
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

    ''' <summary>
    ''' Assigns a chart view to the selected pane, with the same dialog checks, pane lookup and
    ''' overlay handling as the pivot handler.
    ''' </summary>
    Private Sub BtnAddChart_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddChart.ItemClick
        Dim CustomData As New InsightsSelection
        CustomData.ShowDialog()
        If CustomData.Canceled Then

        Else
            If SelectedControl Is Nothing Then

            ElseIf CustomData.ClosedManually Then

            Else
                Dim progressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                Try
                    progressPanel = ShowProgressPanel()

                    Dim InsightsASView As ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & CustomData.InsightsASJob & "\" & CustomData.InsightsASView & "\Layout", False, True, Nothing)

                    For Each Pane As InsightsPane In Settings.SelectedPage.Panes
                        If Pane.Name = SelectedControl.Name Then
                            Pane.Execution = CustomData.InsightsASExecution
                            Pane.Schedule = CustomData.InsightsASJob
                            Pane.View = CustomData.InsightsASView
                            Pane.ControlType = "Chart"

                            ' Reposition the stream
                            InsightsASView.ChartInfo.Position = 0
                            Dim LoadedData As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)

                            ' The chart gets a DataSet of two tables. Copies are made because a
                            ' DataTable already in LoadedData cannot be added to a second DataSet,
                            ' and renaming gives them the fixed names Details and Summary.
                            ' LoadedData must hold at least two tables, or Tables(1) throws and
                            ' the handler exits through Finally.
                            Dim ChartDataset As New DataSet
                            Dim DetailsTable As DataTable = LoadedData.Tables(0).Copy
                            Dim SummaryTable As DataTable = LoadedData.Tables(1).Copy
                            DetailsTable.TableName = "Details"
                            SummaryTable.TableName = "Summary"
                            ChartDataset.Tables.Add(DetailsTable)
                            ChartDataset.Tables.Add(SummaryTable)

                            SelectedControl.Controls.Clear()
                            ' ChartInfo was rewound above, so CreateChart restores the chart from
                            ' its start and binds the whole two-table DataSet.
                            CreateChart(True, InsightsASView.ChartInfo, ChartDataset)
                            SelectedLink.ImageOptions.SvgImage = SvgImageCollection1.Item(ReturnImage("Chart"))
                            SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)
                            Exit For
                        End If
                    Next

                Finally
                    CloseProgressPanel(progressPanel)
                End Try

            End If
        End If
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

    Private Sub BtnAddGauge_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddGauge.ItemClick

    End Sub

    ''' <summary>
    ''' Assigns a visualization view. Which tables reach CreateViz depends on how the view was
    ''' built, as traced below.
    ''' </summary>
    Private Sub BtnAddVisualization_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddVisualization.ItemClick
        Dim CustomData As New InsightsSelection
        CustomData.ShowDialog()
        If CustomData.Canceled Then

        Else
            If SelectedControl Is Nothing Then

            ElseIf CustomData.ClosedManually Then

            Else
                Dim progressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                Try
                    progressPanel = ShowProgressPanel()
                    Dim InsightsASView As ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & CustomData.InsightsASJob & "\" & CustomData.InsightsASView & "\Layout", False, True, Nothing)

                    ' This loop has no Exit For, so each pane whose name matches
                    ' SelectedControl.Name is updated and rendered in turn, each render clearing
                    ' the one before it.
                    For Each Pane As InsightsPane In Settings.SelectedPage.Panes
                        If Pane.Name = SelectedControl.Name Then
                            Pane.Execution = CustomData.InsightsASExecution
                            Pane.Schedule = CustomData.InsightsASJob
                            Pane.View = CustomData.InsightsASView
                            Pane.ControlType = "Visualization"
                            Dim LoadedData As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)
                            Dim VizDataset As New DataSet
                            ' For a VoV view built with BuildDataSet and UnionAll, the
                            ' MergeColumns flag in GlobalVars.RunInfo decides: when it is True no
                            ' table is added, otherwise only the first table is copied. Without
                            ' UnionAll, every loaded table is copied under its own name. Any other
                            ' VoV option, or a non-VoV view, gets the Details and Summary pair
                            ' used for charts.
                            If InsightsASView.IsVoV Then
                                If InsightsASView.VoVOption = "BuildDataSet" Then
                                    If InsightsASView.VoVSettings.UnionAll Then
                                        If GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns Then
                                        Else
                                            VizDataset.Tables.Add(LoadedData.Tables(0).Copy)
                                        End If
                                    Else
                                        For Each Table As DataTable In LoadedData.Tables
                                            VizDataset.Tables.Add(Table.Copy)
                                        Next
                                    End If
                                Else
                                    Dim DetailsTable As DataTable = LoadedData.Tables(0).Copy
                                    Dim SummaryTable As DataTable = LoadedData.Tables(1).Copy
                                    DetailsTable.TableName = "Details"
                                    SummaryTable.TableName = "Summary"
                                    VizDataset.Tables.Add(DetailsTable)
                                    VizDataset.Tables.Add(SummaryTable)
                                End If
                            Else
                                Dim DetailsTable As DataTable = LoadedData.Tables(0).Copy
                                Dim SummaryTable As DataTable = LoadedData.Tables(1).Copy
                                DetailsTable.TableName = "Details"
                                SummaryTable.TableName = "Summary"
                                VizDataset.Tables.Add(DetailsTable)
                                VizDataset.Tables.Add(SummaryTable)
                            End If
                            SelectedControl.Controls.Clear()
                            CreateViz(True, InsightsASView.Visualize, VizDataset, InsightsASView)
                            SelectedLink.ImageOptions.SvgImage = SvgImageCollection1.Item(ReturnImage("Visualization"))
                            SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)
                        End If
                    Next

                Finally
                    CloseProgressPanel(progressPanel)
                End Try

            End If
        End If
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

    ''' <summary>
    ''' Assigns a finished report view. Besides the view layout, it opens the job's scheduler layout
    ''' to find the execution whose parameters and date labels drive the report.
    ''' </summary>
    Private Sub BtnAddFinishedReport_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddFinishedReport.ItemClick
        Dim CustomData As New InsightsSelection
        CustomData.ShowDialog()
        If CustomData.Canceled Then

        Else
            If SelectedControl Is Nothing Then

            ElseIf CustomData.ClosedManually Then

            Else
                Dim progressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                Try
                    progressPanel = ShowProgressPanel()
                    Dim InsightsASView As ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & CustomData.InsightsASJob & "\" & CustomData.InsightsASView & "\Layout", False, True, Nothing)

                    'Identify the Execution
                    Dim InsightsASJob As New SchedulerJob
                    ' The job layout sits one level above the view folder: InsightsDirectory, then
                    ' the job name, then Layout.
                    InsightsASJob.Open(GlobalVars.VDMSettings.InsightsDirectory & CustomData.InsightsASJob & "\Layout")
                    Dim InsightsASExecution As New SchedulerExecution()
                    ' Scans each view of the job whose file name without extension equals the
                    ' chosen view, and takes the first execution in it whose JobName equals the
                    ' chosen execution. Exit For leaves only the execution loop, so later views
                    ' are still scanned and a later match replaces an earlier one. With no match,
                    ' the empty SchedulerExecution created above is passed on.
                    For Each View As SchedulerView In InsightsASJob.Views
                        If Path.GetFileNameWithoutExtension(View.View) = CustomData.InsightsASView Then
                            For Each Execution As SchedulerExecution In View.Executions
                                If Execution.JobName = CustomData.InsightsASExecution Then
                                    InsightsASExecution = Execution
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                    For Each Pane As InsightsPane In Settings.SelectedPage.Panes
                        If Pane.Name = SelectedControl.Name Then
                            Pane.Execution = CustomData.InsightsASExecution
                            Pane.Schedule = CustomData.InsightsASJob
                            Pane.View = CustomData.InsightsASView
                            Pane.ControlType = "FinishedReport"
                            Dim LoadedData As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)
                            Dim VizDataset As New DataSet
                            ' Uses the same table selection as the visualization handler: the VoV
                            ' BuildDataSet branches copy one or all tables, and everything else
                            ' gets Details and Summary.
                            If InsightsASView.IsVoV Then
                                If InsightsASView.VoVOption = "BuildDataSet" Then
                                    If InsightsASView.VoVSettings.UnionAll Then
                                        'Data was merged to a single table
                                        If GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns Then
                                        Else
                                            'Data was not merged, so just add the first table.
                                            VizDataset.Tables.Add(LoadedData.Tables(0).Copy)
                                        End If
                                    Else
                                        For Each Table As DataTable In LoadedData.Tables
                                            VizDataset.Tables.Add(Table.Copy)
                                        Next
                                    End If
                                Else
                                    Dim DetailsTable As DataTable = LoadedData.Tables(0).Copy
                                    Dim SummaryTable As DataTable = LoadedData.Tables(1).Copy
                                    DetailsTable.TableName = "Details"
                                    SummaryTable.TableName = "Summary"
                                    VizDataset.Tables.Add(DetailsTable)
                                    VizDataset.Tables.Add(SummaryTable)
                                End If
                            Else
                                Dim DetailsTable As DataTable = LoadedData.Tables(0).Copy
                                Dim SummaryTable As DataTable = LoadedData.Tables(1).Copy
                                DetailsTable.TableName = "Details"
                                SummaryTable.TableName = "Summary"
                                VizDataset.Tables.Add(DetailsTable)
                                VizDataset.Tables.Add(SummaryTable)
                            End If

                            SelectedControl.Controls.Clear()
                            ' CreateFR also receives the pane, whose DataFile stamps the date
                            ' labels, and the execution found above.
                            CreateFR(Pane, True, InsightsASView.FinishedReport, VizDataset, InsightsASView, InsightsASExecution)

                            SelectedLink.ImageOptions.SvgImage = SvgImageCollection1.Item(ReturnImage("FinishedReport"))
                            SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)

                            Exit For
                        End If
                    Next

                Finally
                    CloseProgressPanel(progressPanel)
                End Try

            End If
        End If
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

#End Region

#Region "Create Controls"
    ''' <summary>
    ''' Right-clicking a group row of a grid built by CreateGrid opens the pages popup at the
    ''' cursor, using MousePosition in screen coordinates. The sender is cast to GridControl without
    ''' a check, so this handler may only be attached to grids.
    ''' </summary>
    Private Sub GridClick(sender As Object, e As MouseEventArgs)
        Dim hi As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = CType(CType(sender, DevExpress.XtraGrid.GridControl).MainView.CalcHitInfo(New Point(e.X, e.Y)), DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo)
        If hi.InGroupRow Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                'Display the PopupMenu here
                PopupMenuPages.ShowPopup(MousePosition)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a grid whose view is restored from Layout before the data is bound. With UseLayout
    ''' False nothing is created. Failures are logged under code 9012 and not rethrown, so the
    ''' caller cannot tell whether a grid was added.
    ''' </summary>
    Private Sub CreateGrid(ByVal UseLayout As Boolean, Layout As MemoryStream, Datasource As DataTable)
        Try
            If UseLayout Then
                WriteLog(ProcessID, "", "Displaying Grid", False, "", "Info", 9009, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

                Dim MyGrid As New DevExpress.XtraGrid.GridControl
                Dim MyView As New DevExpress.XtraGrid.Views.Grid.GridView()
                ' The view is registered and made MainView before restoring, so the layout lands
                ' on the view the grid displays. Layout is read from its current position, so the
                ' caller must rewind it first.
                MyGrid.ViewCollection.Add(MyView)
                MyGrid.MainView = MyView
                MyGrid.MainView.RestoreLayoutFromStream(Layout, OptionsLayoutBase.FullLayout)
                MyGrid.Dock = DockStyle.Fill

                MyGrid.DataSource = Datasource
                AddHandler MyGrid.MouseDown, AddressOf GridClick
                SelectedControl.Controls.Add(MyGrid)
                ApplyDetailDataTypeImages(MyGrid, Datasource)
                BtnPrintPreview.Visibility = BarItemVisibility.Always
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating Grid: " & ex.Message, False, "", "Error", 9012, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a chart from a saved layout stream, read from its current position, and binds it to
    ''' the whole DataSet. Nothing happens when UseLayout is False; errors are logged under code
    ''' 9013 and not rethrown.
    ''' </summary>
    Private Sub CreateChart(ByVal UseLayout As Boolean, Layout As MemoryStream, Datasource As DataSet)
        Try
            'Add a new Chart Control
            If UseLayout Then
                WriteLog(ProcessID, "", "Displaying Chart", False, "", "Info", 9010, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

                Dim MyChart As New DevExpress.XtraCharts.ChartControl
                MyChart.LoadFromStream(Layout)
                MyChart.Dock = DockStyle.Fill
                MyChart.DataSource = Datasource
                SelectedControl.Controls.Add(MyChart)
                BtnPrintPreview.Visibility = BarItemVisibility.Always
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating Chart: " & ex.Message, False, "", "Error", 9013, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Walks a report control tree recursively and stamps every XRPageInfo or XRLabel whose Name is
    ''' in Labels with Pane.DataFile. Other controls with children are descended into, but a label's
    ''' own children are not. Names compare case-insensitively under Option Compare Text, yet a
    ''' leading space in a name prevents a match.
    ''' </summary>
    Private Sub SetDateLabel(Labels As String(), Controls As XRControlCollection, Pane As InsightsPane)
        'Date Ranges are specified for Insights. Thus, we should identify which label gets timestamped.
        For Each Obj In Controls
            'Check if the object is a Label and if so, is it the correct one.
            If TypeOf (Obj) Is XRPageInfo Or TypeOf (Obj) Is XRLabel Then
                For Each Label In Labels
                    If Obj.Name = Label Then
                        If TypeOf Obj Is XRPageInfo Then
                            Dim MyPageInfo As XRPageInfo = Obj
                            ' DataFile is used as a custom date format, where M means month, so AM
                            ' and PM are quoted to stay literal. For DataFile yyyy-MM-dd AM the
                            ' format becomes {0:yyyy-MM-dd 'AM'}. Replace is case-sensitive, so
                            ' lowercase am or pm is left as is.
                            MyPageInfo.TextFormatString = "{0:" & Pane.DataFile.Replace("AM", "'AM'").Replace("PM", "'PM'") & "}"
                        ElseIf TypeOf Obj Is XRLabel Then
                            Dim MyPageInfo As XRLabel = Obj
                            ' A plain label has no format string, so it shows DataFile as literal
                            ' text.
                            MyPageInfo.Text = Pane.DataFile
                        End If
                        ' Once one name matches, the remaining names are not checked for this
                        ' control.
                        Exit For
                    End If
                Next
            ElseIf Obj.Controls.Count > 0 Then
                SetDateLabel(Labels, Obj.Controls, Pane)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads a finished report from its layout and prepares parameters and date labels. It then
    ''' fills the report with Datasource and shows it in a DocumentViewer inside SelectedControl.
    ''' Rendering errors are caught apart from setup errors, so a viewer added before CreateDocument
    ''' fails stays in place. Both kinds are logged under code 9015.
    ''' </summary>
    Private Sub CreateFR(Pane As InsightsPane, ByVal UseLayout As Boolean, Layout As ArrayList, Datasource As DataSet, CurrentReport As ViewInfo, FRExecution As SchedulerExecution)
        Try
            If UseLayout Then
                'Display the Report Ribbon Tab
                BtnPrintPreview.Visibility = BarItemVisibility.Always
                RibbonPage2.Visible = True
                PrintPreviewStaticItem1.Visibility = BarItemVisibility.Never
                WriteLog(ProcessID, "", "Reading FR Layout", False, "", "Info", 9004, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

                Dim finishedReport As XtraReport = ReportLayoutLoader.LoadReportXtraReport(Layout)

                'Add Parameters here so that DateTime can be built the same as the FR Execution.
                CurrentReport.Parameters = FRExecution.Parameters
                'This section is used for setting current Date/Time Variables. Otherwise they get the same timestamp as there is no range.
                Dim NonRangedReservedWords As New NonRangedReservedWords
                ' Each parameter value is tested against the reserved word patterns in order. The
                ' first pattern that matches is resolved through NonRangeReservedWords, and the
                ' rest are skipped, so each parameter is resolved against at most one word.
                For p As Integer = 0 To CurrentReport.Parameters.Count - 1
                    For r As Integer = 0 To NonRangedReservedWords.ReservedWords.Count - 1
                        Dim M1 As Match = Regex.Match(CurrentReport.Parameters(p).Value, NonRangedReservedWords.ReservedWords(r), RegexOptions.IgnoreCase)
                        If M1.Success Then
                            ReservedWords.NonRangeReservedWords(NonRangedReservedWords.ReservedWords(r), M1.Value, CurrentReport.Parameters(p), CurrentReport.Parameters(p).Value, False, Nothing)
                            Exit For
                        End If
                    Next
                Next
                ' InsightsDateLabel is a comma-separated list of label names; for LblFrom,LblTo
                ' both labels are stamped. Split does not trim, so names must be listed without
                ' spaces. Each top-level band is searched through its own Controls.
                If FRExecution.InsightsDateLabel <> "" Then
                    For Each Obj In finishedReport.Controls
                        SetDateLabel(Split(FRExecution.InsightsDateLabel, ","), Obj.Controls, Pane)
                    Next
                End If
                ' Every branch makes the same RefreshData call, so the VoV option does not change
                ' how the report is filled.
                If CurrentReport.IsVoV Then
                    If CurrentReport.VoVOption = "BuildDataset" Then
                        FRExecution.RefreshData(CurrentReport, Datasource, finishedReport)
                    Else
                        FRExecution.RefreshData(CurrentReport, Datasource, finishedReport)
                    End If
                Else
                    FRExecution.RefreshData(CurrentReport, Datasource, finishedReport)
                End If
                Dim MyViewer As New DocumentViewer
                MyViewer.Dock = DockStyle.Fill
                MyViewer.DocumentSource = finishedReport
                SelectedControl.Controls.Add(MyViewer)
                DocumentViewerRibbonController1.DocumentViewer = MyViewer
                Try
                    WriteLog(ProcessID, "", "Rendering FR", False, "", "Info", 9005, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    ' CreateDocument runs after the viewer already holds the report as its
                    ' DocumentSource, so the viewer shows the pages once they are built.
                    finishedReport.CreateDocument()
                    WriteLog(ProcessID, "", "FR Rendered, displaying.", False, "", "Info", 9006, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

                Catch ex As Exception
                    WriteLog(ProcessID, "", "Error rendering Finished Report: " & ex.Message, False, "", "Error", 9015, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                End Try
            End If
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating Finished Report: " & ex.Message, False, "", "Error", 9015, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

End Class
