' Stands in for DevExpress DevExpress.XtraBars.Navigation: navigation frames and pages, the office navigation bar and the accordion.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars.Navigation

    Public Enum ActiveGroupDisplayMode
        [Default]
        Never
        Always
    End Enum

    Public Enum ShowFilterControl
        [Default]
        Never
        Always
        [Auto]
    End Enum

    Public Enum ExpandElementMode
        [Default]
        [Single]
        Multiple
    End Enum

    Public Enum ElementStyle
        Group
        Item
    End Enum

    Public Class SelectedPageChangedEventArgs
        Inherits EventArgs
        Public Sub New(oldPage As INavigationPageBase, page As INavigationPageBase)
            Me.OldPage = oldPage : Me.Page = page
        End Sub
        Public ReadOnly Property OldPage As INavigationPageBase
        Public ReadOnly Property Page As INavigationPageBase
    End Class

    Public Delegate Sub SelectedPageChangedEventHandler(sender As Object, e As SelectedPageChangedEventArgs)

    Public Class SelectedPageChangingEventArgs
        Inherits CancelEventArgs
        Public Sub New(oldPage As INavigationPageBase, page As INavigationPageBase)
            Me.OldPage = oldPage : Me.Page = page
        End Sub
        Public ReadOnly Property OldPage As INavigationPageBase
        Public Property Page As INavigationPageBase
    End Class

    Public Delegate Sub SelectedPageChangingEventHandler(sender As Object, e As SelectedPageChangingEventArgs)

    Public Interface INavigationPageBase
        Property Caption As String
    End Interface

    Public Class NavigationPageBase
        Inherits Panel
        Implements INavigationPageBase
        Private _caption As String = ""
        Private _visible As Boolean = True
        Public Event CustomButtonChecked As DevExpress.XtraBars.Docking2010.ButtonEventHandler
        Public Event CustomButtonUnchecked As DevExpress.XtraBars.Docking2010.ButtonEventHandler
        Public Event CustomButtonClick As DevExpress.XtraBars.Docking2010.ButtonEventHandler
        Public Property Caption As String Implements INavigationPageBase.Caption
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
            End Set
        End Property
        Public Property PageText As String
        Public Property ControlName As String
        Public Property ControlTypeName As String
        Public ReadOnly Property CustomHeaderButtons As New DevExpress.XtraBars.Docking2010.ButtonCollection()
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public ReadOnly Property Properties As New NavigationPageProperties()
        Public Property BackgroundPadding As Padding
        Public Property PageVisible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property
        Friend Sub RaiseButton(b As DevExpress.XtraBars.Docking2010.IButton, check As Boolean?)
            Dim e As New DevExpress.XtraBars.Docking2010.ButtonEventArgs(b)
            If check.HasValue AndAlso check.Value Then RaiseEvent CustomButtonChecked(Me, e)
            If check.HasValue AndAlso Not check.Value Then RaiseEvent CustomButtonUnchecked(Me, e)
            RaiseEvent CustomButtonClick(Me, e)
        End Sub
    End Class

    Public Class NavigationPageProperties
        Public Property ShowCollapseButton As DefaultBoolean
        Public Property ShowExpandButton As DefaultBoolean
        Public Property ShowMode As Integer
        Public Property AllowBorderColorBlending As Boolean
    End Class

    Public Class NavigationPage
        Inherits NavigationPageBase
    End Class


    Public Class NavigationPageCollection
        Inherits System.Collections.ObjectModel.Collection(Of NavigationPageBase)
        Private ReadOnly _owner As NavigationFrame
        Friend Sub New(owner As NavigationFrame)
            _owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As NavigationPageBase)
            MyBase.InsertItem(index, item)
            If item.Parent IsNot _owner Then _owner.Controls.Add(item)
            _owner.ShowSelected()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Dim p = Me(index)
            MyBase.RemoveItem(index)
            _owner.Controls.Remove(p)
            _owner.ShowSelected()
        End Sub
        Public Sub AddRange(pages As NavigationPageBase())
            For Each p In pages : Add(p) : Next
        End Sub
        Default Public Overloads ReadOnly Property Item(name As String) As NavigationPageBase
            Get
                Return Me.FirstOrDefault(Function(p) p.Name = name OrElse p.Caption = name)
            End Get
        End Property
        Public Function FindPage(predicate As Func(Of NavigationPageBase, Boolean)) As NavigationPageBase
            Return Me.FirstOrDefault(predicate)
        End Function
    End Class

    ''' Pages stacked in one place; only the selected one shows. A pane adds a strip of page buttons.
    Public Class NavigationFrame
        Inherits Control
        Private _selected As NavigationPageBase
        Public Event SelectedPageChanged As SelectedPageChangedEventHandler
        Public Event SelectedPageChanging As SelectedPageChangingEventHandler
        Public Sub New()
            Pages = New NavigationPageCollection(Me)
        End Sub
        Public ReadOnly Property Pages As NavigationPageCollection
        ''' <summary>
        ''' AllowTransitionAnimation, TransitionType and TransitionAnimationProperties are only
        ''' stored in this stub, and a new SelectedPage shows at once; in DevExpress the frame
        ''' animates the change of page when transitions are allowed.
        ''' </summary>
        Public Property AllowTransitionAnimation As DefaultBoolean
        Public Property TransitionType As Object
        Public Property TransitionAnimationProperties As Object
        Public Property RibbonAndBarsMergeStyle As Integer
        Public Property SelectedPage As NavigationPageBase
            Get
                Return If(_selected, Pages.FirstOrDefault())
            End Get
            Set(value As NavigationPageBase)
                If value Is SelectedPage AndAlso _selected IsNot Nothing Then Return
                Dim old = _selected
                Dim e As New SelectedPageChangingEventArgs(old, value)
                RaiseEvent SelectedPageChanging(Me, e)
                If e.Cancel Then Return
                _selected = TryCast(e.Page, NavigationPageBase)
                ShowSelected()
                RaiseEvent SelectedPageChanged(Me, New SelectedPageChangedEventArgs(old, _selected))
            End Set
        End Property
        Public Property SelectedPageIndex As Integer
            Get
                Return Pages.IndexOf(SelectedPage)
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso value < Pages.Count Then SelectedPage = Pages(value)
            End Set
        End Property
        Public Function SelectNextPage() As Boolean
            Dim i = SelectedPageIndex
            If i + 1 >= Pages.Count Then Return False
            SelectedPageIndex = i + 1
            Return True
        End Function
        Public Function SelectPrevPage() As Boolean
            Dim i = SelectedPageIndex
            If i <= 0 Then Return False
            SelectedPageIndex = i - 1
            Return True
        End Function
        Friend Sub ShowSelected()
            Dim sel = SelectedPage
            For Each p In Pages
                p.Dock = DockStyle.Fill
                ' A hidden page is not laid out: the one shown takes the frame's size first, so its
                ' controls are made at that size, not squeezed to nothing while the page grows.
                If p Is sel Then p.Bounds = DisplayRectangle
                p.Visible = (p Is sel)
            Next
            sel?.BringToFront()
        End Sub
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            Dim p = TryCast(e.Control, NavigationPageBase)
            If p IsNot Nothing Then p.Dock = DockStyle.Fill : p.Visible = (p Is SelectedPage)
        End Sub
    End Class



    Public Class NavigationBarItem
        Private _text As String = ""
        Private _visible As Boolean = True
        Friend Owner As OfficeNavigationBar
        Public Sub New()
        End Sub
        Public Sub New(text As String)
            _text = text
        End Sub
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Appearance As New NavigationBarItemAppearance()
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Owner?.Rebuild()
            End Set
        End Property
        Public Property Caption As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Owner?.Rebuild()
            End Set
        End Property
    End Class

    Public Class NavigationBarItemAppearance
        Public ReadOnly Property Normal As New AppearanceObject()
        Public ReadOnly Property Hovered As New AppearanceObject()
        Public ReadOnly Property Selected As New AppearanceObject()
        Public ReadOnly Property Pressed As New AppearanceObject()
    End Class

    Public Class NavigationBarItemEventArgs
        Inherits EventArgs
        Public Sub New(item As NavigationBarItem)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As NavigationBarItem
    End Class

    Public Delegate Sub NavigationBarItemClickEventHandler(sender As Object, e As NavigationBarItemEventArgs)

    Public Class NavigationBarItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of NavigationBarItem)
        Private ReadOnly _owner As OfficeNavigationBar
        Friend Sub New(owner As OfficeNavigationBar)
            _owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As NavigationBarItem)
            item.Owner = _owner
            MyBase.InsertItem(index, item) : _owner.Rebuild()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : _owner.Rebuild()
        End Sub
        Public Sub AddRange(items As NavigationBarItem())
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    ''' A strip of navigation items; clicking one selects it.
    Public Class OfficeNavigationBar
        Inherits ToolStrip
        Private _selected As NavigationBarItem
        Public Event SelectedItemChanged As NavigationBarItemClickEventHandler
        Public Event ItemClick As NavigationBarItemClickEventHandler
        Public Sub New()
            MyBase.New()
            Items = New NavigationBarItemCollection(Me)
            Dock = DockStyle.Bottom
            GripStyle = ToolStripGripStyle.Hidden
        End Sub
        Public Shadows ReadOnly Property Items As NavigationBarItemCollection
        Public Property NavigationClient As Object
        Public Property CustomizationButtonVisibility As Integer
        Public Property ShowPeekFormOnItemHover As DefaultBoolean
        ''' <summary>
        ''' MaxItemCount, CustomizationButtonVisibility and ShowPeekFormOnItemHover are stored but
        ''' read by nothing here, so every visible item gets a button and no peek form or
        ''' customization button appears; DevExpress uses them to cap the items shown, show the
        ''' customization button and pop up a peek form on hover.
        ''' </summary>
        Public Property MaxItemCount As Integer
        Public Property ItemSkinning As Boolean
        Public Property AllowSelectedItem As Boolean = True
        Public ReadOnly Property Appearance As New NavigationBarItemAppearance()
        ' An item, or a page of the NavigationClient frame (which is then shown, and its item selected).
        Public Property SelectedItem As Object
            Get
                Return _selected
            End Get
            Set(v As Object)
                Dim page = TryCast(v, NavigationPageBase)
                If page IsNot Nothing Then
                    Dim frame = TryCast(NavigationClient, NavigationFrame)
                    If frame IsNot Nothing Then frame.SelectedPage = page
                    v = Items.FirstOrDefault(Function(i) i.Text = page.Caption OrElse i.Name = page.Name)
                End If
                Dim value = TryCast(v, NavigationBarItem)
                If value Is _selected Then Return
                _selected = value
                Rebuild()
                RaiseEvent SelectedItemChanged(Me, New NavigationBarItemEventArgs(value))
            End Set
        End Property
        Friend Sub Rebuild()
            MyBase.Items.Clear()
            For Each i In Items
                Dim it = i
                MyBase.Items.Add(New ToolStripButton(it.Text, Nothing, Sub()
                                                                           RaiseEvent ItemClick(Me, New NavigationBarItemEventArgs(it))
                                                                           SelectedItem = it
                                                                       End Sub) With {.Available = it.Visible, .Enabled = it.Enabled, .Checked = it Is _selected})
            Next
        End Sub
    End Class

    Public Class NavButton
        Inherits BarButtonItem
        Public Property IsMain As Boolean
    End Class

    ''' <summary>
    ''' Here an empty ToolStrip with no buttons, categories or navigation of its own, unlike the
    ''' DevExpress tile navigation pane.
    ''' </summary>
    Public Class TileNavPane
        Inherits ToolStrip
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Public Class AccordionContextButton
        Inherits ContextButton
    End Class

    Public Class AccordionControlElementCollection
        Inherits System.Collections.ObjectModel.Collection(Of AccordionControlElement)
        Private ReadOnly _owner As AccordionControl
        Private ReadOnly _parent As AccordionControlElement
        Friend Sub New(owner As AccordionControl, parent As AccordionControlElement)
            _owner = owner : _parent = parent
        End Sub
        Friend ReadOnly Property Control As AccordionControl
            Get
                Return If(_owner, _parent?.Control)
            End Get
        End Property
        Protected Overrides Sub InsertItem(index As Integer, item As AccordionControlElement)
            item.OwnerCollection = Me : item.OwnerElement = _parent
            MyBase.InsertItem(index, item) : Control?.Rebuild()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : Control?.Rebuild()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : Control?.Rebuild()
        End Sub
        Public Sub AddRange(items As AccordionControlElement())
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    Public Class AccordionControlElementBase
        Inherits Component
        Public ReadOnly Property ContextButtons As New ContextItemCollection()
    End Class

    Public Class AccordionControlElement
        Inherits AccordionControlElementBase
        Private _text As String = ""
        Private _visible As Boolean = True
        Friend OwnerCollection As AccordionControlElementCollection
        Public Event Click As EventHandler
        Public Sub New()
            Elements = New AccordionControlElementCollection(Nothing, Me)
        End Sub
        Public Sub New(style As ElementStyle)
            Me.New() : Me.Style = style
        End Sub
        Public ReadOnly Property Elements As AccordionControlElementCollection
        Public ReadOnly Property ImageOptions As New BarItemImageOptions()
        Public ReadOnly Property Appearance As New NavigationBarItemAppearance()
        Public Property OwnerElement As AccordionControlElement
        Public Property Style As ElementStyle
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Hint As String
        Public Property Expanded As Boolean
        Public Property HeaderVisible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property HeaderTemplate As Object
        Friend ReadOnly Property Control As AccordionControl
            Get
                Return OwnerCollection?.Control
            End Get
        End Property
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Control?.Rebuild()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Control?.Rebuild()
            End Set
        End Property
        Friend Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class SelectedElementChangedEventArgs
        Inherits EventArgs
        Public Sub New(element As AccordionControlElement)
            Me.Element = element
        End Sub
        Public ReadOnly Property Element As AccordionControlElement
    End Class

    Public Delegate Sub SelectedElementChangedEventHandler(sender As Object, e As SelectedElementChangedEventArgs)

    Public Class AccordionControlFooterOptions
        Public Property ActiveGroupDisplayMode As ActiveGroupDisplayMode
    End Class

    Public Enum AccordionControlHitTest
        None
        Item
        Group
        ContextButton
    End Enum

    Public Class AccordionItemViewInfo
        Public Property Element As AccordionControlElement
    End Class

    Public Class AccordionControlHitInfo
        Public Property HitTest As AccordionControlHitTest
        Public Property ItemInfo As AccordionItemViewInfo
        Public Property HitPoint As Point
        Public ReadOnly Property IsInElement As Boolean
            Get
                Return ItemInfo IsNot Nothing
            End Get
        End Property
    End Class

    ''' The accordion as a tree: groups with their items; a node's context menu offers the element's context buttons.
    Public Class AccordionControl
        Inherits TreeView
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private _selected As AccordionControlElement
        Private _building As Boolean
        Public Event SelectedElementChanged As SelectedElementChangedEventHandler
        Public Event ElementClick As EventHandler
        Public Event ContextButtonClick As ContextItemClickEventHandler
        Public Sub New()
            Elements = New AccordionControlElementCollection(Me, Nothing)
            HideSelection = False
        End Sub
        Public ReadOnly Property Elements As AccordionControlElementCollection
        ''' <summary>
        ''' GroupContextButtons and ItemContextButtons are shown nowhere in this stub, since
        ''' AddNodes reads only each element's own ContextButtons; DevExpress shows them on every
        ''' group and every item respectively.
        ''' </summary>
        Public ReadOnly Property GroupContextButtons As New ContextItemCollection()
        Public ReadOnly Property ItemContextButtons As New ContextItemCollection()
        Public ReadOnly Property OptionsFooter As New AccordionControlFooterOptions()
        Public ReadOnly Property Appearance As New NavigationBarItemAppearance()
        Public Property ShowFilterControl As ShowFilterControl
        ''' <summary>
        ''' ShowFilterControl and ExpandElementMode are only stored here: no search box appears, and
        ''' expanding one group leaves the others as they are even under ExpandElementMode.Single,
        ''' under which DevExpress collapses the other groups.
        ''' </summary>
        Public Property ExpandElementMode As ExpandElementMode
        Public Property AllowItemSelection As Boolean
        Public Property AllowHtmlText As Boolean
        Public Property ScrollBarMode As Integer
        Public Property ViewType As Integer
        Public Property SelectedElement As AccordionControlElement
            Get
                Return _selected
            End Get
            Set(value As AccordionControlElement)
                If value Is _selected Then Return
                _selected = value
                SelectNode(Nodes, value)
                RaiseEvent SelectedElementChanged(Me, New SelectedElementChangedEventArgs(value))
            End Set
        End Property
        Private Sub SelectNode(nodes As TreeNodeCollection, el As AccordionControlElement)
            For Each n As TreeNode In nodes
                If n.Tag Is el Then _building = True : SelectedNode = n : _building = False : Return
                SelectNode(n.Nodes, el)
            Next
        End Sub
        Friend Sub Rebuild()
            _building = True
            Try
                BeginUpdate()
                Nodes.Clear()
                AddNodes(Nodes, Elements)
                EndUpdate()
            Finally
                _building = False
            End Try
            If _selected IsNot Nothing Then SelectNode(Nodes, _selected)
        End Sub
        Private Sub AddNodes(target As TreeNodeCollection, els As AccordionControlElementCollection)
            For Each el In els
                If Not el.Visible Then Continue For
                Dim n = target.Add(el.Text)
                n.Tag = el
                Dim e = el
                ' Context buttons appear here as items of the node's right-click menu, not as
                ' buttons drawn on the element as in DevExpress, so they show only after a right
                ' click.
                If e.ContextButtons.Count > 0 Then
                    Dim cms As New ContextMenuStrip()
                    For Each b In e.ContextButtons
                        Dim btn = b
                        cms.Items.Add(If(String.IsNullOrEmpty(btn.Hint), If(btn.Caption, btn.Name), btn.Hint), Nothing, Sub() RaiseEvent ContextButtonClick(Me, New ContextItemClickEventArgs(btn, e)))
                    Next
                    n.ContextMenuStrip = cms
                End If
                AddNodes(n.Nodes, el.Elements)
                If el.Expanded Then n.Expand()
            Next
        End Sub
        Protected Overrides Sub OnAfterSelect(e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            If _building Then Return
            Dim el = TryCast(e.Node?.Tag, AccordionControlElement)
            If el Is Nothing Then Return
            el.RaiseClick()
            RaiseEvent ElementClick(Me, EventArgs.Empty)
            If el.Style = ElementStyle.Item Then SelectedElement = el
        End Sub
        ''' <summary>
        ''' HitTest here is Group or Item for any point on a node's row, and None elsewhere, never
        ''' ContextButton, because context buttons live in a menu; DevExpress also reports hits on
        ''' an element's context buttons and other parts of the element.
        ''' </summary>
        Public Function CalcHitInfo(p As Point) As AccordionControlHitInfo
            Dim n = GetNodeAt(p)
            Dim h As New AccordionControlHitInfo() With {.HitPoint = p}
            If n IsNot Nothing Then
                Dim el = DirectCast(n.Tag, AccordionControlElement)
                h.ItemInfo = New AccordionItemViewInfo() With {.Element = el}
                h.HitTest = If(el.Style = ElementStyle.Group, AccordionControlHitTest.Group, AccordionControlHitTest.Item)
            End If
            Return h
        End Function
        Public Function GetElements() As List(Of AccordionControlElement)
            Dim l As New List(Of AccordionControlElement)
            Dim walk As Action(Of AccordionControlElementCollection) = Sub(c)
                                                                           For Each x In c : l.Add(x) : walk(x.Elements) : Next
                                                                       End Sub
            walk(Elements)
            Return l
        End Function
    End Class

End Namespace
