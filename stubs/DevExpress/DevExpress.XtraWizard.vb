' Stands in for DevExpress DevExpress.XtraWizard: a wizard that shows one page at a time with Back, Next, Finish and Cancel buttons.
Imports System.ComponentModel

Namespace DevExpress.XtraWizard

    Public Enum Direction
        Forward
        Backward
    End Enum

    Public Enum WizardStyle
        Wizard97
        WizardAero
    End Enum

    Public Class WizardPageChangingEventArgs
        Inherits CancelEventArgs
        Public Sub New(prevPage As BaseWizardPage, page As BaseWizardPage, direction As Direction)
            Me.PrevPage = prevPage : Me.Page = page : Me.Direction = direction
        End Sub
        Public ReadOnly Property PrevPage As BaseWizardPage
        Public Property Page As BaseWizardPage
        Public ReadOnly Property Direction As Direction
    End Class

    Public Delegate Sub WizardPageChangingEventHandler(sender As Object, e As WizardPageChangingEventArgs)

    Public Class WizardPageChangedEventArgs
        Inherits EventArgs
        Public Sub New(prevPage As BaseWizardPage, page As BaseWizardPage, direction As Direction)
            Me.PrevPage = prevPage : Me.Page = page : Me.Direction = direction
        End Sub
        Public ReadOnly Property PrevPage As BaseWizardPage
        Public ReadOnly Property Page As BaseWizardPage
        Public ReadOnly Property Direction As Direction
    End Class

    Public Delegate Sub WizardPageChangedEventHandler(sender As Object, e As WizardPageChangedEventArgs)

    Public Class WizardCommandButtonClickEventArgs
        Inherits EventArgs
        Public Sub New(page As BaseWizardPage)
            Me.Page = page
        End Sub
        Public ReadOnly Property Page As BaseWizardPage
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub WizardCommandButtonClickEventHandler(sender As Object, e As WizardCommandButtonClickEventArgs)

    Public Class BaseWizardPage
        Inherits Panel
        Private _allowBack As Boolean = True
        Private _allowNext As Boolean = True
        Private _allowCancel As Boolean = True
        Private _allowFinish As Boolean = True
        Public Event PageInit As EventHandler
        Public Event PageValidating As EventHandler(Of WizardPageValidatingEventArgs)
        ''' <summary>
        ''' Never raised in this stub, unlike DevExpress, which raises PageCommit when Next leaves a
        ''' page that has passed validation and PageRollback when Back is clicked.
        ''' </summary>
        Public Event PageCommit As EventHandler
        Public Event PageRollback As EventHandler
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
                Wizard?.UpdateButtons()
            End Set
        End Property
        Friend ReadOnly Property Wizard As WizardControl
            Get
                Return TryCast(Parent, WizardControl)
            End Get
        End Property
        Public Property AllowBack As Boolean
            Get
                Return _allowBack
            End Get
            Set(value As Boolean)
                _allowBack = value : Wizard?.UpdateButtons()
            End Set
        End Property
        Public Property AllowNext As Boolean
            Get
                Return _allowNext
            End Get
            Set(value As Boolean)
                _allowNext = value : Wizard?.UpdateButtons()
            End Set
        End Property
        Public Property AllowCancel As Boolean
            Get
                Return _allowCancel
            End Get
            Set(value As Boolean)
                _allowCancel = value : Wizard?.UpdateButtons()
            End Set
        End Property
        Public Property AllowFinish As Boolean
            Get
                Return _allowFinish
            End Get
            Set(value As Boolean)
                _allowFinish = value : Wizard?.UpdateButtons()
            End Set
        End Property
        Public Property AutoScaleMode As AutoScaleMode
        Private _visible As Boolean = True
        ''' Whether the page takes part in the wizard: Next and Back pass over a hidden page. Only the selected page is shown.
        Public Shadows Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Wizard?.UpdateButtons()
            End Set
        End Property
        Friend Sub ShowPage(shown As Boolean)
            MyBase.Visible = shown
        End Sub
        Friend Sub RaisePageInit()
            RaiseEvent PageInit(Me, EventArgs.Empty)
        End Sub
        Friend Function RaisePageValidating(direction As Direction) As Boolean
            Dim e As New WizardPageValidatingEventArgs(direction)
            RaiseEvent PageValidating(Me, e)
            Return e.Valid
        End Function
    End Class

    Public Class WizardPageValidatingEventArgs
        Inherits EventArgs
        Public Sub New(direction As Direction)
            Me.Direction = direction
        End Sub
        Public ReadOnly Property Direction As Direction
        Public Property Valid As Boolean = True
        Public Property ErrorText As String
    End Class

    Public Class WizardPage
        Inherits BaseWizardPage
        Public Property DescriptionText As String = ""
    End Class

    Public Class WelcomeWizardPage
        Inherits BaseWizardPage
        ''' <summary>
        ''' Stored only: this stub draws none of the welcome page's texts, while DevExpress shows
        ''' them on the page.
        ''' </summary>
        Public Property IntroductionText As String = ""
        Public Property ProceedText As String = ""
    End Class

    Public Class CompletionWizardPage
        Inherits BaseWizardPage
        ''' <summary>
        ''' Stored only: this stub draws none of the completion page's texts, while DevExpress shows
        ''' them on the page.
        ''' </summary>
        Public Property FinishText As String = ""
        Public Property ProceedText As String = ""
    End Class

    Public Class WizardPageCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseWizardPage)
        Private ReadOnly _owner As WizardControl
        Friend Sub New(owner As WizardControl)
            _owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BaseWizardPage)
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
        Public Sub AddRange(pages As BaseWizardPage())
            For Each p In pages : Add(p) : Next
        End Sub
    End Class

    ''' The wizard: the selected page fills the control above a row of command buttons.
    Public Class WizardControl
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private ReadOnly _buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        Private ReadOnly _cancel As New Button() With {.Text = "Cancel"}
        Private ReadOnly _next As New Button() With {.Text = "&Next >"}
        Private ReadOnly _back As New Button() With {.Text = "< &Back"}
        Private ReadOnly _title As New Label() With {.Dock = DockStyle.Top, .Height = 28, .Font = New Font(Control.DefaultFont, FontStyle.Bold)}
        Private _selected As BaseWizardPage
        Public Event SelectedPageChanging As WizardPageChangingEventHandler
        Public Event SelectedPageChanged As WizardPageChangedEventHandler
        Public Event NextClick As WizardCommandButtonClickEventHandler
        Public Event PrevClick As WizardCommandButtonClickEventHandler
        Public Event FinishClick As CancelEventHandler
        Public Event CancelClick As CancelEventHandler
        Public Event HelpClick As WizardCommandButtonClickEventHandler
        ''' <summary>
        ''' Never raised in this stub, unlike DevExpress, which raises it so handlers can change the
        ''' command buttons.
        ''' </summary>
        Public Event CustomizeCommandButtons As EventHandler
        Public Sub New()
            Pages = New WizardPageCollection(Me)
            _buttons.Controls.AddRange(New Control() {_cancel, _next, _back})
            Controls.Add(_title)
            Controls.Add(_buttons)
            Dock = DockStyle.Fill
            AddHandler _next.Click, Sub() If IsLastPage() Then ClickFinish() Else ClickNext()
            AddHandler _back.Click, Sub() ClickPrev()
            AddHandler _cancel.Click, Sub() ClickCancel()
        End Sub
        Public ReadOnly Property Pages As WizardPageCollection
        Public ReadOnly Property Appearance As New WizardAppearanceCollection()
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        ''' <summary>
        ''' Stored only: every style looks alike here, while DevExpress lays out Wizard97 and Aero
        ''' wizards differently.
        ''' </summary>
        Public Property WizardStyle As WizardStyle
        Public Property UseAcceptButton As Boolean = True
        Public Property UseCancelButton As Boolean = True
        Public Property UseNextButton As Boolean = True
        ''' <summary>
        ''' Neither image is drawn in this stub, unlike DevExpress, which paints them in the wizard.
        ''' </summary>
        Public Property Image As Image
        Public Property HeaderImage As Image
        Public Property AllowPagePadding As Boolean
        ''' <summary>
        ''' Stored only: pages switch at once here, while DevExpress animates the change when this
        ''' is true.
        ''' </summary>
        Public Property AllowTransitionAnimation As Boolean
        Public Property AllowAutoScaling As DevExpress.Utils.DefaultBoolean
        ''' <summary>
        ''' There is no Help button in this stub, so setting this shows nothing and HelpClick is
        ''' never raised; DevExpress shows a Help button when this is true.
        ''' </summary>
        Public Property ShowHelpButton As Boolean
        ''' <summary>
        ''' A caption set here lasts only until the next UpdateButtons, which writes FinishText or
        ''' "&amp;Next &gt;" back to the button; in DevExpress the caption set here stays.
        ''' </summary>
        Public Property NextText As String
            Get
                Return _next.Text
            End Get
            Set(value As String)
                _next.Text = value
            End Set
        End Property
        Public Property PreviousText As String
            Get
                Return _back.Text
            End Get
            Set(value As String)
                _back.Text = value
            End Set
        End Property
        Public Property CancelText As String
            Get
                Return _cancel.Text
            End Get
            Set(value As String)
                _cancel.Text = value
            End Set
        End Property
        Public Property FinishText As String = "&Finish"
        Public Property SelectedPage As BaseWizardPage
            Get
                Return If(_selected, Pages.FirstOrDefault())
            End Get
            Set(value As BaseWizardPage)
                GoTo_(value, If(Pages.IndexOf(value) >= SelectedPageIndex, Direction.Forward, Direction.Backward))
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
        Private Function IsLastPage() As Boolean
            Return NextShown(SelectedPageIndex, 1) < 0 OrElse TypeOf SelectedPage Is CompletionWizardPage
        End Function
        ''' The index of the next page that takes part (Visible) from i in the direction step, or -1.
        Private Function NextShown(i As Integer, [step] As Integer) As Integer
            Do
                i += [step]
                If i < 0 OrElse i >= Pages.Count Then Return -1
            Loop Until Pages(i).Visible
            Return i
        End Function
        Private Sub GoTo_(page As BaseWizardPage, direction As Direction)
            If page Is Nothing OrElse page Is SelectedPage Then Return
            Dim prev = SelectedPage
            Dim e As New WizardPageChangingEventArgs(prev, page, direction)
            RaiseEvent SelectedPageChanging(Me, e)
            If e.Cancel OrElse e.Page Is Nothing Then Return
            _selected = e.Page
            ShowSelected()
            _selected.RaisePageInit()
            RaiseEvent SelectedPageChanged(Me, New WizardPageChangedEventArgs(prev, _selected, direction))
        End Sub
        Friend Sub ShowSelected()
            Dim sel = SelectedPage
            For Each p In Pages
                p.Dock = DockStyle.Fill
                p.ShowPage(p Is sel)
            Next
            sel?.BringToFront()
            UpdateButtons()
        End Sub
        Friend Sub UpdateButtons()
            Dim sel = SelectedPage
            If sel Is Nothing Then Return
            Dim wp = TryCast(sel, WizardPage)
            _title.Text = sel.Text & If(wp IsNot Nothing AndAlso wp.DescriptionText <> "", " - " & wp.DescriptionText, "")
            _back.Enabled = sel.AllowBack AndAlso SelectedPageIndex > 0
            _next.Text = If(IsLastPage(), FinishText, "&Next >")
            _next.Enabled = If(IsLastPage(), sel.AllowFinish, sel.AllowNext)
            _cancel.Enabled = sel.AllowCancel
        End Sub
        Public Sub ClickNext()
            Dim e As New WizardCommandButtonClickEventArgs(SelectedPage)
            RaiseEvent NextClick(Me, e)
            If e.Handled OrElse Not SelectedPage.RaisePageValidating(Direction.Forward) Then Return
            Dim i = NextShown(SelectedPageIndex, 1)
            If i >= 0 Then GoTo_(Pages(i), Direction.Forward)
        End Sub
        Public Sub ClickPrev()
            Dim e As New WizardCommandButtonClickEventArgs(SelectedPage)
            RaiseEvent PrevClick(Me, e)
            If e.Handled Then Return
            Dim i = NextShown(SelectedPageIndex, -1)
            If i >= 0 Then GoTo_(Pages(i), Direction.Backward)
        End Sub
        Public Sub ClickFinish()
            Dim e As New CancelEventArgs()
            RaiseEvent FinishClick(Me, e)
            If Not e.Cancel Then CloseForm(DialogResult.OK)
        End Sub
        Public Sub ClickCancel()
            Dim e As New CancelEventArgs()
            RaiseEvent CancelClick(Me, e)
            If Not e.Cancel Then CloseForm(DialogResult.Cancel)
        End Sub
        ''' Finish and Cancel close the form that holds the wizard, as a modal dialog's result.
        Private Sub CloseForm(result As DialogResult)
            Dim f = FindForm()
            If f Is Nothing Then Return
            f.DialogResult = result
            If Not f.Modal Then f.Close()
        End Sub
        Public Function GetPageByName(name As String) As BaseWizardPage
            Return Pages.FirstOrDefault(Function(p) p.Name = name)
        End Function
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            Dim p = TryCast(e.Control, BaseWizardPage)
            If p IsNot Nothing Then p.ShowPage(p Is SelectedPage) : p.Dock = DockStyle.Fill : p.BringToFront()
        End Sub
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ShowSelected()
            Dim f = FindForm()
            If f IsNot Nothing AndAlso UseAcceptButton AndAlso f.AcceptButton Is Nothing Then f.AcceptButton = _next
        End Sub
    End Class

    Public Class WizardAppearanceCollection
        Public ReadOnly Property Page As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property PageTitle As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property AeroWizardTitle As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ExteriorPage As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ExteriorPageTitle As New DevExpress.Utils.AppearanceObject()
    End Class

End Namespace
