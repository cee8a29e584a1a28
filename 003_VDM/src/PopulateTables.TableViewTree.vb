' Opens or reopens a named database connection, loads its table and view lists, narrows them to
' the selected schema, and passes them to a logon routine chosen by platform. PopulateTVTable runs
' the whole path: it looks the name up in GlobalVars.AppConnections, calls LoadTables, builds
' SchemaTablesFiltered and SchemaViewsFiltered, then uses a Select Case on the connection's
' ReturnType to pick the routine. Shared state lives in GlobalVars: InThread marks the run,
' LoadingConnectionTables holds the connection while its routine runs, and SelectedSchema chooses
' the filter. Option Compare Text makes every string test here case-insensitive, including the
' ReturnType cases and the schema match.
Option Compare Text

Imports System.Net.Mail
Imports System.Net.Security
Imports System.Runtime.ConstrainedExecution
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports CoreWCF.Configuration
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraGrid.Filter.Base
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports Microsoft.Web.WebView2.Core

Partial Module PopulateTables
    ''' <summary>
    ''' As an Async Sub it returns nothing, and callers cannot await it; control goes back to the
    ''' caller at the first Await that does not finish at once. ParentNode is handed to the logon
    ''' routine unchanged, except on the unfiltered DeepSee and IRIS BI paths, which pass Nothing.
    ''' Name is the key for every AppConnections lookup in this method.
    ''' </summary>
    Public Async Sub PopulateTVTable(ParentNode As TreeListNode, Name As String, ClearNodes As Boolean)

        ' InThread stays True across both awaits and every logon call. It is set back to False
        ' only on the last line, after the tree images and the selected connection are reset.
        GlobalVars.AppConnections.InThread = True
        ' NoErr starts True, so a connection that already exists and is open goes straight to
        ' LoadTables without any open call.
        Dim NoErr As Boolean = True

        ' When ClearNodes is True, both file trees are emptied before anything is loaded, so their
        ' nodes are gone even if the connection later fails to open.
        If ClearNodes = True Then
            VDMMain.tvFiles.Nodes.Clear()
            VDMMain.tvAdvQueryFiles.Nodes.Clear()
        End If

        ' There are two paths. A known name is reopened only if it is closed. An unknown name is
        ' registered and then opened. Both paths end in LoadTables only when the open step
        ' succeeded.
        If GlobalVars.AppConnections.Exists(Name) Then
            If GlobalVars.AppConnections.Closed(Name) Then
                Try
                    ' The awaited result becomes NoErr. A False return and a thrown exception both
                    ' stop the table load, but only the exception writes a log entry here, with
                    ' code 26542.
                    NoErr = Await VDMMain.ReopenConnectionAsync(GlobalVars.AppConnections.ReturnConnection(Name))
                Catch ex As Exception
                    NoErr = False
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error while re-opening connection, populating tables cancelled: " & ex.Message, False, "", "Error", 26542, GlobalVars.AppConnections.ReturnConnection(Name), Nothing)
                End Try
            End If

            ' Reached after a successful reopen, or directly when the connection was already open.
            If NoErr = True Then
                GlobalVars.AppConnections.LoadTables(Name)
            End If
        Else
            ' AddConnection runs before OpenCon and is not undone when opening fails, so the name
            ' stays registered after a failed first open.
            GlobalVars.AppConnections.AddConnection(Name)
            Try
                ' Handled the same way as the reopen branch, but logged with 26541 so the two
                ' failures can be told apart.
                NoErr = Await OpenCon(Name)
            Catch ex As Exception
                NoErr = False
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error while opening connection, populating tables cancelled: " & ex.Message, False, "", "Error", 26541, GlobalVars.AppConnections.ReturnConnection(Name), Nothing)
            End Try
            If NoErr Then GlobalVars.AppConnections.LoadTables(Name)
        End If


        Dim DConn As ConnectionSchema

        ' Fetched after the open step on both paths, so DConn is the entry as it stands after
        ' reopening or adding.
        DConn = GlobalVars.AppConnections.ReturnConnection(Name)


        If NoErr Then
            ' DConn stays in LoadingConnectionTables only while its logon routine runs and is
            ' removed right after the Select Case. Most logon calls sit inside their own Try, so
            ' an error they throw is logged and the removal still runs.
            GlobalVars.AppConnections.LoadingConnectionTables.Add(DConn)

            ' The null check covers only the logon step. DConn was already added to
            ' LoadingConnectionTables above, and the removal after this block runs either way.
            If DConn IsNot Nothing Then

                ' The logon routines below list the tables again in the selected connection's table
                ' list, the one Add Table offers.
                GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Clear()

                ' ReturnType selects both the filtering rule and the logon routine, matched
                ' case-insensitively under Option Compare Text. A ReturnType with no Case runs no
                ' logon. The table list cleared above then stays empty, and the filtered tables
                ' keep their previous values.
                Select Case DConn.DConnection.ReturnType

                    Case "Datasent"

                        ' Datasent filters only tables. SchemaViewsFiltered is not touched on this
                        ' path.
                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy

                        DatasentLogon(DConn, ParentNode)

                    ' These four spellings, plus IRIS and IRIS for Health below, all go to
                    ' CacheLogon. These cases copy tables and views whole and ignore
                    ' SelectedSchema.
                    Case "InterSystems Caché", "InterSystems Cache", "Cache Client", "Cache"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                        Try
                            CacheLogon(DConn, ParentNode)
                        Catch ex As Exception
                            ' Every case that ignores SelectedSchema logs with code 3280, so the
                            ' code alone does not show which platform failed. The DConn argument
                            ' identifies the connection.
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                    Case "Oracle"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                        Try
                            ' Oracle has its own routine but uses the same whole copy and 3280
                            ' logging as the Caché cases.
                            OracleLogon(DConn, ParentNode)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                    Case "MySQL"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                        Try
                            ' MySQL connections go to KatabatLogon. The copying is the same as in
                            ' the Caché case.
                            KatabatLogon(DConn, ParentNode)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                    Case "InterSystems IRIS"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                        Try
                            CacheLogon(DConn, ParentNode)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                    Case "InterSystems IRIS for Health"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                        Try
                            CacheLogon(DConn, ParentNode)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                    Case "SQL Client"
                        ' An empty SelectedSchema counts as "All Schemas". Copy duplicates rows as
                        ' well as columns, so later changes to the filtered tables leave
                        ' SchemaTables and SchemaViews untouched.
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy

                            Try
                                MSSQLLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3281, DConn, Nothing)
                            End Try
                        Else
                            ' Each row's column index 1 is compared with SelectedSchema, without
                            ' regard to case, so "dbo" also keeps rows whose column 1 is "DBO".
                            ' For example, three table rows with column 1 values "dbo", "sales"
                            ' and "dbo" give a filtered table of two rows.
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            ' CopyToDataTable throws on an empty sequence, hence the Any check.
                            ' When nothing matches, SchemaTablesFiltered becomes an empty table
                            ' with the same columns.
                            If QueryTables.Any Then
                                ' CopyToDataTable builds a new table from the matched rows, so the
                                ' filtered table holds its own copies, not the rows of
                                ' SchemaTables.
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                ' Clone copies only the column layout. The logon routine therefore
                                ' gets a table with the expected columns and zero rows, not
                                ' Nothing.
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            ' Views are filtered separately from tables. A schema with tables but
                            ' no views gives a filled SchemaTablesFiltered next to an empty
                            ' SchemaViewsFiltered.
                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            ' The same rule applies to views. No matching view leaves
                            ' SchemaViewsFiltered empty.
                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If


                            Try
                                ' A failure here is logged as 3282, while the unfiltered SQL
                                ' Client path uses 3281, so the code shows which path was taken.
                                MSSQLLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3282, DConn, Nothing)
                            End Try

                        End If

                    ' RevQ SaaS follows the same two paths as SQL Client and ends in RevQLogon on
                    ' both.
                    Case "RevQ SaaS"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy

                            Try
                                RevQLogon(DConn, ParentNode)
                            Catch ex As Exception
                                ' Codes 3381 and 3382 are also written by the InterProse ACE case.
                                ' For these two platforms the code marks only unfiltered versus
                                ' filtered; DConn tells which connection failed.
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3381, DConn, Nothing)
                            End Try
                        Else
                            ' Same filter as SQL Client: same column, same case-insensitive test,
                            ' same Clone fallback when nothing matches.
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If


                            Try
                                RevQLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3382, DConn, Nothing)
                            End Try

                        End If

                    ' Same filter-then-logon pattern as RevQ SaaS, ending in ACELogon and sharing
                    ' its log codes.
                    Case "InterProse ACE"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy

                            Try
                                ACELogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3381, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If


                            Try
                                ACELogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3382, DConn, Nothing)
                            End Try

                        End If

                    Case "InterSystems DeepSee"

                        ' On the unfiltered path MultipleDatabase is switched off and DeepSeeLogon
                        ' gets Nothing instead of ParentNode. The filtered path below passes
                        ' ParentNode and leaves MultipleDatabase as it was.
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            GlobalVars.VDMSettings.MultipleDatabase = False
                            Try
                                DeepSeeLogon(DConn, Nothing)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3481, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If


                            Try
                                ' Here ParentNode is passed on, unlike in the unfiltered DeepSee
                                ' call above. A failure logs 3482 instead of 3481.
                                DeepSeeLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3482, DConn, Nothing)
                            End Try

                        End If

                    ' IRIS BI repeats the DeepSee case line for line, including the
                    ' MultipleDatabase reset, the Nothing parent on the unfiltered path, and log
                    ' codes 3481 and 3482.
                    Case "InterSystems IRIS BI"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            GlobalVars.VDMSettings.MultipleDatabase = False
                            Try
                                DeepSeeLogon(DConn, Nothing)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3481, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                DeepSeeLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3482, DConn, Nothing)
                            End Try

                        End If


                    ' ODBC, Standard ODBC, Rocket U2 and Select Platform all end in ODBCLogon on
                    ' both paths. Only their log codes differ.
                    Case "ODBC"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3283, DConn, Nothing)
                            End Try
                        Else
                            ' For example, with SelectedSchema "sales" and no row whose column 1
                            ' equals it, both filtered tables become empty clones and ODBCLogon
                            ' still runs on them.
                            Dim QueryTables = From Data In DConn.SchemaTables
                               Where Data(1) = GlobalVars.SelectedSchema
                               Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3284, DConn, Nothing)
                            End Try

                        End If


                    ' Standard ODBC logs 3285 and 3286. Rocket U2 and Snowflake reuse those same
                    ' two codes.
                    Case "Standard ODBC"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3285, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                               Where Data(1) = GlobalVars.SelectedSchema
                               Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3286, DConn, Nothing)
                            End Try

                        End If


                    ' Rocket U2 uses the same routine, filter and log codes as Standard ODBC.
                    Case "Rocket U2"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3285, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                               Where Data(1) = GlobalVars.SelectedSchema
                               Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3286, DConn, Nothing)
                            End Try

                        End If

                    ' The two Snowflake paths call different routines. The unfiltered path
                    ' refreshes AvailableSchemas for QuaneVo connections and calls SnowflakeLogon.
                    ' The filtered path calls ODBCLogon.
                    Case "Snowflake"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy

                            ' Only QuaneVo connections query the schema list, and only on the
                            ' unfiltered path. For other types AvailableSchemas is left unchanged.
                            If DConn.DConnection.Type = "QuaneVo" Then
                                Dim SchemaDt As DataTable
                                ' SHOW SCHEMAS goes through the QuaneVo service with the
                                ' connection's client instead of the local connection.
                                SchemaDt = QuaneVoTableReader.Read(WRServices.WRStandardQuery(DConn.DConnection, "SHOW SCHEMAS", DConn.client))
                                ' AvailableSchemas is replaced, not appended to, so it holds only
                                ' the schemas from this read. A read with no rows leaves it as an
                                ' empty list.
                                DConn.AvailableSchemas = New List(Of String)
                                For Each dr As DataRow In SchemaDt.Rows
                                    ' Column index 1 of each returned row is added as text.
                                    ' ToString turns a DBNull value into an empty string.
                                    DConn.AvailableSchemas.Add(dr(1).ToString)
                                Next
                            End If

                            Try
                                SnowflakeLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3285, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                               Where Data(1) = GlobalVars.SelectedSchema
                               Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                ' The filtered Snowflake path does not call SnowflakeLogon and
                                ' logs 3286, just like Standard ODBC.
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3286, DConn, Nothing)
                            End Try

                        End If

                    ' A ReturnType of "Select Platform" still takes the ODBC route, with its own
                    ' codes 3287 and 3288.
                    Case "Select Platform"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3287, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                ODBCLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3288, DConn, Nothing)
                            End Try

                        End If

                    ' OLEDB and MS Access both use OLEDBLogon with the same filtering as the ODBC
                    ' cases. Codes 3289 to 3292 separate the four outcomes.
                    Case "OLEDB"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                OLEDBLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3289, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                                 Where Data(1) = GlobalVars.SelectedSchema
                                 Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                           Where Data(1) = GlobalVars.SelectedSchema
                           Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                OLEDBLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3290, DConn, Nothing)
                            End Try
                        End If


                    ' MS Access differs from OLEDB only in its log codes, 3291 and 3292.
                    Case "MS Access"
                        If GlobalVars.SelectedSchema = "All Schemas" OrElse GlobalVars.SelectedSchema = "" Then
                            DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                            DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy
                            Try
                                OLEDBLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3291, DConn, Nothing)
                            End Try
                        Else
                            Dim QueryTables = From Data In DConn.SchemaTables
                               Where Data(1) = GlobalVars.SelectedSchema
                               Select Data

                            If QueryTables.Any Then
                                DConn.SchemaTablesFiltered = QueryTables.CopyToDataTable
                            Else
                                DConn.SchemaTablesFiltered = DConn.SchemaTables.Clone
                            End If

                            Dim QueryViews = From Data In DConn.SchemaViews
                                Where Data(1) = GlobalVars.SelectedSchema
                                Select Data

                            If QueryViews.Any Then
                                DConn.SchemaViewsFiltered = QueryViews.CopyToDataTable
                            Else
                                DConn.SchemaViewsFiltered = DConn.SchemaViews.Clone
                            End If

                            Try
                                OLEDBLogon(DConn, ParentNode)
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3292, DConn, Nothing)
                            End Try
                        End If

                    ' Like the Caché and Oracle cases, this provider skips the schema filter. It
                    ' goes to ADOLogon with log code 3280.
                    Case "Microsoft OLE DB for ODBC"

                        DConn.SchemaTablesFiltered = DConn.SchemaTables.Copy
                        DConn.SchemaViewsFiltered = DConn.SchemaViews.Copy

                        Try
                            ADOLogon(DConn, ParentNode)
                        Catch ex As Exception
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Populating tables. " & ex.Message, False, "", "Warning", 3280, DConn, Nothing)
                        End Try

                End Select

            End If

            ' The removal runs whenever NoErr was True, whether or not ReturnType matched a Case.
            GlobalVars.AppConnections.LoadingConnectionTables.Remove(DConn)
        Else
            ' DConn here is whatever ReturnConnection gave back after the failed open. An open
            ' that threw is logged twice, once with 26541 or 26542 and once here with 19456. An
            ' open that only returned False is logged here alone.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection was not opened, could not populate tables.", False, "", "Error", 19456, DConn, Nothing)
        End If

        ' These last steps run after success and failure alike: tree images are reset,
        ' SetConnection is called again, and only then is InThread cleared.
        VDMMain.ResetTVFilesImages()
        ' SetConnection gets SelectedConnection, not Name, so the connection just loaded is not
        ' what is passed here.
        GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
        GlobalVars.AppConnections.InThread = False
    End Sub

End Module
