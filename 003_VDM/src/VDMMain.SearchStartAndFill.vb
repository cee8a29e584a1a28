' Runs a view search across one or more connections and hands the result back to the form.
' InitializeSearch resets the shared search state in GlobalVars, picks the connections to query,
' starts one FillData task per connection and blocks until they all finish. Each FillData waits
' for its connection to be free, records it in ConnectionsInSearch under a shared lock, tests or
' reopens it, and runs StartPrep, which builds the query, refreshes file-backed tables, sends the
' query and applies client-side formulas. When several connections are involved, their results are
' bulk-copied into session temp tables on one SQL Server connection and joined there; otherwise
' the single connection's result is copied. UI work is posted back through BeginInvoke. Option
' Compare Text makes every = and <> string test here case-insensitive; String.Contains and Replace
' stay ordinal and case-sensitive.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports Microsoft.Data.SqlClient

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Posted by InitializeSearch in view-SQL mode once every FillData task has ended, whether the
    ''' tasks succeeded or failed.
    ''' </summary>
    Public FinishGetSQLQuery As New MethodInvoker(AddressOf FinishGetData)
    ''' <summary>
    ''' Posted after a successful search, once BindingTable holds the result to bind.
    ''' </summary>
    Public CallDataBindToDataGrid As New MethodInvoker(AddressOf BindingData)
    ''' <summary>
    ''' Posted when a search faults, throws during the merge, or ends with SearchAbortRequested set.
    ''' </summary>
    Public SearchFailed As New MethodInvoker(AddressOf SearchFailedToExecute)
    ''' <summary>
    ''' Read by StartPrep: when False, the query is prepared and UDF placeholders are substituted as
    ''' in view-SQL mode, but nothing is sent.
    ''' </summary>
    Dim ExecuteQuery As Boolean
    ''' <summary>
    ''' Shared, so one lock covers every VDMMain instance. It guards ConnectionsInSearch, which
    ''' concurrent FillData tasks add to and remove from.
    ''' </summary>
    Private Shared ReadOnly ConnectionsInSearchLock As New Object

    ''' <summary>
    ''' Blocks the calling thread on Task.Wait until every FillData task ends. Results and failures
    ''' reach the form only through the posted delegates.
    ''' </summary>
    Private Sub InitializeSearch()
        If Not GlobalVars.RunInfo.IsVoV Then ResetBadges()
        ' Cleared before any task starts, so the abort checks in StartPrep react only to an abort
        ' raised during this search.
        GlobalVars.AppConnections.SearchAbortRequested = False
        Dim RunTasks As New List(Of Task)
        ' A fresh list for this search; the Faulted branch below reads these entries to report
        ' each failed connection.
        GlobalVars.QueriesFailed = New List(Of QueryError)
        UpdateReportDatabase()
        Dim ReportConnections As List(Of String) = RetrieveReportConnections()
        ' In view-SQL mode the binding tables are kept, so the grid's current data survives a
        ' query preview.
        If GlobalVars.ViewSQLQuery = False Then
            GlobalVars.AppConnections.BindingTable = New DataTable
            GlobalVars.AppConnections.BindingTableFiltered = New DataTable
        End If

        ' Remembers the selection before it may be switched to the SavedData placeholder below.
        GlobalVars.AppConnections.OriginalConnection = GlobalVars.AppConnections.SelectedConnection
        ' Saved data registers a placeholder connection and selects it. The multi-database branch
        ' is then skipped, so one FillData runs against SavedData.
        If GlobalVars.HasSavedData Then
            RestoreSavedMultiQueryDataSet()
            GlobalVars.AppConnections.AddConnection("SavedData", "", "", "", "", "", False, "", "", False, "", False)
            GlobalVars.AppConnections.SelectedConnection = "SavedData"
        End If
        ' With one report connection it is handed to UpdateReportConnections. With none, the
        ' selected connection is used, and it becomes the only entry if the list is still empty
        ' afterwards. Example: a view whose tables name no connection ends up with the list
        ' [SelectedConnection].
        If GlobalVars.VDMSettings.MultipleDatabase And GlobalVars.HasSavedData = False Then
            If ReportConnections.Count = 1 Then
                UpdateReportConnections(ReportConnections(0))
            ElseIf ReportConnections.Count = 0 Then
                UpdateReportConnections(GlobalVars.AppConnections.SelectedConnection)
                ReportConnections = RetrieveReportConnections()
                If ReportConnections.Count = 0 Then
                    ReportConnections.Add(GlobalVars.AppConnections.SelectedConnection)
                End If
            End If
            For Each Con As String In ReportConnections
                ' An empty name stands for the selected connection. In VB each For Each iteration
                ' has its own Con, so every task lambda captures the value from its own iteration.
                If Con = "" Then Con = GlobalVars.AppConnections.SelectedConnection
                ' Ensures a Database Files connection object exists before the task looks it up.
                ' FillData has a separate branch for this name when its connection type is empty.
                If Con = "Database Files" Then
                    Dim field = GlobalVars.AppConnections.ReturnConnection(Con)
                    If field Is Nothing Then
                        field = New ConnectionSchema
                        field.ConnectionName = "Database Files"
                        GlobalVars.AppConnections.AddConnection(field)
                    End If
                End If
                ' The connection lookup happens inside the task. The tasks run in parallel on the
                ' thread pool.
                RunTasks.Add(Task.Run(Sub() FillData(GlobalVars.AppConnections.ReturnConnection(Con))))
            Next
        Else
            Dim SearchConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            RunTasks.Add(Task.Run(Sub() FillData(SearchConnection)))

        End If

        If GlobalVars.ViewSQLQuery = True Then

            ' WhenAll faults if any task faults. Wait then throws an AggregateException, which is
            ' swallowed, so the outcome is read from TaskWait.Status instead.
            Dim TaskWait As Task = Task.WhenAll(RunTasks.ToArray)
            Try
                TaskWait.Wait()
            Catch ex As Exception

            End Try

            ' Every task has ended by now, so the in-search list can be reset.
            GlobalVars.AppConnections.ConnectionsInSearch = New List(Of ConnectionSchema)
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connections In Search Cleared.", ASError:=False, Location:="", Type:="Info", ID:=27897, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

            If TaskWait.Status = TaskStatus.RanToCompletion Then

                ' Both status branches post the same callback, so a failed task does not change
                ' what view-SQL mode shows.
                Me.BeginInvoke(FinishGetSQLQuery)

            Else

                Me.BeginInvoke(FinishGetSQLQuery)

            End If

        Else

            ' As in the view-SQL path, exceptions from Wait are swallowed and the outcome comes
            ' from Status.
            Dim TaskWait As Task = Task.WhenAll(RunTasks.ToArray)
            Try
                TaskWait.Wait()
            Catch ex As Exception

            End Try
            If TaskWait.Status = TaskStatus.RanToCompletion Then

                Try
                    ' The server-side merge runs only for multi-database mode with more than one
                    ' report connection and no saved data. Every other successful case copies the
                    ' selected connection's Result at the else branch below.
                    If (GlobalVars.VDMSettings.MultipleDatabase AndAlso ReportConnections.Count > 1) And GlobalVars.HasSavedData = False Then
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Prepping for MDS Query", ASError:=False, Location:="", Type:="Info", ID:=33338, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        GlobalVars.AppConnections.SetMDSConnection()
                        Dim View As ViewInfo = GlobalVars.RunInfo.ReturnView()
                        ' Using disposes the connection object held in MDSConnection when the
                        ' block ends, so every merge relies on SetMDSConnection, called just
                        ' above, to supply it.
                        Using GlobalVars.AppConnections.MDSConnection
                            Dim com As SqlCommand = GlobalVars.AppConnections.MDSConnection.CreateCommand
                            'Create Link Statement and populate Links Tables
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Opening MDS Connection", ASError:=False, Location:="", Type:="Info", ID:=33342, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            ' Everything from here to the query runs on this one open connection.
                            ' The #-prefixed tables are SQL Server session temp tables and exist
                            ' only while this session stays open.
                            GlobalVars.AppConnections.MDSConnection.Open()
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Creating Link Statement", ASError:=False, Location:="", Type:="Info", ID:=33343, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            Dim LinkStatement As String = VDMLinking.CreateMultiDBLinkStatement
                            Dim DatabaseConnections As String = ""
                            ' For each connection, a temp table is created and the connection's
                            ' Results table is bulk-copied into it. Example: connection "Sales.EU"
                            ' gets table [#Sales_EU].
                            For i = 0 To ReportConnections.Count - 1
                                Dim ActiveConnectionName As String = ReportConnections(i)
                                Dim ActiveConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(ReportConnections(i))
                                Dim ActiveDataTable As DataTable
                                If Not ActiveConnection Is Nothing Then
                                    ' The table structure comes from SchemaTable when it has
                                    ' columns, otherwise from Results. The rows copied always come
                                    ' from Results.
                                    If ActiveConnection.SchemaTable.Columns.Count > 0 Then
                                        ActiveDataTable = ActiveConnection.SchemaTable
                                    Else

                                        ActiveDataTable = GlobalVars.AppConnections.Results(ReportConnections(i))
                                    End If

                                Else
                                    ActiveDataTable = GlobalVars.AppConnections.Results(ReportConnections(i))

                                End If

                                WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Creating MDS Tables", ASError:=False, Location:="", Type:="Info", ID:=33339, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                CreateMDBSQLTable(ActiveDataTable, GlobalVars.AppConnections.MDSConnection, ActiveConnectionName)
                                WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Inserting data", ASError:=False, Location:="", Type:="Info", ID:=33340, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                Using assx As New SqlBulkCopy(GlobalVars.AppConnections.MDSConnection)
                                ' 0 means no time limit for the bulk copy.
                                assx.BulkCopyTimeout = 0
                                assx.DestinationTableName = "[#" & ActiveConnectionName.Replace(".", "_") & "]"
                                WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Writing data to server", ASError:=False, Location:="", Type:="Info", ID:=33343, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                                assx.WriteToServer(GlobalVars.AppConnections.Results(ReportConnections(i)))
                                End Using
                                ' Builds a comma-separated list with no trailing comma. Example:
                                ' connections A and B.C give "[#A],[#B_C]".
                                If i = ReportConnections.Count - 1 Then
                                    DatabaseConnections = DatabaseConnections & "[#" & ActiveConnectionName.Replace(".", "_") & "]"
                                Else
                                    DatabaseConnections = DatabaseConnections & "[#" & ActiveConnectionName.Replace(".", "_") & "],"
                                End If
                            Next
                            ' Indexes are created only after all data is loaded.
                            CreateMDBSQLTableIndexes(GlobalVars.RunInfo.View.ReportTables, GlobalVars.AppConnections.MDSConnection)
                            CreateMDBSQLTableIndexesDestinationTables(GlobalVars.RunInfo.View.ReportTables, GlobalVars.AppConnections.MDSConnection)
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Checking for Implicit", ASError:=False, Location:="", Type:="Info", ID:=33341, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            ' Exit For leaves only the inner loop, so each report table's links
                            ' are checked up to its first Implicit link. The flag becomes True
                            ' when any such first link joins tables on different connections.
                            Dim HasImplicitReportLinks As Boolean = False
                            For Each ViewTable In GlobalVars.RunInfo.View.ReportTables
                                For Each Link In ViewTable.Links
                                    If Link.Type = "Implicit" Then
                                        If ReturnVDMTable(View, Link.SourceTable).Connection = ReturnVDMTable(View, Link.DestinationTable).Connection Then
                                            Exit For
                                        Else
                                            HasImplicitReportLinks = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                            Dim FilterStatement = ""
                            Dim Statement = ""
                            Dim SortStatement = ""
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Creating statement", ASError:=False, Location:="", Type:="Info", ID:=33342, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            Dim SelectStatement As String = CreateMDSSelectStatement(GlobalVars.RunInfo.View)
                            ' Implicit links that cross connections list all temp tables in FROM
                            ' and put the link conditions in WHERE. Otherwise the link statement
                            ' itself forms the FROM clause.
                            If HasImplicitReportLinks Then 'Implicit use from clause
                                FilterStatement = CreateFilterStatement(True, True, New ConnectionSchema(), False)
                                ' A second filter, built with both flags False, is kept globally.
                                ' Its parameter placeholders are substituted after the query runs.
                                GlobalVars.ExpressionFilterStatement = CreateFilterStatement(False, False, New ConnectionSchema(), False)
                                If FilterStatement = "" Then
                                    Statement = "SELECT " & SelectStatement & " FROM " & DatabaseConnections & " WHERE " & LinkStatement
                                Else
                                    Statement = "SELECT " & SelectStatement & " FROM " & DatabaseConnections & " WHERE " & FilterStatement & " AND " & LinkStatement
                                End If
                            Else 'No Implicit report links
                                FilterStatement = CreateFilterStatement(True, True, New ConnectionSchema(), False)
                                GlobalVars.ExpressionFilterStatement = CreateFilterStatement(False, False, New ConnectionSchema(), False)
                                If FilterStatement = "" Then
                                    Statement = "SELECT " & SelectStatement & " FROM " & LinkStatement
                                Else
                                    Statement = "SELECT " & SelectStatement & " FROM " & LinkStatement & " WHERE " & FilterStatement
                                End If
                            End If

                            ' Removes every double-quote character from the finished statement,
                            ' including any that appear inside filter values.
                            Statement = Statement.Replace("""", "")

                            ' Strips a trailing ", " fully. A leading one is cut with Mid, which
                            ' is 1-based, so only the comma goes. Example: ", A, B, " becomes ",
                            ' A, B", then " A, B", giving " Order By  A, B".
                            SortStatement = CreateSortStatement(New ConnectionSchema(), True)
                            If SortStatement.EndsWith(", ") Then
                                SortStatement = SortStatement.Substring(0, SortStatement.Length - 2)
                            End If
                            If SortStatement.StartsWith(", ") Then
                                SortStatement = Mid(SortStatement, 2, SortStatement.Length)
                            End If
                            If SortStatement.Length > 0 Then
                                SortStatement = " Order By " & SortStatement
                                Statement = Statement & SortStatement
                            End If
                            ' This object exists only to give the log entry below the merge
                            ' connection.
                            Dim MDSConBase As New ConnectionSchema
                            MDSConBase.DConnection = GlobalVars.AppConnections.MDSDatabaseConnection
                            MDSConBase.DConnection.Connection = GlobalVars.AppConnections.MDSConnection
                            Dim StatementMessage As String = "Sending query to MDS:" & Statement
                            ' A view marked RedactQuery logs a fixed message instead of the SQL
                            ' text.
                            If View.RedactQuery Then StatementMessage = "MDS Query Redacted."
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, StatementMessage, ASError:=False, Location:="FillTable", Type:="Success", ID:=1, Connection:=MDSConBase)
                            Dim dataTable As New DataTable
                            Dim mdscom As SqlCommand = GlobalVars.AppConnections.MDSConnection.CreateCommand
                            mdscom.CommandText = Statement
                            ' 0 lets the merged query run without a time limit.
                            mdscom.CommandTimeout = 0
                            Dim dataAdapter As New SqlDataAdapter With {
                                    .SelectCommand = mdscom
                                }

                            ' The connection is already open, so Fill leaves it open; it is closed
                            ' explicitly on the next line.
                            dataAdapter.Fill(dataTable)
                            GlobalVars.AppConnections.MDSConnection.Close()
                            GlobalVars.AppConnections.BindingTable = dataTable.Copy
                            ' Only parameters whose name contains "?" are substituted. A
                            ' suppressible parameter whose Value equals SuppressValue (compared
                            ' case-insensitively) is removed. Otherwise the name becomes the
                            ' parameter's SQL, then any remaining occurrences become the value.
                            ' Example: name ?R?, SQLStatement "Region = '?R?'", value West gives
                            ' "Region = 'West'".
                            If Not GlobalVars.ExpressionFilterStatement = "" Then
                                For i = 0 To View.Parameters.Count - 1
                                    Dim ActiveParam As New ViewParameter()
                                    ActiveParam = View.Parameters(i)
                                    If ActiveParam.Name.Contains("?") Then
                                        If ActiveParam.AllowSuppressSQL Then
                                            If ActiveParam.Value = ActiveParam.SuppressValue Then
                                                GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(ActiveParam.Name, "")
                                            Else
                                                GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(ActiveParam.Name, ActiveParam.SQLStatement)
                                                GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(ActiveParam.Name, ActiveParam.Value)
                                            End If
                                        Else
                                            GlobalVars.ExpressionFilterStatement = GlobalVars.ExpressionFilterStatement.Replace(ActiveParam.Name, ActiveParam.Value)
                                        End If
                                    End If
                                Next
                            End If
                        End Using

                    Else

                        ' The single-connection and saved-data result. With saved data,
                        ' SelectedConnection is SavedData at this point.
                        GlobalVars.AppConnections.BindingTable = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).Result.Copy
                    End If

                    ' An abort raised late still ends as a failed search, even though every task
                    ' completed.
                    If GlobalVars.AppConnections.SearchAbortRequested Then
                        Me.BeginInvoke(SearchFailed)
                    Else
                        Me.BeginInvoke(CallDataBindToDataGrid)
                    End If
                Catch ex As Exception
                    ' With a web API session, a merge error is logged and the whole application
                    ' closes. Otherwise the form is told the search failed and the error is
                    ' recorded.
                    If Not GlobalVars.WebAPISessionID = "" Then
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"MDS execution: {ex.Message}", ASError:=False, Location:="", Type:="Error", ID:=33347, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        GlobalVars.CloseVDM = True
                        System.Windows.Forms.Application.Exit()
                    Else
                        Me.BeginInvoke(SearchFailed)
                        CaptureReportBuilderAutoRunExecutionFailure(GlobalVars.AppConnections.SelectedConnection, $"Error searching view: {ex.Message}", ReportBuilderDatabaseFailure.FromException(ex, False, True))
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Error searching view: {ex.Message}", ASError:=False, Location:="InitializeSearch", Type:="Error", ID:=60, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    End If
                End Try

            ElseIf TaskWait.Status = TaskStatus.Faulted Then
                ' A faulted task ends the search. StartPrep's OperationCanceledException is not
                ' tied to a token of the task, so user aborts also arrive here as Faulted rather
                ' than Canceled.
                GlobalVars.ImportSQLQuery = False
                GlobalVars.ImportCommandFields = False
                WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connections In Search Cleared.", ASError:=False, Location:="", Type:="Info", ID:=27899, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                GlobalVars.AppConnections.ConnectionsInSearch = New List(Of ConnectionSchema)
                ' Each recorded failure is logged, either as a user abort, which also clears the
                ' run evidence keyed by the chat control's Tag (or "" when there is none), or as a
                ' captured error. A web API session then exits the application.
                If Not GlobalVars.WebAPISessionID = "" Then
                    For i = 0 To GlobalVars.QueriesFailed.Count - 1
                        If GlobalVars.AppConnections.SearchAbortRequested Then
                            ReportBuilderRunEvidenceRegistry.Clear(If(TryCast(Me.builderAiChat?.Tag, String), ""))
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Search aborted by user for the connection " & GlobalVars.QueriesFailed(i).Connection & ".", ASError:=False, Location:="InitializeSearch", Type:="Info", ID:=62, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Else
                            CaptureReportBuilderAutoRunExecutionFailure(GlobalVars.QueriesFailed(i).Connection,
                                "Error searching view for the connection " & GlobalVars.QueriesFailed(i).Connection & ": " & GlobalVars.QueriesFailed(i)._Error,
                                GlobalVars.QueriesFailed(i).DatabaseFailure)
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error searching view for the connection " & GlobalVars.QueriesFailed(i).Connection & ": " & GlobalVars.QueriesFailed(i)._Error, ASError:=False, Location:="InitializeSearch", Type:="Error", ID:=62, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End If
                    Next

                    GlobalVars.CloseVDM = True

                    System.Windows.Forms.Application.Exit()

                Else
                    ' SearchFailed is posted before the failures are recorded, so the UI update
                    ' may run while this loop is still going.
                    Me.BeginInvoke(SearchFailed)
                    For i = 0 To GlobalVars.QueriesFailed.Count - 1
                        If GlobalVars.AppConnections.SearchAbortRequested Then
                            ReportBuilderRunEvidenceRegistry.Clear(If(TryCast(Me.builderAiChat?.Tag, String), ""))
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Search aborted by user for the connection " & GlobalVars.QueriesFailed(i).Connection & ".", ASError:=False, Location:="InitializeSearch", Type:="Info", ID:=62, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        Else
                            CaptureReportBuilderAutoRunExecutionFailure(GlobalVars.QueriesFailed(i).Connection,
                                "Error searching view for the connection " & GlobalVars.QueriesFailed(i).Connection & ": " & GlobalVars.QueriesFailed(i)._Error,
                                GlobalVars.QueriesFailed(i).DatabaseFailure)
                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error searching view for the connection " & GlobalVars.QueriesFailed(i).Connection & ": " & GlobalVars.QueriesFailed(i)._Error, ASError:=False, Location:="InitializeSearch", Type:="Error", ID:=62, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                        End If
                    Next
                End If

            End If
            ' Runs for every outcome of the non-view path. Application.Exit only requests
            ' shutdown, so this cleanup still runs after it.
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connections In Search Cleared.", ASError:=False, Location:="", Type:="Info", ID:=27898, Connection:=GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            GlobalVars.AppConnections.ConnectionsInSearch = New List(Of ConnectionSchema)
        End If

    End Sub

    ''' <summary>
    ''' Substitutes QuaneVo UDF placeholders in parameter values. An error is recorded in the view
    ''' errors, and the search continues with unreplaced values.
    ''' </summary>
    Private Sub CheckForUpdateUDFS(ByVal Con As ConnectionSchema)
        Try
            Dim VFields As ViewInfo = GlobalVars.RunInfo.View
            ' Only QuaneVo connections have UDFs. Each defined placeholder is replaced,
            ' case-sensitively, in every parameter value of the shared view that all connection
            ' tasks read.
            If Con.DConnection.Type = "QuaneVo" Then
                Dim DefinedFields = WRServices.WRViewUserUDFS(Con)
                For Each f In DefinedFields
                    For i = 0 To VFields.Parameters.Count - 1
                        If VFields.Parameters(i).Value.Contains(f.QueryValue) Then
                            VFields.Parameters(i).Value = VFields.Parameters(i).Value.Replace(f.QueryValue, f.Value)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            AddViewError(ex.Message, "CheckForUpdateUDFS", "Error retrieving user defined fields")
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the search string is built first, then UDF placeholders are substituted into
    ''' the parameters, then query overrides are applied, before the query is either previewed or
    ''' sent.
    ''' </summary>
    Private Sub StartPrep(ByVal Con As ConnectionSchema)
        PrepSearchString(Con)
        CheckForUpdateUDFS(Con)
        ProcessQueryOverrides(Con)
        ' In view-SQL mode, QuaneVo UDF placeholders are substituted into the query and
        ' summary, but nothing is sent.
        If GlobalVars.ViewSQLQuery Or ExecuteQuery = False Then
            If Con.DConnection.Type = "QuaneVo" Then
                Dim DefinedFields = WRServices.WRViewUserUDFS(Con)
                For Each f In DefinedFields

                    If Con.Query.Contains(f.QueryValue) Then Con.Query = Con.Query.Replace(f.QueryValue, f.Value)
                    If GlobalVars.SearchStringSummary.Contains(f.QueryValue) Then GlobalVars.SearchStringSummary = GlobalVars.SearchStringSummary.Replace(f.QueryValue, f.Value)

                Next
            End If
        Else
            ' For each report table on Database Files, that table's file definition becomes
            ' Con.DataFileInfo. Every Open Dialog parameter sets its location. Example: a Multi
            ' value "a.csv|b.csv" becomes two locations. With several such tables, the last one
            ' processed stays on Con.
            If Con.ConnectionName = "Database Files" Then
                Dim VRun = GlobalVars.RunInfo.View
                For i = 0 To VRun.ReportTables.Count - 1
                    If VRun.ReportTables(i).Connection = "Database Files" Then
                        Dim TableInfo As FileTable = GetFileTable(VRun.ReportTables(i).TableName)
                        Con.DataFileInfo = TableInfo
                        For Each p As ViewParameter In VRun.Parameters
                            If p.Type = "Open Dialog" Then
                                Select Case p.DialogType
                                    Case "Single"
                                        Con.DataFileInfo.Location = p.Value
                                    Case "Multi"
                                        Con.DataFileInfo.Locations = Split(p.Value, "|")
                                    Case "Directory"
                                        Con.DataFileInfo.Directory = p.Value
                                End Select
                            End If
                        Next
                        ' A refresh happens only when the table requests it and a SQL database is
                        ' configured.
                        If TableInfo.RefreshOnViewSearch Then
                            If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                                WriteLog(GlobalVars.ProcessID, "", "Refresh On View search is enabled for:" & VRun.ReportTables(i).TableName & ". Refreshing table.", ASError:=False, Location:="", Type:="Info", ID:=50016, Connection:=Con)
                                If TableInfo.Templates <> "" Then
                                    GlobalVars.TemplatesRun.Add(TableInfo.Templates)
                                End If
                                ' Structured validation applies only to non-JSON, non-template
                                ' files. A failed check is logged and thrown, which faults this
                                ' connection's task.
                                If TableInfo.JSONFile = False Then
                                    If TableInfo.Template = False Then
                                        If TableInfo.ValidateStructuredImport Then
                                        Else
                                            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Critical database file validation failure during Refresh On View Search for '{VRun.ReportTables(i).TableName}'. " & GlobalVars.DataFileToTableError, ASError:=False, Location:="RefreshDatabaseFileOnViewSearch", Type:="Error", ID:=51924, Connection:=Con)
                                            Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                                        End If
                                    End If
                                End If
                                ' ImportFileToTable reports failure through DataFileToTableError,
                                ' so the error is cleared first and checked after. The table is
                                ' cleared and reloaded only when the import succeeded, and the
                                ' clearing is kept only when the reload succeeds.
                                GlobalVars.DataFileToTableError = ""
                                TableInfo.ImportFileToTable()
                                If GlobalVars.DataFileToTableError <> "" Then Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                                ' The connection must be a SqlConnection for this cast. If
                                ' InsertRecords returns False, the transaction is disposed
                                ' uncommitted, which rolls back the clear.
                                Using tran As SqlTransaction = CType(Con.DConnection.Connection, SqlConnection).BeginTransaction()
                                    ClearDBFileTable(Con.DConnection.Connection, VRun.ReportTables(i).TableName, tran)
                                    If InsertRecords(TableInfo.Name, TableInfo, Con.DConnection.Connection, tran) Then tran.Commit()
                                End Using
                            End If
                        End If
                    End If
                Next
            End If
            ' After sending and after each client-side step, an abort throws
            ' OperationCanceledException, which faults the task so InitializeSearch takes its
            ' Faulted branch.
            SendQuery(Con)
            If GlobalVars.AppConnections.SearchAbortRequested Then Throw New OperationCanceledException("Search aborted by user.")

            If GlobalVars.HasSavedData = False Then
                ' Formulas are not reapplied to saved data.
                ClientSideFormulas.ProcessVDMFormulas("Detail", Con.Result)
                If GlobalVars.AppConnections.SearchAbortRequested Then Throw New OperationCanceledException("Search aborted by user.")
                ' Summary-only views skip filtering formula values.
                If GlobalVars.RunInfo.View.SummaryOnlyView Then
                Else
                    ClientSideFormulas.FilterVDMFormulaValues(False)
                    If GlobalVars.AppConnections.SearchAbortRequested Then Throw New OperationCanceledException("Search aborted by user.")
                End If
            End If
            Try
                Dim View As ViewInfo = GlobalVars.RunInfo.ReturnView()
                If GlobalVars.HasSavedData Then
                    'Restore the Saved Parameters
                    For i = 0 To View.Parameters.Count - 1
                        Dim ActiveParam As ViewParameter = View.Parameters(i)
                        For j = 0 To GlobalVars.RunInfo.View.SavedParameters.Count - 1
                            ' Saved entries have the form Name!!Value, for example "Region!!West".
                            ' The first entry whose name matches, compared case-insensitively,
                            ' wins. An entry without "!!" throws, and the swallowing catch then
                            ' ends restoration for the remaining parameters.
                            Dim ParamStringDetails As String() = Split(GlobalVars.RunInfo.View.SavedParameters(j), "!!")
                            If ParamStringDetails(0) = ActiveParam.Name Then
                                ActiveParam.Value = ParamStringDetails(1)
                                Exit For
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs on a worker task, one per connection. Failures show up to InitializeSearch either as
    ''' exceptions from StartPrep or as log entries only.
    ''' </summary>
    Public Sub FillData(ByVal Con As ConnectionSchema)
        'Check if the connection is available.
        Dim i = 0
        Dim notavailable As Boolean = False
        ' Polls every 2 s and gives up once i reaches 30, about 60 s. A timed-out connection only
        ' logs and returns, so its task still counts as completed.
        While GlobalVars.AppConnections.ConnectionInUse(Con)
            If i = 30 Then
                notavailable = True
                Exit While
            End If
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available(View Search).", ASError:=False, Location:="", Type:="Info", ID:=90, Connection:=Con)
            i = i + 1
            Thread.Sleep(2000)
        End While
        If notavailable Then
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection is still being used by another process.  The search has been canceled.  Please verify the connection: " & Con.ConnectionName & " is still available.", ASError:=False, Location:="", Type:="Error", ID:=11257, Connection:=Con)
        Else
            'If the connection is available, perform a search.
            SyncLock ConnectionsInSearchLock
                ' Registered before any work. The list is reset by InitializeSearch after all
                ' tasks end, not removed from here on success.
                GlobalVars.AppConnections.ConnectionsInSearch.Add(Con)
            End SyncLock
            ' Saved data and Database Files connections with no type skip the connection test.
            If GlobalVars.HasSavedData Then
                StartPrep(Con)
            Else
                'First check if the data connection is not checked to pull data.
                If Con.DConnection.Type = "" AndAlso Con.ConnectionName = "Database Files" Then

                    StartPrep(Con)

                ElseIf GlobalVars.AppConnections.TestConnection(Con.ConnectionName) Then

                    SyncLock ConnectionsInSearchLock
                        GlobalVars.AppConnections.ConnectionsInSearch.Remove(Con)
                    End SyncLock
                    WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection Removed from In Search: " & Con.ConnectionName, ASError:=False, Location:="", Type:="Info", ID:=27892, Connection:=Con)
                    WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection test failed.", ASError:=False, Location:="", Type:="Warning", ID:=91, Connection:=Con)
                    Thread.Sleep(3000)

                    ' A successful reopen re-registers the connection and continues the search. A
                    ' failed reopen logs and returns without an exception, leaving the connection
                    ' out of the list.
                    If GlobalVars.AppConnections.ReOpenConnection(Con.ConnectionName) Then

                        SyncLock ConnectionsInSearchLock
                            GlobalVars.AppConnections.ConnectionsInSearch.Add(Con)
                        End SyncLock
                        StartPrep(Con)

                    Else

                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Failed to Reopen Connection.", ASError:=False, Location:="", Type:="Error", ID:=92, Connection:=Con)
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Canceling View Search.", ASError:=False, Location:="", Type:="Warning", ID:=11259, Connection:=Con)

                    End If

                Else

                    StartPrep(Con)

                End If
            End If

        End If

    End Sub

    Private Sub AddExpressionColumnDetails(        _
        ByVal View As DevExpress.XtraGrid.Views.Base.ColumnView,
        ByVal Column As GridColumn,
        ByVal Location As Integer)
        ' Off the grid's thread, only the add is marshalled, and it targets the grid's MainView
        ' rather than the View argument. The index settings below apply only on the direct path.
        If Me.dvgReportResults.InvokeRequired Then
            Me.dvgReportResults.BeginInvoke(New MethodInvoker(Sub() CType(Me.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Add(Column)))
            Exit Sub
        Else
            View.Columns.Add(Column)
            ' The new column is last. Setting AbsoluteIndex moves it to position Location, so
            ' Columns(Location) then refers to it. Example: with five columns and Location 2, it
            ' is added at 5, moved to 2 and shown at visible position 2. Location must be within
            ' the column range.
            View.Columns(View.Columns.Count - 1).AbsoluteIndex = Location
            View.Columns(Location).VisibleIndex = Location
        End If

    End Sub

End Class
