' Stands in for DevExpress XtraPivotGrid (with Data): a DataGridView showing plain row/column totals of its data source's fields.
Imports System.ComponentModel
Imports System.IO
Imports DevExpress.Data.PivotGrid

Namespace DevExpress.XtraPivotGrid

    ''' <summary>
    ''' Imitates the DevExpress pivot grid as a read-only DataGridView rather than a control that
    ''' draws its own cells. The visible fields of each area build a layout of distinct, sorted row
    ''' and column keys from the data source, and each cell summarises the source rows that match
    ''' its keys. RefreshData drops that layout, and PivotResult rebuilds it on the next read.
    ''' BeginUpdate and EndUpdate hold back the redraw until the last EndUpdate. Area headers are
    ''' FlowLayoutPanel strips added to the parent, not header areas drawn inside the grid as in
    ''' DevExpress.
    ''' </summary>
    Public Enum PivotArea
        RowArea
        ColumnArea
        FilterArea
        DataArea
    End Enum

    Public Enum PivotGroupInterval
        [Default]
        [Date]
        DateDay
        DateDayOfWeek
        DateDayOfYear
        DateWeekOfMonth
        DateWeekOfYear
        DateMonth
        DateQuarter
        DateYear
        YearAge
        MonthAge
        WeekAge
        DayAge
        Alphabetical
        Numeric
        Hour
        Custom
        DateMonthYear
        DateQuarterYear
        DateHour
        DateHourMinute
        DateHourMinuteSecond
        Minute
        Second
    End Enum

    Public Enum DataFieldUnboundExpressionMode
        [Default]
        UseSummaryValues
    End Enum

    Public Class PivotGridField
        Inherits Component

        Friend Owner As PivotGridControl
        Private _caption As String = ""
        Private _summaryType As PivotSummaryType = PivotSummaryType.Sum
        Public Property FieldName As String = ""
        Public Property Name As String = ""
        Public Property Area As PivotArea = PivotArea.FilterArea
        Public Property AreaIndex As Integer = -1
        Public Property Visible As Boolean = True
        ''' <summary>
        ''' Width is stored and written to saved layouts but never sizes a grid column in this stub,
        ''' whereas in DevExpress it sets the width of the field's column.
        ''' </summary>
        Public Property Width As Integer = 100
        Public Property GroupInterval As PivotGroupInterval
        ' A new summary type shows at once in the totals of the pivot that holds the field.
        Public Property SummaryType As PivotSummaryType
            Get
                Return _summaryType
            End Get
            Set(value As PivotSummaryType)
                If _summaryType = value Then Return
                _summaryType = value
                Owner?.RefreshData()
            End Set
        End Property
        ''' <summary>
        ''' Never read here, so cells always show plain summaries; DevExpress turns this setting
        ''' into variations, percentages or ranks.
        ''' </summary>
        Public Property SummaryDisplayType As PivotSummaryDisplayType
        Public Property UnboundType As DevExpress.Data.UnboundColumnType = DevExpress.Data.UnboundColumnType.Bound
        Public Property UnboundExpression As String = ""
        Public Property UnboundFieldName As String = ""
        Public Property GrandTotalText As String = ""
        Public Property SortOrder As PivotSortOrder
        Public Property Tag As Object
        Public ReadOnly Property CellFormat As New DevExpress.Utils.FormatInfo()
        Public ReadOnly Property ValueFormat As New DevExpress.Utils.FormatInfo()
        Public ReadOnly Property Appearance As New PivotGridFieldAppearances()
        Public ReadOnly Property Options As New PivotGridFieldOptions()

        Public Sub New()
        End Sub

        Public Sub New(fieldName As String, area As PivotArea)
            Me.FieldName = fieldName
            Me.Area = area
        End Sub

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "")
            End Set
        End Property

        Public Function GetCaption() As String
            Return If(_caption = "", FieldName, _caption)
        End Function

        Public ReadOnly Property HeaderDisplayText As String
            Get
                Return GetCaption()
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.Fields.IndexOf(Me))
            End Get
        End Property

        Public ReadOnly Property DataType As Type
            Get
                Dim dv = If(Owner Is Nothing, Nothing, TryCast(Owner.SourceList(), DataView))
                If dv IsNot Nothing AndAlso dv.Table.Columns.Contains(FieldName) Then Return dv.Table.Columns(FieldName).DataType
                Return GetType(Object)
            End Get
        End Property

        Public Function GetDisplayText(value As Object) As String
            Return If(Area = PivotArea.DataArea, CellFormat, ValueFormat).GetDisplayText(value)
        End Function

        ' Distinct grouped values of the field in the data source, sorted.
        Public Function GetVisibleValues() As Object()
            If Owner Is Nothing Then Return New Object() {}
            Return Owner.SourceList().Cast(Of Object)().Select(Function(r) Owner.GroupValue(Me, r)).Distinct().OrderBy(Function(v) v, DevExpress.XtraGrid.Views.Base.ValueComparer.Instance).ToArray()
        End Function

        Public Overrides Function ToString() As String
            Return GetCaption()
        End Function
    End Class

    Public Enum PivotSortOrder
        Ascending
        Descending
    End Enum

    Public Class PivotGridFieldOptions
        Public Property AllowEdit As Boolean = True
        Public Property AllowDrag As Object
        Public Property AllowFilter As Object
        Public Property AllowSort As Object
        Public Property ShowGrandTotal As Boolean = True
        Public Property ShowTotals As Boolean = True
        Public Property ShowValues As Boolean = True
    End Class

    Public Class PivotGridFieldAppearances
        Public ReadOnly Property Cell As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property Header As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property Value As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ValueTotal As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ValueGrandTotal As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property CellTotal As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property CellGrandTotal As New DevExpress.Utils.AppearanceObject()
    End Class

    Public Class PivotGridFieldCollection
        Inherits System.Collections.ObjectModel.Collection(Of PivotGridField)

        Private ReadOnly _owner As PivotGridControl

        Friend Sub New(owner As PivotGridControl)
            _owner = owner
        End Sub

        ' Looks a field up by its field name, then by its name; the match is exact.
        Default Public Overloads ReadOnly Property Item(fieldName As String) As PivotGridField
            Get
                Return If(Me.FirstOrDefault(Function(f) f.FieldName = fieldName), Me.FirstOrDefault(Function(f) f.Name = fieldName))
            End Get
        End Property

        Public Function GetFieldByName(name As String) As PivotGridField
            Return Me.FirstOrDefault(Function(f) f.Name = name)
        End Function

        Public Overloads Function Add(fieldName As String, area As PivotArea) As PivotGridField
            Dim f As New PivotGridField(fieldName, area)
            Add(f)
            Return f
        End Function

        Public Sub AddRange(fields As PivotGridField())
            For Each f In fields
                Add(f)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As PivotGridField)
            item.Owner = _owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _owner.ShowHeaders()
        End Sub
    End Class

    Public Class PivotGridGroup
        Inherits List(Of PivotGridField)
        Public Property Caption As String = ""
        Public Property ShowNewValues As Boolean = True

        Public ReadOnly Property Fields As List(Of PivotGridField)
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class PivotGridGroupCollection
        Inherits List(Of PivotGridGroup)

        Public Overloads Function Add(fields As PivotGridField()) As PivotGridGroup
            Dim g As New PivotGridGroup()
            g.AddRange(fields)
            Add(g)
            Return g
        End Function
    End Class

    Public Class PivotGridOptionsView
        Friend Changed As Action
        Private _showFilterHeaders As Boolean = True

        Public Property ShowFilterHeaders As Boolean
            Get
                Return _showFilterHeaders
            End Get
            Set(value As Boolean)
                _showFilterHeaders = value
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property

        Public Property ShowColumnHeaders As Boolean = True
        Public Property ShowRowHeaders As Boolean = True
        Public Property ShowDataHeaders As Boolean = True
        Public Property ShowRowTotals As Boolean = True
        Public Property ShowColumnTotals As Boolean = True
        Public Property ShowRowGrandTotals As Boolean = True
        Public Property ShowColumnGrandTotals As Boolean = True
        Public Property ShowGrandTotalsForSingleValues As Boolean
        Public Property ShowTotalsForSingleValues As Boolean
        Public Property RowTreeWidth As Integer = 100
        Public Property RowTotalsLocation As Object
        Public Property ColumnTotalsLocation As Object
        Public Property RowLayout As Object
    End Class

    Public Class PivotGridOptionsData
        Public Property DataFieldUnboundExpressionMode As DataFieldUnboundExpressionMode
        Public Property CaseSensitive As Boolean = True
        Public Property AllowCrossGroupVariation As Boolean = True
    End Class

    Public Class PivotGridOptionsDataField
        Public Property RowHeaderWidth As Integer = 100
        Public Property Area As Object
        Public Property AreaIndex As Integer = -1
        Public Property Caption As String = ""
    End Class

    ' Cells of the last computed layout: one row per row-field value combination plus the grand total row.
    Public Class PivotGridCells
        Private ReadOnly _owner As PivotGridControl

        Friend Sub New(owner As PivotGridControl)
            _owner = owner
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return _owner.PivotResult().RowKeys.Count + 1
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Dim l = _owner.PivotResult()
                Return (l.ColKeys.Count + 1) * Math.Max(1, l.DataFields.Count)
            End Get
        End Property

        Public Function GetCellInfo(columnIndex As Integer, rowIndex As Integer) As PivotCellEventArgs
            Return _owner.CellInfo(columnIndex, rowIndex)
        End Function
    End Class

    Public Class PivotGridControl
        Inherits DataGridView
        Implements ISupportInitialize

        Private _dataSource As Object
        Private _layout As PivotLayout
        Private _lock As Integer
        Public ReadOnly Property Fields As PivotGridFieldCollection
        ''' <summary>
        ''' Groups are never consulted when the layout is built, so grouped fields behave as
        ''' independent fields here, unlike DevExpress, which moves and expands a group's fields
        ''' together.
        ''' </summary>
        Public ReadOnly Property Groups As New PivotGridGroupCollection()
        Public ReadOnly Property Cells As PivotGridCells
        Public ReadOnly Property OptionsView As New PivotGridOptionsView()
        Public ReadOnly Property OptionsData As New PivotGridOptionsData()
        Public ReadOnly Property OptionsDataField As New PivotGridOptionsDataField()
        ''' <summary>
        ''' Never applied to the rows in this stub; DevExpress filters the source data by this
        ''' criteria string before summarising.
        ''' </summary>
        Public Property ActiveFilterString As String = ""
        Public ReadOnly Property ActiveFilter As New DevExpress.XtraGrid.Views.Base.ViewFilter()

        Public Shadows Event CellDoubleClick As PivotCellEventHandler
        Public Event CustomColumnWidth As PivotCustomColumnWidthEventHandler

        Public Sub New()
            Fields = New PivotGridFieldCollection(Me)
            Cells = New PivotGridCells(Me)
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            [ReadOnly] = True
            RowHeadersVisible = False
            AutoGenerateColumns = False
            OptionsView.Changed = AddressOf ShowHeaders
        End Sub

        Public Shadows Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                RefreshData()
            End Set
        End Property

        Public Shadows Property DataMember As String = ""

        ''' <summary>
        ''' Empty here, so only EndInit has an effect, and it triggers a full refresh.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            RefreshData()
        End Sub

        Public Sub BeginUpdate()
            _lock += 1
        End Sub

        Public Sub EndUpdate()
            If _lock > 0 Then _lock -= 1
            If _lock = 0 Then RefreshData()
        End Sub

        Friend Function SourceList() As IList
            Dim ds = _dataSource
            If TypeOf ds Is DataSet AndAlso DirectCast(ds, DataSet).Tables.Count > 0 Then
                Dim set1 = DirectCast(ds, DataSet)
                ds = If(DataMember <> "" AndAlso set1.Tables.Contains(DataMember), set1.Tables(DataMember), set1.Tables(0))
            End If
            If TypeOf ds Is DataTable Then Return DirectCast(ds, DataTable).DefaultView
            If TypeOf ds Is IListSource Then Return DirectCast(ds, IListSource).GetList()
            If TypeOf ds Is IList Then Return DirectCast(ds, IList)
            If TypeOf ds Is IEnumerable AndAlso Not TypeOf ds Is String Then Return New ArrayList(DirectCast(ds, IEnumerable).Cast(Of Object)().ToArray())
            Return New ArrayList()
        End Function

        ' Adds a field for each data source column that has none yet.
        Public Sub RetrieveFields()
            RetrieveFields(PivotArea.FilterArea, True)
        End Sub

        Public Sub RetrieveFields(area As PivotArea, visible As Boolean)
            Dim names As New List(Of String)()
            Dim src = SourceList()
            If TypeOf src Is DataView Then
                names.AddRange(DirectCast(src, DataView).Table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
            ElseIf TypeOf src Is ITypedList Then
                names.AddRange(DirectCast(src, ITypedList).GetItemProperties(Nothing).Cast(Of PropertyDescriptor)().Select(Function(p) p.Name))
            ElseIf src.Count > 0 Then
                names.AddRange(TypeDescriptor.GetProperties(src(0)).Cast(Of PropertyDescriptor)().Select(Function(p) p.Name))
            End If
            Fields.Clear()
            For Each n In names
                Fields.Add(New PivotGridField(n, area) With {.Visible = visible, .Name = "field" & n})
            Next
            RefreshData()
        End Sub

        Public Function GetFieldsByArea(area As PivotArea) As List(Of PivotGridField)
            Return Fields.Where(Function(f) f.Visible AndAlso f.Area = area).OrderBy(Function(f) If(f.AreaIndex < 0, Integer.MaxValue, f.AreaIndex)).ThenBy(Function(f) f.Index).ToList()
        End Function

        Friend Function RawValue(field As PivotGridField, row As Object) As Object
            If field.UnboundType <> DevExpress.Data.UnboundColumnType.Bound AndAlso field.UnboundExpression <> "" Then
                Try
                    Return New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(Nothing, DevExpress.Data.Filtering.CriteriaOperator.Parse(field.UnboundExpression)).Evaluate(row)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Dim v = DevExpress.XtraGrid.Views.Base.ColumnView.ValueOf(row, field.FieldName)
            Return If(IsDBNull(v), Nothing, v)
        End Function

        ' The field's value on a row, grouped by its date interval.
        Friend Function GroupValue(field As PivotGridField, row As Object) As Object
            Dim v = RawValue(field, row)
            If Not TypeOf v Is Date Then Return v
            Dim d = CDate(v)
            Select Case field.GroupInterval
                Case PivotGroupInterval.Date : Return d.Date
                Case PivotGroupInterval.DateDay : Return d.Day
                Case PivotGroupInterval.DateDayOfWeek : Return d.DayOfWeek
                Case PivotGroupInterval.DateDayOfYear : Return d.DayOfYear
                Case PivotGroupInterval.DateWeekOfMonth : Return (d.Day - 1) \ 7 + 1
                Case PivotGroupInterval.DateWeekOfYear : Return Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(d, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
                Case PivotGroupInterval.DateMonth : Return d.Month
                Case PivotGroupInterval.DateQuarter : Return (d.Month - 1) \ 3 + 1
                Case PivotGroupInterval.DateYear : Return d.Year
                Case PivotGroupInterval.DateMonthYear : Return New Date(d.Year, d.Month, 1)
                Case PivotGroupInterval.DateQuarterYear : Return New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
                Case PivotGroupInterval.DateHour : Return New Date(d.Year, d.Month, d.Day, d.Hour, 0, 0)
                Case PivotGroupInterval.DateHourMinute : Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                Case PivotGroupInterval.DateHourMinuteSecond : Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second)
                Case PivotGroupInterval.Hour : Return d.Hour
                Case PivotGroupInterval.Minute : Return d.Minute
                Case PivotGroupInterval.Second : Return d.Second
            End Select
            ' Only date values are grouped; Alphabetical, Numeric, the age intervals and Custom
            ' return the raw value here, while DevExpress groups by first letter, by numeric
            ' range, by age or through a custom handler.
            Return v
        End Function

        Friend Class PivotLayout
            Public RowFields As List(Of PivotGridField)
            Public ColFields As List(Of PivotGridField)
            Public DataFields As List(Of PivotGridField)
            Public RowKeys As New List(Of Object())()
            Public ColKeys As New List(Of Object())()
            Public Rows As New List(Of Object)()
        End Class

        Friend Function PivotResult() As PivotLayout
            If _layout Is Nothing Then _layout = BuildLayout()
            Return _layout
        End Function

        Private Function BuildLayout() As PivotLayout
            Dim l As New PivotLayout() With {.RowFields = GetFieldsByArea(PivotArea.RowArea), .ColFields = GetFieldsByArea(PivotArea.ColumnArea), .DataFields = GetFieldsByArea(PivotArea.DataArea)}
            l.Rows.AddRange(SourceList().Cast(Of Object)())
            l.RowKeys = Keys(l.Rows, l.RowFields)
            l.ColKeys = Keys(l.Rows, l.ColFields)
            Return l
        End Function

        Private Function Keys(rows As List(Of Object), fields As List(Of PivotGridField)) As List(Of Object())
            If fields.Count = 0 Then Return New List(Of Object())()
            Dim seen As New HashSet(Of String)()
            Dim result As New List(Of Object())()
            For Each r In rows
                Dim k = fields.Select(Function(f) GroupValue(f, r)).ToArray()
                If seen.Add(KeyText(k)) Then result.Add(k)
            Next
            Dim cmp = DevExpress.XtraGrid.Views.Base.ValueComparer.Instance
            result.Sort(Function(a, b)
                            For i = 0 To a.Length - 1
                                Dim c = cmp.Compare(a(i), b(i))
                                If c <> 0 Then Return If(fields(i).SortOrder = PivotSortOrder.Descending, -c, c)
                            Next
                            Return 0
                        End Function)
            Return result
        End Function

        Private Shared Function KeyText(k As Object()) As String
            Return String.Join(ChrW(1), k.Select(Function(v) If(v Is Nothing, ChrW(2), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
        End Function

        Private Function Matches(row As Object, fields As List(Of PivotGridField), key As Object()) As Boolean
            If key Is Nothing Then Return True
            For i = 0 To fields.Count - 1
                If KeyText({GroupValue(fields(i), row)}) <> KeyText({key(i)}) Then Return False
            Next
            Return True
        End Function

        ' Summary of a data field over the rows under a row key and a column key (Nothing = grand total).
        Friend Function Summary(l As PivotLayout, dataField As PivotGridField, rowKey As Object(), colKey As Object()) As Object
            Dim vals = l.Rows.Where(Function(r) Matches(r, l.RowFields, rowKey) AndAlso Matches(r, l.ColFields, colKey)).Select(Function(r) RawValue(dataField, r)).Where(Function(v) v IsNot Nothing).ToList()
            Select Case dataField.SummaryType
                Case PivotSummaryType.Count : Return vals.Count
                Case PivotSummaryType.Min : Return If(vals.Count = 0, Nothing, vals.OrderBy(Function(v) v, DevExpress.XtraGrid.Views.Base.ValueComparer.Instance).First())
                Case PivotSummaryType.Max : Return If(vals.Count = 0, Nothing, vals.OrderBy(Function(v) v, DevExpress.XtraGrid.Views.Base.ValueComparer.Instance).Last())
                Case PivotSummaryType.Average : Return If(vals.Count = 0, Nothing, CObj(vals.Average(Function(v) Convert.ToDecimal(v))))
                ' StdDev, StdDevp, Var, Varp and Custom all fall through to a sum in this stub,
                ' whereas DevExpress computes the standard deviation or variance for those summary
                ' types.
                Case Else : Return If(vals.Count = 0, Nothing, CObj(vals.Sum(Function(v) Convert.ToDecimal(v))))
            End Select
        End Function

        Public Function GetFieldValue(field As PivotGridField, lastLevelIndex As Integer) As Object
            Dim l = PivotResult()
            Dim i = l.RowFields.IndexOf(field)
            If i >= 0 Then Return If(lastLevelIndex >= 0 AndAlso lastLevelIndex < l.RowKeys.Count, l.RowKeys(lastLevelIndex)(i), Nothing)
            i = l.ColFields.IndexOf(field)
            If i >= 0 Then
                Dim c = lastLevelIndex \ Math.Max(1, l.DataFields.Count)
                Return If(lastLevelIndex >= 0 AndAlso c < l.ColKeys.Count, l.ColKeys(c)(i), Nothing)
            End If
            Return Nothing
        End Function

        Public Function GetCellValue(columnIndex As Integer, rowIndex As Integer) As Object
            Return CellInfo(columnIndex, rowIndex).Value
        End Function

        Friend Function CellInfo(columnIndex As Integer, rowIndex As Integer) As PivotCellEventArgs
            Dim l = PivotResult()
            Dim dcount = Math.Max(1, l.DataFields.Count)
            Dim dataField = If(l.DataFields.Count > 0, l.DataFields(Math.Max(0, columnIndex) Mod dcount), Nothing)
            Dim c = Math.Max(0, columnIndex) \ dcount
            Dim rowKey = If(rowIndex >= 0 AndAlso rowIndex < l.RowKeys.Count, l.RowKeys(rowIndex), Nothing)
            Dim colKey = If(c < l.ColKeys.Count, l.ColKeys(c), Nothing)
            Dim value = If(dataField Is Nothing, Nothing, Summary(l, dataField, rowKey, colKey))
            Return New PivotCellEventArgs(Me, dataField, l.RowFields.ToArray(), l.ColFields.ToArray(), rowKey, colKey, columnIndex, rowIndex, value)
        End Function

        ''' <summary>
        ''' Only data cells are reported here; hits on headers or field values come back as None,
        ''' whereas DevExpress also identifies value and header areas.
        ''' </summary>
        Public Function CalcHitInfo(pt As Point) As PivotGridHitInfo
            Dim h = HitTest(pt.X, pt.Y)
            Dim info As New PivotGridHitInfo()
            Dim firstData = PivotResult().RowFields.Count
            If h.Type = DataGridViewHitTestType.Cell AndAlso h.ColumnIndex >= firstData Then
                info.CellInfo = CellInfo(h.ColumnIndex - firstData, h.RowIndex)
                info.HitTest = PivotGridHitTest.Cell
            End If
            Return info
        End Function

        Protected Overrides Sub OnCellDoubleClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellDoubleClick(e)
            Dim firstData = PivotResult().RowFields.Count
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= firstData Then RaiseEvent CellDoubleClick(Me, CellInfo(e.ColumnIndex - firstData, e.RowIndex))
        End Sub

        ' Recomputes the layout and shows it: row field values, then one column per column key and data field, then grand totals.
        Public Sub RefreshData()
            _layout = Nothing
            If _lock > 0 Then Return
            ShowHeaders()
            Dim l = PivotResult()
            Rows.Clear()
            Columns.Clear()
            For Each f In l.RowFields
                Columns.Add("r" & Columns.Count, f.GetCaption())
            Next
            Dim colKeys = l.ColKeys.ToList()
            colKeys.Add(Nothing)
            Dim dataIndex = 0
            For Each ck In colKeys
                For Each df In l.DataFields
                    Dim head = If(ck Is Nothing, "Grand Total", String.Join(" | ", ck.Select(Function(v, i) l.ColFields(i).GetDisplayText(v))))
                    Dim col = Columns(Columns.Add("c" & Columns.Count, head & If(l.DataFields.Count > 1, " - " & df.GetCaption(), "")))
                    Dim args As New PivotCustomColumnWidthEventArgs(Me, l, df, ck, dataIndex, col.Width)
                    RaiseEvent CustomColumnWidth(Me, args)
                    If args.ColumnWidth > 0 Then col.Width = args.ColumnWidth
                    dataIndex += 1
                Next
            Next
            If Columns.Count = 0 Then Return
            ' Rows are one flat list of full row keys plus a single grand total row, so
            ' outer-level subtotals never appear, whatever ShowRowTotals or ShowColumnTotals say;
            ' DevExpress shows a total for each outer group level.
            Dim rowKeys = l.RowKeys.ToList()
            rowKeys.Add(Nothing)
            For Each rk In rowKeys
                Dim cells As New List(Of Object)()
                For i = 0 To l.RowFields.Count - 1
                    cells.Add(If(rk Is Nothing, If(i = 0, "Grand Total", ""), l.RowFields(i).GetDisplayText(rk(i))))
                Next
                For Each ck In colKeys
                    For Each df In l.DataFields
                        cells.Add(df.GetDisplayText(Summary(l, df, rk, ck)))
                    Next
                Next
                Rows.Add(cells.ToArray())
            Next
        End Sub

        ' Each area's visible fields stand as headers in a strip above the totals (the filter strip only while OptionsView.ShowFilterHeaders), in AreaIndex order; a header dragged onto another area's strip moves its field to the end of that area.
        Private _strips As Dictionary(Of PivotArea, FlowLayoutPanel)
        Private ReadOnly _headers As New Dictionary(Of PivotGridField, Button)()

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            ShowHeaders()
        End Sub

        Friend Sub ShowHeaders()
            If Parent Is Nothing Then Return
            If _strips Is Nothing Then
                _strips = New Dictionary(Of PivotArea, FlowLayoutPanel)()
                For Each area In {PivotArea.FilterArea, PivotArea.ColumnArea, PivotArea.RowArea, PivotArea.DataArea}
                    Dim strip As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .BorderStyle = BorderStyle.FixedSingle}
                    strip.Controls.Add(New Label() With {.Text = area.ToString().Replace("Area", "") & ":", .AutoSize = True, .Margin = New Padding(3, 7, 3, 0)})
                    _strips(area) = strip
                    Parent.Controls.Add(strip)
                    Parent.Controls.SetChildIndex(strip, Parent.Controls.GetChildIndex(Me) + 1)
                Next
            End If
            ' A field's header is kept while the field is, and only moves between strips.
            For Each gone In _headers.Keys.Where(Function(f) Not Fields.Contains(f) OrElse Not f.Visible).ToList()
                _headers(gone).Dispose()
                _headers.Remove(gone)
            Next
            For Each strip In _strips
                Dim shown = GetFieldsByArea(strip.Key)
                For i = 0 To shown.Count - 1
                    Dim header As Button = Nothing
                    If Not _headers.TryGetValue(shown(i), header) Then
                        header = New Button() With {.Tag = shown(i), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(2)}
                        AddHandler header.MouseUp, AddressOf HeaderDropped
                        _headers(shown(i)) = header
                    End If
                    header.Text = shown(i).GetCaption()
                    If header.Parent IsNot strip.Value Then strip.Value.Controls.Add(header)
                    strip.Value.Controls.SetChildIndex(header, i + 1)
                Next
                strip.Value.Visible = strip.Key <> PivotArea.FilterArea OrElse OptionsView.ShowFilterHeaders
            Next
        End Sub

        Private Sub HeaderDropped(sender As Object, e As MouseEventArgs)
            Dim header = DirectCast(sender, Control)
            Dim field = DirectCast(header.Tag, PivotGridField)
            Dim at = header.PointToScreen(e.Location)
            Dim target = _strips.FirstOrDefault(Function(s) s.Value.Visible AndAlso s.Value.RectangleToScreen(s.Value.ClientRectangle).Contains(at))
            If e.Button <> MouseButtons.Left OrElse target.Value Is Nothing OrElse target.Key = field.Area OrElse Not Fields.Contains(field) Then Return
            BeginInvoke(New Action(Sub()
                                       Dim order = GetFieldsByArea(target.Key)
                                       order.Add(field)
                                       field.Area = target.Key
                                       For i = 0 To order.Count - 1
                                           order(i).AreaIndex = i
                                       Next
                                       RefreshData()
                                   End Sub))
        End Sub

        Public Overrides Sub Refresh()
            RefreshData()
            MyBase.Refresh()
        End Sub

        ''' <summary>
        ''' Empty body; DevExpress resizes the row area to fit its field values.
        ''' </summary>
        Public Sub BestFitRowArea()
        End Sub

        ''' <summary>
        ''' Empty body; DevExpress resizes the columns and row area to fit their contents.
        ''' </summary>
        Public Sub BestFit()
        End Sub

        ' The field's expression in the modal editor, the pivot's other fields listed beside it; OK sets it and refreshes the totals.
        Public Sub ShowUnboundExpressionEditor(field As PivotGridField)
            Dim expression = DevExpress.XtraEditors.ExpressionEditorForm.Edit(field.UnboundExpression, Fields.Where(Function(f) f IsNot field).Select(Function(f) f.FieldName))
            If expression IsNot Nothing Then field.UnboundExpression = expression : RefreshData()
        End Sub

        ' Opens the print preview window the grid's opens, with the shown totals.
        Public Sub ShowRibbonPrintPreview()
            Dim link As New DevExpress.XtraPrinting.PrintableComponentLink() With {.Component = Me}
            link.ShowRibbonPreviewDialog()
        End Sub

        Public Sub ShowPrintPreview()
            ShowRibbonPrintPreview()
        End Sub

        ' Layouts keep each field's name, caption, area, order, visibility, interval and summary.
        Public Sub SaveLayoutToStream(stream As Stream)
            Dim x As New XElement("PivotLayout", Fields.Select(Function(f) New XElement("Field",
                New XAttribute("FieldName", f.FieldName), New XAttribute("Name", f.Name), New XAttribute("Caption", f.Caption),
                New XAttribute("Area", f.Area.ToString()), New XAttribute("AreaIndex", f.AreaIndex), New XAttribute("Visible", f.Visible),
                New XAttribute("GroupInterval", f.GroupInterval.ToString()), New XAttribute("SummaryType", f.SummaryType.ToString()), New XAttribute("Width", f.Width))))
            x.Save(stream)
        End Sub

        ''' <summary>
        ''' The options argument is ignored and every field setting is always written, unlike
        ''' DevExpress, which saves only the layout parts the options select.
        ''' </summary>
        Public Sub SaveLayoutToStream(stream As Stream, options As Object)
            SaveLayoutToStream(stream)
        End Sub

        Public Sub RestoreLayoutFromStream(stream As Stream)
            Dim x = XElement.Load(stream)
            BeginUpdate()
            For Each e In x.Elements("Field")
                Dim f = Fields.FirstOrDefault(Function(p) p.Name = CStr(e.Attribute("Name")) AndAlso p.FieldName = CStr(e.Attribute("FieldName")))
                If f Is Nothing Then
                    f = New PivotGridField(CStr(e.Attribute("FieldName")), PivotArea.FilterArea) With {.Name = CStr(e.Attribute("Name"))}
                    Fields.Add(f)
                End If
                f.Caption = CStr(e.Attribute("Caption"))
                f.Area = CType([Enum].Parse(GetType(PivotArea), CStr(e.Attribute("Area"))), PivotArea)
                f.AreaIndex = CInt(e.Attribute("AreaIndex"))
                f.Visible = CBool(e.Attribute("Visible"))
                f.GroupInterval = CType([Enum].Parse(GetType(PivotGroupInterval), CStr(e.Attribute("GroupInterval"))), PivotGroupInterval)
                f.SummaryType = CType([Enum].Parse(GetType(PivotSummaryType), CStr(e.Attribute("SummaryType"))), PivotSummaryType)
                f.Width = CInt(e.Attribute("Width"))
            Next
            EndUpdate()
        End Sub

        ''' <summary>
        ''' The options argument is ignored; fields missing from the grid are always added and none
        ''' are removed. DevExpress instead follows options such as AddNewColumns and
        ''' RemoveOldColumns.
        ''' </summary>
        Public Sub RestoreLayoutFromStream(stream As Stream, options As Object)
            RestoreLayoutFromStream(stream)
        End Sub

        ' Exports write the shown totals through the grid's writers (XLS and DOCX as their placeholder).
        Private Function Shown() As DataTable
            Return DevExpress.XtraPrinting.ExportWriter.TableOf(Me)
        End Function

        Public Sub ExportToCsv(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Csv(Shown(), filePath, Nothing)
        End Sub

        Public Sub ExportToText(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Text(Shown(), filePath, Nothing)
        End Sub

        Public Sub ExportToXls(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Placeholder(Shown(), filePath, "XLS")
        End Sub

        Public Sub ExportToXlsx(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Xlsx(Shown(), filePath, Name)
        End Sub

        Public Sub ExportToPdf(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.PdfWriter.Write(Shown(), filePath, Name)
        End Sub

        Public Sub ExportToRtf(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Rtf(Shown(), filePath)
        End Sub

        Public Sub ExportToDocx(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Placeholder(Shown(), filePath, "DOCX")
        End Sub

        Public Sub ExportToHtml(filePath As String, Optional options As Object = Nothing)
            DevExpress.XtraPrinting.ExportWriter.Html(Shown(), filePath, "")
        End Sub

        ''' <summary>
        ''' Writes plain HTML to the given path rather than the single-file MHT web archive that
        ''' DevExpress produces.
        ''' </summary>
        Public Sub ExportToMht(filePath As String, Optional options As Object = Nothing)
            ExportToHtml(filePath)
        End Sub
    End Class

    Public Class PivotGridCustomTotal
        Public Property SummaryType As PivotSummaryType
    End Class

    Public Class PivotCellEventArgsBase(Of TField, TData, TCustomTotal)
        Inherits EventArgs
        Private ReadOnly _rowFields As TField()
        Private ReadOnly _colFields As TField()
        Public ReadOnly Property DataField As TField
        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property Value As Object

        Friend Sub New(dataField As TField, rowFields As TField(), colFields As TField(), columnIndex As Integer, rowIndex As Integer, value As Object)
            Me.DataField = dataField
            _rowFields = rowFields
            _colFields = colFields
            Me.ColumnIndex = columnIndex
            Me.RowIndex = rowIndex
            Me.Value = value
        End Sub

        Public Function GetRowFields() As TField()
            Return _rowFields
        End Function

        Public Function GetColumnFields() As TField()
            Return _colFields
        End Function
    End Class

    Public Delegate Sub PivotCellEventHandler(sender As Object, e As PivotCellEventArgs)

    Public Class PivotCellEventArgs
        Inherits PivotCellEventArgsBase(Of PivotGridField, Data.PivotGridViewInfoData, PivotGridCustomTotal)
        Private ReadOnly _rowKey As Object()
        Private ReadOnly _colKey As Object()

        Friend Sub New(owner As PivotGridControl, dataField As PivotGridField, rowFields As PivotGridField(), colFields As PivotGridField(), rowKey As Object(), colKey As Object(), columnIndex As Integer, rowIndex As Integer, value As Object)
            MyBase.New(dataField, rowFields, colFields, columnIndex, rowIndex, value)
            _rowKey = rowKey
            _colKey = colKey
        End Sub

        Public ReadOnly Property DisplayText As String
            Get
                Return If(DataField Is Nothing, Convert.ToString(Value), DataField.GetDisplayText(Value))
            End Get
        End Property

        Public Function GetFieldValue(field As PivotGridField) As Object
            Dim i = Array.IndexOf(GetRowFields(), field)
            If i >= 0 Then Return If(_rowKey Is Nothing, Nothing, _rowKey(i))
            i = Array.IndexOf(GetColumnFields(), field)
            If i >= 0 Then Return If(_colKey Is Nothing, Nothing, _colKey(i))
            Return Nothing
        End Function
    End Class

    Public Delegate Sub PivotCustomColumnWidthEventHandler(sender As Object, e As PivotCustomColumnWidthEventArgs)

    ' Asks a handler for the width of one data column; it sees the column's field values and cells.
    Public Class PivotCustomColumnWidthEventArgs
        Inherits EventArgs
        Private ReadOnly _owner As PivotGridControl
        Private ReadOnly _layout As PivotGridControl.PivotLayout
        Private ReadOnly _colKey As Object()
        Public ReadOnly Property DataField As PivotGridField
        Public ReadOnly Property ColumnIndex As Integer
        Public Property ColumnWidth As Integer

        Friend Sub New(owner As PivotGridControl, layout As PivotGridControl.PivotLayout, dataField As PivotGridField, colKey As Object(), columnIndex As Integer, width As Integer)
            _owner = owner
            _layout = layout
            _colKey = colKey
            Me.DataField = dataField
            Me.ColumnIndex = columnIndex
            ColumnWidth = width
        End Sub

        Public ReadOnly Property Field As PivotGridField
            Get
                Return If(_colKey Is Nothing OrElse _layout.ColFields.Count = 0, Nothing, _layout.ColFields.Last())
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return If(_colKey Is Nothing OrElse _colKey.Length = 0, Nothing, _colKey.Last())
            End Get
        End Property

        Public ReadOnly Property ColumnLineCount As Integer
            Get
                Return _layout.RowKeys.Count + 1
            End Get
        End Property

        Public Function GetColumnCellValue(lineIndex As Integer) As Object
            Dim rowKey = If(lineIndex >= 0 AndAlso lineIndex < _layout.RowKeys.Count, _layout.RowKeys(lineIndex), Nothing)
            Return _owner.Summary(_layout, DataField, rowKey, _colKey)
        End Function

        Public Function GetHigherLevelFields() As PivotGridField()
            If _colKey Is Nothing OrElse _layout.ColFields.Count < 2 Then Return New PivotGridField() {}
            Return _layout.ColFields.Take(_layout.ColFields.Count - 1).ToArray()
        End Function

        Public Function GetHigherLevelFieldValue(field As PivotGridField) As Object
            Dim i = _layout.ColFields.IndexOf(field)
            Return If(_colKey Is Nothing OrElse i < 0, Nothing, _colKey(i))
        End Function
    End Class

    Public Enum PivotGridHitTest
        None
        Cell
        Value
        HeadersArea
    End Enum

    Public Class PivotGridHitInfo
        Public Property CellInfo As PivotCellEventArgs
        Public Property HitTest As PivotGridHitTest
    End Class


    ''' Which parts of a saved pivot layout a restore applies, as the layout restore callers set them.
    Public Class PivotGridOptionsLayout
        Inherits DevExpress.Utils.OptionsLayoutBase
        Public ReadOnly Property Columns As New OptionsColumnLayout()
        Public Property AddNewGroups As Boolean
        ''' <summary>
        ''' Copies only LayoutVersion; the column and group settings of the source are left as they
        ''' were, unlike DevExpress, which copies every layout option.
        ''' </summary>
        Public Sub Assign(source As DevExpress.Utils.OptionsLayoutBase)
            If source IsNot Nothing Then LayoutVersion = source.LayoutVersion
        End Sub
    End Class

    Public Class OptionsColumnLayout
        Public Property AddNewColumns As Boolean
        Public Property RemoveOldColumns As Boolean = True
    End Class
End Namespace

Namespace DevExpress.XtraPivotGrid.Data

    Public Class PivotGridViewInfoData
    End Class

End Namespace

Namespace DevExpress.Data.PivotGrid

    Public Enum PivotSummaryType
        Count
        Sum
        Min
        Max
        Average
        StdDev
        StdDevp
        Var
        Varp
        Custom
    End Enum

    Public Enum PivotSummaryDisplayType
        [Default]
        AbsoluteVariation
        PercentVariation
        PercentOfColumn
        PercentOfRow
        PercentOfColumnGrandTotal
        PercentOfRowGrandTotal
        PercentOfGrandTotal
        RankInColumnSmallestToLargest
        RankInColumnLargestToSmallest
        RankInRowSmallestToLargest
        RankInRowLargestToSmallest
        Index
    End Enum

End Namespace
