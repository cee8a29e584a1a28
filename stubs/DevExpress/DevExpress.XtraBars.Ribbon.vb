' Stands in for DevExpress DevExpress.XtraBars.Ribbon: the ribbon shows its pages, groups and items as a menu strip.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraBars.Ribbon

    <Flags>
    Public Enum RibbonItemStyles
        [Default] = 0
        Large = 1
        SmallWithText = 2
        SmallWithoutText = 4
        All = 7
    End Enum

    Public Enum RibbonControlStyle
        [Default]
        Office2007
        Office2010
        Office2013
        MacOffice
        TabletOffice
        OfficeUniversal
        Office2019
    End Enum

    Public Enum RibbonQuickAccessToolbarLocation
        [Default]
        Above
        Below
        Hidden
    End Enum

    Public Enum RibbonPageGroupState
        [Auto]
        Expanded
        Collapsed
    End Enum

    Public Enum ShowPageHeadersMode
        [Default]
        Show
        Hide
        ShowOnMultiplePages
    End Enum

    Public Enum RibbonItemPanelStyle
        [Default]
        Classic
        Flat
        Office2019
        Simple
        Regular
        Office
        Hidden
        Full
    End Enum

    Public Enum RibbonVisibility
        [Auto]
        Visible
        Hidden
    End Enum

    Public Enum ShowPageKeyTipsMode
        [Default]
        Show
        Hide
    End Enum

    Public Enum ReduceOperationType
        Gallery
        CollapseGroup
        ButtonGroups
        LargeButtons
        SmallButtonsWithText
    End Enum

    Public Enum ReduceOperationBehavior
        [Default]
        [Single]
        UntilAvailable
    End Enum

    Public Class ReduceOperation
        Public Property Operation As ReduceOperationType
        Public Property Behavior As ReduceOperationBehavior
        Public Property Group As RibbonPageGroup
        Public Property ItemLinkIndex As Integer
        Public Property GroupName As String
        Public Property ItemLinksCount As Integer
    End Class

    Public Class RibbonBarManager
        Inherits BarManager
        Friend Sub New(ribbon As RibbonControl)
            Me.Ribbon = ribbon
        End Sub
        Public ReadOnly Property Ribbon As RibbonControl
        Protected Overrides Sub OnItemClick(e As ItemClickEventArgs)
            Ribbon.RaiseItemClick(e)
        End Sub
    End Class

    Public Class RibbonBarItems
        Inherits System.Collections.ObjectModel.Collection(Of BarItem)
        Private ReadOnly _ribbon As RibbonControl
        Friend Sub New(ribbon As RibbonControl)
            _ribbon = ribbon
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BarItem)
            If item Is Nothing OrElse Contains(item) Then Return
            MyBase.InsertItem(index, item)
            _ribbon.Manager.Items.Add(item)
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
        Public Function CreateButton(caption As String) As BarButtonItem
            Dim b As New BarButtonItem() With {.Caption = caption}
            Add(b)
            Return b
        End Function
    End Class

    Public Class RibbonQuickAccessToolbar
        Friend Sub New(ribbon As RibbonControl)
            ItemLinks = New BarItemLinkCollection(Me)
            ItemLinks.Changed = Sub() ribbon.Invalidate2()
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public Property ShowCustomizeItem As Boolean = True
        Public Property Location As RibbonQuickAccessToolbarLocation
    End Class

    Public Class RibbonOptionsMenu
        Public Property MinWidth As Integer
    End Class

    Public Class RibbonPageGroupCaptionButtonEventArgs
        Inherits EventArgs
        Public Sub New(group As RibbonPageGroup)
            Me.Group = group
        End Sub
        Public ReadOnly Property Group As RibbonPageGroup
    End Class

    Public Delegate Sub RibbonPageGroupEventHandler(sender As Object, e As RibbonPageGroupCaptionButtonEventArgs)

    Public Class RibbonPageChangingEventArgs
        Inherits CancelEventArgs
        Public Sub New(page As RibbonPage)
            Me.Page = page
        End Sub
        Public ReadOnly Property Page As RibbonPage
    End Class

    ''' The ribbon: a menu strip whose top items are the pages, on as many rows as the width needs; a page's drop-down lists its groups' items.
    Public Class RibbonControl
        Inherits Control
        Implements ISupportInitialize
        Implements DevExpress.Utils.Menu.IDXMenuManager
        ''' <summary>
        ''' The ribbon is drawn here as a MenuStrip laid out in Flow style, with one top item per
        ''' page and the groups as drop-down entries; in DevExpress, pages are tabs over a panel
        ''' showing the selected page's groups side by side.
        ''' </summary>
        Private ReadOnly _menu As New MenuStrip() With {.Dock = DockStyle.Fill, .LayoutStyle = ToolStripLayoutStyle.Flow}
        Private _selected As RibbonPage
        Private _pending As Boolean
        Private _init As Integer
        Public Event ItemClick As ItemClickEventHandler
        Public Event SelectedPageChanged As EventHandler
        Public Event SelectedPageChanging As EventHandler(Of RibbonPageChangingEventArgs)
        Public Event ApplicationButtonClick As EventHandler
        Public Event MinimizedChanged As EventHandler
        Public Sub New()
            Manager = New RibbonBarManager(Me)
            Items = New RibbonBarItems(Me)
            Pages = New RibbonPageCollection(Me, Nothing)
            PageCategories = New RibbonPageCategoryCollection(Me)
            PageHeaderItemLinks = New BarItemLinkCollection(Me)
            PageHeaderItemLinks.Changed = Sub() Invalidate2()
            Toolbar = New RibbonQuickAccessToolbar(Me)
            ExpandCollapseItem = New BarButtonItem() With {.Caption = "", .Visibility = BarItemVisibility.Never}
            Items.Add(ExpandCollapseItem)
            Dock = DockStyle.Top
            Controls.Add(_menu)
            Height = _menu.PreferredSize.Height
        End Sub
        Public ReadOnly Property Manager As RibbonBarManager
        Public ReadOnly Property Items As RibbonBarItems
        Public ReadOnly Property Pages As RibbonPageCollection
        Public ReadOnly Property PageCategories As RibbonPageCategoryCollection
        Public ReadOnly Property PageHeaderItemLinks As BarItemLinkCollection
        Public ReadOnly Property Toolbar As RibbonQuickAccessToolbar
        Public ReadOnly Property QuickToolbarItemLinks As BarItemLinkCollection
            Get
                Return Toolbar.ItemLinks
            End Get
        End Property
        Public ReadOnly Property RepositoryItems As RepositoryItemCollection
            Get
                Return Manager.RepositoryItems
            End Get
        End Property
        Public ReadOnly Property ExpandCollapseItem As BarButtonItem
        Public ReadOnly Property SearchEditItem As New BarEditItem()
        Public Property OptionsMenuMinWidth As Integer
        Public ReadOnly Property EmptyAreaImageOptions As New BarItemImageOptions()
        Public ReadOnly Property OptionsTouch As New RibbonOptionsMenu()
        Public Property StatusBar As RibbonStatusBar
        Public Property MaxItemId As Integer
        Public Property ItemPanelStyle As RibbonItemPanelStyle
        Public Property ShowApplicationButton As DefaultBoolean
        Public Property ToolbarLocation As RibbonQuickAccessToolbarLocation
        Public Property ShowToolbarCustomizeItem As Boolean = True
        ''' <summary>
        ''' RibbonStyle, ItemPanelStyle, DrawGroupCaptions, ShowPageHeadersMode and the other look
        ''' options are only stored in this stub and change nothing on screen, while DevExpress
        ''' paints the ribbon according to them.
        ''' </summary>
        Public Property RibbonStyle As RibbonControlStyle
        Public Property TransparentEditorsMode As DefaultBoolean
        Public Property ShowItemCaptionsInPageHeader As Boolean
        Public Property AutoSizeItems As Boolean
        Public Property AutoHideEmptyItems As Boolean
        Public Property ApplicationButtonDropDownControl As Object
        Public Property ApplicationButtonText As String
        Public Property ApplicationIcon As Image
        Public Property ShowPageHeadersMode As ShowPageHeadersMode
        Public Property ShowExpandCollapseButton As DefaultBoolean
        Public Property ShowCategoryInCaption As Boolean = True
        Public Property ShowDisplayOptionsMenuButton As DefaultBoolean
        Public Property ShowQatLocationSelector As Boolean = True
        Public Property ShowPageKeyTipsMode As ShowPageKeyTipsMode
        Public Property ShowSearchItem As Boolean
        Public Property ShowMoreCommandsButton As DefaultBoolean
        Public Property ShowOnMultiplePages As Boolean
        Public Property AllowMinimizeRibbon As Boolean = True
        Public Property Minimized As Boolean
        Public Property MdiMergeStyle As Integer
        Public Property Images As Object
        Public Property LargeImages As Object
        Public Property ToolTipController As ToolTipController
        Public Property AllowKeyTips As Boolean = True
        Public Property DrawGroupCaptions As DefaultBoolean
        Public Property DrawGroupsBorderMode As DefaultBoolean
        Public Property ButtonGroupsLayout As Integer
        Public Property CommandLayout As Integer
        Public Property AllowCustomization As Boolean
        Public Property AllowTrimPageText As Boolean
        Public Property OptionsExpandCollapseMenu As Object
        Public Property SelectedPage As RibbonPage
            Get
                Return If(_selected, AllPages().FirstOrDefault(Function(p) p.Visible))
            End Get
            Set(value As RibbonPage)
                If value Is _selected Then Return
                Dim e As New RibbonPageChangingEventArgs(value)
                RaiseEvent SelectedPageChanging(Me, e)
                If e.Cancel Then Return
                _selected = value
                For Each pi In _menu.Items.OfType(Of ToolStripMenuItem)().Where(Function(i) TypeOf i.Tag Is RibbonPage)
                    pi.Font = New Font(_menu.Font, If(pi.Tag Is value, FontStyle.Bold, FontStyle.Regular))
                Next
                RaiseEvent SelectedPageChanged(Me, EventArgs.Empty)
            End Set
        End Property
        ''' Pages of the ribbon, then those of its categories.
        Public Function AllPages() As List(Of RibbonPage)
            Dim l = Pages.ToList()
            For Each c In PageCategories
                If c.Visible Then l.AddRange(c.Pages)
            Next
            Return l
        End Function
        Public Function GetPageByText(text As String) As RibbonPage
            Return AllPages().FirstOrDefault(Function(p) p.Text = text)
        End Function
        Public ReadOnly Property MenuStrip As MenuStrip
            Get
                Return _menu
            End Get
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _init += 1
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _init = Math.Max(0, _init - 1)
            Invalidate2()
        End Sub
        Public Sub ForceInitialize()
            Rebuild()
        End Sub
        ''' <summary>
        ''' Only sets Minimized here, which nothing shown reads and which raises no
        ''' MinimizedChanged, so the menu looks the same; in DevExpress a minimized ribbon shows
        ''' just its page headers and opens a page's groups on a click.
        ''' </summary>
        Public Sub Minimize()
            Minimized = True
        End Sub
        ''' <summary>
        ''' This and ShowApplicationButtonContentControl do nothing in this stub; in DevExpress they
        ''' hide and show the control attached to the application button, such as a backstage view.
        ''' </summary>
        Public Sub HideApplicationButtonContentControl()
        End Sub
        Public Sub ShowApplicationButtonContentControl()
        End Sub
        ''' <summary>
        ''' Returns an empty hit info for any point here: InItem is False, and Page, PageGroup and
        ''' Item are Nothing; DevExpress reports the page header, group or item link under the
        ''' point.
        ''' </summary>
        Public Function CalcHitInfo(p As Point) As RibbonHitInfo
            Return New RibbonHitInfo()
        End Function
        Friend Sub RaiseItemClick(e As ItemClickEventArgs)
            RaiseEvent ItemClick(Me, e)
        End Sub
        ' Shows or hides a page's menu item in place.
        Friend Sub ShowPage(page As RibbonPage)
            Dim pi = _menu.Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Tag Is page)
            If pi Is Nothing Then Invalidate2() Else pi.Available = page.Visible AndAlso (page.Category Is Nothing OrElse page.Category.Visible)
            ' Mono lays out an item made available only with its strip, so the strip is laid out again to show it.
            _menu.PerformLayout()
        End Sub
        ''' Asks for the menu to be built again once the current changes are done.
        Friend Sub Invalidate2()
            If _pending OrElse _init > 0 OrElse Not IsHandleCreated Then Return
            _pending = True
            BeginInvoke(New Action(AddressOf Rebuild))
        End Sub
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Rebuild()
        End Sub
        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            MyBase.SetBoundsCore(x, y, width, _menu.GetPreferredSize(New Size(width, 0)).Height, specified)
        End Sub
        ''' Builds the menu: application menu, quick access items, one drop-down per visible page, page header items at the right.
        Public Sub Rebuild()
            _pending = False
            For Each old In _menu.Items.OfType(Of ToolStripDropDownItem)()
                If old.DropDown.Visible Then old.HideDropDown()
            Next
            _menu.Items.Clear()
            Dim app = TryCast(ApplicationButtonDropDownControl, PopupMenuBase)
            If app IsNot Nothing AndAlso ShowApplicationButton <> DefaultBoolean.False Then
                Dim f As New ToolStripMenuItem(If(String.IsNullOrEmpty(ApplicationButtonText), "File", ApplicationButtonText))
                f.DropDownItems.Add(New ToolStripSeparator())
                AddHandler f.DropDownOpening, Sub() app.FillForShow(f.DropDownItems)
                _menu.Items.Add(f)
            End If
            Dim qat As New List(Of ToolStripItem)
            BarViewsFill(qat, Toolbar.ItemLinks)
            For Each q In qat : _menu.Items.Add(q) : Next
            For Each page In AllPages()
                ' A page whose designer left its caption empty shows its name, so a person can find and click it.
                Dim pi As New ToolStripMenuItem(If(String.IsNullOrEmpty(page.Text), page.Name, page.Text)) With {.Tag = page, .Available = page.Visible, .DropDown = New PageDropDown()}
                If page Is _selected Then pi.Font = New Font(pi.Font, FontStyle.Bold)
                Dim p = page
                AddHandler pi.DropDownOpening, Sub() If _selected IsNot p Then SelectedPage = p
                For Each g In page.Groups
                    If Not g.Visible Then Continue For
                    If pi.DropDownItems.Count > 0 Then pi.DropDownItems.Add(New ToolStripSeparator())
                    If Not String.IsNullOrEmpty(g.Text) Then pi.DropDownItems.Add(New ToolStripMenuItem(g.Text) With {.Enabled = False, .Font = New Font(Control.DefaultFont, FontStyle.Bold)})
                    Dim items As New List(Of ToolStripItem)
                    BarViewsFill(items, g.ItemLinks)
                    For Each it In items : pi.DropDownItems.Add(it) : Next
                Next
                _menu.Items.Add(pi)
            Next
            Dim header As New List(Of ToolStripItem)
            BarViewsFill(header, PageHeaderItemLinks)
            For Each h In header
                h.Alignment = ToolStripItemAlignment.Right
                _menu.Items.Add(h)
            Next
            Height = _menu.GetPreferredSize(New Size(Width, 0)).Height
        End Sub
        Private Shared Sub BarViewsFill(target As List(Of ToolStripItem), links As BarItemLinkCollection)
            Dim tmp As New ToolStripDropDownMenu()
            BarViews.Fill(tmp.Items, links, True)
            target.AddRange(tmp.Items.Cast(Of ToolStripItem)().ToList())
            tmp.Items.Clear()
        End Sub
        ''' A page's drop-down; where its items stand taller than the screen they go on in more columns,
        ''' as Mono's drop-down doesn't scroll and an item below the screen's foot can't be reached.
        Private Class PageDropDown
            Inherits ToolStripDropDownMenu
            Protected Overrides Sub OnLayout(e As LayoutEventArgs)
                MyBase.OnLayout(e)
                Dim max = Screen.FromPoint(Location).WorkingArea.Height
                If Height <= max Then Return
                Dim x = Padding.Left, y = Padding.Top, w = 0, bottom = 0
                For Each i As ToolStripItem In Items
                    If Not i.Available Then Continue For
                    w = i.Width
                    If y > Padding.Top AndAlso y + i.Margin.Vertical + i.Height + Padding.Bottom > max Then x += w : y = Padding.Top
                    y += i.Margin.Top
                    SetItemLocation(i, New Point(x, y))
                    y += i.Height + i.Margin.Bottom
                    bottom = Math.Max(bottom, y)
                Next
                Size = New Size(x + w + Padding.Right, bottom + Padding.Bottom)
            End Sub
        End Class
    End Class

    Public Class RibbonHitInfo
        Public Property HitTest As Integer
        Public Property Item As BarItemLink
        Public Property Page As RibbonPage
        Public Property PageGroup As RibbonPageGroup
        Public ReadOnly Property InItem As Boolean
            Get
                Return Item IsNot Nothing
            End Get
        End Property
    End Class

    Public Class RibbonPageCollection
        Inherits System.Collections.ObjectModel.Collection(Of RibbonPage)
        Private ReadOnly _ribbon As RibbonControl
        Private ReadOnly _category As RibbonPageCategory
        Friend Sub New(ribbon As RibbonControl, category As RibbonPageCategory)
            _ribbon = ribbon : _category = category
        End Sub
        Private ReadOnly Property Ribbon As RibbonControl
            Get
                Return If(_ribbon, _category?.Ribbon)
            End Get
        End Property
        Protected Overrides Sub InsertItem(index As Integer, item As RibbonPage)
            item.Owner = Me : item.Category = _category
            MyBase.InsertItem(index, item) : Ribbon?.Invalidate2()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : Ribbon?.Invalidate2()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : Ribbon?.Invalidate2()
        End Sub
        Friend ReadOnly Property OwnerRibbon As RibbonControl
            Get
                Return Ribbon
            End Get
        End Property
        Public Sub AddRange(pages As RibbonPage())
            For Each p In pages : Add(p) : Next
        End Sub
        Default Public Overloads ReadOnly Property Item(text As String) As RibbonPage
            Get
                Return Me.FirstOrDefault(Function(p) p.Text = text OrElse p.Name = text)
            End Get
        End Property
    End Class

    Public Class RibbonPage
        Inherits Component
        Private _text As String = ""
        Private _visible As Boolean = True
        Friend Owner As RibbonPageCollection
        Public Sub New()
            Groups = New RibbonPageGroupCollection(Me)
        End Sub
        Public Sub New(text As String)
            Me.New() : _text = text
        End Sub
        Public ReadOnly Property Groups As RibbonPageGroupCollection
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Category As RibbonPageCategory
        Public Property KeyTip As String
        Public Property MergeOrder As Integer
        Public Property AllowTextClipping As Boolean
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public ReadOnly Property Appearance As New AppearanceObject()
        ''' <summary>
        ''' Kept but never applied here, as the menu has nothing to shrink; DevExpress applies these
        ''' steps in order to reduce the page's groups when the ribbon is too narrow for them.
        ''' </summary>
        Public ReadOnly Property ReduceOperations As New List(Of ReduceOperation)()
        Public ReadOnly Property Ribbon As RibbonControl
            Get
                Return Owner?.OwnerRibbon
            End Get
        End Property
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Ribbon?.Invalidate2()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Ribbon?.ShowPage(Me)
            End Set
        End Property
        Public ReadOnly Property PageIndex As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.IndexOf(Me))
            End Get
        End Property
        Public Function GetGroupByName(name As String) As RibbonPageGroup
            Return Groups.FirstOrDefault(Function(g) g.Name = name)
        End Function
        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    Public Class RibbonPageGroupCollection
        Inherits System.Collections.ObjectModel.Collection(Of RibbonPageGroup)
        Private ReadOnly _page As RibbonPage
        Friend Sub New(page As RibbonPage)
            _page = page
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As RibbonPageGroup)
            item.Page = _page
            MyBase.InsertItem(index, item) : _page.Ribbon?.Invalidate2()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : _page.Ribbon?.Invalidate2()
        End Sub
        Public Sub AddRange(groups As RibbonPageGroup())
            For Each g In groups : Add(g) : Next
        End Sub
        Default Public Overloads ReadOnly Property Item(text As String) As RibbonPageGroup
            Get
                Return Me.FirstOrDefault(Function(g) g.Text = text OrElse g.Name = text)
            End Get
        End Property
        Public Function GetGroupByName(name As String) As RibbonPageGroup
            Return Me.FirstOrDefault(Function(g) g.Name = name)
        End Function
    End Class

    Public Enum CaptionButtonVisibility
        [Default]
        [True]
        [False]
    End Enum

    Public Class RibbonPageGroup
        Inherits Component
        Private _text As String = ""
        Private _visible As Boolean = True
        Public Event CaptionButtonClick As RibbonPageGroupEventHandler
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Me)
            ItemLinks.Changed = Sub() Page?.Ribbon?.Invalidate2()
        End Sub
        Public Sub New(text As String)
            Me.New() : _text = text
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public Property Page As RibbonPage
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property AllowTextClipping As Boolean = True
        ''' <summary>
        ''' ShowCaptionButton and CaptionButtonVisible are only stored here: the group caption is a
        ''' disabled menu entry with no button, so CaptionButtonClick fires only through
        ''' PerformCaptionButtonClick, whereas DevExpress draws a caption button in the group's
        ''' corner that raises it.
        ''' </summary>
        Public Property ShowCaptionButton As Boolean = True
        Public Property CaptionButtonVisible As DefaultBoolean
        Public Property State As RibbonPageGroupState
        Public Property KeyTip As String
        Public Property MergeOrder As Integer
        Public Property Alignment As Integer
        Public Property ItemsLayout As Integer
        Public Property Enabled As Boolean = True
        Public Property SuperTip As SuperToolTip
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public ReadOnly Property Ribbon As RibbonControl
            Get
                Return Page?.Ribbon
            End Get
        End Property
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Page?.Ribbon?.Invalidate2()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Page?.Ribbon?.Invalidate2()
            End Set
        End Property
        Public Sub PerformCaptionButtonClick()
            RaiseEvent CaptionButtonClick(Me, New RibbonPageGroupCaptionButtonEventArgs(Me))
        End Sub
        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    Public Class RibbonPageCategoryCollection
        Inherits System.Collections.ObjectModel.Collection(Of RibbonPageCategory)
        Private ReadOnly _ribbon As RibbonControl
        Friend Sub New(ribbon As RibbonControl)
            _ribbon = ribbon
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As RibbonPageCategory)
            item.Ribbon = _ribbon
            MyBase.InsertItem(index, item) : _ribbon.Invalidate2()
        End Sub
        Public Sub AddRange(items As RibbonPageCategory())
            For Each c In items : Add(c) : Next
        End Sub
    End Class

    Public Class RibbonPageCategory
        Inherits Component
        Private _visible As Boolean = True
        Public Sub New()
            Pages = New RibbonPageCollection(Nothing, Me)
        End Sub
        Public Sub New(text As String, color As Color)
            Me.New() : Me.Text = text : Me.Color = color
        End Sub
        Public Sub New(text As String, color As Color, visible As Boolean)
            Me.New(text, color) : _visible = visible
        End Sub
        Public ReadOnly Property Pages As RibbonPageCollection
        Public Property Ribbon As RibbonControl
        Public Property Name As String = ""
        Public Property Text As String = ""
        Public Property Color As Color
        Public Property Tag As Object
        Public Property AutoStretchPageHeaders As Boolean
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Ribbon?.Invalidate2()
            End Set
        End Property
    End Class

    ''' A status bar under the form showing its item links.
    Public Class RibbonStatusBar
        Inherits StatusStrip
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Me)
            ItemLinks.Changed = Sub() If IsHandleCreated Then BeginInvoke(New Action(AddressOf Rebuild))
            Dock = DockStyle.Bottom
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public Property Ribbon As RibbonControl
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Rebuild()
        End Sub
        Public Sub Rebuild()
            BarViews.Fill(Items, ItemLinks, False)
        End Sub
    End Class

    Public Class RibbonFormIconOptions
        Inherits DevExpress.XtraEditors.FormIconOptions
    End Class

    Public Class RibbonForm
        Inherits DevExpress.XtraEditors.XtraForm
        ''' <summary>
        ''' Ribbon and StatusBar are plain references in this stub: the form neither adds them to
        ''' its controls nor merges the ribbon into its title bar, as DevExpress's RibbonForm does.
        ''' </summary>
        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
        Public Property AllowFormGlass As DefaultBoolean
        Public Property RibbonVisibility As RibbonVisibility
        Public Property AllowMdiBar As Boolean
        Protected Overridable ReadOnly Property SupportAdvancedTitlePainting As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    Public Class ApplicationMenu
        Inherits PopupMenu
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property RightPaneControlContainer As PopupControlContainer
        Public Property ShowRightPane As Boolean
        Public Property RightPaneWidth As Integer
        Public Property BottomPaneControlContainer As PopupControlContainer
    End Class

    ''' <summary>
    ''' Here only a Panel holding a Ribbon reference, with no items and no link to the application
    ''' button; DevExpress's backstage view has its own tab and button items and covers the form's
    ''' content when opened.
    ''' </summary>
    Public Class BackstageViewControl
        Inherits Panel
        Public Property Ribbon As RibbonControl
    End Class

    Public Class BackstageViewClientControl
        Inherits Panel
    End Class

    Public Class BackstageViewItemImage
        Public Property Image As Image
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
    End Class

    Public Class BackstageViewItemImageOptions
        Public ReadOnly Property ItemNormal As New BackstageViewItemImage()
    End Class

    Public Class BackstageViewItem
        Inherits Component
        Public Property Name As String = ""
        Public Property Caption As String = ""
        Public Property Tag As Object
        Public ReadOnly Property ImageOptions As New BackstageViewItemImageOptions()
        Public Event ItemPressed As EventHandler
        Friend Sub RaiseItemPressed()
            RaiseEvent ItemPressed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class BackstageViewButtonItem
        Inherits BackstageViewItem
    End Class

    Public Class BackstageViewTabItem
        Inherits BackstageViewItem
        Public Property ContentControl As Control
        Public Property Selected As Boolean
    End Class

    Public Class GalleryItem
        Public Sub New()
        End Sub
        Public Sub New(image As Image, caption As String, description As String)
            Me.Caption = caption : Me.Description = description : ImageOptions.Image = image
        End Sub
        Public Property Caption As String = ""
        Public Property Description As String = ""
        Public Property Hint As String = ""
        Public Property Value As Object
        Public Property Tag As Object
        Public Property Checked As Boolean
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Image As Image
        Public Property SuperTip As SuperToolTip
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public Property GalleryGroup As GalleryItemGroup
    End Class

    Public Class GalleryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of GalleryItem)
        Friend Group As GalleryItemGroup
        Protected Overrides Sub InsertItem(index As Integer, item As GalleryItem)
            item.GalleryGroup = Group
            MyBase.InsertItem(index, item)
        End Sub
        Public Sub AddRange(items As GalleryItem())
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    Public Class GalleryItemGroup
        Public Sub New()
            Items.Group = Me
        End Sub
        Public Property Caption As String = ""
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public ReadOnly Property Items As New GalleryItemCollection()
    End Class

    Public Class GalleryItemGroupCollection
        Inherits System.Collections.ObjectModel.Collection(Of GalleryItemGroup)
        Public Sub AddRange(items As GalleryItemGroup())
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    Public Class GalleryItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As GalleryItem, gallery As Object)
            Me.Item = item : Me.Gallery = gallery
        End Sub
        Public ReadOnly Property Item As GalleryItem
        Public ReadOnly Property Gallery As Object
    End Class

    Public Delegate Sub GalleryItemClickEventHandler(sender As Object, e As GalleryItemClickEventArgs)

    Public Class GalleryAppearances
        Public ReadOnly Property ItemCaptionAppearance As New BarItemAppearance()
        Public ReadOnly Property ItemDescriptionAppearance As New BarItemAppearance()
        Public ReadOnly Property ItemHintAppearance As New BarItemAppearance()
    End Class

    Public Class BaseGallery
        Public ReadOnly Property Groups As New GalleryItemGroupCollection()
        Public Property ScaleImages As DefaultBoolean
        Public Property ItemImagePadding As DevExpress.Skins.SkinPaddingEdges
        Public Property FixedHoverImageSize As Boolean
        Public Property ItemCheckMode As DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode
        Public Property ColumnCount As Integer
        Public Property RowCount As Integer
        Public Property ImageSize As Size
        Public Property ShowItemText As Boolean
        Public Property ShowGroupCaption As Boolean
        Public Property AllowHoverImages As Boolean
        Public Property ItemImageLayout As Integer
        Public Property ItemImageLocation As Integer
        Public Property Images As Object
        Public Property DistanceBetweenItems As Integer
        Public ReadOnly Property Appearance As New GalleryAppearances()
        Public Event ItemClick As GalleryItemClickEventHandler
        Public Event ItemCheckedChanged As GalleryItemClickEventHandler
        Public Function GetCheckedItems() As List(Of GalleryItem)
            Return Groups.SelectMany(Function(g) g.Items).Where(Function(i) i.Checked).ToList()
        End Function
        Public Function GetCheckedItem() As GalleryItem
            Return GetCheckedItems().FirstOrDefault()
        End Function
        Public Function GetAllItems() As List(Of GalleryItem)
            Return Groups.SelectMany(Function(g) g.Items).ToList()
        End Function
        Public Sub SetItemCheck(item As GalleryItem, check As Boolean)
            ' Every check mode except Multiple clears all other items in all groups here,
            ' including SingleRadioInGroup and SingleCheckInGroup. In DevExpress, those two modes
            ' clear only the other items of the same group, so two groups can each keep one
            ' checked item.
            If check AndAlso ItemCheckMode <> Gallery.ItemCheckMode.Multiple Then
                For Each i In GetAllItems()
                    If i IsNot item Then i.Checked = False
                Next
            End If
            item.Checked = check
            RaiseEvent ItemCheckedChanged(Me, New GalleryItemClickEventArgs(item, Me))
        End Sub
        ''' A click on an item: checks it by ItemCheckMode and raises ItemClick.
        Friend Sub ClickItem(item As GalleryItem)
            ' A click toggles the item only under Multiple and SingleCheck, and always checks it
            ' otherwise. Under SingleCheckInGroup, DevExpress, as with SingleCheck, lets a second
            ' click uncheck the item, which this stub never does.
            If ItemCheckMode <> Gallery.ItemCheckMode.None Then SetItemCheck(item, If(ItemCheckMode = Gallery.ItemCheckMode.Multiple OrElse ItemCheckMode = Gallery.ItemCheckMode.SingleCheck, Not item.Checked, True))
            RaiseEvent ItemClick(Me, New GalleryItemClickEventArgs(item, Me))
        End Sub
    End Class

    Public Class RibbonGalleryBarItemGallery
        Inherits BaseGallery
    End Class

    Public Class InRibbonGallery
        Inherits BaseGallery
    End Class

    Public Class GalleryControlGallery
        Inherits BaseGallery
    End Class

    ''' <summary>
    ''' Here only an empty Panel: the gallery's groups and items are never drawn or clickable, so
    ''' ClickItem is not reached from the screen, unlike DevExpress's GalleryControl, which displays
    ''' and checks them.
    ''' </summary>
    Public Class GalleryControl
        Inherits Panel
        Public ReadOnly Property Gallery As New GalleryControlGallery()
    End Class

    Public Class GalleryDropDown
        Inherits PopupMenu
        Public ReadOnly Property Gallery As New GalleryControlGallery()
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon.Gallery

    Public Enum ItemCheckMode
        None
        SingleCheck
        SingleRadio
        Multiple
        SingleRadioInGroup
        SingleCheckInGroup
    End Enum

End Namespace
