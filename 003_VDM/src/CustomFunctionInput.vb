' A dialog for editing a custom formula and the column name it produces, which passes the user's
' choice back through its public fields. Load fills the boxes from InputText and ColumnName and
' titles the form with Header. Okay sets Selection to "Add" and copies the edited text into
' CustomFunction and ColumnName, while Remove sets only Selection. The caller reads these fields
' after the form closes; Selection stays empty if it is closed any other way.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports System.IO

Public Class CustomFunctionInput
    Public CustomFunction As String = ""
    Public ColumnName As String = ""
    Public Header As String = ""
    Public InputText As String = ""
    Public Selection As String = ""

    Private Sub CustomFunctionInput_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "Ontario Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        Me.Text = Header
        txtFunction.Text = InputText
        txtColumnName.Text = ColumnName
        txtFunction.Select()
        GlobalVars.ChangesMade()
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles btnOkay.Click
        ' A blank column name leaves the dialog open with nothing changed.
        If txtColumnName.Text = "" Then
        Else
            Selection = "Add"
            CustomFunction = txtFunction.Text
            ColumnName = txtColumnName.Text
            Me.Close()
        End If
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Selection = "Remove"
        Me.Close()
    End Sub

    Private Sub BtnSaveLocally_Click(sender As Object, e As EventArgs) Handles BtnSaveLocally.Click
        Try
            If Directory.Exists(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.AppConnections.SelectedConnection)) = False Then
                Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.AppConnections.SelectedConnection))
            End If
            ' DefaultFormulasDirectory is joined straight to the database name, so it needs a
            ' trailing separator for the file to land inside it.
            Dim sw As StreamWriter = New StreamWriter(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.AppConnections.SelectedConnection) & "\" & txtColumnName.Text & ".vdmdbf")
            ' Line breaks are stored as "<br/>", so "a", CRLF, "b" is saved as "a<br/>b".
            sw.Write(txtFunction.Text.Replace(vbCrLf, "<br/>"))
            sw.Close()
            Dim tn As TreeListNode = VDMMain.tvFiles.FindNodeByFieldValue("Tables", GlobalVars.AppConnections.SelectedConnection)
            If GlobalVars.VDMSettings.MultipleDatabase = True AndAlso tn IsNot Nothing Then
                For i As Integer = 0 To tn.Nodes.Count - 1
                    ' Option Compare Text makes this match regardless of case; only the first
                    ' "@DBF" child is cleared and reloaded.
                    If tn.Nodes(i).GetDisplayText(0) = "@DBF" Then
                        Dim dbfNode As TreeListNode = tn.Nodes(i)
                        dbfNode.Nodes.Clear()
                        PopulateTables.UpdateDBFs(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), dbfNode)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Write or refresh failures are shown, not rethrown.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
