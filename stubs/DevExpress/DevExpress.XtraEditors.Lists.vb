' Stands in for DevExpress DevExpress.XtraEditors (list boxes): ListBoxControl, CheckedListBoxControl and ImageListBoxControl on Windows Forms list boxes.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors

    Public Enum CheckMode
        [Default]
        [Single]
        Multiple
    End Enum

    Public Class ListBoxDrawItemEventArgs
        Inherits EventArgs
        Public Sub New(g As Graphics, appearance As AppearanceObject, bounds As Rectangle, item As Object, index As Integer, state As DrawItemState)
            Graphics = g : Me.Appearance = appearance : Me.Bounds = bounds : Me.Item = item : Me.Index = index : Me.State = state
        End Sub
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property Cache As New DevExpress.Utils.Drawing.GraphicsCache()
        Public ReadOnly Property Appearance As AppearanceObject
        Public ReadOnly Property Bounds As Rectangle
        Public ReadOnly Property Item As Object
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property State As DrawItemState
        Public Property Handled As Boolean
        Public Sub DefaultDraw()
        End Sub
    End Class

    Public Delegate Sub ListBoxDrawItemEventHandler(sender As Object, e As ListBoxDrawItemEventArgs)

    Public Class ListBoxControl
        Inherits ListBox
        Public Event DrawItem2 As ListBoxDrawItemEventHandler
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public Property HotTrackItems As Boolean
        Public Property HighlightedItemStyle As Integer
        Public Property IncrementalSearch As Boolean
        Public Property SortOrder As SortOrder
        Public Property ItemAutoHeight As Boolean
        Public Property ItemPadding As Padding
        Public Property ContextButtonOptions As Object
        Public Property AllowHtmlDraw As DefaultBoolean
        Public Property ToolTip As String
        Public Property ShowFocusRect As Boolean = True
        Public Property BorderStyle2 As BorderStyles
        Public ReadOnly Property Templates As New List(Of DevExpress.XtraEditors.TableLayout.ItemTemplateBase)()
        Public ReadOnly Property ItemCount As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Sub UnSelectAll()
            ClearSelected()
        End Sub
        Public Sub SelectAll()
            For i = 0 To Items.Count - 1 : SetSelected(i, True) : Next
        End Sub
        Public Function GetItem(index As Integer) As Object
            Return Items(index)
        End Function
        Public Function GetItemValue(index As Integer) As Object
            Dim i = Items(index)
            Return If(TypeOf i Is ListBoxItem, DirectCast(i, ListBoxItem).Value, i)
        End Function
        Public Function GetItemText(index As Integer) As String
            Return Convert.ToString(Items(index))
        End Function
        Public Function GetItemRectangle(index As Integer) As Rectangle
            Return MyBase.GetItemRectangle(index)
        End Function
        Public Sub MakeItemVisible(index As Integer)
            If index >= 0 AndAlso index < Items.Count Then TopIndex = index
        End Sub
    End Class

    Public Class ImageListBoxControl
        Inherits ListBoxControl
        Public Property ImageList As Object
        Public Property ImageIndexMember As String
    End Class

    Public Class CustomizeTemplatedItemEventArgs
        Inherits EventArgs
        Public Sub New(index As Integer, value As Object, item As DevExpress.XtraEditors.TableLayout.TemplatedItem)
            Me.Index = index : Me.Value = value : TemplatedItem = item
        End Sub
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Value As Object
        Public ReadOnly Property TemplatedItem As DevExpress.XtraEditors.TableLayout.TemplatedItem
    End Class

    Public Delegate Sub CustomizeTemplatedItemEventHandler(sender As Object, e As CustomizeTemplatedItemEventArgs)

    ''' The items of a checked list; values put in become CheckedListBoxItem and are shown by the list.
    Public Class CheckedListBoxItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of CheckedListBoxItem)
        Private ReadOnly _owner As CheckedListBoxControl
        Public Sub New(owner As CheckedListBoxControl)
            _owner = owner
        End Sub
        Public Overloads Function Add(value As Object) As Integer
            MyBase.Add(If(TryCast(value, CheckedListBoxItem), New CheckedListBoxItem(value) With {.Plain = True}))
            Return Count - 1
        End Function
        Public Overloads Function Add(value As Object, isChecked As Boolean) As Integer
            MyBase.Add(New CheckedListBoxItem(value, isChecked)) : Return Count - 1
        End Function
        Public Overloads Function Add(value As Object, state As CheckState) As Integer
            MyBase.Add(New CheckedListBoxItem(value, Nothing, state)) : Return Count - 1
        End Function
        Public Overloads Function Add(value As Object, description As String) As Integer
            MyBase.Add(New CheckedListBoxItem(value, description)) : Return Count - 1
        End Function
        Public Overloads Function Add(value As Object, description As String, state As CheckState, enabled As Boolean) As Integer
            MyBase.Add(New CheckedListBoxItem(value, description, state, enabled)) : Return Count - 1
        End Function
        Public Sub AddRange(items As Object())
            For Each i In items : Add(i) : Next
        End Sub
        Public Sub BeginUpdate()
            _owner?.BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            _owner?.EndUpdate()
        End Sub
        Public Overloads Function IndexOf(value As Object) As Integer
            For i = 0 To Count - 1
                If Me(i) Is value OrElse Object.Equals(Me(i).Value, value) Then Return i
            Next
            Return -1
        End Function
        Public Overloads Function Contains(value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overloads Sub Remove(value As Object)
            Dim i = IndexOf(value)
            If i >= 0 Then RemoveAt(i)
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As CheckedListBoxItem)
            MyBase.InsertItem(index, item)
            If _owner Is Nothing Then Return
            _owner.BaseItems.Insert(index, item)
            _owner.SetBaseCheck(index, item.CheckState)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            _owner?.BaseItems.RemoveAt(index)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _owner?.BaseItems.Clear()
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As CheckedListBoxItem)
            MyBase.SetItem(index, item)
            If _owner IsNot Nothing Then _owner.BaseItems(index) = item
        End Sub
        Public Function GetCheckedValues() As List(Of Object)
            Return Me.Where(Function(i) i.CheckState = CheckState.Checked).Select(Function(i) i.Value).ToList()
        End Function
    End Class

    ''' A checked list whose items carry Value, Description and CheckState; ItemCheck comes after the change.
    Public Class CheckedListBoxControl
        Inherits CheckedListBox
        Private _raising As Boolean
        Public Shadows Event ItemCheck As ItemCheckEventHandler
        Public Event ItemChecking As ItemCheckingEventHandler
        Public Event CustomizeItem As CustomizeTemplatedItemEventHandler
        Public Sub New()
            Items = New CheckedListBoxItemCollection(Me)
        End Sub
        Public Shadows ReadOnly Property Items As CheckedListBoxItemCollection
        Friend ReadOnly Property BaseItems As ObjectCollection
            Get
                Return MyBase.Items
            End Get
        End Property
        Friend Sub SetBaseCheck(index As Integer, state As CheckState)
            _raising = True
            Try
                MyBase.SetItemCheckState(index, state)
            Finally
                _raising = False
            End Try
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public ReadOnly Property Templates As New List(Of DevExpress.XtraEditors.TableLayout.ItemTemplateBase)()
        Public Property CheckMode As CheckMode
        Public Property IncrementalSearch As Boolean
        Public Property SortOrder As SortOrder
        Public Property HotTrackItems As Boolean
        Public Property ItemPadding As Padding
        Public Property ShowFocusRect As Boolean = True
        Public Property CheckStyle As Integer
        Public Property AllowGrayed As Boolean
        Public Property DataSource2 As Object
        ' The checked entries: values added plainly come back as those values, items as items.
        Public Shadows ReadOnly Property CheckedItems As List(Of Object)
            Get
                Return Items.Where(Function(i) i.CheckState = CheckState.Checked).Select(Function(i) If(i.Plain, i.Value, CObj(i))).ToList()
            End Get
        End Property
        Public Shadows ReadOnly Property CheckedIndices As List(Of Integer)
            Get
                Return Enumerable.Range(0, Items.Count).Where(Function(i) Items(i).CheckState = CheckState.Checked).ToList()
            End Get
        End Property
        Public ReadOnly Property CheckedItemsCount As Integer
            Get
                Return CheckedItems.Count
            End Get
        End Property
        Public ReadOnly Property ItemCount As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Shadows Function GetItemChecked(index As Integer) As Boolean
            Return Items(index).CheckState = CheckState.Checked
        End Function
        Public Shadows Function GetItemCheckState(index As Integer) As CheckState
            Return Items(index).CheckState
        End Function
        Public Shadows Sub SetItemChecked(index As Integer, value As Boolean)
            SetItemCheckState(index, If(value, CheckState.Checked, CheckState.Unchecked))
        End Sub
        Public Shadows Sub SetItemCheckState(index As Integer, state As CheckState)
            MyBase.SetItemCheckState(index, state)
        End Sub
        Public Function GetItemValue(index As Integer) As Object
            Return Items(index).Value
        End Function
        Public Function GetItemText(index As Integer) As String
            Return Items(index).ToString()
        End Function
        Public Sub CheckAll()
            For i = 0 To Items.Count - 1 : SetItemChecked(i, True) : Next
        End Sub
        Public Sub UnCheckAll()
            For i = 0 To Items.Count - 1 : SetItemChecked(i, False) : Next
        End Sub
        Public Sub UnSelectAll()
            ClearSelected()
        End Sub
        Public Sub SelectAll()
            For i = 0 To Items.Count - 1 : SetSelected(i, True) : Next
        End Sub
        Protected Overrides Sub OnItemCheck(ice As System.Windows.Forms.ItemCheckEventArgs)
            MyBase.OnItemCheck(ice)
            Dim item = Items(ice.Index)
            If _raising Then item.CheckState = ice.NewValue : Return
            If Not item.Enabled Then ice.NewValue = ice.CurrentValue : Return
            Dim ce As New ItemCheckingEventArgs(ice.Index, ice.NewValue, ice.CurrentValue)
            RaiseEvent ItemChecking(Me, ce)
            If ce.Cancel Then ice.NewValue = ice.CurrentValue : Return
            ice.NewValue = ce.NewValue
            item.CheckState = ce.NewValue
            RaiseEvent ItemCheck(Me, New ItemCheckEventArgs(ice.Index, ce.NewValue))
        End Sub
        Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
            If e.Index >= 0 AndAlso e.Index < Items.Count Then
                RaiseEvent CustomizeItem(Me, New CustomizeTemplatedItemEventArgs(e.Index, Items(e.Index).Value, New DevExpress.XtraEditors.TableLayout.TemplatedItem(Templates.FirstOrDefault())))
            End If
            MyBase.OnDrawItem(e)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraEditors.TableLayout

    Public Class TableDefinitionBase
        Public Property Length As New TableDefinitionLength()
    End Class

    Public Class TableDefinitionLength
        Public Property Value As Double
        Public Property Type As Integer
    End Class

    Public Class TableRowDefinition
        Inherits TableDefinitionBase
    End Class

    Public Class TableColumnDefinition
        Inherits TableDefinitionBase
    End Class

    Public Class TemplatedItemElement
        Public Property FieldName As String
        Public Property Text As String
        Public Property TextAlignment As Integer
        Public Property TextLocation As Point
        Public Property ColumnIndex As Integer
        Public Property RowIndex As Integer
        Public Property ImageAlignment As Integer
        Public Property ImageToTextAlignment As Integer
        Public Property ImageScaleMode As Integer
        Public Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public Property Visible As Boolean = True
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class ItemTemplateBase
        Public Property Name As String
        Public ReadOnly Property Elements As New List(Of TemplatedItemElement)()
        Public ReadOnly Property Columns As New List(Of TableColumnDefinition)()
        Public ReadOnly Property Rows As New List(Of TableRowDefinition)()
    End Class

    ''' One item drawn from a template; its elements are copies the handler may change.
    Public Class TemplatedItem
        Public Sub New(template As ItemTemplateBase)
            If template IsNot Nothing Then
                For Each e In template.Elements
                    Elements.Add(New TemplatedItemElement() With {.FieldName = e.FieldName, .Text = e.Text, .ColumnIndex = e.ColumnIndex, .RowIndex = e.RowIndex})
                Next
            End If
            While Elements.Count < 2 : Elements.Add(New TemplatedItemElement()) : End While
        End Sub
        Public ReadOnly Property Elements As New List(Of TemplatedItemElement)()
    End Class

End Namespace
