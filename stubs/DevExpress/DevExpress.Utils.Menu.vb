' Stands in for DevExpress DevExpress.Utils.Menu: menu items and pop-up menus shown through a ContextMenuStrip.
Imports System.ComponentModel

Namespace DevExpress.Utils.Menu

    Public Interface IDXMenuManager
    End Interface

    Public Class DXMenuItem
        Public Event Click As EventHandler
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            Me.Caption = caption
        End Sub
        Public Sub New(caption As String, click As EventHandler)
            Me.New(caption)
            If click IsNot Nothing Then AddHandler Me.Click, click
        End Sub
        Public Sub New(caption As String, click As EventHandler, image As Image)
            Me.New(caption, click) : Me.Image = image
        End Sub
        Public Property Caption As String
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property BeginGroup As Boolean
        Public Property Tag As Object
        Public Property Image As Image
        Public Property Shortcut As Shortcut
        Public Property ImageOptions As New ToolTipItemImageOptions()
        Public Property SvgImage As Svg.SvgImage
        Public Property AllowHtmlText As DefaultBoolean
        Public Sub GenerateClickEvent()
            OnClick()
        End Sub
        Protected Overridable Sub OnClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
        ''' The Windows Forms item that shows this one on screen.
        Friend Overridable Function ToToolStripItem() As ToolStripItem
            ' Only caption, image, Enabled and Visible reach the Windows Forms item; Shortcut,
            ' SvgImage, ImageOptions and AllowHtmlText are not shown, though DevExpress draws
            ' them.
            Dim t As New ToolStripMenuItem(Caption, Image, Sub() OnClick()) With {.Enabled = Enabled, .Visible = Visible, .Tag = Me}
            Return t
        End Function
    End Class

    Public Class DXMenuCheckItem
        Inherits DXMenuItem
        Public Event CheckedChanged As EventHandler
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            MyBase.New(caption)
        End Sub
        Public Sub New(caption As String, check As Boolean)
            MyBase.New(caption) : _checked = check
        End Sub
        Public Sub New(caption As String, check As Boolean, image As Image, checkedChanged As EventHandler)
            MyBase.New(caption, Nothing, image) : _checked = check
            If checkedChanged IsNot Nothing Then AddHandler Me.CheckedChanged, checkedChanged
        End Sub
        Private _checked As Boolean
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return
                _checked = value : RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Protected Overrides Sub OnClick()
            Checked = Not Checked
            MyBase.OnClick()
        End Sub
        Friend Overrides Function ToToolStripItem() As ToolStripItem
            Dim t = DirectCast(MyBase.ToToolStripItem(), ToolStripMenuItem)
            t.Checked = Checked
            Return t
        End Function
    End Class

    Public Class DXMenuItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of DXMenuItem)
        Public Shadows Function Add(item As DXMenuItem) As DXMenuItem
            MyBase.Add(item) : Return item
        End Function
        Public Sub AddRange(items As IEnumerable(Of DXMenuItem))
            For Each i In items : MyBase.Add(i) : Next
        End Sub
    End Class

    Public Enum MenuViewType
        Menu
        RibbonMiniToolbar
        Toolbar
    End Enum

    Public Class DXSubMenuItem
        Inherits DXMenuItem
        Public Sub New()
        End Sub
        Public Sub New(caption As String)
            MyBase.New(caption)
        End Sub
        Public ReadOnly Property Items As New DXMenuItemCollection()
        Public Event BeforePopup As EventHandler
        Friend Overrides Function ToToolStripItem() As ToolStripItem
            Dim t = DirectCast(MyBase.ToToolStripItem(), ToolStripMenuItem)
            ' Raised while the enclosing menu is being built, so before that menu shows, not when
            ' this submenu opens as in DevExpress; handlers that change Items still take effect
            ' because the loop below runs afterwards.
            RaiseEvent BeforePopup(Me, EventArgs.Empty)
            For Each i In Items
                If i.BeginGroup AndAlso t.DropDownItems.Count > 0 Then t.DropDownItems.Add(New ToolStripSeparator())
                t.DropDownItems.Add(i.ToToolStripItem())
            Next
            Return t
        End Function
    End Class

    ''' A pop-up menu: ShowPopup puts its items in a ContextMenuStrip at the point.
    Public Class DXPopupMenu
        Inherits DXSubMenuItem
        Public Sub New()
        End Sub
        Public Property MenuViewType As MenuViewType
        ''' <summary>
        ''' Unlike DevExpress, this stub raises no BeforePopup for the pop-up menu itself, and
        ''' MenuViewType is ignored, so every view is shown as a plain menu.
        ''' </summary>
        Public Sub ShowPopup(control As Control, pos As Point)
            Dim cms As New ContextMenuStrip()
            For Each i In Items
                If i.BeginGroup AndAlso cms.Items.Count > 0 Then cms.Items.Add(New ToolStripSeparator())
                cms.Items.Add(i.ToToolStripItem())
            Next
            cms.Show(control, pos)
        End Sub
    End Class

    Public Class MenuManagerHelper
        Public Shared Function GetMenuManager(lookAndFeel As Object, Optional manager As IDXMenuManager = Nothing) As IDXMenuManager
            Return manager
        End Function
        ''' <summary>
        ''' The look-and-feel and the menu manager are ignored in this stub; the menu always goes
        ''' through ShowPopup.
        ''' </summary>
        Public Shared Sub ShowMenu(menu As DXPopupMenu, lookAndFeel As Object, manager As IDXMenuManager, control As Control, pos As Point)
            menu.ShowPopup(control, pos)
        End Sub
    End Class

End Namespace
