' Shows a dialog that asks for a name and a data type for a new expression. On load it picks the
' icon by product name, caps the name at 11 characters for "Microsoft OLE DB for ODBC"
' connections, and defaults the type to System.String. Keystrokes are limited to ASCII letters,
' digits, Backspace and Delete. On Create it checks for an existing .vdmex file under the chosen
' connection's database folder and asks before overwriting. Callers read InputValue and DataType
' after the dialog closes, but DataType is filled only when the name is accepted.
Option Compare Text
Imports System.IO

Public Class VDMExpressionInputBox

    Public HeaderTitle As String
    Public InputValue As String
    Public DataType As String

    Private Sub VDMInputBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim productname As String = Application.ProductName
        Select Case productname
            Case "Elreria Reports™"
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select

        If GlobalVars.AppConnections.Connection.DConnection.Type = "Microsoft OLE DB for ODBC" Then
            txtInput.Properties.MaxLength = 11
        End If

        Me.Text = Me.HeaderTitle

        Me.AcceptButton = Me.btnCreate
        cmbDataType.Text = "System.String"
    End Sub

    Private Sub TxtInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtInput.KeyPress
        Dim strValid = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' Backspace (Keys.Back, char 8) and Delete (char 127) are allowed through. Any other
        ' character missing from strValid is swallowed; for example, "-" gives an IndexOf of -1.
        If e.KeyChar <> Convert.ToChar(Keys.Back) And e.KeyChar <> ChrW(127) AndAlso strValid.IndexOf(e.KeyChar) <= -1 Then
            e.Handled = True
        End If

    End Sub

    Private Sub BtnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        Me.InputValue = txtInput.Text
        If Me.InputValue <> "" Then
            ' A connection must be selected before the existing file is looked up.
            ' DefaultFormulasDirectory must end with a separator. Example: "C:\F\" + "Sales" +
            ' "\Margin.vdmex".
            If cmbProfiles.SelectedItem Is Nothing Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please select a connection for this Expression.")
                Exit Sub
            End If
            ' Under Option Compare Text the text comparisons in this class ignore case.
            Dim CheckFile = File.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(cmbProfiles.SelectedItem.ToString) & "\" & Me.InputValue & ".vdmex")
            If CheckFile = True Then
                Dim MB As New VDMYesNoMessageBox
                MB.LabelControl1.Text = "This Expression already exists, would you like to overwrite it?"
                MB.YesNoType = "Delete"
                MB.ShowDialog()
                Dim mbResponse = MB.Response
                ' Any answer other than "Yes" leaves this dialog open so the user can pick another
                ' name.
                If mbResponse = "Yes" Then
                    Me.DataType = cmbDataType.Text
                    Me.Close()
                End If
                MB.Dispose()
            Else
                Me.DataType = cmbDataType.Text
                Me.Close()
            End If
        Else
            DevExpress.XtraEditors.XtraMessageBox.Show("Please enter a name for this Expression.")
        End If
    End Sub
End Class
