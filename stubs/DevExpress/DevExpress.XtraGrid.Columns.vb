' Stands in for DevExpress XtraGrid.Columns: grid columns with caption, visibility, order, sorting and grouping.
Imports System.ComponentModel
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Views.Base

Namespace DevExpress.XtraGrid.Columns

    Public Class GridColumn
        Inherits Component

        Private _visibleIndex As Integer = -1
        Private _caption As String = ""
        Private _groupIndex As Integer = -1
        Friend Collection As GridColumnCollection
        Public Property FieldName As String = ""
        Public Property Name As String = ""
        Public Property Width As Integer = 75
        Public Property MinWidth As Integer = 20
        Public Property MaxWidth As Integer
        Public Property ImageIndex As Integer = -1
        Public Property ImageAlignment As StringAlignment
        Public Property Tag As Object
        Public Property UnboundType As UnboundColumnType = UnboundColumnType.Bound
        Public Property UnboundExpression As String = ""
        Public Property ColumnEdit As Object
        Public Property ShowButtonMode As ShowButtonModeEnum
        Public Property FilterMode As ColumnFilterMode
        Public ReadOnly Property OptionsColumn As New OptionsColumn()
        Public ReadOnly Property OptionsFilter As New OptionsColumnFilter()
        Public ReadOnly Property DisplayFormat As New DevExpress.Utils.FormatInfo()
        Public ReadOnly Property AppearanceCell As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property AppearanceHeader As New DevExpress.Utils.AppearanceObject()

        Public ReadOnly Property View As ColumnView
            Get
                Return If(Collection Is Nothing, Nothing, Collection.View)
            End Get
        End Property

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "")
                Changed()
            End Set
        End Property

        Public Function GetCaption() As String
            Return If(_caption = "", FieldName, _caption)
        End Function

        Public Property CustomizationCaption As String = ""

        Public Property AbsoluteIndex As Integer
            Get
                Return If(Collection Is Nothing, -1, Collection.IndexOf(Me))
            End Get
            Set(value As Integer)
                ' Moves the column to that position in its view's column collection.
                Dim owner = Collection
                If owner Is Nothing OrElse value = owner.IndexOf(Me) Then Return
                owner.Remove(Me)
                owner.Insert(Math.Max(0, Math.Min(value, owner.Count)), Me)
            End Set
        End Property

        Public ReadOnly Property ColumnType As Type
            Get
                ' Only a DataView source gives a real type here; any other source, or a field
                ' missing from its table, gives Object, unlike DevExpress, which reads the column
                ' type from whatever data source the view is bound to.
                Dim dv = TryCast(If(View Is Nothing, Nothing, View.SourceList()), DataView)
                If dv IsNot Nothing AndAlso dv.Table.Columns.Contains(FieldName) Then Return dv.Table.Columns(FieldName).DataType
                Return GetType(Object)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _visibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                If value Then
                    _visibleIndex = If(Collection Is Nothing, 0, Collection.Cast(Of GridColumn)().Where(Function(c) c.Visible).Select(Function(c) c._visibleIndex + 1).DefaultIfEmpty(0).Max())
                Else
                    _visibleIndex = -1
                End If
                Changed()
            End Set
        End Property

        ' Setting a visible index places the column there and moves the ones at or after it along.
        Public Property VisibleIndex As Integer
            Get
                If _visibleIndex < 0 OrElse Collection Is Nothing Then Return _visibleIndex
                Return Collection.Cast(Of GridColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c._visibleIndex).ToList().IndexOf(Me)
            End Get
            Set(value As Integer)
                If value < 0 Then
                    _visibleIndex = -1
                ElseIf Collection Is Nothing Then
                    _visibleIndex = value
                Else
                    Dim others = Collection.Cast(Of GridColumn)().Where(Function(c) c.Visible AndAlso c IsNot Me).OrderBy(Function(c) c._visibleIndex).ToList()
                    others.Insert(Math.Min(value, others.Count), Me)
                    For i = 0 To others.Count - 1
                        others(i)._visibleIndex = i
                    Next
                End If
                Changed()
            End Set
        End Property

        Public Property SortOrder As ColumnSortOrder
            Get
                If View Is Nothing Then Return ColumnSortOrder.None
                Dim k = View.SortInfo.Keys().FirstOrDefault(Function(x) x.Key Is Me)
                Return If(k.Key Is Nothing, ColumnSortOrder.None, k.Value)
            End Get
            Set(value As ColumnSortOrder)
                If View Is Nothing Then Return
                Dim s = SortEntry()
                If value = ColumnSortOrder.None Then
                    If s IsNot Nothing Then View.SortInfo.Remove(s)
                ElseIf s Is Nothing Then
                    View.SortInfo.Add(Me, value)
                Else
                    s.SortOrder = value
                    View.Resort()
                End If
            End Set
        End Property

        Public Property SortIndex As Integer
            Get
                Dim s = SortEntry()
                Return If(s Is Nothing, -1, View.SortInfo.IndexOf(s))
            End Get
            Set(value As Integer)
                If View Is Nothing Then Return
                Dim s = SortEntry()
                If value < 0 Then
                    If s IsNot Nothing Then View.SortInfo.Remove(s)
                    Return
                End If
                If s Is Nothing Then s = New GridColumnSortInfo(Me, ColumnSortOrder.Ascending) Else View.SortInfo.Remove(s)
                View.SortInfo.Insert(Math.Min(value, View.SortInfo.Count), s)
            End Set
        End Property

        ' Grouped columns sort ahead of the others, in group order.
        Public Property GroupIndex As Integer
            Get
                Return _groupIndex
            End Get
            Set(value As Integer)
                _groupIndex = value
                If View Is Nothing Then Return
                Dim s = SortEntry()
                If value >= 0 Then
                    If s Is Nothing Then s = New GridColumnSortInfo(Me, ColumnSortOrder.Ascending) Else View.SortInfo.Remove(s)
                    Dim pos = View.SortInfo.Cast(Of GridColumnSortInfo)().Count(Function(x) x.Column.GroupIndex >= 0 AndAlso x.Column.GroupIndex < value)
                    View.SortInfo.Insert(pos, s)
                Else
                    View.Resort()
                End If
            End Set
        End Property

        Public Sub UnGroup()
            GroupIndex = -1
        End Sub

        Private Function SortEntry() As GridColumnSortInfo
            If View Is Nothing Then Return Nothing
            Return View.SortInfo.Cast(Of GridColumnSortInfo)().FirstOrDefault(Function(s) s.Column Is Me)
        End Function

        Friend Function FormatValue(v As Object) As String
            Return DisplayFormat.GetDisplayText(v)
        End Function

        ' Sizes this shown column alone to its caption and cells; the column keeps the width.
        Public Sub BestFit()
            ' This stub does nothing unless its view is the grid's main view and the field is a
            ' column of grid.Table, whose own column it auto-sizes and then copies the width from;
            ' DevExpress fits a column's width to its header and cell text.
            Dim grid = If(View Is Nothing, Nothing, View.GridControl)
            If grid Is Nothing OrElse grid.MainView IsNot View OrElse Not grid.Table.Columns.Contains(FieldName) Then Return
            Dim shown = grid.Table.Columns(FieldName)
            grid.Table.AutoResizeColumn(shown.Index, DataGridViewAutoSizeColumnMode.AllCells)
            Width = shown.Width
        End Sub

        Private Sub Changed()
            If View IsNot Nothing AndAlso Not Collection.Updating Then View.RefreshData()
        End Sub

        Public Overrides Function ToString() As String
            Return GetCaption()
        End Function
    End Class

    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AllowFocus As Boolean = True
        ''' <summary>
        ''' DevExpress types AllowSort and AllowGroup as DefaultBoolean with a default of Default;
        ''' here they are Object and start as Nothing.
        ''' </summary>
        Public Property AllowSort As Object
        Public Property AllowGroup As Object
        Public Property AllowMove As Boolean = True
        Public Property AllowSize As Boolean = True
        Public Property FixedWidth As Boolean
        Public Property ShowInCustomizationForm As Boolean = True
        Public Property ShowCaption As Boolean = True
    End Class

    Public Class OptionsColumnFilter
        Public Property AllowFilter As Boolean = True
        Public Property AllowAutoFilter As Boolean = True
        Public Property FilterPopupMode As Object
    End Class

    Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)

        Friend ReadOnly View As ColumnView
        Friend Updating As Boolean

        Public Sub New(view As ColumnView)
            Me.View = view
        End Sub

        Friend Sub BeginUpdate()
            Updating = True
        End Sub

        Friend Sub EndUpdate()
            Updating = False
            If View IsNot Nothing Then View.RefreshData()
        End Sub

        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property

        Public Function ColumnByFieldName(fieldName As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function ColumnByName(name As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overloads Function Contains(fieldName As String) As Boolean
            Return ColumnByFieldName(fieldName) IsNot Nothing
        End Function

        Public Overloads Function Add() As GridColumn
            Dim c As New GridColumn()
            Add(c)
            Return c
        End Function

        Public Function AddField(fieldName As String) As GridColumn
            Dim c As New GridColumn() With {.FieldName = fieldName}
            Add(c)
            Return c
        End Function

        Public Function AddVisible(fieldName As String) As GridColumn
            Dim c = AddField(fieldName)
            c.Visible = True
            Return c
        End Function

        Public Function AddVisible(fieldName As String, caption As String) As GridColumn
            Dim c = AddVisible(fieldName)
            c.Caption = caption
            Return c
        End Function

        Public Sub AddRange(columns As GridColumn())
            For Each c In columns
                Add(c)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            ' The real grid makes no columns from the data source before it is initialized, nor then where the code has added its own.
            If View IsNot Nothing AndAlso View.AutoColumns AndAlso Not Updating Then
                View.AutoColumns = False
                Updating = True
                Clear()
                Updating = False
                index = 0
            End If
            item.Collection = Me
            MyBase.InsertItem(index, item)
            If View IsNot Nothing AndAlso Not Updating Then View.RefreshData()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim c = Me(index)
            If View IsNot Nothing Then
                For Each s In View.SortInfo.Where(Function(x) x.Column Is c).ToList()
                    View.SortInfo.Remove(s)
                Next
            End If
            MyBase.RemoveItem(index)
            c.Collection = Nothing
            If View IsNot Nothing AndAlso Not Updating Then View.RefreshData()
        End Sub

        Protected Overrides Sub ClearItems()
            If View IsNot Nothing Then View.SortInfo.Clear()
            For Each c In Me
                c.Collection = Nothing
            Next
            MyBase.ClearItems()
            If View IsNot Nothing AndAlso Not Updating Then View.RefreshData()
        End Sub
    End Class

    Public Class GridColumnSortInfo
        Public Property Column As GridColumn
        Public Property SortOrder As ColumnSortOrder

        Public Sub New(column As GridColumn, sortOrder As ColumnSortOrder)
            Me.Column = column
            Me.SortOrder = sortOrder
        End Sub
    End Class

    ' Columns sorted together as one entry of the sort list; each keeps its own order.
    Public Class GridMergedColumnSortInfo
        Inherits GridColumnSortInfo
        Public ReadOnly Property Columns As New List(Of GridColumn)()
        Friend ReadOnly Orders As New List(Of ColumnSortOrder)()

        Public Sub New(columns As GridColumn(), sortOrders As ColumnSortOrder())
            MyBase.New(If(columns.Length > 0, columns(0), Nothing), If(sortOrders.Length > 0, sortOrders(0), ColumnSortOrder.Ascending))
            For i = 0 To columns.Length - 1
                Me.Columns.Add(columns(i))
                Orders.Add(If(i < sortOrders.Length, sortOrders(i), ColumnSortOrder.Ascending))
            Next
        End Sub
    End Class

    ' The view's sort list; grouped columns come first. Any change re-sorts the rows.
    Public Class GridColumnSortInfoCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumnSortInfo)

        Private ReadOnly _view As ColumnView

        Public Sub New(view As ColumnView)
            _view = view
        End Sub

        Public Shadows Function Add(column As GridColumn, sortOrder As ColumnSortOrder) As GridColumnSortInfo
            Dim s As New GridColumnSortInfo(column, sortOrder)
            Add(s)
            Return s
        End Function

        Public Shadows Function Add(info As GridColumnSortInfo) As GridColumnSortInfo
            MyBase.Add(info)
            Return info
        End Function

        ' Each column with its order, merged entries opened up.
        Friend Function Keys() As List(Of KeyValuePair(Of GridColumn, ColumnSortOrder))
            Dim r As New List(Of KeyValuePair(Of GridColumn, ColumnSortOrder))()
            For Each s In Me
                Dim m = TryCast(s, GridMergedColumnSortInfo)
                If m Is Nothing Then
                    r.Add(New KeyValuePair(Of GridColumn, ColumnSortOrder)(s.Column, s.SortOrder))
                Else
                    For i = 0 To m.Columns.Count - 1
                        r.Add(New KeyValuePair(Of GridColumn, ColumnSortOrder)(m.Columns(i), m.Orders(i)))
                    Next
                End If
            Next
            Return r
        End Function

        Public ReadOnly Property GroupCount As Integer
            Get
                Return Enumerable.Count(Me, Function(s) s.Column IsNot Nothing AndAlso s.Column.GroupIndex >= 0)
            End Get
        End Property

        Public Sub ClearSorting()
            For Each s In Me.Where(Function(x) x.Column Is Nothing OrElse x.Column.GroupIndex < 0).ToList()
                Remove(s)
            Next
        End Sub

        Public Sub ClearAndAddRange(infos As GridColumnSortInfo())
            Clear()
            For Each s In infos
                MyBase.Add(s)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumnSortInfo)
            Dim old = Me.FirstOrDefault(Function(s) s.Column Is item.Column)
            If old IsNot Nothing AndAlso Not TypeOf item Is GridMergedColumnSortInfo Then
                Dim at = IndexOf(old)
                MyBase.RemoveItem(at)
                If at < index Then index -= 1
            End If
            MyBase.InsertItem(Math.Min(index, Count), item)
            _view.Resort()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            _view.Resort()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _view.Resort()
        End Sub
    End Class

End Namespace
