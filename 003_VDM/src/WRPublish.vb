' Publishes view files to one or more web report connections and shows a status icon beside each
' item in two checked lists. Loading the form fills the connection list with profiles of the web
' report type, and the select button fills the view list from a file dialog. The upload handler
' clears five status lists, opens each checked connection, then reads, cleans and sends each
' checked view, recording each outcome in those lists. Its Refresh calls make the CustomizeItem
' handlers redraw every item, picking an icon from the lists. Option Compare Text makes = and <>
' on strings case-insensitive here, but List.Contains still matches case-sensitively.
Option Compare Text
Imports System.IO
Public Class WRPublish

    ''' <summary>
    ''' Last file dialog selection; the view list's CustomizeItem handler matches items against it
    ''' and does nothing while it is Nothing.
    ''' </summary>
    Dim SelectedViews() As String
    ''' <summary>
    ''' The upload handler fills these five status lists and the CustomizeItem handlers read them to
    ''' choose icons. Each upload replaces them, so icons from an earlier run disappear.
    ''' </summary>
    Dim ConnectionsDoneUploading As New List(Of String)
    Dim ConnectionsHadFailuresUploading As New List(Of String)
    Dim ConnectionsFailedUploading As New List(Of String)
    Dim ViewsCompletedUploading As New List(Of String)
    Dim ViewsFailedUploading As New List(Of String)

    ''' <summary>
    ''' Join view file as VDM reads it to text. One line per file line, with CRLF.
    ''' Strips a BOM (e.g. U+FEFF) at the start of each line when present.
    ''' </summary>
    ''' <param name="lines">Lines to join; Nothing returns empty string.</param>
    Friend Shared Function SanitizeUploadedViewText(ByVal lines As String()) As String
        ' The loop below removes every leading U+FEFF or null character on each line, not just
        ' one. A Nothing line becomes an empty line. Example: {ChrW(&HFEFF) & "a", "b"} gives "a"
        ' & vbCrLf & "b" & vbCrLf, with a CRLF after the last line too. An empty array returns "".
        If lines Is Nothing Then
            Return ""
        End If
        Dim sb As New System.Text.StringBuilder()
        For Each line As String In lines
            Dim l As String = If(line, String.Empty).TrimStart(ChrW(&HFEFF), ChrW(0))
            sb.Append(l)
            sb.Append(vbCrLf)
        Next
        Return sb.ToString()
    End Function

    Private Sub WRPublish_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Add profile names and types to cklistbox
        Dim Profiles As ArrayList = GlobalVars.GetConnectionProfiles()

        ' Populate chklistbox
        For Each profile As String In Profiles
            ' A profile that throws while being opened is logged and skipped, and the remaining
            ' profiles are still listed.
            Try
                ' Only add connectons that are Web Report setup
                If GlobalVars.AppConnections.OpenProfileCon(profile).Type = "QuaneVo" Then
                    Dim ChkBoxItem As New DevExpress.XtraEditors.Controls.CheckedListBoxItem
                    ChkBoxItem.Value = profile
                    ChkListBoxConnections.Items.Add(ChkBoxItem)
                End If
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error reading connection {profile}: " & ex.Message, False, "BtnUpload", "Error", 14510, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        Next


    End Sub

    ''' <summary>
    ''' Sets the item's text and icon only when its value equals a current profile name. The checks
    ''' run in order, so "failed" wins over "had failures", which wins over "done". For example, a
    ''' connection in both the had-failures and done lists shows the had-failures icon.
    ''' </summary>
    Private Sub CheckedListBoxControl1_CustomizeItem(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.CustomizeTemplatedItemEventArgs) Handles ChkListBoxConnections.CustomizeItem
        ' Get profiles and use to setup connection name in the control
        Dim Profiles As ArrayList = GlobalVars.GetConnectionProfiles()

        ' Populate chklistbox
        For Each profile As String In Profiles
            If (e.Value = profile) Then
                If ConnectionsFailedUploading.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection.Item(4)
                ElseIf ConnectionsHadFailuresUploading.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection.Item(3)
                ElseIf ConnectionsDoneUploading.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection.Item(2)
                Else
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = Nothing
                End If
                e.TemplatedItem.Elements(1).Text = profile
            End If
        Next
    End Sub

    Private Sub BtnSelectViews_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSelectViews.ItemClick
        ChkListBoxViews.Items.Clear()
        ' If the dialog is cancelled, FileNames is empty. SelectedViews then stays Nothing and the
        ' view list stays empty, because it was cleared above.
        Dim od As New OpenFileDialog
        od.Multiselect = True
        od.FileName = ""
        od.ShowDialog()
        SelectedViews = Nothing
        If od.FileNames.Count > 0 Then
            SelectedViews = od.FileNames
            For Each Fil In od.FileNames
                Dim ChkItem As New DevExpress.XtraEditors.Controls.CheckedListBoxItem
                ChkItem.Value = Fil
                ChkItem.CheckState = CheckState.Checked

                ' Empty names are left out of the list but still remain in SelectedViews.
                If Fil <> "" Then
                    ChkListBoxViews.Items.Add(ChkItem)
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' A view in both lists shows the failed icon. This happens when it uploads to one connection
    ''' but fails on another.
    ''' </summary>
    Private Sub ChkListBoxViews_CustomizeItem(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.CustomizeTemplatedItemEventArgs) Handles ChkListBoxViews.CustomizeItem
        If SelectedViews Is Nothing Then Exit Sub
        For Each SelectedView In SelectedViews
            If (e.Value = SelectedView) Then
                If ViewsFailedUploading.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection.Item(3)
                ElseIf ViewsCompletedUploading.Contains(e.Value) Then
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = VDMMain.SVGCollection.Item(2)
                Else
                    e.TemplatedItem.Elements(0).ImageOptions.SvgImage = Nothing
                End If
                e.TemplatedItem.Elements(1).Text = SelectedView
            End If
        Next
    End Sub

    Private Sub BtnUpload_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnUpload.ItemClick
        ' Upload view to connection
        Dim ConnectionProperties As ConnectionSchema
        ' Both lists need at least one checked item. Otherwise the Else branch shows one message,
        ' and the connections message is shown when both lists are empty.
        If ChkListBoxConnections.CheckedItems.Count > 0 AndAlso ChkListBoxViews.CheckedItems.Count > 0 Then
            ConnectionsDoneUploading = New List(Of String)
            ConnectionsHadFailuresUploading = New List(Of String)
            ConnectionsFailedUploading = New List(Of String)
            ViewsCompletedUploading = New List(Of String)
            ViewsFailedUploading = New List(Of String)

            For Each Serv As DevExpress.XtraEditors.Controls.CheckedListBoxItem In ChkListBoxConnections.CheckedItems
                ConnectionProperties = New ConnectionSchema
                ConnectionProperties.ConnectionName = Serv.Value.ToString
                Try
                    ConnectionProperties.DConnection = GlobalVars.AppConnections.OpenProfileCon(Serv.Value.ToString)
                Catch ex As Exception
                    ConnectionsFailedUploading.Add(Serv.Value.ToString)
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error creating connection. " & ex.Message, False, "BtnUpload", "Error", 13160, ConnectionProperties, Nothing)
                End Try

                ' When the first attempt returns "MFA", a second call with False is made and its
                ' result decides success.
                Dim ConStatus = WRServices.WROpenConnection(ConnectionProperties, True)
                If ConStatus = "MFA" Then
                    ConStatus = WRServices.WROpenConnection(ConnectionProperties, False)
                End If

                Dim ConnectedSuccessfully As Boolean
                If ConStatus = "Success" Then
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Opened Connection To " & ConnectionProperties.DConnection.Type & ".", False, "OpenConnection", "Success", 1, ConnectionProperties, Nothing)
                    GlobalVars.Usage.LoginSuccess += 1
                    ConnectedSuccessfully = True
                Else
                    ' A failed connection gets no version check and no uploads, and it is never
                    ' added to the done list.
                    ConnectionsFailedUploading.Add(Serv.Value.ToString)
                    GlobalVars.Usage.LoginFailure += 1
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening connection - QuaneVo." & ConStatus, False, "OpenConnection", "Error", 2, ConnectionProperties, Nothing)
                    ConnectedSuccessfully = False
                End If

                If ConnectedSuccessfully = True Then

                    ' Check WR and VDM is talking the same protocol
                    Dim WRVersionArray As String() = GlobalVars.QuaneVoVersion.ToString.Split(".")
                    Dim ProdVersionArray As String() = GlobalVars.AppVersion().ToString.Split(".")
                    Dim WRVersion As New Version(WRVersionArray(0) & "." & WRVersionArray(1) & "." & WRVersionArray(2))
                    Dim ProdVersion As New Version(ProdVersionArray(0) & "." & ProdVersionArray(1) & "." & ProdVersionArray(2))
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Uploading view to WR", False, "UploadWR", "Info", 2635, ConnectionProperties, Nothing)

                    ' A version mismatch is only logged as Info, and the upload continues either
                    ' way.
                    If WRVersion <> ProdVersion Then
                        If WRVersion > ProdVersion Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Your version of QuaneVo(" & WRVersion.ToString & ") is higher than your local version of " & Application.ProductName & "(" & ProdVersion.ToString & "). Please update " & Application.ProductName & " to match QuaneVo. If you do not, there may be challenges read/executing views.", False, "UploadWR", "Info", 2636, ConnectionProperties, Nothing)
                        ElseIf ProdVersion > WRVersion Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Your version of " & Application.ProductName & "(" & ProdVersion.ToString & ") is higher than your QuaneVo installation(" & WRVersion.ToString & "). Please update QuaneVo to match " & Application.ProductName & ". If you do not, there may be challenges read/executing views.", False, "UploadWR", "Info", 2637, ConnectionProperties, Nothing)
                        End If
                    End If

                    For Each ChkView As DevExpress.XtraEditors.Controls.CheckedListBoxItem In ChkListBoxViews.CheckedItems
                        Dim ViewAsText As String = ""
                        Dim lines As String()

                        ' A view that cannot be read counts as failed, and the other views and
                        ' connections still run.
                        Try
                            ' Each view file is read again for every connection, so a file that
                            ' changes during the run can differ between connections.
                            lines = File.ReadAllLines(ChkView.Value.ToString)
                        Catch ex As Exception
                            ViewsFailedUploading.Add(ChkView.Value.ToString)
                            ' A view that fails marks only the current connection as "had
                            ' failures". The same view is still tried on the remaining
                            ' connections.
                            ConnectionsHadFailuresUploading.Add(Serv.Value.ToString)
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error reading view: " & ChkView.Value.ToString & ". Message: " & ex.Message, False, "BtnUpload", "Error", 2634, ConnectionProperties, Nothing)
                            ChkListBoxViews.Refresh()
                            Continue For
                        End Try
                        ViewAsText = SanitizeUploadedViewText(lines)

                        ' Only the file name is sent as the report name, without its directory, so
                        ' files with the same name in different folders upload under one name.
                        Dim UploadResult = WRServices.WRPublishReport(ConnectionProperties, ViewAsText, Path.GetFileName(ChkView.Value.ToString))

                        If UploadResult = "Success" Then
                            ViewsCompletedUploading.Add(ChkView.Value.ToString)
                        Else
                            ViewsFailedUploading.Add(ChkView.Value.ToString)
                            ConnectionsHadFailuresUploading.Add(Serv.Value.ToString)
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error uploading view: " & ChkView.Value.ToString & ". Message: " & UploadResult, False, "BtnUpload", "Error", 2634, ConnectionProperties, Nothing)
                        End If
                        ' Refreshing after each view makes its icon update while the loop is still
                        ' running.
                        ChkListBoxViews.Refresh()
                    Next
                    ' A connection is marked done even when some views failed. The icon order
                    ' above then shows the had-failures icon instead.
                    ConnectionsDoneUploading.Add(Serv.Value.ToString)
                End If

                ' Refreshes the connection list once the connection has finished, whether it
                ' succeeded or failed.
                ChkListBoxConnections.Refresh()

            Next
        Else
            If ChkListBoxConnections.CheckedItems.Count = 0 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please select at least one connection to upload to.", "No Connections selected")
            ElseIf ChkListBoxViews.CheckedItems.Count = 0 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Please select at least one view to upload.", "No Views selected")
            End If
        End If
    End Sub

    Private Sub ChkListBoxConnections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ChkListBoxConnections.SelectedIndexChanged

    End Sub
End Class
