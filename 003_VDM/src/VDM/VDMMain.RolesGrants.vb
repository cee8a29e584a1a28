' Ribbon commands that tag the focused filter node as a role or a user, plus helpers that read the
' shared connection work lists in Globals.Connections. The helpers check whether a connection is
' busy, log the contents of every list, and find empty entries in the search list. They only read
' those lists and Globals.Options, and write results through Globals.WriteLog. Each method
' swallows or logs its own exceptions, so a failure never reaches the ribbon or heartbeat caller.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Objects"

    ''' <summary>
    ''' Writes "Role" into the third column (index 2) of the focused TLFilter node, then moves focus
    ''' back to the tree list. If no node is focused, FocusedNode is Nothing and the exception is
    ''' swallowed, so the click does nothing.
    ''' </summary>
    Private Sub RoleTreeListToolStripMenuItem_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtWRRole.ItemClick
        Try

            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "Role")
            TLFilter.Focus()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same as the role command, but marks the focused node as "User". Failures, such as having no
    ''' focused node, are silently ignored.
    ''' </summary>
    Private Sub UserTreeListToolStripMenuItem_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtWREmail.ItemClick
        Try

            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "User")
            TLFilter.Focus()

        Catch ex As Exception

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Returns True when the connection is found in any of seven work lists, checked in a fixed
    ''' order. Only the first list that matches is logged, with its own code, and only when
    ''' WriteHeartBeat is on. For example, a connection in both LoadingSchemas and
    ''' ConnectionsInLinking logs only the LoadingSchemas code. Any exception, such as a list
    ''' changing during Contains, falls through to False, so busy checks fail toward "not busy".
    ''' </summary>
    Private Function IsConnectionBusy(connection As ConnectionSchema) As Boolean
        Try
            If Globals.Connections.LoadingConnectionTables.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117893, connection)
                End If
                Return True
            ElseIf Globals.Connections.LoadingTableFields.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117894, connection)
                End If
                Return True
            ElseIf Globals.Connections.ConnectionsInSearch.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117895, connection)
                End If
                Return True
            ElseIf Globals.Connections.LoadingSchemas.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117896, connection)
                End If
                Return True
            ElseIf Globals.Connections.ConnectionsTryingToOpen.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117897, connection)
                End If
                Return True
            ElseIf Globals.Connections.ConnectionsTryingToReopen.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117898, connection)
                End If
                Return True
            ElseIf Globals.Connections.ConnectionsInLinking.Contains(connection) Then
                If Globals.Options.WriteHeartBeat Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & connection.ConnectionName & "", False, "", "", 117899, connection)
                End If
                Return True
            End If
        Catch ex As Exception

        End Try
        ' Reached when no list holds the connection or when a check threw.
        Return False
    End Function

    ''' <summary>
    ''' Writes one log entry for each of eight work lists, each with its own code, in a fixed order.
    ''' An entry is written even when its list is empty, so each call always produces the full set.
    ''' All entries are tied to the currently selected connection.
    ''' </summary>
    Private Sub LogHeartbeatQueues()
        Try
            ' Resolved once and reused for every entry below.
            Dim connection As ConnectionSchema = Globals.Connections.ReturnConnection(Globals.Connections.SelectedConnection)
            Dim message As String = ""
            ' Each entry's message is built from the ConnectionName of every item in its list, in
            ' list order.
            If Globals.Connections.ConnectionsInHeartbeat.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.ConnectionsInHeartbeat.Count - 1
                    message = message & "" & Globals.Connections.ConnectionsInHeartbeat(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37892, connection)

            message = ""
            If Globals.Connections.LoadingConnectionTables.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.LoadingConnectionTables.Count - 1
                    message = message & "" & Globals.Connections.LoadingConnectionTables(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37893, connection)

            message = ""
            If Globals.Connections.LoadingTableFields.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.LoadingTableFields.Count - 1
                    message = message & "" & Globals.Connections.LoadingTableFields(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37894, connection)

            message = ""
            ' Only the search list has its own guard. If reading it fails, the error is logged
            ' under a separate code, and the partial message is still logged. The remaining lists
            ' are then processed.
            Try
                If Globals.Connections.ConnectionsInSearch.Count > 0 Then
                    For i As Integer = 0 To Globals.Connections.ConnectionsInSearch.Count - 1
                        message = message & "" & Globals.Connections.ConnectionsInSearch(i).ConnectionName
                    Next
                End If
            Catch ex As Exception
                Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, ex.Message, False, "", "", 47895, connection)
            End Try
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37895, connection)

            message = ""
            If Globals.Connections.LoadingSchemas.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.LoadingSchemas.Count - 1
                    message = message & "" & Globals.Connections.LoadingSchemas(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37896, connection)

            message = ""
            If Globals.Connections.ConnectionsTryingToOpen.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.ConnectionsTryingToOpen.Count - 1
                    message = message & "" & Globals.Connections.ConnectionsTryingToOpen(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37897, connection)

            message = ""
            If Globals.Connections.ConnectionsTryingToReopen.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.ConnectionsTryingToReopen.Count - 1
                    message = message & "" & Globals.Connections.ConnectionsTryingToReopen(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37898, connection)

            message = ""
            If Globals.Connections.ConnectionsInLinking.Count > 0 Then
                For i As Integer = 0 To Globals.Connections.ConnectionsInLinking.Count - 1
                    message = message & "" & Globals.Connections.ConnectionsInLinking(i).ConnectionName
                Next
            End If
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, message, False, "", "", 37899, connection)
        Catch ex As Exception
            ' An error in any other list stops the remaining entries. The exception text is
            ' logged, with the selected connection resolved again.
            Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, ex.Message, False, "", "", 47896, Globals.Connections.ReturnConnection(Globals.Connections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Scans ConnectionsInSearch for a Nothing entry. It logs the index of the first one found and
    ''' returns True without checking further items. An empty list, or any exception during the
    ''' scan, gives False.
    ''' </summary>
    Private Function HasNullSearchConnection() As Boolean
        Try
            For i As Integer = 0 To Globals.Connections.ConnectionsInSearch.Count - 1
                If Globals.Connections.ConnectionsInSearch(i) Is Nothing Then
                    Globals.WriteLog(Globals.CurrentUser, Globals.ActiveView.View.ViewName, "" & CStr(i) & "", False, "", "", 51000, Globals.Connections.ReturnConnection(Globals.Connections.SelectedConnection))
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

End Class
End Namespace
