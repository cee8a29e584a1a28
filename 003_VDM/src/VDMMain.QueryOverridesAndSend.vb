' Substitutes override values into a view's query, sends the query on a connection, and builds the
' table and column references used in query text and in client-side filters. ProcessQueryOverrides
' rewrites con.Query in place for each enabled override parameter, using either a fixed value or
' the first cell returned by a lookup query. SendQuery sends con.Query by one of five paths and
' leaves the rows in con.Result: restoring saved data, looping over master desk strings, splitting
' into multi query segments, importing a data file, or calling FillTable. Failed sends are added
' to QueriesFailed and logged. FieldQueryValue and ReturnReportTableForField build qualified names
' for query text, while ResolveClientFilterColumn and DataViewColumnReference build bracketed
' DataView column names. Option Compare Text makes every = and <> between strings in this file
' case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Only read in this file: SendQuery's master desk branch sends each entry as its own
    ''' FillDetail call, in index order.
    ''' </summary>
    Private VDMMasterDeskSearchString As New ArrayList

    ''' <summary>
    ''' Each parameter with QueryOverride_Enabled gets a value, and every occurrence of its Name in
    ''' con.Query is replaced by that value. Any exception escaping the loop is logged as a warning
    ''' and swallowed, so later parameters are left unsubstituted in the query.
    ''' </summary>
    Private Sub ProcessQueryOverrides(con As ConnectionSchema)
        Try
            For Each Param As ViewParameter In RunInfo.View.Parameters

                If Param.QueryOverride_Enabled = True Then

                    ' The override is skipped when the parameter named by
                    ' QueryOverride_ParameterOverride already holds
                    ' QueryOverride_ParameterOverrideValue. For example, Name "?Region?" with
                    ' Value "'West'" and ObjectIdentifier "'" matches an override of "Region" with
                    ' value "West".
                    Dim OverrideValueAlreadySet As Boolean = False
                    If Param.QueryOverride_ParameterOverride <> "" Then
                        For i As Integer = 0 To RunInfo.View.Parameters.Count - 1
                            If RunInfo.View.Parameters.Item(i).Name.Replace("?", "") = Param.QueryOverride_ParameterOverride.Replace("?", "") Then
                                If RunInfo.View.Parameters.Item(i).Value.Replace(RunInfo.View.Parameters.Item(i).ObjectIdentifier, "") = Param.QueryOverride_ParameterOverrideValue Then
                                    OverrideValueAlreadySet = True
                                End If
                                ' Only the first parameter whose name matches is checked, whether
                                ' or not its value matched.
                                Exit For
                            End If
                        Next
                    End If

                    ' When skipped, Param.Value keeps its existing value, and that value is still
                    ' substituted into the query below.
                    If OverrideValueAlreadySet = False Then

                        ' In dynamic mode the override text is a query of its own, and the first
                        ' cell it returns becomes the value.
                        If Param.QueryOverride_Dynamic = True Then
                            Try
                                Param.Value = UpdateParameterQuery(Param.QueryOverride_Value, Nothing)

                                Dim RRW As New NonRangedReservedWords
                                ' Reserved word patterns are tried in list order with
                                ' case-insensitive regex, and only the first match is applied. The
                                ' result replaces the whole Param.Value, not just the matched
                                ' span.
                                For j As Integer = 0 To RRW.ReservedWords.Count - 1
                                    Dim Matches As Match
                                    Matches = Regex.Match(Param.Value, RRW.ReservedWords(j), RegexOptions.IgnoreCase)
                                    If Matches.Success Then
                                        Dim NNValue As String = ReservedWords.NonRangeReservedWords(RRW.ReservedWords(j), Matches.Value, Param, Param.Value, True, Nothing)
                                        'We do not need to add quotes to hard values
                                        If AppConnections.IsAccess = False Then
                                            Param.Value = NNValue
                                        Else
                                            Param.Value = NNValue
                                        End If
                                        Exit For
                                    End If
                                Next

                                Dim ODT As New DataTable
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Sending dynamic Override Query: " & Param.Value, False, "ProcessQueryOverrides", "Info", 15122, con, Nothing)
                                ' The lookup query runs on the same connection that the main query
                                ' will use.
                                con.FillDetail(ODT, Param.Value)

                                ' For these connection types the rows come from con.Result rather
                                ' than from the table passed to FillDetail.
                                If con.DConnection.Type = "QuaneVo" Or con.DConnection.Type = "RevQ SaaS" Or con.DConnection.Type = "InterProse ACE" Or con.DConnection.Type = "InterSystems DeepSee" Or con.DConnection.Type = "InterSystems IRIS BI" Then
                                    ODT = con.Result.Copy
                                End If

                                ' Only row 0, column 0 is read. With no rows the value becomes
                                ' empty, so the replace below deletes the parameter name from the
                                ' query.
                                If ODT.Rows.Count > 0 Then
                                    'We will use the value returned to update the variable based on datatype.
                                    Dim dataTypeLookup As String = Param.DataType
                                    Select Case dataTypeLookup
                                        Case "None"
                                            Param.Value = Convert.ToString(ODT.Rows(0)(0).ToString())
                                        Case "String"
                                            ' For example, a first cell of O'Neil with
                                            ' ObjectIdentifier "'" becomes 'O''Neil', because
                                            ' single quotes are doubled before wrapping.
                                            Param.Value = Param.ObjectIdentifier & Replace(Convert.ToString(ODT.Rows(0)(0).ToString), "'", "''") & Param.ObjectIdentifier
                                        Case "DateTime"
                                            ' CDate throws when the cell is not a date. The catch
                                            ' below then logs a warning and leaves Param.Value
                                            ' holding the lookup query text.
                                            Dim DateTime As Date = CDate(ODT.Rows(0)(0))
                                            ' The date is formatted with Param.DateFormat and
                                            ' wrapped in ObjectIdentifier, the same way as
                                            ' strings.
                                            Param.Value = Param.ObjectIdentifier & DateTime.ToString(Param.DateFormat) & Param.ObjectIdentifier
                                        Case Else
                                            Param.Value = Convert.ToString(ODT.Rows(0)(0).ToString)
                                    End Select
                                Else
                                    Param.Value = ""
                                End If

                            Catch ex As Exception
                                ' Processing continues after the warning, and whatever Param.Value
                                ' holds at this point is still substituted at the replace below.
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Error during dynamic Override Query: " & ex.Message, False, "ProcessQueryOverrides", "Warning", 15123, con, Nothing)
                            End Try
                        Else
                            ' The static path runs the same reserved word scan on a local copy.
                            ' Param.Value is therefore set exactly once: to the reserved word
                            ' result if a pattern matched, otherwise to the resolved override
                            ' text.
                            Dim ParamString As String = UpdateParameterQuery(Param.QueryOverride_Value, Nothing)
                            Dim RRW As New NonRangedReservedWords
                            Dim RangeReservedWord As Boolean = False
                            For j As Integer = 0 To RRW.ReservedWords.Count - 1
                                Dim Matches As Match
                                Matches = Regex.Match(ParamString, RRW.ReservedWords(j), RegexOptions.IgnoreCase)
                                If Matches.Success Then
                                    Dim NNValue As String = ReservedWords.NonRangeReservedWords(RRW.ReservedWords(j), Matches.Value, Param, ParamString, True, Nothing)
                                    RangeReservedWord = True
                                    'We do not need to add quotes to hard values
                                    If AppConnections.IsAccess = False Then
                                        Param.Value = NNValue
                                    Else
                                        Param.Value = NNValue
                                    End If
                                    Exit For
                                End If
                            Next

                            If RangeReservedWord = False Then
                                Param.Value = ParamString
                            End If
                        End If

                    End If

                    ' String.Replace is ordinal and case-sensitive despite Option Compare Text,
                    ' and it replaces every occurrence of the name.
                    con.Query = con.Query.Replace(Param.Name, Param.Value)

                End If
            Next
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error during Override Parameter Processing: " & ex.Message, False, "PrepSearchString", "Warning", 15124, con, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' The rows end up in con.Result, and for multi queries also in RunInfo.MultiQueryDS.
    ''' Exceptions reaching the outer handler are recorded, logged and rethrown.
    ''' </summary>
    Private Sub SendQuery(con As ConnectionSchema)

        ' This flag is passed to ReportBuilderDatabaseFailure.FromException in the outer handler.
        ' It is set just before each fill call.
        Dim ManuallyClosed As Boolean = False
        Try
            ' Within this method only the saved-data path sets TableFilled back to True.
            TableFilled = False

            'Here we need to set the query to the Query Statement function
            If HasSavedData = False Then
                ' The command string is only rebuilt when no saved data will be used.
                Try
                    ' Exceptions from building the command string are logged, and sending
                    ' continues.
                    con.InitializeCommandString(con.Query, GlobalVars.SearchStringSummary)
                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error building command string: " & ex.Message, False, "SendQuery", "Warning", 1987, con, Nothing)

                End Try
            End If


            ' This runs on every call, including calls that go on to restore saved data.
            VDMLargeListProcessing(con)

            'If this variable is set to true return saved dataset if one exists
            If HasSavedData = True AndAlso ReportHasLoadedDataSet(RunInfo.View) Then
                RestoreSavedMultiQueryDataSet()

                If RunInfo.View.SavedDetailData IsNot Nothing Then
                    AppConnections.UpdateResults(RunInfo.View.SavedDetailData, con.ConnectionName)
                    con.Result = RunInfo.View.SavedDetailData.Copy
                    TableFilled = True
                    bs.DataSource = AppConnections.Results(con.ConnectionName)
                End If
                Return
            End If

            ' Master desk is tested before the multi query splitter, so a query containing both
            ' text fragments takes this branch. InStr with CompareMethod.Text ignores case.
            If InStr(con.Query, "VDMMASTERDESK", CompareMethod.Text) <> 0 Then
                ' we don't want to replace any {VDM} statements for the Master Deck.  Just move ahead.
                If RunInfo.View.CSGrouping = True Then
                    ProcessMasterList(MasterList)

                    For i As Integer = 0 To VDMMasterDeskSearchString.Count - 1
                        ' When QueryDelay is above zero, every string after the first waits
                        ' QueryDelay seconds (2 gives 2000 ms) and reopens the connection if it is
                        ' closed. The connection is then closed after each fill. The first string
                        ' always runs directly.
                        If VDMSettings.QueryDelay > 0 AndAlso i > 0 Then
                            System.Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                            If AppConnections.Closed(con.ConnectionName) = True Then
                                ManuallyClosed = False
                                AppConnections.ReOpenConnection(con.ConnectionName)
                                AppConnections.ConnectionsInSearch.Add(con)
                            End If
                            ManuallyClosed = True
                            con.FillDetail(VDMMasterDeskSearchString(i))
                            con.DConnection.Connection.Close()
                            AppConnections.ConnectionsInSearch.Remove(con)
                            WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & con.ConnectionName, False, "", "Info", 27894, con, Nothing)
                        Else
                            ManuallyClosed = True
                            con.FillDetail(VDMMasterDeskSearchString(i))
                        End If
                    Next
                Else
                    ' No query is sent in this case, and con.Result is left as it was.
                    XtraMessageBox.Show("Master Desk Views require Client Side Grouping to be enabled.", "Client Side Grouping")
                End If
            ElseIf InStr(con.Query, RunInfo.View.MultiQuerySplitter, CompareMethod.Text) <> 0 AndAlso con.Query.Contains("{DatasentExecuteReturn}") = False AndAlso con.Query.Contains("{DatasentExecuteInitial}") = False Then

                RunInfo.MultiQuery = True
                ' A limit of -1 means no limit on the number of pieces. For example, splitter ";;"
                ' applied to "A;;B" gives two segments, numbered 1 and 2 in logs and errors.
                Dim SplitQuery() As String = Split(con.Query, RunInfo.View.MultiQuerySplitter, -1, CompareMethod.Text)
                RunInfo.MultiQueryDS = New DataSet("AllResults")
                For i As Integer = 0 To SplitQuery.Count - 1
                    Dim QuerySegment As MultiQuerySegmentInfo = ParseMultiQuerySegment(SplitQuery(i), i + 1)
                    Dim QueryScript As String = QuerySegment.Query
                    Dim IndividualQueryTable As String = QuerySegment.TableName
                    Dim MultiQueryCon As ConnectionSchema = Nothing
                    Dim ManuallyOpenedMultiQueryConnection As Boolean = False
                    Dim ManuallyClosedMultiQueryConnection As Boolean = False
                    Try
                        ' A segment can resolve to a connection other than con, as the error
                        ' naming in the catch shows.
                        MultiQueryCon = ResolveMultiQueryConnection(con, QuerySegment, i + 1)
                        Dim MultiQueryContext As String = String.Format("(Multi Query {0} - {1})", i + 1, IndividualQueryTable)
                        WriteLog(ProcessID, RunInfo.View.ViewName, BuildQuerySendStatement(MultiQueryContext, QueryScript, RunInfo.View.RedactQuery), False, "FillData", "Info", 27900, MultiQueryCon, Nothing)

                        'create temp DT for multi query items
                        Dim tempmultitable As New DataTable
                        ' Result is reset so that the fallback below cannot pick up an earlier
                        ' segment's table.
                        MultiQueryCon.Result = New DataTable
                        ' This uses the same delay scheme as master desk. The connection is
                        ' removed from ConnectionsInSearch only if this code reopened it, and the
                        ' flag is cleared so that the Finally block does not remove it a second
                        ' time.
                        If VDMSettings.QueryDelay > 0 AndAlso i > 0 Then
                            System.Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                            If AppConnections.Closed(MultiQueryCon.ConnectionName) = True Then
                                AppConnections.ReOpenConnection(MultiQueryCon.ConnectionName)
                                AppConnections.ConnectionsInSearch.Add(MultiQueryCon)
                                ManuallyOpenedMultiQueryConnection = True
                            End If
                            ManuallyClosedMultiQueryConnection = True
                            MultiQueryCon.FillDetail(tempmultitable, QueryScript)
                            MultiQueryCon.DConnection.Connection.Close()
                            If ManuallyOpenedMultiQueryConnection Then
                                AppConnections.ConnectionsInSearch.Remove(MultiQueryCon)
                                ManuallyOpenedMultiQueryConnection = False
                            End If
                            WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & MultiQueryCon.ConnectionName, False, "", "Info", 27894, MultiQueryCon, Nothing)
                        Else
                            ManuallyClosedMultiQueryConnection = True
                            MultiQueryCon.FillDetail(tempmultitable, QueryScript)
                        End If
                        ' The table filled directly is preferred. If it has no columns and no
                        ' rows, the table FillDetail left in Result is used instead, which matters
                        ' for connections that report through Result.
                        If tempmultitable.Columns.Count > 0 OrElse tempmultitable.Rows.Count > 0 Then
                            MultiQueryCon.Result = tempmultitable.Copy()
                        ElseIf MultiQueryCon.Result IsNot Nothing Then
                            tempmultitable = MultiQueryCon.Result.Copy()
                        End If
                        ' The name is applied again after cleaning because CleanTableNumericNulls
                        ' returns a table that is assigned in place of the current one.
                        tempmultitable.TableName = IndividualQueryTable
                        If RunInfo.View.ReplaceNumericNulls Then
                            tempmultitable = CleanTableNumericNulls(tempmultitable)
                            tempmultitable.TableName = IndividualQueryTable
                        End If

                        ' Copies are added because a DataTable can belong to only one DataSet, and
                        ' tempmultitable is reused just below.
                        RunInfo.MultiQueryDS.Tables.Add(tempmultitable.Copy)
                        MultiQueryCon.Result = tempmultitable.Copy
                    Catch ex As OperationCanceledException When AppConnections.SearchAbortRequested
                        Throw
                    Catch ex As Exception
                        ' The error is named after the resolved connection, or else the segment's
                        ' connection profile, or else con.
                        Dim MultiQueryError As String = If(MultiQueryCon IsNot Nothing, MultiQueryCon.ConnectionName, If(QuerySegment.HasConnectionProfile, QuerySegment.ConnectionProfile, con.ConnectionName))
                        Dim AMQ As New QueryError With {
                            .Connection = MultiQueryError,
                            ._Error = String.Format("Multi Query {0} - {1}: {2}", i + 1, IndividualQueryTable, ex.Message),
                            .DatabaseFailure = ReportBuilderDatabaseFailure.FromException(ex, ManuallyClosedMultiQueryConnection, IsReportBuilderProviderConnectionOpen(MultiQueryCon))
                        }
                        QueriesFailed.Add(AMQ)
                        Dim MultiQueryLogCon As ConnectionSchema = If(MultiQueryCon, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Error searching multi query " & (i + 1).ToString & " (" & IndividualQueryTable & ") for the connection " & MultiQueryError & ": " & ex.Message, False, "FillData", "Error", 27901, MultiQueryLogCon, Nothing)
                        ' An empty placeholder table keeps each table's position in MultiQueryDS
                        ' equal to its segment number minus one.
                        Dim tempmultitable As DataTable = New DataTable(IndividualQueryTable)
                        RunInfo.MultiQueryDS.Tables.Add(tempmultitable)
                    Finally
                        ' This covers exceptions thrown after a reopen but before the normal
                        ' removal.
                        If ManuallyOpenedMultiQueryConnection AndAlso MultiQueryCon IsNot Nothing Then
                            AppConnections.ConnectionsInSearch.Remove(MultiQueryCon)
                        End If
                    End Try

                Next

                ' Each segment that is not aborted adds exactly one table, so Tables(0) is always
                ' the first segment's table.
                con.Result = RunInfo.MultiQueryDS.Tables(0)

            ElseIf RunInfo.View.SummaryOnlyView = False Then

                'The new CDS will have already loaded the temp table if available as a file based connection, so call that here
                Dim isdesktopdataview As Boolean = False
                ' File import is used only when the connection has DataFileInfo and no SQL
                ' database is configured.
                If con.DataFileInfo IsNot Nothing AndAlso VDMSettings.SQLDatabase = "" Then
                    isdesktopdataview = True
                End If

                If isdesktopdataview Then
                    'set the connections locations
                    For Each Param As ViewParameter In RunInfo.View.Parameters
                        If Param.Type = "Open Dialog" Then
                            Select Case Param.DialogType
                                Case "Single"
                                    con.DataFileInfo.Location = Param.Value
                                Case "Multi"
                                    con.DataFileInfo.Locations = Split(Param.Value, "|")
                                Case "Directory"
                                    con.DataFileInfo.Directory = Param.Value
                            End Select
                        End If
                    Next

                    con.DataFileInfo.ImportFileToTable(True, True)
                    con.Result = con.DataFileInfo.Table.Copy()
                Else

                    'Master Deskbook Caveat.  If not grouped by the Supervisor, there won't be any dataselect horse...  This is why we're doing these crazy next lines.
                    ManuallyClosed = True
                    ' Without large list strings a single FillTable call runs, labelled
                    ' "(Standard)". Otherwise one call runs per string, labelled from "Large List
                    ' Query: 1" upwards.
                    If VDMLargeListSearchStringArray.Count = 0 Then
                        FillTable(con, "(Standard)", RunInfo.View.RedactQuery)
                    Else
                        For i As Integer = 0 To VDMLargeListSearchStringArray.Count - 1
                            FillTable(con, "Large List Query: " & (i + 1), VDMLargeListSearchStringArray.Item(i), i, RunInfo.View.RedactQuery)
                        Next
                    End If

                End If

            End If

            ' This applies to every path except the restore path. In the multi query path the
            ' segment tables were already cleaned individually.
            If RunInfo.View.ReplaceNumericNulls Then
                con.Result = CleanTableNumericNulls(con.Result)

            End If

            Dim EFilter As String = ExpressionFilterStatement

        Catch ex As Exception

            Dim VError As New QueryError
            VError.Connection = con.ConnectionName
            VError.DatabaseFailure = ReportBuilderDatabaseFailure.FromException(ex, ManuallyClosed, IsReportBuilderProviderConnectionOpen(con))
            ' On a user abort the error text is replaced, and VDMError and AddViewError are left
            ' untouched.
            If AppConnections.SearchAbortRequested Then
                VError._Error = "Search aborted by user."
            Else
                VError._Error = ex.Message
            End If

            QueriesFailed.Add(VError)

            If AppConnections.SearchAbortRequested Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Search aborted by user.", False, "SendQuery", "Info", 1987, con, Nothing)
            Else
                VDMError = 1
                WriteLog(ProcessID, RunInfo.View.ViewName, ex.Message, False, "SendQuery", "Error", 1987, con, Nothing)
                AddViewError(ex.Message, "GetData", "Error with SQL Statement")
            End If
            ' For API runs an application exit is requested, but the exception is still rethrown
            ' afterwards.
            If RunningAPI Then
                CloseVDM = True
                Application.Exit()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the provider connection is a DbConnection in the Open state. The
    ''' null-conditional operators return Nothing for a missing con or DConnection, and any
    ''' exception yields False, so the error handlers calling this cannot fail here.
    ''' </summary>
    Private Shared Function IsReportBuilderProviderConnectionOpen(con As ConnectionSchema) As Boolean
        Try
            Dim nativeConnection As System.Data.Common.DbConnection = TryCast(con?.DConnection?.Connection, System.Data.Common.DbConnection)
            Return nativeConnection IsNot Nothing AndAlso nativeConnection.State = ConnectionState.Open
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For one specific ReturnType the raw table name is returned with no alias. Otherwise both
    ''' names pass through IdentifierQueryName and are joined with a space when UseAlias is set.
    ''' With no declared return type, the function returns Object.
    ''' </summary>
    Private Function SetTableNameAlias(Table As String, TAlias As String, UseAlias As Boolean)
        Dim ConSchema As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        If ConSchema IsNot Nothing AndAlso ConSchema.DConnection.ReturnType = "Rocket U2" Then
            Return Table
        Else
            Dim Tab As String = IdentifierQueryName(Table)
            Dim Als As String = IdentifierQueryName(TAlias)
            If UseAlias Then
                Return Tab + " " + Als
            Else
                Return Tab
            End If
        End If

    End Function

    ''' <summary>
    ''' Expression and Formula fields return their Value text unchanged, and the type test ignores
    ''' case. For example, field "Amount" in table "Orders" with schema "dbo" and no alias use
    ''' passes "dbo.Orders" and "Amount" to IdentifierQueryName and joins the two results with ".".
    ''' </summary>
    Private Function FieldQueryValue(field As ReportField, report As ViewInfo, connectionName As String) As String
        If field Is Nothing Then Return ""

        If field.Type = "Expression" OrElse field.Type = "Formula" Then
            Return field.Value
        End If

        Dim fieldName As String = IdentifierLookupName(field.Field)
        Dim tableName As String = IdentifierLookupName(field.Table)
        Dim schemaName As String = IdentifierLookupName(field.Schema)

        ' With no table, the field name is returned alone.
        If tableName = "" Then
            Return IdentifierQueryName(fieldName)
        End If

        Dim AlterQueryTableName As String = tableName
        ' When the view uses aliases in the query, a matching report table's TableAlias is used,
        ' falling back to its TableName if the alias is blank. If no report table matches,
        ' schema.table is used.
        If report IsNot Nothing AndAlso report.UseAliasInQuery Then
            Dim reportTable As VDMTable = ReturnReportTableForField(report, tableName, schemaName, connectionName)
            If reportTable IsNot Nothing Then
                AlterQueryTableName = IdentifierLookupName(reportTable.TableAlias)
                If AlterQueryTableName = "" Then AlterQueryTableName = IdentifierLookupName(reportTable.TableName)
            ElseIf schemaName <> "" Then
                AlterQueryTableName = schemaName & "." & tableName
            End If
        ElseIf schemaName <> "" Then
            AlterQueryTableName = schemaName & "." & tableName
        End If

        Return IdentifierQueryName(AlterQueryTableName) & "." & IdentifierQueryName(fieldName)
    End Function

    ''' <summary>
    ''' Looks up schema.table first and then the bare table name. A report table qualifies when its
    ''' connection or the requested connection is blank, or when the two are equal. The first
    ''' qualifying table in list order whose name, alias, prefix.alias or prefix.name matches is
    ''' returned.
    ''' </summary>
    Private Function ReturnReportTableForField(report As ViewInfo, tableName As String, schemaName As String, connectionName As String) As VDMTable
        If report Is Nothing Then Return Nothing

        Dim tableIdentifiers As New List(Of String)
        Dim TableNameNoBrackets As String = IdentifierLookupName(tableName)
        Dim SchemaNameNoBrackets As String = IdentifierLookupName(schemaName)

        If SchemaNameNoBrackets <> "" Then tableIdentifiers.Add(SchemaNameNoBrackets & "." & TableNameNoBrackets)
        tableIdentifiers.Add(TableNameNoBrackets)

        For i As Integer = 0 To report.ReportTables.Count - 1
            Dim reportTable As VDMTable = report.ReportTables(i)
            If reportTable.Connection = "" OrElse connectionName = "" OrElse reportTable.Connection = connectionName Then
                Dim reportTableIdentifiers As New List(Of String)
                Dim reportTableName As String = IdentifierLookupName(reportTable.TableName)
                Dim reportTableAlias As String = IdentifierLookupName(reportTable.TableAlias)
                Dim reportTablePrefix As String = IdentifierLookupName(reportTable.TablePrefix)

                If reportTableName <> "" Then reportTableIdentifiers.Add(reportTableName)
                If reportTableAlias <> "" Then reportTableIdentifiers.Add(reportTableAlias)
                If reportTablePrefix <> "" Then
                    If reportTableAlias <> "" Then reportTableIdentifiers.Add(reportTablePrefix & "." & reportTableAlias)
                    If reportTableName <> "" Then reportTableIdentifiers.Add(reportTablePrefix & "." & reportTableName)
                End If

                ' List.Contains compares ordinally and is case-sensitive, unlike the = comparisons
                ' elsewhere in this file. For example, "dbo.Orders" matches a table with
                ' TablePrefix "dbo" and TableName "Orders", but "DBO.Orders" does not.
                For Each tableIdentifier As String In tableIdentifiers
                    If reportTableIdentifiers.Contains(tableIdentifier) Then Return reportTable
                Next
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Blank or whitespace names are returned unbracketed. Backslashes are escaped before ] so that
    ''' the escape added for ] is not doubled. For example, a]b becomes [a\]b].
    ''' </summary>
    Private Function DataViewColumnReference(columnName As String) As String
        If String.IsNullOrWhiteSpace(columnName) Then Return columnName
        Return "[" & columnName.Replace("\", "\\").Replace("]", "\]") & "]"
    End Function

    ''' <summary>
    ''' BindingTable is used if it has columns, otherwise BindingTableFiltered. If neither has
    ''' columns, the field's own name is returned bracketed.
    ''' </summary>
    Private Function ResolveClientFilterColumn(field As ReportField) As String
        If field Is Nothing Then Return ""

        Dim bindingTable As DataTable = Nothing
        If AppConnections.BindingTable IsNot Nothing AndAlso AppConnections.BindingTable.Columns.Count > 0 Then
            bindingTable = AppConnections.BindingTable
        ElseIf AppConnections.BindingTableFiltered IsNot Nothing AndAlso AppConnections.BindingTableFiltered.Columns.Count > 0 Then
            bindingTable = AppConnections.BindingTableFiltered
        End If

        If bindingTable Is Nothing Then
            Return DataViewColumnReference(IdentifierLookupName(field.Field))
        End If

        ' The candidate names are Field, Value and DBTable.Field. Blank parts are skipped.
        Dim identifiers As New List(Of String)
        If field.Field <> "" Then identifiers.Add(IdentifierLookupName(field.Field))
        If field.Value <> "" Then identifiers.Add(IdentifierLookupName(field.Value))
        If field.DBTable <> "" AndAlso field.Field <> "" Then identifiers.Add(IdentifierLookupName(field.DBTable & "." & field.Field))

        ' Columns are checked in order, and the first exact or last-segment match wins. For
        ' example, with field "Amount", the column "Orders.Amount" has leaf "Amount" and returns
        ' "[Orders.Amount]".
        For Each column As DataColumn In bindingTable.Columns
            Dim columnNameForIdentifierLookup As String = IdentifierLookupName(column.ColumnName)
            If identifiers.Contains(columnNameForIdentifierLookup) Then Return DataViewColumnReference(column.ColumnName)

            Dim leafName As String = columnNameForIdentifierLookup
            If leafName.Contains(".") Then
                Dim parts() As String = leafName.Split("."c)
                leafName = parts(parts.Length - 1)
            End If
            ' The candidate list uses a case-sensitive Contains, while the direct comparison with
            ' the field name uses = and so ignores case.
            If identifiers.Contains(leafName) OrElse IdentifierLookupName(field.Field) = leafName Then Return DataViewColumnReference(column.ColumnName)
        Next

        ' When no column matches, the result is the same fallback used when there is no binding
        ' table.
        Return DataViewColumnReference(IdentifierLookupName(field.Field))
    End Function

End Class
