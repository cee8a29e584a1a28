' Handles two ribbon toolbar actions on the database file selected in the tree, plus helpers for
' cube schema lookups and for dropping measures into a view. Editing first settles unsaved work,
' then edits the file's FileTable in the AddDatabaseFile dialog. It rewrites the profile as
' "@"-prefixed header lines followed by the structured table as XML, and when a SQL database is
' set it re-imports the file and pushes the table to SQL. Both toolbar handlers read
' SelectedDatabaseNode, so it must be set before either runs. Option Compare Text makes every "="
' and "<>" string test in this file case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.LookAndFeel.DesignService
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports InterSystems.Data.CacheClient
Imports System.Security.RightsManagement
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceProcess.ServiceController
Imports VDM.Enterprise

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Column 0 of this node's display text is the file-table name that both toolbar handlers look
    ''' up. If it is unset, the dereference throws and each handler's Catch logs the error.
    ''' </summary>
    Private SelectedDatabaseNode As TreeListNode

#Region " VDM5 - 7/26/24 "
#Region " Toolbar "
    Private Sub BtnEditDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditDatabaseFile.ItemClick
        Try
            ' Becomes True only when pending changes were fully saved or discarded, or when there
            ' were none. Cancel leaves it False, so nothing after the prompt runs.
            Dim [Continue] As Boolean = False
            If gDirty = True Then
                Dim Confirm As New VDMYesNoCancel
                If gLevelDirty = "" Then
                    Confirm.LabelControl1.Text = "Click Yes/No/Cancel to Process Changes"
                Else
                    ' For example, a gLevelDirty of "C:\data\Sales.vdm" shows "Save Changes to
                    ' Sales.vdm?".
                    Confirm.LabelControl1.Text = "Save Changes to " & System.IO.Path.GetFileName(gLevelDirty) & "?"
                End If
                Confirm.YesNoType = "Save Changes"
                Confirm.ShowDialog()
                Select Case Confirm.Response
                    Case "SAVE"
                        iSave.PerformClick()
                        ' If gFullDirty is still True after the save click, the save did not
                        ' complete, so the edit is abandoned.
                        If gFullDirty = False Then
                            ' Close Current Level - Re-open
                            Call SaveAllTemplateData()
                            [Continue] = True
                        End If
                    Case "NO"
                        ' Close Current Level. Re-open
                        Call SaveAllTemplateData()
                        [Continue] = True
                    Case "CANCEL"
                        ' Nothing
                End Select
            Else
                Call SaveAllTemplateData()
                [Continue] = True
            End If
            If [Continue] = True Then
                VDMUsage.DBFEdit += 1
                Dim lDatabase As String = SelectedDatabaseNode.GetDisplayText(0)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                Call AddLogEntry(gTempViewDataFileName, "", "User clicked Edit DBF" & ". Database: " & lDatabase, False, "VDMMain", "N/A", 50006, gBaseConnection.ReturnConnection(gBaseConnection.SelectedConnection))
                Dim DBF As FileTable = GetFileTable(lDatabase)
                Dim AddDBF As New AddDatabaseFile
                ' With no SQL database, the dialog is left as it is. Otherwise SimpleButton1 is
                ' hidden and disabled.
                If gTempSQLDatabase.SQLDatabase = "" Then
                Else
                    AddDBF.SimpleButton1.Visible = False
                    AddDBF.SimpleButton1.Enabled = False
                End If
                AddDBF.DBFile = DBF
                AddDBF.ShowDialog()
                ' ClosedEarly means the dialog was dismissed, so the profile is left untouched.
                If AddDBF.ClosedEarly = True Then
                Else
                    ' Deletes the profile under the old name before writing one under DBF.Name, so
                    ' a rename in the dialog leaves one profile under the new name. If the old
                    ' file is missing, Kill raises and the Catch logs the error.
                    Kill(gTempSQLDatabase.ProfilesDirectory & "\" & lDatabase & ".VDM")
                    ' Each setting is written on its own line prefixed with "@", in a fixed order
                    ' that any reader of the profile must follow.
                    Dim sw As StreamWriter = New StreamWriter(gTempSQLDatabase.ProfilesDirectory & "\" & DBF.Name & ".VDM")
                    sw.Write("@" & DBF.Location & vbNewLine)
                    sw.Write("@" & DBF.Name & vbNewLine)
                    sw.Write("@" & DBF.Delimiter & vbNewLine)
                    sw.Write("@" & DBF.IncludeHeaders & vbNewLine)
                    sw.Write("@" & DBF.Type & vbNewLine)
                    sw.Write("@" & DBF.RefreshOnViewSearch & vbNewLine)
                    sw.Write("@" & DBF.AddFileName & vbNewLine)
                    sw.Write("@" & DBF.AddImportDate & vbNewLine)
                    sw.Write("@" & DBF.FieldsEnclosedInQuotes & vbNewLine)
                    sw.Write("@" & DBF.Delimited & vbNewLine)
                    sw.Write("@" & DBF.Templates & vbNewLine)
                    sw.Write("@" & DBF.FileSelection & vbNewLine)
                    sw.Write("@" & DBF.TemplateType & vbNewLine)
                    Dim lLocations As String = ""
                    Dim I As Integer
                    ' Joins the locations with ";", so ["a.csv","b.csv"] gives "a.csv;b.csv" and
                    ' an empty list gives an empty line.
                    For I = 0 To DBF.Locations.Count - 1
                        If I = 0 Then
                            lLocations = DBF.Locations(I)
                        Else
                            lLocations += ";" & DBF.Locations(I)
                        End If
                    Next
                    sw.Write("@" & lLocations & vbNewLine)
                    sw.Write("@" & DBF.Directory & vbNewLine)
                    sw.Write("@" & DBF.JSONFile & vbNewLine)
                    sw.Write("@" & DBF.JSONType & vbNewLine)
                    sw.Write("@" & DBF.JSONAWSCommand & vbNewLine)
                    sw.Write("@" & DBF.JSONSelection & vbNewLine)
                    ' A bare "@" line closes the header section before the XML.
                    sw.Write("@" & vbNewLine)
                    sw.Close()
                    ' Append mode puts the XML after the header lines. Fixing the table name keeps
                    ' the XML element named STRUCTUREDTABLE whatever the source table was called.
                    Dim fs2 As System.IO.FileStream = New System.IO.FileStream(gTempSQLDatabase.ProfilesDirectory & "\" & DBF.Name & ".VDM", IO.FileMode.Append)
                    DBF.StructuredTable.TableName = "STRUCTUREDTABLE"
                    DBF.StructuredTable.WriteXml(fs2, XmlWriteMode.WriteSchema)
                    fs2.Close()
                    ' Reopens in append mode only to add a trailing newline after the XML.
                    sw = New StreamWriter(gTempSQLDatabase.ProfilesDirectory & "\" & DBF.Name & ".VDM", True)
                    sw.Write(vbNewLine)
                    sw.Close()
                    If gTempSQLDatabase.SQLDatabase <> "" Then
                        ' Uses the connection registered under gBaseConnectionName, cast to
                        ' SqlConnection. Log elements are saved under the old name lDatabase.
                        Dim c1 As SqlClient.SqlConnection = CType(gBaseConnection.ReturnConnection(gBaseConnectionName).DConnection.Connection, SqlClient.SqlConnection)
                        Call SaveDBFLogElements(c1, lDatabase)
                        Call SaveLogElementData(c1, lDatabase)
                        ' For template file tables, the StructuredTable from before the import is
                        ' restored afterwards, so the SQL table created next follows that table
                        ' and not the imported one.
                        If DBF.Template = True Then
                            Dim dt As DataTable = DBF.StructuredTable.Copy
                            DBF.ImportFileToTable()
                            DBF.StructuredTable = dt.Copy
                        Else
                            DBF.ImportFileToTable()
                        End If
                        ' Creates the SQL table named DBF.Name from StructuredTable, then
                        ' refreshes the tree and saves the data in that order.
                        Dim Derp As Object = CreateSQLTable(DBF.StructuredTable, c1, DBF.Name)
                        Call UpdateTVDatabaseFiles()
                        Call SaveDBFToSQL(DBF.Name, DBF, c1)
                    Else
                        Call UpdateTVDatabaseFiles()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a missing node or a failed delete, is only logged with code
            ' 50005 and no message is shown to the user.
            Call AddLogEntry(gTempViewDataFileName, "", "Update Database File Dialog Error. Database: " & ex.Message, False, "VDMMain", "N/A", 50005, gBaseConnection.ReturnConnection(gBaseConnection.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Points the in-memory FileTable at a file the user picks, imports it in append mode and saves
    ''' the result to SQL. The profile on disk is not rewritten.
    ''' </summary>
    Private Sub BtnAppend_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAppend.ItemClick
        Try
            Dim lDatabase As String = SelectedDatabaseNode.GetDisplayText(0)
            Call AddLogEntry(gTempViewDataFileName, "", "" & lDatabase, False, "", "N/A", 50018, gBaseConnection.ReturnConnection(gBaseConnection.SelectedConnection))
            Dim DBF As FileTable = GetFileTable(lDatabase)
            Dim OFD As New Microsoft.Win32.OpenFileDialog
            OFD.ShowDialog()
            ' An empty FileName means the dialog was cancelled, so nothing changes.
            If OFD.FileName <> "" Then
                DBF.Location = OFD.FileName
                DBF.ImportFileToTableForAppend()
                Dim c1 As SqlClient.SqlConnection = CType(gBaseConnection.ReturnConnection(gBaseConnectionName).DConnection.Connection, SqlClient.SqlConnection)
                Call SaveDBFToSQL(DBF.Name, DBF, c1)
            End If
        Catch ex As Exception
            Call AddLogEntry(gTempViewDataFileName, "", "" & ex.Message, False, "", "N/A", 50019, gBaseConnection.ReturnConnection(gBaseConnection.SelectedConnection))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Climbs ParentNode recursively and returns column 0 of the root. For example, "Amount" under
    ''' "Measures" under "SalesCube" gives "SalesCube"; Nothing gives "".
    ''' </summary>
    Private Function GetRootNodeName(ByVal lNode As TreeListNode) As String
        If lNode Is Nothing Then
            Return ""
        Else
            If lNode.ParentNode Is Nothing Then
                Return CStr(lNode.GetValue(0))
            Else
                Return GetRootNodeName(lNode.ParentNode)
            End If
        End If
    End Function

    ''' <summary>
    ''' Matches SchemaTable rows whose column 0 equals lName, case-insensitively under Option
    ''' Compare Text. It returns column 4 of the first match, or "" when nothing matches or anything
    ''' throws.
    ''' </summary>
    Private Function GetSchemaValue(ByVal lSchema As ConnectionSchema, ByVal lName As String) As String
        Try
            Dim lRows = From row In lSchema.SchemaTable.AsEnumerable()
                        Where row(0).ToString = lName
                        Select row
            If lRows.Any() Then
                Dim lTable As DataTable = lRows.CopyToDataTable()
                Return lTable.Rows(0)(4).ToString()
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub HideDrillDownGrid()
        GridControlDeepSeeDrillDown.Visible = False
        ' Moves the splitter 100 pixels past the container's height.
        SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height + 100
    End Sub

    ''' <summary>
    ''' Adds a dragged schema node to the view's measures. The view's MDXCube is set to the node's
    ''' root name. A drop is refused with a message when the view already has a different cube.
    ''' </summary>
    Private Sub TLMeasures_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TLMeasures.DragDrop
        Try
            Dim lNode As TreeListNode = GetDragNode(e.Data)
            If lNode Is Nothing Then Return
            Dim lView As ViewInfo = gViews.ReturnView()
            Dim lCube As String = lView.MDXCube
            ' Assigned before the comparison, while lCube keeps the previous value so the mismatch
            ' branch can restore it.
            lView.MDXCube = GetRootNodeName(lNode)
            If lCube = "" Then
                Dim lTree As DevExpress.XtraTreeList.TreeList = CType(sender, DevExpress.XtraTreeList.TreeList)
                ' Drops from the measures tree onto itself are ignored, but by this point MDXCube
                ' has already been set to the dragged node's root.
                If lTree Is lNode.TreeList Then Return
                Dim lHitInfo As DevExpress.XtraTreeList.TreeListHitInfo = lTree.CalcHitInfo(lTree.PointToClient(New Point(e.X, e.Y)))
                If lNode.ParentNode Is Nothing Then
                Else
                    If lNode.ParentNode IsNot Nothing Then
                        ' Only nodes whose parent's first column is empty are added.
                        If lNode.ParentNode.GetValue(0) = "" Then
                            Dim lMeasure As New ViewMeasures
                            lMeasure.Name = CStr(lNode.GetValue(0))
                            ' The node's icon index is stored as the measure's datatype code.
                            lMeasure.Datatype = lNode.ImageIndex
                            lView.Measures.Add(lMeasure)
                            AddNodeToTree(lTree, lNode, -1)
                        End If
                    End If
                End If
                gSearchCancelled = False
                lTree.ExpandAll()
                ' Clears the cancel flag and expands the tree, then starts a search only if
                ' ValidateSearch passes.
                If ValidateSearch() Then VDMInitiateSearch()
            Else
                If lCube <> lView.MDXCube Then
                    ' The message shows the dragged node's cube name, and the view keeps its
                    ' earlier cube.
                    DevExpress.XtraEditors.XtraMessageBox.Show("" & lView.MDXCube & "")
                    lView.MDXCube = lCube
                    Return
                End If
                Dim lTree As DevExpress.XtraTreeList.TreeList = CType(sender, DevExpress.XtraTreeList.TreeList)
                If lTree Is lNode.TreeList Then Return
                Dim lHitInfo As DevExpress.XtraTreeList.TreeListHitInfo = lTree.CalcHitInfo(lTree.PointToClient(New Point(e.X, e.Y)))
                If lNode.ParentNode Is Nothing Then
                Else
                    If lNode.ParentNode IsNot Nothing Then
                        If lNode.ParentNode.GetValue(0) = "" Then
                            Dim lMeasure As New ViewMeasures
                            lMeasure.Name = CStr(lNode.GetValue(0))
                            lMeasure.Datatype = lNode.ImageIndex
                            lView.Measures.Add(lMeasure)
                            AddNodeToTree(lTree, lNode, -1)
                        End If
                    End If
                End If
                gSearchCancelled = False
                lTree.ExpandAll()
                If ValidateSearch() Then VDMInitiateSearch()
            End If
        Catch ex As Exception
            ' Unlike the toolbar handlers, errors here are shown in a message box rather than
            ' logged.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
