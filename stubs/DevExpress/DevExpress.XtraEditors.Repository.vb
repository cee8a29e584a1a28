' Stands in for DevExpress DevExpress.XtraEditors.Repository: the settings objects behind each editor (Properties).
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Repository

    ''' Settings of one editor; an editor applies them on screen when they change.
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize
        Public Event EditValueChanged As EventHandler
        Public Event EditValueChanging As ChangingEventHandler
        Public Event Enter As EventHandler
        Public Event Leave As EventHandler
        Public Event Validating As CancelEventHandler
        Public Event CustomDisplayText As EventHandler(Of CustomDisplayTextEventArgs)
        Public Event Click As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyPress As KeyPressEventHandler
        Public Event PropertiesChanged As EventHandler
        Friend Owner As Control
        Public Property Name As String = ""
        Public Property Tag As Object
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceFocused As New AppearanceObject()
        Public ReadOnly Property AppearanceDisabled As New AppearanceObject()
        Public ReadOnly Property AppearanceReadOnly As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public Property AutoHeight As Boolean = True
        Public Property AllowFocused As Boolean = True
        Public Property AllowHtmlDraw As DefaultBoolean
        Public Property AccessibleName As String
        Public Property ExportMode As Integer
        Public Property NullText As String = ""
        Public Property BorderStyle As BorderStyles
        Public Property ContextImageOptions As New ToolTipItemImageOptions()
        Public ReadOnly Property DisplayFormat As New FormatInfo()
        Public ReadOnly Property EditFormat As New FormatInfo()
        Private _readOnly As Boolean
        ''' <summary>
        ''' In this stub only a few setters raise PropertiesChanged: ReadOnly, MaxLength,
        ''' PasswordChar, UseSystemPasswordChar, CharacterCasing, TextEditStyle, ScrollBars,
        ''' WordWrap and the check edit's Caption. Every other auto-property changes silently, while
        ''' a DevExpress repository item notifies its editor when its settings change.
        ''' </summary>
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value : OnPropertiesChanged()
            End Set
        End Property
        Private _value As Object
        ' The value of the editor that uses these settings, or the value last put here.
        Public Property EditValue As Object
            Get
                Dim b = TryCast(Owner, BaseEdit)
                Return If(b IsNot Nothing, b.EditValue, _value)
            End Get
            Set(value As Object)
                _value = value
                Dim b = TryCast(Owner, BaseEdit)
                If b IsNot Nothing Then b.EditValue = value
            End Set
        End Property
        Public ReadOnly Property OwnerEdit As BaseEdit
            Get
                Return TryCast(Owner, BaseEdit)
            End Get
        End Property
        Public Overridable ReadOnly Property EditorTypeName As String
            Get
                Return [GetType]().Name.Replace("RepositoryItem", "")
            End Get
        End Property
        ''' <summary>
        ''' BeginUpdate is empty here, so setters keep raising PropertiesChanged during an update,
        ''' and EndUpdate raises it once more. DevExpress instead holds change notifications back
        ''' until the matching EndUpdate.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            OnPropertiesChanged()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        ''' <summary>
        ''' This copies only ReadOnly (through the field, so no PropertiesChanged), NullText, the
        ''' format string and type of both formats, and Appearance. The focused, disabled and
        ''' read-only appearances and every other setting stay as they were, whereas DevExpress
        ''' Assign copies all of the source item's settings.
        ''' </summary>
        Public Overridable Sub Assign(item As RepositoryItem)
            If item Is Nothing Then Return
            _readOnly = item.ReadOnly : NullText = item.NullText
            DisplayFormat.FormatString = item.DisplayFormat.FormatString : DisplayFormat.FormatType = item.DisplayFormat.FormatType
            EditFormat.FormatString = item.EditFormat.FormatString : EditFormat.FormatType = item.EditFormat.FormatType
            Appearance.Assign(item.Appearance)
        End Sub
        Public Overridable Function Clone() As Object
            Dim r = DirectCast(Activator.CreateInstance([GetType]()), RepositoryItem)
            r.Assign(Me)
            Return r
        End Function
        Public Overridable Function GetDisplayText(editValue As Object) As String
            Dim t = DisplayFormat.GetDisplayText(editValue)
            Dim e As New CustomDisplayTextEventArgs(editValue, t)
            RaiseEvent CustomDisplayText(Me, e)
            Return e.DisplayText
        End Function
        Public Function CreateEditor() As BaseEdit
            ' RepositoryItemImageComboBox's editor is ImageComboBoxEdit, RepositoryItemButtonEdit's ButtonEdit.
            Dim t = If(GetType(BaseEdit).Assembly.GetType("DevExpress.XtraEditors." & EditorTypeName & "Edit"), GetType(BaseEdit).Assembly.GetType("DevExpress.XtraEditors." & EditorTypeName))
            Dim ed = TryCast(If(t Is Nothing, Nothing, Activator.CreateInstance(t)), BaseEdit)
            If ed Is Nothing Then ed = New TextEdit()
            Return ed
        End Function
        Protected Sub OnPropertiesChanged()
            RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseEditValueChanged(sender As Object, e As EventArgs)
            RaiseEvent EditValueChanged(sender, e)
        End Sub
        Friend Sub RaiseEditValueChanging(sender As Object, e As ChangingEventArgs)
            RaiseEvent EditValueChanging(sender, e)
        End Sub
        Friend Sub RaiseEnter(sender As Object, e As EventArgs)
            RaiseEvent Enter(sender, e)
        End Sub
        Friend Sub RaiseLeave(sender As Object, e As EventArgs)
            RaiseEvent Leave(sender, e)
        End Sub
        Friend Sub RaiseValidating(sender As Object, e As CancelEventArgs)
            RaiseEvent Validating(sender, e)
        End Sub
        Friend Sub RaiseClick(sender As Object, e As EventArgs)
            RaiseEvent Click(sender, e)
        End Sub
        Friend Sub RaiseKeyDown(sender As Object, e As KeyEventArgs)
            RaiseEvent KeyDown(sender, e)
        End Sub
        Friend Sub RaiseKeyPress(sender As Object, e As KeyPressEventArgs)
            RaiseEvent KeyPress(sender, e)
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Private _maxLength As Integer
        Private _pwd As Char
        Private _sysPwd As Boolean
        Private _casing As CharacterCasing
        Public ReadOnly Property Mask As New DevExpress.XtraEditors.Mask.MaskProperties()
        Public ReadOnly Property MaskSettings As New DevExpress.XtraEditors.Mask.MaskSettings()
        Public Property UseMaskAsDisplayFormat As Boolean
        Public Property NullValuePrompt As String = ""
        Public Property NullValuePromptShowForEmptyValue As Boolean
        Public Property ShowNullValuePromptWhenFocused As Boolean
        Public Property AllowNullInput As DefaultBoolean
        Public Property ValidateOnEnterKey As Boolean
        Public Property HideSelection As Boolean = True
        Public Property AutoComplete As Boolean
        Public Property EditValueChangedFiringMode As Integer
        Public Property EditValueChangedDelay As Integer
        Public Property Padding As Padding
        Public Property PaddingSizes As Padding
        Public Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
            Set(value As Integer)
                _maxLength = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property PasswordChar As Char
            Get
                Return _pwd
            End Get
            Set(value As Char)
                _pwd = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property UseSystemPasswordChar As Boolean
            Get
                Return _sysPwd
            End Get
            Set(value As Boolean)
                _sysPwd = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property CharacterCasing As CharacterCasing
            Get
                Return _casing
            End Get
            Set(value As CharacterCasing)
                _casing = value : OnPropertiesChanged()
            End Set
        End Property
        Public Overrides Sub Assign(item As RepositoryItem)
            MyBase.Assign(item)
            Dim t = TryCast(item, RepositoryItemTextEdit)
            If t Is Nothing Then Return
            _maxLength = t.MaxLength : _pwd = t.PasswordChar : _sysPwd = t.UseSystemPasswordChar : _casing = t.CharacterCasing
            NullValuePrompt = t.NullValuePrompt : Mask.EditMask = t.Mask.EditMask : Mask.MaskType = t.Mask.MaskType
        End Sub
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Public Event ButtonClick As ButtonPressedEventHandler
        Public Event ButtonPressed As ButtonPressedEventHandler
        Public Sub New()
            Buttons.Add(New EditorButton(ButtonPredefines.Ellipsis))
        End Sub
        Public ReadOnly Property Buttons As New EditorButtonCollection()
        Private _style As TextEditStyles
        Public Property TextEditStyle As TextEditStyles
            Get
                Return _style
            End Get
            Set(value As TextEditStyles)
                _style = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property ButtonsStyle As BorderStyles
        Public Property ShowButtons As Boolean = True
        Public Overrides Sub Assign(item As RepositoryItem)
            MyBase.Assign(item)
            Dim b = TryCast(item, RepositoryItemButtonEdit)
            If b Is Nothing Then Return
            _style = b.TextEditStyle
            Buttons.Clear()
            ' Each copied button is rebuilt from Kind, Caption, Tag and Visible alone, so width,
            ' enabled state, IsLeft, tooltips, shortcut and appearance are lost. DevExpress copies
            ' the full button settings.
            For Each x In b.Buttons : Buttons.Add(New EditorButton(x.Kind, x.Caption) With {.Tag = x.Tag, .Visible = x.Visible}) : Next
        End Sub
        ''' <summary>
        ''' One call here fires ButtonPressed and then ButtonClick together. In DevExpress,
        ''' ButtonPressed fires when the button is pressed and ButtonClick when the click completes.
        ''' </summary>
        Friend Sub RaiseButtonClick(sender As Object, e As ButtonPressedEventArgs)
            RaiseEvent ButtonPressed(sender, e)
            RaiseEvent ButtonClick(sender, e)
        End Sub
    End Class

    Public Class RepositoryItemPopupBase
        Inherits RepositoryItemButtonEdit
        Public Event Popup As EventHandler
        Public Event QueryPopUp As CancelEventHandler
        Public Event CloseUp As EventHandler(Of CloseUpEventArgs)
        Public Event Closed As EventHandler(Of ClosedEventArgs)
        Public Property PopupSizeable As Boolean
        Public Property ShowPopupShadow As Boolean
        Public Property PopupFormSize As Size
        Public Property PopupFormMinSize As Size
        Public Property ShowDropDown As Integer
        Public Property CloseOnOuterMouseClick As Boolean = True
        Public Sub New()
            Buttons(0).Kind = ButtonPredefines.Combo
        End Sub
        Friend Function RaiseQueryPopUp(sender As Object) As Boolean
            Dim e As New CancelEventArgs()
            RaiseEvent QueryPopUp(sender, e)
            If Not e.Cancel Then RaiseEvent Popup(sender, EventArgs.Empty)
            Return Not e.Cancel
        End Function
        Friend Sub RaiseClosed(sender As Object, accepted As Boolean, value As Object)
            RaiseEvent CloseUp(sender, New CloseUpEventArgs(accepted) With {.Value = value})
            ' CloseMode is left at 0 whatever ended the popup, unlike DevExpress, which reports
            ' how the popup was closed.
            RaiseEvent Closed(sender, New ClosedEventArgs())
        End Sub
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemPopupBase
        Public Event SelectedIndexChanged As EventHandler
        Public Event SelectedValueChanged As EventHandler
        Public Event DrawItem As EventHandler
        Public ReadOnly Property Items As New ComboBoxItemCollection()
        Public Property DropDownRows As Integer = 7
        Public Property Sorted As Boolean
        Public Property CycleOnDblClick As Boolean = True
        Public Property HighlightedItemStyle As Integer
        Public Property DropDownItemHeight As Integer
        Public Property UseCtrlScroll As Boolean
        Public ReadOnly Property ContextButtons As New ContextItemCollection()
        Public ReadOnly Property AppearanceDropDown As New AppearanceObject()
        Public Property AutoComplete As Boolean = True
        Public Overrides Sub Assign(item As RepositoryItem)
            MyBase.Assign(item)
            Dim c = TryCast(item, RepositoryItemComboBox)
            If c Is Nothing Then Return
            Items.Clear() : Items.AddRange(c.Items.ToArray())
        End Sub
        Friend Sub RaiseSelectedIndexChanged(sender As Object, e As EventArgs)
            RaiseEvent SelectedIndexChanged(sender, e)
            RaiseEvent SelectedValueChanged(sender, e)
        End Sub
    End Class

    Public Class RepositoryItemMRUEdit
        Inherits RepositoryItemComboBox
    End Class

    Public Class RepositoryItemImageComboBox
        Inherits RepositoryItemComboBox
        ''' <summary>
        ''' This list shadows the inherited ComboBoxItemCollection, and the inherited Assign copies
        ''' only that hidden base list. Clone or Assign of an image combo therefore brings no
        ''' ImageComboBoxItems across, unlike DevExpress, where Assign copies the image items.
        ''' </summary>
        Public Shadows ReadOnly Property Items As New ImageComboBoxItemCollection()
        Public Property SmallImages As Object
        Public Property LargeImages As Object
        Public Property GlyphAlignment As HorzAlignment
        Public Overrides Function GetDisplayText(editValue As Object) As String
            Dim i = Items.GetItem(editValue)
            Return If(i Is Nothing, MyBase.GetDisplayText(editValue), i.Description)
        End Function
    End Class

    Public Class RepositoryItemFontEdit
        Inherits RepositoryItemComboBox
        Public Sub New()
            For Each f In FontFamily.Families : Items.Add(f.Name) : Next
        End Sub
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
        Private _scroll As ScrollBars = ScrollBars.Vertical
        Private _wrap As Boolean = True
        Public Property ScrollBars As ScrollBars
            Get
                Return _scroll
            End Get
            Set(value As ScrollBars)
                _scroll = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property WordWrap As Boolean
            Get
                Return _wrap
            End Get
            Set(value As Boolean)
                _wrap = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property AcceptsTab As Boolean
        Public Property AcceptsReturn As Boolean = True
        Public Property LinesCount As Integer
    End Class

    Public Class RepositoryItemMemoExEdit
        Inherits RepositoryItemMemoEdit
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemPopupBase
        Public Property MinValue As DateTime = DateTime.MinValue
        Public Property MaxValue As DateTime = DateTime.MaxValue
        Public Property VistaEditTime As DefaultBoolean
        Public Property VistaDisplayMode As DefaultBoolean
        Public Property CalendarDateEditing As Boolean
        Public Property CalendarTimeEditing As DefaultBoolean
        Public Property ShowClear As Boolean = True
        Public Property ShowToday As Boolean = True
        Public Property EditMask As String
            Get
                Return Mask.EditMask
            End Get
            Set(value As String)
                Mask.EditMask = value
            End Set
        End Property
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit()
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
        Public Property TimeEditStyle As Integer
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItemButtonEdit
        Public Property MinValue As Decimal
        Public Property MaxValue As Decimal
        Public Property Increment As Decimal = 1D
        Public Property IsFloatValue As Boolean = True
        Public Property SpinStyle As Integer
        Public Property ValueMinMaxBounded As Boolean
        ''' Clamps a value to MinValue..MaxValue when a range is set.
        Friend Function Clamp(v As Decimal) As Decimal
            If MaxValue > MinValue Then v = Math.Min(Math.Max(v, MinValue), MaxValue)
            If Not IsFloatValue Then v = Decimal.Round(v)
            Return v
        End Function
    End Class

    Public Class RepositoryItemCalcEdit
        Inherits RepositoryItemPopupBase
        Public Property Precision As Integer
    End Class

    Public Class RepositoryItemLookUpEditBase
        Inherits RepositoryItemPopupBase
        Public Property DataSource As Object
        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""
        Public Property NullValuePromptText As String
        Public Property PopupWidth As Integer
        Public Property BestFitMode As Integer
        Public Property SearchMode As Integer
        Public Property ImmediatePopup As Boolean
        ''' Rows of the data source as PropertyDescriptor-readable objects.
        Friend Function Rows() As IList
            Dim ds = DataSource
            If TypeOf ds Is DataTable Then Return DirectCast(ds, DataTable).DefaultView
            If TypeOf ds Is DataSet AndAlso DirectCast(ds, DataSet).Tables.Count > 0 Then Return DirectCast(ds, DataSet).Tables(0).DefaultView
            If TypeOf ds Is IListSource Then Return DirectCast(ds, IListSource).GetList()
            If TypeOf ds Is IList Then Return DirectCast(ds, IList)
            If TypeOf ds Is IEnumerable Then Return DirectCast(ds, IEnumerable).Cast(Of Object)().ToList()
            Return New List(Of Object)()
        End Function
        Friend Shared Function Field(row As Object, name As String) As Object
            If row Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(name) Then Return row
            Dim p = TypeDescriptor.GetProperties(row).Find(name, True)
            Return If(p Is Nothing, row, p.GetValue(row))
        End Function
        Public Function GetDataSourceRowByKeyValue(keyValue As Object) As Object
            For Each r In Rows()
                If Object.Equals(Field(r, ValueMember), keyValue) OrElse Convert.ToString(Field(r, ValueMember)) = Convert.ToString(keyValue) Then Return r
            Next
            Return Nothing
        End Function
        Public Function GetDataSourceValue(fieldName As String, rowIndex As Integer) As Object
            Dim rs = Rows()
            Return If(rowIndex >= 0 AndAlso rowIndex < rs.Count, Field(rs(rowIndex), fieldName), Nothing)
        End Function
        Public Overrides Function GetDisplayText(editValue As Object) As String
            Dim r = GetDataSourceRowByKeyValue(editValue)
            Return If(r Is Nothing, MyBase.GetDisplayText(editValue), Convert.ToString(Field(r, DisplayMember)))
        End Function
    End Class

    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItemLookUpEditBase
        Public ReadOnly Property Columns As New LookUpColumnInfoCollection()
        Public Property ShowHeader As Boolean = True
        Public Property ShowFooter As Boolean = True
        Public Property DropDownRows As Integer = 7
        Public Sub PopulateColumns()
            Columns.Clear()
            Dim rs = Rows()
            If rs.Count = 0 Then Return
            For Each p As PropertyDescriptor In TypeDescriptor.GetProperties(rs(0))
                Columns.Add(New LookUpColumnInfo(p.Name))
            Next
        End Sub
    End Class

    Public Class RepositoryItemGridLookUpEdit
        Inherits RepositoryItemLookUpEditBase
    End Class

    Public Class RepositoryItemSearchLookUpEdit
        Inherits RepositoryItemGridLookUpEdit
    End Class

    Public Class RepositoryItemTreeListLookUpEdit
        Inherits RepositoryItemLookUpEditBase
    End Class

    Public Class RepositoryItemPopupContainerEdit
        Inherits RepositoryItemPopupBase
        Public Property PopupControl As Control
    End Class

    Public Class RepositoryItemCheckedComboBoxEdit
        Inherits RepositoryItemPopupBase
        Public ReadOnly Property Items As New DevExpress.XtraEditors.CheckedListBoxItemCollection(Nothing)
        Public Property SeparatorChar As Char = ","c
        Public Property DataSource As Object
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property SelectAllItemVisible As Boolean = True
    End Class

    Public Class RepositoryItemColorEdit
        Inherits RepositoryItemPopupBase
        Public Property StoreColorAsInteger As Boolean
        Public Property ShowSystemColors As Boolean = True
        Public Property ShowWebColors As Boolean = True
    End Class

    Public Class RepositoryItemColorPickEdit
        Inherits RepositoryItemColorEdit
    End Class

    Public Class RepositoryItemHyperLinkEdit
        Inherits RepositoryItemButtonEdit
        Public Property Caption As String
        Public Property SingleClick As Boolean
        Public Event OpenLink As EventHandler
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Public Event CheckedChanged As EventHandler
        Public Event CheckStateChanged As EventHandler
        Private _caption As String = ""
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value : OnPropertiesChanged()
            End Set
        End Property
        Public Property ValueChecked As Object = True
        Public Property ValueUnchecked As Object = False
        Public Property ValueGrayed As Object
        Public Property AllowGrayed As Boolean
        Public Property CheckStyle As Integer
        Public Property CheckBoxOptions As New CheckBoxOptions()
        Public Property GlyphAlignment As HorzAlignment
        Public Property GlyphVAlignment As VertAlignment
        Public Property RadioGroupIndex As Integer = -1
        Public Property NullStyle As Integer
        Public Property ImageOptions As New ToolTipItemImageOptions()
        Public Property AutoWidth As Boolean
        Friend Sub RaiseCheckedChanged(sender As Object, e As EventArgs)
            RaiseEvent CheckedChanged(sender, e)
            RaiseEvent CheckStateChanged(sender, e)
        End Sub
    End Class

    Public Class CheckBoxOptions
        Public Property Style As Integer
        Public Property SvgImageSize As Size
    End Class

    Public Class RepositoryItemToggleSwitch
        Inherits RepositoryItemCheckEdit
        Public Property OnText As String = "On"
        Public Property OffText As String = "Off"
        Public Property ShowText As Boolean = True
    End Class

    Public Class RepositoryItemRadioGroup
        Inherits RepositoryItem
        Public Event SelectedIndexChanged As EventHandler
        Public ReadOnly Property Items As New RadioGroupItemCollection()
        Public Property Columns As Integer
        Public Property ItemsLayout As Integer
        Public Property EnableFocusRect As Boolean
        Friend Sub RaiseSelectedIndexChanged(sender As Object, e As EventArgs)
            RaiseEvent SelectedIndexChanged(sender, e)
        End Sub
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
        Public Property SizeMode As PictureSizeMode
        Public Property PictureAlignment As ContentAlignment = ContentAlignment.MiddleCenter
        Public Property ShowMenu As Boolean = True
        Public Property ShowCameraMenuItem As CameraMenuItemVisibility
        Public Property ShowZoomSubMenu As DefaultBoolean
        Public Property PictureStoreMode As Integer
        Public Property ZoomPercent As Double = 100
        Public Property AllowScrollViaMouseDrag As Boolean
    End Class

    Public Class RepositoryItemImageEdit
        Inherits RepositoryItemPictureEdit
    End Class

    Public Class RepositoryItemBaseProgressBar
        Inherits RepositoryItem
        Public Property StartColor As Color
        Public Property EndColor As Color
        Public Property ShowTitle As Boolean
        Public Property ProgressViewStyle As ProgressViewStyle
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItemBaseProgressBar
        Public Property Minimum As Integer
        Public Property Maximum As Integer = 100
        Public Property [Step] As Integer = 10
        Public Property PercentView As Boolean = True
        Public Property ProgressKind As Integer
        Public Property ShowEmptyBorder As Boolean
    End Class

    Public Class RepositoryItemMarqueeProgressBar
        Inherits RepositoryItemBaseProgressBar
        Public Property MarqueeAnimationSpeed As Integer = 100
        Public Property Stopped As Boolean
    End Class

    Public Class RepositoryItemTrackBar
        Inherits RepositoryItem
        Public Property Minimum As Integer
        Public Property Maximum As Integer = 10
        Public Property SmallChange As Integer = 1
        Public Property LargeChange As Integer = 5
        Public Property TickFrequency As Integer = 1
        Public Property ShowValueToolTip As Boolean
        Public Event ValueChanged As EventHandler
    End Class

    Public Class RepositoryItemZoomTrackBar
        Inherits RepositoryItemTrackBar
        Public Property Middle As Integer
        Public Property ScrollThumbStyle As Integer
        Public Property AllowUseMiddleValue As Boolean
        Public Property SnapToMiddle As Integer
        Public Property Alignment As Integer
    End Class

    Public Class RepositoryItemRangeTrackBar
        Inherits RepositoryItemTrackBar
    End Class

    Public Class RepositoryItemRatingControl
        Inherits RepositoryItem
        Public Property ItemCount As Integer = 5
    End Class

    Public Class RepositoryItemTokenEdit
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Tokens As New List(Of Object)()
        Public ReadOnly Property Separators As New List(Of String)()
        Public Property EditMode As DevExpress.XtraEditors.TokenEditMode
        Public Property ShowRemoveTokenButtons As Boolean
        Public Property DeleteTokenOnGlyphClick As DefaultBoolean
        Public Property AutoHeightMode As DevExpress.XtraEditors.TokenEditAutoHeightMode
        Public Property MaxExpandLines As Integer
        Public Property ShowDropDown As Boolean
        Public Property DataSource As Object
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Event ValidateToken As EventHandler(Of DevExpress.XtraEditors.TokenEditValidateTokenEventArgs)
        Friend Function RaiseValidateToken(sender As Object, text As String) As Boolean
            Dim e As New DevExpress.XtraEditors.TokenEditValidateTokenEventArgs(text)
            RaiseEvent ValidateToken(sender, e)
            Return e.IsValid
        End Function
    End Class

    Public Class RepositoryItemBreadCrumbEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Public Class RepositoryItemRichTextEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemHypertextLabel
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemAnyControl
        Inherits RepositoryItem
        Public Property Control As Object
    End Class

    Public Class RepositoryItemBaseSpinEdit
        Inherits RepositoryItemSpinEdit
    End Class

    Public Class RepositoryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of RepositoryItem)
        Public Sub AddRange(items As RepositoryItem())
            For Each i In items : Add(i) : Next
        End Sub
        Public Shadows Function Add(item As RepositoryItem) As Integer
            MyBase.Add(item) : Return Count - 1
        End Function
        Public Shadows Function Add(editorTypeName As String) As RepositoryItem
            Dim t = GetType(RepositoryItem).Assembly.GetType("DevExpress.XtraEditors.Repository.RepositoryItem" & editorTypeName)
            Dim r = DirectCast(Activator.CreateInstance(If(t, GetType(RepositoryItemTextEdit))), RepositoryItem)
            MyBase.Add(r) : Return r
        End Function
        Default Public Overloads ReadOnly Property Item(name As String) As RepositoryItem
            Get
                Return Me.FirstOrDefault(Function(r) r.Name = name)
            End Get
        End Property
    End Class

    Public Class PersistentRepository
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property Items As New RepositoryItemCollection()
    End Class

End Namespace
