' Shows a BeltalorDisposition in a property grid and accepts it only when its Name matches
' ###-###-####. Canceled stays True unless OK passes that check, so the caller reads Canceled
' after closing to decide whether to use BeltalorDisp.
Option Compare Text
Imports DevExpress.XtraEditors
Namespace PELLANIA
Public Class BeltalorDisposition_Form
    Public BeltalorDisp As New BeltalorDisposition
    ''' <summary>
    ''' Starts True, so closing through Cancel or the window's close box counts as a cancel.
    ''' </summary>
    Public Canceled As Boolean = True
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        ' VB compares a Nothing string as equal to an empty one, so an unset Name also lands in
        ' the error branch.
        If BeltalorDisp.Name <> "" Then
            Dim isValid As Boolean
            Dim regex As New System.Text.RegularExpressions.Regex("^\d{3}-\d{3}-\d{4}$")
            isValid = regex.IsMatch(BeltalorDisp.Name)
            If isValid = False Then
                Dim dr = XtraMessageBox.Show("Phone needs to be in the format ###-###-####")
            Else
                Canceled = False
                Me.Close()
            End If
        Else
            XtraMessageBox.Show("Phone needs to be in the format ###-###-####")
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub BeltalorDisposition_Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        PropertyGridControl1.SelectedObject = BeltalorDisp
    End Sub
End Class
End Namespace
