' Keeps the main form's database connections alive and reacts to a few ribbon controls. On each
' heartbeat tick, when TestConnections reports False, every connection except "MTS" that no vLinks
' activity list (searching, loading, opening, linking) claims is added to ConnectionsInHeartbeat
' and gets a background test. The idle-timeout tick closes every open connection once, but only
' when connections are not persistent and tmrVDM is stopped. The remaining handlers put a username
' token into the filter tree and switch top-N row selection on or off. Option Compare Text makes
' string comparisons here case-insensitive, so "mts" and "MTS" are treated alike.
Option Compare Text
Imports DevExpress.Data.Filtering
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports NAudio.Wave
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Heartbeat Methods "
    Private Sub TmrHeartbeat_Tick(sender As Object, e As EventArgs) Handles TmrHeartbeat.Tick
        Try
            ' With no connections the tick only logs, and only when WriteHeartBeat is enabled.
            If VDM.vLinks.Connections.Count > 0 Then
                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating ", False, "", "Check Connections", 3161, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                ' Pending searches are cancelled before TestConnections runs whenever the search
                ' list is non-empty.
                If VDM.vLinks.ConnectionsInSearch.Count > 0 Then CancelConnectionSearches()
                If Not TestConnections() Then
                    For i As Integer = 0 To VDM.vLinks.Connections.Count - 1
                        ' This skips "MTS" in any letter case because of Option Compare Text.
                        If VDM.vLinks.Connections(i).ConnectionName <> "MTS" Then
                            ' The ElseIf chain stops at the first list that holds the connection,
                            ' so it logs exactly one busy reason (codes 17892 to 17899). A
                            ' connection in several lists is reported by whichever list is checked
                            ' first.
                            If VDM.vLinks.ConnectionsInHeartbeat.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Already Being Heartbeated", False, "", "Check Connections", 17892, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.LoadingConnectionTables.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Loading Tables", False, "", "Check Connections", 17893, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.LoadingTableFields.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Loading Fields", False, "", "Check Connections", 17894, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.ConnectionsInSearch.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " In Search", False, "", "Check Connections", 17895, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.LoadingSchemas.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Loading Schemas", False, "", "Check Connections", 17896, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.ConnectionsTryingToOpen.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Trying to open connection", False, "", "Check Connections", 17897, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.ConnectionsTryingToReopen.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " Trying to re-open connection", False, "", "Check Connections", 17898, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            ElseIf VDM.vLinks.ConnectionsInLinking.Contains(VDM.vLinks.Connections(i)) Then
                                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: " & VDM.vLinks.Connections(i).ConnectionName & " In Linking", False, "", "Check Connections", 17899, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
                            Else
                                ' The connection is marked before its test starts, so a later tick
                                ' finds it in ConnectionsInHeartbeat and does not start a second
                                ' test.
                                VDM.vLinks.ConnectionsInHeartbeat.Add(VDM.vLinks.Connections(i))
                                ' ReopenConnection is an Async Sub and returns at its first Await.
                                ' The loop therefore does not wait, and tests for several
                                ' connections can run at the same time.
                                ReopenConnection(VDM.vLinks.Connections(i))
                            End If
                        End If
                    Next
                End If
                ' This runs after the loop whether or not TestConnections succeeded, and it always
                ' ends the selected connection's transaction with False.
                VDM.EndTransaction(VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection), False)
            Else
                If VDM.Database.WriteHeartBeat Then VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Check: No Connections To Check", False, "", "Check Connections", 3161, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
            End If
        Catch ex As Exception
            ' Any exception in the tick is logged under code 3156 and swallowed, so later ticks
            ' still run.
            VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Error: " & ex.Message, False, "", "", 3156, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions thrown inside the awaited task are rethrown by Await and caught below, because an
    ''' Async Sub offers its caller nothing to observe.
    ''' </summary>
    Private Async Sub ReopenConnection(ConToCheck As ConnectionSchema)
        Try
            ' Task.Run unwraps the Task(Of Boolean) that ReopenConnectionAsync returns. The Await
            ' therefore yields the Boolean from vLinks.TestConnection.
            Dim TestResult As Boolean = Await Task.Run(Function() ReopenConnectionAsync(ConToCheck))
        Catch ex As Exception
            VDM.Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Heartbeating Error: " & ex.Message, False, "", "", 3156, VDM.vLinks.ReturnConnection(VDM.vLinks.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' This runs vLinks.TestConnection on a thread-pool thread. Unlike the private TestConnection
    ''' wrapper, it lets exceptions flow into the task, where they reach the Await in
    ''' ReopenConnection.
    ''' </summary>
    Public Function ReopenConnectionAsync(Con As ConnectionSchema) As Task(Of Boolean)
        Return Task.Run(Function() VDM.vLinks.TestConnection(Con.ConnectionName))
    End Function

    ''' <summary>
    ''' This goes through the private TestConnection, so an exception comes back as True rather than
    ''' a faulted task.
    ''' </summary>
    Private Function ReopenConnectionTask(ConToCheck As ConnectionSchema) As Task(Of Boolean)
        Return Task.Run(Function()
                            Return TestConnection(ConToCheck)
                        End Function)
    End Function

    ''' <summary>
    ''' Any exception is reported as True, the same as a failing test: TestConnection returns True
    ''' when the test fails.
    ''' </summary>
    Private Function TestConnection(connection As ConnectionSchema) As Boolean
        Try
            Return VDM.vLinks.TestConnection(connection.ConnectionName)
        Catch ex As Exception
            Return True
        End Try
    End Function

#End Region

#Region " Is Modified Timers "
    Private Sub TmrIdleTimeout_Tick(sender As Object, e As EventArgs) Handles TmrIdleTimeout.Tick
        ' Both conditions are evaluated because And does not short-circuit. Connections close only
        ' if they are not persistent and tmrVDM is not running.
        If Not VDM.Database.PersistentConnection And Not tmrVDM.Enabled Then
            Try
                Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Idle Session Timeout Event", False, "", "Check Connections", 3160, vLinks.ReturnConnection(vLinks.SelectedConnection))
                For i As Integer = 0 To vLinks.Connections.Count - 1
                    ' Only connections that are currently open are closed, so closed ones are not
                    ' closed again.
                    If vLinks.ConnectionOpen(vLinks.Connections(i).ConnectionName) Then
                        vLinks.CloseConnection(vLinks.Connections(i).ConnectionName)
                    End If
                Next
                ' The timer turns itself off after one run, so closing happens once until Enabled
                ' is set again.
                TmrIdleTimeout.Enabled = False
                EndTransaction(vLinks.ReturnConnection(vLinks.SelectedConnection), False)
                ' The file tree images are reset only after every connection has been closed and
                ' the transaction ended.
                ResetTVFilesImages()

            Catch ex As Exception
                Logging(VDM.CurrentUser, VDM.MainForm.View.ViewName, "Check Connection Error: " & ex.Message, False, "", "", 3700, vLinks.ReturnConnection(vLinks.SelectedConnection))
            End Try
        End If
    End Sub
#End Region

#Region "TL Filter"
    Private Sub btnAtWRUsername_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtWRUsername.ItemClick
        Try
            ' Column index 2 of the focused node receives the literal "@WRUsername". With no
            ' focused node this throws, and the empty Catch ignores it.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@WRUsername")
            TLFilter.Focus()   'this causes the column to refresh the edit value
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "View"
    Private Sub chkSelectTop_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkSelectTop.CheckedChanged
        Try
            If chkSelectTop.Checked Then
                ' The flag is set before the dialog opens, so it stays True if the number cannot
                ' be stored.
                VDM.OnlySelectTop = True
                Dim diTopRows As New VDMInputBox With {.InputQuestion = "Enter the number of records to select", .InputType = "Integer"}
                Dim dr As System.Windows.Forms.DialogResult
                dr = diTopRows.ShowDialog
                ' Empty input, such as a cancelled dialog, undoes the selection. For example,
                ' "250" gives SelectTopNumberOfRecords = 250. A value CInt cannot convert throws
                ' into the empty Catch, leaving the previous number in place.
                If diTopRows.InputValue <> "" Then
                    VDM.SelectTopNumberOfRecords = CInt(diTopRows.InputValue)
                Else
                    ' Clearing Checked raises CheckedChanged again; that call takes the Else
                    ' branch and just clears the flag a second time.
                    chkSelectTop.Checked = False
                    VDM.OnlySelectTop = False
                End If
            Else
                chkSelectTop.Checked = False
                VDM.OnlySelectTop = False
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region


End Class
End Namespace
