' Stands in for DevExpress DevExpress.XtraBars: bar items, bars, pop-up menus and the bar manager, shown with Windows Forms tool strips.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always
        Never
        OnlyInCustomizing
        OnlyInRuntime
    End Enum

    Public Enum BarItemPaintStyle
        Standard
        Caption
        CaptionInMenu
        CaptionGlyph
    End Enum

    Public Enum BarButtonStyle
        [Default]
        Check
        DropDown
        CheckDropDown
    End Enum

    Public Enum BarStaticItemSize
        None
        Content
        Spring
    End Enum

    Public Enum BarItemLinkAlignment
        [Default]
        Left
        Right
    End Enum

    Public Enum CheckBoxVisibility
        None
        BeforeText
        AfterText
    End Enum

    Public Enum BarDockStyle
        None
        Left
        Top
        Right
        Bottom
        Standalone
    End Enum

    <Flags>
    Public Enum BarLinkUserDefines
        None = 0
        Caption = 1
        Glyph = 2
        PaintStyle = 4
        Width = 8
        EditWidth = 16
        KeyTip = 32
        DropDownKeyTip = 64
    End Enum

    <Flags>
    Public Enum BarItemCaptionAlignment
        [Default]
        Left
        Right
        Top
        Bottom
    End Enum

    Public Class BarShortcut
        Public Sub New()
        End Sub
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
        Public Sub New(key1 As Keys, key2 As Keys)
            Me.Key = key1 : SecondKey = key2
        End Sub
        Public ReadOnly Property Key As Keys
        Public ReadOnly Property SecondKey As Keys
        Public ReadOnly Property IsExist As Boolean
            Get
                Return Key <> Keys.None
            End Get
        End Property
        Public Shared ReadOnly Empty As New BarShortcut()
        Public Overrides Function ToString() As String
            Return If(IsExist, New KeysConverter().ConvertToString(Key), "")
        End Function
    End Class

    Public Class BarItemImageOptions
        Public Property SmallImageSize As Size
        Public Property ImagePadding As Padding
        Public Property Image As Image
        Public Property LargeImage As Image
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
        Public Property SvgImageSize As Size
        Public Property ImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
        Public Property DisabledImage As Image
        Public Property AllowGlyphSkinning As DefaultBoolean
        Public Property ImageUri As Object
        Public Property SvgImageColorizationMode As Integer
        Public Sub Assign(source As BarItemImageOptions)
            If source Is Nothing Then Return
            Image = source.Image : LargeImage = source.LargeImage : SvgImage = source.SvgImage : ImageIndex = source.ImageIndex : LargeImageIndex = source.LargeImageIndex
        End Sub
    End Class

    Public Class BarItemAppearance
        Public ReadOnly Property Normal As New AppearanceObject()
        Public ReadOnly Property Hovered As New AppearanceObject()
        Public ReadOnly Property Pressed As New AppearanceObject()
        Public ReadOnly Property Disabled As New AppearanceObject()
    End Class

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As BarItem, link As BarItemLink)
            Me.Item = item : Me.Link = link
        End Sub
        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property Link As BarItemLink
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    Public Class ListItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As BarItem, index As Integer)
            Me.Item = item : Me.Index = index
        End Sub
        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property Index As Integer
    End Class

    Public Delegate Sub ListItemClickEventHandler(sender As Object, e As ListItemClickEventArgs)

    ''' A command; each place that links it shows a tool strip item that follows Caption, Enabled, Visibility and clicks back.
    Public Class BarItem
        Inherits Component
        Private _caption As String = ""
        Private _enabled As Boolean = True
        Private _visibility As BarItemVisibility = BarItemVisibility.Always
        Private _hint As String = ""
        Private ReadOnly _views As New List(Of ToolStripItem)
        Public Event ItemClick As ItemClickEventHandler
        Public Event ItemPress As ItemClickEventHandler
        Public Event ItemDoubleClick As ItemClickEventHandler
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager)
            manager?.Items.Add(Me)
        End Sub
        Public Sub New(manager As BarManager, caption As String)
            Me.New(manager) : _caption = caption
        End Sub
        Public Property Name As String = ""
        Public Property Id As Integer
        Public Property Tag As Object
        Public Property Manager As BarManager
        Public Property Description As String = ""
        Public Property Category As Object
        Public Property CategoryGuid As Guid
        Public Property ImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
        Public Property Glyph As Image
        Public Property LargeGlyph As Image
        Public Property PaintStyle As BarItemPaintStyle
        Public Property Alignment As BarItemLinkAlignment
        Public Property RibbonStyle As DevExpress.XtraBars.Ribbon.RibbonItemStyles
        Public Property ItemShortcut As BarShortcut = BarShortcut.Empty
        Public Property ShortcutKeyDisplayString As String
        Public Property SuperTip As SuperToolTip
        Public Property AllowHtmlText As DefaultBoolean
        Public Property AllowRightClickInMenu As Boolean = True
        Public Property AccessibleName As String
        Public Property Border As Integer
        Public Property Size As Size
        Public Property Width As Integer
        Public Property CaptionAlignment As BarItemCaptionAlignment
        Public Property MergeType As Integer
        Public Property MergeOrder As Integer
        Public Property ShowItemShortcut As DefaultBoolean
        Public Property SearchTags As String
        Public Property AllowGlyphSkinning As DefaultBoolean
        Public Property ImageToTextAlignment As Integer
        Public Property KeyTip As String
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public ReadOnly Property ItemAppearance As New BarItemAppearance()
        Public ReadOnly Property ItemInMenuAppearance As New BarItemAppearance()
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property Links As New List(Of BarItemLink)()
        Public ReadOnly Property Ribbon As DevExpress.XtraBars.Ribbon.RibbonControl
            Get
                Dim m = TryCast(Manager, DevExpress.XtraBars.Ribbon.RibbonBarManager)
                Return m?.Ribbon
            End Get
        End Property
        Public Overridable Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "") : UpdateViews()
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : UpdateViews()
            End Set
        End Property
        Public Property Visibility As BarItemVisibility
            Get
                Return _visibility
            End Get
            Set(value As BarItemVisibility)
                _visibility = value : UpdateViews()
            End Set
        End Property
        Public Property Hint As String
            Get
                Return _hint
            End Get
            Set(value As String)
                _hint = If(value, "") : UpdateViews()
            End Set
        End Property
        Public ReadOnly Property IsVisible As Boolean
            Get
                Return _visibility = BarItemVisibility.Always OrElse _visibility = BarItemVisibility.OnlyInRuntime
            End Get
        End Property
        Public Sub PerformClick()
            PerformClick(Links.FirstOrDefault())
        End Sub
        ''' What a click on one of the item's links does; check items flip first.
        Friend Overridable Sub PerformClick(link As BarItemLink)
            If Not _enabled Then Return
            OnClick(link)
        End Sub
        Protected Overridable Sub OnClick(link As BarItemLink)
            Dim e As New ItemClickEventArgs(Me, link)
            RaiseEvent ItemPress(Me, e)
            RaiseEvent ItemClick(Me, e)
            Manager?.RaiseItemClick(e)
        End Sub
        Public Sub Refresh()
            UpdateViews()
        End Sub
        Public Sub ResetSuperTip()
            SuperTip = Nothing
        End Sub
        ''' The tool strip item that shows this item at one link; inMenu when it sits in a drop-down.
        Friend Overridable Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            Dim v As ToolStripItem
            If inMenu Then v = New ToolStripMenuItem() Else v = New ToolStripButton()
            AddHandler v.Click, Sub() PerformClick(link)
            Return Track(v, link)
        End Function
        Friend Function Track(v As ToolStripItem, link As BarItemLink) As ToolStripItem
            v.Tag = link
            _views.RemoveAll(Function(x) x.IsDisposed OrElse (x.Owner Is Nothing AndAlso x.OwnerItem Is Nothing))
            _views.Add(v)
            UpdateView(v)
            Return v
        End Function
        Protected Sub UpdateViews()
            For Each v In _views.ToArray()
                If Not v.IsDisposed Then UpdateView(v)
            Next
        End Sub
        Protected Overridable Sub UpdateView(v As ToolStripItem)
            Dim link = TryCast(v.Tag, BarItemLink)
            Dim c = If(link IsNot Nothing AndAlso Not String.IsNullOrEmpty(link.UserCaption), link.UserCaption, _caption)
            If Not TypeOf v Is ToolStripControlHost Then v.Text = c
            v.Enabled = _enabled
            v.ToolTipText = _hint
            v.Available = IsVisible AndAlso (link Is Nothing OrElse link.Visible)
            Dim img = If(ImageOptions.Image, Glyph)
            If img IsNot Nothing AndAlso Not TypeOf v Is ToolStripControlHost Then v.Image = img
            If TypeOf v Is ToolStripMenuItem AndAlso ItemShortcut.IsExist Then
                Try
                    DirectCast(v, ToolStripMenuItem).ShortcutKeys = ItemShortcut.Key
                Catch ex As InvalidEnumArgumentException
                End Try
            End If
        End Sub
        Public Overrides Function ToString() As String
            Return _caption
        End Function
    End Class

    Public Class BarButtonItem
        Inherits BarItem
        Private _down As Boolean
        Public Event DownChanged As ItemClickEventHandler
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager, caption As String)
            MyBase.New(manager, caption)
        End Sub
        Public Sub New(manager As BarManager, caption As String, imageIndex As Integer)
            MyBase.New(manager, caption) : Me.ImageIndex = imageIndex
        End Sub
        Public Property ButtonStyle As BarButtonStyle
        Public Property DropDownControl As Object
        Public Property ActAsDropDown As Boolean
        Public Property DropDownEnabled As Boolean = True
        Public Property AllowAllUp As Boolean
        Public Property GroupIndex As Integer
        Public Property RememberLastCommand As Boolean
        Public Property CloseSubMenuOnClick As Boolean = True
        Public Property CloseSubMenuOnClickMode As DefaultBoolean
        Public Property Down As Boolean
            Get
                Return _down
            End Get
            Set(value As Boolean)
                If _down = value Then Return
                _down = value : UpdateViews()
                RaiseEvent DownChanged(Me, New ItemClickEventArgs(Me, Links.FirstOrDefault()))
            End Set
        End Property
        Protected Overrides Sub OnClick(link As BarItemLink)
            ' Clicking a check-style button here only flips its own Down state. Other buttons with
            ' the same GroupIndex are left pressed. In DevExpress, pressing a button in a group
            ' releases the other buttons in that group.
            If ButtonStyle = BarButtonStyle.Check OrElse ButtonStyle = BarButtonStyle.CheckDropDown Then Down = Not (Down AndAlso (AllowAllUp OrElse GroupIndex = 0))
            MyBase.OnClick(link)
            If ActAsDropDown OrElse ButtonStyle = BarButtonStyle.DropDown Then
                Dim p = TryCast(DropDownControl, PopupMenu)
                If p IsNot Nothing Then p.ShowPopup(Control.MousePosition)
            End If
        End Sub
        Protected Overrides Sub UpdateView(v As ToolStripItem)
            MyBase.UpdateView(v)
            If TypeOf v Is ToolStripMenuItem Then DirectCast(v, ToolStripMenuItem).Checked = _down
            If TypeOf v Is ToolStripButton Then DirectCast(v, ToolStripButton).Checked = _down
        End Sub
    End Class

    Public Class BarLargeButtonItem
        Inherits BarButtonItem
    End Class

    Public Class BarCheckItem
        Inherits BarItem
        Private _checked As Boolean
        Public Event CheckedChanged As ItemClickEventHandler
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager)
            MyBase.New(manager)
        End Sub
        Public Sub New(manager As BarManager, check As Boolean)
            MyBase.New(manager) : _checked = check
        End Sub
        Public Sub New(manager As BarManager, caption As String)
            MyBase.New(manager, caption)
        End Sub
        Public Property CheckBoxVisibility As CheckBoxVisibility
        Public Property GroupIndex As Integer
        Public Property AllowAllUp As Boolean = True
        Public Property CheckStyle As Integer
        Public Property BindableChecked As Boolean
            Get
                Return Checked
            End Get
            Set(value As Boolean)
                Checked = value
            End Set
        End Property
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return
                _checked = value : UpdateViews()
                If value AndAlso GroupIndex <> 0 AndAlso Manager IsNot Nothing Then
                    For Each other In Manager.Items.OfType(Of BarCheckItem)()
                        If other IsNot Me AndAlso other.GroupIndex = GroupIndex Then other.Checked = False
                    Next
                End If
                RaiseEvent CheckedChanged(Me, New ItemClickEventArgs(Me, Links.FirstOrDefault()))
            End Set
        End Property
        Protected Overrides Sub OnClick(link As BarItemLink)
            If Not (_checked AndAlso GroupIndex <> 0 AndAlso Not AllowAllUp) Then Checked = Not _checked
            MyBase.OnClick(link)
        End Sub
        Protected Overrides Sub UpdateView(v As ToolStripItem)
            MyBase.UpdateView(v)
            If TypeOf v Is ToolStripMenuItem Then DirectCast(v, ToolStripMenuItem).Checked = _checked
            If TypeOf v Is ToolStripButton Then DirectCast(v, ToolStripButton).Checked = _checked
        End Sub
    End Class

    Public Class BarToggleSwitchItem
        Inherits BarCheckItem
    End Class

    Public Class BarStaticItem
        Inherits BarItem
        Public Property AutoSize As BarStaticItemSize = BarStaticItemSize.Content
        Public Property TextAlignment As StringAlignment
        Public Property LeftIndent As Integer
        Public Property RightIndent As Integer
        Public Property AllowHtmlString As Boolean
        Friend Overrides Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            If inMenu Then Return MyBase.CreateView(link, inMenu)
            Dim v As New ToolStripStatusLabel()
            AddHandler v.Click, Sub() PerformClick(link)
            Return Track(v, link)
        End Function
    End Class

    Public Class BarHeaderItem
        Inherits BarStaticItem
    End Class

    ''' An item holding links of other items; shown as a sub-menu.
    Public Class BarLinkContainerItem
        Inherits BarItem
        Public Event Popup As EventHandler
        Public Event CloseUp As EventHandler
        Public Event GetItemData As EventHandler
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Me)
            LinksPersistInfo = New LinksInfo(ItemLinks)
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public ReadOnly Property LinksPersistInfo As LinksInfo
        Public Property MenuDrawMode As Integer
        Public Property MenuCaption As String
        Public Property ShowMenuCaption As Boolean
        Public Property AllowDrawArrow As DefaultBoolean
        Public Property SubMenuHint As String
        Public Function AddItem(item As BarItem) As BarItemLink
            Return ItemLinks.Add(item)
        End Function
        Public Sub AddItems(items As BarItem())
            ItemLinks.AddRange(items)
        End Sub
        Public Sub ClearLinks()
            ItemLinks.Clear()
        End Sub
        Public Sub InsertItem(before As BarItemLink, item As BarItem)
            ItemLinks.Insert(Math.Max(0, ItemLinks.IndexOf(before)), item)
        End Sub
        Friend Overrides Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            Dim v As ToolStripDropDownItem
            If inMenu Then v = New ToolStripMenuItem() Else v = New ToolStripDropDownButton()
            v.DropDownItems.Add(New ToolStripSeparator())
            AddHandler v.DropDownOpening, Sub()
                                              RaiseEvent GetItemData(Me, EventArgs.Empty)
                                              RaiseEvent Popup(Me, EventArgs.Empty)
                                              OnClick(link)
                                              BarViews.Fill(v.DropDownItems, ItemLinks, True)
                                          End Sub
            AddHandler v.DropDownClosed, Sub() RaiseEvent CloseUp(Me, EventArgs.Empty)
            Return Track(v, link)
        End Function
    End Class

    Public Class BarSubItem
        Inherits BarLinkContainerItem
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager, caption As String)
            MyBase.New() : manager?.Items.Add(Me) : Me.Caption = caption
        End Sub
    End Class

    Public Class BarButtonGroup
        Inherits BarLinkContainerItem
        Public Property ButtonGroupsLayout As Integer
    End Class

    Public Class SkinBarSubItem
        Inherits BarSubItem
    End Class

    Public Class BarDockingMenuItem
        Inherits BarSubItem
    End Class

    Public Class BarMdiChildrenListItem
        Inherits BarSubItem
    End Class

    Public Class BarToolbarsListItem
        Inherits BarSubItem
    End Class

    ''' A list of strings shown as a sub-menu; picking one raises ListItemClick.
    Public Class BarListItem
        Inherits BarLinkContainerItem
        Public Event ListItemClick As ListItemClickEventHandler
        Public ReadOnly Property Strings As New System.Collections.Specialized.StringCollection()
        Public Property ItemIndex As Integer = -1
        Public Property ShowChecks As Boolean
        Public Property ShowNumbers As Boolean
        Public Property DataSource As Object
        Public Property DisplayMember As String
        Friend Overrides Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            Dim v As ToolStripDropDownItem
            If inMenu Then v = New ToolStripMenuItem() Else v = New ToolStripDropDownButton()
            v.DropDownItems.Add(New ToolStripSeparator())
            AddHandler v.DropDownOpening, Sub()
                                              v.DropDownItems.Clear()
                                              For i = 0 To Strings.Count - 1
                                                  Dim idx = i
                                                  v.DropDownItems.Add(New ToolStripMenuItem(Strings(i), Nothing, Sub() ClickString(idx)) With {.Checked = ShowChecks AndAlso idx = ItemIndex})
                                              Next
                                          End Sub
            Return Track(v, link)
        End Function
        Public Sub ClickString(index As Integer)
            ItemIndex = index
            RaiseEvent ListItemClick(Me, New ListItemClickEventArgs(Me, index))
        End Sub
    End Class

    ''' An editor on a bar; its value is EditValue, edited in a tool strip text box, combo box or check.
    Public Class BarEditItem
        Inherits BarItem
        Private _value As Object
        Public Event EditValueChanged As EventHandler
        Public Event ShowingEditor As CancelEventHandler
        Public Event HiddenEditor As EventHandler
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager, edit As RepositoryItem)
            MyBase.New(manager) : Me.Edit = edit
        End Sub
        Public Property Edit As RepositoryItem
        Public Property EditWidth As Integer = 100
        Public Property EditHeight As Integer
        Public Property CanOpenEdit As Boolean = True
        Public Property AutoFillWidth As Boolean
        Public Property AutoHideEdit As Boolean = True
        Public Property CaptionToEditorIndent As Integer
        Public Property EditorShowMode As Integer
        Public Property EditValue As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                If Object.Equals(value, _value) Then Return
                _value = value
                UpdateViews()
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
                Edit?.RaiseEditValueChanged(Me, EventArgs.Empty)
                TryCast(Edit, RepositoryItemCheckEdit)?.RaiseCheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Friend Overrides Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            Dim combo = TryCast(Edit, RepositoryItemComboBox)
            Dim check = TryCast(Edit, RepositoryItemCheckEdit)
            Dim progress = TryCast(Edit, RepositoryItemProgressBar)
            Dim v As ToolStripItem
            If combo IsNot Nothing Then
                Dim cb As New ToolStripComboBox() With {.Width = EditWidth, .DropDownStyle = If(combo.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.Standard, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)}
                AddHandler cb.DropDown, Sub()
                                            cb.Items.Clear()
                                            For Each i In combo.Items : cb.Items.Add(i) : Next
                                        End Sub
                AddHandler cb.SelectedIndexChanged, Sub()
                                                        If cb.SelectedItem IsNot Nothing AndAlso Not _updating Then EnterValue(cb, If(TypeOf cb.SelectedItem Is DevExpress.XtraEditors.Controls.ComboBoxItem, DirectCast(cb.SelectedItem, DevExpress.XtraEditors.Controls.ComboBoxItem).Value, cb.SelectedItem))
                                                    End Sub
                v = cb
            ElseIf check IsNot Nothing Then
                Dim m As New ToolStripMenuItem() With {.CheckOnClick = True}
                AddHandler m.CheckedChanged, Sub() If Not _updating Then EnterValue(m, If(m.Checked, check.ValueChecked, check.ValueUnchecked))
                v = m
            ElseIf progress IsNot Nothing Then
                v = New ToolStripProgressBar() With {.Minimum = progress.Minimum, .Maximum = Math.Max(progress.Maximum, progress.Minimum + 1)}
            Else
                Dim tb As New ToolStripTextBox() With {.Width = EditWidth}
                AddHandler tb.TextChanged, Sub() If Not _updating Then EnterValue(tb, tb.Text)
                v = tb
            End If
            Return Track(v, link)
        End Function
        Protected Overrides Sub UpdateView(v As ToolStripItem)
            ' A view's change handler doesn't write back while the view is being updated (Mono's text box
            ' reports the change before its text reads back the new value).
            _updating = True
            Try
                UpdateEditView(v)
            Finally
                _updating = False
            End Try
        End Sub
        Private _updating As Boolean
        ''' A value a person enters in view v goes through the editor's EditValueChanging first, which may change or cancel it.
        Private Sub EnterValue(v As ToolStripItem, value As Object)
            Dim ce As New DevExpress.XtraEditors.Controls.ChangingEventArgs(_value, value)
            Edit?.RaiseEditValueChanging(Me, ce)
            If ce.Cancel Then UpdateView(v) Else EditValue = ce.NewValue
        End Sub
        Private Sub UpdateEditView(v As ToolStripItem)
            MyBase.UpdateView(v)
            If TypeOf v Is ToolStripTextBox AndAlso v.Text <> Convert.ToString(_value) Then v.Text = Convert.ToString(_value)
            If TypeOf v Is ToolStripComboBox Then DirectCast(v, ToolStripComboBox).Text = Convert.ToString(_value)
            If TypeOf v Is ToolStripMenuItem Then
                DirectCast(v, ToolStripMenuItem).Checked = _value IsNot Nothing AndAlso Object.Equals(_value, TryCast(Edit, RepositoryItemCheckEdit)?.ValueChecked)
            End If
            If TypeOf v Is ToolStripProgressBar Then
                Dim p = DirectCast(v, ToolStripProgressBar), n As Integer
                If Integer.TryParse(Convert.ToString(_value), n) Then p.Value = Math.Min(Math.Max(n, p.Minimum), p.Maximum)
            End If
        End Sub
    End Class

    ''' One place where an item shows.
    Public Class BarItemLink
        Friend Sub New(item As BarItem, holder As BarItemLinkCollection)
            Me.Item = item : Collection = holder
        End Sub
        Friend Collection As BarItemLinkCollection
        Private _beginGroup As Boolean
        Private _visible As Boolean = True
        Public ReadOnly Property Item As BarItem
        Public Property UserCaption As String
        Public Property UserPaintStyle As BarItemPaintStyle
        Public Property UserDefine As BarLinkUserDefines
        Public Property KeyTip As String
        Public Property DropDownKeyTip As String
        Public Property Width As Integer
        Public Property ActAsButtonGroup As Boolean
        Public Property BeginGroup As Boolean
            Get
                Return _beginGroup
            End Get
            Set(value As Boolean)
                _beginGroup = value : Collection?.OnChanged()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Item.Refresh()
            End Set
        End Property
        Public Property Caption As String
            Get
                Return If(String.IsNullOrEmpty(UserCaption), Item.Caption, UserCaption)
            End Get
            Set(value As String)
                UserCaption = value : Item.Refresh()
            End Set
        End Property
        Public ReadOnly Property OwnerItem As BarItem
            Get
                Return TryCast(Collection?.Owner, BarItem)
            End Get
        End Property
        Public ReadOnly Property Group As DevExpress.XtraBars.Ribbon.RibbonPageGroup
            Get
                Return TryCast(Collection?.Owner, DevExpress.XtraBars.Ribbon.RibbonPageGroup)
            End Get
        End Property
        Public ReadOnly Property Bar As Bar
            Get
                Return TryCast(Collection?.Owner, Bar)
            End Get
        End Property
        Public ReadOnly Property Enabled As Boolean
            Get
                Return Item.Enabled
            End Get
        End Property
        Public ReadOnly Property Manager As BarManager
            Get
                Return Item.Manager
            End Get
        End Property
        Public Sub Focus()
        End Sub
        ''' <summary>
        ''' Gives a 1×1 rectangle at the current mouse position in this stub. DevExpress gives the
        ''' screen rectangle that the link occupies.
        ''' </summary>
        Public Function ScreenBounds() As Rectangle
            Return New Rectangle(Control.MousePosition, New Size(1, 1))
        End Function
    End Class

    ''' The links of a bar, sub-menu, ribbon group or pop-up menu; changes tell the owner to redraw.
    Public Class BarItemLinkCollection
        Inherits System.Collections.ObjectModel.Collection(Of BarItemLink)
        Friend ReadOnly Owner As Object
        Friend Changed As Action
        Public Sub New()
        End Sub
        Public Sub New(owner As Object)
            Me.Owner = owner
        End Sub
        Friend Sub OnChanged()
            Changed?.Invoke()
        End Sub
        Public Overloads Function Add(item As BarItem) As BarItemLink
            Return Insert(Count, item)
        End Function
        Public Overloads Function Add(item As BarItem, beginGroup As Boolean) As BarItemLink
            Dim l = Insert(Count, item)
            l.BeginGroup = beginGroup
            Return l
        End Function
        Public Overloads Function Add(item As BarItem, beginGroup As Boolean, keyTip As String) As BarItemLink
            Dim l = Add(item, beginGroup) : l.KeyTip = keyTip
            Return l
        End Function
        Public Overloads Function Add(item As BarItem, beginGroup As Boolean, keyTip As String, dropDownKeyTip As String) As BarItemLink
            Dim l = Add(item, beginGroup, keyTip) : l.DropDownKeyTip = dropDownKeyTip
            Return l
        End Function
        Public Overloads Function Add(item As BarItem, keyTip As String) As BarItemLink
            Dim l = Add(item) : l.KeyTip = keyTip
            Return l
        End Function
        Public Overloads Function Insert(index As Integer, item As BarItem) As BarItemLink
            If item Is Nothing Then Return Nothing
            Dim l As New BarItemLink(item, Me)
            item.Links.Add(l)
            MyBase.InsertItem(Math.Min(Math.Max(index, 0), Count), l)
            OnChanged()
            Return l
        End Function
        Public Overloads Function Insert(before As BarItemLink, item As BarItem) As BarItemLink
            Return Insert(Math.Max(0, IndexOf(before)), item)
        End Function
        Public Sub AddRange(items As BarItem())
            For Each i In items : Add(i) : Next
        End Sub
        Public Overloads Sub Remove(item As BarItem)
            For Each l In Me.Where(Function(x) x.Item Is item).ToList()
                MyBase.Remove(l)
            Next
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Item.Links.Remove(Me(index))
            MyBase.RemoveItem(index) : OnChanged()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each l In Me : l.Item.Links.Remove(l) : Next
            MyBase.ClearItems() : OnChanged()
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BarItemLink)
            item.Collection = Me
            MyBase.InsertItem(index, item) : item.Item.Links.Add(item) : OnChanged()
        End Sub
        Public Function Contains(item As BarItem) As Boolean
            Return Me.Any(Function(l) l.Item Is item)
        End Function
    End Class

    Public Class LinkPersistInfo
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        Public Sub New(item As BarItem, beginGroup As Boolean)
            Me.Item = item : Me.BeginGroup = beginGroup
        End Sub
        ''' <summary>
        ''' Only userDefine, caption, visible, paintStyle and keyTip are kept here. The width,
        ''' glyph, mostRecentlyUsed and dropDownKeyTip arguments are dropped, unlike DevExpress,
        ''' which stores them with the link info.
        ''' </summary>
        Public Sub New(userDefine As BarLinkUserDefines, item As BarItem, caption As String, beginGroup As Boolean, mostRecentlyUsed As Boolean, visible As Boolean, width As Integer, glyph As Image, paintStyle As BarItemPaintStyle, keyTip As String, dropDownKeyTip As String)
            Me.New(item, beginGroup)
            Me.UserDefine = userDefine : Me.Caption = caption : Me.Visible = visible : Me.PaintStyle = paintStyle : Me.KeyTip = keyTip
        End Sub
        Public Property Item As BarItem
        Public Property BeginGroup As Boolean
        Public Property Caption As String
        Public Property Visible As Boolean = True
        Public Property UserDefine As BarLinkUserDefines
        Public Property PaintStyle As BarItemPaintStyle
        Public Property KeyTip As String
    End Class

    ''' Links given in designer form: each becomes a link at once.
    Public Class LinksInfo
        Inherits List(Of LinkPersistInfo)
        Private ReadOnly _links As BarItemLinkCollection
        Friend Sub New(links As BarItemLinkCollection)
            _links = links
        End Sub
        Public Shadows Sub Add(info As LinkPersistInfo)
            MyBase.Add(info)
            Dim l = _links.Add(info.Item, info.BeginGroup)
            If l IsNot Nothing Then
                If Not String.IsNullOrEmpty(info.Caption) Then l.UserCaption = info.Caption
                If Not info.Visible Then l.Visible = False
                l.KeyTip = info.KeyTip
            End If
        End Sub
        Public Shadows Sub AddRange(infos As LinkPersistInfo())
            For Each i In infos : Add(i) : Next
        End Sub
    End Class

    ''' Fills tool strips with the views of links.
    Friend Module BarViews
        Friend Sub Fill(target As ToolStripItemCollection, links As IEnumerable(Of BarItemLink), inMenu As Boolean)
            For Each old In target.Cast(Of ToolStripItem)().ToList()
                old.Dispose()
            Next
            target.Clear()
            For Each l In links.ToList()
                If l.BeginGroup AndAlso target.Count > 0 Then target.Add(New ToolStripSeparator())
                Dim v = l.Item.CreateView(l, inMenu)
                If l.Item.Alignment = BarItemLinkAlignment.Right AndAlso Not inMenu Then v.Alignment = ToolStripItemAlignment.Right
                target.Add(v)
            Next
        End Sub
    End Module

    Public Class BarOptions
        Public Property UseWholeRow As Boolean
        Public Property DrawDragBorder As Boolean = True
        Public Property MultiLine As Boolean
        Public Property AllowQuickCustomization As Boolean = True
        Public Property DrawSizeGrip As Boolean
        Public Property AllowRename As Boolean
        Public Property DisableClose As Boolean
        Public Property DisableCustomization As Boolean
        Public Property AllowDelete As Boolean
        Public Property DrawBorder As Boolean = True
        Public Property AutoPopupMode As Integer
    End Class

    ''' A tool bar, main menu or status bar of a BarManager.
    Public Class Bar
        Private _visible As Boolean = True
        Private _text As String = ""
        Friend Strip As ToolStrip
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Me)
            ItemLinks.Changed = Sub() Rebuild()
            LinksPersistInfo = New LinksInfo(ItemLinks)
        End Sub
        Public Sub New(manager As BarManager)
            Me.New()
            manager?.Bars.Add(Me)
        End Sub
        Public Sub New(manager As BarManager, name As String)
            Me.New(manager) : BarName = name : _text = name
        End Sub
        Public Property Manager As BarManager
        Public Property BarName As String = ""
        Public Property DockCol As Integer
        Public Property DockRow As Integer
        Public Property DockStyle As BarDockStyle = BarDockStyle.Top
        Public Property FloatLocation As Point
        Public Property FloatSize As Size
        Public Property Offset As Integer
        Public Property CanDockStyle As Integer
        Public Property StandaloneBarDockControl As Control
        Public ReadOnly Property OptionsBar As New BarOptions()
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public ReadOnly Property LinksPersistInfo As LinksInfo
        Public ReadOnly Property BarAppearance As New BarItemAppearance()
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                If Strip IsNot Nothing Then Strip.Text = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                If Strip IsNot Nothing Then Strip.Visible = value
            End Set
        End Property
        Public ReadOnly Property IsMainMenu As Boolean
            Get
                Return Manager IsNot Nothing AndAlso Manager.MainMenu Is Me
            End Get
        End Property
        Public ReadOnly Property IsStatusBar As Boolean
            Get
                Return Manager IsNot Nothing AndAlso Manager.StatusBar Is Me
            End Get
        End Property
        Public Function AddItem(item As BarItem) As BarItemLink
            Return ItemLinks.Add(item)
        End Function
        Public Sub AddItems(items As BarItem())
            ItemLinks.AddRange(items)
        End Sub
        Public Sub ClearLinks()
            ItemLinks.Clear()
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, so DockRow and DockCol never move a bar. DevExpress
        ''' repositions the bar to match them.
        ''' </summary>
        Public Sub ApplyDockRowCol()
        End Sub
        ''' The tool strip that shows the bar: a MenuStrip for the main menu, a StatusStrip for the status bar.
        Friend Function CreateStrip() As ToolStrip
            Strip = If(IsMainMenu, New MenuStrip(), If(IsStatusBar, New StatusStrip(), New ToolStrip()))
            Strip.Text = _text
            Strip.Visible = _visible
            Strip.Dock = If(DockStyle = BarDockStyle.Bottom, System.Windows.Forms.DockStyle.Bottom, If(DockStyle = BarDockStyle.Left, System.Windows.Forms.DockStyle.Left, If(DockStyle = BarDockStyle.Right, System.Windows.Forms.DockStyle.Right, System.Windows.Forms.DockStyle.Top)))
            Rebuild()
            Return Strip
        End Function
        Friend Sub Rebuild()
            If Strip Is Nothing Then Return
            BarViews.Fill(Strip.Items, ItemLinks, TypeOf Strip Is MenuStrip)
        End Sub
    End Class

    Public Class Bars
        Inherits System.Collections.ObjectModel.Collection(Of Bar)
        Private ReadOnly _manager As BarManager
        Friend Sub New(manager As BarManager)
            _manager = manager
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As Bar)
            item.Manager = _manager
            MyBase.InsertItem(index, item)
        End Sub
        Public Sub AddRange(bars As Bar())
            For Each b In bars : Add(b) : Next
        End Sub
        Default Public Overloads ReadOnly Property Item(name As String) As Bar
            Get
                Return Me.FirstOrDefault(Function(b) b.BarName = name)
            End Get
        End Property
    End Class

    Public Class BarManagerItems
        Inherits System.Collections.ObjectModel.Collection(Of BarItem)
        Private ReadOnly _manager As BarManager
        Friend Sub New(manager As BarManager)
            _manager = manager
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BarItem)
            If item Is Nothing OrElse Contains(item) Then Return
            item.Manager = _manager
            MyBase.InsertItem(index, item)
        End Sub
        Public Sub AddRange(items As BarItem())
            For Each i In items : Add(i) : Next
        End Sub
        Default Public Overloads ReadOnly Property Item(name As String) As BarItem
            Get
                Return Me.FirstOrDefault(Function(b) b.Name = name)
            End Get
        End Property
        Public Function FindById(id As Integer) As BarItem
            Return Me.FirstOrDefault(Function(b) b.Id = id)
        End Function
    End Class

    Public Class BarDockControl
        Inherits Panel
        Public Sub New()
            CausesValidation = False
        End Sub
        Public Property Manager As BarManager
        Public Property IsVertical As Boolean
        Public Property DockStyle As BarDockStyle
    End Class

    Public Class StandaloneBarDockControl
        Inherits BarDockControl
    End Class

    Public Class BarDockControls
        Inherits System.Collections.ObjectModel.Collection(Of BarDockControl)
    End Class

    Public Class BarAndDockingController
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public ReadOnly Property PropertiesBar As New BarOptions()
        Public Property AppearancesBar As New BarItemAppearance()
    End Class

    ''' Keeps the items and bars of a form; when the form is shown each bar becomes a tool strip on it.
    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize
        Implements DevExpress.Utils.Menu.IDXMenuManager
        Private _form As Control
        Private _built As Boolean
        Public Event ItemClick As ItemClickEventHandler
        Public Event ItemPress As ItemClickEventHandler
        Public Event HighlightedLinkChanged As EventHandler
        Public Event QueryShowPopupMenu As EventHandler
        Public Sub New()
            Items = New BarManagerItems(Me)
            Bars = New Bars(Me)
        End Sub
        Public Sub New(container As IContainer)
            Me.New()
            container?.Add(Me)
        End Sub
        Public ReadOnly Property Items As BarManagerItems
        Public ReadOnly Property Bars As Bars
        Public ReadOnly Property DockControls As New BarDockControls()
        Public ReadOnly Property RepositoryItems As New RepositoryItemCollection()
        Public ReadOnly Property Categories As New List(Of Object)()
        Public Property MainMenu As Bar
        Public Property StatusBar As Bar
        Public Property MaxItemId As Integer
        Public Property Images As Object
        Public Property LargeImages As Object
        Public Property AllowCustomization As Boolean = True
        Public Property AllowQuickCustomization As Boolean = True
        Public Property AllowShowToolbarsPopup As Boolean = True
        Public Property AllowMoveBarOnToolbar As Boolean = True
        Public Property ShowFullMenus As Boolean = True
        Public Property ShowScreenTipsInToolbars As Boolean = True
        Public Property ShowShortcutInScreenTips As Boolean
        Public Property Controller As BarAndDockingController
        Public Property DockManager As Object
        Public Property DockingEnabled As Boolean = True
        Public Property ToolTipController As ToolTipController
        Public Property TransparentEditors As Boolean
        Public Property MdiMenuMergeStyle As Integer
        Public Property CloseButtonAffectAllTabs As Boolean
        Public Property ShowCloseButton As Boolean
        Public Property UseAltKeyForMenu As Boolean = True
        Public Property UseF10KeyForMenu As Boolean = True
        Public Property AutoSaveInRegistry As Boolean
        Public Property RegistryPath As String
        Public Property HideBarsWhenMerging As Boolean = True
        Public Property AllowItemAnimatedHighlighting As Boolean
        Public Property OptionsLayout As Object
        Public Property Form As Control
            Get
                Return _form
            End Get
            Set(value As Control)
                _form = value
                If value IsNot Nothing Then AddHandler value.HandleCreated, Sub() Build()
            End Set
        End Property
        Public Function GetNewItemId() As Integer
            MaxItemId += 1
            Return MaxItemId
        End Function
        ''' <summary>
        ''' BeginUpdate and EndUpdate are empty in this stub, so every change still redraws at once.
        ''' DevExpress holds back layout updates until the matching EndUpdate.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _form IsNot Nothing AndAlso _form.IsHandleCreated Then Build()
        End Sub
        Public Sub ForceInitialize()
            Build()
        End Sub
        ''' Puts a tool strip for each bar into the dock control of its side (or the form).
        Private Sub Build()
            If _built OrElse _form Is Nothing Then Return
            _built = True
            For Each b In Bars
                Dim strip = b.CreateStrip()
                Dim side = If(b.DockStyle = BarDockStyle.Standalone, TryCast(b.StandaloneBarDockControl, BarDockControl), DockControls.FirstOrDefault(Function(d) d.Dock = strip.Dock))
                If side IsNot Nothing Then
                    side.Controls.Add(strip)
                    If strip.Dock = System.Windows.Forms.DockStyle.Top OrElse strip.Dock = System.Windows.Forms.DockStyle.Bottom Then
                        side.Height = side.Controls.Cast(Of Control)().Sum(Function(c) c.Height)
                    Else
                        side.Width = side.Controls.Cast(Of Control)().Sum(Function(c) c.Width)
                    End If
                Else
                    _form.Controls.Add(strip)
                End If
            Next
        End Sub
        Private ReadOnly _popups As New Dictionary(Of Control, PopupMenuBase)
        Public Sub SetPopupContextMenu(control As Control, menu As PopupMenuBase)
            If control Is Nothing Then Return
            _popups(control) = menu
            If menu Is Nothing Then control.ContextMenuStrip = Nothing : Return
            Dim cms As New ContextMenuStrip()
            cms.Items.Add(New ToolStripSeparator())
            AddHandler cms.Opening, Sub(s, e)
                                        If Not menu.FillForShow(cms.Items) Then e.Cancel = True
                                    End Sub
            control.ContextMenuStrip = cms
        End Sub
        Public Function GetPopupContextMenu(control As Control) As PopupMenuBase
            Dim m As PopupMenuBase = Nothing
            Return If(control IsNot Nothing AndAlso _popups.TryGetValue(control, m), m, Nothing)
        End Function
        Friend Sub RaiseItemClick(e As ItemClickEventArgs)
            RaiseEvent ItemPress(Me, e)
            RaiseEvent ItemClick(Me, e)
            OnItemClick(e)
        End Sub
        Protected Overridable Sub OnItemClick(e As ItemClickEventArgs)
        End Sub
        ''' <summary>
        ''' Empty in this stub, so no file is written. DevExpress saves the bars' layout to the
        ''' given XML file.
        ''' </summary>
        Public Sub SaveLayoutToXml(path As String)
        End Sub
        ''' <summary>
        ''' Empty in this stub, so the layout is left unchanged. DevExpress reads the bars' layout
        ''' back from the given XML file.
        ''' </summary>
        Public Sub RestoreLayoutFromXml(path As String)
        End Sub
    End Class

    Public Class PopupMenuBase
        Inherits Component
        Implements ISupportInitialize
        Private _cms As ContextMenuStrip
        Public Event Popup As EventHandler
        Public Event BeforePopup As CancelEventHandler
        Public Event CloseUp As EventHandler
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Me)
            LinksPersistInfo = New LinksInfo(ItemLinks)
        End Sub
        Public Sub New(manager As BarManager)
            Me.New() : Me.Manager = manager
        End Sub
        Public Sub New(container As IContainer)
            Me.New() : container?.Add(Me)
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public ReadOnly Property LinksPersistInfo As LinksInfo
        Public Property Manager As BarManager
        Public Property Ribbon As DevExpress.XtraBars.Ribbon.RibbonControl
        Public Property Name As String = ""
        Public Property MenuCaption As String
        Public Property ShowCaption As Boolean
        Public Property MinWidth As Integer
        Public Property MenuDrawMode As Integer
        Public Property DrawMenuSideStrip As DefaultBoolean
        Public Property Tag As Object
        Public Property ShowNavigationHeader As DefaultBoolean
        Public ReadOnly Property Visible As Boolean
            Get
                Return _cms IsNot Nothing AndAlso _cms.Visible
            End Get
        End Property
        Public ReadOnly Property Opened As Boolean
            Get
                Return Visible
            End Get
        End Property
        Public Function AddItem(item As BarItem) As BarItemLink
            Return ItemLinks.Add(item)
        End Function
        Public Sub AddItems(items As BarItem())
            ItemLinks.AddRange(items)
        End Sub
        Public Sub ClearLinks()
            ItemLinks.Clear()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        ''' Raises BeforePopup and Popup and fills the strip; False when a handler cancels.
        Friend Function FillForShow(target As ToolStripItemCollection) As Boolean
            Dim e As New CancelEventArgs()
            RaiseEvent BeforePopup(Me, e)
            If e.Cancel Then Return False
            RaiseEvent Popup(Me, EventArgs.Empty)
            BarViews.Fill(target, ItemLinks, True)
            If ShowCaption AndAlso Not String.IsNullOrEmpty(MenuCaption) Then
                target.Insert(0, New ToolStripLabel(MenuCaption) With {.Font = New Font(Control.DefaultFont, FontStyle.Bold)})
            End If
            Return target.Count > 0
        End Function
        Public Sub ShowPopup(p As Point)
            HidePopup()
            _cms = New ContextMenuStrip()
            AddHandler _cms.Closed, Sub() RaiseEvent CloseUp(Me, EventArgs.Empty)
            If FillForShow(_cms.Items) Then _cms.Show(p)
        End Sub
        Public Sub ShowPopup(p As Point, activator As Object)
            ShowPopup(p)
        End Sub
        ''' <summary>
        ''' The manager argument is ignored here, and the menu opens exactly as ShowPopup(p) would.
        ''' DevExpress shows the menu through the given manager.
        ''' </summary>
        Public Sub ShowPopup(manager As BarManager, p As Point)
            ShowPopup(p)
        End Sub
        Public Sub ShowPopup(control As Control, p As Point)
            ShowPopup(If(control Is Nothing, p, control.PointToScreen(p)))
        End Sub
        Public Sub HidePopup()
            If _cms IsNot Nothing AndAlso _cms.Visible Then _cms.Close()
        End Sub
    End Class

    Public Class PopupMenu
        Inherits PopupMenuBase
        Public Sub New()
        End Sub
        Public Sub New(manager As BarManager)
            MyBase.New(manager)
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class PopupControlContainer
        Inherits Panel
        Public Property Manager As BarManager
        Public Property Ribbon As DevExpress.XtraBars.Ribbon.RibbonControl
        Public Property ShowCloseButton As Boolean
        Public Property ShowSizeGrip As Boolean
        Public Sub ShowPopup(p As Point)
            Dim host As New ToolStripDropDown()
            host.Items.Add(New ToolStripControlHost(Me))
            host.Show(p)
        End Sub
        Public Sub HidePopup()
            TryCast(Parent, ToolStripDropDown)?.Close()
        End Sub
    End Class

    Public Class RibbonGalleryBarItem
        Inherits BarButtonItem
        Public ReadOnly Property Gallery As New DevExpress.XtraBars.Ribbon.RibbonGalleryBarItemGallery()
        Public Event GalleryItemClick As DevExpress.XtraBars.Ribbon.GalleryItemClickEventHandler
        Public Event GalleryInitDropDownGallery As EventHandler
        Public Event GalleryPopupClose As EventHandler
        Friend Overrides Function CreateView(link As BarItemLink, inMenu As Boolean) As ToolStripItem
            Dim v As ToolStripDropDownItem
            If inMenu Then v = New ToolStripMenuItem() Else v = New ToolStripDropDownButton()
            v.DropDownItems.Add(New ToolStripSeparator())
            AddHandler v.DropDownOpening, Sub()
                                              v.DropDownItems.Clear()
                                              For Each g In Gallery.Groups
                                                  If Not String.IsNullOrEmpty(g.Caption) Then v.DropDownItems.Add(New ToolStripLabel(g.Caption) With {.Font = New Font(Control.DefaultFont, FontStyle.Bold)})
                                                  For Each gi In g.Items
                                                      Dim it = gi
                                                      v.DropDownItems.Add(New ToolStripMenuItem(it.Caption, Nothing, Sub() ClickGalleryItem(it)) With {.Checked = it.Checked, .Visible = it.Visible})
                                                  Next
                                              Next
                                          End Sub
            Return Track(v, link)
        End Function
        Public Sub ClickGalleryItem(item As DevExpress.XtraBars.Ribbon.GalleryItem)
            Gallery.ClickItem(item)
            RaiseEvent GalleryItemClick(Me, New DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs(item, Gallery))
        End Sub
    End Class

    Public Class SkinRibbonGalleryBarItem
        Inherits RibbonGalleryBarItem
    End Class

    Public Class SkinPaletteRibbonGalleryBarItem
        Inherits RibbonGalleryBarItem
    End Class

    Public Class SkinDropDownButtonItem
        Inherits BarButtonItem
    End Class

    Public Class SkinPaletteDropDownButtonItem
        Inherits BarButtonItem
    End Class

    Public Class BarCheckItemLink
        Inherits BarItemLink
        Friend Sub New(item As BarItem, holder As BarItemLinkCollection)
            MyBase.New(item, holder)
        End Sub
    End Class

    Public Class RibbonGalleryBarItemLink
        Inherits BarItemLink
        Friend Sub New(item As BarItem, holder As BarItemLinkCollection)
            MyBase.New(item, holder)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Commands.Ribbon

    Public Enum ShowCaptionButtonMode
        [Default]
        Show
        Hide
    End Enum

End Namespace
