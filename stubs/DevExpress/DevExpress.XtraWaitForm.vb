' Stands in for DevExpress DevExpress.XtraWaitForm: a wait form and progress panel showing caption and description.

Namespace DevExpress.XtraWaitForm

    ''' A wait indicator: caption above description.
    Public Class ProgressPanel
        Inherits Panel
        Private ReadOnly _caption As New Label() With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 20, .Font = New Font(Control.DefaultFont, FontStyle.Bold), .Text = "Please Wait"}
        Private ReadOnly _description As New Label() With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 20, .Text = "Loading ..."}
        Public Sub New()
            Controls.Add(_description)
            Controls.Add(_caption)
        End Sub
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property AppearanceCaption As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property AppearanceDescription As New DevExpress.Utils.AppearanceObject()
        Public Property AutoHeight As Boolean
        Public Property ImageHorzOffset As Integer
        Public Property AnimationToTextDistance As Integer
        Public Property WaitAnimationType As Integer
        ''' <summary>
        ''' ShowCaption and ShowDescription are ignored in this stub, unlike DevExpress, where
        ''' setting either to False hides that text; here both labels stay shown.
        ''' </summary>
        Public Property ShowCaption As Boolean = True
        Public Property ShowDescription As Boolean = True
        Public Property Caption As String
            Get
                Return _caption.Text
            End Get
            Set(value As String)
                _caption.Text = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return _description.Text
            End Get
            Set(value As String)
                _description.Text = value
            End Set
        End Property
    End Class

    Public Class WaitForm
        Inherits DevExpress.XtraEditors.XtraForm
        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = False
        End Sub
        ''' The first progress panel on the form, which shows caption and description.
        Private Function Panel() As ProgressPanel
            Dim walk As Func(Of Control, ProgressPanel) = Function(c)
                                                              For Each x As Control In c.Controls
                                                                  If TypeOf x Is ProgressPanel Then Return DirectCast(x, ProgressPanel)
                                                                  Dim r = walk(x)
                                                                  If r IsNot Nothing Then Return r
                                                              Next
                                                              Return Nothing
                                                          End Function
            Return walk(Me)
        End Function
        Public Overridable Sub SetCaption(caption As String)
            Dim p = Panel()
            If p IsNot Nothing Then p.Caption = caption Else Text = caption
        End Sub
        Public Overridable Sub SetDescription(description As String)
            Dim p = Panel()
            If p IsNot Nothing Then p.Description = description
        End Sub
        Public Overridable Sub ProcessCommand(cmd As [Enum], arg As Object)
        End Sub
    End Class

    Public Class DemoWaitForm
        Inherits WaitForm
        Public Sub New()
            Dim p As New ProgressPanel() With {.Dock = DockStyle.Fill}
            Controls.Add(p)
            ClientSize = New Size(260, 60)
        End Sub
    End Class

End Namespace
