' Records which of three buttons was clicked as "YES", "NO" or "CANCEL" in Response, then closes
' the form. Callers set YesNoType before showing the form, because Load copies it into the title,
' and they read Response afterwards.
Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Public Class VDMYesNoCancel
    ''' <summary>
    ''' Stays empty if the form is closed without a button, for example from the title bar.
    ''' </summary>
    Public Response As String = ""
    Public YesNoType As String = ""

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        Response = "NO"
        Me.Close()
    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        Response = "YES"
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response = "CANCEL"
        Me.Close()
    End Sub

    Private Sub VDMYesNoCancel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Under Option Compare Text these cases match regardless of case; "OMR" keeps the form's
        ' existing icon.
        Select Case Application.ProductName
            Case "OMR"
            Case "ESCAPE"
                Me.Icon = Global.My.Resources.Skins.VDM_Icons.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = Global.My.Resources.Skins.VDM_Icons.VDMv7
        End Select
        Me.Text = YesNoType
        btnYes.Select()
        ' Grows the form by however much the label is taller than 13*SC; with SC = 1 and a
        ' 39-pixel label, this gives 125 + 26 = 151.
        Me.Height = (125 * SC) + (LabelControl1.Height - (13 * SC))
    End Sub

End Class
End Namespace
