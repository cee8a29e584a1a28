' Manages the database file tables that are described by .vpf profiles in the "Database Files"
' folder under the profiles directory, driven by two ribbon buttons and the selected tree node.
' GetFileTable parses a profile into a FileTable. Refresh passes the node's text to
' ImportDatabaseFile, which readies the database connection, clears the named tables, imports the
' file and builds the view/process batch. Delete asks for confirmation, removes the batch from the
' database, deletes the profile and rebuilds the tree. Option Compare Text makes every string
' comparison below case-insensitive, including the Select Case keys, the end marker and the dialog
' response.
Option Compare Text
Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Tree node whose first-column text is the profile name; both button handlers read it
    ''' directly, so it has to refer to a node before either button is clicked.
    ''' </summary>
    Dim nTVDatabaseFiles As DevExpress.XtraTreeList.Nodes.TreeListNode

    Private Sub BtnRefreshDatabaseFile_ItemClick(cSender As Object, cE As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRefreshDatabaseFile.ItemClick
        ' The display text is used both in the log entry and as the base name of the .vpf profile.
        Dim cTable As String = nTVDatabaseFiles.GetDisplayText(0)
        VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Selected Database File Table: " & cTable, False, "Database Files", "Information", 50008, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
        ImportDatabaseFile(cTable)
    End Sub

    Private Sub ImportDatabaseFile(cName As String)
        Try
            Dim cFileTable As FileTable = GetFileTable(cName)
            ' Create the connection if it is missing, reopen it if it is closed, then select it,
            ' so that ReturnConnection hands back an open connection for ClearTables and the
            ' import.
            If Not VDMaster.SqlConnectionsClass.Exists(DatabaseConnectionType) Then VDMaster.SqlConnectionsClass.SetMDSDBFileConnection()
            If VDMaster.SqlConnectionsClass.Closed(DatabaseConnectionType) Then VDMaster.SqlConnectionsClass.ReOpenConnection(DatabaseConnectionType)
            VDMaster.SqlConnectionsClass.SetConnection(DatabaseConnectionType)
            Dim oConn As SqlClient.SqlConnection = VDMaster.SqlConnectionsClass.ReturnConnection(DatabaseConnectionType).DConnection.Connection
            ' Tables are cleared under the profile name passed in, while the batch below uses the
            ' Name read from inside the profile, so the two can differ.
            VDMaster.ClearTables(oConn, cName)
            cFileTable.ImportFileToTable()
            CreateFileViewProcessBatchFromDatabaseFileTable(cFileTable.Name, cFileTable, oConn)
        Catch ex As Exception
            ' Any failure in parsing, connecting or importing is logged as error 50007 and is not
            ' rethrown.
            VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Error compiling Database File. Error message: " & ex.Message, False, "Database Files", ERRORSTR, 50007, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
        End Try
    End Sub

    Public Function GetFileTable(Name As String) As FileTable
        Dim cFileTable As New FileTable
        Dim cDelimiterFound As Boolean = False
        Try
            ' Each line is split on '!', with field 2 as the key and field 4 as the value, so
            ' "x!y!Name!z!Orders" sets Name to "Orders". A line with too few fields throws, and
            ' the catch below returns whatever was filled in so far.
            Dim vpflf As String() = File.ReadAllLines(VDMaster.Settings.ProfilesDirectory & "\Database Files\" & Name & ".vpf")
            For iVPFCount As Integer = 0 To vpflf.Count - 1
                Dim cParams As String() = vpflf(iVPFCount).Split("!"c)
                Select Case cParams(2)
                    Case "Location"
                        cFileTable.Location = cParams(4)
                    Case "Name"
                        cFileTable.Name = cParams(4)
                    Case "Delimiter"
                        cFileTable.Delimiter = cParams(4)
                    Case "IncludeHeaders"
                        cFileTable.IncludeHeaders = cParams(4)
                    Case "Type"
                        cFileTable.Type = cParams(4)
                    Case "RefreshOnViewSearch"
                        cFileTable.RefreshOnViewSearch = cParams(4)
                    Case "AddFileName"
                        cFileTable.AddFileName = cParams(4)
                    Case "AddImportDate"
                        cFileTable.AddImportDate = cParams(4)
                    Case "FieldsEnclosedInQuotes"
                        cFileTable.FieldsEnclosedInQuotes = cParams(4)
                    Case "Delimited"
                        cFileTable.Delimited = cParams(4)
                        cDelimiterFound = True
                    Case "Templates"
                        cFileTable.Templates = cParams(4)
                        ' Template is only ever set to True here, and only when the Templates
                        ' value is non-empty.
                        If cFileTable.Templates <> "" Then cFileTable.Template = True
                    Case "FileSelction"
                        cFileTable.FileSelection = cParams(4)
                    Case "TemplateType"
                        cFileTable.TemplateType = cParams(4)
                    Case "Directory"
                        cFileTable.Directory = cParams(4)
                    Case "Locations"
                        ' Split with no delimiter argument breaks the value on spaces.
                        cFileTable.Locations = Split(cParams(4))
                    Case "JSONAWSCommand"
                        cFileTable.JSONAWSCommand = cParams(4)
                    Case "JSONFile"
                        cFileTable.JSONFile = cParams(4)
                    Case "JSONSelection"
                        cFileTable.JSONSelection = cParams(4)
                    Case "JSONType"
                        cFileTable.JSONType = cParams(4)
                    Case "StructuredTable"
                        ' The lines after the key, up to a line that is exactly
                        ' "</StructuredTable>", are joined without separators into one XML string.
                        ' The counter stops on the marker, so Next resumes after it. If the marker
                        ' is missing, indexing runs past the end and the parse fails.
                        iVPFCount += 1
                        Dim cUTF8 As New System.Text.UTF8Encoding
                        Dim ccLine As String = ""
                        Do While Not vpflf(iVPFCount) = "</StructuredTable>"
                            ccLine += vpflf(iVPFCount)
                            iVPFCount += 1
                        Loop
                        Dim cMS As New MemoryStream
                        Dim cB As Byte() = cUTF8.GetBytes(ccLine)
                        cMS.Write(cB, 0, cB.Length)
                        cMS.Position = 0
                        cFileTable.StructuredTable = New DataTable
                        ' DataTable.ReadXml loads the table from the in-memory UTF-8 copy of that
                        ' XML, which must carry the table's schema for the load to work.
                        cFileTable.StructuredTable.ReadXml(cMS)
                End Select
            Next
            ' A profile with no Delimited key is treated as delimited.
            If Not cDelimiterFound Then cFileTable.Delimited = True

            ' A templated profile with no TemplateType falls back to "Standard".
            If cFileTable.Template And cFileTable.TemplateType = "" Then
                cFileTable.TemplateType = "Standard"
            End If
            Return cFileTable
        Catch ex As Exception
            VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Error getting Database table. Error message: " & ex.Message, False, "Database Files", ERRORSTR, 50007, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
            ' On error the partly filled FileTable is returned rather than Nothing, so callers
            ' carry on with the fields that were read.
            Return cFileTable
        End Try
    End Function

    Private Sub BtnDeleteDatabaseFile_ItemClick(cSender As Object, cE As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteDatabaseFile.ItemClick
        Try
            Dim cDatabaseName As String = nTVDatabaseFiles.GetDisplayText(0)
            VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Selected Database File Table to be deleted: " & cDatabaseName, False, "Delete Database File", "Information", 50003, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
            Dim cFileCompare As New VDMYesNoMessageBox
            cFileCompare.LabelControl1.Text = "Do you want to delete this Database File Table from memory and the Database?"
            cFileCompare.YesNoType = "Standard"
            ' ShowDialog blocks until the user answers; Response is then compared to "Yes".
            cFileCompare.ShowDialog()
            If cFileCompare.Response = "Yes" Then
                Dim cFileTable As FileTable = GetFileTable(cDatabaseName)
                ' Database cleanup runs only when an SQL database is configured, using the Name
                ' stored in the profile. The profile file is deleted either way.
                If VDMaster.Settings.SQLDatabase <> "" Then
                    If Not VDMaster.SqlConnectionsClass.Exists(DatabaseConnectionType) Then VDMaster.SqlConnectionsClass.SetMDSDBFileConnection()
                    If VDMaster.SqlConnectionsClass.Closed(DatabaseConnectionType) Then VDMaster.SqlConnectionsClass.ReOpenConnection(DatabaseConnectionType)
                    VDMaster.SqlConnectionsClass.SetConnection(DatabaseConnectionType)
                    Dim oConn As SqlClient.SqlConnection = VDMaster.SqlConnectionsClass.ReturnConnection(DatabaseConnectionType).DConnection.Connection
                    VDMaster.DeleteFileViewProcessBatchFromDatabaseFileTable(oConn, cFileTable.Name)
                End If
                ' Kill throws if the profile file is gone, which skips the tree refresh and logs
                ' error 50004 instead.
                Kill(VDMaster.Settings.ProfilesDirectory & "\Database Files\" & cDatabaseName & ".vpf")
                ' The tree is rebuilt after the file is removed so the deleted profile no longer
                ' appears.
                UpdateTVDatabaseFiles()
                VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Database File deleted: " & cDatabaseName, False, "Delete Database File", "Information", 50002, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
            Else
                ' Declining the dialog changes nothing and is only logged.
                VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Delete Database File Table aborted.", False, "Delete Database File", "Information", 50001, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
            End If

        Catch ex As Exception
            VDMaster.PerformCoreQuery(VDMaster.sApplicationName, "", "Error deleting Database File Table: " & ex.Message, False, "Database Files", ERRORSTR, 50004, VDMaster.SqlConnectionsClass.ReturnConnection(VDMaster.SqlConnectionsClass.SelectedConnection))
        End Try


    End Sub

End Class
End Namespace
