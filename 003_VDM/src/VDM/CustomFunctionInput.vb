' Collects a custom function's text and column name in a dialog, and the caller reads the result
' from the public fields once it closes. The caller sets Header, InputText and ColumnName before
' showing the form, and Load copies them into the title and text boxes. Selection stays empty
' unless Okay or Remove closes the form. Option Compare Text makes every string comparison here
' case-insensitive, including the product-name Select Case and the tree-node match.
Option Compare Text
Imports System.IO
Namespace VDM
Public Class CustomFunctionInput

    ''' <summary>
    ''' The result fields. CustomFunction and ColumnName are written back only by a successful Okay.
    ''' </summary>
    Public CustomFunction As String = ""
    Public ColumnName As String = ""
    Public Header As String = ""
    Public InputText As String = ""
    Public Selection As String = ""

    Private Sub CustomFunctionInput_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "BRATAREX"
                Me.Icon = My.Resources.zaldatro
            Case "VDMZaldatro"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select
        Me.Text = Header
        txtFunction.Text = InputText
        txtColumnName.Text = ColumnName
        txtFunction.Select()
        Utils.LoadProfiles(Me)
    End Sub

    Private Sub btnOkay_Click(sender As Object, e As EventArgs) Handles btnOkay.Click
        ' With a blank column name the dialog stays open and the fields keep their old values.
        If (txtColumnName.Text <> "") Then
            Selection = "Okay"
            CustomFunction = txtFunction.Text
            ColumnName = txtColumnName.Text
            Me.Close()
        End If
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Selection = "Remove"
        Me.Close()
    End Sub

    Private Sub BtnSaveLocally_Click(sender As Object, e As EventArgs) Handles BtnSaveLocally.Click
        Try
            If Not Directory.Exists(SessionSettings.DefaultFormulasDirectory & Utils.ReturnDatabase(Utils.SelectedConnection)) Then
                Dim dir_info As DirectoryInfo = Directory.CreateDirectory(SessionSettings.DefaultFormulasDirectory & Utils.ReturnDatabase(Utils.SelectedConnection))
            End If
            ' The file is named after the column, so saving twice under the same column name
            ' overwrites the earlier file.
            Dim path As String = SessionSettings.DefaultFormulasDirectory & Utils.ReturnDatabase(Utils.SelectedConnection) & Utils.RightSlash & txtColumnName.Text & Utils.vdtext
            Dim writer As New StreamWriter(path)
            ' Each CRLF is stored as Utils.br in the file.
            writer.Write(txtFunction.Text.Replace(vbCrLf, Utils.br))
            writer.Close()
            Dim connNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvFiles.FindNodeByFieldValue(VDMMain.XMLIndex, Utils.SelectedConnection)
            ' The tree is refreshed only in multiple-database mode: the first child of the
            ' connection node whose display text matches Utils.vdfunc is cleared and rebuilt from
            ' disk.
            If SessionSettings.MultipleDatabase Then
                If Not connNode Is Nothing Then
                    For i As Integer = 0 To connNode.Nodes.Count - 1
                        If connNode.Nodes(i).GetDisplayText(0) = Utils.vdfunc Then
                            Dim childNode As DevExpress.XtraTreeList.Nodes.TreeListNode = connNode.Nodes(i)
                            childNode.Nodes.Clear()
                            VDMMain.AddNewFiles(Utils.ReturnConnection(Utils.SelectedConnection), childNode)
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure, whether creating the directory or writing the file, is reported here
            ' and leaves the dialog open.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
