' Handles the main form's pivot drill-down, view null-text edits, template buttons and command
' table maintenance. A double-clicked pivot cell's row and column values become a SQL filter, and
' the query result is shown in a grid below the pivot. Command tables are stored as .ctv files.
' Their handlers share NODE_Cube: its first value is the table name and its parents locate the
' connection folder and the tree branch to reload. Option Compare Text makes string comparisons
' and Select Case matches here case-insensitive, so "yes" would also match "Yes".
Option Compare Text

Imports System.Text.RegularExpressions
Imports DevExpress.XtraPivotGrid
Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Global Variables"
    ''' <summary>
    ''' Tree node the command table handlers act on. Delete treats its grandparent's first value as
    ''' the connection folder name, and Edit and Delete reload its parent branch afterwards.
    ''' </summary>
    Private NODE_Cube As DevExpress.XtraTreeList.Nodes.TreeListNode

#End Region
    ''' <summary>
    ''' Pairs each column and row field at index i with the group name LoopTreeList returns for
    ''' position i under the first group node, then ANDs the field=value clauses onto the cube
    ''' query. Any exception ends the handler silently.
    ''' </summary>
    Private Sub PivotCubePreview_CellDoubleClick(sender As Object, e As DevExpress.XtraPivotGrid.PivotCellEventArgs) Handles PivotCubePreview.CellDoubleClick
        Try
            Dim our_cs As ConnectionSchema = VariableProvider.ConnectionManager.ReturnConnection(VariableProvider.ConnectionManager.SelectedConnection)
            Dim our_view As ViewInfo = VariableProvider.ViewModePublic.ReturnView
            Dim ActualColumnFields As PivotGridField() = e.GetColumnFields
            Dim columnGroupList As List(Of String) = New List(Of String)
            Dim columnList As List(Of String) = New List(Of String)
            Dim columnlist1 As List(Of String) = New List(Of String)

            Dim RowColumns As PivotGridField() = e.GetRowFields
            Dim rowGroupList As List(Of String) = New List(Of String)
            Dim rowList As List(Of String) = New List(Of String)
            For i = 0 To ActualColumnFields.Count - 1
                columnList.Add(PivotCubePreview.GetFieldValue(ActualColumnFields(i), e.ColumnIndex))
                columnGroupList.Add(LoopTreeList(i, TLColumnGroups.Nodes(0)))
            Next
            For i = 0 To RowColumns.Count - 1
                rowList.Add(PivotCubePreview.GetFieldValue(RowColumns(i), e.RowIndex))
                rowGroupList.Add(LoopTreeList(i, TLRowGroups.Nodes(0)))
            Next


            Dim Columns As String = ""
            For i = 0 To columnGroupList.Count - 1
                ' Each raw column value is replaced by what BuildAndRemoveColumn returns for it,
                ' given the whole list, its index, the schema's column groups and the previous
                ' index (-1 for the first); row values skip this step.
                columnlist1.Add(BuildAndRemoveColumn(columnList, i, our_cs.DSColGroups, columnList.ElementAt(i), i - 1))
            Next
            columnList = columnlist1
            ' Example: groups Region and Year with values O'Neil and 2020 give "Region='O''Neil'
            ' and Year='2020'"; the doubled quote keeps the literal intact.
            For i = 0 To columnGroupList.Count - 1
                If i = columnGroupList.Count - 1 Then
                    Columns += columnGroupList.ElementAt(i) + "='" + Replace(columnList.ElementAt(i), "'", "''") + "'"
                Else
                    Columns += columnGroupList.ElementAt(i) + "='" + Replace(columnList.ElementAt(i), "'", "''") + "' and "
                End If
            Next

            ' Two or more clauses are parenthesised, one gets only a leading " and ", and none
            ' leaves Columns empty so no column filter is added.
            If columnGroupList.Count > 1 Then
                Columns = " and (" + Columns + ")"
            ElseIf columnGroupList.Count > 0 Then
                Columns = " and " + Columns
            End If

            Dim Rows As String = ""
            For i = 0 To rowGroupList.Count - 1
                If i = rowGroupList.Count - 1 Then
                    Rows += rowGroupList.ElementAt(i) + "='" + Replace(rowList.ElementAt(i), "'", "''") + "'"
                Else
                    Rows += rowGroupList.ElementAt(i) + "='" + Replace(rowList.ElementAt(i), "'", "''") + "' and "
                End If
            Next
            If rowGroupList.Count > 1 Then
                Rows = " and (" + Rows + ")"
            ElseIf rowGroupList.Count > 0 Then
                Rows = " and " + Rows
            End If

            ' The fixed %ID condition gives the optional clauses, which all start with " and ",
            ' something to follow.
            Dim SQL As String = "SELECT * FROM " & our_view.MDXCube & " where %ID = '1'" + Columns + Rows

            ' Records the same SQL as an attached view before the drill-down query runs.
            VariableProvider.AttachReportData(VariableProvider.MainConnection, "", SQL, False, "", "Attached View", 19741, VariableProvider.ConnectionManager.ReturnConnection(VariableProvider.ConnectionManager.SelectedConnection))
            Dim drillDownDataTable As DataTable = our_cs.DrillDown(SQL)
            GridControlDeepSeeDrillDown.DataSource = drillDownDataTable
            GridControlDeepSeeDrillDown.Visible = True
            ' Height / 2 is a Double and is rounded to an integer position, giving the drill-down
            ' grid about half the container.
            SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height / 2

            UpdateMyDataGrid()


        Catch ex As Exception

        End Try
    End Sub
    Private Sub TxtNullValueText_TextChanged(sender As Object, e As EventArgs) Handles TxtNullValueText.TextChanged
        Try
            Dim our_view As ViewInfo = VariableProvider.ViewModePublic.ReturnView
            ' Runs on every keystroke, so the view's null text always mirrors the box; errors are
            ' ignored.
            our_view.NullValueText = TxtNullValueText.Text
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnFACSTemplate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFACSTemplate.ItemClick
        ' Both template buttons use the same title and differ only in the schema file read from
        ' the schema directory.
        GenerateTemplateFromMessageReference("Message Reference", VDM_VARIABLES.DIR.Schema + "FACS.xml")
    End Sub
    Private Sub BtnCustomTemplate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCustomTemplate.ItemClick
        GenerateTemplateFromMessageReference("Message Reference", VDM_VARIABLES.DIR.Schema + "DLMS_COSEM_Message_Reference.xml")
    End Sub
    ''' <summary>
    ''' Has no Handles clause, so it runs only where attached to an event explicitly.
    ''' </summary>
    Private Sub BtnRefreshTemplates_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            VariableProvider.RefreshTemplates()
            DevExpress.XtraEditors.XtraMessageBox.Show("", "")
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("" & ex.Message, "")
        End Try
    End Sub
    Private Sub BtnSaveTemplate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSaveTemplate.ItemClick
        Dim m As New SaveTemplate
        Dim R As DialogResult = m.ShowDialog()
    End Sub
    Private Sub BtnAddCommandTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddCommandTable.ItemClick
        ' Counts the action in the usage report before the name prompt is shown.
        VariableProvider.ReportUsage.CommandTableAdd += 1
        Dim VDMInput As New VDMInputBox
        VDMInput.InputQuestion = "Enter Command Table Name:"
        VDMInput.InputType = "CommandTable"
        AddCommandTable(VDMInput)
    End Sub
    ''' <summary>
    ''' A blank entry or a cancelled box ends without changes. A name failing the alphanumeric
    ''' pattern re-shows the same box with a hint, recursing until it is valid or abandoned.
    ''' Example: "My Table" fails on the space; "Meters01" opens a new CommandTable dialog.
    ''' </summary>
    Private Sub AddCommandTable(m As VDMInputBox)
        Dim D As DialogResult = m.ShowDialog
        If Not m.InputValue = "" Then
            If Not m.Canceled Then
                Dim textRegex As Regex = New Regex("^[a-zA-Z0-9]+$")
                If Not textRegex.IsMatch(m.InputValue) Then
                    m.InputQuestion = "Use alphanumeric characters and no spaces."
                    AddCommandTable(m)
                Else
                    VariableProvider.CurrentCommandTable = New CommandTable
                    VariableProvider.CurrentCommandTable.TableName = m.InputValue
                    VariableProvider.CurrentCommandTable.ShowDialog()
                    ' Reloads the command table list under NODE_Cube after the dialog closes.
                    TreeListMain.AttachCommandTablesEnterprise(VariableProvider.ConnectionManager.ReturnConnection(VariableProvider.ConnectionManager.SelectedConnection), NODE_Cube)
                End If
            End If
        End If
    End Sub
    Private Sub BtnEditCommandTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditCommandTable.ItemClick
        Try
            VariableProvider.ReportUsage.CommandTableEdit += 1
            Dim IsUpdated As Boolean = False
            ' Pending changes are only offered for saving when CommandTableHasChanged is set;
            ' otherwise SaveCommandTable runs directly.
            If VariableProvider.CommandTableHasChanged = True Then
                Dim m As New VDMYesNoCancel
                If VariableProvider.CommandTableName = "" Then
                    m.LabelControl1.Text = "Save Command Table?"
                Else
                    m.LabelControl1.Text = "Save Command Table " + IO.Path.GetFileName(VariableProvider.CommandTableName) + "?"
                End If

                m.YesNoType = "Save"
                Dim M1 As DialogResult = m.ShowDialog
                ' "Yes" clicks iSave first and goes on only if that did not set CancelSave. "No"
                ' calls SaveCommandTable directly. "Cancel" leaves IsUpdated False, so the table
                ' is not reopened.
                Select Case m.Response
                    Case "Yes"
                        iSave.PerformClick()
                        If Not VariableProvider.CancelSave Then
                            SaveCommandTable()
                            IsUpdated = True
                        End If
                    Case "No"
                        SaveCommandTable()
                        IsUpdated = True
                    Case "Cancel"
                End Select
            Else
                SaveCommandTable()
                IsUpdated = True
            End If
            If IsUpdated Then
                VariableProvider.CurrentCommandTable = New CommandTable
                VariableProvider.CurrentCommandTable.TableName = NODE_Cube.GetValue(0)
                ' Path is CommandTablesDirectory\connection\name.ctv, with ObjectSuffix removed
                ' from the node text first.
                Dim Lines() As String = System.IO.File.ReadAllLines(VariableProvider.VDMSettings.CommandTablesDirectory & "\" & VariableProvider.ConnectionManager.SelectedConnection & "\" & VariableProvider.CurrentCommandTable.TableName.Replace(VDM_VARIABLES.PATH.ObjectSuffix, "") & ".ctv")
                Dim CTVs As New List(Of CommandValue)
                For l As Integer = 0 To Lines.Count - 1
                    ' Element 1 is the record tag and element 2 its payload. A line without ">"
                    ' yields one element, so line(1) throws and the catch shows the message.
                    Dim line() As String = Split(Lines.ElementAt(l), ">", , CompareMethod.Text)

                    Select Case line(1)
                        Case "COMMANDVALUE"
                            ' Payload fields are read by position: name, description, field name,
                            ' data type, field end character; fewer than five parts throws.
                            Dim a() As String = Split(line(2), VariableProvider.VDMSettings.FieldSplit, , CompareMethod.Text)
                            Dim CTV As New CommandValue
                            CTV.Name = a(0)
                            CTV.Description = a(1)
                            CTV.FieldName = a(2)
                            CTV.DataType = a(3)
                            CTV.FieldEndCharacter = a(4)
                            VariableProvider.CurrentCommandTable.Values.Add(CTV)
                            Dim LstAdd As Integer = VariableProvider.CurrentCommandTable.LstValues.Items.Add(CTV.Name)
                            ' The editor is initialised only when the file's first line is a
                            ' COMMANDVALUE record.
                            If l = 0 Then
                                VariableProvider.CurrentCommandTable.InitializeRichedit(CTV.FieldName)
                            End If
                        Case "COMMAND"
                            ' Literal \n sequences stored in the file are turned back into line
                            ' breaks.
                            VariableProvider.CurrentCommandTable.TxtCommandText.Text = line(2).Replace("\n", vbCrLf)
                        Case "CHKREPLACEFIELDNAMES"
                            ' The text "True" or "False" is converted to Boolean; Enabled is only
                            ' ever switched on here, never off.
                            VariableProvider.CurrentCommandTable.ChkReplaceFieldNames.Checked = line(2)
                            If line(2) = "True" Then
                                VariableProvider.CurrentCommandTable.ChkReplaceFieldNames.Enabled = True
                            End If
                        Case "CTDESC"
                            VariableProvider.CurrentCommandTable.Desc = line(2)
                    End Select
                Next l
                Dim D2 As DialogResult = VariableProvider.CurrentCommandTable.ShowDialog
                ' The parent branch is reloaded so renamed or updated entries appear beside their
                ' siblings.
                TreeListMain.AttachCommandTablesEnterprise(VariableProvider.ConnectionManager.ReturnConnection(VariableProvider.ConnectionManager.SelectedConnection), NODE_Cube.ParentNode)
            End If
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "")
        End Try
    End Sub
    Private Sub BtnDeleteCommandTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteCommandTable.ItemClick
        Dim m As New VDMYesNoCancel
        m.LabelControl1.Text = "Delete " & NODE_Cube.GetValue(0) & "?"
        m.YesNoType = "Delete"
        m.btnYes.Text = "Yes"
        m.btnNo.Text = "No"
        Dim M1 As DialogResult = m.ShowDialog
        ' Only "Yes" deletes; the file path uses the grandparent's name as the connection folder
        ' and the node text plus .ctv as the file name. Failures are shown in a message box.
        Select Case m.Response
            Case "Yes"
                Try
                    File.Delete(VariableProvider.VDMSettings.CommandTablesDirectory & "\" & NODE_Cube.ParentNode.ParentNode.GetValue(0) & "\" & NODE_Cube.GetValue(0) & ".ctv")
                    TreeListMain.AttachCommandTablesEnterprise(VariableProvider.ConnectionManager.ReturnConnection(NODE_Cube.ParentNode.ParentNode.GetValue(0)), NODE_Cube.ParentNode)
                Catch ex As Exception
                    DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "")
                End Try
        End Select
    End Sub
    Private Sub BtnRenameCommandTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRenameCommandTable.ItemClick
        Dim VDMInput As New VDMInputBox
        VDMInput.InputQuestion = "Enter Command Table Name:"
        ' InputType carries the marker RenameCommandTable followed by the current table name, and
        ' RenameCommandTablePrompt handles the dialog from there.
        VDMInput.InputType = "RenameCommandTable" & NODE_Cube.GetValue(0)
        RenameCommandTablePrompt(VDMInput)
    End Sub
End Class
End Namespace
