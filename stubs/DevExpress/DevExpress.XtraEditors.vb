' Stands in for DevExpress DevExpress.XtraEditors: forms, editors, buttons, labels, panels and list boxes on their Windows Forms twins.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    Public Class FormIconOptions
        Public Property Image As Image
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
        Public Property ShowIcon As Boolean = True
        Public Property Icon As Icon
    End Class

    Public Class XtraForm
        Inherits Form
        ' Mono's Windows Forms has no DpiChangedEventArgs, so a form that overrides OnDpiChanged can't
        ' load there: the forms take this stand-in's own notification, which nothing raises here.
        Protected Class DpiChangedEventArgs
            Inherits EventArgs
        End Class
        Protected Overridable Overloads Sub OnDpiChanged(e As DpiChangedEventArgs)
        End Sub
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        ''' <summary>
        ''' IconOptions are only held here, so their Image and Icon never become the form's icon,
        ''' unlike DevExpress, which shows them as the form's icon.
        ''' </summary>
        Public ReadOnly Property IconOptions As New FormIconOptions()
        Public Property ShowMdiChildCaptionInParentTitle As Boolean
        Public Property AllowFormSkin As Boolean = True
        Public Property FormBorderEffect As Integer
        Public Property HtmlTemplate As Object
        Public Property MdiChildCaptionFormatString As String = "{1} - {0}"
        ' Mono's X11 forms make a new window when ShowInTaskbar changes after the window exists, and
        ' that window stays on screen when the form is hidden: once the window exists the value is
        ' kept here only (Xvfb has no taskbar).
        Private _showInTaskbar As Boolean = True
        Public Shadows Property ShowInTaskbar As Boolean
            Get
                Return _showInTaskbar
            End Get
            Set(value As Boolean)
                _showInTaskbar = value
                If Not IsHandleCreated Then MyBase.ShowInTaskbar = value
            End Set
        End Property
        ' Mono centres a form taller or wider than the screen above or left of it, where its caption and
        ' ribbon can't be reached; Windows keeps a centred form's top left corner on the working area.
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If StartPosition <> FormStartPosition.CenterScreen AndAlso StartPosition <> FormStartPosition.CenterParent Then Return
            Dim area = Screen.FromControl(Me).WorkingArea
            Location = New Point(Math.Max(area.X, Left), Math.Max(area.Y, Top))
        End Sub
    End Class

    Public Class XtraUserControl
        Inherits UserControl
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
    End Class

    Public Class XtraScrollEventArgs
        Inherits ScrollEventArgs
        Public Sub New(type As ScrollEventType, oldValue As Integer, newValue As Integer, orientation As ScrollOrientation)
            MyBase.New(type, oldValue, newValue, orientation)
        End Sub
    End Class

    Public Delegate Sub XtraScrollEventHandler(sender As Object, e As XtraScrollEventArgs)

    Public Class XtraScrollableControl
        Inherits ScrollableControl
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Public Shadows Event Scroll As XtraScrollEventHandler
        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            MyBase.OnScroll(se)
            RaiseEvent Scroll(Me, New XtraScrollEventArgs(se.Type, se.OldValue, se.NewValue, se.ScrollOrientation))
        End Sub
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            ' Wheel turns raise Scroll here whatever FireScrollEventOnMouseWheel holds, with an
            ' old value of 0. DevExpress raises Scroll for the wheel only when
            ' FireScrollEventOnMouseWheel is true.
            RaiseEvent Scroll(Me, New XtraScrollEventArgs(ScrollEventType.ThumbPosition, 0, -AutoScrollPosition.Y, ScrollOrientation.VerticalScroll))
        End Sub
        Public Sub New()
            AutoScroll = True
            ' A scrollable panel takes a transparent background (the program's ListBox sets one).
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        End Sub
        ' Mono's ScrollableControl, made smaller than a scroll bar while its content overflows, leaves its
        ' scroll bars in a state where every later resize sets a Value out of range, and that error takes
        ' the whole window down (the e-mail profile page, shown while its frame is still small): such a
        ' size is not laid out until the panel grows again.
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            If ClientSize.Width <= SystemInformation.VerticalScrollBarWidth OrElse ClientSize.Height <= SystemInformation.HorizontalScrollBarHeight Then Return
            MyBase.OnSizeChanged(e)
        End Sub
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Property AlwaysScrollActiveControlIntoView As Boolean = True
        Public Property FireScrollEventOnMouseWheel As Boolean
    End Class

    ''' The editors that type text derive from here (TextBox); EditValue is what the code reads, Text what is shown.
    Public Class BaseEdit
        Inherits TextBox
        Private _editValue As Object
        Private _settingText As Boolean
        Private _properties As RepositoryItem
        Public Event EditValueChanged As EventHandler
        Public Event EditValueChanging As ChangingEventHandler
        Public Event CustomDisplayText As EventHandler(Of CustomDisplayTextEventArgs)
        Public Sub New()
            _properties = CreateRepositoryItem()
            _properties.Owner = Me
            AddHandler _properties.PropertiesChanged, Sub() ApplyProperties()
        End Sub
        Protected Overridable Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemTextEdit()
        End Function
        ' An in-place editor (a tree list's cell) works with its column's settings (ColumnEdit), so their handlers hear it.
        Friend Sub UseProperties(item As RepositoryItem)
            _properties = item : item.Owner = Me
            AddHandler item.PropertiesChanged, Sub() ApplyProperties()
        End Sub
        <Browsable(False)>
        Public ReadOnly Property Properties As RepositoryItem
            Get
                Return _properties
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return _properties.LookAndFeel
            End Get
        End Property
        Public Property ToolTip As String = ""
        Public Property ToolTipTitle As String = ""
        Public Property SuperTip As SuperToolTip
        Public Property ToolTipController As ToolTipController
        Public Property MenuManager As DevExpress.Utils.Menu.IDXMenuManager
        Public Property ErrorIcon As Image
        Public Property ErrorIconAlignment As ErrorIconAlignment
        Public Property EnterMoveNextControl As Boolean
        Public Property StyleController As Object
        Public Property InplaceType As Integer
        Public Property IsModified As Boolean
        Private _errorText As String = ""
        ''' <summary>
        ''' An error text only tints the box MistyRose here: no icon or hint is shown, and ErrorIcon
        ''' and ErrorIconAlignment change nothing. DevExpress instead shows an error icon beside the
        ''' editor with the text as its hint.
        ''' </summary>
        Public Property ErrorText As String
            Get
                Return _errorText
            End Get
            Set(value As String)
                _errorText = If(value, "")
                BackColor = If(_errorText = "", SystemColors.Window, Color.MistyRose)
            End Set
        End Property
        Public ReadOnly Property EditorTypeName As String
            Get
                Return _properties.EditorTypeName
            End Get
        End Property
        Public Overridable Property EditValue As Object
            Get
                Return _editValue
            End Get
            Set(value As Object)
                If Object.Equals(value, _editValue) Then Return
                Dim ce As New ChangingEventArgs(_editValue, value)
                RaiseEvent EditValueChanging(Me, ce)
                _properties.RaiseEditValueChanging(Me, ce)
                If ce.Cancel Then ShowValue() : Return
                _editValue = ce.NewValue
                ' Text a person is typing stays as typed (a date box parsed "12/1" on the way to "12/15/2026 15:36").
                If Not _settingText Then ShowValue()
                OnEditValueChanged()
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
        ''' <summary>
        ''' OldEditValue is never assigned in this stub and stays Nothing, unlike DevExpress, where
        ''' it holds the value the editor had before the current edit.
        ''' </summary>
        Public ReadOnly Property OldEditValue As Object
        Public Overridable Function GetDisplayText(value As Object) As String
            Return _properties.GetDisplayText(value)
        End Function
        ''' Puts the display text of EditValue in the box.
        Protected Sub ShowValue()
            _settingText = True
            Try
                Dim t = GetDisplayText(_editValue)
                Dim e As New CustomDisplayTextEventArgs(_editValue, t)
                RaiseEvent CustomDisplayText(Me, e)
                If MyBase.Text <> e.DisplayText Then MyBase.Text = e.DisplayText
            Finally
                _settingText = False
            End Try
        End Sub
        Protected Overridable Sub OnEditValueChanged()
            IsModified = True
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            _properties.RaiseEditValueChanged(Me, EventArgs.Empty)
        End Sub
        ''' A value typed by a person becomes the EditValue.
        Protected Overridable Function ParseText(text As String) As Object
            Return text
        End Function
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If Not _settingText Then
                Dim v = ParseText(MyBase.Text)
                If Not Object.Equals(v, _editValue) Then
                    _settingText = True
                    Try
                        EditValue = v
                    Finally
                        _settingText = False
                    End Try
                End If
            End If
            MyBase.OnTextChanged(e)
        End Sub
        Protected Overridable Sub ApplyProperties()
            MyBase.ReadOnly = _properties.ReadOnly
            Dim t = TryCast(_properties, RepositoryItemTextEdit)
            If t IsNot Nothing Then
                If t.MaxLength > 0 Then MaxLength = t.MaxLength
                PasswordChar = t.PasswordChar
                UseSystemPasswordChar = t.UseSystemPasswordChar
                CharacterCasing = t.CharacterCasing
            End If
            _properties.Appearance.ApplyTo(Me)
        End Sub
        Protected Overrides Sub OnCreateControl()
            ApplyProperties()
            MyBase.OnCreateControl()
        End Sub
        Protected Overrides Sub OnEnter(e As EventArgs)
            MyBase.OnEnter(e) : _properties.RaiseEnter(Me, e)
        End Sub
        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e) : _properties.RaiseLeave(Me, e)
        End Sub
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e) : _properties.RaiseKeyDown(Me, e)
        End Sub
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e) : _properties.RaiseKeyPress(Me, e)
        End Sub
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e) : _properties.RaiseClick(Me, e)
        End Sub
        Public Overridable Function DoValidate() As Boolean
            Dim e As New CancelEventArgs()
            _properties.RaiseValidating(Me, e)
            Return Not e.Cancel
        End Function
        Public Sub Reset()
            EditValue = Nothing
        End Sub
        Public Sub SendKey(e As Object)
        End Sub
        Public Sub ShowToolTip()
        End Sub
    End Class

    Public Class TextEdit
        Inherits BaseEdit
        Public Sub New()
            EditValue = ""
            IsModified = False
        End Sub
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemTextEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemTextEdit)
            End Get
        End Property
        ' The height that shows all the lines of the text.
        Public Function CalcAutoHeight() As Integer
            Return Math.Max(1, Lines.Length) * Font.Height + 8
        End Function
        Public Sub DeselectAll()
            SelectionLength = 0
        End Sub
    End Class

    Public Class ButtonEdit
        Inherits TextEdit
        Public Event ButtonClick As ButtonPressedEventHandler
        Public Event ButtonPressed As ButtonPressedEventHandler
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemButtonEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemButtonEdit)
            End Get
        End Property
        ''' Presses an editor button as a person would (the first one for a double-click or Ctrl+Enter).
        Public Sub PerformClick(button As EditorButton)
            If button Is Nothing Then Return
            Dim e As New ButtonPressedEventArgs(button)
            RaiseEvent ButtonPressed(Me, e)
            RaiseEvent ButtonClick(Me, e)
            Properties.RaiseButtonClick(Me, e)
            OnButtonClick(button)
        End Sub
        Protected Overridable Sub OnButtonClick(button As EditorButton)
        End Sub
        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e)
            If Properties.Buttons.Count > 0 Then PerformClick(Properties.Buttons(0))
        End Sub
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If (e.KeyCode = Keys.Enter AndAlso e.Control) OrElse e.KeyCode = Keys.F4 OrElse (e.KeyCode = Keys.Down AndAlso e.Alt) Then
                If Properties.Buttons.Count > 0 Then PerformClick(Properties.Buttons(0))
            End If
        End Sub
        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            If Properties.TextEditStyle <> TextEditStyles.Standard Then MyBase.ReadOnly = True
        End Sub
        ' Each visible editor button shows as a small button at the right of the box.
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If Not Properties.ShowButtons Then Return
            For Each b In Properties.Buttons.Where(Function(x) x.Visible).Reverse()
                Dim eb = b
                Dim glyph = If(b.Kind = ButtonPredefines.Combo OrElse b.Kind = ButtonPredefines.DropDown OrElse b.Kind = ButtonPredefines.Down, "v", If(b.Kind = ButtonPredefines.Ellipsis, "...", If(b.Kind = ButtonPredefines.Plus, "+", If(b.Kind = ButtonPredefines.Minus, "-", If(b.Kind = ButtonPredefines.Up, "^", If(b.Kind = ButtonPredefines.OK, "+", If(b.Kind = ButtonPredefines.Close, "x", b.Caption)))))))
                If b.Kind = ButtonPredefines.Glyph AndAlso String.IsNullOrEmpty(glyph) Then glyph = "*"
                Dim btn As New Button() With {.Text = glyph, .Dock = DockStyle.Right, .Width = If(b.Width > 0, b.Width, 20), .Enabled = b.Enabled, .TabStop = False, .Cursor = Cursors.Default, .FlatStyle = FlatStyle.Flat}
                AddHandler btn.Click, Sub() PerformClick(eb)
                Controls.Add(btn)
            Next
        End Sub
    End Class

    Public Class PopupBaseEdit
        Inherits ButtonEdit
        Public Event QueryPopUp As CancelEventHandler
        Public Event Popup As EventHandler
        Public Event Closed As EventHandler(Of ClosedEventArgs)
        Public Event CloseUp As EventHandler(Of CloseUpEventArgs)
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemPopupBase()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemPopupBase
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemPopupBase)
            End Get
        End Property
        Public ReadOnly Property IsPopupOpen As Boolean
            Get
                Return _menu IsNot Nothing AndAlso _menu.Visible
            End Get
        End Property
        Private _menu As ContextMenuStrip
        Protected Overrides Sub OnButtonClick(button As EditorButton)
            If button.Kind = ButtonPredefines.Combo OrElse button.Kind = ButtonPredefines.DropDown Then ShowPopup()
        End Sub
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Properties.TextEditStyle <> TextEditStyles.Standard Then ShowPopup()
        End Sub
        ''' The choices the drop-down offers, as (text, value) pairs.
        Protected Overridable Function PopupChoices() As IEnumerable(Of KeyValuePair(Of String, Object))
            Return Enumerable.Empty(Of KeyValuePair(Of String, Object))()
        End Function
        Public Overridable Sub ShowPopup()
            Dim e As New CancelEventArgs()
            RaiseEvent QueryPopUp(Me, e)
            If e.Cancel OrElse Not Properties.RaiseQueryPopUp(Me) OrElse Properties.ReadOnly Then Return
            RaiseEvent Popup(Me, EventArgs.Empty)
            _menu = New ContextMenuStrip()
            For Each c In PopupChoices()
                Dim value = c.Value
                _menu.Items.Add(New ToolStripMenuItem(c.Key, Nothing, Sub() AcceptChoice(value)))
            Next
            If _menu.Items.Count > 0 Then _menu.Show(Me, New Point(0, Height))
        End Sub
        Protected Overridable Sub AcceptChoice(value As Object)
            EditValue = value
            RaiseEvent CloseUp(Me, New CloseUpEventArgs(True) With {.Value = value})
            RaiseEvent Closed(Me, New ClosedEventArgs())
            Properties.RaiseClosed(Me, True, value)
        End Sub
        ''' <summary>
        ''' _menu is set only by this class's ShowPopup, which DateEdit, ColorEdit,
        ''' PopupContainerEdit and CheckedComboBoxEdit replace with their own. For them ClosePopup
        ''' and CancelPopup close nothing and IsPopupOpen stays false. DevExpress closes whatever
        ''' popup is open, and its CancelPopup also drops the value chosen there.
        ''' </summary>
        Public Sub ClosePopup()
            _menu?.Close()
        End Sub
        Public Sub CancelPopup()
            _menu?.Close()
        End Sub
    End Class

    Public Class ComboBoxEdit
        Inherits PopupBaseEdit
        Public Event SelectedIndexChanged As EventHandler
        Public Event SelectedValueChanged As EventHandler
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemComboBox()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemComboBox)
            End Get
        End Property
        Protected Overridable ReadOnly Property ItemList As ComboBoxItemCollection
            Get
                Return Properties.Items
            End Get
        End Property
        Private Shared Function ValueOf(item As Object) As Object
            Return If(TypeOf item Is ImageComboBoxItem, DirectCast(item, ComboBoxItem).Value, item)
        End Function
        Public Property SelectedIndex As Integer
            Get
                Return ItemList.IndexOf(EditValue)
            End Get
            Set(value As Integer)
                EditValue = If(value >= 0 AndAlso value < ItemList.Count, ValueOf(ItemList(value)), Nothing)
            End Set
        End Property
        Public Property SelectedItem As Object
            Get
                Dim i = SelectedIndex
                Return If(i >= 0, ItemList(i), EditValue)
            End Get
            Set(value As Object)
                EditValue = ValueOf(value)
            End Set
        End Property
        Protected Overrides Function PopupChoices() As IEnumerable(Of KeyValuePair(Of String, Object))
            Return ItemList.Select(Function(i) New KeyValuePair(Of String, Object)(Convert.ToString(i), ValueOf(i))).ToList()
        End Function
        Public Overrides Function GetDisplayText(value As Object) As String
            Dim i = ItemList.IndexOf(value)
            Return If(i >= 0, Convert.ToString(ItemList(i)), MyBase.GetDisplayText(value))
        End Function
        Protected Overrides Function ParseText(text As String) As Object
            For Each i In ItemList
                If Convert.ToString(i) = text Then Return ValueOf(i)
            Next
            Return text
        End Function
        ''' <summary>
        ''' SelectedIndexChanged and SelectedValueChanged follow every EditValue change here, even
        ''' typed text that matches no item. DevExpress raises SelectedIndexChanged only when the
        ''' selected item's index changes.
        ''' </summary>
        Protected Overrides Sub OnEditValueChanged()
            MyBase.OnEditValueChanged()
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            RaiseEvent SelectedValueChanged(Me, EventArgs.Empty)
            Properties.RaiseSelectedIndexChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class MRUEdit
        Inherits ComboBoxEdit
    End Class

    Public Class ImageComboBoxEdit
        Inherits ComboBoxEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemImageComboBox()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemImageComboBox
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemImageComboBox)
            End Get
        End Property
        Protected Overrides ReadOnly Property ItemList As ComboBoxItemCollection
            Get
                Return Properties.Items
            End Get
        End Property
    End Class

    Public Class FontEdit
        Inherits ComboBoxEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemFontEdit()
        End Function
    End Class

    Public Class MemoEdit
        Inherits TextEdit
        Public Sub New()
            Multiline = True
            ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            AcceptsReturn = True
        End Sub
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemMemoEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemMemoEdit)
            End Get
        End Property
        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            ScrollBars = Properties.ScrollBars
            WordWrap = Properties.WordWrap
            AcceptsTab = Properties.AcceptsTab
        End Sub
    End Class

    Public Class MemoExEdit
        Inherits MemoEdit
    End Class

    Public Class DateEdit
        Inherits PopupBaseEdit
        Public Sub New()
            EditValue = Nothing
        End Sub
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemDateEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemDateEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemDateEdit)
            End Get
        End Property
        Private Function Fmt() As String
            Dim f = Properties.MaskSettings.MaskExpression
            If String.IsNullOrEmpty(f) Then f = Properties.Mask.EditMask
            If String.IsNullOrEmpty(f) Then f = Properties.DisplayFormat.FormatString
            Return If(String.IsNullOrEmpty(f), "d", f)
        End Function
        Public Overrides Function GetDisplayText(value As Object) As String
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString(Fmt())
            Return MyBase.GetDisplayText(value)
        End Function
        Protected Overrides Function ParseText(text As String) As Object
            Dim d As DateTime
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            If DateTime.TryParseExact(text, Fmt(), Nothing, Globalization.DateTimeStyles.None, d) OrElse DateTime.TryParse(text, d) Then Return d
            Return EditValue
        End Function
        Public Property DateTime As DateTime
            Get
                Return If(TypeOf EditValue Is DateTime, DirectCast(EditValue, DateTime), DateTime.MinValue)
            End Get
            Set(value As DateTime)
                EditValue = value
            End Set
        End Property
        Public Property DateTimeOffset As DateTimeOffset
            Get
                Return New DateTimeOffset(DateTime)
            End Get
            Set(value As DateTimeOffset)
                DateTime = value.DateTime
            End Set
        End Property
        ''' The drop-down of a date box: a month calendar.
        Public Overrides Sub ShowPopup()
            If Properties.ReadOnly Then Return
            Dim host As New ToolStripDropDown()
            Dim cal As New MonthCalendar() With {.MaxSelectionCount = 1}
            If TypeOf EditValue Is DateTime Then cal.SetDate(DateTime)
            AddHandler cal.DateSelected, Sub(s, e)
                                             host.Close()
                                             AcceptChoice(e.Start.Date + DateTime.TimeOfDay)
                                         End Sub
            host.Items.Add(New ToolStripControlHost(cal))
            host.Show(Me, New Point(0, Height))
        End Sub
    End Class

    ''' <summary>
    ''' TimeEdit keeps DateEdit's month-calendar drop-down here and, with no mask or format set,
    ''' shows the short date ("d"). DevExpress's TimeEdit edits and shows the time of day.
    ''' </summary>
    Public Class TimeEdit
        Inherits DateEdit
        Public Property Time As DateTime
            Get
                Return DateTime
            End Get
            Set(value As DateTime)
                DateTime = value
            End Set
        End Property
    End Class

    Public Class SpinEdit
        Inherits ButtonEdit
        Public Sub New()
            EditValue = 0D
        End Sub
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemSpinEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemSpinEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemSpinEdit)
            End Get
        End Property
        Public Property Value As Decimal
            Get
                Dim d As Decimal
                Return If(EditValue IsNot Nothing AndAlso Decimal.TryParse(Convert.ToString(EditValue), d), d, 0D)
            End Get
            Set(value As Decimal)
                EditValue = Properties.Clamp(value)
            End Set
        End Property
        ' A number typed within MinValue..MaxValue becomes the value as it is typed; any other
        ' text stays as typed until the edit is left or Enter pressed.
        Protected Overrides Function ParseText(text As String) As Object
            Dim d As Decimal
            Return If(Decimal.TryParse(text, d) AndAlso Properties.Clamp(d) = d, d, EditValue)
        End Function
        ' Leaving the edit or Enter takes the typed number as the value, clamped to MinValue..MaxValue, and shows it.
        Private Sub TakeTypedValue()
            Dim d As Decimal
            If Decimal.TryParse(Text, d) AndAlso Properties.Clamp(d) <> Value Then Value = d
            ShowValue()
        End Sub
        Protected Overrides Sub OnLeave(e As EventArgs)
            TakeTypedValue()
            MyBase.OnLeave(e)
        End Sub
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If Properties.ReadOnly Then Return
            If e.KeyCode = Keys.Enter Then TakeTypedValue()
            If e.KeyCode = Keys.Up Then Value += Properties.Increment : e.Handled = True
            If e.KeyCode = Keys.Down Then Value -= Properties.Increment : e.Handled = True
        End Sub
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Not Properties.ReadOnly Then Value += Math.Sign(e.Delta) * Properties.Increment
        End Sub
    End Class

    Public Class CalcEdit
        Inherits SpinEdit
    End Class

    Public Class LookUpEditBase
        Inherits PopupBaseEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemLookUpEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemLookUpEditBase
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemLookUpEditBase)
            End Get
        End Property
        Protected Overrides Function PopupChoices() As IEnumerable(Of KeyValuePair(Of String, Object))
            Dim p = Properties
            Return p.Rows().Cast(Of Object)().Select(Function(r) New KeyValuePair(Of String, Object)(
                Convert.ToString(RepositoryItemLookUpEditBase.Field(r, p.DisplayMember)), RepositoryItemLookUpEditBase.Field(r, p.ValueMember))).ToList()
        End Function
        Protected Overrides Function ParseText(text As String) As Object
            For Each c In PopupChoices()
                If c.Key = text Then Return c.Value
            Next
            Return EditValue
        End Function
        Public Function GetSelectedDataRow() As Object
            Return Properties.GetDataSourceRowByKeyValue(EditValue)
        End Function
        Public Function GetColumnValue(fieldName As String) As Object
            Return RepositoryItemLookUpEditBase.Field(GetSelectedDataRow(), fieldName)
        End Function
        Public Property ItemIndex As Integer
            Get
                Dim i = 0
                For Each c In PopupChoices()
                    If Object.Equals(c.Value, EditValue) Then Return i
                    i += 1
                Next
                Return -1
            End Get
            Set(value As Integer)
                Dim l = PopupChoices().ToList()
                EditValue = If(value >= 0 AndAlso value < l.Count, l(value).Value, Nothing)
            End Set
        End Property
    End Class

    Public Class LookUpEdit
        Inherits LookUpEditBase
        Public Shadows ReadOnly Property Properties As RepositoryItemLookUpEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemLookUpEdit)
            End Get
        End Property
    End Class

    Public Class GridLookUpEdit
        Inherits LookUpEditBase
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemGridLookUpEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemGridLookUpEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemGridLookUpEdit)
            End Get
        End Property
    End Class

    Public Class SearchLookUpEdit
        Inherits GridLookUpEdit
    End Class

    Public Class HyperLinkEdit
        Inherits ButtonEdit
        Public Event OpenLink As EventHandler
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemHyperLinkEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemHyperLinkEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemHyperLinkEdit)
            End Get
        End Property
        ''' <summary>
        ''' ShowBrowser only raises OpenLink and nothing here opens the link. DevExpress, after
        ''' OpenLink, starts the link in the system's browser unless a handler marks it handled.
        ''' </summary>
        Public Sub ShowBrowser()
            RaiseEvent OpenLink(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ColorEdit
        Inherits PopupBaseEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemColorEdit()
        End Function
        Public Property Color As Color
            Get
                Return If(TypeOf EditValue Is Color, DirectCast(EditValue, Color), Color.Empty)
            End Get
            Set(value As Color)
                EditValue = value
            End Set
        End Property
        Public Overrides Sub ShowPopup()
            Using d As New ColorDialog() With {.Color = Color}
                If d.ShowDialog(Me) = DialogResult.OK Then AcceptChoice(d.Color)
            End Using
        End Sub
    End Class

    Public Class ColorPickEdit
        Inherits ColorEdit
    End Class

    Public Class PopupContainerEdit
        Inherits PopupBaseEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemPopupContainerEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemPopupContainerEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemPopupContainerEdit)
            End Get
        End Property
        Public Overrides Sub ShowPopup()
            Dim c = Properties.PopupControl
            If c Is Nothing Then Return
            Dim host As New ToolStripDropDown()
            host.Items.Add(New ToolStripControlHost(c))
            host.Show(Me, New Point(0, Height))
        End Sub
    End Class

    Public Class PopupContainerControl
        Inherits Panel
        Public Property OwnerEdit As PopupContainerEdit
    End Class

    Public Class CheckedComboBoxEdit
        Inherits PopupBaseEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemCheckedComboBoxEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemCheckedComboBoxEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemCheckedComboBoxEdit)
            End Get
        End Property
        ''' The checked items' values joined by the separator.
        Public Sub RefreshEditValue()
            EditValue = String.Join(Properties.SeparatorChar & " ", Properties.Items.Where(Function(i) i.CheckState = CheckState.Checked).Select(Function(i) Convert.ToString(i.Value)))
        End Sub
        Public Sub SetEditValue(value As Object)
            Dim parts = Convert.ToString(value).Split(Properties.SeparatorChar).Select(Function(s) s.Trim()).ToList()
            For Each i In Properties.Items
                i.CheckState = If(parts.Contains(Convert.ToString(i.Value)), CheckState.Checked, CheckState.Unchecked)
            Next
            EditValue = value
        End Sub
        Public Sub CheckAll()
            For Each i In Properties.Items : i.CheckState = CheckState.Checked : Next
            RefreshEditValue()
        End Sub
        Public Overrides Sub ShowPopup()
            Dim menu As New ContextMenuStrip()
            For Each i In Properties.Items
                Dim it = i
                Dim m As New ToolStripMenuItem(it.ToString()) With {.Checked = it.CheckState = CheckState.Checked, .CheckOnClick = True}
                AddHandler m.CheckedChanged, Sub()
                                                 it.CheckState = If(m.Checked, CheckState.Checked, CheckState.Unchecked)
                                                 RefreshEditValue()
                                             End Sub
                menu.Items.Add(m)
            Next
            If menu.Items.Count > 0 Then menu.Show(Me, New Point(0, Height))
        End Sub
    End Class

    Public Enum TokenEditMode
        [Default]
        Manual
        TokenList
    End Enum

    Public Enum TokenEditAutoHeightMode
        [Default]
        RestrictedExpand
        Expand
    End Enum

    Public Class TokenEditValidateTokenEventArgs
        Inherits EventArgs
        Public Sub New(description As String)
            Me.Description = description : Value = description
        End Sub
        Public Property Description As String
        Public Property Value As Object
        Public Property IsValid As Boolean
    End Class

    ''' Tokens typed as text separated by the separators; EditValue is the joined list.
    Public Class TokenEdit
        Inherits TextEdit
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemTokenEdit()
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemTokenEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemTokenEdit)
            End Get
        End Property
        ''' <summary>
        ''' ValidateToken is never raised here, unlike DevExpress, which raises it for text typed in
        ''' Manual mode so a handler can accept or reject the token.
        ''' </summary>
        Public Event ValidateToken As EventHandler(Of TokenEditValidateTokenEventArgs)
        Public ReadOnly Property SelectedItems As List(Of Object)
            Get
                Dim seps = If(Properties.Separators.Count = 0, {","}, Properties.Separators.ToArray())
                Return Text.Split(seps, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CObj(s.Trim())).Where(Function(s) s.ToString() <> "").ToList()
            End Get
        End Property
    End Class

    Public Class CheckEdit
        Inherits CheckBox
        Private ReadOnly _properties As New RepositoryItemCheckEdit()
        Public Event EditValueChanged As EventHandler
        ''' <summary>
        ''' CheckEdit never raises EditValueChanging here, so no handler can cancel a check change,
        ''' and ErrorText shows nothing. DevExpress raises EditValueChanging before the value
        ''' changes and shows the error text with an icon.
        ''' </summary>
        Public Event EditValueChanging As ChangingEventHandler
        Public Sub New()
            _properties.Owner = Me
            AddHandler _properties.PropertiesChanged, Sub()
                                                          If _properties.Caption <> "" Then MyBase.Text = _properties.Caption
                                                          AutoCheck = Not _properties.ReadOnly
                                                      End Sub
        End Sub
        Public ReadOnly Property Properties As RepositoryItemCheckEdit
            Get
                Return _properties
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return _properties.LookAndFeel
            End Get
        End Property
        Public Property ToolTip As String = ""
        Public Property SuperTip As SuperToolTip
        Public Property MenuManager As DevExpress.Utils.Menu.IDXMenuManager
        Public Property StyleController As Object
        Public Property ErrorText As String = ""
        Public Property EditValue As Object
            Get
                Return If(CheckState = CheckState.Checked, _properties.ValueChecked, If(CheckState = CheckState.Indeterminate, _properties.ValueGrayed, _properties.ValueUnchecked))
            End Get
            Set(value As Object)
                If value Is Nothing OrElse IsDBNull(value) Then
                    CheckState = If(_properties.AllowGrayed, CheckState.Indeterminate, CheckState.Unchecked)
                ElseIf Object.Equals(value, _properties.ValueChecked) OrElse (TypeOf value Is Boolean AndAlso CBool(value) AndAlso TypeOf _properties.ValueChecked Is Boolean) Then
                    Checked = True
                ElseIf TypeOf value Is String AndAlso TypeOf _properties.ValueChecked Is Boolean Then
                    Checked = value.ToString().Equals("True", StringComparison.OrdinalIgnoreCase) OrElse value.ToString() = "1"
                Else
                    Checked = False
                End If
            End Set
        End Property
        Protected Overrides Sub OnCheckStateChanged(e As EventArgs)
            MyBase.OnCheckStateChanged(e)
            RaiseEvent EditValueChanged(Me, e)
            _properties.RaiseEditValueChanged(Me, e)
            _properties.RaiseCheckedChanged(Me, e)
        End Sub
    End Class

    Public Class ToggleSwitch
        Inherits CheckEdit
        ''' <summary>
        ''' These Properties are a second repository item that the CheckEdit base never reads, so
        ''' only their OnText and OffText reach the switch; its ReadOnly and check values come from
        ''' the base's. In DevExpress the ToggleSwitch's Properties are the ones that govern it.
        ''' </summary>
        Public Shadows ReadOnly Property Properties As RepositoryItemToggleSwitch
            Get
                Return _toggle
            End Get
        End Property
        Private ReadOnly _toggle As New RepositoryItemToggleSwitch()
        Public Property IsOn As Boolean
            Get
                Return Checked
            End Get
            Set(value As Boolean)
                Checked = value
            End Set
        End Property
        Public Event Toggled As EventHandler
        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            MyBase.OnCheckedChanged(e)
            MyBase.Text = If(Checked, _toggle.OnText, _toggle.OffText)
            RaiseEvent Toggled(Me, e)
        End Sub
    End Class

    Public Class RadioGroup
        Inherits Panel
        Private ReadOnly _properties As New RepositoryItemRadioGroup()
        Private _index As Integer = -1
        Public Event SelectedIndexChanged As EventHandler
        Public Event EditValueChanged As EventHandler
        Public ReadOnly Property Properties As RepositoryItemRadioGroup
            Get
                Return _properties
            End Get
        End Property
        Public Property SelectedIndex As Integer
            Get
                Return _index
            End Get
            Set(value As Integer)
                If value = _index Then Return
                _index = value
                For i = 0 To Controls.Count - 1
                    DirectCast(Controls(i), RadioButton).Checked = (i = value)
                Next
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                _properties.RaiseSelectedIndexChanged(Me, EventArgs.Empty)
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
                _properties.RaiseEditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property EditValue As Object
            Get
                Return If(_index >= 0 AndAlso _index < _properties.Items.Count, _properties.Items(_index).Value, Nothing)
            End Get
            Set(value As Object)
                SelectedIndex = _properties.Items.GetItemIndexByValue(value)
            End Set
        End Property
        ''' <summary>
        ''' The buttons are built once, when the control is created, so items added or changed later
        ''' don't show. DevExpress redraws the group whenever its Items change.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            Controls.Clear()
            Dim y = 2
            For i = 0 To _properties.Items.Count - 1
                Dim idx = i
                Dim rb As New RadioButton() With {.Text = _properties.Items(i).Description, .Location = New Point(4, y), .AutoSize = True, .Checked = (i = _index), .Enabled = _properties.Items(i).Enabled}
                AddHandler rb.CheckedChanged, Sub() If rb.Checked Then SelectedIndex = idx
                Controls.Add(rb)
                y += 22
            Next
        End Sub
    End Class

    Public Enum ButtonStyles
        [Default]
        Simple
        Flat
        HotFlat
        UltraFlat
        Style3D
        Office2003
    End Enum

    Public Class SimpleButtonImageOptions
        Public Property Image As Image
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
        Public Property SvgImageSize As Size
        Public Property ImageList As Object
        Public Property ImageIndex As Integer = -1
        Public Property Location As ImageLocation
        Public Property ImageToTextAlignment As ImageAlignToText
        Public Property ImageToTextIndent As Integer
    End Class

    Public Enum ImageLocation
        [Default]
        TopCenter
        TopLeft
        TopRight
        MiddleCenter
        MiddleLeft
        MiddleRight
        BottomCenter
        BottomLeft
        BottomRight
    End Enum

    Public Enum TileItemContentAlignment
        [Default]
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
        Manual
    End Enum

    Public Enum TileItemImageScaleMode
        [Default]
        NoScale
        Stretch
        ZoomInside
        ZoomOutside
        Squeeze
    End Enum

    Public Enum ColumnFilterPopupMode
        [Default]
        Classic
        Excel
    End Enum

    Public Class WindowsFormsSettings
        Public Shared Property ColumnFilterPopupMode As ColumnFilterPopupMode
        Public Shared Property DefaultFont As Font
        Public Shared Property AllowDpiScale As Boolean
        Public Shared Property TouchUIMode As Integer
        Public Shared Property ScrollUIMode As Integer
        ''' <summary>
        ''' Both methods do nothing here, and the shared settings above are only stored. In
        ''' DevExpress, SetDPIAware makes the process DPI-aware and EnableFormSkins lets skins paint
        ''' form title bars.
        ''' </summary>
        Public Shared Sub SetDPIAware()
        End Sub
        Public Shared Sub EnableFormSkins()
        End Sub
    End Class

    Public Enum ImageAlignToText
        None
        LeftTop
        LeftCenter
        LeftBottom
        RightTop
        RightCenter
        RightBottom
        TopLeft
        TopCenter
        TopRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Class SimpleButton
        Inherits Button
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceHovered As New AppearanceObject()
        Public ReadOnly Property AppearancePressed As New AppearanceObject()
        Public ReadOnly Property AppearanceDisabled As New AppearanceObject()
        Public ReadOnly Property ImageOptions As New SimpleButtonImageOptions()
        Public Property ButtonStyle As BorderStyles
        Public Property ToolTip As String = ""
        Public Property ToolTipTitle As String = ""
        Public Property SuperTip As SuperToolTip
        Public Property AllowFocus As Boolean = True
        Public Property AllowGlyphSkinning As DefaultBoolean
        Public Property PaintStyle As PaintStyles
        Public Property ShowFocusRectangle As DefaultBoolean
        Public Property StyleController As Object
        Public Property ImageLocation As ImageLocation
        Public Property AutoWidthInLayoutControl As Boolean
        Public Property DropDownControl As Object
        Public Sub New()
            Appearance.Bind(Me)
        End Sub
        Protected Overrides Sub OnCreateControl()
            ' Only ImageOptions.Image is shown, left of the text, and only if set before the
            ' control is created. ImageOptions.Location, SvgImage, ImageList and the hovered,
            ' pressed and disabled appearances are ignored here, though DevExpress honours them.
            If ImageOptions.Image IsNot Nothing AndAlso Image Is Nothing Then Image = ImageOptions.Image : ImageAlign = ContentAlignment.MiddleLeft : TextImageRelation = TextImageRelation.ImageBeforeText
            MyBase.OnCreateControl()
        End Sub
    End Class

    Public Class CheckButton
        Inherits SimpleButton
        Private _checked As Boolean
        Public Event CheckedChanged As EventHandler
        Public Property GroupIndex As Integer = -1
        Public Property AllowAllUnchecked As Boolean
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return
                _checked = value
                FlatStyle = If(value, FlatStyle.Flat, FlatStyle.Standard)
                BackColor = If(value, SystemColors.ControlDark, SystemColors.Control)
                UseVisualStyleBackColor = Not value
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                If value AndAlso GroupIndex >= 0 AndAlso Parent IsNot Nothing Then
                    For Each c In Parent.Controls.OfType(Of CheckButton)()
                        If c IsNot Me AndAlso c.GroupIndex = GroupIndex Then c.Checked = False
                    Next
                End If
            End Set
        End Property
        Protected Overrides Sub OnClick(e As EventArgs)
            If Not (Checked AndAlso GroupIndex >= 0 AndAlso Not AllowAllUnchecked) Then Checked = Not Checked
            MyBase.OnClick(e)
        End Sub
    End Class

    Public Class DropDownButton
        Inherits SimpleButton
        Public Property ActAsDropDown As Boolean
        Public Property ShowArrowButton As Boolean = True
        Public Event ArrowButtonClick As EventHandler
        ''' <summary>
        ''' Any click on the button opens a PopupMenu here, another kind of DropDownControl opens
        ''' nothing, and ArrowButtonClick is never raised, whatever ActAsDropDown and
        ''' ShowArrowButton hold. In DevExpress, without ActAsDropDown only the arrow opens the
        ''' drop-down and the rest raises Click alone.
        ''' </summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            Dim p = TryCast(DropDownControl, DevExpress.XtraBars.PopupMenu)
            If p IsNot Nothing Then p.ShowPopup(PointToScreen(New Point(0, Height)))
        End Sub
    End Class

    Public Enum LabelAutoSizeMode
        [Default]
        None
        Horizontal
        Vertical
    End Enum

    Public Enum LabelLineOrientation
        [Default]
        Horizontal
        Vertical
    End Enum

    Public Class LabelControl
        Inherits Label
        Private _autoSizeMode As LabelAutoSizeMode
        Public Sub New()
            AutoSize = True
            Appearance.Bind(Me)
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceDisabled As New AppearanceObject()
        Public ReadOnly Property AppearanceHovered As New AppearanceObject()
        Public ReadOnly Property AppearancePressed As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property ImageOptions As New SimpleButtonImageOptions()
        Public Property LineVisible As Boolean
        Public Property LineOrientation As LabelLineOrientation
        Public Property LineLocation As Integer
        ''' <summary>
        ''' AllowHtmlString has no effect here: tags show as typed, HyperlinkClick is never raised
        ''' and LineVisible draws no line. DevExpress formats the HTML, raises HyperlinkClick for a
        ''' clicked link and draws the line.
        ''' </summary>
        Public Property AllowHtmlString As Boolean
        Public Property ShowLineShadow As Boolean
        Public Property ToolTip As String = ""
        Public Property SuperTip As SuperToolTip
        Public Property ImageAlignToText As ImageAlignToText
        Public Property HtmlImages As Object
        Public Event HyperlinkClick As EventHandler
        Public Shadows Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return _autoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                _autoSizeMode = value
                AutoSize = value <> LabelAutoSizeMode.None AndAlso value <> LabelAutoSizeMode.Vertical
                FitHeight()
            End Set
        End Property
        ' Vertical: the width stays as set and the height follows the text wrapped to it (one line at least), but where
        ' the label fills its container or a side of it, whose height it then takes.
        Private Sub FitHeight()
            If _autoSizeMode <> LabelAutoSizeMode.Vertical OrElse Dock = DockStyle.Fill OrElse Dock = DockStyle.Left OrElse Dock = DockStyle.Right Then Return
            Height = Math.Max(Font.Height, TextRenderer.MeasureText(Text, Font, New Size(Math.Max(1, Width - Padding.Horizontal), 0), TextFormatFlags.WordBreak).Height) + Padding.Vertical
        End Sub
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitHeight()
        End Sub
        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            FitHeight()
        End Sub
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            FitHeight()
        End Sub
    End Class

    Public Class HyperlinkLabelControl
        Inherits LabelControl
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private _border As BorderStyles
        Public Sub New()
            Appearance.Bind(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Property ContentImage As Image
        Public Property ContentImageAlignment As ContentAlignment
        Public Property AllowTouchScroll As Boolean
        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return _border
            End Get
            Set(value As BorderStyles)
                _border = value
                MyBase.BorderStyle = If(value = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
    End Class

    Public Class GroupControl
        Inherits GroupBox
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Public Sub New()
            Appearance.Bind(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceCaption As New AppearanceObject()
        Public ReadOnly Property CustomHeaderButtons As New List(Of Object)()
        Public Property CaptionLocation As Locations
        Public Property CaptionImageOptions As New SimpleButtonImageOptions()
        Public Property GroupStyle As Integer
        Public Property BorderStyle As BorderStyles
        Private _showCaption As Boolean = True
        Private _caption As String
        Public Property ShowCaption As Boolean
            Get
                Return _showCaption
            End Get
            Set(value As Boolean)
                ' Hiding the caption empties Text, which stays empty until ShowCaption is set
                ' again. In DevExpress, Text keeps the caption while it is hidden.
                ' CustomHeaderButtons show nothing here and CustomButtonClick is never raised.
                If value = _showCaption Then Return
                _showCaption = value
                If value Then
                    MyBase.Text = _caption
                Else
                    _caption = MyBase.Text : MyBase.Text = ""
                End If
            End Set
        End Property
        Public Event CustomButtonClick As EventHandler
    End Class

    Public Enum SplitPanelVisibility
        Both
        Panel1
        Panel2
    End Enum


    ''' One side of a split container: a panel filling the Windows Forms splitter panel.
    Public Class SplitGroupPanel
        Inherits PanelControl
        Public Sub New()
            Dock = DockStyle.Fill
            BorderStyle = BorderStyles.NoBorder
        End Sub
        Public Property ShowCaption As Boolean
        ''' <summary>
        ''' MinSize and ShowCaption are only stored here, unlike DevExpress, where MinSize stops the
        ''' splitter from making the panel smaller and ShowCaption shows a caption.
        ''' </summary>
        Public Property MinSize As Integer
    End Class

    ''' Two panels with a splitter; Horizontal means side by side.
    Public Class SplitContainerControl
        Inherits SplitContainer
        Private ReadOnly _panel1 As New SplitGroupPanel()
        Private ReadOnly _panel2 As New SplitGroupPanel()
        Public Shadows ReadOnly Property Panel1 As SplitGroupPanel
            Get
                Return _panel1
            End Get
        End Property
        Public Shadows ReadOnly Property Panel2 As SplitGroupPanel
            Get
                Return _panel2
            End Get
        End Property
        ''' Its two panels, first then second, as the container's controls are listed.
        Public Shadows ReadOnly Property Controls As Control()
            Get
                Return {_panel1, _panel2}
            End Get
        End Property
        Private _horizontal As Boolean = True
        Private _position As Integer = -1
        Public Event SplitterPositionChanged As EventHandler
        ''' <summary>
        ''' SplitGroupPanelCollapsed is never raised here, unlike DevExpress, which raises it when a
        ''' panel is collapsed or restored.
        ''' </summary>
        Public Event SplitGroupPanelCollapsed As EventHandler
        Public Sub New()
            Orientation = Orientation.Vertical
            MyBase.Panel1.Controls.Add(_panel1)
            MyBase.Panel2.Controls.Add(_panel2)
        End Sub
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Property CollapsePanel As SplitCollapsePanel
        Public Property ShowSplitGlyph As DefaultBoolean
        Public Property Horizontal As Boolean
            Get
                Return _horizontal
            End Get
            Set(value As Boolean)
                _horizontal = value
                Orientation = If(value, Orientation.Vertical, Orientation.Horizontal)
            End Set
        End Property
        Public Property SplitterPosition As Integer
            Get
                Return SplitterDistance
            End Get
            Set(value As Integer)
                _position = value
                Try
                    If value > 0 AndAlso value < If(Orientation = Orientation.Vertical, Width, Height) Then SplitterDistance = value
                Catch ex As InvalidOperationException
                End Try
            End Set
        End Property
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            If _position > 0 AndAlso _position < If(Orientation = Orientation.Vertical, Width, Height) - Panel2MinSize AndAlso SplitterDistance <> _position Then
                Try
                    SplitterDistance = _position
                Catch ex As InvalidOperationException
                End Try
            End If
        End Sub
        Private Sub Moved(sender As Object, e As SplitterEventArgs) Handles Me.SplitterMoved
            _position = SplitterDistance
            RaiseEvent SplitterPositionChanged(Me, EventArgs.Empty)
        End Sub
        Public Property PanelVisibility As SplitPanelVisibility
            Get
                Return If(Panel1Collapsed, SplitPanelVisibility.Panel2, If(Panel2Collapsed, SplitPanelVisibility.Panel1, SplitPanelVisibility.Both))
            End Get
            Set(value As SplitPanelVisibility)
                Panel1Collapsed = (value = SplitPanelVisibility.Panel2)
                Panel2Collapsed = (value = SplitPanelVisibility.Panel1)
            End Set
        End Property
        Public Property Collapsed As Boolean
            Get
                Return Panel1Collapsed OrElse Panel2Collapsed
            End Get
            Set(value As Boolean)
                If CollapsePanel = SplitCollapsePanel.Panel2 Then Panel2Collapsed = value Else Panel1Collapsed = value
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
    End Class

    Public Enum SplitCollapsePanel
        None
        Panel1
        Panel2
    End Enum

    Public Class SplitterControl
        Inherits Splitter
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel(Me)
    End Class

    Public Class PictureEdit
        Inherits PictureBox
        Private ReadOnly _properties As New RepositoryItemPictureEdit()
        Public Event EditValueChanged As EventHandler
        Public Event ImageChanged As EventHandler
        Public Sub New()
            _properties.Owner = Me
            AddHandler _properties.PropertiesChanged, Sub() ApplySizeMode()
        End Sub
        Public ReadOnly Property Properties As RepositoryItemPictureEdit
            Get
                ApplySizeMode()
                Return _properties
            End Get
        End Property
        Private Sub ApplySizeMode()
            ' Clip maps to Normal, Stretch to StretchImage, and every other mode to Zoom, Squeeze
            ' included, so a small picture is enlarged here. In DevExpress, Squeeze shows an image
            ' smaller than the box at its own size.
            SizeMode = If(_properties.SizeMode = PictureSizeMode.Clip, PictureBoxSizeMode.Normal, If(_properties.SizeMode = PictureSizeMode.Stretch, PictureBoxSizeMode.StretchImage, PictureBoxSizeMode.Zoom))
        End Sub
        Public Property ToolTip As String = ""
        Public Property MenuManager As DevExpress.Utils.Menu.IDXMenuManager
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
        Public Shadows Property Image As Image
            Get
                Return MyBase.Image
            End Get
            Set(value As Image)
                MyBase.Image = value
                RaiseEvent ImageChanged(Me, EventArgs.Empty)
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property EditValue As Object
            Get
                ' EditValue reads back the Image even when a byte array was put in, unlike
                ' DevExpress, which by default gives back the value in the form it was assigned.
                Return Image
            End Get
            Set(value As Object)
                If TypeOf value Is Byte() Then
                    Using ms As New IO.MemoryStream(DirectCast(value, Byte()))
                        Image = New Bitmap(ms)
                    End Using
                Else
                    Image = TryCast(value, Image)
                End If
            End Set
        End Property
    End Class

    Public Class ProgressBarControl
        Inherits ProgressBar
        Private ReadOnly _properties As New RepositoryItemProgressBar()
        Public ReadOnly Property Properties As RepositoryItemProgressBar
            Get
                Return _properties
            End Get
        End Property
        Public Property Position As Integer
            Get
                Return Value
            End Get
            Set(v As Integer)
                ' Properties.Minimum and Maximum reach the bar only when Position is set, so
                ' changing them later leaves the old range showing. In DevExpress the bar follows
                ' its Properties at once.
                Maximum = Math.Max(_properties.Maximum, 1) : Minimum = _properties.Minimum
                Value = Math.Min(Math.Max(v, Minimum), Maximum)
            End Set
        End Property
        Public Property EditValue As Object
            Get
                Return Position
            End Get
            Set(v As Object)
                Position = If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
            End Set
        End Property
        Public Sub Increment(v As Integer)
            Position += v
        End Sub
        Public Sub PerformStep()
            Position += _properties.Step
        End Sub
    End Class

    Public Class MarqueeProgressBarControl
        Inherits ProgressBar
        Public Sub New()
            Style = ProgressBarStyle.Marquee
        End Sub
        Public ReadOnly Property Properties As New RepositoryItemMarqueeProgressBar()
        Public Property EditValue As Object
    End Class

    Public Class TrackBarControl
        Inherits TrackBar
        ''' <summary>
        ''' Settings put in these Properties never reach the bar, which keeps the Windows Forms
        ''' TrackBar's own range and step. In DevExpress, Properties set the track bar's range and
        ''' ticks.
        ''' </summary>
        Public ReadOnly Property Properties As New RepositoryItemTrackBar()
        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = CInt(v)
            End Set
        End Property
    End Class

    Public Class ZoomTrackBarControl
        Inherits TrackBarControl
    End Class

    ''' A message box with the Windows Forms one behind it.
    Public Class XtraMessageBox
        Public Shared Property AllowHtmlText As Boolean
        Public Shared Property AllowCustomLookAndFeel As Boolean
        Public Shared Property SmartTextWrap As Boolean
        Public Shared Function Show(text As String) As DialogResult
            Return MessageBox.Show(text)
        End Function
        Public Shared Function Show(text As String, caption As String) As DialogResult
            Return MessageBox.Show(text, caption)
        End Function
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons) As DialogResult
            Return MessageBox.Show(text, caption, buttons)
        End Function
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon, defaultButton)
        End Function
        Public Shared Function Show(owner As IWin32Window, text As String) As DialogResult
            Return MessageBox.Show(owner, text)
        End Function
        Public Shared Function Show(owner As IWin32Window, text As String, caption As String) As DialogResult
            Return MessageBox.Show(owner, text, caption)
        End Function
        Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons) As DialogResult
            Return MessageBox.Show(owner, text, caption, buttons)
        End Function
        Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(owner, text, caption, buttons, icon)
        End Function
        Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton) As DialogResult
            Return MessageBox.Show(owner, text, caption, buttons, icon, defaultButton)
        End Function
        ''' <summary>
        ''' The look and feel is ignored and a plain Windows Forms message box is shown, as for
        ''' every Show here, so AllowHtmlText changes nothing either. DevExpress skins the box and
        ''' can format HTML in its text.
        ''' </summary>
        Public Shared Function Show(lookAndFeel As UserLookAndFeel, text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function
        Public Shared Function Show(lookAndFeel As UserLookAndFeel, owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(owner, text, caption, buttons, icon)
        End Function
        Public Shared Function Show(args As XtraMessageBoxArgs) As DialogResult
            ' Only four button sets exist here: Yes brings YesNo, or YesNoCancel with Cancel;
            ' Cancel without Yes brings OKCancel; anything else, Retry and Abort say, gives OK
            ' alone. DefaultButtonIndex, AutoCloseOptions and the do-not-show-again box are
            ' ignored. DevExpress shows exactly the given buttons, focuses the default one and can
            ' close after the delay.
            Dim buttons = MessageBoxButtons.OK
            If args.Buttons IsNot Nothing AndAlso args.Buttons.Length > 0 Then
                Dim set_ = args.Buttons.ToList()
                If set_.Contains(DialogResult.Yes) Then
                    buttons = If(set_.Contains(DialogResult.Cancel), MessageBoxButtons.YesNoCancel, MessageBoxButtons.YesNo)
                ElseIf set_.Contains(DialogResult.Cancel) Then
                    buttons = MessageBoxButtons.OKCancel
                End If
            End If
            Return MessageBox.Show(args.Owner, args.Text, args.Caption, buttons, args.Icon)
        End Function
    End Class

    ''' <summary>The modal expression editor of unbound grid columns and pivot fields: the expression, the field names it can use beside it (a double click puts one in), OK and Cancel.</summary>
    Friend NotInheritable Class ExpressionEditorForm
        ''' Gives the expression as edited on OK, Nothing on Cancel.
        Friend Shared Function Edit(expression As String, fieldNames As IEnumerable(Of String)) As String
            Using f As New Form() With {.Text = "Expression Editor", .Width = 560, .Height = 320, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim box As New TextBox() With {.Name = "Expression", .Multiline = True, .Dock = DockStyle.Fill, .Text = expression}
                Dim fields As New ListBox() With {.Name = "Fields", .Dock = DockStyle.Right, .Width = 200}
                fields.Items.AddRange(fieldNames.Cast(Of Object)().ToArray())
                AddHandler fields.DoubleClick, Sub() If fields.SelectedItem IsNot Nothing Then box.SelectedText = "[" & fields.SelectedItem.ToString() & "]"
                Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
                buttons.Controls.AddRange({cancel, ok})
                f.Controls.AddRange({box, fields, buttons})
                f.AcceptButton = ok : f.CancelButton = cancel
                Return If(f.ShowDialog() = DialogResult.OK, box.Text, Nothing)
            End Using
        End Function
    End Class

    Public Class XtraMessageBoxArgs
        Public Sub New()
        End Sub
        Public Sub New(owner As IWin32Window, text As String, caption As String)
            Me.Owner = owner : Me.Text = text : Me.Caption = caption
        End Sub
        Public Property Owner As IWin32Window
        Public Property Text As String
        Public Property Caption As String
        Public Property Buttons As DialogResult()
        Public Property Icon As MessageBoxIcon
        Public Property DefaultButtonIndex As Integer
        Public Property AutoCloseOptions As New AutoCloseOptions()
        Public Property AllowHtmlText As DefaultBoolean
        Public Property DoNotShowAgainCheckBoxVisible As Boolean
    End Class

    Public Class AutoCloseOptions
        Public Property Delay As Integer
        Public Property ShowTimerOnDefaultButton As Boolean
    End Class

    Public Class XtraOpenFileDialog
        Inherits Component
        Private ReadOnly _d As New OpenFileDialog()
        Public Property FileName As String
            Get
                Return _d.FileName
            End Get
            Set(value As String)
                _d.FileName = value
            End Set
        End Property
        Public ReadOnly Property FileNames As String()
            Get
                Return _d.FileNames
            End Get
        End Property
        Public Property Filter As String
            Get
                Return _d.Filter
            End Get
            Set(value As String)
                _d.Filter = value
            End Set
        End Property
        Public Property FilterIndex As Integer
            Get
                Return _d.FilterIndex
            End Get
            Set(value As Integer)
                _d.FilterIndex = value
            End Set
        End Property
        Public Property InitialDirectory As String
            Get
                Return _d.InitialDirectory
            End Get
            Set(value As String)
                _d.InitialDirectory = value
            End Set
        End Property
        Public Property Title As String
            Get
                Return _d.Title
            End Get
            Set(value As String)
                _d.Title = value
            End Set
        End Property
        Public Property Multiselect As Boolean
            Get
                Return _d.Multiselect
            End Get
            Set(value As Boolean)
                _d.Multiselect = value
            End Set
        End Property
        Public Property DefaultExt As String
            Get
                Return _d.DefaultExt
            End Get
            Set(value As String)
                _d.DefaultExt = value
            End Set
        End Property
        Public Property CheckFileExists As Boolean
            Get
                Return _d.CheckFileExists
            End Get
            Set(value As Boolean)
                _d.CheckFileExists = value
            End Set
        End Property
        Public Property RestoreDirectory As Boolean
            Get
                Return _d.RestoreDirectory
            End Get
            Set(value As Boolean)
                _d.RestoreDirectory = value
            End Set
        End Property
        Public Function ShowDialog() As DialogResult
            Return _d.ShowDialog()
        End Function
        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Return _d.ShowDialog(owner)
        End Function
    End Class

    Public Class XtraSaveFileDialog
        Inherits Component
        Private ReadOnly _d As New SaveFileDialog()
        Public Property FileName As String
            Get
                Return _d.FileName
            End Get
            Set(value As String)
                _d.FileName = value
            End Set
        End Property
        Public Property Filter As String
            Get
                Return _d.Filter
            End Get
            Set(value As String)
                _d.Filter = value
            End Set
        End Property
        Public Property FilterIndex As Integer
            Get
                Return _d.FilterIndex
            End Get
            Set(value As Integer)
                _d.FilterIndex = value
            End Set
        End Property
        Public Property InitialDirectory As String
            Get
                Return _d.InitialDirectory
            End Get
            Set(value As String)
                _d.InitialDirectory = value
            End Set
        End Property
        Public Property Title As String
            Get
                Return _d.Title
            End Get
            Set(value As String)
                _d.Title = value
            End Set
        End Property
        Public Property DefaultExt As String
            Get
                Return _d.DefaultExt
            End Get
            Set(value As String)
                _d.DefaultExt = value
            End Set
        End Property
        Public Property OverwritePrompt As Boolean
            Get
                Return _d.OverwritePrompt
            End Get
            Set(value As Boolean)
                _d.OverwritePrompt = value
            End Set
        End Property
        Public Function ShowDialog() As DialogResult
            Return _d.ShowDialog()
        End Function
        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Return _d.ShowDialog(owner)
        End Function
    End Class

    Public Class XtraFolderBrowserDialog
        Inherits Component
        Private ReadOnly _d As New FolderBrowserDialog()
        Public Property SelectedPath As String
            Get
                Return _d.SelectedPath
            End Get
            Set(value As String)
                _d.SelectedPath = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return _d.Description
            End Get
            Set(value As String)
                _d.Description = value
            End Set
        End Property
        Public Property ShowNewFolderButton As Boolean
            Get
                Return _d.ShowNewFolderButton
            End Get
            Set(value As Boolean)
                _d.ShowNewFolderButton = value
            End Set
        End Property
        ''' <summary>
        ''' Title, DialogStyle and Multiselect are only stored and never reach the dialog, unlike
        ''' DevExpress, where Title becomes the dialog's caption.
        ''' </summary>
        Public Property Title As String
        Public Property DialogStyle As Integer
        Public Property Multiselect As Boolean
        Public Function ShowDialog() As DialogResult
            Return _d.ShowDialog()
        End Function
        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Return _d.ShowDialog(owner)
        End Function
    End Class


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
        ''' <summary>
        ''' DefaultDraw does nothing here, unlike DevExpress, where it paints the item the standard
        ''' way so a handler can draw over it.
        ''' </summary>
        Public Sub DefaultDraw()
        End Sub
    End Class


    Public Class ListBoxControl
        Inherits ListBox
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public Property HotTrackItems As Boolean
        Public Property HighlightedItemStyle As Integer
        Public Property IncrementalSearch As Boolean
        ''' <summary>
        ''' SortOrder and HotTrackItems are only stored here, unlike DevExpress, which sorts the
        ''' items by SortOrder and highlights the item under the mouse when HotTrackItems is set.
        ''' </summary>
        Public Property SortOrder As SortOrder
        Public Property ItemAutoHeight As Boolean
        Public Property ItemPadding As Padding
        Public Property ContextButtonOptions As Object
        Public Property AllowHtmlDraw As DefaultBoolean
        Public Property ToolTip As String
        Public Property ShowFocusRect As Boolean = True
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
        ' Mono's ListBox leaves its top row where it was when rows at the end are removed (the last
        ' one, scrolled to), and its paint then asks for a row past the end and the error ends the
        ' window; the list shows its last rows instead, as DevExpress's list does.
        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = &HF AndAlso TopIndex >= Items.Count AndAlso Items.Count > 0 Then TopIndex = Items.Count - 1
            MyBase.WndProc(m)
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
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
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
        ''' <summary>
        ''' AllowGrayed is only stored, so a click moves an item only between checked and unchecked.
        ''' With AllowGrayed in DevExpress, a click also passes through the grayed state.
        ''' </summary>
        Public Property AllowGrayed As Boolean
        ' The checked entries: values added plainly come back as those values, items as items.
        Public Shadows ReadOnly Property CheckedItems As List(Of Object)
            Get
                Return Items.Where(Function(i) i.CheckState = CheckState.Checked).Select(Function(i) If(i.Plain, i.Value, i)).ToList()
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
                ' Changes a handler makes to this TemplatedItem are dropped, because the base
                ' class draws the item its own way afterwards. DevExpress draws the item from the
                ' customized template.
                RaiseEvent CustomizeItem(Me, New CustomizeTemplatedItemEventArgs(e.Index, Items(e.Index).Value, New DevExpress.XtraEditors.TableLayout.TemplatedItem(Templates.FirstOrDefault())))
            End If
            MyBase.OnDrawItem(e)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Container
    ''' <summary>A control that hosts editors (the HTML content control is one).</summary>
    Public Class EditorContainer
        Inherits Panel
    End Class
End Namespace
