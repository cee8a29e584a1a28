' Handles the main form's work for the files tree, the view-of-views result picker, the
' tables/fields dock width and the row colors of the result grids. A Connect click reads the first
' selected tree node. It reopens and selects the matching entry in GlobalVars.AppConnections, then
' fills an empty node's tables or columns on demand. NodeClicked, UseFavoriteTables and
' SelectedConnection carry state between these handlers: favorites read the node that Connect last
' stored, and a successful table load clears the favorites flag. Option Compare Text makes every =
' and <> string test in this file ignore case, so "database files" equals "Database Files".
Option Compare Text

Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.Utils.Svg
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils
Imports Microsoft.Data.SqlClient

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Set only once a usable window width has been found, so the initial dock width is applied at
    ''' most once; calls that find no usable width leave it False and can try again.
    ''' </summary>
    Private tablesFieldsInitialWidthApplied As Boolean

    ''' <summary>
    ''' The branch taken depends on whether several databases are shown (MultipleDatabase), on
    ''' whether the provider puts a schema level in the tree (PrefixSchema), and on the node's
    ''' depth. Nodes with no children are filled on demand. Nodes already filled only switch the
    ''' selected connection.
    ''' </summary>
    Private Sub BtnConnect_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnConnect.ItemClick
        Try
            ' Stays True while the node is handled and is cleared in the Finally.
            GlobalVars.AppConnections.InThread = True
            If tvFiles.Selection(0) IsNot Nothing Then
                ' The "Database Files" root itself only selects that connection; every other node
                ' goes through the level logic.
                If tvFiles.FocusedNode.GetValue(0) <> "Database Files" Then
                    ' PreviousNodeClicked keeps the node handled before this one, and NodeClicked
                    ' is shared with the favorites button and the error handler below.
                    PreviousNodeClicked = NodeClicked
                    NodeClicked = tvFiles.Selection(0)
                    ' Keeps the advanced query tree focused on the node whose "Tables" value
                    ' matches the one just clicked.
                    Me.tvAdvQueryFiles.FocusedNode = Me.tvAdvQueryFiles.FindNodeByFieldValue("Tables", tvFiles.FocusedNode.GetValue(0))
                    ' Depth of the clicked node in tvFiles; with several databases, depth 0 is a
                    ' connection node.
                    Dim NodeLevel As Integer = Me.NodeLevel(tvFiles.Selection(0), 0)
                    If VDMSettings.MultipleDatabase Then
                        ' A connection node: its display text is the connection name used for
                        ' every AppConnections call here.
                        If NodeLevel = 0 Then
                            If GlobalVars.AppConnections.Closed(NodeClicked.GetDisplayText("Tables")) Then
                                GlobalVars.AppConnections.ReOpenConnection(NodeClicked.GetDisplayText("Tables"))
                            End If
                            ' No children means its tables were never loaded, so they are filled
                            ' now; the temporary image shows the load in progress until the node
                            ' is populated or marked failed.
                            If NodeClicked.Nodes.Count = 0 Then
                                'change the image of the database node so the user knows it's expanding
                                NodeClicked.ImageIndex = ParameterLibraryApplyMenuImageIndex
                                NodeClicked.SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                tvFiles.Refresh()
                                Refresh()
                                ' A population failure marks the node failed (image 40).
                                ' UseFavoriteTables is cleared only on success, and the connection
                                ' below is selected either way.
                                Try
                                    PopulateTables.PopulateTVTable(NodeClicked, NodeClicked.GetDisplayText("Tables"), False)
                                    UseFavoriteTables = False
                                Catch ex As Exception
                                    NodeClicked.ImageIndex = 40
                                    NodeClicked.SelectImageIndex = 40
                                End Try
                                GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                GlobalVars.SetConnectionStatusAndInfo(NodeClicked.GetDisplayText("Tables"))
                                EnableForConnections()
                            Else
                                ' Children are present but the connection may be gone. An existing
                                ' connection is just selected; otherwise the node is emptied and
                                ' refilled so the tree matches a fresh connection.
                                If GlobalVars.AppConnections.Exists(NodeClicked.GetDisplayText("Tables")) Then
                                    GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                Else
                                    'clear the nodes out so the repopulation will occur
                                    NodeClicked.Nodes.Clear()
                                    'change the image of the database node so the user knows it's expanding
                                    NodeClicked.ImageIndex = ParameterLibraryApplyMenuImageIndex
                                    NodeClicked.SelectImageIndex = ParameterLibraryApplyMenuImageIndex
                                    tvFiles.Refresh()
                                    Refresh()
                                    Try
                                        PopulateTables.PopulateTVTable(NodeClicked, NodeClicked.GetDisplayText("Tables"), False)
                                        UseFavoriteTables = False
                                    Catch ex As Exception
                                    End Try
                                    GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                                    GlobalVars.SetConnectionStatusAndInfo(NodeClicked.GetDisplayText("Tables"))
                                    EnableForConnections()
                                End If
                                ' Runs on both paths of the already-filled case, after the
                                ' connection has been selected or the node repopulated.
                                ResetTVFilesImages()
                            End If

                            ' Makes sure the clicked database is the selected connection, even
                            ' where none of the paths above selected it.
                            If GlobalVars.AppConnections.SelectedConnection <> NodeClicked.GetValue(0) Then
                                GlobalVars.AppConnections.SetConnection(NodeClicked.GetValue(0))
                            End If
                        ElseIf NodeLevel = 1 AndAlso NodeClicked.Nodes.Count = 0 AndAlso
                                GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) = False Then 'common level for all database providers
                            ' A table directly under the "Database Files" root takes its columns
                            ' from the "Database Files" connection. It is described by the
                            ' FileTable looked up from the node value.
                            If tvFiles.FocusedNode.ParentNode.GetValue(0) = "Database Files" Then
                                Dim dbFileTable As FileTable = GetFileTable(NodeClicked.GetValue(0))
                                ' Only when the SQLDatabase setting is non-empty is that
                                ' connection created, reopened if closed and made current before
                                ' the columns are read.
                                If VDMSettings.SQLDatabase <> "" Then
                                    If Not GlobalVars.AppConnections.Exists("Database Files") Then
                                        GlobalVars.AppConnections.SetMDSDBFileConnection()
                                    End If
                                    If GlobalVars.AppConnections.Closed("Database Files") Then
                                        GlobalVars.AppConnections.ReOpenConnection("Database Files")
                                    End If
                                    GlobalVars.AppConnections.SetConnection("Database Files")
                                End If
                                PopulateTables.PopulateDBFileTableColumns(GlobalVars.AppConnections.ReturnConnection("Database Files"), NodeClicked, "", NodeClicked.GetValue(0), dbFileTable)
                            Else 'common level for all database providers
                                ' A table at depth 1 under a provider without schema prefixes: the
                                ' owning connection is named by ConnectionNode(NodeClicked, 1). It
                                ' is reopened if closed and selected before its columns are
                                ' filled.
                                If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables")) Then
                                    GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables"))
                                End If
                                GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 1).GetDisplayText("Tables"))
                                ResetTVFilesImages()
                                'ProviderConnection is not used here. The connection doesn't care about the incoming provider from the nodeclicked
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            End If
                        ElseIf NodeLevel = 2 AndAlso NodeClicked.Nodes.Count = 0 AndAlso
                               GlobalVars.AppConnections.PrefixSchema(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                            ' With schema prefixes the tree is connection, schema, table, so
                            ' tables sit at depth 2 and the schema is the parent node's value.
                            If GlobalVars.AppConnections.Closed(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables")) Then
                                GlobalVars.AppConnections.ReOpenConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                            End If
                            GlobalVars.AppConnections.SetConnection(ConnectionNode(NodeClicked, 2).GetDisplayText("Tables"))
                            ResetTVFilesImages()
                            ' Children of "@CommandTables" are filled by a separate routine that
                            ' also receives tvFiles; other tables pass their parent value as the
                            ' schema.
                            If NodeClicked.ParentNode.GetValue(0) = "@CommandTables" Then
                                If NodeClicked.Nodes.Count = 0 Then
                                    PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                                End If
                            Else
                                'ProviderConnection is not used here. The connection doesn't care about the incoming provider from the nodeclicked
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                            End If
                        ElseIf NodeClicked.ParentNode.GetValue(0) = "@CommandTables" AndAlso NodeClicked.Nodes.Count = 0 Then
                            ' A command table at any other depth is filled with whatever
                            ' connection is currently selected.
                            PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                        ElseIf GlobalVars.AppConnections.SelectedConnection <> ConnectionNode(NodeClicked, NodeLevel).GetDisplayText("Tables") Then
                            ' Any other node, including one already filled, only switches the
                            ' selected connection when it belongs to a different connection than
                            ' the current one.
                            Dim CNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ConnectionNode(NodeClicked, NodeLevel)
                            GlobalVars.AppConnections.SetConnection(CNode.GetDisplayText("Tables"))
                            ResetTVFilesImages()
                        End If
                    ElseIf GlobalVars.AppConnections.PrefixSchema() Then
                        ' Single-database mode with schema prefixes: only empty depth-1 nodes
                        ' (tables under a schema) are filled, always on the one selected
                        ' connection, with the parent node's value as schema.
                        If NodeLevel = 1 Then
                            If NodeClicked.Nodes.Count = 0 Then
                                If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                                    GlobalVars.AppConnections.ReOpenConnection(
                                                GlobalVars.AppConnections.SelectedConnection)
                                End If
                                ResetTVFilesImages()

                                GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                                'ProviderConnection is not used here. The connection doesn't care about the incoming provider from the nodeclicked
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, NodeClicked.ParentNode.GetValue(0), NodeClicked.GetValue(0))
                            End If
                        End If
                    Else
                        ' Single-database mode without schema prefixes: tables are top-level nodes
                        ' and are filled with an empty schema.
                        If NodeLevel = 0 Then
                            If NodeClicked.Nodes.Count = 0 Then
                                If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                                    GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                                End If
                                ResetTVFilesImages()
                                GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                                'ProviderConnection is not used here. The connection doesn't care about the incoming provider from the nodeclicked
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            End If
                        ElseIf NodeLevel = 2 Then
                            ' Depth-2 nodes in this mode are filled the same way, with an empty
                            ' schema as well.
                            If NodeClicked.Nodes.Count = 0 Then
                                If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                                    GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                                End If
                                ResetTVFilesImages()
                                GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                                'ProviderConnection is not used here. The connection doesn't care about the incoming provider from the nodeclicked
                                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked, "", NodeClicked.GetValue(0))
                            End If
                        End If
                    End If
                Else
                    GlobalVars.AppConnections.SetConnection("Database Files")
                End If
            End If
        Catch ex As Exception
            ' Any failure in the handling above marks the clicked node with image 40, the same
            ' image a failed table load uses.
            If NodeClicked IsNot Nothing Then
                NodeClicked.ImageIndex = 40
                NodeClicked.SelectImageIndex = 40
            End If
        Finally
            ' Runs on success and on failure, so the InThread flag never stays set after a click.
            GlobalVars.AppConnections.InThread = False
        End Try

    End Sub

    ' Shows the favorite database tables
    Private Sub BtnShowFavoriteDBTables_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowFavoriteDBTables.ItemClick
        ' The flag stays True until a later successful table load in the Connect handler clears
        ' it.
        UseFavoriteTables = True
        If VDMSettings.MultipleDatabase Then
            ' With several databases the favorites belong to the node stored by the last Connect
            ' click, so NodeClicked must already be set.
            PopulateTables.ShowFavorites(NodeClicked.GetValue(0), NodeClicked)
        Else
            PopulateTables.ShowFavorites(GlobalVars.AppConnections.SelectedConnection, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Each item text ends in "Details", "DetailsAndSummary" or "Summary". The text before that
    ''' word names a view whose result tables in dsVoV are "&lt;name&gt;_Details" and
    ''' "&lt;name&gt;_Summary". Union-all runs leave the grids as they are.
    ''' </summary>
    Private Sub CmbVoVViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbVoVViews.SelectedIndexChanged
        If RunInfo.ReturnView.VoVSettings.UnionAll Then
            'do nothing
            Exit Sub
        End If

        Dim ViewName As String = ""
        Dim JobName As String = ""
        Dim DetailsExists As Boolean = False
        Dim SummaryExists As Boolean = False
        ' Both grids are unbound and their columns cleared first, so no column from the previous
        ' view survives; PopulateColumns below rebuilds them.
        dvgSummary.DataSource = Nothing
        dvgReportResults.DataSource = Nothing
        Me.GridView1.Columns.Clear()
        Me.GridView2.Columns.Clear()
        If CmbVoVViews.SelectedItem.ToString.EndsWith("Details") Then
            ' Cuts the 7-letter word plus one character before it. For example "Orders.vdm_3
            ' Details" gives "Orders.vdm_3".
            ViewName = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 8)
            JobName = ViewName
            If ViewName.ToUpper.Contains(".VDM_") Then
                ' For a versioned name, the extension ".vdm_3" loses its first five characters
                ' (".vdm_"), leaving "3", which is converted to an Integer. The table base becomes
                ' "Orders_3", so the grid binds to "Orders_3_Details".
                Dim Version As Integer = Path.GetExtension(ViewName).Substring(5)
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_") & "_" & Version
            Else
                ' Dots left in the file name become underscores, e.g. "My.Report.vdm" becomes
                ' "My_Report".
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_")
            End If
            dvgReportResults.DataSource = dsVoV.Tables(ViewName & "_Details")
            dvgReportResults.MainView.RefreshData()
            NavigationFrameMain.SelectedPage = NavPageDetails
            NavBarMain.SelectedItem = NavBarItemView
            HideButtons()
            lblSelectedPage.Text = "Detail Data"
            nbiDetails.Caption = "Details *"
            ResetNavBarItems()

            ' The bold font is built while the size delta is 0, and the delta from the height
            ' scale is applied to it afterwards.
            nbiDetails.Appearance.FontSizeDelta = 0
            nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)
            nbiDetails.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)

            ' Counts the data rows in the details grid now bound to the new table.
            tssRowCount.Caption = "Total Hits: " & dvgReportResults.MainView.DataRowCount
            DetailsExists = True
        ElseIf CmbVoVViews.SelectedItem.ToString.EndsWith("DetailsAndSummary") Then
            ' Cuts the 17-letter word plus one character. Checked before "Summary" because this
            ' text also ends with "Summary". It binds both grids but changes neither the page nor
            ' the navigation bar.
            ViewName = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 18)
            JobName = ViewName
            If ViewName.ToUpper.Contains(".VDM_") Then
                Dim Version As Integer = Path.GetExtension(ViewName).Substring(5)
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_") & "_" & Version
            Else
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_")
            End If
            dvgReportResults.DataSource = dsVoV.Tables(ViewName & "_Details")
            dvgSummary.DataSource = dsVoV.Tables(ViewName & "_Summary")
            nbiDetails.Caption = "Details *"
            nbiSummary.Caption = "Summary *"
            tssRowCount.Caption = "Total Hits: " & dvgReportResults.MainView.DataRowCount
            DetailsExists = True
            SummaryExists = True
        ElseIf CmbVoVViews.SelectedItem.ToString.EndsWith("Summary") Then
            ' As with "Details", cuts the 7-letter word plus one character; only the summary grid
            ' is bound and shown.
            ViewName = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 8)
            JobName = ViewName
            If ViewName.ToUpper.Contains(".VDM_") Then
                Dim Version As Integer = Path.GetExtension(ViewName).Substring(5)
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_") & "_" & Version
            Else
                ViewName = Path.GetFileNameWithoutExtension(ViewName).Replace(".", "_")
            End If
            dvgSummary.DataSource = dsVoV.Tables(ViewName & "_Summary")
            dvgSummary.MainView.RefreshData()
            NavigationFrameMain.SelectedPage = NavPageSummary
            HideButtons()
            lblSelectedPage.Text = "Summary Data"
            nbiSummary.Caption = "Summary *"
            ResetNavBarItems()
            nbiSummary.Appearance.FontSizeDelta = 0
            nbiSummary.Appearance.Font = New Font(nbiSummary.Appearance.Font, FontStyle.Bold)
            nbiSummary.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            tssRowCount.Caption = "Total Hits: " & dvgSummary.MainView.DataRowCount
            SummaryExists = True
        End If

        CmbVoVViews.BringToFront()
        CmbVoVViews.Visible = True
        ' Rebuilds the columns of all three grids from their current data sources, after the
        ' clears above.
        dvgReportResults.MainView.PopulateColumns()
        dvgSummary.MainView.PopulateColumns()
        dvgSumDetail.MainView.PopulateColumns()
        ApplyBestFitAllOnTableSelection(DetailsExists, SummaryExists)
        ' An empty name means the item matched none of the three endings; the first job, if any,
        ' then fills the form.
        If ViewName = "" Then
            If GlobalVars.RunInfo.VoV.VoVJobs.Count > 0 Then
                CustomView.PopulateFormFromView(GlobalVars.RunInfo.VoV.VoVJobs(0), True)
            End If
        Else
            ' Names are compared without extension and, under Option Compare Text, without case.
            ' The loop does not stop at a match, so if several jobs match, the last one fills the
            ' form.
            For i = 0 To GlobalVars.RunInfo.VoV.VoVJobs.Count - 1
                If Path.GetFileNameWithoutExtension(JobName) = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.VoV.VoVJobs(i).ViewName) Then
                    CustomView.PopulateFormFromView(GlobalVars.RunInfo.VoV.VoVJobs(i), True)
                End If
            Next i
        End If

        ' Field formatting runs after the form has been filled from the chosen job.
        Call FormatDataGridViews.FormatDVGFields(RunInfo.View)
        ' Clears the advanced query text and turns it off, so the advanced query box starts empty
        ' after a view change.
        txtSQLAdvancedDetails.Text = ""
        chkUseAdvancedQuery.Checked = False
    End Sub

    Private Sub chkFilterEnabled_Leave(sender As Object, e As EventArgs) Handles chkFilterEnabled.Leave
        ' Leaving the checkbox rebuilds the statement from the current filter settings.
        SetAndCreateStatement()


    End Sub
    Private Sub chkFilterEnabled_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFilterEnabled.CheckStateChanged
        ' Focuses column 0 and then column 5 of TLFilter, each inside a
        ' BeginSelection/EndSelection pair; TLFilter must have at least six columns.
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(0)
        TLFilter.EndSelection()
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(5)
        TLFilter.EndSelection()
    End Sub

    Private Sub VDMMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' A run that ended during its load (Application.Exit) has closed the window already.
        If IsDisposed Then Return
        ' BeginInvoke queues the call on the message loop, so PrehostStandaloneBridgitDock runs
        ' after this Shown handler has returned.
        Me.BeginInvoke(New Action(
            Sub()
                PrehostStandaloneBridgitDock()
            End Sub))
    End Sub

    Private Sub ApplyInitialTablesFieldsDockWidth()
        ' Does nothing once applied, or while any of the dock panel, dock host or PanelControl2 is
        ' missing.
        If tablesFieldsInitialWidthApplied OrElse tablesFieldsDockPanel Is Nothing OrElse tablesFieldsDockHost Is Nothing OrElse PanelControl2 Is Nothing Then Return

        Dim availableWidth = GetInitialTablesFieldsAvailableWidth()
        If availableWidth <= 0 Then Return

        tablesFieldsInitialWidthApplied = True
        ' The DPI factor only widens the dock above 1.5. For example, a width of 3840 at a factor
        ' of 2.0 gives a scale of 1.333 and 3840 × 0.1665 × 1.333 ≈ 852. A width of 1920 at a
        ' factor of 1.0 gives 320, which is raised to the 450 minimum.
        Dim dpiScale = GetDpiScalingFactor()
        Dim relativeScale = Math.Max(1.0F, dpiScale / 1.5F)
        Dim dockWidth = Math.Max(450, CInt(availableWidth * 0.1665F * relativeScale))
        tablesFieldsDockPanel.Width = dockWidth
        ' OriginalSize and the float size are updated as well, so the panel keeps this width when
        ' it is restored or floated, not only while docked.
        tablesFieldsDockPanel.OriginalSize = New Size(dockWidth, tablesFieldsDockPanel.OriginalSize.Height)
        ApplyDockPanelFloatSize(tablesFieldsDockPanel, dockWidth)
    End Sub

    Private Function GetInitialTablesFieldsAvailableWidth() As Integer
        ' Takes the largest of the three widths that is at least 600, or 0 when none is. For
        ' example, widths of 580, 596 and 596 give 0, and the caller then leaves the flag unset.
        Return {ClientSize.Width, Width, Size.Width}.
            Where(Function(value) value >= 600).
            DefaultIfEmpty(0).
            Max()
    End Function

    Private Sub CpEvenRows_EditValueChanged(sender As Object, e As EventArgs) Handles CpEvenRows.EditValueChanged
        'This event is used for color picking in both details and summary data grids
        'Only one or the other is visible at a time so I'll read the visible one and set the color to that grid
        Try
            ' Only the details and summary pages are colored; the pivot page and any other page
            ' are left unchanged.
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim gv As GridView = dvgReportResults.MainView
                ' Both picker values are applied together, so changing either picker sets both row
                ' colors. With alternate colors off, both row appearances are disabled and the
                ' grid uses its normal row look.
                If ChkAlternateRowColors.Checked Then
                    gv.OptionsView.EnableAppearanceEvenRow = True
                    gv.OptionsView.EnableAppearanceOddRow = True
                    gv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    gv.Appearance.oddRow.BackColor = CpOddRows.EditValue
                Else
                    gv.OptionsView.EnableAppearanceEvenRow = False
                    gv.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim gv As GridView = dvgSummary.MainView
                If ChkAlternateRowColors.Checked Then
                    gv.OptionsView.EnableAppearanceEvenRow = True
                    gv.OptionsView.EnableAppearanceOddRow = True
                    gv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    gv.Appearance.oddRow.BackColor = CpOddRows.EditValue
                Else
                    gv.OptionsView.EnableAppearanceEvenRow = False
                    gv.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the even-row handler, so either picker reapplies both colors to the grid on
    ''' the visible page.
    ''' </summary>
    Private Sub CpOddRows_EditValueChanged(sender As Object, e As EventArgs) Handles CpOddRows.EditValueChanged
        'This event is used for color picking in both details and summary data grids
        'Only one or the other is visible at a time so I'll read the visible one and set the color to that grid
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim gv As GridView = dvgReportResults.MainView
                If ChkAlternateRowColors.Checked Then
                    gv.OptionsView.EnableAppearanceEvenRow = True
                    gv.OptionsView.EnableAppearanceOddRow = True
                    gv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    gv.Appearance.oddRow.BackColor = CpOddRows.EditValue
                Else
                    gv.OptionsView.EnableAppearanceEvenRow = False
                    gv.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim gv As GridView = dvgSummary.MainView
                If ChkAlternateRowColors.Checked Then
                    gv.OptionsView.EnableAppearanceEvenRow = True
                    gv.OptionsView.EnableAppearanceOddRow = True
                    gv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    gv.Appearance.oddRow.BackColor = CpOddRows.EditValue
                Else
                    gv.OptionsView.EnableAppearanceEvenRow = False
                    gv.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

            End If
        Catch ex As Exception
            'there was a failure in color parsing. Just ignore it
        End Try
    End Sub

    Private Sub BtnEditExistingConnection_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditExistingConnection.ItemClick
        ' The dialog gives back the chosen connection name and is disposed only after that name
        ' has been read.
        Dim EditConnection As New OpenConnection
        EditConnection.ShowDialog()
        Dim sConnection = EditConnection.Connection
        EditConnection.Dispose()
        'now take the connection string of what they chose and edit the connection information for it. 
        'Then after they close the form, a calling subroutine will need to reset the connection info.

        If sConnection <> "" Then
            Try
                Dim dbConnection As DatabaseConnection = GlobalVars.AppConnections.ReturnDBConnection(sConnection)
                ShowEditConnection(dbConnection, sConnection, True)
            Catch ex As Exception
                ' A failure to look up or edit the connection is logged with code 50888 against
                ' the currently selected connection and is not shown to the user.
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error opening existing connection: " & sConnection & ". " & ex.Message, False, "EditExistingConnection", "Error", 50888, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try

        End If
    End Sub

End Class
