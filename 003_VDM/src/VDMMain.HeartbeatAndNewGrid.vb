' Runs a timer-driven heartbeat that tests each connection in the background. A connection is
' skipped while it sits in any of the busy lists in AppConnections, and a reopen starts when a
' test fails. ConnectionsInHeartbeat is the shared list that keeps tests from overlapping: the
' tick adds a connection before calling StartHeartbeat, and StartHeartbeat removes it after a
' passing test. An idle timer closes open connections, and ribbon handlers insert a filter token,
' set a select-top limit and add named grid views to the details or summary grid. Option Compare
' Text makes the string comparisons here ignore case.
Option Compare Text

Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.Utils.Win
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.Serializing
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.ToolbarForm
Imports System.Threading.Tasks

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns True when con is in any of the seven busy lists, checked in the same order as the
    ''' tick's ElseIf chain. Only the first match is logged, and only when WriteHeartBeat is set. If
    ''' no list holds con, or a check throws, control reaches End Function and the Boolean default
    ''' False is returned.
    ''' </summary>
    Private Function SecondaryInUseCheck(ByVal con As ConnectionSchema) As Boolean

        Try

            If AppConnections.LoadingConnectionTables.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is retrieving tables (Secondary Check).", False, "", "Info", 117893, con, Nothing)

                End If

                ' Returning here stops the later checks, so a connection in several lists logs a
                ' single reason.
                Return True

            End If

            If AppConnections.LoadingTableFields.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is retrieving fields (Secondary Check).", False, "", "Info", 117894, con, Nothing)

                End If

                Return True

            End If

            If AppConnections.ConnectionsInSearch.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is being used in view being searched (Secondary Check).", False, "", "Info", 117895, con, Nothing)

                End If

                Return True

            End If

            If AppConnections.LoadingSchemas.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is being used to retrieve a table schema (Secondary Check).", False, "", "Info", 117896, con, Nothing)

                End If

                Return True

            End If

            If AppConnections.ConnectionsTryingToOpen.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is attempting to open (Secondary Check).", False, "", "Info", 117897, con, Nothing)

                End If

                Return True

            End If

            If AppConnections.ConnectionsTryingToReopen.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is attempting to re-open (Secondary Check).", False, "", "Info", 117898, con, Nothing)

                End If

                Return True

            End If

            If AppConnections.ConnectionsInLinking.Contains(con) Then

                If VDMSettings.WriteHeartBeat Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & con.ConnectionName & ", connection is populating tables (Secondary Check).", False, "", "Info", 117899, con, Nothing)

                End If

                Return True

            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Writes one Info log line per busy list, naming the connections in it, whether or not
    ''' WriteHeartBeat is set. Each name is appended as ", " plus the name, so a list holding A and
    ''' B logs "Connections in use from Heartbeat: , A, B". An empty list logs the label alone.
    ''' </summary>
    Private Sub WriteConnections()

        Try

            ' The selected connection is passed to every WriteLog call below as context; it is not
            ' one of the listed connections.
            Dim con As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

            Dim Message As String = "Connections in use from Heartbeat: "

            If AppConnections.ConnectionsInHeartbeat.Count > 0 Then

                For i As Integer = 0 To AppConnections.ConnectionsInHeartbeat.Count - 1

                    Message = Message & ", " & AppConnections.ConnectionsInHeartbeat(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37892, con, Nothing)

            Message = "Connections in use from Loading Tables: "

            If AppConnections.LoadingConnectionTables.Count > 0 Then

                For i As Integer = 0 To AppConnections.LoadingConnectionTables.Count - 1

                    Message = Message & ", " & AppConnections.LoadingConnectionTables(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37893, con, Nothing)

            Message = "Connections in use from Loading Fields: "

            If AppConnections.LoadingTableFields.Count > 0 Then

                For i As Integer = 0 To AppConnections.LoadingTableFields.Count - 1

                    Message = Message & ", " & AppConnections.LoadingTableFields(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37894, con, Nothing)

            Message = "Connections in use from view being searched: "

            ' The search list gets its own Try because a Nothing entry makes ConnectionName throw.
            ' That error is logged with code 47895, the names gathered so far are still logged
            ' below, and the remaining lists are still written.
            Try

                If AppConnections.ConnectionsInSearch.Count > 0 Then

                    For i As Integer = 0 To AppConnections.ConnectionsInSearch.Count - 1

                        Message = Message & ", " & AppConnections.ConnectionsInSearch(i).ConnectionName

                    Next

                End If

            Catch ex As Exception

                WriteLog(ProcessID, RunInfo.View.ViewName, ex.Message, False, "", "Info", 47895, con, Nothing)

            End Try

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37895, con, Nothing)

            Message = "Connections in use from Loading Schemas: "

            If AppConnections.LoadingSchemas.Count > 0 Then

                For i As Integer = 0 To AppConnections.LoadingSchemas.Count - 1

                    Message = Message & ", " & AppConnections.LoadingSchemas(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37896, con, Nothing)

            Message = "Connections in use from Trying to Open: "

            If AppConnections.ConnectionsTryingToOpen.Count > 0 Then

                For i As Integer = 0 To AppConnections.ConnectionsTryingToOpen.Count - 1

                    Message = Message & ", " & AppConnections.ConnectionsTryingToOpen(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37897, con, Nothing)

            Message = "Connections in use from Trying to Reopen: "

            If AppConnections.ConnectionsTryingToReopen.Count > 0 Then

                For i As Integer = 0 To AppConnections.ConnectionsTryingToReopen.Count - 1

                    Message = Message & ", " & AppConnections.ConnectionsTryingToReopen(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37898, con, Nothing)

            Message = "Connections in use from Linking: "

            If AppConnections.ConnectionsInLinking.Count > 0 Then

                For i As Integer = 0 To AppConnections.ConnectionsInLinking.Count - 1

                    Message = Message & ", " & AppConnections.ConnectionsInLinking(i).ConnectionName

                Next

            End If

            WriteLog(ProcessID, RunInfo.View.ViewName, Message, False, "", "Info", 37899, con, Nothing)

        Catch ex As Exception

            ' Errors outside the inner Try end the dump early, so the lists after the failing one
            ' are not logged.
            WriteLog(ProcessID, RunInfo.View.ViewName, ex.Message, False, "", "Info", 47896, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Scans ConnectionsInSearch for a Nothing entry and returns True at the first one, logging its
    ''' index. An empty list, a list with no Nothing entries, or an exception during the scan all
    ''' reach End Function and return the default False.
    ''' </summary>
    Private Function CheckNullSearch() As Boolean

        Try

            For i As Integer = 0 To AppConnections.ConnectionsInSearch.Count - 1

                If AppConnections.ConnectionsInSearch(i) Is Nothing Then

                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in 'ConnectionsInSearch' list at location: " & i & ", has been lost.  Skipping Heartbeat until view being searched is completed.", False, "", "Info", 51000, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                    Return True

                End If

            Next

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Each tick does nothing but log when there are no connections. Otherwise it dumps the busy
    ''' lists when a search holds connections, and then walks every connection unless
    ''' CheckNullSearch found a lost search entry. A connection is tested only when it is in none of
    ''' the busy lists. The ElseIf chain logs just the first list that holds it.
    ''' </summary>
    Private Sub TmrHeartbeat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrHeartbeat.Tick
        Try

            If AppConnections.Connections.Count > 0 Then
                If VDMSettings.WriteHeartBeat Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Starting Heartbeat.", False, "", "Info", 3161, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End If

                If AppConnections.ConnectionsInSearch.Count > 0 Then

                    ' The list dump is tied to an active search so that the search-related skips
                    ' below can be traced in the log.
                    WriteConnections()

                End If

                ' A Nothing entry in the search list skips the whole per-connection pass for this
                ' tick, not just one connection, so no connection is tested until the search list
                ' is clear.
                If CheckNullSearch() = False Then

                    For i As Integer = 0 To AppConnections.Connections.Count - 1
                        ' With Option Compare Text this name match ignores case, so "database
                        ' files" is skipped as well; the empty Then branch is the skip.
                        If AppConnections.Connections(i).ConnectionName = "Database Files" Then

                        Else
                            ' Membership here means an earlier test of this connection has not yet
                            ' removed it, so skipping keeps at most one test per connection
                            ' running.
                            If AppConnections.ConnectionsInHeartbeat.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", another is in progress.", False, "", "Info", 17892, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.LoadingConnectionTables.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is retrieving tables.", False, "", "Info", 17893, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.LoadingTableFields.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is retrieving fields.", False, "", "Info", 17894, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.ConnectionsInSearch.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is being used in view being searched.", False, "", "Info", 17895, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.LoadingSchemas.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is being used to retrieve a table schema.", False, "", "Info", 17896, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.ConnectionsTryingToOpen.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is attempting to open.", False, "", "Info", 17897, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.ConnectionsTryingToReopen.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is attempting to re-open.", False, "", "Info", 17898, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            ElseIf AppConnections.ConnectionsInLinking.Contains(AppConnections.Connections(i)) Then

                                If VDMSettings.WriteHeartBeat Then

                                    WriteLog(ProcessID, RunInfo.View.ViewName, "Skipping Heartbeat for connection: " & AppConnections.Connections(i).ConnectionName & ", connection is populating tables.", False, "", "Info", 17899, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                                End If

                            Else

                                ' The add must come before StartHeartbeat. StartHeartbeat is an
                                ' Async Sub that returns to this loop at its first Await, and the
                                ' entry is what makes later ticks skip this connection until
                                ' StartHeartbeat removes it.
                                AppConnections.ConnectionsInHeartbeat.Add(AppConnections.Connections(i))
                                StartHeartbeat(AppConnections.Connections(i))

                            End If
                        End If
                    Next

                End If

                ' Runs in the same tick that starts the tests and does not wait for them, so it
                ' shows the selected connection's state before any result from this tick.
                SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)

            ElseIf VDMSettings.WriteHeartBeat Then

                WriteLog(ProcessID, RunInfo.View.ViewName, "No connections active for heartbeat.", False, "", "Info", 3161, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End If
        Catch ex As Exception
            ' An exception ends the loop, so connections after the failing one are not tested
            ' until the next tick.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error checking connection during heartbeat. " + ex.Message, False, "", "Error", 3156, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Async Sub: the caller cannot await it and its exceptions do not reach the tick's Try. The
    ''' test runs on the thread pool, and the code after Await resumes on the captured context. A
    ''' failed test starts a reopen only when the connection's name is not already in
    ''' ReopenConnectionQueue.
    ''' </summary>
    Private Async Sub StartHeartbeat(ByVal Con As ConnectionSchema)

        If VDMSettings.WriteHeartBeat Then
            WriteLog(ProcessID, RunInfo.View.ViewName, "Checking Heartbeat.", False, "", "Info", 3167, Con)
        End If

        Dim HeartbeatResult As Boolean = Await GetHeartBeatAsync(Con)

        If HeartbeatResult = False Then

            If AppConnections.ReopenConnectionQueue.Contains(Con.ConnectionName) = False Then

                ' CoV connections reopen through StartCoVReopen and all others through StartReopen
                ' by name. Both SharedFolder branches make the same call, so that flag does not
                ' change the outcome here.
                If Con.ConnectionType = ConnectionSchema.ConnectionTypeEnum.CoV Then

                    If Con.SharedFolder Then

                        StartCoVReopen(Con)

                    Else

                        StartCoVReopen(Con)

                    End If

                Else

                    StartReopen(Con.ConnectionName)

                End If

            End If

        Else

            ' A successful test removes the connection from ConnectionsInHeartbeat here; after a
            ' failed one StartReopen takes it off the list before it reopens.
            AppConnections.ConnectionsInHeartbeat.Remove(Con)

        End If

    End Sub
    ''' <summary>
    ''' Runs AppConnections.ReopenConnection for the connection's name on a thread-pool thread and
    ''' passes back its Boolean result as the task's value.
    ''' </summary>
    Public Function ReopenConnectionAsync(ByVal Con As ConnectionSchema) As Task(Of Boolean)

        Return Task.Run(Function()

                            Return AppConnections.ReopenConnection(Con.ConnectionName)

                        End Function)

    End Function
    ''' <summary>
    ''' Wraps RunHeartBeat in Task.Run so the connection test does not block the thread that raised
    ''' the timer tick.
    ''' </summary>
    Private Function GetHeartBeatAsync(ByVal Con As ConnectionSchema) As Task(Of Boolean)

        Return Task.Run(Function() RunHeartBeat(Con))

    End Function

    ''' <summary>
    ''' Returns TestConnection's result for the connection's name. An exception counts as a pass
    ''' (True), so an error while testing never starts a reopen, and StartHeartbeat removes the
    ''' connection from ConnectionsInHeartbeat as for a real pass.
    ''' </summary>
    Private Function RunHeartBeat(ByVal con As ConnectionSchema) As Boolean
        Try

            Return AppConnections.TestConnection(con.ConnectionName)

        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Acts only when PersistentConnection is off and tmrVDM is not running. The And operator
    ''' evaluates both settings every tick. Each connection reported open is closed, and then this
    ''' timer disables itself so it does not fire again until Enabled is set once more.
    ''' </summary>
    Private Sub TmrIdleTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrIdleTimeout.Tick
        If VDMSettings.PersistentConnection = False And tmrVDM.Enabled = False Then
            Try
                WriteLog(ProcessID, RunInfo.View.ViewName, "Session idle time reached.", False, "", "Info", 3160, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                For i As Integer = 0 To AppConnections.Connections.Count - 1
                    If AppConnections.ConnectionOpen(AppConnections.Connections(i).ConnectionName) = True Then
                        AppConnections.CloseConnection(AppConnections.Connections(i).ConnectionName)
                    End If
                Next

                ' Disabling comes after the close loop, so if a close throws, the timer stays
                ' enabled and the next tick tries the remaining connections again.
                TmrIdleTimeout.Enabled = False

                SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)

                ' The status refresh and tree image reset run only after every connection has been
                ' closed, so they show the closed state.
                ResetTVFilesImages()

            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error during Idle Timeout. " & ex.Message, False, "", "Error", 3700, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

            End Try

        End If

    End Sub

    Private Sub BtnAtWRUsername_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWRUsername.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@WRUsername")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checking the box sets SelectTopTenEnabled before the dialog, so each way out that does not
    ''' produce a number must reset it. An empty answer unchecks the box. CInt turns "25" into 25
    ''' and rounds "2.6" to 3, while a non-numeric answer throws and the catch unchecks and
    ''' disables. If clearing Checked raises this event again, the Else branch runs and changes
    ''' nothing more.
    ''' </summary>
    Private Sub ChkSelectTop_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkSelectTop.CheckedChanged
        Try
            If chkSelectTop.Checked Then
                SelectTopTenEnabled = True
                Dim InputBox As New VDMInputBox
                InputBox.InputQuestion = "Enter the amount of records you would like to select."
                InputBox.InputType = "Select Top Records"
                InputBox.ShowDialog()
                If InputBox.InputValue <> "" Then
                    SelectTopTenAmount = CInt(InputBox.InputValue)
                Else
                    chkSelectTop.Checked = False
                    SelectTopTenEnabled = False
                End If
            Else
                chkSelectTop.Checked = False
                SelectTopTenEnabled = False
            End If
        Catch ex As Exception
            SelectTopTenEnabled = False
            chkSelectTop.Checked = False
        End Try
    End Sub

    ''' <summary>
    ''' An empty name from the dialog ends the handler with no change. Otherwise the new view is
    ''' added to whichever grid the selected page shows, its starting layout is stored in the run's
    ''' view, it becomes that grid's MainView, and the grid list, field formatting and
    ''' pending-changes state are updated.
    ''' </summary>
    Private Sub BtnAddNewGrid_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddNewGrid.ItemClick
        Try
            Dim newGridName As String = ""

            Dim InputBox = New VDMInputBox
            InputBox.InputQuestion = "Please enter a name for the new grid."
            InputBox.InputType = "Enter Grid Name"
            InputBox.ShowDialog()
            newGridName = InputBox.InputValue

            ' The view is created before the name is checked, so it exists even when an empty name
            ' leaves it out of every grid.
            Dim newGrid As GridView = CreateGridView()
            If newGridName <> "" Then
                If NavigationFrameMain.SelectedPage Is NavPageDetails Then


                    If CheckIfViewExists(dvgReportResults, newGridName) = True Then

                        ' A repeated name gets the view count plus one added to it, counting on
                        ' while that name is taken too. For example, "Sales" with 3 views already
                        ' present becomes "Sales4".
                        Dim suffix As Integer = dvgReportResults.ViewCollection.Count + 1
                        Do While CheckIfViewExists(dvgReportResults, newGridName & suffix)
                            suffix += 1
                        Loop
                        newGridName = newGridName & suffix

                    End If
                    newGrid.Name = newGridName

                    ' The grid's starting view, when still named "GridView1", is put into
                    ' ViewCollection if it is not already there. That way CheckIfViewExists and
                    ' any later switch can find it alongside the views added here.
                    If dvgReportResults.MainView.Name = "GridView1" Then
                        If dvgReportResults.ViewCollection.Contains(dvgReportResults.MainView) = False Then
                            dvgReportResults.ViewCollection.Add(dvgReportResults.MainView)
                        End If
                    End If
                    dvgReportResults.ViewCollection.Add(newGrid)
                    Dim newAlternateDVG As New AlternateDVG
                    newAlternateDVG.Name = newGrid.Name
                    ' The layout is saved right after creation, before this view is shown. With
                    ' StoreAllOptions and StoreAppearance on, the stream records the options
                    ' CreateGridView set. It goes into AlternateDetails under the same name, so
                    ' the stored entry and the view share the suffixed name.
                    newGrid.SaveLayoutToStream(newAlternateDVG.MemStream, OptionsLayoutBase.FullLayout)
                    RunInfo.ReturnView().AlternateDetails.Add(newAlternateDVG)

                    ' Making the new view the MainView displays it; the datatype images are then
                    ' applied for BindingTableFiltered.
                    dvgReportResults.MainView = newGrid

                    ApplyDetailDataTypeImages(AppConnections.BindingTableFiltered)

                ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                    ' Mirrors the details branch for the summary grid, with its own suffix count.
                    ' There the starting view is "GridView2", the layout goes to AlternateSummary,
                    ' and the images come from dtSummaryFiltered.
                    If CheckIfViewExists(dvgSummary, newGridName) = True Then

                        Dim suffix As Integer = dvgSummary.ViewCollection.Count + 1
                        Do While CheckIfViewExists(dvgSummary, newGridName & suffix)
                            suffix += 1
                        Loop
                        newGridName = newGridName & suffix

                    End If
                    newGrid.Name = newGridName

                    If dvgSummary.MainView.Name = "GridView2" Then
                        If dvgSummary.ViewCollection.Contains(dvgSummary.MainView) = False Then
                            dvgSummary.ViewCollection.Add(dvgSummary.MainView)
                        End If
                    End If
                    dvgSummary.ViewCollection.Add(newGrid)
                    Dim newAlternateDVG As New AlternateDVG
                    newAlternateDVG.Name = newGrid.Name
                    newGrid.SaveLayoutToStream(newAlternateDVG.MemStream, OptionsLayoutBase.FullLayout)
                    RunInfo.ReturnView().AlternateSummary.Add(newAlternateDVG)

                    dvgSummary.MainView = newGrid

                    ApplySummaryDataTypeImages(dtSummaryFiltered)

                ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                End If
                ' The combo entry uses newGrid.Name, which already has any count suffix, so the
                ' list matches the view name. The pivot page adds no view, so no entry.
                If newGrid.Name <> "" Then
                    CmbGrids.Items.Add(newGrid.Name)
                    BarEditItemCmbGrid.EditValue = newGrid.Name
                End If
                ' These steps run for every non-empty name, on the pivot page too. Fields are
                ' formatted from the VoV when RunInfo.IsVoV is set, and from the View otherwise.
                UpdateRenameGridButtonState()
                If RunInfo.IsVoV Then
                    FormatDataGridViews.FormatDVGFields(RunInfo.VoV)
                Else
                    FormatDataGridViews.FormatDVGFields(RunInfo.View)
                End If

                ' Detail images are applied again here whichever page was chosen, even after the
                ' details branch already applied them.
                ApplyDetailDataTypeImages(AppConnections.BindingTableFiltered)
                ChangesMade()
            End If

        Catch ex As Exception
            ' Any failure in adding the view is shown to the user in a message box instead of
            ' being logged.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the view shared by both grids. It is read-only (no edit, add or delete), selects
    ''' multiple cells, always shows group footers and the footer, and keeps fixed column widths
    ''' with the horizontal scroll bar always visible, so wide results scroll instead of shrinking.
    ''' StoreAppearance and StoreAllOptions make SaveLayoutToStream include appearance and options,
    ''' and the datatype image collection is attached for the column images.
    ''' </summary>
    Private Function CreateGridView() As GridView
        Dim newGrid As New GridView
        newGrid.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
        newGrid.OptionsBehavior.AllowAddRows = DefaultBoolean.False
        newGrid.OptionsBehavior.Editable = False
        newGrid.OptionsLayout.StoreAppearance = True
        newGrid.OptionsLayout.StoreAllOptions = True
        newGrid.OptionsMenu.ShowGroupSummaryEditorItem = True
        newGrid.OptionsMenu.ShowAddNewSummaryItem = DefaultBoolean.True
        newGrid.OptionsMenu.ShowConditionalFormattingItem = True
        newGrid.OptionsPrint.AutoWidth = False
        newGrid.OptionsPrint.ExpandAllDetails = True
        newGrid.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
        newGrid.OptionsSelection.MultiSelect = True
        newGrid.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways
        newGrid.OptionsView.ColumnAutoWidth = False
        newGrid.OptionsView.ShowFooter = True
        newGrid.OptionsView.ShowGroupedColumns = True
        newGrid.OptionsView.ShowHorizontalLines = DefaultBoolean.True
        newGrid.OptionsView.ShowVerticalLines = DefaultBoolean.True
        newGrid.HorzScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Always
        newGrid.Images = SVGCollectionDatatypes
        Return newGrid
    End Function

    ''' <summary>
    ''' Linear scan of the grid's ViewCollection for a view with this name. Under Option Compare
    ''' Text, "sales" matches "Sales". An empty collection, no match, or an exception leaves rtn at
    ''' its default False.
    ''' </summary>
    Private Function CheckIfViewExists(ByVal Grid As GridControl, ByVal Name As String) As Boolean
        Dim rtn As Boolean
        Try
            For viewIndex As Integer = 0 To Grid.ViewCollection.Count - 1
                If Grid.ViewCollection.Item(viewIndex).Name = Name Then
                    rtn = True
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return rtn
    End Function

End Class
