Option Compare Text

Public Class VDMYesNoMessageBox
    Public Response As String = ""
    Public YesNoType As String = ""
    ''' <summary>
    ''' Hides the form's own ShowDialog. Instead of showing this form, it shows an XtraMessageBox
    ''' with LabelControl1's text, using YesNoType as the caption, and the active form as owner.
    ''' </summary>
    Public Overloads Function ShowDialog() As DialogResult
        Return ShowDevExpressDialog(Form.ActiveForm)
    End Function

    Public Overloads Function ShowDialog(owner As IWin32Window) As DialogResult
        Return ShowDevExpressDialog(owner)
    End Function

    Private Function ShowDevExpressDialog(owner As IWin32Window) As DialogResult
        Response = String.Empty
        Dim dialogResult As DialogResult
        ' The form cannot own its own box. So passing Me, or having no active form, falls back to
        ' the ownerless overload.
        If owner IsNot Nothing AndAlso Not ReferenceEquals(owner, Me) Then
            dialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(owner, LabelControl1.Text, YesNoType, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Else
            dialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(LabelControl1.Text, YesNoType, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End If

        ' Any result other than Yes or No leaves Response empty, because it was cleared above.
        Select Case dialogResult
            Case DialogResult.Yes
                Response = "Yes"
            Case DialogResult.No
                Response = "No"
        End Select

        Return dialogResult
    End Function

    ''' <summary>
    ''' The button handlers only run when the form itself is displayed, not through the ShowDialog
    ''' overloads.
    ''' </summary>
    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        Response = "Yes"
        Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        Response = "No"
        Close()
    End Sub

    Private Sub VDMMessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'MsgBoxIcon Goes here

        Dim productName As String
        productName = Application.ProductName
        Select Case productName
            ' Elreria Reports keeps the form's existing icon.
            Case "Elreria Reports™"

            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else

                Me.Icon = AppResources.VDMv7
        End Select

        Me.Text = Me.YesNoType


        LabelControl1.Appearance.FontSizeDelta = 0

        Dim newfontsizedelta As Integer = GetFontSizeDelta(heightscale, False)
        ' The ratio grows at half the rate of heightscale above 1. For example, heightscale 1.4
        ' gives a ratio of 1.2, so totalformheight is 150 and filetextheight is 16. Zero or a
        ' negative value gives a ratio of 1.
        Dim heightratio As Double = If(heightscale > 0, 1 + ((heightscale - 1) / 2), 1)
        Dim totalformheight As Integer = 125 * heightratio
        Dim filetextheight As Integer = 13 * heightratio

        LabelControl1.Appearance.FontSizeDelta = newfontsizedelta
        ' With an enlarged font, the label and button heights are added. Otherwise, one base text
        ' line is taken off the label's height.
        If newfontsizedelta > 0 Then
            Me.Height = totalformheight + LabelControl1.Height + btnNo.Height
        Else
            Me.Height = totalformheight + (LabelControl1.Height - filetextheight)
        End If

        ' The picture shifts right and up by the same scaled offset.
        Dim picleft As Integer = 8 * heightratio
        Dim expandpic As Integer = 6 * heightratio
        PictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        PictureEdit1.Left += picleft
        PictureEdit1.Top -= picleft
        PictureEdit1.Width += expandpic
        PictureEdit1.Height += expandpic
    End Sub

End Class
