' Handles the form's menu and ribbon commands: it sets query options on the view from
' ViewManager.ReturnView, opens folders, dialogs and web feeds, refreshes the log grids, and adds
' database files. Adding a file runs in a fixed order. The dialog fills a FileTable, and a
' tab-separated .mtf descriptor is written from it with the table's XML embedded between begin and
' end markers. The data is then imported, the file tree is rebuilt, and when a SQL database is
' configured the rows are bulk-copied into it. Option Compare Text makes the string comparisons
' here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Data Controls"

    ''' <summary>
    ''' The cell's A1 reference is shown to the user, and the export then writes Nothing into that
    ''' cell and carries on, so one bad cell does not stop the whole export.
    ''' </summary>
    Private Sub ExporterCellValueConversionError(sender As Object, e As DevExpress.Spreadsheet.Export.CellValueConversionErrorEventArgs)
        Dim x As DialogResult

        x = MessageBox.Show("Cell value could not be converted: " & CType(e.Cell, DevExpress.Spreadsheet.CellRange).GetReferenceA1)
        ' Specify a value that should be exported to the cell
        e.DataTableValue = Nothing
        ' Specify the action that should be performed in response to the error

        e.Action = DevExpress.Spreadsheet.Export.DataTableExporterAction.Continue
    End Sub

#End Region

#Region "Menu Bar Controls"

    Friend WithEvents ChkNativeSQL As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkUseTableAlias As DevExpress.XtraBars.BarCheckItem

    ''' <summary>
    ''' The check state is stored on the view object that ViewManager.ReturnView hands back, so the
    ''' option follows that view rather than the form.
    ''' </summary>
    Private Sub ChkNativeSQL_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkNativeSQL.CheckedChanged
        Dim ViewEntry As ViewInfo

        ViewEntry = ViewManager.ReturnView()

        ViewEntry.NativeSQL = ChkNativeSQL.Checked

    End Sub

    Private Sub ChkUseTableAlias_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkUseTableAlias.CheckedChanged
        Dim ViewEntry As ViewInfo

        ViewEntry = ViewManager.ReturnView()

        ViewEntry.UseAliasInQuery = ChkUseTableAlias.Checked

    End Sub

    ''' <summary>
    ''' The view's path is quoted so that folders with spaces reach explorer as one argument.
    ''' </summary>
    Private Sub BtnOpenViewLocation_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenViewLocation.ItemClick
        Dim x As ViewInfo
        Dim y As Process

        Try

            x = ViewManager.ReturnView
            y = Process.Start("explorer.exe", """" & System.IO.Path.GetDirectoryName(x.ViewName) & """")

        Catch ex As Exception
            y = Process.Start("explorer.exe", VDMSetup.DefaultViewDirectory)

        End Try

    End Sub

    Private Sub BtnInspectView_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnInspectView.ItemClick
        ' Report must be set before ShowDialog, because the dialog is modal and gets no other
        ' chance to receive the view.
        Dim VP As New ViewProperties

        VP.Report = ViewManager.ReturnView
        VP.ShowDialog()

    End Sub

    Private Sub BtnRefreshLogs_Click(sender As Object, e As System.EventArgs) Handles BtnRefreshLogs.Click
        ' The counter is incremented even when the refresh below is skipped.
        VDMUsage.LogsRefreshed += 1

        ' The refresh is skipped while the main object is loading or working in a thread. ReadLogs
        ' runs first so that both grids get the freshly read collections.
        If Not MainObject.MainLoading And Not MainObject.InThread Then
            MainObject.ReadLogs()
            LogGrid(MainObject.SessionLogs)
            ServiceGrid(MainObject.ServiceLogs)
        End If

    End Sub

#End Region

#Region "Ribbon Bar Controls"

    Friend WithEvents BadgePromoteCommunity As DevExpress.Utils.VisualEffects.Badge

    Private Sub BtnCommunity_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCommunity.ItemClick
        Dim Feed As String

        ' The timeout is set before the feed call so that the call cannot hang the click for long.
        VDMWebApi.Timeout = 5000
        VDMUsage.Community += 1

        Try

            ' The feed string is opened with Process.Start, so the shell's default handler for it
            ' takes over.
            Feed = VDMWebApi.CommunityFeed(VDMSetup.CompanyID)
            Dim StartProcess As Process = Process.Start(Feed)

        Catch ex As Exception
            ' A failed web call is only audited at Information level. The code after the Try still
            ' runs, so the badge is cleared either way.
            WriteAuditEntry(AuditSource, "", "Error making web call: " + ex.Message, False, Enums.Process.NA, Enums.Severity.Information, 55910, MainObject.ReturnConnection(MainObject.SelectedConnection))
        End Try

        VDMSetup.DisplayCommunity = False

        WaitTimer.CommunityTimer()

        BadgePromoteCommunity.Visible = False

    End Sub

    Private Sub BtnNews_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNews.ItemClick
        Dim Feed As String

        VDMWebApi.Timeout = 5000
        VDMUsage.News += 1

        Try

            Feed = VDMWebApi.NewsFeed(VDMSetup.CompanyID)
            Dim StartProcess As Process = Process.Start(Feed)

        Catch ex As Exception
        End Try

        ' The news button also clears the community flag, restarts its timer and hides the badge.
        VDMSetup.DisplayCommunity = False

        WaitTimer.CommunityTimer()

        BadgePromoteCommunity.Visible = False

    End Sub

#End Region

#Region "Add Database File"

    ''' <summary>
    ''' DBFFormat picks the preset put on the dialog's FileTable; a value matching no case leaves
    ''' the dialog's defaults. TemplateType is used only for Template.
    ''' </summary>
    Private Sub AddDBFile(DBFFormat As String, Optional TemplateType As String = "")
        Dim FileForm As AddDatabaseFile
        Dim Result As DialogResult
        Dim DBFileIn As FileTable
        Dim TableOutput As StreamWriter
        Dim TableFile As FileStream

        Try

            FileForm = New AddDatabaseFile
            Select Case DBFFormat
                Case Enums.DBFile.csv
                    FileForm.DBFile.Delimited = True
                Case Enums.DBFile.txt
                    FileForm.DBFile.Delimited = False
                Case Enums.DBFile.Template
                    FileForm.DBFile.Template = True
                    FileForm.DBFile.TemplateType = TemplateType
                Case Enums.DBFile.JSON
                    FileForm.DBFile.JSONFile = True
                    FileForm.DBFile.Type = Enums.DBFile.JSON
            End Select

            Result = FileForm.ShowDialog

            ' When the dialog was closed early, the method returns before anything is audited or
            ' written.
            If FileForm.ClosedEarly Then
                Exit Sub
            End If

            WriteAuditEntry(AuditSource, "", "Add Database File: " + FileForm.DBFile.Name, False, Enums.Process.NA, Enums.Severity.Information, 50010, MainObject.ReturnConnection(MainObject.SelectedConnection))

            DBFileIn = FileForm.DBFile
            If Not Directory.Exists(VDMSetup.ProfilesDirectory + "Files") Then
                Directory.CreateDirectory(VDMSetup.ProfilesDirectory + "Files")
            End If
            ' The descriptor file is named after DBFileIn.Name, so adding a file with an existing
            ' name overwrites the earlier descriptor.
            TableOutput = New StreamWriter(VDMSetup.ProfilesDirectory + "Files\" + DBFileIn.Name + ".mtf")

            ' Each header line is "key<TAB>value". Booleans joined with & are written as their
            ' string form, such as "True".
            TableOutput.Write("Location" + vbTab + DBFileIn.Location + vbNewLine)
            TableOutput.Write("Name" + vbTab + DBFileIn.Name + vbNewLine)
            TableOutput.Write("Delimiter" + vbTab + DBFileIn.Delimiter + vbNewLine)
            TableOutput.Write("Headers" & vbTab & DBFileIn.IncludeHeaders & vbNewLine)
            TableOutput.Write("File Type" + vbTab + DBFileIn.Type + vbNewLine)
            TableOutput.Write("Refresh" & vbTab & DBFileIn.RefreshOnViewSearch & vbNewLine)
            TableOutput.Write("Add File Name" & vbTab & DBFileIn.AddFileName & vbNewLine)
            TableOutput.Write("Add Import Date" & vbTab & DBFileIn.AddImportDate & vbNewLine)
            TableOutput.Write("Fields Enclosed" & vbTab & DBFileIn.FieldsEnclosedInQuotes & vbNewLine)
            TableOutput.Write("Delimited" & vbTab & DBFileIn.Delimited & vbNewLine)
            TableOutput.Write("Templates" + vbTab + DBFileIn.Templates + vbNewLine)
            TableOutput.Write("File Selection" + vbTab + DBFileIn.FileSelection + vbNewLine)
            TableOutput.Write("Template Type" + vbTab + DBFileIn.TemplateType + vbNewLine)

            ' Locations are joined with "<1234>" as separator. For example {"a","b","c"} becomes
            ' "a<1234>b<1234>c", while Nothing or an empty list gives an empty value.
            Dim TempLoc As String = ""
            If DBFileIn.Locations Is Nothing Then
            Else
                For i = 0 To DBFileIn.Locations.Count - 1
                    If i = 0 Then
                        TempLoc = DBFileIn.Locations(i)
                    Else
                        TempLoc = TempLoc + "<1234>" + DBFileIn.Locations(i)
                    End If
                Next
            End If

            TableOutput.Write("Locations" + vbTab + TempLoc + vbNewLine)
            TableOutput.Write("Directory" + vbTab + DBFileIn.Directory + vbNewLine)
            TableOutput.Write("JSON File" & vbTab & DBFileIn.JSONFile & vbNewLine)
            TableOutput.Write("JSON Type" + vbTab + DBFileIn.JSONType + vbNewLine)
            TableOutput.Write("JSON AWS Command" + vbTab + DBFileIn.JSONAWSCommand + vbNewLine)
            TableOutput.Write("JSON Selection" + vbTab + DBFileIn.JSONSelection + vbNewLine)
            ' The begin marker has no trailing newline, so the XML that follows starts right after
            ' it.
            TableOutput.Write("***Begin Data***")

            ' The writer is closed before the FileStream reopens the same path, so the two never
            ' hold the file at once.
            TableOutput.Close()
            TableFile = New FileStream(VDMSetup.ProfilesDirectory + "Files\" + DBFileIn.Name + ".mtf", FileMode.Append)
            Try
                ' The table is named before WriteXml, and the schema is written along with the
                ' rows so the columns can be rebuilt from the file alone.
                DBFileIn.StructuredTable.TableName = "TableFiles"
                DBFileIn.StructuredTable.WriteXml(TableFile, XmlWriteMode.WriteSchema)
            Finally
                TableFile.Close()
            End Try
            ' The file is opened again in append mode only to add the end marker after the XML.
            TableOutput = New StreamWriter(VDMSetup.ProfilesDirectory + "Files\" + DBFileIn.Name + ".mtf", True)
            TableOutput.Write("***End Data***")
            TableOutput.Close()

            ' For templates, StructuredTable is copied before the import and copied back after it.
            ' The table keeps its pre-import structure whatever ImportFileToTable does to it.
            If DBFileIn.Template Then
                Dim FileStructure As DataTable

                FileStructure = DBFileIn.StructuredTable.Copy
                DBFileIn.ImportFileToTable()
                DBFileIn.StructuredTable = FileStructure.Copy
            Else
                DBFileIn.ImportFileToTable()
            End If

            UpdateTVDatabaseFiles()

            ' This database step only runs when a SQL database name is set. It creates the
            ' database if it is missing, creates the table from StructuredTable if it is missing,
            ' and then bulk-loads the rows over the file connection.
            If VDMSetup.SQLDatabase <> "" Then
                MainObject.SetMDSConnection()
                MainObject.MDSConnection.Open()

                If DBExists(MainObject.MDSConnection) Then
                Else
                    CreateDB(MainObject.MDSConnection)
                End If
                If ReturnTableExists(MainObject.MDSConnection, DBFileIn.Name) Then
                Else
                    SaveStructuredTable(DBFileIn.StructuredTable, MainObject.MDSConnection, DBFileIn.Name)
                End If
                MainObject.MDSConnection.Close()
                MainObject.SetMDSDBFileConnection()
                MainObject.MDSDBFilesConnection.Open()

                SaveFileTable(DBFileIn.Name, DBFileIn, MainObject.MDSDBFilesConnection)

                MainObject.MDSDBFilesConnection.Close()
            End If
        Catch ex As Exception
            ' Any failure from the dialog onward ends up here as a Severe audit entry and is not
            ' rethrown.
            WriteAuditEntry(AuditSource, "", "Add Database File: " + ex.Message, False, Enums.Process.NA, Enums.Severity.Severe, 50009, MainObject.ReturnConnection(MainObject.SelectedConnection))
        End Try

    End Sub

    Private Sub BtnAddDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddDatabaseFile.ItemClick

        VDMUsage.DBFAdd += 1
        ' The toolbar button always starts the dialog in csv mode.
        AddDBFile(Enums.DBFile.csv, "")

    End Sub

    ''' <summary>
    ''' Rebuilds the children of the tree node whose Module_Type is "Files" from
    ''' GetDatabaseFileList, then expands that node.
    ''' </summary>
    Public Sub UpdateTVDatabaseFiles()
        Dim n As TreeListNode
        Dim FileEntry As ArrayList
        Dim Node As TreeListNode
        Dim i As Integer

        Try

            n = tvFiles.FindNodeByFieldValue(Enums.TreeList.Module_Type, "Files")
            ' If no such node exists, FindNodeByFieldValue gives Nothing. The resulting exception
            ' is swallowed by the empty Catch, and the tree stays as it was.
            n.Nodes.Clear()
            FileEntry = GetDatabaseFileList()

            For i = 0 To FileEntry.Count - 1
                With tvFiles
                    ' Each node is appended inside its own BeginUpdate/EndUpdate pair.
                    .BeginUpdate()
                    Node = .AppendNode(New Object() {FileEntry(i)}, n)
                    Node.ImageIndex = 0
                    Node.SelectImageIndex = 0
                    .EndUpdate()
                End With
            Next

            InvokeExpand(n)


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' SQLConnection must already be open. The caller opens and closes it around this call.
    ''' </summary>
    Private Sub SaveFileTable(TableName As String, ByVal FileTableIn As FileTable, SQLConnection As SqlClient.SqlConnection)
        Dim bulkCopy As SqlClient.SqlBulkCopy

        Try

            ' TableName appears only in the log text, while the destination table comes from
            ' FileTableIn.Name.
            WriteAuditEntry(AuditSource, "", "Saving " + FileTableIn.Table.Rows.Count.ToString + " row to " + TableName, False, "", Enums.Severity.Information, 50016, _
                            MainObject.ReturnConnection(MainObject.SelectedConnection))

            bulkCopy = New SqlClient.SqlBulkCopy(SQLConnection)
            ' A timeout of 0 lets the bulk copy run without a time limit, however many rows there
            ' are.
            bulkCopy.BulkCopyTimeout = 0

            ' The name is bracket-quoted with each ] doubled, so "a]b" becomes "[a]]b]".
            bulkCopy.DestinationTableName = "[" + Replace(FileTableIn.Name, "]", "]]") + "]"
            bulkCopy.WriteToServer(FileTableIn.Table)

        Catch ex As Exception
            ' A failed copy is audited as Severe and not rethrown, so AddDBFile goes on to close
            ' the connection normally.
            WriteAuditEntry(AuditSource, "", "Error Saving File Table " + TableName + ": " + ex.Message, False, "", Enums.Severity.Severe, 50017, _
                            MainObject.ReturnConnection(MainObject.SelectedConnection))

        End Try

    End Sub

#End Region

End Class
End Namespace
