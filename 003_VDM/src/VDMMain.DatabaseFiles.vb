' Manages "database files": text, JSON or template data files that are registered as tables and
' described by a .vdmdbf profile, alongside ribbon handlers for view options, folders, web pages
' and logs. AddTextDBFile takes the settings from a dialog and writes the profile as
' "!!Key!!value" lines plus an XML column schema between start and end markers. It then imports
' the file, rebuilds the tree and, when an SQL database is configured, creates the table and
' bulk-loads the rows. GetFileTable parses a profile back into a FileTable for the refresh and
' delete handlers. Import failures come back through the shared DataFileToTableError text, which
' is cleared before each ImportFileToTable call. With Option Compare Text, every string comparison
' and Select Case here ignores case.
Option Compare Text
Imports DevExpress.Spreadsheet
Imports DevExpress.Spreadsheet.Export
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports System.Data
Imports System.Text
Imports DevExpress.Pdf.ContentGeneration.Interop
Imports DevExpress.Export.Xl
Imports DevExpress.XtraRichEdit
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraReports.UI
Imports System.Text.Json
Imports Newtonsoft.Json
Imports Microsoft.Data.SqlClient
Imports System.Net.Mail


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Reports the failing cell by its A1 reference, stores Nothing in the matching DataTable value
    ''' and tells the exporter to continue, so one bad cell does not stop the export.
    ''' </summary>
    Private Sub exporter_CellValueConversionError(ByVal sender As Object, ByVal e As CellValueConversionErrorEventArgs)
        MessageBox.Show("Error in cell " & e.Cell.GetReferenceA1())
        e.DataTableValue = Nothing
        e.Action = DataTableExporterAction.Continue
    End Sub
    ''' <summary>
    ''' Copies the checkbox state onto the view that RunInfo.ReturnView returns, so the setting
    ''' belongs to that view rather than to the form.
    ''' </summary>
    Private Sub ChkNativeSQL_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkNativeSQL.CheckedChanged
        RunInfo.ReturnView().NativeSQL = ChkNativeSQL.Checked
    End Sub

    Private Sub ChkUseTableAlias_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkUseTableAlias.CheckedChanged
        RunInfo.ReturnView().UseAliasInQuery = ChkUseTableAlias.Checked
    End Sub
    Private Sub ChkAutoDetectAceDataTypes_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        RunInfo.ReturnView().AutoDetectAceDataTypes = ChkAutoDetectAceDataTypes.Checked
    End Sub

    ''' <summary>
    ''' Opens Explorer on the folder that holds the current view's file.
    ''' </summary>
    Private Sub BtnOpenViewLocation_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenViewLocation.ItemClick
        Try
            Dim View As ViewInfo = RunInfo.ReturnView()
            ' The folder path is wrapped in double quotes so a path with spaces reaches Explorer
            ' as one argument.
            System.Diagnostics.Process.Start("explorer.exe", """" & Path.GetDirectoryName(View.ViewName) & """")
        Catch ex As Exception
            ' Any failure, such as a view name that is not a usable path, falls back to the
            ' default view directory.
            System.Diagnostics.Process.Start("explorer.exe", VDMSettings.DefaultViewDirectory)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the current view's properties in a modal dialog.
    ''' </summary>
    Private Sub BtnInspectView_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnInspectView.ItemClick
        With New ViewProperties
            .Report = RunInfo.ReturnView()
            .ShowDialog()
        End With
    End Sub
    Private Sub BtnRefreshLogs_Click(sender As Object, e As EventArgs) Handles BtnRefreshLogs.Click
        ' Logs are read only when the main form is not loading and no background thread is
        ' running; otherwise the click does nothing.
        If AppConnections.MainLoading = False And AppConnections.InThread = False Then
            AppConnections.ReadLogs()
            ApplySessionLogs(AppConnections.SessionLogs)
            ApplyServiceLogs(AppConnections.ServiceLogs)
        End If
    End Sub
    Private Sub BtnCommunity_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCommunity.ItemClick
        Try
            If Not String.IsNullOrWhiteSpace(ForumURL) Then
                ' UseShellExecute lets the operating system open the URL with its default handler,
                ' since Process.Start cannot launch a URL directly without it.
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
                .FileName = ForumURL,
                .UseShellExecute = True
            })
            End If
        Catch ex As Exception
            ' Failures are logged under event 55910, unlike the news button below, which ignores
            ' them.
            WriteLog(ProcessID, , "Error displaying community page: " & ex.Message, , "View Community", , 55910, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    Private Sub BtnNews_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNews.ItemClick
        Try
            If Not String.IsNullOrWhiteSpace(NewsURL) Then
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
                    .FileName = NewsURL,
                    .UseShellExecute = True
                })
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Type picks which flags are preset on the dialog's FileTable before it opens, and an
    ''' unrecognised Type leaves the defaults. TemplateType is used only when Type is "Template".
    ''' </summary>
    Private Sub AddTextDBFile(Type As String, Optional TemplateType As String = "")
        Try
            Dim DBDialog As New AddDatabaseFile
            Select Case Type
                Case "Delimited"
                    DBDialog.DBFile.Delimited = True
                Case "Fixed Width"
                    DBDialog.DBFile.Delimited = False
                Case "Template"
                    DBDialog.DBFile.Template = True
                    DBDialog.DBFile.TemplateType = TemplateType
                Case "JSON"
                    DBDialog.DBFile.JSONFile = True
                    DBDialog.DBFile.Type = "JSON"
            End Select

            DBDialog.ShowDialog()
            ' ClosedEarly is False only when the user finished the dialog; a cancelled dialog
            ' writes nothing.
            If DBDialog.ClosedEarly = False Then
                WriteLog(ProcessID, , "User initiated add table from file: " & DBDialog.DBFile.Name, , "AddDatabaseFile", , 50010, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                Dim DBFile As FileTable = DBDialog.DBFile
                ' ProfilesDirectory is concatenated directly with the folder name, so it is
                ' expected to end with a path separator.
                If Not Directory.Exists(VDMSettings.ProfilesDirectory & "Database Files") Then
                    Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "Database Files")
                End If
                ' Each header line has the form "!!Key!!value". GetFileTable splits on '!', so
                ' "!!Name!!Sales" becomes "", "", "Name", "", "Sales", with the key at index 2 and
                ' the value at index 4.
                Dim dbfsw As New StreamWriter(VDMSettings.ProfilesDirectory & "Database Files\" & DBFile.Name & ".vdmdbf")
                dbfsw.Write("!!Location!!" & DBFile.Location & vbCrLf)
                dbfsw.Write("!!Name!!" & DBFile.Name & vbCrLf)
                ' The key is spelled "Delimeter", and GetFileTable matches that exact spelling, so
                ' both places must change together.
                dbfsw.Write("!!Delimeter!!" & DBFile.Delimiter & vbCrLf)
                ' Booleans are written as "True" or "False" and converted back implicitly when the
                ' profile is read.
                dbfsw.Write("!!Headers!!" & DBFile.IncludeHeaders & vbCrLf)
                dbfsw.Write("!!Type!!" & DBFile.Type & vbCrLf)
                dbfsw.Write("!!RefreshOnViewSearch!!" & DBFile.RefreshOnViewSearch & vbCrLf)
                dbfsw.Write("!!AddFileName!!" & DBFile.AddFileName & vbCrLf)
                dbfsw.Write("!!AddImportDate!!" & DBFile.AddImportDate & vbCrLf)
                dbfsw.Write("!!FieldsEnclosedInQuotes!!" & DBFile.FieldsEnclosedInQuotes & vbCrLf)
                dbfsw.Write("!!Delimited!!" & DBFile.Delimited & vbCrLf)
                ' Templates is stored under the "Template" key, and on reading, a non-empty value
                ' is what turns Template on.
                dbfsw.Write("!!Template!!" & DBFile.Templates & vbCrLf)
                dbfsw.Write("!!FileSelection!!" & DBFile.FileSelection & vbCrLf)
                dbfsw.Write("!!TemplateType!!" & DBFile.TemplateType & vbCrLf)
                ' Joins the locations with "|"; for example {"a.csv","b.csv"} becomes
                ' "a.csv|b.csv", which GetFileTable splits back. Nothing gives an empty value.
                Dim FileLocations = ""
                If Not DBFile.Locations Is Nothing Then
                    For xx As Integer = 0 To DBFile.Locations.Count - 1
                        If xx = 0 Then
                            FileLocations = DBFile.Locations(xx)
                        Else
                            FileLocations += "|" & DBFile.Locations(xx)
                        End If
                    Next
                End If
                dbfsw.Write("!!Locations!!" & FileLocations & vbCrLf)
                dbfsw.Write("!!Directory!!" & DBFile.Directory & vbCrLf)
                dbfsw.Write("!!JSONFile!!" & DBFile.JSONFile & vbCrLf)
                dbfsw.Write("!!JSONType!!" & DBFile.JSONType & vbCrLf)
                dbfsw.Write("!!JSONAWSCommand!!" & DBFile.JSONAWSCommand & vbCrLf)
                dbfsw.Write("!!JSONSelection!!" & DBFile.JSONSelection & vbCrLf)
                ' This marker ends the key/value header. The writer is closed so its text is
                ' flushed before the same file is reopened for appending.
                dbfsw.Write("!!StartColumnInfo!!" & vbCrLf)
                dbfsw.Close()
                Using str = New FileStream(VDMSettings.ProfilesDirectory & "Database Files\" & DBFile.Name & ".vdmdbf", FileMode.Append)
                    ' DataTable.WriteXml needs a table name to serialize the table. WriteSchema
                    ' puts the column definitions in the XML, so ReadXml can rebuild the structure
                    ' later.
                    DBFile.StructuredTable.TableName = "ColumnStructure"
                    DBFile.StructuredTable.WriteXml(str, XmlWriteMode.WriteSchema)
                End Using
                ' The file is opened a third time in append mode. The leading line break puts the
                ' end marker on its own line, because GetFileTable stops only at a line exactly
                ' equal to "!!EndColumnInfo!!".
                dbfsw = New StreamWriter(VDMSettings.ProfilesDirectory & "Database Files\" & DBFile.Name & ".vdmdbf", True)
                dbfsw.Write(vbCrLf & "!!EndColumnInfo!!" & vbCrLf)
                dbfsw.Close()
                ' For templates, the structure is copied before the import and restored
                ' afterwards, so whatever ImportFileToTable leaves in StructuredTable is replaced
                ' by the saved column structure used for SQL table creation.
                If DBFile.Template Then
                    Dim DBStructure = DBFile.StructuredTable.Copy()
                    ' The shared error text is cleared first, so a non-empty value afterwards can
                    ' only come from this import. The thrown exception is logged by the Catch
                    ' under event 50009.
                    DataFileToTableError = ""
                    DBFile.ImportFileToTable()
                    If DataFileToTableError <> "" Then
                        Throw New InvalidDataException(DataFileToTableError)

                    End If
                    DBFile.StructuredTable = DBStructure.Copy()
                Else
                    DataFileToTableError = ""
                    DBFile.ImportFileToTable()
                    If DataFileToTableError <> "" Then
                        Throw New InvalidDataException(DataFileToTableError)

                    End If
                End If

                UpdateTVDatabaseFiles()
                ' The SQL steps run only when an SQL database is configured. The database and
                ' table are created if missing over MDSConnection, then rows are bulk-loaded over
                ' the separate database-files connection.
                If VDMSettings.SQLDatabase <> "" Then
                    AppConnections.SetMDSConnection()
                    AppConnections.MDSConnection.Open()
                    If CheckIfMDSDBFileExists(AppConnections.MDSConnection) = False Then
                        CreateDBFilesDB(AppConnections.MDSConnection)
                    End If
                    If CheckIFDBFileExists(AppConnections.MDSConnection, DBFile.Name) = False Then
                        CreateMDBSQLTableDBFiles(DBFile.StructuredTable, AppConnections.MDSConnection, DBFile.Name)
                    End If
                    AppConnections.MDSConnection.Close()
                    AppConnections.SetMDSDBFileConnection()
                    AppConnections.MDSDBFilesConnection.Open()
                    InsertRecords(DBFile.Name, DBFile, AppConnections.MDSDBFilesConnection)
                    AppConnections.MDSDBFilesConnection.Close()
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, , "Error adding file to database. " & ex.Message, , "AddDatabaseFile", "Error", 50009, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    Private Sub BtnAddDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddDatabaseFile.ItemClick
        AddTextDBFile("Delimited")
    End Sub
    ''' <summary>
    ''' Rebuilds the children of the "Database Files" node in tvFiles from GetDBFiles, then reloads
    ''' expressions for that node. Any error, including a missing node, is swallowed and leaves the
    ''' tree as it was.
    ''' </summary>
    Public Sub UpdateTVDatabaseFiles()
        Try
            Dim DBFiles As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", "Database Files")
            DBFiles.Nodes.Clear()
            Dim Items As ArrayList = GetDBFiles()
            For i As Integer = 0 To Items.Count - 1
                With tvFiles
                    ' BeginUpdate and EndUpdate wrap each appended node, so the tree repaints once
                    ' per item rather than once per property change.
                    .BeginUpdate()
                    With .AppendNode(New Object() {Items.Item(i)}, DBFiles)
                        .ImageIndex = 0
                        .SelectImageIndex = 0
                    End With
                    .EndUpdate()
                End With
            Next
            ReloadExpressions(DBFiles)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Bulk-copies DBFile.Table into the SQL table named after DBFile.Name; the Name parameter is
    ''' used only in log text. It returns True on success, or False after logging, and
    ''' RefreshDatabaseFile uses that result to decide whether to commit.
    ''' </summary>
    Private Function InsertRecords(Name As String, DBFile As FileTable, con As SqlConnection, Optional tran As SqlTransaction = Nothing) As Boolean
        Try
            WriteLog(ProcessID, , "Inserting " & DBFile.Table.Rows.Count & " records: " & Name, , , , 50016, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            ' When tran is Nothing, the copy runs outside any caller transaction.
            Using bc As New SqlBulkCopy(con, SqlBulkCopyOptions.Default, tran)
            With bc
                ' A timeout of 0 removes the time limit, so large files are not cut off.
                .BulkCopyTimeout = 0
                ' Brackets quote the name, and any "]" inside is doubled; for example "Q1]Data"
                ' becomes "[Q1]]Data]".
                .DestinationTableName = "[" & Replace(DBFile.Name, "]", "]]") & "]"
                .WriteToServer(DBFile.Table)
            End With
            End Using
            Return True
        Catch ex As Exception
            WriteLog(ProcessID, , "Error inserting records to " & Name & ". Please verify all numeric fields and dates do not have special characters. " & ex.Message, , , "Error", 50017, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reloads a registered file and replaces its SQL rows. The "Database Files" connection is
    ''' created if absent, reopened if closed and made current before use.
    ''' </summary>
    Private Sub RefreshDatabaseFile(Name As String)
        Try
            Dim DBFile As FileTable = GetFileTable(Name)
            If Not AppConnections.Exists("Database Files") Then
                AppConnections.SetMDSDBFileConnection()
            End If
            If AppConnections.Closed("Database Files") = True Then
                AppConnections.ReOpenConnection("Database Files")
            End If
            AppConnections.SetConnection("Database Files")
            Dim con As SqlConnection = AppConnections.ReturnConnection("Database Files").DConnection.Connection
            ' Structure validation runs only for plain delimited or fixed-width files. On failure,
            ' the exception carries whatever text DataFileToTableError holds at that point.
            If Not DBFile.JSONFile And Not DBFile.Template Then
                If Not DBFile.ValidateStructuredImport Then
                    Throw New InvalidDataException(DataFileToTableError)
                End If
            End If
            DataFileToTableError = ""

            DBFile.ImportFileToTable()
            If DataFileToTableError <> "" Then
                Throw New InvalidDataException(DataFileToTableError)
            End If
            ' The table is cleared only after the import has succeeded, so a read error leaves the
            ' existing rows in place. Clearing and inserting share one transaction, committed only
            ' when the insert succeeds, so a failed insert leaves them in place too.
            Using tran As SqlTransaction = con.BeginTransaction()
                ClearDBFileTable(con, Name, tran)
                ' When InsertRecords returns False, no commit happens, and disposing the
                ' transaction at End Using rolls back the delete.
                If InsertRecords(DBFile.Name, DBFile, con, tran) Then tran.Commit()
            End Using
        Catch ex As Exception
            WriteLog(ProcessID, , "Error refreshing file to database. " & ex.Message, , "RefreshDatabaseFile", "Error", 50007, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    Private Sub BtnRefreshDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRefreshDatabaseFile.ItemClick
        ' Column 0 of the clicked tree node holds the table name, which is also the profile's file
        ' name.
        Dim Name As String = NodeClicked.GetDisplayText(0)
        WriteLog(ProcessID, , "User initiated refresh table: " & Name, , "RefreshDatabaseFile", "Info", 50008, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        RefreshDatabaseFile(Name)
    End Sub
    ''' <summary>
    ''' Reads a profile written by AddTextDBFile. It always returns a FileTable; after a read or
    ''' parse error, it logs the error and returns whatever fields were filled before the error.
    ''' </summary>
    Public Function GetFileTable(Name As String) As FileTable
        Dim DBFile As New FileTable
        Dim FoundDelimited As Boolean = False
        Try
            Dim FileLines As String() = File.ReadAllLines(VDMSettings.ProfilesDirectory & "Database Files\" & Name & ".vdmdbf")
            For i As Integer = 0 To FileLines.Count - 1
                Dim Columns = FileLines(i).Split("!"c)
                ' Option Compare Text makes these key matches case-insensitive, and lines with an
                ' unknown key are ignored.
                Select Case Columns(2)
                    Case "Location"
                        DBFile.Location = Columns(4)
                    Case "Name"
                        DBFile.Name = Columns(4)
                    Case "Delimeter"
                        DBFile.Delimiter = Columns(4)
                    Case "Headers"
                        DBFile.IncludeHeaders = Columns(4)
                    Case "Type"
                        DBFile.Type = Columns(4)
                    Case "RefreshOnViewSearch"
                        DBFile.RefreshOnViewSearch = Columns(4)
                    Case "AddFileName"
                        DBFile.AddFileName = Columns(4)
                    Case "AddImportDate"
                        DBFile.AddImportDate = Columns(4)
                    Case "FieldsEnclosedInQuotes"
                        DBFile.FieldsEnclosedInQuotes = Columns(4)
                    Case "Delimited"
                        DBFile.Delimited = Columns(4)
                        FoundDelimited = True
                    Case "Template"
                        DBFile.Templates = Columns(4)
                        If DBFile.Templates <> "" Then
                            DBFile.Template = True
                        End If
                    Case "FileSelection"
                        DBFile.FileSelection = Columns(4)
                    Case "TemplateType"
                        DBFile.TemplateType = Columns(4)
                    Case "Directory"
                        DBFile.Directory = Columns(4)
                    Case "Locations"
                        ' Splits the "|"-joined list back into an array; an empty value gives a
                        ' one-element array holding "".
                        DBFile.Locations = Split(Columns(4), "|")
                    Case "JSONAWSCommand"
                        DBFile.JSONAWSCommand = Columns(4)
                    Case "JSONFile"
                        DBFile.JSONFile = Columns(4)
                    Case "JSONSelection"
                        DBFile.JSONSelection = Columns(4)
                    Case "JSONType"
                        DBFile.JSONType = Columns(4)
                    ' Skips the marker and joins the following lines, without line breaks, up to
                    ' the end marker. It then parses them as XML from a memory stream. Because i
                    ' is advanced inside the loop, the For loop resumes after the end marker.
                    Case "StartColumnInfo"
                        i += 1
                        Dim enc As UTF8Encoding = New UTF8Encoding
                        Dim [Structure] As String = ""
                        Do While FileLines(i) <> "!!EndColumnInfo!!"
                            [Structure] += FileLines(i)
                            i += 1
                        Loop
                        Dim ms As New MemoryStream()
                        Dim f As Byte() = enc.GetBytes([Structure])
                        ms.Write(f, 0, f.Length)
                        ' The stream is rewound after writing, otherwise ReadXml would start at
                        ' the end and find nothing.
                        ms.Position = 0

                        DBFile.StructuredTable = New DataTable
                        ' ReadXml restores both the columns and any rows, using the schema written
                        ' by WriteXml with WriteSchema.
                        DBFile.StructuredTable.ReadXml(ms)

                End Select
            Next
            ' Profiles without a "Delimited" line are treated as delimited.
            If FoundDelimited = False Then
                DBFile.Delimited = True
            End If
            ' A profile with a non-empty "Template" value but no TemplateType falls back to "OBDAVIO".
            If DBFile.Template And DBFile.TemplateType = "" Then
                DBFile.TemplateType = "OBDAVIO"
            End If
            Return DBFile
        Catch ex As Exception
            WriteLog(ProcessID, , "Error reading database file information. " & ex.Message, , "RefreshDatabaseFile", "Error", 50007, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Return DBFile
        End Try
    End Function
    ''' <summary>
    ''' Deletes a table after a Yes/No confirmation. The SQL table is dropped only when an SQL
    ''' database is configured, then the profile is deleted and the tree rebuilt. The source data
    ''' file is never touched.
    ''' </summary>
    Private Sub BtnDeleteDatabaseFile_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteDatabaseFile.ItemClick
        Try
            Dim Name As String = NodeClicked.GetDisplayText(0)
            WriteLog(ProcessID, , "User initiated delete table: " & Name, , "DeleteDatabaseFile", "Info", 50003, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Dim Response As New VDMYesNoMessageBox
            Response.LabelControl1.Text = "Are you sure you would like to permanently delete this table (the source file will not be deleted)?  This process cannot be undone."
            Response.YesNoType = "Delete Table"
            Response.ShowDialog()
            ' Option Compare Text makes this match "Yes" in any case.
            If Response.Response = "Yes" Then
                GetFileTable(Name)
                If VDMSettings.SQLDatabase <> "" Then
                    If Not AppConnections.Exists("Database Files") Then
                        AppConnections.SetMDSDBFileConnection()
                    End If
                    If AppConnections.Closed("Database Files") = True Then
                        AppConnections.ReOpenConnection("Database Files")
                    End If
                    AppConnections.SetConnection("Database Files")
                    Dim con As SqlConnection = AppConnections.ReturnConnection("Database Files").DConnection.Connection
                    DeleteDBFileTable(con, Name)
                End If
                ' Kill runs after the SQL drop. If it throws, the Catch logs event 50004 and the
                ' tree is not rebuilt.
                Kill(VDMSettings.ProfilesDirectory & "Database Files\" & Name & ".vdmdbf")
                UpdateTVDatabaseFiles()
                WriteLog(ProcessID, , "User deleted the table: " & Name, , "DeleteDatabaseFile", "Info", 50002, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Else
                WriteLog(ProcessID, , "User canceled delete table.", , "DeleteDatabaseFile", "Info", 50001, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            End If
        Catch ex As Exception
            WriteLog(ProcessID, , "Error deleting file database. " & ex.Message, , "RefreshDatabaseFile", "Error", 50004, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
End Class
