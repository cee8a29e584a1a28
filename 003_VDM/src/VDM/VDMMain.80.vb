' Handlers for a value-picking panel, drag-and-drop reordering of the view parameter list, and
' some ribbon and nav bar housekeeping. The picker buttons find their list box, grid and text box
' by control name in the button's own parent container. The parameter list works with the view
' returned by CurrentViewEditor.ReturnView(). A drag starts in MouseMove, which passes the item
' index as text. DragOver and DragDrop read that index back, and DragDrop writes each parameter's
' Order from its list position. Option Compare Text makes the `=` string comparisons here
' case-insensitive.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnClearParameters_Click(sender As Object, e As EventArgs)
        ' sender is late-bound, so the button must share a parent with a control named
        ' lstSelectedValues; if there is none, list is Nothing and Clear throws, because this
        ' handler has no Try.
        Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
        list.Items.Clear()
    End Sub

    ''' <summary>
    ''' Copies the first column of every grid row into the selected-values list, with no duplicate
    ''' check. It selects all rows, keeps the data rows, and adds each row's first cell. Any failure
    ''' is swallowed silently.
    ''' </summary>
    Private Sub BtnAddAll_Click(sender As Object, e As EventArgs)
        Try
            Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
            Dim grid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("gridAvailableValues")
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            ' The selection is used as the list of rows to walk, so every row is selected first
            ' and the selection is cleared at the end.
            view.SelectAll()
            Dim rows As New ArrayList
            For i As Integer = 0 To view.SelectedRowsCount - 1
                ' Negative row handles are not data rows, so GetDataRow is skipped for them.
                If Not (view.GetSelectedRows()(i) < 0) Then
                    rows.Add(view.GetDataRow(view.GetSelectedRows()(i)))
                End If
            Next
            Try
                view.BeginUpdate()
                For i As Integer = 0 To rows.Count - 1
                    Dim row As DataRow = CType(rows(i), DataRow)
                    list.Items.Add(row(0))
                Next
            Finally
                ' EndUpdate runs in Finally so the view resumes painting even if adding an item
                ' throws.
                view.EndUpdate()
            End Try
            view.ClearSelection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as BtnAddAll_Click: every grid row's first-column value is appended, duplicates
    ''' included.
    ''' </summary>
    Private Sub BtnAddAllValues_Click(sender As Object, e As EventArgs)
        Try
            Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
            Dim grid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("gridAvailableValues")
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            view.SelectAll()
            Dim rows As New ArrayList
            For i As Integer = 0 To view.SelectedRowsCount - 1
                If Not (view.GetSelectedRows()(i) < 0) Then
                    rows.Add(view.GetDataRow(view.GetSelectedRows()(i)))
                End If
            Next
            Try
                view.BeginUpdate()
                For i As Integer = 0 To rows.Count - 1
                    Dim row As DataRow = CType(rows(i), DataRow)
                    list.Items.Add(row(0))
                Next
            Finally
                view.EndUpdate()
            End Try
            view.ClearSelection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first column of the first selected grid row, unless the list already holds it. It
    ''' then moves the selection down one row, so repeated clicks walk the grid. For example, with
    ''' row handle 3 selected, its value is added and row 4 becomes focused and selected. With no
    ''' selection, First() throws and the catch ignores it.
    ''' </summary>
    Private Sub BtnAddSelected_Click(sender As Object, e As EventArgs)
        Try
            Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
            Dim grid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("gridAvailableValues")
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim value As String = CStr(view.GetRowCellValue(view.GetSelectedRows().First(), view.Columns(0)))
            Dim nextRow As Integer = view.GetSelectedRows()(0) + 1
            If list.Items.Contains(value) Then
            Else
                list.Items.Add(value)
            End If
            view.ClearSelection()
            view.FocusedRowHandle = nextRow
            view.SelectRow(nextRow)
            ' Selects the last list entry: the value just added, or the previous last entry when
            ' the value was already present.
            list.SelectedIndex = list.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as BtnAddSelected_Click: add the first selected row's first-column value if it is
    ''' new, then advance to the next row.
    ''' </summary>
    Private Sub BtnAddSelectedValue_Click(sender As Object, e As EventArgs)
        Try
            Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
            Dim grid As DevExpress.XtraGrid.GridControl = sender.Parent.Controls("gridAvailableValues")
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(grid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim value As String = CStr(view.GetRowCellValue(view.GetSelectedRows().First(), view.Columns(0)))
            Dim nextRow As Integer = view.GetSelectedRows()(0) + 1
            If list.Items.Contains(value) Then
            Else
                list.Items.Add(value)
            End If
            view.ClearSelection()
            view.FocusedRowHandle = nextRow
            view.SelectRow(nextRow)
            list.SelectedIndex = list.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the typed text only when it is non-empty and not already listed. The box is cleared
    ''' after a successful add, and focus returns to it either way.
    ''' </summary>
    Private Sub BtnAddText_Click(sender As Object, e As EventArgs)
        Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
        Dim textValue As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("txtNewValue")
        If list.Items.Contains(textValue.Text) Or textValue.Text = "" Then
            textValue.Focus()
        Else
            list.Items.Add(textValue.Text)
            textValue.Text = ""
            textValue.Focus()
        End If
    End Sub

    Private Sub BtnRemoveSelected_Click(sender As Object, e As EventArgs)
        Dim list As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("lstSelectedValues")
        ' Walks the selected items from the end, so the remaining indexes stay valid if the
        ' selection shrinks as items are removed.
        For i As Integer = list.SelectedItems.Count - 1 To 0 Step -1
            list.Items.Remove(list.SelectedItems.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' Completes a drag started in MouseMove. The item at the dragged index is removed and
    ''' reinserted at the drop index. Then each parameter's Order is renumbered from list positions.
    ''' Example: items [A,B,C] and A dragged onto C; removing A gives [B,C], inserting at 2 gives
    ''' [B,C,A], so B=1, C=2, A=3.
    ''' </summary>
    Private Sub ViewParameterListbox_DragDrop(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragDrop
        Try
            Dim view As ViewInfo = CurrentViewEditor.ReturnView()
            If e.Data.GetDataPresent(DataFormats.Text) Then
                ' The payload is the index string that MouseMove passed to DoDragDrop.
                Dim sourceIndex As Integer = CInt(e.Data.GetData(DataFormats.Text))
                Dim targetIndex As Integer = ViewParameterListbox.IndexFromPoint(ViewParameterListbox.PointToClient(New Point(e.X, e.Y)))
                Dim item As Object
                ' IndexFromPoint gives -1 when the drop is not over an item; nothing moves, but
                ' the Order values are still rewritten.
                If Not targetIndex = -1 Then
                    item = ViewParameterListbox.Items(sourceIndex)
                    ViewParameterListbox.Items.Remove(item)
                    ViewParameterListbox.Items.Insert(targetIndex, item)
                    ViewParameterListbox.SetSelected(targetIndex, True)
                End If
                For itemIndex As Integer = 0 To ViewParameterListbox.Items.Count - 1
                    For parameterIndex As Integer = 0 To view.Parameters.Count - 1
                        Dim parameter As ViewParameter = view.Parameters(parameterIndex)
                        ' Parameters are matched by name with ViewInfo.PrimaryName removed, since
                        ' that stripped form is what the list shows. A parameter with no matching
                        ' item keeps its old Order.
                        If ViewParameterListbox.Items(itemIndex).ToString() = parameter.Name.Replace(ViewInfo.PrimaryName, "") Then
                            parameter.Order = itemIndex + 1
                            Exit For
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ViewParameterListbox_DragEnter(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the item under the cursor while dragging, to show where the item will be dropped.
    ''' </summary>
    Private Sub ViewParameterListbox_DragOver(sender As Object, e As DragEventArgs) Handles ViewParameterListbox.DragOver
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
                Dim sourceIndex As Integer = CInt(e.Data.GetData(DataFormats.Text))
                Dim targetIndex As Integer = ViewParameterListbox.IndexFromPoint(ViewParameterListbox.PointToClient(New Point(e.X, e.Y)))
                If Not targetIndex = -1 Then
                    ViewParameterListbox.SetSelected(targetIndex, True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' While the left button is held, a move of one pixel or more away from DragStartPoint starts a
    ''' drag of the item under the cursor. Example: start (10,10), cursor (10,11) gives deltaY=1, so
    ''' the drag begins. DoDragDrop blocks until the drop ends, so UpdateParameterOrder runs after
    ''' DragDrop has reordered the list.
    ''' </summary>
    Private Sub ViewParameterListbox_MouseMove(sender As Object, e As MouseEventArgs) Handles ViewParameterListbox.MouseMove
        If e.Button = MouseButtons.Left Then
            Dim deltaX As Integer = e.X - DragStartPoint.X
            Dim deltaY As Integer = e.Y - DragStartPoint.Y
            If Math.Abs(deltaX) >= 1 OrElse Math.Abs(deltaY) >= 1 Then
                Dim index As Integer = ViewParameterListbox.IndexFromPoint(e.Location)
                If Not index = -1 Then
                    ViewParameterListbox.DoDragDrop(index.ToString(), DragDropEffects.Move)
                    UpdateParameterOrder()
                End If
            End If
        End If
    End Sub

    Private Sub DisposeParameterControls()
        ' ToList takes a snapshot because disposing a control removes it from its parent's
        ' Controls collection, which would break enumerating the live collection.
        For Each parameterControl As Control In ParameterScrollableControl.Controls.Cast(Of Control)().ToList()
            parameterControl.Dispose()
            parameterControl = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the parameter editing area for the newly selected list item. The old controls are
    ''' disposed and cleared. The matching parameter, found by name with PrimaryName removed, is
    ''' then shown in ParameterGrid and passed to LoadParameterControls. The loop stops at the first
    ''' match.
    ''' </summary>
    Private Sub ViewParameterListbox_SelectedValueChanged(sender As Object, e As EventArgs) Handles ViewParameterListbox.SelectedValueChanged
        DisposeParameterControls()
        ParameterScrollableControl.Controls.Clear()
        ParameterScrollableControl.Update()
        Dim view As ViewInfo = CurrentViewEditor.ReturnView()
        For parameterIndex As Integer = 0 To view.Parameters.Count - 1
            Dim parameter As ViewParameter = view.Parameters(parameterIndex)
            If parameter.Name.Replace(ViewInfo.PrimaryName, "") = ViewParameterListbox.SelectedItem Then
                ' Assigns Type to itself, which runs the Type setter with the current value before
                ' the parameter reaches the grid.
                parameter.Type = parameter.Type
                ParameterGrid.SelectedObject = parameter
                LoadParameterControls(parameter)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets each nav bar item's font to the regular style by building a new Font from its current
    ''' one. Every branch sets the same style, so the categories item ends up regular whether or not
    ''' CategoriesTable has rows.
    ''' </summary>
    Private Sub UpdateNavBarItemFonts()
        Try
            For i As Integer = 0 To NavBarControlMain.Items.Count - 1
                Dim navItem As DevExpress.XtraNavBar.NavBarItem = NavBarControlMain.Items(i)
                If navItem.Caption = CaptionCategories Then
                    If CategoriesTable.Rows.Count = 0 Then
                        navItem.Appearance.Font = New Font(navItem.Appearance.Font, FontStyle.Regular)
                    Else
                        navItem.Appearance.Font = New Font(navItem.Appearance.Font, FontStyle.Regular)
                    End If
                Else
                    navItem.Appearance.Font = New Font(navItem.Appearance.Font, FontStyle.Regular)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hides each context-specific ribbon control listed below; none is shown again here.
    ''' </summary>
    Private Sub HideToolbarControls()
        chkAdvFiltering.Visible = False
        btnApplyFilterGroup.Visible = False
        btnChartDesigner.Visible = False
        btnResetChart.Visible = False
        btnRefreshGauge.Visible = False
        chkUseAdvancedQuery.Visible = False
        BtnClearVoVLinks.Visible = False
        BtnRebuildVoV.Visible = False
        btnRefreshMap.Visible = False
        btnCheckEmailConfig.Visible = False
        btnAddItems.Visible = False
        DTPLogStartDate.Visible = False
        DTPLogEndDate.Visible = False
        LblLogsTo.Visible = False
        btnAddParameter.Visible = False
        btnRemoveParameter.Visible = False
        btnAddTable.Visible = False
        btnResetTables.Visible = False
        BtnAddVoVView.Visible = False
        CmbVoVViews.Visible = False
        BtnRefreshLogs.Visible = False
        LblDays.Visible = False
        TxtLogDays.Visible = False
        BtnSendToPivotTab.Visible = False
        TxtNullValueText.Visible = False
        LblNullValueText.Visible = False
        BtnCreateGlobalOptions.Visible = False
        BtnCreateServiceOptions.Visible = False
        BtnSendNQL.Visible = False
        BtnListen.Visible = False
        BtnStopListening.Visible = False
        ChkUseNLQQuery.Visible = False
        CmbTransposedDetails.Visible = False
        CmbTransposedSummary.Visible = False
        CmbMultiQuery.Visible = False
    End Sub
End Class
End Namespace
