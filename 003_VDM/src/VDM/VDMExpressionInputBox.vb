' Dialog that collects a variable name restricted to digits and sign characters, a connection
' profile and a data type, and returns them through its public fields. On Create, the name is
' checked against existing formula files for the chosen profile's database, and the user is asked
' before an existing one is overridden. Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text
Imports DevExpress.XtraEditors
Namespace VDM
Public Class VDMExpressionInputBox
    Public HeaderTitle As String
    Public InputValue As String
    Public DataType As String

    Private Sub VDMExpressionInputBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Under the VDM708 product name the form keeps its designer icon.
        Select Case Application.ProductName
            Case "VDM708"
            Case "SYSALIO"
                Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Icon = My.Resources.VDMv7
        End Select

        If VDMLiveApp.Connection.DConnection.Type = "ORACLE" Then
            txtInput.Properties.MaxLength = 11
        End If

        Text = HeaderTitle

        Me.AcceptButton = btnCreate

        cmbDataType.Text = "Number"
    End Sub

    Private Sub txtInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtInput.KeyPress
        Dim letters As String = "1234567890-+"

        ' Backspace and Delete (character 127) pass through so the user can still edit.
        If e.KeyChar = Convert.ToChar(Keys.Back) Or e.KeyChar = ChrW(127) Then
            Exit Sub
        End If

        ' Any other character is dropped, so typing "a" is swallowed while "-" or "7" is kept.
        If letters.IndexOf(e.KeyChar) > -1 Then Exit Sub

        e.Handled = True
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        'POPULATE VARIABLE INPUT AND DATATYPE
        InputValue = txtInput.Text

        'MAKE SURE NO EMPTY VARIABLES ARE ADDED
        If InputValue <> "" Then

            'VERIFY IF VARIABLE ALREADY EXISTS
            If cmbProfiles.SelectedItem Is Nothing Then
                XtraMessageBox.Show("Please select a connection for this variable.")
                Exit Sub
            End If

            ' A database named SALES and the name 12 give the file SALES.12.VFormula in the
            ' default formulas directory.
            If IO.File.Exists(VDM.Variables.DefaultFormulasDirectory & VDMLiveApp.Connection.ReturnDatabase(cmbProfiles.SelectedItem.ToString) & "." & InputValue & ".VFormula") Then

                Dim response = New VDM.VDMYesNoMessageBox
                response.LabelControl1.Text = "This variable name already exists." & vbNewLine & "Do you want to override it?"
                response.YesNoType = "Variables"
                response.ShowDialog()

                ' If the user does not answer Yes, the dialog stays open for another name, and
                ' DataType keeps its earlier value.
                If response.Response = "Yes" Then
                    DataType = cmbDataType.Text
                    Me.Close()
                End If
                response.Dispose()

            Else
                DataType = cmbDataType.Text
                Me.Close()
            End If

        Else
            XtraMessageBox.Show("Your variable cannot be empty")

            Exit Sub
        End If
    End Sub
End Class
End Namespace
