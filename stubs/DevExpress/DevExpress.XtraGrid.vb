' Stands in for DevExpress XtraGrid: GridControl is a DataGridView showing its main view's rows.
Imports System.ComponentModel
Imports DevExpress.XtraGrid.Views.Base

Namespace DevExpress.XtraGrid

    Public Class GridControl
        Inherits DataGridView
        Implements ISupportInitialize

        Public Const InvalidRowHandle As Integer = Integer.MinValue
        Public Const NewItemRowHandle As Integer = Integer.MinValue + 1
        Public Const AutoFilterRowHandle As Integer = Integer.MinValue + 2
        Private _mainView As BaseView
        Private _dataSource As Object
        Private _dataMember As String = ""
        Private _filling As Boolean
        Private _shown As New List(Of DevExpress.XtraGrid.Columns.GridColumn)()
        ' Set once the grid is initialized (its handle made or ForceInitialize called), when the real grid makes its view's columns from the data source.
        Friend Initialized As Boolean
        Friend ReadOnly Property Table As DataGridView
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ViewCollection As New ViewRepositoryCollection()

        Public Sub New()
            AllowUserToAddRows = False
            Me.AllowUserToDeleteRows = False
            Me.RowHeadersVisible = False
            Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Me.AutoGenerateColumns = False
            VirtualMode = True
            AddHandler Me.CellValueNeeded, AddressOf TableCellValueNeeded
            AddHandler Me.CellValuePushed, AddressOf TableCellValuePushed
            AddHandler Me.CurrentCellChanged, AddressOf TableCurrentChanged
            AddHandler Me.SelectionChanged, AddressOf TableSelectionChanged
            AddHandler Me.CellMouseClick, AddressOf TableCellClick
        End Sub

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(value As BaseView)
                _mainView = value
                If value IsNot Nothing Then
                    value.GridControl = Me
                    If Not ViewCollection.Contains(value) Then ViewCollection.Add(value)
                    If _dataSource IsNot Nothing AndAlso TypeOf value Is ColumnView Then DirectCast(value, ColumnView).OnDataSourceChanged()
                End If
                RefreshGrid()
            End Set
        End Property

        Public ReadOnly Property FocusedView As BaseView
            Get
                Return _mainView
            End Get
        End Property

        Public Shadows Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Dim cv = TryCast(_mainView, ColumnView)
                If cv IsNot Nothing Then cv.OnDataSourceChanged()
                RefreshGrid()
            End Set
        End Property

        Public Shadows Property DataMember As String
            Get
                Return _dataMember
            End Get
            Set(value As String)
                _dataMember = If(value, "")
                RefreshGrid()
            End Set
        End Property

        Public Property RepositoryItems As New List(Of Object)()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            RefreshGrid()
        End Sub

        Public Sub ForceInitialize()
            Initialize()
            RefreshGrid()
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            Initialize()
            MyBase.OnHandleCreated(e)
        End Sub

        ' The main view's columns made from the data source before now stay as the grid's own.
        Private Sub Initialize()
            Initialized = True
            Dim cv = TryCast(_mainView, ColumnView)
            If cv IsNot Nothing Then cv.AutoColumns = False
        End Sub

        ''' Opens the print preview window with the main view's rows.
        Public Sub ShowRibbonPrintPreview()
            Dim cv = TryCast(_mainView, ColumnView)
            If cv Is Nothing Then Return
            Dim link As New DevExpress.XtraPrinting.PrintableComponentLink() With {.Component = cv.ViewTable()}
            link.ShowRibbonPreviewDialog()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, which opens a print preview of the grid.
        ''' </summary>
        Public Sub ShowPrintPreview()
        End Sub

        ' Shows the main view's visible columns and rows, in the view's order.
        Friend Sub RefreshGrid()
            Dim cv = TryCast(_mainView, ColumnView)
            If cv Is Nothing OrElse cv.UpdateLocked Then Return
            Dim list = TryCast(cv.SourceList(), IBindingList)
            If list IsNot _boundList Then
                If _boundList IsNot Nothing Then RemoveHandler _boundList.ListChanged, AddressOf SourceListChanged
                _boundList = list
                If list IsNot Nothing Then AddHandler list.ListChanged, AddressOf SourceListChanged
            End If
            _filling = True
            Try
                RowCount = 0
                Me.Columns.Clear()
                _shown = cv.VisibleColumnsInOrder()
                Dim gv = TryCast(cv, Views.Grid.GridView)
                For Each c In _shown
                    ' A cell takes typing where the view and its column are editable (a check box column is ticked by its click, an unbound one shows its expression).
                    Dim editable = gv IsNot Nothing AndAlso gv.OptionsBehavior.Editable AndAlso Not gv.OptionsBehavior.ReadOnly AndAlso c.OptionsColumn.AllowEdit AndAlso Not c.OptionsColumn.ReadOnly AndAlso c.UnboundType = DevExpress.Data.UnboundColumnType.Bound AndAlso Not TypeOf c.ColumnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
                    ' Because every column is NotSortable, clicking a header never sorts in this
                    ' stub, whatever OptionsCustomization.AllowSort says; in DevExpress a header
                    ' click sorts the column.
                    Dim tc As New DataGridViewTextBoxColumn() With {.HeaderText = c.GetCaption(), .Name = c.FieldName, .SortMode = DataGridViewColumnSortMode.NotSortable, .ReadOnly = Not editable}
                    If c.Width > 0 Then tc.Width = c.Width
                    Me.Columns.Add(tc)
                Next
                If _shown.Count > 0 Then RowCount = cv.RowCount
                If cv.FocusedRowHandle >= 0 AndAlso cv.FocusedRowHandle < Me.Rows.Count AndAlso _shown.Count > 0 Then
                    ' The current cell stands in the view's focused column (the first when none is shown), and the view is told so.
                    Dim ci = Math.Max(0, _shown.IndexOf(cv.FocusedColumn))
                    Me.CurrentCell = Me.Rows(cv.FocusedRowHandle).Cells(ci)
                    cv.FocusedColumn = _shown(ci)
                End If
                Me.ClearSelection()
                For Each h In cv.SelectedHandles
                    If h >= 0 AndAlso h < Me.Rows.Count Then Me.Rows(h).Selected = True
                Next
                ShowFilterBoxes(TryCast(cv, Views.Grid.GridView))
            Finally
                _filling = False
            End Try
        End Sub

        ' Rows added to, removed from or reset in the bound list show at once, or once after a run of changes where the grid has a window.
        Private _boundList As IBindingList
        Private _rowsPending As Boolean

        Private Sub SourceListChanged(sender As Object, e As ListChangedEventArgs)
            If _rowsPending OrElse IsDisposed OrElse e.ListChangedType = ListChangedType.ItemChanged Then Return
            If Not IsHandleCreated Then
                RowsChanged()
            Else
                _rowsPending = True
                BeginInvoke(New MethodInvoker(AddressOf RowsChanged))
            End If
        End Sub

        Private Sub RowsChanged()
            _rowsPending = False
            Dim cv = TryCast(_mainView, ColumnView)
            If cv IsNot Nothing Then cv.OnDataSourceChanged()
            RefreshGrid()
        End Sub

        ' The main grid view's find box and auto filter row (a box over each shown column) stand above the grid while the view shows them; what is typed filters the view.
        Private _findBox As TextBox
        Private _filterRow As Panel

        Private Sub ShowFilterBoxes(gv As Views.Grid.GridView)
            Dim find = gv IsNot Nothing AndAlso (gv.FindPanelVisible OrElse gv.OptionsFind.AlwaysVisible), autoFilter = gv IsNot Nothing AndAlso gv.OptionsView.ShowAutoFilterRow
            If Parent Is Nothing OrElse (_findBox Is Nothing AndAlso Not find AndAlso Not autoFilter) Then Return
            If _findBox Is Nothing Then
                ' In a table layout's cell the grid and its boxes share one panel in that cell, so the boxes stand above the grid.
                Dim table = TryCast(Parent, TableLayoutPanel)
                If table IsNot Nothing Then
                    Dim cell = table.GetCellPosition(Me), host As New Panel() With {.Dock = Dock, .Margin = Margin}
                    table.Controls.Remove(Me)
                    host.Controls.Add(Me)
                    table.Controls.Add(host, cell.Column, cell.Row)
                End If
                _filterRow = New Panel() With {.Dock = DockStyle.Top, .Height = New TextBox().Height}
                _findBox = New TextBox() With {.Dock = DockStyle.Top}
                Parent.Controls.Add(_filterRow)
                Parent.Controls.SetChildIndex(_filterRow, Parent.Controls.GetChildIndex(Me) + 1)
                Parent.Controls.Add(_findBox)
                Parent.Controls.SetChildIndex(_findBox, Parent.Controls.GetChildIndex(_filterRow) + 1)
                AddHandler _findBox.TextChanged, Sub() If Not _filling AndAlso TypeOf _mainView Is Views.Grid.GridView Then DirectCast(_mainView, Views.Grid.GridView).FindFilterText = _findBox.Text
                AddHandler ColumnWidthChanged, Sub() PlaceFilterBoxes()
                AddHandler Scroll, Sub() PlaceFilterBoxes()
            End If
            _findBox.Visible = find
            If find AndAlso _findBox.Text <> gv.FindFilterText Then _findBox.Text = gv.FindFilterText
            _filterRow.Visible = autoFilter
            If Not autoFilter Then Return
            Dim fields = _shown.Select(Function(c) c.FieldName).ToList()
            If Not _filterRow.Controls.Cast(Of Control)().Select(Function(b) CStr(b.Tag)).SequenceEqual(fields) Then
                For Each b In _filterRow.Controls.Cast(Of Control)().ToList()
                    b.Dispose()
                Next
                For Each f In fields
                    Dim box As New TextBox() With {.Tag = f}
                    AddHandler box.TextChanged, Sub() If Not _filling AndAlso TypeOf _mainView Is Views.Grid.GridView Then DirectCast(_mainView, Views.Grid.GridView).SetAutoFilterText(CStr(box.Tag), box.Text)
                    _filterRow.Controls.Add(box)
                Next
            End If
            For Each box As Control In _filterRow.Controls
                Dim text As String = ""
                gv.AutoFilterTexts.TryGetValue(CStr(box.Tag), text)
                If box.Text <> text Then box.Text = text
            Next
            PlaceFilterBoxes()
        End Sub

        ' Each box of the auto filter row stands over its column.
        Private Sub PlaceFilterBoxes()
            If _filterRow Is Nothing OrElse _filterRow.Controls.Count <> Me.Columns.Count Then Return
            Dim x = If(RowHeadersVisible, RowHeadersWidth, 0) - HorizontalScrollingOffset
            For i = 0 To Me.Columns.Count - 1
                _filterRow.Controls(i).SetBounds(x, 0, Me.Columns(i).Width, _filterRow.Height)
                x += Me.Columns(i).Width
            Next
        End Sub

        ' Cells are read from the view when shown.
        Private Sub TableCellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim cv = TryCast(_mainView, ColumnView)
            If cv Is Nothing OrElse e.ColumnIndex >= _shown.Count Then Return
            e.Value = cv.GetRowCellDisplayText(e.RowIndex, _shown(e.ColumnIndex))
        End Sub

        ' What is typed in a cell goes into its row's field.
        Private Sub TableCellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim cv = TryCast(_mainView, ColumnView)
            If cv Is Nothing OrElse e.ColumnIndex >= _shown.Count Then Return
            Dim item = cv.GetRow(e.RowIndex), field = _shown(e.ColumnIndex).FieldName
            Dim drv = TryCast(item, DataRowView)
            If drv IsNot Nothing Then
                drv(field) = If(e.Value, DBNull.Value)
            ElseIf item IsNot Nothing Then
                TypeDescriptor.GetProperties(item).Find(field, True)?.SetValue(item, e.Value)
            End If
        End Sub

        Private Sub TableCurrentChanged(sender As Object, e As EventArgs)
            If _filling OrElse Me.CurrentCell Is Nothing Then Return
            Dim cv = TryCast(_mainView, ColumnView)
            If cv IsNot Nothing Then cv.FocusedRowHandle = Me.CurrentCell.RowIndex
            If cv IsNot Nothing AndAlso Me.CurrentCell.ColumnIndex < _shown.Count Then cv.FocusedColumn = _shown(Me.CurrentCell.ColumnIndex)
        End Sub

        Private Sub TableSelectionChanged(sender As Object, e As EventArgs)
            If _filling Then Return
            Dim cv = TryCast(_mainView, ColumnView)
            If cv Is Nothing Then Return
            cv.SelectedHandles.Clear()
            For Each r As DataGridViewRow In Me.SelectedRows
                cv.SelectedHandles.Add(r.Index)
            Next
        End Sub

        Private Sub TableCellClick(sender As Object, e As DataGridViewCellMouseEventArgs)
            Dim gv = TryCast(_mainView, Views.Grid.GridView)
            If gv IsNot Nothing AndAlso e.RowIndex >= 0 Then gv.RaiseRowCellClick(e.RowIndex, e.ColumnIndex, e.Button, e.Clicks, e.X, e.Y)
            ' A click on a check box column's cell ticks or clears it where the view and the column are editable.
            Dim col = If(gv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= _shown.Count, Nothing, _shown(e.ColumnIndex))
            Dim check = TryCast(col?.ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit)
            If check Is Nothing OrElse e.Button <> MouseButtons.Left OrElse Not gv.OptionsBehavior.Editable OrElse gv.OptionsBehavior.ReadOnly OrElse Not col.OptionsColumn.AllowEdit OrElse col.OptionsColumn.ReadOnly Then Return
            gv.SetRowCellValue(e.RowIndex, col, If(Equals(gv.GetRowCellValue(e.RowIndex, col), check.ValueChecked), check.ValueUnchecked, check.ValueChecked))
            check.RaiseEditValueChanged(check, EventArgs.Empty)
        End Sub
    End Class

    Public Class ViewRepositoryCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseView)

        ' A view is held once: the designer code sets a grid's main view (which adds it) and then adds it again.
        Protected Overrides Sub InsertItem(index As Integer, item As BaseView)
            If Not Contains(item) Then MyBase.InsertItem(index, item)
        End Sub

        Public Sub AddRange(views As BaseView())
            For Each v In views
                Add(v)
            Next
        End Sub
    End Class

    Public Enum ColumnFilterMode
        [Default]
        Value
        DisplayText
    End Enum

End Namespace
