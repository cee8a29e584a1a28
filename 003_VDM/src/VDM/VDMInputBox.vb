' Prompts for one text value: the caller sets InputQuestion, InputValue and InputType before
' showing the form, then reads InputValue and Canceled after it closes. Load defaults Canceled to
' True, so closing other than by OK reports a cancel.
Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Public Class VDMInputBox

    Public InputQuestion As String = ""
    Public InputValue As String = ""
    Public InputType As String = ""
    Public Canceled As Boolean

    Private Sub frmInputOKButton_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Option Compare Text makes this product-name match case-insensitive.
        Select Case Application.ProductName
            Case "FinVerse Intelligent"
                Me.Icon = My.Resources.finvi_blue_white_Y37_icon
            Case "VDM Desktop Solution"
                Me.Icon = My.Resources.VDMv7
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select

        Canceled = True
        lblInputQuestion.Text = InputQuestion
        If InputValue <> "" Then txtInput.Text = InputValue
        Me.Text = InputType

        Me.AcceptButton = btnOK

        ' Grows the form by the label's height beyond one 13-pixel line, so a 39-pixel label gives
        ' 125 + 26 = 151.
        Me.Height = 125 + (lblInputQuestion.Height - 13 * 1)

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        ' Only OK copies the text back, and Cancel leaves InputValue as the caller set it.
        InputValue = txtInput.Text
        Canceled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Canceled = True
        Me.Close()
    End Sub

    Private Sub frmInputOKButton_Shown(ByVal sender As Object, e As EventArgs) Handles Me.Shown
        Me.txtInput.Focus()
    End Sub

End Class
End Namespace
