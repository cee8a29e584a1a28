' Three handlers of the main ribbon form share its state. The speed-filter handler matches the
' selected field text against the report field list, appends a filter row to TLFilter and then
' rebuilds the statement. The timer handler animates the progress bars until another part of the
' form sets intList to 1, then restores the search controls. The file tree's right-click handler
' chooses a popup menu and its visible items from the clicked node's depth, the values in column 0
' of the node and its ancestors, and global settings. Option Compare Text makes the = and <>
' string tests and InStr case-insensitive, so "YES" matches "yes"; String.EndsWith is not
' affected.
Option Compare Text

Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraRichEdit.API.Native
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraScheduler
Imports DevExpress.Utils.Frames
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.DXErrorProvider
Imports CrystalDecisions.Shared
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.VisualBasic.Devices

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Handles the ribbon item's ItemClick even though the name ends in _Click. Only the first
    ''' report field whose value ends with the selected text, wrapped in the active quoting style,
    ''' gets a filter row. The new row carries the full field value, an empty string,
    ''' SelectedSpeedFilterValue, another empty string, Nothing and True. SelectedSpeedFilterText is
    ''' then replaced by the full field value, so later code sees the qualified name rather than the
    ''' short one.
    ''' </summary>
    Private Sub AddNotEqualSpeedFilterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddNotEqualSpeedFilterToolStripMenuItem.ItemClick
        Try
            ' Under VB string comparison a Nothing text also equals "", so an unset selection goes
            ' to the message box as well.
            If SelectedSpeedFilterText <> "" Then
                For i As Integer = 0 To lstReportFields.Items.Count - 1
                    ' InStr returns a position, or 0 when the text is absent, and Or combines it
                    ' bitwise with the Boolean. For example, "a<>b" gives 2 Or 0 = 2, which is
                    ' True, and a missing "<>" with SpecialCharacterSupport on gives 0 Or -1 = -1,
                    ' which is also True. So the quoted or bracketed matching is used when either
                    ' condition holds.
                    If InStr(SelectedSpeedFilterText, "<>") Or gSettings.SpecialCharacterSupport = True Then
                        If gSettings.SCSBrackets Then
                            ' With SCSBrackets set, the match requires the text wrapped in double
                            ' quotes at the end of the field value. For example, Speed matches a
                            ' value ending in "Speed" written with its quote marks.
                            If lstReportFields.Items(i).Value.ToString.EndsWith("""" & SelectedSpeedFilterText & """") Then
                                SelectedSpeedFilterText = lstReportFields.Items(i).Value
                                Dim x As TreeListNode = Nothing
                                ' Passing a Nothing parent makes AppendNode add the row at the
                                ' root level of TLFilter.
                                Dim y As TreeListNode = TLFilter.AppendNode(New Object() {lstReportFields.Items(i).Value, "", SelectedSpeedFilterValue, "", Nothing, True}, x)
                                SelectedSpeedFilterText = lstReportFields.Items(i).Value
                                ' Leaving the loop here stops a second field with the same suffix
                                ' from adding a duplicate row.
                                Exit For
                            End If
                        Else
                            ' Without SCSBrackets the text must appear in square brackets at the
                            ' end, so Speed matches Cars.[Speed] but not Cars.Speed.
                            If lstReportFields.Items(i).Value.ToString.EndsWith("[" & SelectedSpeedFilterText & "]") Then
                                SelectedSpeedFilterText = lstReportFields.Items(i).Value
                                Dim x As TreeListNode = Nothing
                                Dim y As TreeListNode = TLFilter.AppendNode(New Object() {lstReportFields.Items(i).Value, "", SelectedSpeedFilterValue, "", Nothing, True}, x)
                                SelectedSpeedFilterText = lstReportFields.Items(i).Value
                                Exit For
                            End If
                        End If
                    Else
                        ' Plain names match on a dot-qualified suffix, so Speed matches
                        ' Cars.Speed. Because EndsWith is case-sensitive, speed would not match.
                        If lstReportFields.Items(i).Value.ToString.EndsWith("." & SelectedSpeedFilterText) Then
                            SelectedSpeedFilterText = lstReportFields.Items(i).Value
                            Dim x As TreeListNode = Nothing
                            Dim y As TreeListNode = TLFilter.AppendNode(New Object() {lstReportFields.Items(i).Value, "", SelectedSpeedFilterValue, "", Nothing, True}, x)
                            SelectedSpeedFilterText = lstReportFields.Items(i).Value
                            Exit For
                        End If
                    End If
                Next

                ' This runs whether or not any field matched, so an unmatched selection still
                ' rebuilds the statement from the unchanged filter tree.
                SetAndCreateStatement()
            Else
                XtraMessageBox.Show("Please select a speed filter field from the list before using this option.", Application.ProductName)
            End If
        Catch ex As Exception
            ' Failures are reported through _ErrorHandle with code 3075, the current view name and
            ' the connection string of the selected connection, rather than being rethrown.
            _ErrorHandle(gCurrentUser, gCurrentReport.View.ViewName, "Error adding speed filter: " & ex.Message, False, "AddNotEqualSpeedFilterToolStripMenuItem_Click", "Error", 3075, clsMarsData.ConStr.ReturnConnection(clsMarsData.ConStr.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' intList works as a one-shot completion flag. While it is not 1, each tick advances both
    ''' bars. The first tick after it becomes 1 resets and hides the main bar, stops both timers,
    ''' re-enables the search and menu controls, and clears the flag back to 0 so the next run
    ''' starts clean.
    ''' </summary>
    Private Sub tmrVDM_Tick(sender As Object, e As EventArgs) Handles tmrVDM.Tick
        If intList = 1 Then
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = BarItemVisibility.Never
            tmrVDM.Enabled = False
            tmrSearch.Stop()
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            ResetToolStripMenuItem.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Always
            btnAbortSearch.Enabled = True
            intList = 0
            Return
        End If

        ' EditValue is an Object, so += relies on late binding, and both bars must already hold
        ' numeric values.
        ProgressBar1.EditValue += 1
        If FinishedReporting.Visible = True Then
            FinishedReporting.ProgressBarEditItem1.EditValue += 1
        End If

        ' The bar wraps from 100 back to 0. Starting at 0, the ticks show 1 through 99, and the
        ' hundredth tick resets it, so it loops rather than showing real progress.
        ' FinishedReporting's bar is only reset at this point, so it stays in step only if both
        ' bars started at the same value.
        If ProgressBar1.EditValue >= 100 Then
            ProgressBar1.EditValue = 0
            If FinishedReporting.Visible = True Then
                FinishedReporting.ProgressBarEditItem1.EditValue = 0
            End If
        End If


    End Sub
    ''' <summary>
    ''' Despite its name, this handles MouseUp and reacts only to the right button. Any exception,
    ''' including from the node lookups, is swallowed by the empty Catch, so the result is simply
    ''' that no menu appears.
    ''' </summary>
    Private Sub tvFiles_MouseClick(sender As Object, e As MouseEventArgs) Handles tvFiles.MouseUp
        Try


            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim tv As TreeList = sender
                Dim MousePos As Point = tv.PointToScreen(e.Location)
                ' The depth comes from the tree's first selected node, while the branches below
                ' read values from the SelectedNode field.
                Dim iLevel As Integer = GetNodeLevel(tvFiles.Selection.Item(0), 0)

                ' Optional items are hidden first so that a previous right-click does not leave
                ' them showing. BtnConnect, BtnDisconnect, BtnLoadAllTables and the command-table
                ' buttons are not reset here and keep whatever state an earlier branch gave them.
                BtnEditConnection.Visibility = BarItemVisibility.Never
                BtnExpandAllTables.Visibility = BarItemVisibility.Never
                BtnCollapseAllTables.Visibility = BarItemVisibility.Never
                BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Never
                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Never
                BtnAddFavorite.Visibility = BarItemVisibility.Never
                BtnShowAllTables.Visibility = BarItemVisibility.Never
                BtnFindTable.Visibility = BarItemVisibility.Never
                RibbonPageGroupTablesAndFields.Visible = False
                AddDBFileTextSubMenu.Visibility = BarItemVisibility.Never
                BtnEditDatabaseFile.Visibility = BarItemVisibility.Never
                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Never
                BtnDeleteDatabaseFile.Visibility = BarItemVisibility.Never
                BtnAppend.Visibility = BarItemVisibility.Never

                ' In multiple-database mode, root nodes are tested by their column-0 value. "yes"
                ' gets the database-files menu, and any other value gets the connection menu with
                ' connect and disconnect.
                If gSettings.MultipleDatabase Then
                    If iLevel = 0 Then
                        If SelectedNode.GetValue(0) = "yes" Then
                            AddDBFileTextSubMenu.Visibility = BarItemVisibility.Always
                            PMDatabaseFiles.ShowPopup(MousePos, tv)
                        Else
                            BtnEditConnection.Visibility = BarItemVisibility.Always
                            BtnConnect.Visibility = BarItemVisibility.Always
                            BtnDisconnect.Visibility = BarItemVisibility.Always
                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always
                            RibbonPageGroupTablesAndFields.Visible = True
                            PMDatabase.ShowPopup(MousePos, tv)
                        End If
                    ElseIf iLevel = 1 Then
                        ' At depth 1 the parent's value selects the menu. Under a "yes" parent
                        ' with a non-empty SQLDatabase, a connection keyed "yes" is set up and
                        ' opened first if none exists yet. This happens before the menu appears,
                        ' so the file actions have a connection to use.
                        If SelectedNode.ParentNode.GetValue(0) = "yes" Then
                            If gSettings.SQLDatabase <> "" Then
                                If clsMarsData.ConStr.Exists(SelectedNode.ParentNode.GetValue(0)) = False Then
                                    clsMarsData.ConStr.SetMDSDBFileConnection()
                                    Dim res As Boolean
                                    res = clsMarsData.ConStr.OpenConnection("yes")
                                End If
                            End If

                            ' Append and Refresh are offered only when SQLDatabase is non-empty.
                            If gSettings.SQLDatabase = "" Then
                                BtnAppend.Visibility = BarItemVisibility.Never
                                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Never
                            Else
                                BtnAppend.Visibility = BarItemVisibility.Always
                                BtnRefreshDatabaseFile.Visibility = BarItemVisibility.Always
                            End If

                            ' Offline mode offers removal from favorites, and online mode offers
                            ' adding to favorites. The same toggle repeats in the branches below.
                            If gOfflineMode = True Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                            BtnEditDatabaseFile.Visibility = BarItemVisibility.Always
                            BtnDeleteDatabaseFile.Visibility = BarItemVisibility.Always
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Always
                            PMDatabaseFiles.ShowPopup(MousePos, tv)
                        ElseIf SelectedNode.GetValue(0) = "no" Then
                            BtnDeleteCommandTable.Visibility = BarItemVisibility.Never
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Never
                            BtnEditCommandTable.Visibility = BarItemVisibility.Never
                            BtnEditCommandTableDescription.Visibility = BarItemVisibility.Never

                            BtnAddCommandTable.Visibility = BarItemVisibility.Always
                            BtnImportCommandTable.Visibility = BarItemVisibility.Always

                            PMCommandTables.ShowPopup(MousePos, tv)
                        ElseIf SelectedNode.ParentNode.GetValue(0) = "report" Then
                            PMExpressions.ShowPopup(MousePos, tv)
                        ElseIf SelectedNode.ParentNode.GetValue(0) = "dbf" Then
                            PMDBFs.ShowPopup(MousePos, tv)
                        Else
                            ' Any other parent value is treated as a connection key. If no such
                            ' connection exists, or it uses schema prefixes, no menu is shown at
                            ' this depth.
                            If clsMarsData.ConStr.Exists(SelectedNode.ParentNode.GetValue(0)) Then
                                If clsMarsData.ConStr.PrefixSchema(SelectedNode.ParentNode.GetValue(0)) = True Then
                                    Return
                                Else
                                    If gOfflineMode = True Then
                                        BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                                    Else
                                        BtnAddFavorite.Visibility = BarItemVisibility.Always
                                    End If

                                    RibbonPageGroupTablesAndFields.Visible = True
                                    PMTable.ShowPopup(MousePos, tv)
                                End If
                            End If
                        End If
                    ElseIf iLevel = 2 Then
                        ' A depth-2 node under a "yes" grandparent only sets the favorite item and
                        ' the ribbon group. No popup is shown for it.
                        If SelectedNode.ParentNode.ParentNode.GetValue(0) = "yes" Then
                            If gOfflineMode = True Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                        ElseIf SelectedNode.ParentNode.GetValue(0) = "no" Then
                            BtnDeleteCommandTable.Visibility = BarItemVisibility.Always
                            BtnEditCommandTable.Visibility = BarItemVisibility.Always
                            BtnEditCommandTableDescription.Visibility = BarItemVisibility.Always
                            BtnAddCommandTable.Visibility = BarItemVisibility.Never
                            BtnImportCommandTable.Visibility = BarItemVisibility.Never
                            BtnRenameCommandTable.Visibility = BarItemVisibility.Always

                            PMCommandTables.ShowPopup(MousePos, tv)
                        ElseIf SelectedNode.ParentNode.GetValue(0) = "report" Then
                            PMExpressions.ShowPopup(MousePos, tv)
                        ElseIf SelectedNode.ParentNode.GetValue(0) = "dbf" Then
                            PMDBFs.ShowPopup(MousePos, tv)
                        Else
                            If gOfflineMode = True Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            RibbonPageGroupTablesAndFields.Visible = True
                            PMTable.ShowPopup(MousePos, tv)
                        End If

                    End If
                Else
                    ' In single-database mode every test uses the selected connection's
                    ' PrefixSchema flag. At depth 0, the table menu appears either way, but
                    ' favorite items are added only when schemas are not prefixed.
                    If iLevel = 0 Then
                        If clsMarsData.ConStr.PrefixSchema(clsMarsData.ConStr.SelectedConnection) Then
                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always

                            RibbonPageGroupTablesAndFields.Visible = True
                            PMTable.ShowPopup(MousePos, tv)
                        Else
                            If gOfflineMode = True Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always

                            RibbonPageGroupTablesAndFields.Visible = True
                            PMTable.ShowPopup(MousePos, tv)
                        End If
                    ElseIf iLevel = 1 Then
                        ' Depth 1 shows the table menu with favorites only when schemas are
                        ' prefixed. Other depth-1 cases and every deeper node show nothing.
                        If clsMarsData.ConStr.PrefixSchema(clsMarsData.ConStr.SelectedConnection) Then
                            If gOfflineMode = True Then
                                BtnRemoveFromFavorites.Visibility = BarItemVisibility.Always
                            Else
                                BtnAddFavorite.Visibility = BarItemVisibility.Always
                            End If

                            BtnLoadAllTables.Visibility = BarItemVisibility.Always
                            BtnExpandAllTables.Visibility = BarItemVisibility.Always
                            BtnCollapseAllTables.Visibility = BarItemVisibility.Always
                            BtnShowFavoriteDBTables.Visibility = BarItemVisibility.Always
                            BtnShowAllTables.Visibility = BarItemVisibility.Always
                            BtnFindTable.Visibility = BarItemVisibility.Always

                            RibbonPageGroupTablesAndFields.Visible = True
                            PMTable.ShowPopup(MousePos, tv)
                        End If
                    End If
                End If
            End If
        Catch : End Try

    End Sub
End Class
End Namespace
