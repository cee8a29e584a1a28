' Stands in for DevExpress DevExpress.XtraNavBar: the nav bar as a tree of groups and their item links.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraNavBar

    Public Enum NavBarGroupStyle
        [Default]
        SmallIconsText
        LargeIconsText
        SmallIconsList
        LargeIconsList
        ControlContainer
    End Enum


    Public Class NavElement
        Inherits Component
        Private _caption As String = ""
        Private _visible As Boolean = True
        Private _enabled As Boolean = True
        Friend NavBar As NavBarControl
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Hint As String
        Public Property SuperTip As SuperToolTip
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearancePressed As New AppearanceObject()
        Public ReadOnly Property AppearanceHotTracked As New AppearanceObject()
        Public ReadOnly Property ImageOptions As New DevExpress.XtraBars.BarItemImageOptions()
        Public Property SmallImage As Image
        Public Property LargeImage As Image
        Public Property SmallImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value : NavBar?.Invalidate2()
            End Set
        End Property
        Public Property Text As String
            Get
                Return Caption
            End Get
            Set(value As String)
                Caption = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : NavBar?.Invalidate2()
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : NavBar?.Invalidate2()
            End Set
        End Property
    End Class

    Public Class NavBarItem
        Inherits NavElement
        Public Event LinkClicked As NavBarLinkEventHandler
        Public Event LinkPressed As NavBarLinkEventHandler
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            Me.Caption = caption
        End Sub
        Public Property CanDrag As Boolean = True
        Public ReadOnly Property Links As New List(Of NavBarItemLink)()
        ''' <summary>
        ''' One click raises LinkPressed and then LinkClicked back to back here, whereas DevExpress
        ''' raises LinkPressed when the link is pressed and LinkClicked once the click completes.
        ''' </summary>
        Friend Sub RaiseLinkClicked(e As NavBarLinkEventArgs)
            RaiseEvent LinkPressed(Me, e)
            RaiseEvent LinkClicked(Me, e)
        End Sub
    End Class

    Public Class NavBarItemLink
        Friend Sub New(item As NavBarItem, group As NavBarGroup)
            Me.Item = item : Me.Group = group
        End Sub
        Public ReadOnly Property Item As NavBarItem
        Public ReadOnly Property Group As NavBarGroup
        Public ReadOnly Property Caption As String
            Get
                Return Item.Caption
            End Get
        End Property
        Public ReadOnly Property Visible As Boolean
            Get
                Return Item.Visible
            End Get
        End Property
        Public ReadOnly Property Enabled As Boolean
            Get
                Return Item.Enabled
            End Get
        End Property
        Public Property Tag As Object
        Public Sub PerformClick()
            Group?.NavBar?.ClickLink(Me)
        End Sub
    End Class

    Public Class NavLinkCollection
        Inherits System.Collections.ObjectModel.Collection(Of NavBarItemLink)
        Private ReadOnly _group As NavBarGroup
        Friend Sub New(group As NavBarGroup)
            _group = group
        End Sub
        Public Overloads Function Add(item As NavBarItem) As NavBarItemLink
            Dim l As New NavBarItemLink(item, _group)
            item.Links.Add(l)
            MyBase.Add(l)
            _group.NavBar?.Invalidate2()
            Return l
        End Function
        Public Sub AddRange(links As NavBarItemLink())
            For Each l In links : MyBase.Add(l) : Next
            _group.NavBar?.Invalidate2()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : _group.NavBar?.Invalidate2()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : _group.NavBar?.Invalidate2()
        End Sub
    End Class

    Public Class NavBarGroup
        Inherits NavElement
        Private _expanded As Boolean = True
        Public Sub New()
            ItemLinks = New NavLinkCollection(Me)
        End Sub
        Public Sub New(caption As String)
            Me.New() : Me.Caption = caption
        End Sub
        Public ReadOnly Property ItemLinks As NavLinkCollection
        Public Property GroupStyle As NavBarGroupStyle
        Public Property GroupClientHeight As Integer
        Public Property ControlContainer As Control
        Public ReadOnly Property AppearanceBackground As New AppearanceObject()
        Public Property Expanded As Boolean
            Get
                Return _expanded
            End Get
            Set(value As Boolean)
                _expanded = value : NavBar?.Invalidate2()
            End Set
        End Property
        Public Function AddItem() As NavBarItemLink
            Dim i As New NavBarItem()
            NavBar?.Items.Add(i)
            Return ItemLinks.Add(i)
        End Function
    End Class

    Public Class NavBarLinkEventArgs
        Inherits EventArgs
        Public Sub New(link As NavBarItemLink)
            Me.Link = link
        End Sub
        Public ReadOnly Property Link As NavBarItemLink
    End Class

    Public Delegate Sub NavBarLinkEventHandler(sender As Object, e As NavBarLinkEventArgs)

    Public Class NavBarGroupEventArgs
        Inherits EventArgs
        Public Sub New(group As NavBarGroup)
            Me.Group = group
        End Sub
        Public ReadOnly Property Group As NavBarGroup
    End Class

    Public Delegate Sub NavBarGroupEventHandler(sender As Object, e As NavBarGroupEventArgs)

    Public Class NavBarHitInfo
        Public Property HitPoint As Point
        Public Property Group As NavBarGroup
        Public Property Link As NavBarItemLink
        Public ReadOnly Property InGroup As Boolean
            Get
                Return Group IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property InGroupCaption As Boolean
            Get
                Return Group IsNot Nothing AndAlso Link Is Nothing
            End Get
        End Property
        Public ReadOnly Property InLink As Boolean
            Get
                Return Link IsNot Nothing
            End Get
        End Property
    End Class

    Public Class NavItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of NavBarItem)
        Private ReadOnly _nav As NavBarControl
        Friend Sub New(nav As NavBarControl)
            _nav = nav
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As NavBarItem)
            item.NavBar = _nav
            MyBase.InsertItem(index, item)
        End Sub
        Public Sub AddRange(items As NavBarItem())
            For Each i In items : Add(i) : Next
        End Sub
        Public Overloads Function Add() As NavBarItem
            Dim i As New NavBarItem()
            Add(i)
            Return i
        End Function
    End Class

    Public Class NavGroupCollection
        Inherits System.Collections.ObjectModel.Collection(Of NavBarGroup)
        Private ReadOnly _nav As NavBarControl
        Friend Sub New(nav As NavBarControl)
            _nav = nav
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As NavBarGroup)
            item.NavBar = _nav
            MyBase.InsertItem(index, item) : _nav.Invalidate2()
            ' The first group becomes the active one (ActiveGroupChanged tells the form).
            If Count = 1 Then _nav.ActiveGroup = item
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : _nav.Invalidate2()
        End Sub
        Public Shadows Function Add(g As NavBarGroup) As NavBarGroup
            MyBase.Add(g)
            Return g
        End Function
        Public Sub Move(oldIndex As Integer, newIndex As Integer)
            Dim g = Me(oldIndex)
            MyBase.RemoveItem(oldIndex)
            MyBase.InsertItem(Math.Min(newIndex, Count), g)
            _nav.Invalidate2()
        End Sub
        Public Sub AddRange(groups As NavBarGroup())
            For Each g In groups : Add(g) : Next
        End Sub
        Public Shadows Function Add() As NavBarGroup
            Dim g As New NavBarGroup()
            Add(g)
            Return g
        End Function
    End Class

    Public Class NavBarAppearances
        Public ReadOnly Property GroupHeader As New AppearanceObject()
        Public ReadOnly Property Item As New AppearanceObject()
        Public ReadOnly Property ItemHotTracked As New AppearanceObject()
        Public ReadOnly Property ItemActive As New AppearanceObject()
        Public ReadOnly Property Background As New AppearanceObject()
    End Class

    ''' The nav bar as a tree: each visible group a node, each visible link a child; clicking a child raises LinkClicked.
    Public Class NavBarControl
        Inherits TreeView
        Implements ISupportInitialize
        Private _active As NavBarGroup
        Private _building As Boolean
        Private _pending As Boolean
        Public Event LinkClicked As NavBarLinkEventHandler
        Public Event LinkPressed As NavBarLinkEventHandler
        Public Event ActiveGroupChanged As NavBarGroupEventHandler
        Public Event GroupExpanded As NavBarGroupEventHandler
        Public Event GroupCollapsed As NavBarGroupEventHandler
        Public Sub New()
            Items = New NavItemCollection(Me)
            Groups = New NavGroupCollection(Me)
            HideSelection = False
            ShowRootLines = False
            FullRowSelect = True
        End Sub
        Public ReadOnly Property Items As NavItemCollection
        Public ReadOnly Property Groups As NavGroupCollection
        Public Shadows ReadOnly Property Appearance As New NavBarAppearances()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public ReadOnly Property OptionsNavPane As New NavPaneOptions()
        Public Property PaintStyleKind As Integer
        Public Property PaintStyleName As String
        Public Property View As Object
        Public Property SmallImages As Object
        Public Property LargeImages As Object
        Public Property LinkSelectionMode As Integer
        Public Property SkinExplorerBarViewScrollStyle As Integer
        Public Property AllowSelectedLink As Boolean
        Public Property StoreDefaultPaintStyleName As Boolean
        Public Property ExplorerBarShowGroupButtons As Boolean = True
        Public Property ActiveGroup As NavBarGroup
            Get
                Return If(_active, Groups.FirstOrDefault(Function(g) g.Visible))
            End Get
            Set(value As NavBarGroup)
                If value Is _active Then Return
                _active = value
                RaiseEvent ActiveGroupChanged(Me, New NavBarGroupEventArgs(value))
            End Set
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate2()
        End Sub
        Friend Sub Invalidate2()
            If _pending OrElse Not IsHandleCreated Then Return
            _pending = True
            BeginInvoke(New Action(AddressOf Rebuild))
        End Sub
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Rebuild()
        End Sub
        ''' <summary>
        ''' Shows the groups as a plain tree, with bold group nodes and greyed disabled links; the
        ''' Appearance, image, GroupStyle, ControlContainer, OptionsNavPane and paint style settings
        ''' are stored but never read, unlike DevExpress, which draws groups and links according to
        ''' them.
        ''' </summary>
        Public Sub Rebuild()
            _pending = False
            _building = True
            Try
                BeginUpdate()
                Nodes.Clear()
                For Each g In Groups
                    If Not g.Visible Then Continue For
                    Dim gn = Nodes.Add(g.Caption)
                    gn.Tag = g
                    gn.NodeFont = New Font(Font, FontStyle.Bold)
                    For Each l In g.ItemLinks
                        If Not l.Item.Visible Then Continue For
                        Dim ln = gn.Nodes.Add(l.Item.Caption)
                        ln.Tag = l
                        If Not l.Item.Enabled Then ln.ForeColor = SystemColors.GrayText
                    Next
                    If g.Expanded Then gn.Expand()
                Next
                EndUpdate()
            Finally
                _building = False
            End Try
        End Sub
        Friend Sub ClickLink(l As NavBarItemLink)
            If Not l.Item.Enabled Then Return
            Dim e As New NavBarLinkEventArgs(l)
            l.Item.RaiseLinkClicked(e)
            RaiseEvent LinkPressed(Me, e)
            RaiseEvent LinkClicked(Me, e)
        End Sub
        Protected Overrides Sub OnNodeMouseClick(e As TreeNodeMouseClickEventArgs)
            MyBase.OnNodeMouseClick(e)
            If _building OrElse e.Button <> MouseButtons.Left Then Return
            Dim l = TryCast(e.Node.Tag, NavBarItemLink)
            If l IsNot Nothing Then ClickLink(l) : Return
            Dim g = TryCast(e.Node.Tag, NavBarGroup)
            If g IsNot Nothing Then ActiveGroup = g
        End Sub
        Protected Overrides Sub OnAfterExpand(e As TreeViewEventArgs)
            MyBase.OnAfterExpand(e)
            Dim g = TryCast(e.Node.Tag, NavBarGroup)
            If g IsNot Nothing AndAlso Not _building Then RaiseEvent GroupExpanded(Me, New NavBarGroupEventArgs(g))
        End Sub
        Protected Overrides Sub OnAfterCollapse(e As TreeViewEventArgs)
            MyBase.OnAfterCollapse(e)
            Dim g = TryCast(e.Node.Tag, NavBarGroup)
            If g IsNot Nothing AndAlso Not _building Then RaiseEvent GroupCollapsed(Me, New NavBarGroupEventArgs(g))
        End Sub
        Public Function CalcHitInfo(p As Point) As NavBarHitInfo
            Dim h As New NavBarHitInfo() With {.HitPoint = p}
            Dim n = GetNodeAt(p)
            If n IsNot Nothing Then
                h.Link = TryCast(n.Tag, NavBarItemLink)
                h.Group = If(TryCast(n.Tag, NavBarGroup), h.Link?.Group)
            End If
            Return h
        End Function
        ''' <summary>
        ''' These save and restore methods have empty bodies, so no layout is written or read,
        ''' unlike DevExpress, which saves the nav bar layout to XML and restores it from XML.
        ''' </summary>
        Public Sub SaveToXml(path As String)
        End Sub
        Public Sub SaveToXml(stream As IO.Stream)
        End Sub
        Public Sub RestoreFromXml(path As String)
        End Sub
        Public Sub RestoreFromXml(stream As IO.Stream)
        End Sub
    End Class

    Public Class NavPaneOptions
        Public Property ShowOverflowPanel As Boolean = True
        Public Property ShowExpandButton As Boolean = True
        Public Property NavPaneState As Integer
        Public Property ExpandedWidth As Integer
        Public Property ShowGroupImageInHeader As Boolean
        Public Property ShowSplitter As Boolean
        Public Property AllowOptionsMenuItem As Boolean
    End Class


End Namespace
