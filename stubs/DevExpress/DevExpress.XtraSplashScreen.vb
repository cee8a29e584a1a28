' Stands in for DevExpress DevExpress.XtraSplashScreen: splash, wait and overlay forms shown as plain windows.
Imports System.ComponentModel

Namespace DevExpress.XtraSplashScreen

    Public Interface IOverlaySplashScreenHandle
        Inherits IDisposable
        Sub Close()
    End Interface

    Public Class OverlayWindowOptions
        Public Property FadeIn As Boolean
        Public Property FadeOut As Boolean
        Public Property BackColor As Color
        Public Property Opacity As Double = 0.5
        Public Property Image As Image
        Public Property AnimationType As Integer
        Public Property DisableInput As DevExpress.Utils.DefaultBoolean
    End Class

    ''' A busy mark over a control: a label placed on top of it until closed.
    Friend Class OverlayHandle
        Implements IOverlaySplashScreenHandle
        Private ReadOnly _label As Label
        Friend Sub New(owner As Control)
            If owner Is Nothing OrElse owner.IsDisposed Then Return
            _label = New Label() With {.Text = "Loading...", .AutoSize = True, .BackColor = SystemColors.Info, .BorderStyle = BorderStyle.FixedSingle}
            owner.Controls.Add(_label)
            _label.Location = New Point(Math.Max(0, (owner.ClientSize.Width - _label.PreferredWidth) \ 2), Math.Max(0, (owner.ClientSize.Height - _label.PreferredHeight) \ 2))
            _label.BringToFront()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
        Public Sub Close() Implements IOverlaySplashScreenHandle.Close
            If _label Is Nothing OrElse _label.IsDisposed Then Return
            If _label.InvokeRequired Then
                _label.BeginInvoke(New Action(AddressOf Close))
            Else
                _label.Parent?.Controls.Remove(_label)
                _label.Dispose()
            End If
        End Sub
    End Class

    Public Enum SplashFormStartPosition
        [Default]
        Manual
    End Enum


    ''' Shows wait and splash forms; the caption and description are kept and shown on the wait form.
    Public Class SplashScreenManager
        Inherits Component
        Private Shared _default As SplashScreenManager
        Private _form As Form
        Private ReadOnly _formType As Type
        Private ReadOnly _parent As Form
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Sub New(parentForm As Form, splashFormType As Type, useFadeIn As Boolean, useFadeOut As Boolean)
            _parent = parentForm : _formType = splashFormType
        End Sub
        Public Sub New(parentForm As Form, splashFormType As Type, useFadeIn As Boolean, useFadeOut As Boolean, throwExceptionIfAlreadyOpened As Boolean)
            Me.New(parentForm, splashFormType, useFadeIn, useFadeOut)
        End Sub
        Public Property ClosingDelay As Integer
        Public Property ActiveSplashFormTypeInfo As Object
        Public Property SplashFormStartPosition As SplashFormStartPosition
        Public Property SplashFormLocation As Point
        Public ReadOnly Property IsSplashFormVisible As Boolean
            Get
                Return _form IsNot Nothing AndAlso Not _form.IsDisposed AndAlso _form.Visible
            End Get
        End Property
        Public Shared Property [Default] As SplashScreenManager
            Get
                Return _default
            End Get
            Set(value As SplashScreenManager)
                _default = value
            End Set
        End Property
        Public Shared Function ShowOverlayForm(owner As Control) As IOverlaySplashScreenHandle
            Return New OverlayHandle(owner)
        End Function
        ''' <summary>
        ''' The options argument is ignored in this stub, so fade, color, opacity and image settings
        ''' have no effect, unlike DevExpress, which applies them to the overlay.
        ''' </summary>
        Public Shared Function ShowOverlayForm(owner As Control, options As OverlayWindowOptions) As IOverlaySplashScreenHandle
            Return New OverlayHandle(owner)
        End Function
        Public Shared Sub CloseOverlayForm(handle As IOverlaySplashScreenHandle)
            handle?.Close()
        End Sub
        Private Function CreateForm() As Form
            Dim f As Form = Nothing
            If _formType IsNot Nothing Then f = TryCast(Activator.CreateInstance(_formType), Form)
            If f Is Nothing Then f = New DevExpress.XtraWaitForm.DemoWaitForm()
            ' The form is always centered on screen in this stub, so SplashFormStartPosition and
            ' SplashFormLocation are ignored, unlike DevExpress, which can place it at a manual
            ' location.
            f.StartPosition = FormStartPosition.CenterScreen
            f.ShowInTaskbar = False
            f.TopMost = True
            Return f
        End Function
        ''' <summary>
        ''' The form is shown on the calling thread in this stub, unlike DevExpress, which runs
        ''' splash and wait forms on a separate thread.
        ''' </summary>
        Public Sub ShowWaitForm()
            If IsSplashFormVisible Then Return
            _form = CreateForm()
            _form.Show()
            _form.Refresh()
        End Sub
        Public Sub CloseWaitForm()
            If _form Is Nothing Then Return
            If _form.InvokeRequired Then
                _form.Invoke(New Action(AddressOf CloseWaitForm))
                Return
            End If
            _form.Close() : _form.Dispose() : _form = Nothing
        End Sub
        Public Sub SetWaitFormCaption(caption As String)
            Dim w = TryCast(_form, DevExpress.XtraWaitForm.WaitForm)
            If w IsNot Nothing Then w.SetCaption(caption)
        End Sub
        Public Sub SetWaitFormDescription(description As String)
            Dim w = TryCast(_form, DevExpress.XtraWaitForm.WaitForm)
            If w IsNot Nothing Then w.SetDescription(description)
        End Sub
        Public Sub SendCommand(cmd As [Enum], arg As Object)
            Dim w = TryCast(_form, DevExpress.XtraWaitForm.WaitForm)
            If w IsNot Nothing Then w.ProcessCommand(cmd, arg)
            Dim s = TryCast(_form, SplashScreen)
            If s IsNot Nothing Then s.ProcessCommand(cmd, arg)
        End Sub
        Public Shared Sub ShowForm(formType As Type)
            _default = New SplashScreenManager(Nothing, formType, False, False)
            _default.ShowWaitForm()
        End Sub
        Public Shared Sub ShowForm(parent As Form, formType As Type)
            ShowForm(formType)
        End Sub
        Public Shared Sub ShowForm(parent As Form, formType As Type, useFadeIn As Boolean, useFadeOut As Boolean)
            ShowForm(formType)
        End Sub
        ''' <summary>
        ''' The parent, fade and throwIfOpen arguments are ignored in this stub, unlike DevExpress,
        ''' which can throw when a form is already open.
        ''' </summary>
        Public Shared Sub ShowForm(parent As Form, formType As Type, useFadeIn As Boolean, useFadeOut As Boolean, throwIfOpen As Boolean)
            ShowForm(formType)
        End Sub
        Public Shared Sub CloseForm()
            _default?.CloseWaitForm()
        End Sub
        Public Shared Sub CloseForm(throwIfNotOpen As Boolean)
            CloseForm()
        End Sub
        Public Shared Sub ShowDefaultWaitForm()
            ShowForm(GetType(DevExpress.XtraWaitForm.DemoWaitForm))
        End Sub
        Public Shared Sub ShowDefaultWaitForm(caption As String, description As String)
            ShowDefaultWaitForm()
            _default.SetWaitFormCaption(caption) : _default.SetWaitFormDescription(description)
        End Sub
    End Class

    Public Class SplashScreen
        Inherits DevExpress.XtraEditors.XtraForm
        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterScreen
        End Sub
        Public Overridable Sub ProcessCommand(cmd As [Enum], arg As Object)
        End Sub
        ''' <summary>The look and feel the splash screen is painted with; a derived screen may give its own.</summary>
        Protected Overridable ReadOnly Property TargetLookAndFeel As DevExpress.LookAndFeel.UserLookAndFeel
            Get
                Return DevExpress.LookAndFeel.UserLookAndFeel.Default
            End Get
        End Property
    End Class


End Namespace
