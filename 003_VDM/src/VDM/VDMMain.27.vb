' Runs a search for the current view against one or more database connections in parallel tasks,
' then binds the result to the form. Each connection's query runs through Task.Run, and the method
' blocks until all of them finish. When several databases are searched, each per-connection result
' is bulk-copied into the MDS SQL Server database, the results are unioned there, and one table is
' read back into SearchSchema.BindingTable. Follow-up work on the form (data binding,
' FinishGetSQLQuery or SearchFailed) is posted with BeginInvoke. Option Compare Text makes every =
' string test below case-insensitive, so "azureanalyticsdatabase" also matches.
Option Compare Text

Imports System.Data.SqlClient

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        ''' <summary>
        ''' Drives one search from start to end. Task.WhenAll(...).Wait() blocks the calling thread
        ''' until every query task ends, so results reach the form only through BeginInvoke. A query
        ''' failure makes the combined task Faulted, which leads to the failure branch near the end.
        ''' </summary>
        Private Sub beiView_SendQuery()

            If View.IsVoV = False Then
                ' The view of views is loaded before any SQL is built, because the query builders
                ' below read View.
                beiView_LoadVoV()
            End If

            Dim AllQueryTasks As New List(Of Task)

            ' A fresh list for each search means the failure branch logs only errors from this
            ' run.
            QueryErrors = New List(Of QueryError)

            VDMCacheEmbeddedConnection_CreateAllEmbeddedConnections()

            ' This list drives both the per-database tasks and the later union, and it is read
            ' again if it comes back empty.
            Dim SearchDatabases As List(Of String) = SearchDatabases_Get()

            ' Excel queries keep the existing binding tables. Other searches start from empty
            ' tables that are replaced once results arrive.
            If UseExcelQuery = False Then
                SearchSchema.BindingTable = New DataTable
                SearchSchema.BindingTableFiltered = New DataTable
            End If

            'Set the original connection to show that this is the original connection, since we have to change the selected connection for creating
            'full result sets in different threads
            SearchSchema.OriginalConnection = SearchSchema.SelectedConnection

            ' Read-only Azure mode sends the whole search through one AzureAnalyticsDatabase
            ' connection. The multi-database test below excludes this mode, so it always takes the
            ' single-connection branch.
            If ReadOnlyAzureDatabase = True Then
                SearchSchema.AddConnection("AzureAnalyticsDatabase", "", "", "", "", "", False, "", "", False, "", False)
                SearchSchema.SelectedConnection = "AzureAnalyticsDatabase"
            End If

            'Run each query
            If MDSSchema.MultipleDatabase = True And ReadOnlyAzureDatabase = False Then

                ' With one database, the MDS SQL is built for it directly. With none, it is built
                ' for the selected connection and the list is read again; if it is still empty,
                ' the selected connection becomes its only entry, so the loop runs at least once.
                ' Two or more databases skip this step.
                If SearchDatabases.Count = 1 Then
                    SQL_GetMDSSQL(SearchDatabases.Item(0))
                ElseIf SearchDatabases.Count = 0 Then
                    SQL_GetMDSSQL(SearchSchema.SelectedConnection)
                    SearchDatabases = SearchDatabases_Get()
                    If SearchDatabases.Count = 0 Then
                        SearchDatabases.Add(SearchSchema.SelectedConnection)
                    End If
                End If
                For Each S In SearchDatabases
                    ' An empty entry stands for the selected connection, e.g. ["", "srv:B"]
                    ' queries the selected connection and srv:B.
                    If S = "" Then S = SearchSchema.SelectedConnection
                    ' The Azure connection is registered on demand, so ReturnConnection inside the
                    ' task finds an entry for it.
                    If S = "AzureAnalyticsDatabase" Then
                        Dim ConnectionItem As ConnectionSchema = SearchSchema.ReturnConnection(S)
                        If ConnectionItem Is Nothing Then
                            ConnectionItem = New ConnectionSchema
                            ConnectionItem.ConnectionName = "AzureAnalyticsDatabase"
                            SearchSchema.AddConnection(ConnectionItem)
                        End If

                    End If
                    AllQueryTasks.Add(Task.Run(Sub()
                                                   Dim dbConnectionString As String = S
                                                   Dim itm = SearchSchema.ReturnConnection(dbConnectionString)
                                                   Dim Database As String = dbConnectionString
                                                   Dim MDSComp As Boolean = itm.UsesFactColumns
                                                   Dim NonMDSComp As Boolean = False
                                                   Dim Sybase As Boolean = False
                                                   Dim strSpecifyDatabaseConnection As String = ""
                                                   Dim SearchSQLString As String = SQL_GetSearchSQLString(itm, Database, strSpecifyDatabaseConnection, NonMDSComp, Sybase, MDSComp)
#If Not DEBUG Then
                                                   ' In release builds a failing query is logged with
                                                   ' its connection name and rethrown. In debug builds
                                                   ' it propagates unlogged. Either way this task ends
                                                   ' Faulted, and Task.WhenAll reports the search as
                                                   ' failed.
                                                   Try
#End If
                                                       ' Only connections where MDSComp is still False
                                                       ' after SQL_GetSearchSQLString has been given it are
                                                       ' queried here. MDSComp starts from the connection's
                                                       ' UsesFactColumns.
                                                       If MDSComp = False Then

                                                           ' The rows are stored on this database's own
                                                           ' connection entry, not on a shared table.
                                                           SearchSchema.ReturnConnection(dbConnectionString).Results = SQL_RunSearchQuery(itm, SearchSQLString, Database, Sybase, True, False)
                                                       End If
#If Not DEBUG Then
                                                   Catch ex3 As Exception
                                                       CreateUserErrorLog(g_User, View.ViewName, "Search: Query failed on " & dbConnectionString & "." & ex3.Message, False, "Failed with Message: ", "", 62, itm)
                                                       Throw
                                                   End Try
#End If

                                               End Sub))
                Next
            Else
                ' Single-connection path: one task calls SDBR.ReturnConnection for the selected
                ' connection, and its outcome is judged through the task status like the others.
                Dim SelectedItm As ConnectionSchema = SearchSchema.ReturnConnection(SearchSchema.SelectedConnection)
                AllQueryTasks.Add(Task.Run(Sub() SearchSchema.SDBR.ReturnConnection(SelectedItm)))
            End If

            ' Excel queries wait for the tasks, discard any aggregate exception, and hand off to
            ' FinishGetSQLQuery on the form's thread whatever the outcome. Both branches of the
            ' status test below post the same call.
            If UseExcelQuery = True Then
                'Wait for all queries to run
                Dim allQueryTasksComplete As Task = Task.WhenAll(AllQueryTasks.ToArray)
                Try
                    allQueryTasksComplete.Wait()
                Catch ex As Exception

                End Try

                ' Clearing ConnectionsInSearch marks the search as finished before the form's
                ' continuation runs.
                SearchSchema.ConnectionsInSearch = New List(Of ConnectionSchema)
                CreateUserErrorLog(g_User, View.ViewName, "Search: Ready for Next Search.", False, "", "", 27897, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                If allQueryTasksComplete.Status = TaskStatus.RanToCompletion Then
                    BeginInvoke(New MethodInvoker(AddressOf FinishGetSQLQuery))
                Else
                    Dim NA = BeginInvoke(New MethodInvoker(AddressOf FinishGetSQLQuery))
                End If
            Else
                'Wait for all queries to run
                Dim allQueryTasksComplete As Task = Task.WhenAll(AllQueryTasks.ToArray)
                ' The exception from Wait is swallowed because the task status checked next
                ' carries the outcome. RanToCompletion binds results and Faulted runs the failure
                ' path. A cancelled status falls through to the closing log only.
                Try
                    allQueryTasksComplete.Wait()
                Catch ex As Exception

                End Try

                If allQueryTasksComplete.Status = TaskStatus.RanToCompletion Then

                    ' Any error while merging or binding is handled by the catch below, not by the
                    ' Faulted branch.
                    Try

                        'Check to see if multidatabase = true and it is, then join all of the results together and create one table.  Then set that
                        'table as Bindingtable in SearchSchema
                        If MDSSchema.MultipleDatabase = True AndAlso SearchDatabases.Count > 1 And ReadOnlyAzureDatabase = False Then

                            ' Merging applies only when two or more databases were searched. A
                            ' single database's result is copied straight into BindingTable in the
                            ' Else branch.
                            CreateUserErrorLog(g_User, View.ViewName, "Search: Sending prequery results to MSD.", False, "", "", 33338, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))


                            ' SetMDSConnection runs before the Using block so that MDSConnection
                            ' exists. The Using block disposes it when merging ends, which is why
                            ' it is set again on each search.
                            SearchSchema.SetMDSConnection()
                            Dim V = View.ReturnView
                            Using SearchSchema.MDSConnection
                                Dim cmd = SearchSchema.MDSConnection.CreateCommand
                                CreateUserErrorLog(g_User, View.ViewName, "Search: Preparing to send data to MDS.", False, "", "", 33342, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                SearchSchema.MDSConnection.Open()
                                CreateUserErrorLog(g_User, View.ViewName, "Search: MDS Database Open.", False, "", "", 33343, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                Dim TablePrefix As String = ListOfSearchTables.TabPrefix
                                Dim StrSQL As String = ""
                                ' For each database, a table named after it is created and loaded
                                ' by bulk copy, with colons replaced by underscores (srv:A becomes
                                ' [srv_A]). Meanwhile StrSQL accumulates the union text.
                                For i = 0 To SearchDatabases.Count - 1
                                    Dim Database As String = SearchDatabases(i)
                                    Dim itm = SearchSchema.ReturnConnection(SearchDatabases(i))
                                    Dim dt As DataTable
                                    ' The table layout comes from the connection's SchemaTable
                                    ' when that has columns, otherwise from the result table
                                    ' itself. The rows always come from SearchSchema.Results.
                                    If Not itm Is Nothing Then
                                        If itm.SchemaTable.Columns.Count > 0 Then
                                            dt = itm.SchemaTable
                                        Else
                                            dt = SearchSchema.Results(SearchDatabases(i))
                                        End If
                                    Else
                                        dt = SearchSchema.Results(SearchDatabases(i))
                                    End If

                                    CreateUserErrorLog(g_User, View.ViewName, "Search: Preparing to create SQL Table with name of ", False, "", "", 33339, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                    Dim strsql4 = SQL_CreateTableCRN_FromDataView(dt, SearchSchema.MDSConnection, Database)
                                    CreateUserErrorLog(g_User, View.ViewName, "Search: Preparing to load data to SQL Table with name of ", False, "", "", 33340, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))

                                    Using bulkcopy As New SqlBulkCopy(SearchSchema.MDSConnection)
                                    ' A timeout of 0 lets the bulk copy run without a time limit,
                                    ' so large result sets are not cut off.
                                    bulkcopy.BulkCopyTimeout = 0
                                    bulkcopy.DestinationTableName = "[" & Database.Replace(":", "_") & "]"


                                    CreateUserErrorLog(g_User, View.ViewName, "Search: Preparing to send data to MDS.", False, "", "", 33343, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                    bulkcopy.WriteToServer(SearchSchema.Results(SearchDatabases(i)))
                                    End Using
                                    ' For srv:A and srv:B, StrSQL becomes "[srv_A] UNION SELECT *
                                    ' FROM [srv_B]", and UNION drops rows duplicated across
                                    ' databases. With a single entry no UNION is added.
                                    If i = SearchDatabases.Count - 1 Then
                                        StrSQL = StrSQL & "[" & SearchDatabases(i).Replace(":", "_") & "]"
                                    Else
                                        StrSQL = StrSQL & "[" & SearchDatabases(i).Replace(":", "_") & "] UNION SELECT * FROM "
                                    End If

                                Next

                                'Check for blended objects
                                Dim V_Tables = SQL_GetViewTables(View.View.ReportTables, SearchSchema.MDSConnection)
                                Dim V_recTable = SQL_GetViewRecTables(View.View.ReportTables, SearchSchema.MDSConnection)

                                'Check to see if blended objects can be called with MDS
                                CreateUserErrorLog(g_User, View.ViewName, "Search: Preparing to find blended objects.", False, "", "", 33341, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                Dim BlendFlag As Boolean = False

                                ' BlendFlag becomes True when a table's first Blend link joins
                                ' tables on different connections. Exit For stops scanning that
                                ' table's links after its first Blend link, so later Blend links
                                ' on the same table are not compared.
                                For i As Integer = 0 To View.View.ReportTables.Count - 1
                                    For x As Integer = 0 To View.View.ReportTables(i).Links.Count - 1
                                        If View.View.ReportTables(i).Links(x).Type = "Blend" Then
                                            If ReturnTable(V, View.View.ReportTables(i).Links(x).SourceTable).Connection <> ReturnTable(V, View.View.ReportTables(i).Links(x).DestinationTable).Connection Then
                                                BlendFlag = True
                                            End If
                                            Exit For
                                        End If
                                    Next

                                Next


                                Dim SearchSQLsubMDS_PreParams As String = ""
                                Dim SearchSQLsubMDS As String = ""
                                Dim SearchSQLsubMDSColumns As String = ""
                                CreateUserErrorLog(g_User, View.ViewName, "Search: Creating MDS SQL.", False, "", "", 33342, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                                Dim PreviewLabel As String = AddresViewLabel(View.View)


                                ' With a cross-connection blend, the unioned tables are joined
                                ' inline through StrSQL. Otherwise only TablePrefix follows "INNER
                                ' JOIN(" and StrSQL is not used. AddSearchSQL with True flags
                                ' gives the pre-parameter clause, and with False flags the
                                ' SuppressSQL text.
                                If BlendFlag = True Then


                                    SearchSQLsubMDS_PreParams = AddSearchSQL(True, True, New ConnectionSchema, False)


                                    SuppressSQL = AddSearchSQL(False, False, New ConnectionSchema, False)
                                    If SearchSQLsubMDS_PreParams = "" Then
                                        SearchSQLsubMDS = "FROM" & PreviewLabel & "INNER JOIN(" & StrSQL & " ) " & TablePrefix
                                    Else
                                        SearchSQLsubMDS = "FROM" & PreviewLabel & "INNER JOIN(" & StrSQL & " ) " & SearchSQLsubMDS_PreParams & " ) " & TablePrefix
                                    End If
                                Else
                                    SearchSQLsubMDS_PreParams = AddSearchSQL(True, True, New ConnectionSchema, False)
                                    SuppressSQL = AddSearchSQL(False, False, New ConnectionSchema, False)
                                    If SearchSQLsubMDS_PreParams = "" Then
                                        SearchSQLsubMDS = "FROM" & PreviewLabel & "INNER JOIN(" & TablePrefix
                                    Else
                                        SearchSQLsubMDS = "FROM" & PreviewLabel & "INNER JOIN(" & TablePrefix & " ) " & SearchSQLsubMDS_PreParams
                                    End If
                                End If
                                ' Empty brackets left by blank names are removed, so the SQL never
                                ' contains [].
                                SearchSQLsubMDS = SearchSQLsubMDS.Replace("[]", "")
                                SearchSQLsubMDSColumns = SearchColumnsFromWherePreParams(New ConnectionSchema, True)
                                ' Leading and trailing commas are trimmed, so ",colA,colB,"
                                ' becomes "colA,colB" and is appended as ", TOP 100 colA,colB". An
                                ' empty list appends nothing.
                                If SearchSQLsubMDSColumns.EndsWith(",") Then
                                    SearchSQLsubMDSColumns = SearchSQLsubMDSColumns.Substring(0, SearchSQLsubMDSColumns.Length - 1)
                                End If
                                If SearchSQLsubMDSColumns.StartsWith(",") Then
                                    SearchSQLsubMDSColumns = Mid(SearchSQLsubMDSColumns, 2, SearchSQLsubMDSColumns.Length)
                                End If
                                If SearchSQLsubMDSColumns.Length > 0 Then
                                    SearchSQLsubMDSColumns = ", TOP 100 " & SearchSQLsubMDSColumns
                                    SearchSQLsubMDS = SearchSQLsubMDS & SearchSQLsubMDSColumns
                                End If

                                ' This ConnectionSchema only carries the MDS connection for the
                                ' log call below.
                                Dim Connection As New ConnectionSchema
                                Connection.DConnection = SearchSchema.MDSDatabaseConnection
                                Connection.DConnection.Connection = SearchSchema.MDSConnection
                                Dim SearchSQLgroupby As String = "SELECT * " & SearchSQLsubMDS
                                ' Redacted views log a placeholder instead of the SQL, while the
                                ' command below still runs the real text.
                                If V.RedactQuery = True Then SearchSQLgroupby = "SELECT [Error: Sensitive Query]"
                                CreateUserErrorLog(g_User, View.ViewName, SearchSQLgroupby, False, "", "", 1, Connection)
                                Dim dtMDS As New DataTable
                                Dim cmd3 As SqlCommand
                                cmd3 = SearchSchema.MDSConnection.CreateCommand
                                cmd3.CommandText = "SELECT * " & SearchSQLsubMDS
                                ' No command timeout is set, matching the bulk copy.
                                cmd3.CommandTimeout = 0
                                Dim da As New SqlDataAdapter
                                da.SelectCommand = cmd3
                                da.Fill(dtMDS)
                                ' The connection is closed before leaving the Using block.
                                ' BindingTable receives a copy of the filled table.
                                SearchSchema.MDSConnection.Close()
                                SearchSchema.BindingTable = dtMDS.Copy

                                ' Parameters whose name contains <SuppressSQL> are substituted
                                ' into SuppressSQL. When suppression is allowed and the value
                                ' equals SuppressValue, the token is removed; otherwise it is
                                ' replaced by SQLStatement, and the following Value replace acts
                                ' only on tokens that the statement itself brings back. Without
                                ' AllowSuppressSQL the token is replaced by the value.
                                If SuppressSQL <> "" Then
                                    For i = 0 To V.Parameters.Count - 1
                                        Dim itm As New ViewParameter
                                        itm = V.Parameters(i)
                                        If itm.Name.Contains("<SuppressSQL>") Then
                                            If itm.AllowSuppressSQL = True Then
                                                If itm.Value = itm.SuppressValue Then

                                                    SuppressSQL = SuppressSQL.Replace(itm.Name, "")

                                                Else
                                                    SuppressSQL = SuppressSQL.Replace(itm.Name, itm.SQLStatement)
                                                    SuppressSQL = SuppressSQL.Replace(itm.Name, itm.Value)
                                                End If
                                            Else
                                                SuppressSQL = SuppressSQL.Replace(itm.Name, itm.Value)
                                            End If

                                        End If
                                    Next
                                End If


                            End Using


                        Else

                            ' Single-result path: a copy is bound, so BindingTable and the stored
                            ' result are separate tables.
                            SearchSchema.BindingTable = SearchSchema.ReturnConnection(SearchSchema.SelectedConnection).Result.Copy

                        End If
                        ' Grid binding runs on the form's thread through BeginInvoke, after
                        ' BindingTable has been set.
                        Dim NA = BeginInvoke(New MethodInvoker(AddressOf CallDataBindToDataGrid))
                    Catch ex As Exception
                        ' A non-empty SearchFailMessage makes failures fatal: the error is logged,
                        ' SearchHasFailed is set and the application exits. Otherwise the form
                        ' shows SearchFailed and keeps running.
                        If SearchFailMessage <> "" Then
                            CreateUserErrorLog(g_User, View.ViewName, "Search: Failed: " & ex.Message, False, "", "", 33347, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                            SearchHasFailed = True
                            Application.Exit()
                        Else
                            Dim NA = BeginInvoke(New MethodInvoker(AddressOf SearchFailed))
                            CreateUserErrorLog(g_User, View.ViewName, "Search: Failed with Message: " & ex.Message, False, "Failed with Message: ", "", 60, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                        End If


                    End Try
                ElseIf allQueryTasksComplete.Status = TaskStatus.Faulted Then
                    ' Faulted searches reset the searching flags and log every QueryErrors entry
                    ' collected in this run. They then either exit the application or show
                    ' SearchFailed, by the same SearchFailMessage rule as the catch above.
                    Searching = False
                    IsVoV = False
                    CreateUserErrorLog(g_User, View.ViewName, "Search: Ready for Next Search.", False, "", "", 27899, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                    SearchSchema.ConnectionsInSearch = New List(Of ConnectionSchema)
                    If SearchFailMessage <> "" Then
                        For i = 0 To QueryErrors.Count - 1
                            CreateUserErrorLog(g_User, View.ViewName, "Search: Query failed on " & QueryErrors.Item(i).Connection & "." & QueryErrors.Item(i)._Error, False, "Failed with Message: ", "", 62, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                        Next
                        SearchHasFailed = True
                        Application.Exit()
                    Else
                        BeginInvoke(New MethodInvoker(AddressOf SearchFailed))
                        For i = 0 To QueryErrors.Count - 1
                            CreateUserErrorLog(g_User, View.ViewName, "Search: Query failed on " & QueryErrors.Item(i).Connection & "." & QueryErrors.Item(i)._Error, False, "Failed with Message: ", "", 62, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                        Next
                    End If

                End If

                ' The closing log and reset run after every non-Excel outcome, including
                ' cancellation.
                CreateUserErrorLog(g_User, View.ViewName, "Search: Ready for Next Search.", False, "", "", 27898, SearchSchema.ReturnConnection(SearchSchema.SelectedConnection))
                SearchSchema.ConnectionsInSearch = New List(Of ConnectionSchema)
            End If

        End Sub

    End Class
End Namespace
