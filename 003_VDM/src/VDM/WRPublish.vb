' Lets the user pick report files and upload each one to every checked UCAB-type profile
' connection, showing a status icon next to each connection and file. The form's load fills the
' connection list, the view-selection button fills the file list and keeps the chosen paths in
' FileNamesArray, and the upload button does the logins and uploads. The five status lists are
' shared state: the upload button writes them, and the two CustomizeItem handlers read them to
' pick icons whenever the lists are redrawn. Option Compare Text makes the = and <> string
' comparisons here case-insensitive, but List.Contains still matches case-sensitively.
Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Public Class WRPublish
    ''' <summary>
    ''' Paths from the last file dialog, or Nothing if none were chosen;
    ''' ChkListBoxViews_CustomizeItem matches items against it.
    ''' </summary>
    Dim FileNamesArray() As String
    ''' <summary>
    ''' Holds connection names, not file paths, added after a connection logged in and ran its file
    ''' loop.
    ''' </summary>
    Dim ListOfUploadedFiles As New List(Of String)
    ''' <summary>
    ''' Connection names added when one of their files fails to read or upload.
    ''' </summary>
    Dim ListOfUploadedConnections As New List(Of String)
    Dim ListOfFailedConnections As New List(Of String)
    Dim ListOfSuccessfulImports As New List(Of String)
    Dim ListOfFailedImports As New List(Of String)

    ''' <summary>
    ''' Lists only profile connections whose type is UCABConnection; a connection that throws while
    ''' opening is audited and skipped, so the rest still load.
    ''' </summary>
    Private Sub WRPublish_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim OpenedConnectionsString As ArrayList = GetOpenedProfileConnections()

        For Each ConnectionName As String In OpenedConnectionsString
            Try
                Dim DConnection As DatabaseConnection = ConnectionManipulations.OpenProfileCon(ConnectionName)
                If DConnection.Type = UCABConnection Then
                    Dim newItem As New DevExpress.XtraEditors.Controls.CheckedListBoxItem
                    newItem.Value = ConnectionName
                    ChkListBoxConnections.Items.Add(newItem)
                End If

            Catch ex As Exception
                WriteAudit(AuditLog, "", String.Format("Failed to open connection {0}. Error: ", ConnectionName) &
                       ex.Message, False, "BtnUpload", "Error", 14510,
                       ConnectionManipulations.ReturnConnection(ConnectionManipulations.SelectedConnection))
            End Try
        Next

    End Sub

#Region "user interface manipulation"

    ''' <summary>
    ''' Sets a connection item's icon by checking the status lists in priority order: failed
    ''' connection (image 4), then ListOfUploadedConnections (image 3), then ListOfUploadedFiles
    ''' (image 2), else no icon. Items whose name is no longer among the opened profile connections
    ''' are left as they are.
    ''' </summary>
    Private Sub ChkListBoxConnections_CustomizeItem(sender As Object, e As DevExpress.XtraEditors.CustomizeTemplatedItemEventArgs) Handles ChkListBoxConnections.CustomizeItem
        Dim OpenedConnectionsString As ArrayList = GetOpenedProfileConnections()
        For Each ConnectionName As String In OpenedConnectionsString
            If e.Value = ConnectionName Then
                If ListOfFailedConnections.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection(4)
                ElseIf ListOfUploadedConnections.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection(3)
                ElseIf ListOfUploadedFiles.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection(2)
                Else
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = Nothing
                End If
                e.TemplatedItem.Elements(1).Text = ConnectionName
            End If
        Next
    End Sub

    Private Sub BtnSelectViews_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSelectViews.ItemClick
        ' Clears the file list on every click, so a new selection replaces the old one rather than
        ' adding to it.
        Me.ChkListBoxViews.Items.Clear()

        Dim Dialog As New OpenFileDialog()
        Dialog.Multiselect = True
        Dialog.FileName = ""

        Dim Res As DialogResult = Dialog.ShowDialog

        ' Reset before reading the dialog, so after a cancel (empty FileNames) the array stays
        ' Nothing and the views template handler does nothing.
        FileNamesArray = Nothing

        If Dialog.FileNames.Count > 0 Then
            FileNamesArray = Dialog.FileNames

            For Each eachfilepath In Dialog.FileNames
                Dim newItem As New DevExpress.XtraEditors.Controls.CheckedListBoxItem
                newItem.Value = eachfilepath
                ' New files start checked, so all selected files are uploaded unless the user
                ' unchecks some.
                newItem.CheckState = CheckState.Checked
                If eachfilepath <> "" Then
                    Me.ChkListBoxViews.Items.Add(newItem)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives a file item image 3 if any connection failed it and image 2 if it only succeeded, so a
    ''' failure on any connection outweighs success on others.
    ''' </summary>
    Private Sub ChkListBoxViews_CustomizeItem(sender As Object, e As DevExpress.XtraEditors.CustomizeTemplatedItemEventArgs) Handles ChkListBoxViews.CustomizeItem
        If FileNamesArray IsNot Nothing Then
            For Each eachfilepath In FileNamesArray
                If e.Value = eachfilepath Then
                    If ListOfFailedImports.Contains(e.Value) Then
                        e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection(3)
                    ElseIf ListOfSuccessfulImports.Contains(e.Value) Then
                        e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection(2)
                    Else
                        e.TemplatedItem.Elements(0).ImageOptions.SvgImage = Nothing
                    End If
                    e.TemplatedItem.Elements(1).Text = eachfilepath
                End If
            Next
        End If
    End Sub

#End Region

#Region "main code"
    Private Sub BtnUpload_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnUpload.ItemClick

        ' Both lists need at least one checked item; otherwise the Else branch warns about the
        ' first empty one.
        If ChkListBoxConnections.CheckedItems.Count > 0 AndAlso ChkListBoxViews.CheckedItems.Count > 0 Then
            ' Fresh lists for each run, so icons show only the latest upload.
            ListOfUploadedFiles = New List(Of String)
            ListOfUploadedConnections = New List(Of String)
            ListOfFailedConnections = New List(Of String)
            ListOfSuccessfulImports = New List(Of String)
            ListOfFailedImports = New List(Of String)

            For Each eachConnectionnameListBoxItem As DevExpress.XtraEditors.Controls.CheckedListBoxItem In ChkListBoxConnections.CheckedItems
                Dim ConnectionSchemaInstance As New ConnectionSchema

                ConnectionSchemaInstance.ConnectionName = eachConnectionnameListBoxItem.Value.ToString

                Try
                    ' If opening fails, the name is recorded and audited, but the login check
                    ' below still runs with this instance.
                    ConnectionSchemaInstance.DConnection = ConnectionManipulations.OpenProfileCon(eachConnectionnameListBoxItem.Value.ToString)

                Catch ex As Exception
                    ListOfFailedConnections.Add(eachConnectionnameListBoxItem.Value.ToString)
                    WriteAudit(AuditLog, "", "Failed to open Profile Connection. Reference to variable ConnectionSchemaInstance " & ex.Message, False,
                               "BtnUpload", "Error", 13160, ConnectionSchemaInstance)
                End Try
                Dim ConnectionSuccess As String = UCABConnectionCheck(ConnectionSchemaInstance, True)

                ' A Login_failed result from the first check is retried once with the second
                ' argument False; any other result is kept as is.
                If ConnectionSuccess = Login_failed Then
                    ConnectionSuccess = UCABConnectionCheck(ConnectionSchemaInstance, False)
                End If

                If ConnectionSuccess = Login_SuccessfullyLoggedIn Then

                    WriteAudit(AuditLog, DefaultAuditFN, "Connection Established successfully: " & ConnectionSchemaInstance.DConnection.Type & ".", False,
                               "Login", Login_SuccessfullyLoggedIn, 1, ConnectionSchemaInstance)
                    SessionUsage.LoginSuccess += 1

                    ' validate that the reports were created on a later version of VDM - copied from start and connect
                    Dim CurrentApplicationVersion As String = AssemblyVersion.ToString

                    ' Split the version strings by '.'
                    Dim CurrentVersionParts As String() = CurrentApplicationVersion.Split("."c)
                    Dim AppVersionParts As String() = Application.ProductVersion.Split("."c)

                    ' Create System.Version objects from the split parts
                    Dim CurrentVersion As New System.Version(CurrentVersionParts(0) & "." & CurrentVersionParts(1) & "." & CurrentVersionParts(2))
                    Dim AppVersion As New System.Version(AppVersionParts(0) & "." & AppVersionParts(1) & "." & AppVersionParts(2))

                    WriteAudit(AuditLog, DefaultAuditFN, "Checking Minimum Version", False, "Version Check", "Validation", 2635, ConnectionSchemaInstance)

                    If CurrentVersion <> AppVersion Then
                        If CurrentVersion > AppVersion Then
                            WriteAudit(AuditLog, DefaultAuditFN, "VDM version " & CurrentVersion.ToString & " is newer than the " & Application.ProductName & " version " & AppVersion.ToString &
                                       ", reports can contain closed source code for the new " & Application.ProductName & " version. Please ensure everyone is upgraded to that version or newer before they run the report.",
                                       False, "Version Check", "Validation", 2636, ConnectionSchemaInstance)
                        ElseIf AppVersion > CurrentVersion Then
                            WriteAudit(AuditLog, DefaultAuditFN, "The current " & Application.ProductName & " version " & AppVersion.ToString & " is newer than the VDM version " & CurrentVersion.ToString &
                                       ". Reports may not run on " & Application.ProductName & " versions lower than this one.",
                                       False, "Version Check", "Validation", 2637, ConnectionSchemaInstance)
                        End If
                    End If

                    ' Each checked file is read and uploaded to the current connection, so N files
                    ' on M connections give up to N times M uploads.
                    For Each eachfilepath As DevExpress.XtraEditors.Controls.CheckedListBoxItem In ChkListBoxViews.CheckedItems

                        ' A file that cannot be read is recorded as a failed import and skipped,
                        ' so the remaining files and connections still run.
                        Dim Lines() As String = Nothing
                        Try
                            Lines = System.IO.File.ReadAllLines(eachfilepath.Value.ToString)
                        Catch ex As Exception
                            ListOfFailedImports.Add(eachfilepath.Value.ToString)
                            ' A read failure also puts the connection in
                            ' ListOfUploadedConnections, which gives it image 3 unless the
                            ' connection itself failed.
                            ListOfUploadedConnections.Add(eachConnectionnameListBoxItem.Value.ToString)
                            WriteAudit(AuditLog, DefaultAuditFN, "Import " & eachfilepath.Value.ToString &
                           " failed to read the file: " & ex.Message, False, "BtnUpload", "Error", 2634, ConnectionSchemaInstance)
                            Me.ChkListBoxViews.Refresh()
                            ' Continue For skips the upload of this file only; the next file and
                            ' connection still run.
                            Continue For
                        End Try
                        ' Joins the lines with the fixed marker after each line, including the
                        ' last. For example, lines "a" and "b" become "a" + marker + "b" + marker.
                        ' An empty file gives "", which is still uploaded.
                        Dim AllLines As String = ""
                        For i As Integer = 0 To Lines.Count - 1
                            AllLines = AllLines & Lines(i) & "gCL13dfjk2488UuuoiuDe"

                        Next
                        ' Only the file name, without its folder, is sent as the report name.
                        Dim ReportImportState As String = UploadReport(ConnectionSchemaInstance, AllLines, System.IO.Path.GetFileName(eachfilepath.Value.ToString))

                        ' The upload signals success with the same Login_SuccessfullyLoggedIn
                        ' constant as the login check; any other text counts as a failure and is
                        ' written into the audit message.
                        If ReportImportState = Login_SuccessfullyLoggedIn Then
                            ListOfSuccessfulImports.Add(eachfilepath.Value.ToString)
                        Else
                            ListOfFailedImports.Add(eachfilepath.Value.ToString)
                            ListOfUploadedConnections.Add(eachConnectionnameListBoxItem.Value.ToString)

                            WriteAudit(AuditLog, DefaultAuditFN, "Import " & eachfilepath.Value.ToString &
                           " to " & ReportImportState, False, "BtnUpload", "Error", 2634, ConnectionSchemaInstance)

                        End If
                        ' Redraws after each file so its icon updates while the loop runs, since
                        ' the CustomizeItem handler reads the lists that were just changed.
                        Me.ChkListBoxViews.Refresh()

                    Next


                    ' Runs after the file loop whatever the file results were, so every connection
                    ' that logged in gets at least image 2.
                    ListOfUploadedFiles.Add(eachConnectionnameListBoxItem.Value.ToString)

                Else
                    ' Failed login: no files are tried for this connection, and the failure
                    ' counter and audit are updated.
                    ListOfFailedConnections.Add(eachConnectionnameListBoxItem.Value.ToString)
                    SessionUsage.LoginFailure += 1

                    WriteAudit(AuditLog, DefaultAuditFN, "Failed to authenticate user " & ConnectionSuccess, False, "Login",
                               "Error", 2, ConnectionSchemaInstance)

                End If

                ' Redraws the connection list after each connection so its icon shows before the
                ' next one is processed.
                Me.ChkListBoxConnections.Refresh()

            Next

        Else
            If Me.ChkListBoxConnections.CheckedItems.Count = 0 Then
                XtraMessageBox.Show("Please check at least one connection to proceed.", "Warning")
            ElseIf Me.ChkListBoxViews.CheckedItems.Count = 0 Then
                Dim MsgResult As DialogResult = XtraMessageBox.Show("Please check at least one file to import.", "Warning")
            End If
        End If


    End Sub


#End Region


    ''' <summary>
    ''' Left empty; changing the selection has no effect.
    ''' </summary>
    Private Sub ChkListBoxConnections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ChkListBoxConnections.SelectedIndexChanged

    End Sub
End Class
End Namespace
