' A DevExpress wait form that forwards its caption and description to the progress panel it shows,
' and on load chooses its picture from the running application's product name.
Option Compare Text

Imports DevExpress.XtraWaitForm

Public Class WaitForm1

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.progressPanel1.AutoHeight = True

    End Sub

#Region "Overrides"

    Public Overrides Sub SetCaption(ByVal caption As String)
        MyBase.SetCaption(caption)
        Me.progressPanel1.Caption = caption
    End Sub

    Public Overrides Sub SetDescription(ByVal description As String)
        MyBase.SetDescription(description)
        Me.progressPanel1.Description = description
    End Sub

    Public Overrides Sub ProcessCommand(ByVal cmd As [Enum], ByVal arg As Object)
        MyBase.ProcessCommand(cmd, arg)
    End Sub

    Public Enum WaitFormCommand
        ' WaitForm1 commands.
        SomeCommandId
    End Enum

#End Region

    Private Sub WaitForm1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Option Compare Text makes these product-name matches ignore case; any other name gets
        ' the large logo, and the picture editor's size mode is left as it was.
        Select Case Application.ProductName
            Case "Ontario Reports™", "Analytics"
                Me.PictureEdit1.Image = AppResources.Zaldatro_Wait_Form
                Me.PictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Clip
            Case Else
                Me.PictureEdit1.Image = AppResources.norvavel_logo_large
        End Select

    End Sub
End Class
