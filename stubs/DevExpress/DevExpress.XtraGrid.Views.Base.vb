' Stands in for DevExpress XtraGrid.Views.Base: views that read their grid's data source rows back in sorted order.
Imports System.ComponentModel
Imports System.IO
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns

Namespace DevExpress.XtraGrid.Views.Base

    Public Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private _grid As GridControl
        Private _lock As Integer
        Public Property Name As String = ""
        Public Property Tag As Object

        Public Overridable Property GridControl As GridControl
            Get
                Return _grid
            End Get
            Set(value As GridControl)
                _grid = value
            End Set
        End Property

        Friend ReadOnly Property UpdateLocked As Boolean
            Get
                Return _lock > 0
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _lock += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub

        Public Overridable Sub BeginUpdate()
            _lock += 1
        End Sub

        Public Overridable Sub EndUpdate()
            If _lock > 0 Then _lock -= 1
            If _lock = 0 Then RefreshData()
        End Sub

        Public Overridable Sub RefreshData()
            If _grid IsNot Nothing AndAlso _grid.MainView Is Me Then _grid.RefreshGrid()
        End Sub

        ' A bound table is read through its default view, as the view's list of rows.
        Public Overridable ReadOnly Property DataSource As Object
            Get
                Dim ds = If(_grid Is Nothing, Nothing, _grid.DataSource)
                Return If(TypeOf ds Is DataTable, DirectCast(ds, DataTable).DefaultView, ds)
            End Get
        End Property

        Public Overridable ReadOnly Property DataRowCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overridable Sub PopulateColumns()
        End Sub

        ''' <summary>
        ''' Writes nothing to the stream, unlike DevExpress, where a view's layout is saved;
        ''' ColumnView below overrides this.
        ''' </summary>
        Public Overridable Sub SaveLayoutToStream(stream As Stream)
        End Sub

        ''' <summary>
        ''' Reads nothing from the stream, unlike DevExpress, where a saved layout is applied to the
        ''' view; ColumnView below overrides this.
        ''' </summary>
        Public Overridable Sub RestoreLayoutFromStream(stream As Stream)
        End Sub

        ''' <summary>
        ''' The options argument is ignored in this stub, unlike DevExpress, where layout options
        ''' choose which parts of the layout are saved.
        ''' </summary>
        Public Sub SaveLayoutToStream(stream As Stream, options As Object)
            SaveLayoutToStream(stream)
        End Sub

        ''' <summary>
        ''' The options argument is ignored here, unlike DevExpress, where layout options choose
        ''' which parts of the layout are restored.
        ''' </summary>
        Public Sub RestoreLayoutFromStream(stream As Stream, options As Object)
            RestoreLayoutFromStream(stream)
        End Sub

        Public Function CalcHitInfo(pt As Point) As ViewInfo.BaseHitInfo
            Return CalcHitInfoCore(pt)
        End Function

        ''' <summary>
        ''' Always gives an empty hit info whatever the point, unlike DevExpress, which reports the
        ''' view element under that point.
        ''' </summary>
        Friend Overridable Function CalcHitInfoCore(pt As Point) As ViewInfo.BaseHitInfo
            Return New ViewInfo.BaseHitInfo()
        End Function

        Public Function CalcHitInfo(x As Integer, y As Integer) As ViewInfo.BaseHitInfo
            Return CalcHitInfo(New Point(x, y))
        End Function

        Public Sub LayoutChanged()
            RefreshData()
        End Sub

        ''' <summary>
        ''' An empty body in this stub, unlike DevExpress, where the view is marked for repainting.
        ''' </summary>
        Public Sub Invalidate()
        End Sub

        Public Function IsVisible() As Boolean
            Return _grid IsNot Nothing AndAlso _grid.Visible
        End Function
    End Class

    Public Class ColumnView
        Inherits BaseView

        Public ReadOnly Property Columns As GridColumnCollection
        Public ReadOnly Property SortInfo As GridColumnSortInfoCollection
        Public ReadOnly Property ActiveFilter As New ViewFilter()
        Public ReadOnly Property OptionsSelection As New ColumnViewOptionsSelection()
        Public ReadOnly Property OptionsPrint As New ColumnViewOptionsPrint()
        Friend ReadOnly SelectedHandles As New HashSet(Of Integer)()
        Private _focused As Integer = DevExpress.XtraGrid.GridControl.InvalidRowHandle
        Private _rows As List(Of Integer)
        Private _source As IList
        Private _sourceCount As Integer = -1
        Public Property FocusedColumn As GridColumn

        Public Event FocusedRowChanged As DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventHandler
        Public Event SelectionChanged As EventHandler

        Public ReadOnly Property DataController As BaseGridController

        Public Sub New()
            Columns = New GridColumnCollection(Me)
            SortInfo = New GridColumnSortInfoCollection(Me)
            DataController = New BaseGridController(AddressOf GetRow)
            ActiveFilter.Changed = AddressOf Resort
        End Sub

        Public Property ActiveFilterEnabled As Boolean = True

        Public Property ActiveFilterString As String
            Get
                Return ActiveFilter.FilterString
            End Get
            Set(value As String)
                ActiveFilter.FilterString = value
            End Set
        End Property


        ' Columns made from the data source before the grid is initialized give way to the first column the code adds (GridColumnCollection.InsertItem).
        Friend AutoColumns As Boolean

        Friend Sub OnDataSourceChanged()
            _rows = Nothing
            If Columns.Count = 0 Then
                PopulateColumnsCore()
                AutoColumns = GridControl IsNot Nothing AndAlso Not GridControl.Initialized
            End If
            If RowCount > 0 AndAlso _focused < 0 Then _focused = 0
            If _focused >= RowCount Then _focused = RowCount - 1
        End Sub

        Friend Sub Resort()
            _rows = Nothing
            RefreshData()
        End Sub

        Public Overrides Sub RefreshData()
            _rows = Nothing
            MyBase.RefreshData()
        End Sub

        ' The data source as a list of row objects (DataRowView for tables and views).
        Friend Function SourceList() As IList
            Dim ds = DataSource
            Dim member = If(GridControl Is Nothing, "", GridControl.DataMember)
            If TypeOf ds Is DataSet Then
                Dim set1 = DirectCast(ds, DataSet)
                If member <> "" AndAlso set1.Tables.Contains(member) Then
                    ds = set1.Tables(member)
                ElseIf set1.Tables.Count > 0 Then
                    ds = set1.Tables(0)
                End If
            End If
            If TypeOf ds Is DataTable Then Return DirectCast(ds, DataTable).DefaultView
            If TypeOf ds Is BindingSource Then Return DirectCast(ds, BindingSource)
            If TypeOf ds Is IListSource Then Return DirectCast(ds, IListSource).GetList()
            If TypeOf ds Is IList Then Return DirectCast(ds, IList)
            If TypeOf ds Is IEnumerable AndAlso Not TypeOf ds Is String Then Return New ArrayList(DirectCast(ds, IEnumerable).Cast(Of Object)().ToArray())
            Return New ArrayList()
        End Function

        ' Row handles in view order: indexes into the source, sorted by the grouped, then the sorted columns.
        Friend Function ViewRows() As List(Of Integer)
            Dim src = SourceList()
            If _rows IsNot Nothing AndAlso src Is _source AndAlso src.Count = _sourceCount Then Return _rows
            _source = src
            _sourceCount = src.Count
            Dim idx = Enumerable.Range(0, src.Count).ToList()
            If ActiveFilterEnabled AndAlso ActiveFilterString <> "" Then
                ' A filter that can't be read or evaluated leaves the rows unfiltered.
                Try
                    Dim ev As New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(Nothing, DevExpress.Data.Filtering.CriteriaOperator.Parse(ActiveFilterString), False)
                    idx = idx.Where(Function(i) ev.Fit(src(i))).ToList()
                Catch ex As Exception
                End Try
            End If
            idx = FitRows(src, idx)
            Dim keys = SortInfo.Keys().Where(Function(s) s.Key IsNot Nothing AndAlso s.Value <> ColumnSortOrder.None).ToList()
            If keys.Count > 0 Then
                Dim ordered = idx.OrderBy(Function(i) 0)
                For Each k In keys
                    Dim col = k.Key
                    If k.Value = ColumnSortOrder.Descending Then
                        ordered = ordered.ThenByDescending(Function(i) ValueOf(src(i), col), ValueComparer.Instance)
                    Else
                        ordered = ordered.ThenBy(Function(i) ValueOf(src(i), col), ValueComparer.Instance)
                    End If
                Next
                idx = ordered.ToList()
            End If
            _rows = idx
            Return idx
        End Function

        ' The rows the view's own boxes keep (a grid view's find box and auto filter row); all here.
        Friend Overridable Function FitRows(src As IList, idx As List(Of Integer)) As List(Of Integer)
            Return idx
        End Function

        Friend Function ValueOf(item As Object, col As GridColumn) As Object
            If col Is Nothing Then Return Nothing
            Return ValueOf(item, col.FieldName)
        End Function

        Friend Shared Function ValueOf(item As Object, field As String) As Object
            If item Is Nothing OrElse String.IsNullOrEmpty(field) Then Return Nothing
            Dim drv = TryCast(item, DataRowView)
            If drv IsNot Nothing Then
                If drv.Row.Table.Columns.Contains(field) Then Return drv(field)
                Return Nothing
            End If
            Dim dr = TryCast(item, DataRow)
            If dr IsNot Nothing Then Return If(dr.Table.Columns.Contains(field), dr(field), Nothing)
            Dim p = TypeDescriptor.GetProperties(item).Find(field, True)
            Return If(p Is Nothing, Nothing, p.GetValue(item))
        End Function

        Public ReadOnly Property RowCount As Integer
            Get
                Return ViewRows().Count
            End Get
        End Property

        Public Overrides ReadOnly Property DataRowCount As Integer
            Get
                Return RowCount
            End Get
        End Property

        Public Function IsValidRowHandle(rowHandle As Integer) As Boolean
            Return rowHandle >= 0 AndAlso rowHandle < RowCount
        End Function

        Public Function GetRow(rowHandle As Integer) As Object
            If Not IsValidRowHandle(rowHandle) Then Return Nothing
            Return SourceList()(ViewRows()(rowHandle))
        End Function

        Public Function GetDataRow(rowHandle As Integer) As DataRow
            Dim r = GetRow(rowHandle)
            If TypeOf r Is DataRowView Then Return DirectCast(r, DataRowView).Row
            Return TryCast(r, DataRow)
        End Function

        Public Function GetFocusedRow() As Object
            Return GetRow(FocusedRowHandle)
        End Function

        Public Function GetFocusedDataRow() As DataRow
            Return GetDataRow(FocusedRowHandle)
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, column As GridColumn) As Object
            If column Is Nothing Then Return Nothing
            Return GetRowCellValue(rowHandle, column.FieldName)
        End Function

        ' Unbound columns give their expression's value on the row.
        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Return CellValue(GetRow(rowHandle), fieldName)
        End Function

        ' By data source row index, whatever the view's sorting, grouping and filter.
        Public Function GetListSourceRowCellValue(listSourceRowIndex As Integer, column As GridColumn) As Object
            Dim src = SourceList()
            If column Is Nothing OrElse listSourceRowIndex < 0 OrElse listSourceRowIndex >= src.Count Then Return Nothing
            Return CellValue(src(listSourceRowIndex), column.FieldName)
        End Function

        Friend Function CellValue(row As Object, fieldName As String) As Object
            Dim col = Columns.ColumnByFieldName(fieldName)
            If row IsNot Nothing AndAlso col IsNot Nothing AndAlso col.UnboundType <> UnboundColumnType.Bound AndAlso col.UnboundExpression <> "" Then
                Try
                    Return New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(Nothing, DevExpress.Data.Filtering.CriteriaOperator.Parse(col.UnboundExpression)).Evaluate(row)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return ValueOf(row, fieldName)
        End Function

        Public Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
            Dim v = GetRowCellValue(rowHandle, column)
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return column.FormatValue(v)
        End Function

        Public Function GetRowCellDisplayText(rowHandle As Integer, fieldName As String) As String
            Return GetRowCellDisplayText(rowHandle, Columns.ColumnByFieldName(fieldName))
        End Function

        Public Sub SetRowCellValue(rowHandle As Integer, column As GridColumn, value As Object)
            SetRowCellValue(rowHandle, column.FieldName, value)
        End Sub

        Public Sub SetRowCellValue(rowHandle As Integer, fieldName As String, value As Object)
            Dim item = GetRow(rowHandle)
            Dim drv = TryCast(item, DataRowView)
            If drv IsNot Nothing Then
                drv(fieldName) = If(value, DBNull.Value)
            ElseIf item IsNot Nothing Then
                Dim p = TypeDescriptor.GetProperties(item).Find(fieldName, True)
                If p IsNot Nothing Then p.SetValue(item, value)
            End If
            RefreshData()
        End Sub

        Public Function GetFocusedRowCellValue(column As GridColumn) As Object
            Return GetRowCellValue(FocusedRowHandle, column)
        End Function

        Public Function GetFocusedRowCellValue(fieldName As String) As Object
            Return GetRowCellValue(FocusedRowHandle, fieldName)
        End Function

        Public Function GetDataSourceRowIndex(rowHandle As Integer) As Integer
            If Not IsValidRowHandle(rowHandle) Then Return -1
            Return ViewRows()(rowHandle)
        End Function

        Public Function GetRowHandle(dataSourceIndex As Integer) As Integer
            Dim i = ViewRows().IndexOf(dataSourceIndex)
            Return If(i < 0, DevExpress.XtraGrid.GridControl.InvalidRowHandle, i)
        End Function

        Public Function LocateByValue(fieldName As String, value As Object) As Integer
            For h = 0 To RowCount - 1
                If Object.Equals(GetRowCellValue(h, fieldName), value) Then Return h
            Next
            Return DevExpress.XtraGrid.GridControl.InvalidRowHandle
        End Function

        Public Property FocusedRowHandle As Integer
            Get
                Return _focused
            End Get
            Set(value As Integer)
                If value = _focused Then Return
                Dim prev = _focused
                _focused = value
                If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me AndAlso value >= 0 AndAlso value < GridControl.Table.Rows.Count AndAlso GridControl.Table.Columns.Count > 0 Then
                    Dim cell = GridControl.Table.Rows(value).Cells(0)
                    If GridControl.Table.CurrentCell Is Nothing OrElse GridControl.Table.CurrentCell.RowIndex <> value Then GridControl.Table.CurrentCell = cell
                End If
                RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(prev, value))
            End Set
        End Property

        Public Function GetSelectedRows() As Integer()
            If SelectedHandles.Count = 0 Then
                If IsValidRowHandle(_focused) Then Return {_focused}
                Return New Integer() {}
            End If
            Return SelectedHandles.OrderBy(Function(h) h).ToArray()
        End Function

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return GetSelectedRows().Length
            End Get
        End Property

        ''' <summary>
        ''' Adds the handle even when OptionsSelection.MultiSelect is off, unlike DevExpress, where
        ''' SelectRow has no effect in single-row selection mode.
        ''' </summary>
        Public Sub SelectRow(rowHandle As Integer)
            If SelectedHandles.Add(rowHandle) Then SyncSelection()
        End Sub

        Public Sub UnselectRow(rowHandle As Integer)
            If SelectedHandles.Remove(rowHandle) Then SyncSelection()
        End Sub

        Public Function IsRowSelected(rowHandle As Integer) As Boolean
            Return SelectedHandles.Contains(rowHandle)
        End Function

        Public Sub ClearSelection()
            SelectedHandles.Clear()
            SyncSelection()
        End Sub

        Public Sub SelectAll()
            For h = 0 To RowCount - 1
                SelectedHandles.Add(h)
            Next
            SyncSelection()
        End Sub

        Private Sub SyncSelection()
            If GridControl IsNot Nothing AndAlso GridControl.MainView Is Me Then
                Dim t = GridControl.Table
                For Each r As DataGridViewRow In t.Rows
                    r.Selected = SelectedHandles.Contains(r.Index)
                Next
            End If
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub ClearSorting()
            SortInfo.ClearSorting()
        End Sub

        Public Overridable Sub ClearColumnsFilter()
            ActiveFilter.Clear()
        End Sub

        Public Overrides Sub PopulateColumns()
            Columns.Clear()
            PopulateColumnsCore()
            AutoColumns = False
        End Sub

        Public Overloads Sub PopulateColumns(dataSource As Object)
            PopulateColumns()
        End Sub

        Private Sub PopulateColumnsCore()
            Dim names As New List(Of String)()
            Dim src = SourceList()
            If TypeOf src Is DataView Then
                For Each c As DataColumn In DirectCast(src, DataView).Table.Columns
                    names.Add(c.ColumnName)
                Next
            ElseIf TypeOf src Is ITypedList Then
                For Each p As PropertyDescriptor In DirectCast(src, ITypedList).GetItemProperties(Nothing)
                    names.Add(p.Name)
                Next
            ElseIf src.Count > 0 AndAlso src(0) IsNot Nothing Then
                For Each p As PropertyDescriptor In TypeDescriptor.GetProperties(src(0))
                    names.Add(p.Name)
                Next
            End If
            Columns.BeginUpdate()
            For Each n In names
                Dim c As New GridColumn() With {.FieldName = n, .Name = "col" & n}
                Columns.Add(c)
                c.Visible = True
            Next
            Columns.EndUpdate()
        End Sub

        ' Visible columns in their visible order.
        Friend Function VisibleColumnsInOrder() As List(Of GridColumn)
            Return Columns.Cast(Of GridColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
        End Function

        Public ReadOnly Property VisibleColumns As List(Of GridColumn)
            Get
                Return VisibleColumnsInOrder()
            End Get
        End Property

        Public Function GetVisibleColumn(visibleIndex As Integer) As GridColumn
            Dim v = VisibleColumnsInOrder()
            Return If(visibleIndex >= 0 AndAlso visibleIndex < v.Count, v(visibleIndex), Nothing)
        End Function

        ' The column's expression in the modal editor, the view's other columns listed beside it; OK sets it.
        Public Sub ShowUnboundExpressionEditor(column As GridColumn)
            Dim expression = DevExpress.XtraEditors.ExpressionEditorForm.Edit(column.UnboundExpression, Columns.Cast(Of GridColumn)().Where(Function(c) c IsNot column).Select(Function(c) c.FieldName))
            If expression IsNot Nothing Then column.UnboundExpression = expression
        End Sub

        ' The visible columns (captions) and rows in view order, as display texts or, for a workbook, as cell values: what prints and exports hold.
        Friend Function ViewTable(Optional values As Boolean = False) As DataTable
            Dim cols = VisibleColumnsInOrder()
            Dim t As New DataTable(Name)
            For Each c In cols
                t.Columns.Add(If(t.Columns.Contains(c.GetCaption()), "", c.GetCaption()), GetType(Object)).Caption = c.GetCaption()
            Next
            For h = 0 To RowCount - 1
                Dim hh = h
                t.Rows.Add(cols.Select(Function(c) If(values, GetRowCellValue(hh, c), GetRowCellDisplayText(hh, c))).ToArray())
            Next
            Return t
        End Function

        ' Exports write the visible columns and rows as delimited or marked-up text.
        Friend Sub WriteText(path As String, sep As String, quote As Boolean)
            Dim cols = VisibleColumnsInOrder()
            Using w As New StreamWriter(path)
                w.WriteLine(String.Join(sep, cols.Select(Function(c) Cell(c.GetCaption(), quote))))
                For h = 0 To RowCount - 1
                    Dim hh = h
                    w.WriteLine(String.Join(sep, cols.Select(Function(c) Cell(GetRowCellDisplayText(hh, c), quote))))
                Next
            End Using
        End Sub

        Private Shared Function Cell(s As String, quote As Boolean) As String
            If Not quote Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function

        Public Sub ExportToCsv(filePath As String)
            WriteText(filePath, ",", True)
        End Sub

        Public Sub ExportToCsv(filePath As String, options As Object)
            Dim csv = TryCast(options, DevExpress.XtraPrinting.CsvExportOptions)
            WriteText(filePath, If(csv Is Nothing OrElse String.IsNullOrEmpty(csv.Separator), ",", csv.Separator), True)
        End Sub

        Public Sub ExportToText(filePath As String)
            WriteText(filePath, vbTab, False)
        End Sub

        Public Sub ExportToText(filePath As String, options As Object)
            Dim text = TryCast(options, DevExpress.XtraPrinting.TextExportOptionsBase)
            WriteText(filePath, If(text Is Nothing OrElse String.IsNullOrEmpty(text.Separator), vbTab, text.Separator), False)
        End Sub

        Public Sub ExportToHtml(filePath As String)
            Dim cols = VisibleColumnsInOrder()
            Using w As New StreamWriter(filePath)
                w.WriteLine("<html><body><table>")
                w.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<th>" & Net.WebUtility.HtmlEncode(c.GetCaption()) & "</th>")) & "</tr>")
                For h = 0 To RowCount - 1
                    Dim hh = h
                    w.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<td>" & Net.WebUtility.HtmlEncode(GetRowCellDisplayText(hh, c)) & "</td>")) & "</tr>")
                Next
                w.WriteLine("</table></body></html>")
            End Using
        End Sub

        ''' <summary>
        ''' The options argument is ignored here, unlike DevExpress, where HTML export options shape
        ''' the output.
        ''' </summary>
        Public Sub ExportToHtml(filePath As String, options As Object)
            ExportToHtml(filePath)
        End Sub

        ''' <summary>
        ''' Writes the same plain HTML table as ExportToHtml, unlike DevExpress, which writes an MHT
        ''' web archive.
        ''' </summary>
        Public Sub ExportToMht(filePath As String)
            ExportToHtml(filePath)
        End Sub

        ''' <summary>
        ''' Ignores the options and writes plain HTML, unlike DevExpress, which writes an MHT web
        ''' archive shaped by the options.
        ''' </summary>
        Public Sub ExportToMht(filePath As String, options As Object)
            ExportToHtml(filePath)
        End Sub

        Public Sub ExportToXlsx(filePath As String)
            ExportToXlsx(filePath, Nothing)
        End Sub

        Public Sub ExportToXlsx(filePath As String, options As Object)
            Dim xl = TryCast(options, DevExpress.XtraPrinting.XlExportOptionsBase)
            DevExpress.XtraPrinting.ExportWriter.Xlsx(ViewTable(True), filePath, If(xl Is Nothing, Name, xl.SheetName))
        End Sub

        Public Sub ExportToXls(filePath As String)
            DevExpress.XtraPrinting.ExportWriter.Placeholder(ViewTable(), filePath, "XLS")
        End Sub

        Public Sub ExportToXls(filePath As String, options As Object)
            ExportToXls(filePath)
        End Sub

        Public Sub ExportToPdf(filePath As String)
            DevExpress.XtraPrinting.PdfWriter.Write(ViewTable(), filePath, Name)
        End Sub

        ''' <summary>
        ''' The options argument is ignored here, unlike DevExpress, where PDF export options shape
        ''' the document.
        ''' </summary>
        Public Sub ExportToPdf(filePath As String, options As Object)
            ExportToPdf(filePath)
        End Sub

        Public Sub ExportToRtf(filePath As String)
            DevExpress.XtraPrinting.ExportWriter.Rtf(ViewTable(), filePath)
        End Sub

        ''' <summary>
        ''' The options argument is ignored here, unlike DevExpress, where RTF export options shape
        ''' the document.
        ''' </summary>
        Public Sub ExportToRtf(filePath As String, options As Object)
            ExportToRtf(filePath)
        End Sub

        ''' <summary>
        ''' Writes tab-separated text, unlike DevExpress, which writes a DOCX document.
        ''' </summary>
        Public Sub ExportToDocx(filePath As String)
            WriteText(filePath, vbTab, False)
        End Sub

        ''' <summary>
        ''' Ignores the options and writes tab-separated text, unlike DevExpress, which writes a
        ''' DOCX document shaped by the options.
        ''' </summary>
        Public Sub ExportToDocx(filePath As String, options As Object)
            ExportToDocx(filePath)
        End Sub

        ' Layouts keep the columns: field, caption, visibility, order, width, sorting and grouping.
        Public Overrides Sub SaveLayoutToStream(stream As Stream)
            Dim x As New XElement("Layout", Columns.Cast(Of GridColumn)().Select(Function(c) New XElement("Column",
                New XAttribute("FieldName", c.FieldName), New XAttribute("Name", c.Name), New XAttribute("Caption", c.Caption),
                New XAttribute("Visible", c.Visible), New XAttribute("VisibleIndex", c.VisibleIndex), New XAttribute("Width", c.Width),
                New XAttribute("SortOrder", CInt(c.SortOrder)), New XAttribute("SortIndex", c.SortIndex), New XAttribute("GroupIndex", c.GroupIndex))))
            x.Save(stream)
        End Sub

        Public Overrides Sub RestoreLayoutFromStream(stream As Stream)
            Dim x = XElement.Load(stream)
            AutoColumns = False
            BeginUpdate()
            Dim sorts As New List(Of Tuple(Of Integer, GridColumn, ColumnSortOrder))()
            SortInfo.ClearSorting()
            For Each e In x.Elements("Column")
                Dim field = CStr(e.Attribute("FieldName"))
                Dim c = Columns.ColumnByFieldName(field)
                If c Is Nothing Then
                    c = New GridColumn() With {.FieldName = field, .Name = CStr(e.Attribute("Name"))}
                    Columns.Add(c)
                End If
                c.Caption = CStr(e.Attribute("Caption"))
                c.Width = CInt(e.Attribute("Width"))
                c.Visible = CBool(e.Attribute("Visible"))
                If c.Visible Then c.VisibleIndex = CInt(e.Attribute("VisibleIndex"))
                c.GroupIndex = CInt(e.Attribute("GroupIndex"))
                Dim so = CType(CInt(e.Attribute("SortOrder")), ColumnSortOrder)
                If so <> ColumnSortOrder.None AndAlso c.GroupIndex < 0 Then sorts.Add(Tuple.Create(CInt(e.Attribute("SortIndex")), c, so))
            Next
            For Each s In sorts.OrderBy(Function(t) t.Item1)
                s.Item2.SortOrder = s.Item3
            Next
            EndUpdate()
        End Sub

        Public Sub SaveLayoutToXml(path As String)
            Using fs As New FileStream(path, FileMode.Create)
                SaveLayoutToStream(fs)
            End Using
        End Sub

        Public Sub RestoreLayoutFromXml(path As String)
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                RestoreLayoutFromStream(fs)
            End Using
        End Sub
    End Class

    ' Orders cell values: nulls first, then numbers, dates and text by their own comparison.
    Friend Class ValueComparer
        Implements IComparer(Of Object)
        Public Shared ReadOnly Instance As New ValueComparer()

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
            Dim xn = x Is Nothing OrElse IsDBNull(x), yn = y Is Nothing OrElse IsDBNull(y)
            If xn OrElse yn Then Return If(xn, 0, 1) - If(yn, 0, 1)
            If x.GetType() Is y.GetType() AndAlso TypeOf x Is IComparable Then Return DirectCast(x, IComparable).CompareTo(y)
            If IsNumeric(x) AndAlso IsNumeric(y) AndAlso Not TypeOf x Is String AndAlso Not TypeOf y Is String Then Return CDec(x).CompareTo(CDec(y))
            Return String.Compare(x.ToString(), y.ToString(), StringComparison.CurrentCulture)
        End Function
    End Class

    Public Class ViewFilter
        Private _text As String = ""
        Friend Changed As Action

        Public Property FilterString As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "")
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property

        Public Sub Clear()
            FilterString = ""
        End Sub

        Public Function Clone() As ViewFilter
            Return New ViewFilter() With {._text = _text}
        End Function

        Public Property Criteria As DevExpress.Data.Filtering.CriteriaOperator
            Get
                Return DevExpress.Data.Filtering.CriteriaOperator.Parse(FilterString)
            End Get
            Set(value As DevExpress.Data.Filtering.CriteriaOperator)
                FilterString = If(value Is Nothing, "", value.ToString())
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return FilterString
        End Function
    End Class

    Public Class ColumnViewOptionsSelection
        Public Property MultiSelect As Boolean
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property MultiSelectMode As DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode
    End Class

    Public Class ColumnViewOptionsPrint
        Public Property AutoWidth As Boolean = True
        Public Property ShowPrintExportProgress As Boolean = True
        Public Property ExpandAllDetails As Boolean
        Public Property PrintDetails As Boolean
        Public Property PrintHeader As Boolean = True
        Public Property PrintFooter As Boolean = True
        Public Property PrintGroupFooter As Boolean = True
    End Class

    Public Delegate Sub FocusedRowChangedEventHandler(sender As Object, e As FocusedRowChangedEventArgs)

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property PrevFocusedRowHandle As Integer
        Public ReadOnly Property FocusedRowHandle As Integer

        Public Sub New(prevFocusedRowHandle As Integer, focusedRowHandle As Integer)
            Me.PrevFocusedRowHandle = prevFocusedRowHandle
            Me.FocusedRowHandle = focusedRowHandle
        End Sub
    End Class

    Public Class GridCell
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn

        Public Sub New(rowHandle As Integer, column As GridColumn)
            Me.RowHandle = rowHandle
            Me.Column = column
        End Sub
    End Class

    Public Enum ScrollVisibility
        Auto
        Always
        Never
    End Enum

    Public Enum ShowButtonModeEnum
        [Default]
        ShowAlways
        ShowForFocusedCell
        ShowForFocusedRow
        ShowOnlyInEditor
    End Enum

End Namespace

Namespace DevExpress.XtraGrid.Views.Base.ViewInfo

    Public Class BaseHitInfo
    End Class

End Namespace
