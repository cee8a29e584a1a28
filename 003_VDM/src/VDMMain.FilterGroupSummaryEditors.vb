' Applies the filter, grouping and summary editors of the main form to data already loaded in
' GlobalVars.AppConnections.BindingTable, without querying again. The filter tree TLFilter gets
' its values typed in, picked from popup menus built from the current view's parameters,
' user-defined fields and report tables, or chosen as a list file; leaving an editor rebuilds the
' statement through SetAndCreateStatement. TLGrouping and TLSummary hold nested rows that the
' button editors add, delete, nest and un-nest. The apply button and the update menu item then
' build the statements, substitute parameters, filter and sort a copy of BindingTable through a
' DataView, and bind the result to the detail grid and pivot grid. State is shared through
' GlobalVars: the statements, the filtered table, the DataView and the change and layout flags.
' Option Compare Text makes every = between strings here case-insensitive, including the caption
' checks and the exception-message check.
Option Compare Text
#Disable Warning DX0001

Imports System.Threading
Imports System.Net.Mail
Imports DevExpress.XtraBars
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid.LookAndFeel
Imports DevExpress.XtraPivotGrid.ViewInfo
Imports DevExpress.XtraRichEdit.Fields.Runtime
Imports DevExpress.AIIntegration.WinForms.Chat.AIChat
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.Utils.CommonDialogs.Internal

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Filled by BtnUpdateFilterGroupMenu_ItemClick from the advanced query editor before the
    ''' filter runs; this file does not read it.
    ''' </summary>
    Public AdvancedSearchString As String

#Region "Filter Tree"
    ''' <summary>
    ''' Moves the focused cell to the value column (index 2) after a field is picked, so the next
    ''' edit goes to the value. BeginSelection/EndSelection wrap the focus change, and any exception
    ''' is discarded so the combo change never shows an error.
    ''' </summary>
    Private Sub CmbFilterFields_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbFilterFields.SelectedValueChanged
        Try
            TLFilter.BeginSelection()
            TLFilter.FocusedColumn = TLFilter.Columns(2)
            TLFilter.EndSelection()
            If GlobalVars.ViewOpening = True Then Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the Plus button acts. Both menus are rebuilt on each click, so they match the current
    ''' view's parameters and tables, and the popup opens at the mouse position in screen
    ''' coordinates.
    ''' </summary>
    Private Sub BtnValueText_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnValueText.ButtonClick
        Dim btedit As DevExpress.XtraEditors.ButtonEdit
        btedit = CType(sender, DevExpress.XtraEditors.ButtonEdit)

        Select Case e.Button.Kind
            Case DevExpress.XtraEditors.Controls.ButtonPredefines.Plus
                PrepParametersMenu() : PrepFieldsMenu()
                TLFilterMenu.ShowPopup(Control.MousePosition)
            Case Else
        End Select
    End Sub

    Private Sub PrepParametersMenu()
        ' Links are cleared and their items disposed first; without this, each popup would append
        ' another copy of every parameter.
        Dim oldItems = BarSubParameters.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink).Select(Function(l) l.Item).ToList()
        BarSubParameters.ClearLinks()
        ' The items are disposed from the list taken before ClearLinks, because after clearing,
        ' the link collection no longer reaches them.
        oldItems.ForEach(Sub(item) item.Dispose())

        ' Each parameter of the view from RunInfo.ReturnView gets one button captioned with its
        ' name. AddButtonValue writes that caption into the filter value cell.
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView
        For i As Integer = 0 To view.Parameters.Count - 1
            Dim P As ViewParameter = view.Parameters(i)

            Dim BarButton As New DevExpress.XtraBars.BarButtonItem With {.Caption = P.Name}
            AddHandler BarButton.ItemClick, AddressOf Me.AddButtonValue

            BarSubParameters.AddItem(BarButton)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the user-defined field submenu from WRViewUDFS for the selected connection. A
    ''' Nothing result adds no buttons. Because the links are cleared first and exceptions are
    ''' discarded, a failing call leaves the submenu empty or only partly filled.
    ''' </summary>
    Public Sub PrepUDFS()
        Try
            BarSubDefinedFields.ClearLinks()
            Dim UDFList As List(Of String) = WRServices.WRViewUDFS(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

            If UDFList IsNot Nothing Then
                For i As Integer = 0 To UDFList.Count - 1
                    Dim BarButton As New DevExpress.XtraBars.BarButtonItem With {.Caption = UDFList(i)}
                    AddHandler BarButton.ItemClick, AddressOf Me.AddButtonValue

                    BarSubDefinedFields.AddItem(BarButton)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shared click handler for parameter and user-defined field buttons: the caption, as shown,
    ''' becomes the focused filter node's value in column 2, and focus goes back to the tree.
    ''' </summary>
    Private Sub AddButtonValue(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), e.Item.Caption)
        TLFilter.Focus()
    End Sub

    Private Sub PrepFieldsMenu()
        ' Cleared first, the old submenus and their items disposed, so repeated popups do not stack
        ' duplicate table submenus.
        For Each old In BarSubFields.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink).Select(Function(l) CType(l.Item, DevExpress.XtraBars.BarSubItem)).ToList()
            old.ItemLinks.Cast(Of DevExpress.XtraBars.BarItemLink).Select(Function(l) l.Item).ToList().ForEach(Sub(item) item.Dispose())
            old.Dispose()
        Next
        BarSubFields.ClearLinks()

        ' Builds one submenu per report table of RunInfo.View, with one button per field. The
        ' table name is the submenu caption, which AddFieldButtonValue later reads back as the
        ' prefix.
        For n As Integer = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1
            Dim t As VDMTable = GlobalVars.RunInfo.View.ReportTables(n)

            ' The submenu joins BarSubFields' BarManager. Setting the manager's Images to
            ' SVGCollectionDatatypes lets the ImageIndex values below pick icons from that
            ' collection: index 0 for the table, and each field's DataTypeIndex for its field.
            Dim BarSub As New DevExpress.XtraBars.BarSubItem With {.Caption = t.TableName, .Manager = BarSubFields.Manager, .ImageIndex = 0}
            BarSub.Manager.Images = SVGCollectionDatatypes

            For i As Integer = 0 To t.Fields.Count - 1
                Dim BarButton As New DevExpress.XtraBars.BarButtonItem With {.Caption = t.Fields(i).FieldName, .ImageIndex = t.Fields(i).DataTypeIndex}
                AddHandler BarButton.ItemClick, AddressOf Me.AddFieldButtonValue

                BarSub.AddItem(BarButton)
            Next
            BarSubFields.AddItem(BarSub)
        Next
    End Sub

    ''' <summary>
    ''' The clicked link's OwnerItem is the table submenu, so the stored value is the table and
    ''' field joined by a dot. For example, table "Orders" and field "Total" give "Orders.Total".
    ''' The change flag is then raised.
    ''' </summary>
    Private Sub AddFieldButtonValue(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), e.Link.OwnerItem.Caption & "." & e.Item.Caption)
        TLFilter.Focus()
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' Leaving the value text box expands the whole tree, regenerates the filter statement from the
    ''' tree and marks the view as changed.
    ''' </summary>
    Private Sub TxtFilterValue_Leave(sender As Object, e As EventArgs) Handles txtFilterValue.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
        GlobalVars.ChangesMade()
    End Sub

    Private Sub BtnValueText_Leave(sender As Object, e As EventArgs) Handles btnValueText.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' The operator combo only regenerates the statement on leave. It does not call ChangesMade.
    ''' </summary>
    Private Sub CmbOperators_Leave(sender As Object, e As EventArgs) Handles cmbOperators.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
    End Sub

    ''' <summary>
    ''' After an operator is chosen, focus moves to the value column, as it does for the field
    ''' combo; errors are discarded.
    ''' </summary>
    Private Sub CmbOperators_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbOperators.SelectedValueChanged
        Try
            TLFilter.BeginSelection()
            TLFilter.FocusedColumn = TLFilter.Columns(2)
            TLFilter.EndSelection()
            If GlobalVars.ViewOpening = True Then Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A drag-and-drop reorder changes the tree's structure, so the statement is rebuilt right
    ''' after the drop.
    ''' </summary>
    Private Sub TLFilter_AfterDropNode(sender As Object, e As DevExpress.XtraTreeList.AfterDropNodeEventArgs) Handles TLFilter.AfterDropNode
        SetAndCreateStatement()
        If GlobalVars.ViewOpening = True Then Exit Sub
    End Sub

    ''' <summary>
    ''' Runs on FocusedNodeChanged and keeps the newly focused filter node in TLSelectedNode.
    ''' </summary>
    Private Sub TLFilter_SelectionChanged(sender As Object, e As DevExpress.XtraTreeList.FocusedNodeChangedEventArgs) Handles TLFilter.FocusedNodeChanged
        Try
            TLSelectedNode = TLFilter.FocusedNode

            If GlobalVars.ViewOpening = True Then Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' FileName is cleared before the dialog opens, so a cancelled dialog returns "" and the filter
    ''' value is left alone. ListsDirectory is joined to "VDMLists\" with no separator added, so it
    ''' must already end with one. GlobalVars.VDMList is overwritten even on cancel.
    ''' </summary>
    Private Sub BtnAddList_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAddList.ItemClick
        OpenFileDialog1.Filter = "Save List (*.*)|*.*"
        OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.ListsDirectory & "VDMLists\"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.ShowDialog()
        GlobalVars.VDMList = OpenFileDialog1.FileName

        If GlobalVars.VDMList <> "" Then
            ' The value is marked with the "&VDMList&" prefix followed by the full path of the
            ' chosen file, which sets list references apart from plain typed values.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "&VDMList&" & GlobalVars.VDMList)
            TLFilter.Focus()
        End If
    End Sub

    Private Sub CmbAndOr_Leave(sender As Object, e As EventArgs) Handles cmbAndOr.Leave
        SetAndCreateStatement()
    End Sub

    ''' <summary>
    ''' The statement is rebuilt before the ViewOpening check, so it is regenerated while a view
    ''' loads too. Only the focus move and the change flag are skipped then. Focus passes through
    ''' column 2 and ends on column 3.
    ''' </summary>
    Private Sub CmbAndOr_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbAndOr.SelectedValueChanged
        SetAndCreateStatement()
        If GlobalVars.ViewOpening = True Then Exit Sub
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(2)
        TLFilter.FocusedColumn = TLFilter.Columns(3)
        TLFilter.EndSelection()
        GlobalVars.ChangesMade()
    End Sub

#End Region

#Region "TL Group/Sort"
    ''' <summary>
    ''' Close deletes the focused group row and resets the tree through ResetTLGroup(False) once no
    ''' rows remain. OK inserts a row and Up/Down change nesting. Every branch clears
    ''' RestoreSummaryGridLayout, but only Close and OK call ChangesMade. Exceptions are discarded.
    ''' </summary>
    Private Sub BtnAddRemoveGroup_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddRemoveGroup.ButtonClick
        Try
            Dim btedit As DevExpress.XtraEditors.ButtonEdit
            btedit = CType(sender, DevExpress.XtraEditors.ButtonEdit)

            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Close
                    'Remove focused node
                    TLGrouping.BeginUpdate()
                    TLGrouping.DeleteNode(TLGrouping.FocusedNode)
                    TLGrouping.EndUpdate()

                    'Check if nodes exist
                    If TLGrouping.Nodes.Count = 0 Then
                        ResetTLGroup(False)
                    End If

                    GlobalVars.ChangesMade() : GlobalVars.RestoreSummaryGridLayout = False

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.OK
                    'Add Group Node
                    TLGrouping.BeginUpdate()
                    ' The new row is a sibling of the focused row: same parent, or the root level
                    ' when the parent is Nothing. It starts with an empty field and "None", and
                    ' SetNodeIndex places it just after the focused row. For example, focused at
                    ' index 2 gives the new row index 3.
                    Dim pn As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                    If TLGrouping.FocusedNode.ParentNode IsNot Nothing Then
                        pn = TLGrouping.FocusedNode.ParentNode
                    End If
                    Dim NewNode As DevExpress.XtraTreeList.Nodes.TreeListNode = TLGrouping.AppendNode(New Object() {"", "None"}, pn)
                    TLGrouping.SetNodeIndex(NewNode, TLGrouping.GetNodeIndex(TLGrouping.FocusedNode) + 1)
                    TLGrouping.EndUpdate()

                    GlobalVars.ChangesMade() : GlobalVars.RestoreSummaryGridLayout = False

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                    TLGrouping.BeginUpdate()
                    ' MoveNode puts the focused row into the child collection of its previous
                    ' sibling, so Up nests it one level deeper. With no previous sibling, the
                    ' destination is Nothing and the row goes to the root level.
                    Dim n As DevExpress.XtraTreeList.Nodes.TreeListNode = TLGrouping.FocusedNode.PrevNode
                    TLGrouping.MoveNode(TLGrouping.FocusedNode, n)
                    TLGrouping.EndUpdate()
                    GlobalVars.RestoreSummaryGridLayout = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down
                    TLGrouping.BeginUpdate()
                    ' Down moves the row into its grandparent's children, one level up. At the
                    ' root level it does nothing, and under a root-level parent the grandparent is
                    ' Nothing, which moves the row to the root.
                    If TLGrouping.FocusedNode.ParentNode IsNot Nothing Then
                        TLGrouping.MoveNode(TLGrouping.FocusedNode, TLGrouping.FocusedNode.ParentNode.ParentNode)
                    End If
                    TLGrouping.EndUpdate()
                    GlobalVars.RestoreSummaryGridLayout = False

            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty cell in the "Group" column is drawn as a placeholder prompt; only the drawn text
    ''' changes, not the node value.
    ''' </summary>
    Private Sub TLGrouping_CustomDrawNodeCell(sender As Object, e As DevExpress.XtraTreeList.CustomDrawNodeCellEventArgs) Handles TLGrouping.CustomDrawNodeCell
        If e.Column.Caption = "Group" And e.CellText = "" Then
            e.CellText = "<select field>"
        End If
    End Sub

    ''' <summary>
    ''' Works like the group editor, but new rows start as an empty field with "Count". Each
    ''' BeginUpdate is paired with EndUpdate in a Finally, so the tree never stays locked after an
    ''' error, and exceptions are shown in a message box instead of being discarded.
    ''' </summary>
    Private Sub BtnAddRemoveSummary_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnAddRemoveSummary.ButtonClick
        Try
            Dim btedit As DevExpress.XtraEditors.ButtonEdit
            btedit = CType(sender, DevExpress.XtraEditors.ButtonEdit)

            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Close
                    'Remove focused node
                    TLSummary.BeginUpdate()
                    TLSummary.DeleteNode(TLSummary.FocusedNode)
                    TLSummary.EndUpdate()

                    'Check if nodes exist
                    If TLSummary.Nodes.Count = 0 Then
                        GlobalVars.ChangesMade()
                        ResetTLSummary(False)
                    End If

                    GlobalVars.ChangesMade() : GlobalVars.RestoreSummaryGridLayout = False

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.OK
                    'Add Summary Node
                    TLSummary.BeginUpdate()
                    Try
                        Dim pn As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                        If TLSummary.FocusedNode.ParentNode IsNot Nothing Then
                            pn = TLSummary.FocusedNode.ParentNode
                        End If
                        Dim NewNode As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSummary.AppendNode(New Object() {"", "Count"}, pn)
                        TLSummary.SetNodeIndex(NewNode, TLSummary.GetNodeIndex(TLSummary.FocusedNode) + 1)
                    Finally
                        TLSummary.EndUpdate()
                    End Try

                    GlobalVars.ChangesMade() : GlobalVars.RestoreSummaryGridLayout = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                    TLSummary.BeginUpdate()
                    Try
                        ' As in the group tree, Up nests the focused summary row under its
                        ' previous sibling, or moves it to the root when there is none.
                        Dim n As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSummary.FocusedNode.PrevNode
                        TLSummary.MoveNode(TLSummary.FocusedNode, n)
                    Finally
                        TLSummary.EndUpdate()
                    End Try
                    GlobalVars.RestoreSummaryGridLayout = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down
                    TLSummary.BeginUpdate()
                    Try
                        If TLSummary.FocusedNode.ParentNode IsNot Nothing Then
                            TLSummary.MoveNode(TLSummary.FocusedNode, TLSummary.FocusedNode.ParentNode.ParentNode)
                        End If
                    Finally
                        TLSummary.EndUpdate()
                    End Try
                    GlobalVars.RestoreSummaryGridLayout = False

            End Select
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same placeholder drawing as the group tree, keyed on the "Summary Field" column caption.
    ''' </summary>
    Private Sub TLSummary_CustomDrawNodeCell(sender As Object, e As DevExpress.XtraTreeList.CustomDrawNodeCellEventArgs) Handles TLSummary.CustomDrawNodeCell
        If e.Column.Caption = "Summary Field" And e.CellText = "" Then
            e.CellText = "<select field>"
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Hides the view errors item and refreshes its table before a new apply run. FontSizeDelta is
    ''' zeroed before the regular font is built, so the new font starts from the base size, and the
    ''' delta is then reapplied from the current height scale.
    ''' </summary>
    Private Sub ResetViewErrorsNBI()
        Try
            NbiViewErrors.Visible = False

            PrepViewErrorsTable()

            NbiViewErrors.Appearance.FontSizeDelta = 0
            NbiViewErrors.Appearance.Font = New Font(NbiViewErrors.Appearance.Font, FontStyle.Regular)
            NbiViewErrors.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
            NbiViewErrors.Appearance.ForeColor = Color.Black

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A run needs rows in BindingTable. With rows, the search and menu controls are disabled and
    ''' progress is shown. Without rows, the user is offered a new search and the method returns. On
    ''' success the controls stay disabled and tmrVDM stays enabled here; only the outer Catch
    ''' re-enables them.
    ''' </summary>
    Private Sub BtnApplyFilterGroup_Click(sender As Object, e As EventArgs) Handles btnApplyFilterGroup.Click
        Try

            ResetViewErrorsNBI()

            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()

            If GlobalVars.AppConnections.BindingTable.Rows.Count > 0 Then
                btnSearch.Enabled = False
                btnViewSqlQuery.Enabled = False
                iOpen.Enabled = False
                RecentToolStripMenuItem.Enabled = False
                btnAbortSearch.Visibility = BarItemVisibility.Always
                ProgressBar1.EditValue = 0
                ProgressBar1.Visibility = BarItemVisibility.Always
                tmrVDM.Enabled = True

                ResetToolStripMenuItem.Enabled = False

                If FinishedReporting.Visible Then
                    FinishedReporting.ProgressBarEditItem1.EditValue = 0
                    FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                End If
            Else

                Dim YesNoMessageBox As New VDMYesNoMessageBox
                YesNoMessageBox.LabelControl1.Text = "No data is present.  Would you like to search now?"
                YesNoMessageBox.YesNoType = "No Data"

                YesNoMessageBox.ShowDialog()

                If YesNoMessageBox.Response = "Yes" Then
                    VDMInitiateSearch()
                End If

                Exit Sub
            End If

            ' The filter, group and summary statements are built first. Parameter placeholders are
            ' then replaced in GlobalVars.ExpressionFilterStatement as it stands after
            ' CreateStatement.
            CreateStatement(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), True)

            GlobalVars.GroupStatement = CreateGroupStatement()
            GlobalVars.SearchStringSummary = CreateSummaryStatement()
            SetExpressionFilterStatementParameters()

            ' The filter works on a copy, so BindingTable keeps every loaded row and a later apply
            ' can filter it again with other criteria.
            GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable.Copy()

            Try
                ' For this one connection type, every underscore is removed from the filter and
                ' the sort, so "ORDER_DATE > 5" becomes "ORDERDATE > 5". A failure here is ignored
                ' and the statements stay as they were.
                If GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type = "InterProse ACE" Then
                    GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace("_", "")
                    GlobalVars.ClientSideSortStatement = GlobalVars.ClientSideSortStatement.Replace("_", "")
                End If
            Catch ex As Exception
            End Try

            Try

                ' With AdvancedFilteringOption set, the raw text of txtDataSetFilter is the
                ' RowFilter and the tree statement is not used. The sort statement is used either
                ' way. ToTable then replaces the copy with only the matching rows, in sorted
                ' order.
                If view.AdvancedFilteringOption Then
                    GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered) With {
                            .RowFilter = txtDataSetFilter.Text,
                            .Sort = GlobalVars.ClientSideSortStatement
                        }
                Else
                    GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered) With {
                            .RowFilter = GlobalVars.ExpressionFilterStatement,
                            .Sort = GlobalVars.ClientSideSortStatement
                        }
                End If

                'apply filter/group to dataset
                GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable()

            Catch ex As Exception
                ' If RowFilter or Sort throws, BindingTableFiltered stays the full unfiltered copy
                ' and the run goes on, with the error recorded for the view errors panel. An exact
                ' match on the DataView message text picks the more specific advice for Between.
                If ex.Message = "The expression contains unsupported operator 'Between'." Then
                    GlobalVars.AddViewError(ex.Message, "ApplyFilter", "Between is database function and not supported by a DataView, a re-search is required.")
                Else
                    GlobalVars.AddViewError(ex.Message, "ApplyFilter", "If filter fields are not present in view, a re-search is required.")
                End If
            End Try

            'datasources for pivot grid or detail grid
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            ' The detail grid shows the filtered table, then the instant group and sum are bound
            ' to it.
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

            DataBindInstantGroupAndSumToDataGrid()

            ' Both SummaryOnlyView branches pick the pivot source the same way: the filtered
            ' summary table dtSummaryFiltered when SummaryPivotTable is set, otherwise the
            ' filtered detail table. FinishFormatingPivot follows in both branches.
            If view.SummaryOnlyView = False Then
                If view.SummaryPivotTable Then
                    pvtDetails.DataSource = GlobalVars.dtSummaryFiltered
                Else
                    pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                End If
                FinishFormatingPivot(view)
            Else
                If view.SummaryPivotTable Then
                    pvtDetails.DataSource = GlobalVars.dtSummaryFiltered
                Else
                    pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                End If
                FinishFormatingPivot(view)
            End If

        Catch ex As Exception
            ' Any failure outside the inner filter Try is logged with code 3153. The controls
            ' disabled at the start are restored, progress is hidden and both timers are stopped.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying Filter/Group. " & ex.Message, False, "", "Error", 3153, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Never
            ResetToolStripMenuItem.Enabled = True

            tmrVDM.Enabled = False

            ProgressBar1.Visibility = BarItemVisibility.Never

            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)

            tmrSearch.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Parameters whose name contains "?" act as placeholders in the filter expression. A
    ''' suppressible parameter whose Value equals SuppressValue becomes "1=1", a condition that is
    ''' always true, which cancels its clause. Other suppressible parameters first become their
    ''' SQLStatement, and the name inside that statement is then replaced by the value. For example,
    ''' "?Region" with SQLStatement "Region = '?Region'" and Value "West" yields "Region = 'West'".
    ''' </summary>
    Private Sub SetExpressionFilterStatementParameters()
        Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
        For x As Integer = 0 To view.Parameters.Count - 1
            Dim p As New ViewParameter

            p = view.Parameters.Item(x)
            If p.Name.Contains("?") Then
                If p.AllowSuppressSQL Then
                    If p.Value = p.SuppressValue Then
                        GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(p.Name, "1=1")
                    Else
                        GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(p.Name, p.SQLStatement)
                        GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(p.Name, p.Value)
                    End If
                Else
                    ' A parameter that cannot be suppressed has every occurrence of its name
                    ' replaced directly by its value.
                    GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(p.Name, p.Value)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the same steps as BtnApplyFilterGroup_Click. The differences are that it reads the
    ''' advanced query editor's SQL text into AdvancedSearchString before filtering, and it logs
    ''' failures with code 3154.
    ''' </summary>
    Private Sub BtnUpdateFilterGroupMenu_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnUpdateFilterGroupMenu.ItemClick
        Try

            ResetViewErrorsNBI()

            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()

            If GlobalVars.AppConnections.BindingTable.Rows.Count > 0 Then
                btnSearch.Enabled = False
                btnViewSqlQuery.Enabled = False
                iOpen.Enabled = False
                RecentToolStripMenuItem.Enabled = False
                btnAbortSearch.Visibility = BarItemVisibility.Always

                ' The editor text is read only once rows are known to exist; the no-data path
                ' returns before this.
                AdvancedSearchString = ReadAdvancedQueryEditorSqlText()

                ProgressBar1.EditValue = 0
                ProgressBar1.Visibility = BarItemVisibility.Always
                tmrVDM.Enabled = True

                ResetToolStripMenuItem.Enabled = False

                If FinishedReporting.Visible Then
                    FinishedReporting.ProgressBarEditItem1.EditValue = 0
                    FinishedReporting.ProgressBarEditItem1.Visibility = BarItemVisibility.Always
                End If
            Else
                Dim YesNoMessageBox As New VDMYesNoMessageBox
                YesNoMessageBox.LabelControl1.Text = "No data is present.  Would you like to search now?"
                YesNoMessageBox.YesNoType = "No Data"

                YesNoMessageBox.ShowDialog()

                If YesNoMessageBox.Response = "Yes" Then
                    VDMInitiateSearch()
                End If

                Exit Sub
            End If

            CreateStatement(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), True)

            GlobalVars.GroupStatement = CreateGroupStatement()
            GlobalVars.SearchStringSummary = CreateSummaryStatement()
            SetExpressionFilterStatementParameters()

            ' The copy keeps BindingTable intact; if the DataView step below fails, this
            ' unfiltered copy is what gets bound.
            GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable.Copy()


            Try

                ' The raw text box filter or the generated expression is chosen here in the same
                ' way as in the apply button handler, and the client-side sort is applied to both.
                If view.AdvancedFilteringOption Then

                    GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered) With {
                            .RowFilter = txtDataSetFilter.Text,
                            .Sort = GlobalVars.ClientSideSortStatement
                        }
                Else

                    GlobalVars.DVDetails = New DataView(GlobalVars.AppConnections.BindingTableFiltered) With {
                            .RowFilter = GlobalVars.ExpressionFilterStatement,
                            .Sort = GlobalVars.ClientSideSortStatement
                        }
                End If

                'apply filter/group to dataset
                GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.DVDetails.ToTable()

            Catch ex As Exception

                ' The error is added to the view errors panel, and the run continues with the
                ' unfiltered copy.
                If ex.Message = "The expression contains unsupported operator 'Between'." Then
                    GlobalVars.AddViewError(ex.Message, "ApplyFilter", "Between is database function and not supported by a DataView, a re-search is required.")
                Else
                    GlobalVars.AddViewError(ex.Message, "ApplyFilter", "If filter fields are not present in view, a re-search is required.")
                End If
            End Try

            'datasources for pivot grid or detail grid
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

            DataBindInstantGroupAndSumToDataGrid()

            ' The detail grid and instant grouping are already bound; the pivot source is again
            ' the summary table or the detail table depending on SummaryPivotTable.
            If view.SummaryOnlyView = False Then
                If view.SummaryPivotTable Then
                    pvtDetails.DataSource = GlobalVars.dtSummaryFiltered
                Else
                    pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                End If
                FinishFormatingPivot(view)
            Else
                If view.SummaryPivotTable Then
                    pvtDetails.DataSource = GlobalVars.dtSummaryFiltered
                Else
                    pvtDetails.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                End If
                FinishFormatingPivot(view)
            End If

        Catch ex As Exception
            ' On failure, the UI returns to its idle state: the buttons and menus are re-enabled,
            ' and the progress bar and both timers are stopped.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying Filter/Group. " & ex.Message, False, "", "Error", 3154, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Never
            ResetToolStripMenuItem.Enabled = True
            tmrVDM.Enabled = False
            ProgressBar1.Visibility = BarItemVisibility.Never

            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)

            tmrSearch.Stop()
        End Try
    End Sub

End Class
#Enable Warning DX0001
