' Stands in for DevExpress DevExpress.XtraTab: tab control and pages on the Windows Forms TabControl.
Imports System.ComponentModel

Namespace DevExpress.XtraTab

    Public Enum TabHeaderLocation
        Top
        Bottom
        Left
        Right
    End Enum

    Public Enum ClosePageButtonShowMode
        [Default]
        InActiveTabPageHeader
        InAllTabPageHeaders
        InActiveTabPageAndTabControlHeader
        InTabControlHeader
    End Enum

    Public Class TabPageChangedEventArgs
        Inherits EventArgs
        Public Sub New(prevPage As XtraTabPage, page As XtraTabPage)
            Me.PrevPage = prevPage : Me.Page = page
        End Sub
        Public ReadOnly Property Page As XtraTabPage
        Public ReadOnly Property PrevPage As XtraTabPage
    End Class

    Public Delegate Sub TabPageChangedEventHandler(sender As Object, e As TabPageChangedEventArgs)

    Public Class TabPageChangingEventArgs
        Inherits CancelEventArgs
        Public Sub New(prevPage As XtraTabPage, page As XtraTabPage)
            Me.PrevPage = prevPage : Me.Page = page
        End Sub
        Public ReadOnly Property Page As XtraTabPage
        Public ReadOnly Property PrevPage As XtraTabPage
    End Class

    Public Delegate Sub TabPageChangingEventHandler(sender As Object, e As TabPageChangingEventArgs)

    Public Class XtraTabPage
        Inherits TabPage
        Private _visible As Boolean = True
        Friend HiddenFrom As XtraTabControl
        Friend HiddenIndex As Integer
        Public Sub New()
        End Sub
        Public Sub New(text As String)
            MyBase.New(text)
        End Sub
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public Property Tooltip As String
        Public Property ShowCloseButton As DevExpress.Utils.DefaultBoolean
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public Property TabPageWidth As Integer
        Public Property PageEnabled As Boolean
            Get
                Return Enabled
            End Get
            Set(value As Boolean)
                Enabled = value
            End Set
        End Property
        Public ReadOnly Property TabControl As XtraTabControl
            Get
                Return If(TryCast(Parent, XtraTabControl), HiddenFrom)
            End Get
        End Property
        ''' Hiding a page takes it out of its tab control; showing puts it back where it was.
        Public Property PageVisible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Return
                _visible = value
                ' In this stub a hidden page is taken out of TabPages, so indexes and counts
                ' shift, unlike DevExpress, where a hidden page stays in the TabPages collection
                ' and only its header is hidden.
                If Not value Then
                    Dim tc = TryCast(Parent, XtraTabControl)
                    If tc IsNot Nothing Then
                        HiddenFrom = tc : HiddenIndex = tc.TabPages.IndexOf(Me)
                        tc.TabPages.Remove(Me)
                    End If
                ElseIf HiddenFrom IsNot Nothing Then
                    HiddenFrom.TabPages.Insert(Math.Min(HiddenIndex, HiddenFrom.TabPages.Count), Me)
                    HiddenFrom = Nothing
                End If
            End Set
        End Property
    End Class

    Public Class XtraTabHitInfo
        Public Property Page As XtraTabPage
        Public Property HitTest As Integer
        Public Property HitPoint As Point
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Page IsNot Nothing
            End Get
        End Property
    End Class

    Public Class XtraTabControl
        Inherits TabControl
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private _prev As XtraTabPage
        Public Event SelectedPageChanged As TabPageChangedEventHandler
        Public Event SelectedPageChanging As TabPageChangingEventHandler
        ''' <summary>
        ''' Never raised in this stub, and ClosePageButtonShowMode draws no buttons, unlike
        ''' DevExpress, which raises it when a page close button is clicked.
        ''' </summary>
        Public Event CloseButtonClick As EventHandler
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Public ReadOnly Property AppearancePage As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public Property ClosePageButtonShowMode As ClosePageButtonShowMode
        Public Property ShowTabHeader As DevExpress.Utils.DefaultBoolean
        Public Property BorderStyle As Integer
        Public Property BorderStylePage As Integer
        Public Property HeaderAutoFill As DevExpress.Utils.DefaultBoolean
        Public Property HeaderOrientation As Integer
        Public Property PageImagePosition As Integer
        Public Property TabPageWidth As Integer
        Public Property Images As Object
        Public Property HeaderLocation As TabHeaderLocation
            Get
                Return CType(Alignment, TabHeaderLocation)
            End Get
            Set(value As TabHeaderLocation)
                Alignment = CType(value, TabAlignment)
            End Set
        End Property
        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                If value IsNot Nothing Then SelectedTab = value
            End Set
        End Property
        Public Property SelectedTabPageIndex As Integer
            Get
                Return SelectedIndex
            End Get
            Set(value As Integer)
                SelectedIndex = value
            End Set
        End Property
        Protected Overrides Sub OnSelecting(e As TabControlCancelEventArgs)
            MyBase.OnSelecting(e)
            Dim ce As New TabPageChangingEventArgs(_prev, TryCast(e.TabPage, XtraTabPage))
            RaiseEvent SelectedPageChanging(Me, ce)
            If ce.Cancel Then e.Cancel = True
        End Sub
        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            Dim cur = SelectedTabPage
            RaiseEvent SelectedPageChanged(Me, New TabPageChangedEventArgs(_prev, cur))
            _prev = cur
        End Sub
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If _prev Is Nothing Then _prev = SelectedTabPage
        End Sub
        Public Function CalcHitInfo(p As Point) As XtraTabHitInfo
            Dim h As New XtraTabHitInfo() With {.HitPoint = p}
            For i = 0 To TabPages.Count - 1
                If GetTabRect(i).Contains(p) Then h.Page = TryCast(TabPages(i), XtraTabPage)
            Next
            Return h
        End Function
        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub
        Public Sub EndUpdate()
            ResumeLayout()
        End Sub
        ''' <summary>
        ''' This stub sets a hidden page visible again, unlike DevExpress, which scrolls the tab
        ''' headers so the page's header comes into view.
        ''' </summary>
        Public Sub MakePageVisible(page As XtraTabPage)
            If page IsNot Nothing Then page.PageVisible = True
        End Sub
    End Class

End Namespace
