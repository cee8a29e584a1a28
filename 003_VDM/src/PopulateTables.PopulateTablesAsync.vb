' Opens or reopens the connection named by the Guid string, loads its table lists, then fills the
' connection's filtered table and view DataTables and hands the connection to a logon routine
' chosen by its DConnection.ReturnType. Several pieces of shared state steer the run.
' AppConnections.InThread is raised for the run and lowered on its last line.
' LoadingConnectionTables holds the connection while its logon routine runs, and the global
' SelectedSchema decides whether the schema lists are copied whole or filtered. Option Compare
' Text makes every string comparison here case-insensitive, including the Select Case on
' ReturnType and each schema filter. Open failures are logged as errors and logon failures as
' warnings, each with its own numeric code, and the file-tree images and selected connection are
' reset at the end.
Option Compare Text

Imports System.Runtime.CompilerServices
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base

Partial Module PopulateTables
    ''' <summary>
    ''' Populates the selected connection's tables with tables and views, stored procedures
    ''' </summary>
    Public Async Function PopulateTablesAsync(Guid As String, Optional ReOpenConnection As Boolean = True, Optional Create As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing) As Task
        ' InThread stays True until the last line of the method, so it covers the open, the load
        ' and the logon call. An exception that escapes the Try blocks leaves the method before
        ' that reset runs.
        AppConnections.InThread = True
        ' opn starts True, so a known connection that is already open skips the reopen and goes
        ' straight to LoadTables.
        Dim opn As Boolean = True
        ' The two file trees are emptied only on a reopen. Passing ReOpenConnection = False keeps
        ' their nodes, and nothing else in the method depends on this flag.
        If ReOpenConnection Then
            VDMMain.tvFiles.Nodes.Clear()
            VDMMain.tvAdvQueryFiles.Nodes.Clear()
        End If
        ' A Guid already known to AppConnections takes the reopen path. An unknown Guid is
        ' registered and opened fresh.
        If AppConnections.Exists(Guid) Then
            ' Only a closed connection is reopened. An open one keeps opn = True from its initial
            ' value.
            If AppConnections.Closed(Guid) Then
                Try
                    ' The Boolean that ReopenConnectionAsync returns becomes opn. A False result
                    ' without an exception skips LoadTables the same way a thrown exception does.
                    opn = Await VDMMain.ReopenConnectionAsync(AppConnections.ReturnConnection(Guid))
                Catch ex As Exception
                    ' A failed reopen writes two log entries: 26542 here, and then 19456 from the
                    ' Else branch at the end, because opn is now False.
                    opn = False
                    WriteLog(ProcessID, RunInfo.View.ViewName, $"Error while re-opening connection, populating tables cancelled: {ex.Message}", False, "", "Error", 26542, AppConnections.ReturnConnection(Guid), Nothing)
                End Try
            End If
            ' Tables are loaded only for a connection that opened. When opn is False, the filtered
            ' copies and the logon below are skipped as well.
            If opn Then AppConnections.LoadTables(Guid)
        Else
            ' The connection is registered before opening, so ReturnConnection in the catch below
            ' can still find it and attach it to the 26541 log entry.
            AppConnections.AddConnection(Guid)
            Try
                ' OpenCon's Boolean result decides, like the reopen above, whether LoadTables and
                ' the logon dispatch run.
                opn = Await OpenCon(Guid)
            Catch ex As Exception
                opn = False
                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error while opening connection, populating tables cancelled: {ex.Message}", False, "", "Error", 26541, AppConnections.ReturnConnection(Guid), Nothing)
            End Try
            ' This is the same guard as in the reopen branch, so both paths reach the dispatch
            ' below with tables loaded or with opn False.
            If opn Then AppConnections.LoadTables(Guid)
        End If
        ' The connection is fetched once after both branches. It may be Nothing, which the check
        ' below handles and which the 19456 log entry then receives.
        Dim Conn = AppConnections.ReturnConnection(Guid)
        If opn Then
            ' The connection is listed in LoadingConnectionTables before any logon routine runs
            ' and is removed after the Select Case. Code that checks this list sees it as loading
            ' for the whole dispatch.
            AppConnections.LoadingConnectionTables.Add(Conn)
            If Conn IsNot Nothing Then
                ' ReturnType picks both the filtering and the logon routine, compared without
                ' regard to case. A ReturnType that matches no Case leaves the filtered tables as
                ' they were and calls no logon routine, but the remove and the reset steps still
                ' run.
                Select Case Conn.DConnection.ReturnType
                    ' Datasent copies only the tables, not the views. Its logon call has no Try,
                    ' so an exception from it leaves the method without the
                    ' LoadingConnectionTables removal.
                    Case "Datasent"
                        ' Copy gives SchemaTablesFiltered its own rows and structure, so later
                        ' filtering or changes to the filtered table leave SchemaTables itself
                        ' unchanged.
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        DatasentLogon(Conn, Create)
                    ' Four spellings share one branch and all reach CacheLogon. With Option
                    ' Compare Text, a differently cased "cache" also matches.
                    Case "InterSystems Caché", "InterSystems Cache", "Cache Client", "Cache"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                        Try
                            CacheLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                    ' Oracle ignores SelectedSchema and always copies every table and view before
                    ' OracleLogon.
                    Case "Oracle"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                        Try
                            OracleLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                    ' MySQL connections ignore SelectedSchema and are handed to KatabatLogon with
                    ' full copies of the schema lists.
                    Case "MySQL"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                        Try
                            KatabatLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                    ' IRIS uses the same CacheLogon routine and the same 3280 warning code as the
                    ' Cache spellings above, so the log code alone does not tell them apart.
                    Case "InterSystems IRIS"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                        Try
                            CacheLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                    ' IRIS for Health matches the IRIS branch exactly, including the 3280 code.
                    Case "InterSystems IRIS for Health"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                        Try
                            CacheLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                    ' SQL Client is the first branch to honour SelectedSchema. "All Schemas" or an
                    ' empty value copies every row, and any other value keeps only rows whose
                    ' column 1 equals it. For example, SelectedSchema "dbo" keeps rows with "dbo"
                    ' or "DBO" in column 1. Warning codes 3281 and 3282 tell the two paths apart.
                    Case "SQL Client"
                        ' Both the literal "All Schemas" and an empty selection mean no filter, so
                        ' either value produces full copies and the 3281 code on failure.
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                MSSQLLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3281, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            ' CopyToDataTable throws when the query yields no rows, so the Any
                            ' check guards it. When the selected schema has no tables,
                            ' SchemaTablesFiltered is set to an empty clone of SchemaTables.
                            ' The views filter on the next lines works the same way. The
                            ' query is deferred, so Any and CopyToDataTable each run the filter
                            ' over SchemaTables.
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            ' The views are filtered on the same column 1 with the same
                            ' SelectedSchema value as the tables, so both lists always describe
                            ' one schema.
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ' MSSQLLogon receives the filtered copies, while SchemaTables and
                                ' SchemaViews still hold every schema for later reselection.
                                MSSQLLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3282, Conn, Nothing)
                            End Try
                        End If
                    ' RevQ SaaS follows the SQL Client pattern with RevQLogon, logging 3381 on the
                    ' unfiltered path and 3382 on the filtered path.
                    Case "RevQ SaaS"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                RevQLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3381, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                RevQLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3382, Conn, Nothing)
                            End Try
                        End If
                    ' InterProse ACE reuses the 3381 and 3382 codes also used by RevQ SaaS. The
                    ' connection passed to WriteLog is what separates their entries.
                    Case "InterProse ACE"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                ACELogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3381, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ACELogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3382, Conn, Nothing)
                            End Try
                        End If
                    ' DeepSee differs between its two paths. With all schemas it sets
                    ' VDMSettings.MultipleDatabase to False and passes Nothing instead of Create,
                    ' so the node argument is dropped. With a chosen schema it leaves
                    ' MultipleDatabase untouched and passes Create through.
                    Case "InterSystems DeepSee"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            VDMSettings.MultipleDatabase = False
                            Try
                                ' Create is deliberately replaced by Nothing here, matching the
                                ' IRIS BI branch, whatever node the caller supplied.
                                DeepSeeLogon(Conn, Nothing)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3481, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                DeepSeeLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3482, Conn, Nothing)
                            End Try
                        End If
                    ' IRIS BI is identical to the DeepSee branch, including the MultipleDatabase
                    ' reset, the Nothing argument and the 3481 and 3482 codes.
                    Case "InterSystems IRIS BI"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            VDMSettings.MultipleDatabase = False
                            Try
                                DeepSeeLogon(Conn, Nothing)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3481, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                DeepSeeLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3482, Conn, Nothing)
                            End Try
                        End If
                    ' ODBC filters like SQL Client and calls ODBCLogon on both paths, with codes
                    ' 3283 and 3284.
                    Case "ODBC"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3283, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3284, Conn, Nothing)
                            End Try
                        End If
                    ' Standard ODBC also ends in ODBCLogon, but logs 3285 and 3286. Rocket U2 and
                    ' Snowflake reuse those codes.
                    Case "Standard ODBC"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3285, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3286, Conn, Nothing)
                            End Try
                        End If
                    ' Rocket U2 has the same body as Standard ODBC, codes included, so its log
                    ' entries differ only in the connection passed along.
                    Case "Rocket U2"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3285, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3286, Conn, Nothing)
                            End Try
                        End If
                    ' Snowflake uses SnowflakeLogon only when no schema is chosen. With a specific
                    ' schema it falls back to ODBCLogon on the filtered copies.
                    Case "Snowflake"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            ' Only QuaneVo connections refresh AvailableSchemas. The list is
                            ' rebuilt from column 1 of each SHOW SCHEMAS row and replaces any
                            ' earlier list.
                            If Conn.DConnection.Type = "QuaneVo" Then
                                ' The SHOW SCHEMAS query and its read sit outside any Try. A
                                ' failure here leaves the method before SnowflakeLogon, the
                                ' LoadingConnectionTables removal and the InThread reset.
                                Dim Q As Data.DataTable = QuaneVoTableReader.Read(WRServices.WRStandardQuery(Conn.DConnection, "SHOW SCHEMAS", Conn.client))
                                Conn.AvailableSchemas = New List(Of String)
                                For Each schema As DataRow In Q.Rows
                                    ' Column 1 of each SHOW SCHEMAS row is the only value kept,
                                    ' and ToString turns a null cell into an empty string rather
                                    ' than skipping it.
                                    Conn.AvailableSchemas.Add(schema(1).ToString)
                                Next
                            End If
                            Try
                                SnowflakeLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3285, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ' The filtered Snowflake path neither refreshes AvailableSchemas
                                ' nor calls SnowflakeLogon, so the list from the last unfiltered
                                ' run remains.
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3286, Conn, Nothing)
                            End Try
                        End If
                    ' Select Platform routes to ODBCLogon with its own codes, 3287 and 3288, and
                    ' otherwise matches the ODBC branch.
                    Case "Select Platform"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3287, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                ODBCLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3288, Conn, Nothing)
                            End Try
                        End If
                    ' OLEDB and MS Access both use OLEDBLogon after the usual schema filter. OLEDB
                    ' logs 3289 and 3290, and MS Access logs 3291 and 3292.
                    Case "OLEDB"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                OLEDBLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3289, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                OLEDBLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3290, Conn, Nothing)
                            End Try
                        End If
                    Case "MS Access"
                        If SelectedSchema = "All Schemas" OrElse SelectedSchema = "" Then
                            Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                            Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy
                            Try
                                OLEDBLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3291, Conn, Nothing)
                            End Try
                        Else
                            Dim result = From Data In Conn.SchemaTables Where Data(1) = SelectedSchema Select Data
                            If result.Any Then Conn.SchemaTablesFiltered = result.CopyToDataTable Else Conn.SchemaTablesFiltered = Conn.SchemaTables.Clone
                            Dim result2 = From Data In Conn.SchemaViews Where Data(1) = SelectedSchema Select Data
                            If result2.Any Then Conn.SchemaViewsFiltered = result2.CopyToDataTable Else Conn.SchemaViewsFiltered = Conn.SchemaViews.Clone
                            Try
                                OLEDBLogon(Conn, Create)
                            Catch ex As Exception
                                WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3292, Conn, Nothing)
                            End Try
                        End If
                    ' OLE DB for ODBC ignores SelectedSchema, copies every table and view, and
                    ' calls ADOLogon, logging the shared 3280 code.
                    Case "Microsoft OLE DB for ODBC"
                        Conn.SchemaTablesFiltered = Conn.SchemaTables.Copy
                        Conn.SchemaViewsFiltered = Conn.SchemaViews.Copy

                        Try
                            ADOLogon(Conn, Create)
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, $"Error Populating tables. {ex.Message}", False, "", "Warning", 3280, Conn, Nothing)
                        End Try
                End Select
            End If
            ' The connection is removed whether or not it was Nothing and whatever branch ran. A
            ' logon exception caught above still reaches this line.
            AppConnections.LoadingConnectionTables.Remove(Conn)
        Else
            ' This runs after any open or reopen failure, in addition to the entry already written
            ' there. Conn may be Nothing if the connection was never stored.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Connection was not opened, could not populate tables.", False, "", "Error", 19456, Conn, Nothing)
        End If
        ' The tree images are reset on both success and failure, after the logon routines have
        ' run.
        VDMMain.ResetTVFilesImages()
        ' AppConnections.SelectedConnection is passed back to SetConnection, whichever Guid was
        ' just populated, so this step does not select the populated connection itself.
        AppConnections.SetConnection(AppConnections.SelectedConnection)
        ' InThread is cleared last, after every UI and connection step above has finished.
        AppConnections.InThread = False
    End Function
End Module
