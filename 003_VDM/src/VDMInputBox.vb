' Asks for a single line of text. The caller sets InputQuestion, an optional InputValue to
' prefill, and InputType, which becomes the title. After the dialog closes, the caller reads
' Canceled and InputValue. Canceled is reset to True on every load, so closing the window any way
' other than OK counts as a cancel.
Option Compare Text

Public Class VDMInputBox


    Public InputQuestion As String = ""
    Public InputValue As String = ""
    Public InputType As String = ""
    Public Canceled As Boolean



    Private Sub VDMInputBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim productname As String = Application.ProductName
        Select Case productname
            Case "Elreria Reports™"
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        Me.Canceled = True
        lblInputQuestion.Text = InputQuestion

        If InputValue <> "" Then
            txtInput.Text = InputValue
        End If

        Me.Text = Me.InputType

        Me.AcceptButton = Me.btnOK

        lblInputQuestion.Appearance.FontSizeDelta = 0
        lblInputQuestion.Appearance.FontSizeDelta = GlobalVars.GetFontSizeDelta(CDbl(GlobalVars.heightscale), False)

        ' Form height follows the label after font scaling. For example, with no enlargement and a
        ' label 13 pixels high, the height is exactly 125.
        If GlobalVars.GetFontSizeDelta(CDbl(GlobalVars.heightscale), False) > 0 Then
            Me.Height = 125 + (lblInputQuestion.Height + btnCancel.Location.Y + btnCancel.Height)
        Else
            Me.Height = 125 + (lblInputQuestion.Height - 13)
        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' InputValue is overwritten only when the user confirms with OK.
        Me.InputValue = txtInput.Text
        Me.Canceled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Canceled = True
        Me.Close()
    End Sub

    Private Sub VDMInputBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' Focus is set in Shown so that typing goes straight into the box once the form is
        ' visible.
        txtInput.Focus()

    End Sub
End Class
