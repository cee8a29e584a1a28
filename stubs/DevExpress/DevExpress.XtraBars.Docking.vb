' Stands in for DevExpress DevExpress.XtraBars.Docking: dock panels as docked Windows Forms panels with a caption and an auto-hide button.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars.Docking

    ''' <summary>
    ''' Imitates the docking library with ordinary Windows Forms panels. DockManager.AddPanel
    ''' creates a DockPanel, docks it by mapping DockingStyle onto the Windows Forms Dock property,
    ''' and adds it to the manager's Form. The panel's Visibility setter drives showing, hiding and
    ''' folding the panel to a caption strip. Many option and layout properties are only stored, and
    ''' nothing here reads them.
    ''' </summary>
    Public Enum DockingStyle
        Float
        Top
        Bottom
        Left
        Right
        Fill
    End Enum

    Public Enum DockVisibility
        Visible
        Hidden
        AutoHide
    End Enum

    Public Enum AutoHiddenPanelShowMode
        [Default]
        MouseHover
        MouseClick
    End Enum

    Public Class DockPanelOptions
        Public Property ShowCloseButton As Boolean = True
        Public Property AllowFloating As Boolean = True
        Public Property ShowAutoHideButton As Boolean = True
        Public Property ShowMaximizeButton As Boolean
        Public Property FloatOnDblClick As Boolean = True
        Public Property AllowDockLeft As Boolean = True
        Public Property AllowDockRight As Boolean = True
        Public Property AllowDockTop As Boolean = True
        Public Property AllowDockBottom As Boolean = True
        Public Property AllowDockFill As Boolean = True
        Public Property AllowDockAsTabbedDocument As Boolean
        Public Property ResizeDirection As Integer
    End Class

    Public Class DockingOptions
        Public Property HidePanelsImmediately As DevExpress.XtraBars.Docking.Helpers.HidePanelsImmediatelyMode
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowAutoHideButton As Boolean = True
        Public Property ShowMaximizeButton As Boolean
        Public Property AutoHidePanelVerticalTextOrientation As Integer
        Public Property FloatOnDblClick As Boolean = True
        Public Property HideImmediatelyOnAutoHide As Boolean
        Public Property AutoHiddenPanelShowMode As AutoHiddenPanelShowMode
        Public Property CursorFloatCanceled As Cursor
    End Class

    Public Class ControlContainer
        Inherits Panel
    End Class

    Public Class DockPanelCancelEventArgs
        Inherits CancelEventArgs
        Public Sub New(panel As DockPanel)
            Me.Panel = panel
        End Sub
        Public ReadOnly Property Panel As DockPanel
    End Class

    Public Class DockPanelEventArgs
        Inherits EventArgs
        Public Sub New(panel As DockPanel)
            Me.Panel = panel
        End Sub
        Public ReadOnly Property Panel As DockPanel
    End Class

    ''' A captioned panel docked to a side of its form; Visibility shows or hides it, and AutoHide shrinks it to a strip of its caption.
    Public Class DockPanel
        Inherits Panel
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private ReadOnly _caption As New Label() With {.Dock = System.Windows.Forms.DockStyle.Top, .Height = 20, .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _autoHideButton As New Button() With {.Dock = System.Windows.Forms.DockStyle.Right, .Width = 20, .Font = New Font(Control.DefaultFont.FontFamily, 7.0F), .TabStop = False, .Cursor = Cursors.Default, .FlatStyle = FlatStyle.Flat}
        Private _visibility As DockVisibility = DockVisibility.Visible
        Private _dockedSize As Size
        Public Event ClosingPanel As EventHandler(Of DockPanelCancelEventArgs)
        Public Event ClosedPanel As EventHandler(Of DockPanelEventArgs)
        Public Event VisibilityChanged As EventHandler
        Public Event CustomButtonClick As DevExpress.XtraBars.Docking2010.ButtonEventHandler
        Public Sub New()
            Controls.Add(_caption)
            ControlContainer = New ControlContainer() With {.Dock = System.Windows.Forms.DockStyle.Fill}
            Controls.Add(ControlContainer)
            ControlContainer.BringToFront()
            AddHandler _caption.DoubleClick, Sub()
                                                 ' In this stub, double-clicking the caption closes
                                                 ' the panel. In DevExpress, a caption double-click
                                                 ' floats the panel when FloatOnDblClick is set; this
                                                 ' stub never reads FloatOnDblClick.
                                                 If Options.ShowCloseButton Then Close()
                                             End Sub
            ' The auto-hide button toggles Visible and AutoHide; a click on the strip brings the panel back.
            _caption.Controls.Add(_autoHideButton)
            AddHandler _autoHideButton.Click, Sub() Visibility = If(_visibility = DockVisibility.AutoHide, DockVisibility.Visible, DockVisibility.AutoHide)
            AddHandler _caption.Click, Sub()
                                           If _visibility = DockVisibility.AutoHide Then Visibility = DockVisibility.Visible
                                       End Sub
        End Sub
        Public Sub New(manager As DockManager, dock As DockingStyle)
            Me.New()
            Me.DockManager = manager : DockTo(dock)
        End Sub
        Public Property DockManager As DockManager
        Public ReadOnly Property ControlContainer As ControlContainer
        Public ReadOnly Property Options As New DockPanelOptions()
        Public ReadOnly Property CustomHeaderButtons As New DevExpress.XtraBars.Docking2010.ButtonCollection()
        Public Property AllowCustomHeaderButtonsGlyphSkinning As DefaultBoolean
        Public Property ID As Guid = Guid.NewGuid()
        Public Property OriginalSize As Size
        Public Property SavedDock As DockingStyle
        Public Property SavedIndex As Integer
        Public Property Tabbed As Boolean
        Public Property ActiveChild As DockPanel
        Public Property Index As Integer
        Public Property FloatLocation As Point
        Public Property FloatSize As Size
        Public Property FloatVertical As Boolean
        Public ReadOnly Property ImageOptions As New DevExpress.XtraBars.BarItemImageOptions()
        Public Property TabText As String
        Public Property Hint As String
        Public Property DockedAsTabbedDocument As Boolean
        Public ReadOnly Property Count As Integer
            Get
                ' This stub always gives 0, whereas the DevExpress property gives the number of
                ' child panels, so code that walks tab or split children finds none.
                Return 0
            End Get
        End Property
        Public Overrides Property Text As String
            Get
                Return _caption.Text
            End Get
            Set(value As String)
                _caption.Text = value : MyBase.Text = value
            End Set
        End Property
        Public Property Visibility As DockVisibility
            Get
                Return _visibility
            End Get
            Set(value As DockVisibility)
                Dim wasAutoHidden = _visibility = DockVisibility.AutoHide
                _visibility = value
                If value = DockVisibility.AutoHide AndAlso Not wasAutoHidden Then
                    _dockedSize = Size
                    ShowStrip(True)
                ElseIf value <> DockVisibility.AutoHide AndAlso wasAutoHidden Then
                    ShowStrip(False)
                End If
                Visible = value <> DockVisibility.Hidden
                RaiseEvent VisibilityChanged(Me, EventArgs.Empty)
            End Set
        End Property
        ' Auto-hidden, only the caption shows, as a strip 24 pixels across at the panel's side; shown again, the panel gets its docked size back.
        Private Sub ShowStrip(strip As Boolean)
            Dim sideways = DockStyle = DockingStyle.Left OrElse DockStyle = DockingStyle.Right
            ControlContainer.Visible = Not strip
            _caption.Dock = If(strip, System.Windows.Forms.DockStyle.Fill, System.Windows.Forms.DockStyle.Top)
            _autoHideButton.Dock = If(strip AndAlso sideways, System.Windows.Forms.DockStyle.Top, System.Windows.Forms.DockStyle.Right)
            If sideways Then
                Width = If(strip, 24, _dockedSize.Width)
            Else
                Height = If(strip, 24, _dockedSize.Height)
            End If
        End Sub
        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            _autoHideButton.Visible = Options.ShowAutoHideButton
            ' The glyph points the way the panel goes on a click: to its side, or back out of the strip.
            _autoHideButton.Text = If((_visibility = DockVisibility.AutoHide) Xor (DockStyle = DockingStyle.Right), ">", "<")
            MyBase.OnLayout(e)
        End Sub
        Public Property DockStyle As DockingStyle
        Public Sub DockTo(style As DockingStyle)
            DockStyle = style
            Dock = If(style = DockingStyle.Left, System.Windows.Forms.DockStyle.Left, If(style = DockingStyle.Right, System.Windows.Forms.DockStyle.Right, If(style = DockingStyle.Top, System.Windows.Forms.DockStyle.Top, If(style = DockingStyle.Bottom, System.Windows.Forms.DockStyle.Bottom, If(style = DockingStyle.Fill, System.Windows.Forms.DockStyle.Fill, System.Windows.Forms.DockStyle.None)))))
        End Sub
        ''' <summary>
        ''' This stub ignores the index, unlike DevExpress, which uses it to place the panel among
        ''' the others on that side.
        ''' </summary>
        Public Sub DockTo(style As DockingStyle, index As Integer)
            DockTo(style)
        End Sub
        Public Sub DockTo(panel As DockPanel)
            If panel?.Parent IsNot Nothing AndAlso panel.Parent IsNot Parent Then panel.Parent.Controls.Add(Me)
            DockTo(panel.DockStyle)
        End Sub
        Public Sub DockTo(panel As DockPanel, index As Integer)
            DockTo(panel)
        End Sub
        ''' <summary>
        ''' No tab container is made in this stub. The panel just docks to the same side as the
        ''' target, whereas DevExpress groups the two as tabs.
        ''' </summary>
        Public Sub DockAsTab(panel As DockPanel)
            DockTo(panel)
        End Sub
        ''' <summary>
        ''' This stub creates no floating window. Float maps to DockStyle.None, so the panel stays
        ''' undocked in its parent.
        ''' </summary>
        Public Sub MakeFloat()
            DockTo(DockingStyle.Float)
        End Sub
        Public Sub Restore()
            Visibility = DockVisibility.Visible
        End Sub
        ' An auto-hidden panel folds back to its strip (here it is one already); any other is hidden.
        Public Sub HideImmediately()
            If _visibility = DockVisibility.AutoHide Then Return
            Visibility = DockVisibility.Hidden
        End Sub
        Public Shadows Sub Show()
            Visibility = DockVisibility.Visible
        End Sub
        Public Shadows Sub Hide()
            Visibility = DockVisibility.Hidden
        End Sub
        Public Sub Close()
            Dim e As New DockPanelCancelEventArgs(Me)
            RaiseEvent ClosingPanel(Me, e)
            If e.Cancel Then Return
            Visibility = DockVisibility.Hidden
            RaiseEvent ClosedPanel(Me, New DockPanelEventArgs(Me))
        End Sub
        Friend Sub RaiseCustomButtonClick(b As DevExpress.XtraBars.Docking2010.IButton)
            RaiseEvent CustomButtonClick(Me, New DevExpress.XtraBars.Docking2010.ButtonEventArgs(b))
        End Sub
    End Class

    Public Class DockPanelCollection
        Inherits System.Collections.ObjectModel.Collection(Of DockPanel)
        Default Public Overloads ReadOnly Property Item(name As String) As DockPanel
            Get
                Return Me.FirstOrDefault(Function(p) p.Name = name OrElse p.Text = name)
            End Get
        End Property
        Public Sub AddRange(panels As DockPanel())
            For Each p In panels : Add(p) : Next
        End Sub
    End Class

    ''' Keeps the dock panels of a form and adds new ones to it.
    Public Class DockManager
        Inherits Component
        Implements ISupportInitialize
        Private _form As ContainerControl
        Public Event ClosingPanel As EventHandler(Of DockPanelCancelEventArgs)
        Public Event ClosedPanel As EventHandler(Of DockPanelEventArgs)
        Public Event ActivePanelChanged As EventHandler
        Public Event VisibilityChanged As EventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property Panels As New DockPanelCollection()
        Public ReadOnly Property RootPanels As New DockPanelCollection()
        Public ReadOnly Property HiddenPanels As New DockPanelCollection()
        Public ReadOnly Property DockingOptions As New DockingOptions()
        Public ReadOnly Property TopZIndexControls As New System.Collections.Specialized.StringCollection()
        Public Property MenuManager As DevExpress.Utils.Menu.IDXMenuManager
        Public Property Controller As BarAndDockingController
        Public Property ActivePanel As DockPanel
        Public Property DockMode As Integer
        Public Property Images As Object
        Public Property AutoHideSpeed As Integer
        Public Property ImageStream As Object
        Public Property Form As ContainerControl
            Get
                Return _form
            End Get
            Set(value As ContainerControl)
                _form = value
            End Set
        End Property
        Public Function AddPanel(style As DockingStyle) As DockPanel
            Dim p As New DockPanel() With {.DockManager = Me}
            p.DockTo(style)
            Panels.Add(p) : RootPanels.Add(p)
            _form?.Controls.Add(p)
            Return p
        End Function
        Public Function AddPanel(style As DockingStyle, text As String) As DockPanel
            Dim p = AddPanel(style)
            p.Text = text
            Return p
        End Function
        Public Property AutoHiddenPanelShowMode As AutoHiddenPanelShowMode
        ''' Adds a panel docked by style and moves the control into its container, filling it.
        Public Function AddPanel(control As Control, style As DockingStyle, text As String) As DockPanel
            Dim p = AddPanel(style, text)
            control.Dock = System.Windows.Forms.DockStyle.Fill
            p.ControlContainer.Controls.Add(control)
            Return p
        End Function
        Public Sub RemovePanel(panel As DockPanel)
            Panels.Remove(panel) : RootPanels.Remove(panel)
            panel.Parent?.Controls.Remove(panel)
        End Sub
        ''' <summary>
        ''' BeginUpdate and EndUpdate are empty in this stub, whereas DevExpress uses them to batch
        ''' layout changes.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        ''' <summary>
        ''' This stub neither writes nor reads anything, whereas DevExpress saves and restores the
        ''' dock layout as XML. A restore leaves the panels as they are.
        ''' </summary>
        Public Sub SaveLayoutToXml(path As String)
        End Sub
        Public Sub RestoreLayoutFromXml(path As String)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Docking.Helpers

    Public Enum HidePanelsImmediatelyMode
        [Default]
        Always
        OnDeactivate
        Never
    End Enum

End Namespace
