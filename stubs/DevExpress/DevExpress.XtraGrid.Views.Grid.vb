' Stands in for DevExpress XtraGrid.Views.Grid (and its ViewInfo): the table view with grouping, cell selection and hit tests.
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class GridView
        Inherits ColumnView

        Public ReadOnly Property OptionsView As New GridOptionsView() With {.Changed = AddressOf AutoFilterRowChanged}
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization()
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu()
        Public ReadOnly Property OptionsLayout As New GridOptionsLayout()
        Public ReadOnly Property OptionsFind As New GridOptionsFind()
        Public ReadOnly Property GroupSummary As New List(Of Object)()
        Public ReadOnly Property Appearance As New GridViewAppearances()
        Public Property HorzScrollVisibility As ScrollVisibility
        Public Property VertScrollVisibility As ScrollVisibility
        Public Property RowHeight As Integer = -1
        Public Property Images As Object
        Private _findText As String = ""
        Private ReadOnly _cells As New List(Of GridCell)()

        Public Event RowCellClick As RowCellClickEventHandler

        Public Sub New()
        End Sub

        Public Sub New(grid As GridControl)
            GridControl = grid
        End Sub

        Public ReadOnly Property GroupCount As Integer
            Get
                Return SortInfo.GroupCount
            End Get
        End Property

        Public ReadOnly Property GroupedColumns As List(Of GridColumn)
            Get
                Return Columns.Where(Function(c) c.GroupIndex >= 0).OrderBy(Function(c) c.GroupIndex).ToList()
            End Get
        End Property

        Public Sub ClearGrouping()
            BeginUpdate()
            For Each c In Columns
                If c.GroupIndex >= 0 Then c.GroupIndex = -1
            Next
            EndUpdate()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, where this expands every group row.
        ''' </summary>
        Public Sub ExpandAllGroups()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, where this collapses every group row.
        ''' </summary>
        Public Sub CollapseAllGroups()
        End Sub

        ' Sizes the shown columns to their captions and cells.
        Public Sub BestFitColumns()
            For Each c In VisibleColumnsInOrder()
                c.BestFit()
            Next
        End Sub

        ''' <summary>
        ''' Ignores its argument and does nothing in this stub, unlike DevExpress, which sizes the
        ''' columns to their contents.
        ''' </summary>
        Public Sub BestFitColumns(applyToAll As Boolean)
        End Sub

        ' Selected cells: those selected one by one, else every visible cell of the selected rows.
        Public Function GetSelectedCells() As GridCell()
            If _cells.Count > 0 Then Return _cells.ToArray()
            Dim cols = VisibleColumnsInOrder()
            Return GetSelectedRows().SelectMany(Function(h) cols.Select(Function(c) New GridCell(h, c))).ToArray()
        End Function

        Public Function GetSelectedCells(rowHandle As Integer) As GridColumn()
            Return GetSelectedCells().Where(Function(c) c.RowHandle = rowHandle).Select(Function(c) c.Column).ToArray()
        End Function

        Public Sub SelectCell(rowHandle As Integer, column As GridColumn)
            _cells.Add(New GridCell(rowHandle, column))
        End Sub

        Public Sub UnselectCell(rowHandle As Integer, column As GridColumn)
            _cells.RemoveAll(Function(c) c.RowHandle = rowHandle AndAlso c.Column Is column)
        End Sub

        Friend Overrides Function CalcHitInfoCore(pt As Point) As DevExpress.XtraGrid.Views.Base.ViewInfo.BaseHitInfo
            Return CalcGridHitInfo(pt)
        End Function

        Public Shadows Function CalcHitInfo(pt As Point) As ViewInfo.GridHitInfo
            Return CalcGridHitInfo(pt)
        End Function

        Public Shadows Function CalcHitInfo(x As Integer, y As Integer) As ViewInfo.GridHitInfo
            Return CalcGridHitInfo(New Point(x, y))
        End Function

        Private Function CalcGridHitInfo(pt As Point) As ViewInfo.GridHitInfo
            Dim info As New ViewInfo.GridHitInfo()
            If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then
                Dim t = GridControl.Table
                Dim p = t.PointToClient(GridControl.PointToScreen(pt))
                Dim h = t.HitTest(p.X, p.Y)
                info.RowHandle = If(h.RowIndex >= 0, h.RowIndex, DevExpress.XtraGrid.GridControl.InvalidRowHandle)
                If h.ColumnIndex >= 0 AndAlso h.ColumnIndex < t.Columns.Count Then info.Column = Columns.ColumnByFieldName(t.Columns(h.ColumnIndex).Name)
                info.InRow = h.RowIndex >= 0
                info.InRowCell = h.Type = DataGridViewHitTestType.Cell
                info.InColumn = h.Type = DataGridViewHitTestType.ColumnHeader
                info.InColumnPanel = info.InColumn
            End If
            Return info
        End Function

        Friend Sub RaiseRowCellClick(rowHandle As Integer, columnIndex As Integer, button As MouseButtons, clicks As Integer, x As Integer, y As Integer)
            Dim col As GridColumn = Nothing
            If columnIndex >= 0 AndAlso columnIndex < GridControl.Table.Columns.Count Then col = Columns.ColumnByFieldName(GridControl.Table.Columns(columnIndex).Name)
            RaiseEvent RowCellClick(Me, New RowCellClickEventArgs(New MouseEventArgs(button, clicks, x, y, 0), rowHandle, col))
        End Sub

        Public Sub MakeRowVisible(rowHandle As Integer)
            If GridControl IsNot Nothing AndAlso rowHandle >= 0 AndAlso rowHandle < GridControl.Table.Rows.Count Then
                GridControl.Table.FirstDisplayedScrollingRowIndex = rowHandle
            End If
        End Sub

        ''' <summary>
        ''' The invalidate argument is ignored in this stub; only the scroll to the row is done.
        ''' </summary>
        Public Sub MakeRowVisible(rowHandle As Integer, invalidate As Boolean)
            MakeRowVisible(rowHandle)
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, which opens the in-place editor in the
        ''' focused cell.
        ''' </summary>
        Public Sub ShowEditor()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, which saves and closes the active in-place
        ''' editor.
        ''' </summary>
        Public Sub CloseEditor()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, which closes the active in-place editor
        ''' without saving its value.
        ''' </summary>
        Public Sub HideEditor()
        End Sub

        ''' <summary>
        ''' Always True in this stub, with nothing saved or validated, while DevExpress returns
        ''' False when the editor's value fails validation.
        ''' </summary>
        Public Function PostEditor() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Always True in this stub, with nothing saved or validated, while DevExpress saves the
        ''' focused row and returns False when it fails validation.
        ''' </summary>
        Public Function UpdateCurrentRow() As Boolean
            Return True
        End Function

        ' The view's filter criteria in a modal editor opened on the column (its field begins an empty filter); OK sets what was typed, Cancel nothing. Criteria that don't parse are refused with a message.
        Public Sub ShowFilterEditor(column As GridColumn)
            ' In this stub a single text box for the criteria string takes the place of the
            ' DevExpress filter editor dialog and its condition tree.
            Using f As New Form() With {.Text = "Filter Editor", .Width = 480, .Height = 140, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim box As New TextBox() With {.Name = "Criteria", .Dock = DockStyle.Top, .Text = If(ActiveFilterString = "" AndAlso column IsNot Nothing, "[" & column.FieldName & "] ", ActiveFilterString)}
                Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
                buttons.Controls.AddRange({cancel, ok})
                f.Controls.AddRange({box, buttons})
                f.AcceptButton = ok : f.CancelButton = cancel
                AddHandler f.FormClosing, Sub(s, e)
                                              If f.DialogResult <> DialogResult.OK Then Return
                                              Try
                                                  DevExpress.Data.Filtering.CriteriaOperator.Parse(box.Text)
                                              Catch ex As Exception
                                                  MessageBox.Show(f, ex.Message, "Filter Editor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                  e.Cancel = True
                                              End Try
                                          End Sub
                AddHandler f.Shown, Sub() box.Select(box.TextLength, 0)
                If f.ShowDialog(If(GridControl Is Nothing, Nothing, GridControl.FindForm())) = DialogResult.OK Then ActiveFilterString = box.Text.Trim()
            End Using
        End Sub

        Private _customization As Form

        ' The view's columns in a small window beside the grid: a ticked column is shown, an unticked one hidden.
        Public Sub ColumnsCustomization()
            ' In this stub a ticked list takes the place of the DevExpress Customization Form,
            ' where hidden columns are dragged back into the header.
            DestroyCustomization()
            Dim list As New CheckedListBox() With {.Name = "Columns", .Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
            For Each c In Columns
                list.Items.Add(c, c.Visible)
            Next
            AddHandler list.ItemCheck, Sub(s, e) DirectCast(list.Items(e.Index), GridColumn).Visible = (e.NewValue = CheckState.Checked)
            _customization = New Form() With {.Text = "Customization", .Width = 200, .Height = 260, .FormBorderStyle = FormBorderStyle.SizableToolWindow, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual}
            If GridControl IsNot Nothing Then _customization.Location = GridControl.PointToScreen(New Point(Math.Max(0, GridControl.Width - 200), 0))
            _customization.Controls.Add(list)
            _customization.Show(If(GridControl Is Nothing, Nothing, GridControl.FindForm()))
        End Sub

        Public Sub DestroyCustomization()
            If _customization IsNot Nothing Then _customization.Close()
            _customization = Nothing
        End Sub

        ' The find box stands above the grid while shown (GridControl.ShowFilterBoxes); its text keeps the rows in which a shown cell contains it.
        Friend Property FindPanelVisible As Boolean

        Public Property FindFilterText As String
            Get
                Return _findText
            End Get
            Set(value As String)
                _findText = If(value, "")
                Resort()
            End Set
        End Property

        Public Sub HideFindPanel()
            FindPanelVisible = False
            FindFilterText = ""
        End Sub

        Public Sub ShowFindPanel()
            FindPanelVisible = True
            RefreshData()
        End Sub

        Public Sub ApplyFindFilter(text As String)
            FindFilterText = If(text, "")
        End Sub

        ' The auto filter row's texts by field name: each keeps the rows whose cell in that column contains it.
        Friend ReadOnly AutoFilterTexts As New Dictionary(Of String, String)()

        Friend Sub SetAutoFilterText(fieldName As String, text As String)
            If text = "" Then AutoFilterTexts.Remove(fieldName) Else AutoFilterTexts(fieldName) = text
            Resort()
        End Sub

        ' Hiding the auto filter row drops its filters.
        Private Sub AutoFilterRowChanged()
            If Not OptionsView.ShowAutoFilterRow Then AutoFilterTexts.Clear()
            Resort()
        End Sub

        Public Overrides Sub ClearColumnsFilter()
            AutoFilterTexts.Clear()
            MyBase.ClearColumnsFilter()
        End Sub

        Friend Overrides Function FitRows(src As IList, idx As List(Of Integer)) As List(Of Integer)
            If FindFilterText <> "" Then
                Dim cols = VisibleColumnsInOrder()
                idx = idx.Where(Function(i) cols.Any(Function(c) Has(src(i), c, FindFilterText))).ToList()
            End If
            For Each f In AutoFilterTexts.ToList()
                Dim col = Columns.ColumnByFieldName(f.Key)
                If col IsNot Nothing Then idx = idx.Where(Function(i) Has(src(i), col, f.Value)).ToList()
            Next
            Return idx
        End Function

        ' The row's cell as shown holds the text, in any letter case.
        Private Function Has(row As Object, col As GridColumn, text As String) As Boolean
            Dim v = CellValue(row, col.FieldName)
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso col.FormatValue(v).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0
        End Function
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property Row As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property EvenRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property OddRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property SelectedRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FocusedRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FocusedCell As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property HeaderPanel As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FooterPanel As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property GroupRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property GroupPanel As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property Empty As New DevExpress.Utils.AppearanceObject()
    End Class

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowFooter As Boolean
        Public Property ColumnAutoWidth As Boolean = True
        Public Property GroupFooterShowMode As GroupFooterShowMode
        Public Property ShowGroupedColumns As Boolean
        Public Property ShowHorizontalLines As Object
        Public Property ShowVerticalLines As Object
        Public Property ShowIndicator As Boolean = True
        Private _autoFilterRow As Boolean
        Friend Changed As Action

        Public Property ShowAutoFilterRow As Boolean
            Get
                Return _autoFilterRow
            End Get
            Set(value As Boolean)
                _autoFilterRow = value
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property
        Public Property ShowColumnHeaders As Boolean = True
        Public Property RowAutoHeight As Boolean
        Public Property EnableAppearanceEvenRow As Boolean
        Public Property EnableAppearanceOddRow As Boolean
        Public Property ShowDetailButtons As Boolean = True
        Public Property ShowViewCaption As Boolean
        Public Property AllowCellMerge As Boolean
        Public Property ColumnHeaderAutoHeight As Object
        Public Property BestFitMaxRowCount As Integer = -1
        Public Property ShowPreviewRowLines As Object
    End Class

    Public Class GridOptionsBehavior
        Public Property Editable As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AllowAddRows As Object
        Public Property AllowDeleteRows As Object
        Public Property AutoPopulateColumns As Boolean = True
        Public Property AllowIncrementalSearch As Boolean
        Public Property AutoExpandAllGroups As Boolean
        Public Property AlignGroupSummaryInGroupRow As Object
        Public Property EditorShowMode As Object
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowSort As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
        Public Property AllowRowSizing As Boolean
    End Class

    Public Class GridOptionsMenu
        Public Property EnableColumnMenu As Boolean = True
        Public Property EnableGroupPanelMenu As Boolean = True
        Public Property EnableFooterMenu As Boolean = True
        Public Property ShowConditionalFormattingItem As Boolean
        Public Property ShowGroupSummaryEditorItem As Boolean
        Public Property ShowAddNewSummaryItem As Object
        Public Property ShowAutoFilterRowItem As Boolean = True
    End Class

    Public Class GridOptionsLayout
        Public Property StoreAppearance As Boolean
        Public Property StoreAllOptions As Boolean
        Public Property StoreDataSettings As Boolean = True
        Public Property StoreVisualOptions As Boolean = True
    End Class

    Public Class GridOptionsFind
        Public Property AlwaysVisible As Boolean
        Public Property AllowFindPanel As Boolean = True
        Public Property FindNullPrompt As String = ""
        Public Property ShowFindButton As Boolean = True
        Public Property ShowClearButton As Boolean = True
    End Class

    Public Enum GroupFooterShowMode
        Hidden
        VisibleIfExpanded
        VisibleAlways
    End Enum

    Public Enum GridMultiSelectMode
        RowSelect
        CellSelect
        CheckBoxRowSelect
    End Enum

    Public Delegate Sub RowCellClickEventHandler(sender As Object, e As RowCellClickEventArgs)

    Public Class RowCellClickEventArgs
        Inherits MouseEventArgs
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn

        Public Sub New(e As MouseEventArgs, rowHandle As Integer, column As GridColumn)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            Me.RowHandle = rowHandle
            Me.Column = column
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Public Class GridHitInfo
        Inherits DevExpress.XtraGrid.Views.Base.ViewInfo.BaseHitInfo
        Public Property RowHandle As Integer = DevExpress.XtraGrid.GridControl.InvalidRowHandle
        Public Property Column As GridColumn
        Public Property InRow As Boolean
        Public Property InRowCell As Boolean
        Public Property InColumn As Boolean
        Public Property InColumnPanel As Boolean
        ''' <summary>
        ''' Never set to True in this stub, because its hit test does not look for group rows.
        ''' </summary>
        Public Property InGroupRow As Boolean
    End Class

End Namespace
