' Lets the user edit a new BridgitDisposition in a property grid and accepts it only with a valid
' name. Canceled stays True unless OK succeeds, so callers read Canceled and then BridgitDisp
' after the form closes.
Option Compare Text

Public Class BridgitDisposition_Form

    Public BridgitDisp As BridgitDisposition = New BridgitDisposition
    ''' <summary>
    ''' Closing through Cancel or the title bar leaves this True.
    ''' </summary>
    Public Canceled As Boolean = True

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        ' In VB a Nothing name compares equal to "", so an unset name takes the Else branch.
        If BridgitDisp.Name <> "" Then
            ' For example, "My Disp_1" matches, while "a-b" fails on the hyphen.
            Dim regex As New System.Text.RegularExpressions.Regex("^[a-zA-Z0-9_ ]*$")
            If Not regex.IsMatch(BridgitDisp.Name) Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please enter a name for the disposition")
                Exit Sub
            End If
            Me.Canceled = False
            Me.Close()
        Else
            DevExpress.XtraEditors.XtraMessageBox.Show("Please enter a name for the disposition")
        End If

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub BridgitDisposition_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The grid edits the BridgitDisp instance itself, so changes are already on it when OK
        ' runs.
        PropertyGridControl1.SelectedObject = BridgitDisp
    End Sub

End Class
