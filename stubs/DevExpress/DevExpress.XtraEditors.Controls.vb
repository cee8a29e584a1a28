' Stands in for DevExpress DevExpress.XtraEditors.Controls: editor buttons, list items, event arguments and enums.
Imports System.ComponentModel

Namespace DevExpress.XtraEditors.Controls

    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
        Flat
        HotFlat
        UltraFlat
        Style3D
        Office2003
    End Enum

    Public Enum PaintStyles
        [Default]
        Light
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
        HideTextEditor
    End Enum

    Public Enum ButtonPredefines
        Glyph = -2
        Ellipsis = -1
        Close = 0
        Right = 1
        Left = 2
        Up = 3
        Down = 4
        Combo = 5
        Minus = 6
        Plus = 7
        OK = 8
        Delete = 9
        Undo = 10
        Redo = 11
        Search = 12
        Clear = 13
        SpinUp = 14
        SpinDown = 15
        SpinRight = 16
        SpinLeft = 17
        DropDown = 18
        OutdentIndent = 19
        MoveUp = 20
        MoveDown = 21
    End Enum

    Public Enum ProgressViewStyle
        Broken
        Solid
    End Enum

    Public Enum CameraMenuItemVisibility
        [Auto]
        Always
        Never
    End Enum

    Public Enum PictureSizeMode
        Clip
        Stretch
        Zoom
        StretchHorizontal
        StretchVertical
        Squeeze
    End Enum

    Public Class EditorButton
        Public Sub New()
        End Sub
        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub
        Public Sub New(kind As ButtonPredefines, caption As String)
            Me.New(kind) : Me.Caption = caption
        End Sub
        ''' <summary>
        ''' This overload uses only the kind, caption, width, enabled, visible, isLeft, toolTip,
        ''' tag, superTip and shortcut arguments. It drops imageOptions, the four appearance objects
        ''' and toolTipAnchor, whereas DevExpress applies them to the new button.
        ''' </summary>
        Public Sub New(kind As ButtonPredefines, caption As String, width As Integer, enabled As Boolean, visible As Boolean, isLeft As Boolean, imageOptions As EditorButtonImageOptions, shortcut As DevExpress.Utils.KeyShortcut, appearance As DevExpress.Utils.AppearanceObject, appearanceHovered As DevExpress.Utils.AppearanceObject, appearancePressed As DevExpress.Utils.AppearanceObject, appearanceDisabled As DevExpress.Utils.AppearanceObject, toolTip As String, tag As Object, superTip As DevExpress.Utils.SuperToolTip, toolTipAnchor As DevExpress.Utils.ToolTipAnchor)
            Me.New(kind, caption)
            Me.Width = width : Me.Enabled = enabled : Me.Visible = visible : Me.IsLeft = isLeft : Me.ToolTip = toolTip : Me.Tag = tag : Me.SuperTip = superTip : Me.Shortcut = shortcut
        End Sub
        Public Property Kind As ButtonPredefines = ButtonPredefines.Ellipsis
        Public Property Caption As String = ""
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property ToolTip As String = ""
        Public Property Width As Integer = -1
        Public Property IsDefaultButton As Boolean
        Public Property IsLeft As Boolean
        Public Property Image As Image
        Public Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public Property Shortcut As Object
        Public Property SuperTip As DevExpress.Utils.SuperToolTip
        Friend Collection As EditorButtonCollection
        Public ReadOnly Property Index As Integer
            Get
                Return If(Collection Is Nothing, -1, Collection.IndexOf(Me))
            End Get
        End Property
    End Class

    Public Class EditorButtonImageOptions
        Inherits DevExpress.Utils.ToolTipItemImageOptions
        Public Property Location As Integer
    End Class

    Public Class EditorButtonCollection
        Inherits System.Collections.ObjectModel.Collection(Of EditorButton)
        Protected Overrides Sub InsertItem(index As Integer, item As EditorButton)
            item.Collection = Me
            MyBase.InsertItem(index, item)
        End Sub
        Public Sub AddRange(items As EditorButton())
            For Each b In items : Add(b) : Next
        End Sub
        Public Shadows Function Add(b As EditorButton) As Integer
            MyBase.Add(b) : Return Count - 1
        End Function
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
        Public Sub New(button As EditorButton)
            Me.Button = button
        End Sub
        Public ReadOnly Property Button As EditorButton
    End Class

    Public Delegate Sub ButtonPressedEventHandler(sender As Object, e As ButtonPressedEventArgs)

    Public Class ChangingEventArgs
        Inherits CancelEventArgs
        Public Sub New(oldValue As Object, newValue As Object)
            Me.OldValue = oldValue : Me.NewValue = newValue
        End Sub
        Public ReadOnly Property OldValue As Object
        Public Property NewValue As Object
    End Class

    Public Delegate Sub ChangingEventHandler(sender As Object, e As ChangingEventArgs)

    Public Class ConvertEditValueEventArgs
        Inherits EventArgs
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Property Value As Object
        Public Property Handled As Boolean
    End Class

    Public Class CustomDisplayTextEventArgs
        Inherits EventArgs
        Public Sub New(value As Object, text As String)
            Me.Value = value : DisplayText = text
        End Sub
        Public ReadOnly Property Value As Object
        Public Property DisplayText As String
    End Class

    Public Class ComboBoxItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Property Value As Object
        Public Overrides Function ToString() As String
            Return Convert.ToString(Value)
        End Function
    End Class

    ''' The items of a combo box; plain objects or ComboBoxItem/ImageComboBoxItem.
    Public Class ComboBoxItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of Object)
        Public Event CollectionChanged As CollectionChangeEventHandler
        Private _update As Integer
        Public Sub AddRange(items As IEnumerable)
            BeginUpdate()
            For Each i In items : Add(i) : Next
            EndUpdate()
        End Sub
        Public Shadows Function Add(item As Object) As Integer
            MyBase.Add(item) : Return Count - 1
        End Function
        Public Sub BeginUpdate()
            _update += 1
        End Sub
        Public Sub EndUpdate()
            _update -= 1 : Changed()
        End Sub
        Public Sub CancelUpdate()
            _update -= 1
        End Sub
        Public Overloads Function IndexOf(value As Object) As Integer
            For i = 0 To Count - 1
                If Object.Equals(Me(i), value) Then Return i
                Dim c = TryCast(Me(i), ComboBoxItem)
                If c IsNot Nothing AndAlso Object.Equals(c.Value, value) Then Return i
            Next
            Return -1
        End Function
        Protected Overrides Sub InsertItem(index As Integer, item As Object)
            MyBase.InsertItem(index, item) : Changed()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : Changed()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : Changed()
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As Object)
            MyBase.SetItem(index, item) : Changed()
        End Sub
        Private Sub Changed()
            If _update = 0 Then RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(CollectionChangeAction.Refresh, Nothing))
        End Sub
    End Class

    Public Class ImageComboBoxItem
        Inherits ComboBoxItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object)
            MyBase.New(value) : Description = Convert.ToString(value)
        End Sub
        Public Sub New(description As String, value As Object)
            MyBase.New(value) : Me.Description = description
        End Sub
        Public Sub New(description As String, value As Object, imageIndex As Integer)
            Me.New(description, value) : Me.ImageIndex = imageIndex
        End Sub
        Public Sub New(description As String, imageIndex As Integer)
            Me.New(description, description, imageIndex)
        End Sub
        Public Property Description As String
        Public Property ImageIndex As Integer = -1
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Public Class ImageComboBoxItemCollection
        Inherits ComboBoxItemCollection
        Public Overloads Sub Add(description As String, value As Object, imageIndex As Integer)
            MyBase.Add(New ImageComboBoxItem(description, value, imageIndex))
        End Sub
        Public Function GetItem(value As Object) As ImageComboBoxItem
            For Each i In Me
                Dim c = TryCast(i, ImageComboBoxItem)
                If c IsNot Nothing AndAlso Object.Equals(c.Value, value) Then Return c
            Next
            Return Nothing
        End Function
    End Class

    Public Class ListBoxItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Property Value As Object
        Public Property Tag As Object
        Public Overrides Function ToString() As String
            Return Convert.ToString(Value)
        End Function
    End Class

    Public Class ImageListBoxItem
        Inherits ListBoxItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object)
            MyBase.New(value)
        End Sub
        Public Sub New(value As Object, imageIndex As Integer)
            MyBase.New(value) : Me.ImageIndex = imageIndex
        End Sub
        Public Sub New(value As Object, description As String, imageIndex As Integer)
            Me.New(value, imageIndex) : Me.Description = description
        End Sub
        Public Property Description As String
        Public Property ImageIndex As Integer = -1
        Public Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Description), MyBase.ToString(), Description)
        End Function
    End Class

    Public Class CheckedListBoxItem
        Inherits ListBoxItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object)
            MyBase.New(value)
        End Sub
        Public Sub New(value As Object, isChecked As Boolean)
            MyBase.New(value) : CheckState = If(isChecked, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked)
        End Sub
        Public Sub New(value As Object, description As String)
            MyBase.New(value) : Me.Description = description
        End Sub
        Public Sub New(value As Object, state As CheckState)
            MyBase.New(value) : CheckState = state
        End Sub
        Public Sub New(value As Object, state As CheckState, enabled As Boolean)
            MyBase.New(value) : CheckState = state : Me.Enabled = enabled
        End Sub
        Public Sub New(value As Object, description As String, state As CheckState)
            Me.New(value, description) : CheckState = state
        End Sub
        Public Sub New(value As Object, description As String, state As CheckState, enabled As Boolean)
            Me.New(value, description, state) : Me.Enabled = enabled
        End Sub
        Public Property Description As String
        Public Property CheckState As CheckState
        Friend Plain As Boolean
        Public Property Enabled As Boolean = True
        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Description), MyBase.ToString(), Description)
        End Function
    End Class

    Public Class ItemCheckEventArgs
        Inherits EventArgs
        Public Sub New(index As Integer, state As CheckState)
            Me.Index = index : Me.State = state
        End Sub
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property State As CheckState
    End Class

    Public Delegate Sub ItemCheckEventHandler(sender As Object, e As ItemCheckEventArgs)

    Public Class ItemCheckingEventArgs
        Inherits CancelEventArgs
        Public Sub New(index As Integer, newValue As CheckState, oldValue As CheckState)
            Me.Index = index : Me.NewValue = newValue : Me.OldValue = oldValue
        End Sub
        Public ReadOnly Property Index As Integer
        Public Property NewValue As CheckState
        Public ReadOnly Property OldValue As CheckState
    End Class

    Public Delegate Sub ItemCheckingEventHandler(sender As Object, e As ItemCheckingEventArgs)

    Public Class RadioGroupItem
        Public Sub New()
        End Sub
        Public Sub New(value As Object, description As String)
            Me.Value = value : Me.Description = description
        End Sub
        Public Property Value As Object
        Public Property Description As String
        Public Property Enabled As Boolean = True
        Public Property Tag As Object
    End Class

    Public Class RadioGroupItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of RadioGroupItem)
        Public Sub AddRange(items As RadioGroupItem())
            For Each i In items : Add(i) : Next
        End Sub
        Public Function GetItemIndexByValue(value As Object) As Integer
            For i = 0 To Count - 1
                If Object.Equals(Me(i).Value, value) Then Return i
            Next
            Return -1
        End Function
    End Class

    Public Class LookUpColumnInfo
        Public Sub New()
        End Sub
        Public Sub New(fieldName As String)
            Me.FieldName = fieldName : Caption = fieldName
        End Sub
        Public Sub New(fieldName As String, caption As String)
            Me.FieldName = fieldName : Me.Caption = caption
        End Sub
        Public Sub New(fieldName As String, caption As String, width As Integer)
            Me.New(fieldName, caption) : Me.Width = width
        End Sub
        Public Property FieldName As String
        Public Property Caption As String
        Public Property Width As Integer
        Public Property Visible As Boolean = True
    End Class

    Public Class LookUpColumnInfoCollection
        Inherits System.Collections.ObjectModel.Collection(Of LookUpColumnInfo)
        Public Sub AddRange(items As LookUpColumnInfo())
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    Public Class CloseUpEventArgs
        Inherits EventArgs
        Public Sub New(accept As Boolean)
            Me.AcceptValue = accept
        End Sub
        Public Property AcceptValue As Boolean
        Public Property Value As Object
    End Class

    Public Class ClosedEventArgs
        Inherits EventArgs
        Public Property CloseMode As Integer
    End Class

End Namespace
