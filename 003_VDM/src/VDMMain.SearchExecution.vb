' Fills view parameters and user-defined fields into SQL text, tidies result tables, and resets
' the window after a search ends or fails. UpdateParameterQuery uses ReturnParameterType and
' ReturnParameterWithOperator to decide how each parameter value is written into the query.
' FinishGetData either fills the command table from the report fields, when ImportSQLQuery is set,
' or shows the query text, when ExecuteQuery is set. SearchFailedToExecute restores the same
' controls and, for scheduler runs, records the failure on the schedule. Both clear
' AppConnections.SearchInProgress and stop the search timers.
Option Compare Text

Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevExpress.CodeParser
Imports DevExpress.Data.Linq.Helpers
Imports DevExpress.Utils.Win.Hook
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.Utils
Imports DevExpress.Utils.Html.Internal
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports VDM.Models.Scheduler

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region "Global Variables"

#End Region


#Region "Search Logic"
    ''' <summary>
    ''' All of the work is done by InitializeSearch.
    ''' </summary>
    Private Sub SearchData()
        Call InitializeSearch()
    End Sub

    Private Function ReturnParameterType(Name As String) As String
        For i = 0 To ParametersWithTypes.Count - 1
            If Name = ParametersWithTypes(i).Name Then
                Return ParametersWithTypes(i).POperator
            End If
        Next

        Return ""
    End Function

    Public Function UpdateParameterQuery(ByVal Query As String, Optional QueryConnection As ConnectionSchema = Nothing)
        Dim TView = RunInfo.ReturnView()
        Dim IsAccessConnection As Boolean = AppConnections.IsAccess
        ' A given connection overrides AppConnections.IsAccess. Its Type is compared with "MS
        ' Access" ignoring case.
        If QueryConnection IsNot Nothing AndAlso QueryConnection.DConnection IsNot Nothing Then
            IsAccessConnection = String.Equals(QueryConnection.DConnection.Type, "MS Access", StringComparison.OrdinalIgnoreCase)
        End If

        For i = 0 To TView.Parameters.Count - 1
            Dim Param As New ViewParameter
            Param = TView.Parameters(i)
            Dim myType As String = ReturnParameterType(Param.Name)

            ' Only parameters listed with an operator get their value rewritten through
            ' StandardLike.
            If myType <> "" Then
                Param.Value = ReturnParameterWithOperator(Param.Value, myType)
            End If

            Dim nonRanged = New NonRangedReservedWords

            ' When the value matches any reserved-word pattern, its quote marks are removed, or
            ' its # marks on Access, so the value is no longer wrapped as a literal. Only the
            ' first matching pattern is acted on.
            For t = 0 To nonRanged.ReservedWords.Count - 1
                If Regex.Match(Param.Value, nonRanged.ReservedWords(t), RegexOptions.IgnoreCase).Success Then
                    If Not IsAccessConnection Then
                        Param.Value = Param.Value.Replace("'", "")
                        Exit For
                    Else
                        Param.Value = Param.Value.Replace("#", "")
                        Exit For
                    End If
                End If
            Next

            ' With suppression allowed, a value equal to SuppressValue removes the placeholder
            ' entirely. Under Option Compare Text this match ignores case.
            If Param.AllowSuppressSQL Then
                'Is Suppressed
                If Param.Value = Param.SuppressValue Then
                    Query = Query.Replace(Param.Name, "")
                Else
                    ' A two-step replace. The placeholder becomes SQLStatement, and any copy of
                    ' the name inside that statement is then filled with the value. For example,
                    ' with name @P1, statement "AND x = @P1" and value 5, "WHERE 1=1 @P1" becomes
                    ' "WHERE 1=1 AND x = 5".
                    Query = Query.Replace(Param.Name, Param.SQLStatement)
                    Query = Query.Replace(Param.Name, Param.Value)
                End If
            Else
                'Is not Suppressed
                If Param.Value = "" AndAlso Param.DefaultValue <> "" Then
                    ' An empty value falls back to DefaultValue only when a default is set.
                    ' Otherwise the placeholder is replaced with the empty value.
                    Query = Query.Replace(Param.Name, Param.DefaultValue)
                Else
                    Query = Query.Replace(Param.Name, Param.Value)
                End If
            End If
        Next

        ' A failure here is recorded as a view error, and the query is still returned with its
        ' parameters filled. Under Option Compare Text the "QuaneVo" type test ignores case, while
        ' Query.Contains does not.
        Try
            Dim ConnectionWithUDF As ConnectionSchema = QueryConnection
            If ConnectionWithUDF Is Nothing Then
                ConnectionWithUDF = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
            End If
            If ConnectionWithUDF.DConnection.Type = "QuaneVo" Then
                Dim tPFS As List(Of VDMDefinedField) = WRServices.WRViewUserUDFS(ConnectionWithUDF)
                For Each tDef In tPFS
                    If Query.Contains(tDef.QueryValue) Then
                        Query = Query.Replace(tDef.QueryValue, tDef.Value)
                    End If
                Next
            End If
        Catch ex As Exception
            AddViewError(ex.Message, "UpdateParameterQuery", "Error retrieving user defined fields")
        End Try

        Return Query
    End Function

    ''' <summary>
    ''' Maps an operator name to a StandardLike position. Each "Does not" operator uses the same
    ''' position as its positive form. Any other operator, including "Equals" or an unknown name,
    ''' returns the value unchanged.
    ''' </summary>
    Private Function ReturnParameterWithOperator(Value As String, Op As String) As String
        Select Case Op
            Case "Starts with"
                Return StandardLike(Value, "Front")
            Case "Ends with"
                Return StandardLike(Value, "End")
            Case "Contains"
                Return StandardLike(Value, "Contains")
            Case "Does not start with"
                Return StandardLike(Value, "Front")
            Case "Does not end with"
                Return StandardLike(Value, "End")
            Case "Does not contain"
                Return StandardLike(Value, "Contains")
        End Select

        Return Value
    End Function

    ''' <summary>
    ''' Returns the window to its idle state after a search and sets both grid-layout restore flags.
    ''' It then either fills CmdTable or shows the SQL, depending on ImportSQLQuery.
    ''' </summary>
    Private Sub FinishGetData()
        Dim ConnectionsWithReportUDF As List(Of String) = RetrieveReportConnections()
        ViewSQLQuery = False
        AppConnections.SearchInProgress = False
        tmrSearch.Stop()
        tssRowCount.Caption = ""
        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        ResetToolStripMenuItem.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        tmrVDM.Enabled = False
        ProgressBar1.Visibility = BarItemVisibility.Never
        btnAbortSearch.Visibility = BarItemVisibility.Always
        RestoreGridLayout = True
        RestoreSummaryGridLayout = True
        tmrSearch.Stop()

        ' Builds one CmdTable entry per report field, in report order. The last field ends with a
        ' space and every other field ends with a comma, so the list forms a valid column list.
        If ImportSQLQuery Then
            Dim tConn As ConnectionSchema
            tConn = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

            For i = 0 To RunInfo.View.ReportFields.Count - 1
                Dim tvfield = ReturnVDMField(ReturnVDMTableByAlias(RunInfo.View, RunInfo.View.ReportFields(i).Table), RunInfo.View.ReportFields(i).Field)
                Dim DT As String = "None"
                If tvfield IsNot Nothing Then DT = ReturnCommandDataType(tvfield.DataTypeIndex)
                ' @DBF fields are computed, so their CustomFunction text is wrapped in parentheses
                ' in place of a column name.
                If RunInfo.View.ReportFields(i).Table = "@DBF" Then
                    If i = RunInfo.View.ReportFields.Count - 1 Then
                        CmdTable.Values.Add(New CommandValue With {.Name = RunInfo.View.ReportFields(i).Field, .Description = "", .FieldName = "(" & RunInfo.View.ReportFields(i).CustomFunction & ") ", .FieldEndCharacter = " ", .DataType = DT})
                    Else
                        CmdTable.Values.Add(New CommandValue With {.Name = RunInfo.View.ReportFields(i).Field, .Description = "", .FieldName = "(" & RunInfo.View.ReportFields(i).CustomFunction & "),", .FieldEndCharacter = ",", .DataType = DT})
                    End If
                    CmdTable.LstValues.Items.Add(RunInfo.View.ReportFields(i).Field)
                ElseIf RunInfo.View.ReportFields(i).Table = "@VDMEX" Then
                    ' @VDMEX fields get no CmdTable entry and are instead removed from the query
                    ' text. Their CommandName has "@VDMEX." turned into "@EX", so "@VDMEX.Total"
                    ' removes "'@EXTotal',". When the field is last, ", '@EXTotal'" is removed
                    ' instead, and the previous entry's trailing comma becomes a space so the list
                    ' still ends cleanly.
                    If i = RunInfo.View.ReportFields.Count - 1 Then
                        If CmdTable.Values.Count > 0 Then
                            Dim lastValue = CmdTable.Values(CmdTable.Values.Count - 1)
                            lastValue.FieldEndCharacter = " "
                            lastValue.FieldName = lastValue.FieldName.Substring(0, lastValue.FieldName.Length - 1)
                            lastValue.FieldName = lastValue.FieldName & " "
                        End If
                        tConn.Query = tConn.Query.Replace(", '" & RunInfo.View.ReportFields(i).CommandName.Replace("@VDMEX.", "@EX") & "'", "")
                    Else
                        tConn.Query = tConn.Query.Replace("'" & RunInfo.View.ReportFields(i).CommandName.Replace("@VDMEX.", "@EX") & "',", "")
                    End If
                Else
                    ' Plain fields use CommandName directly. DT stays "None" when the field is not
                    ' found in its table.
                    If i = RunInfo.View.ReportFields.Count - 1 Then
                        CmdTable.Values.Add(New CommandValue With {.Name = RunInfo.View.ReportFields(i).Field, .Description = "", .FieldName = RunInfo.View.ReportFields(i).CommandName & " ", .FieldEndCharacter = " ", .DataType = DT})
                    Else
                        CmdTable.Values.Add(New CommandValue With {.Name = RunInfo.View.ReportFields(i).Field, .Description = "", .FieldName = RunInfo.View.ReportFields(i).CommandName & ",", .FieldEndCharacter = ",", .DataType = DT})
                    End If
                    CmdTable.LstValues.Items.Add(RunInfo.View.ReportFields(i).Field)
                End If
            Next

            CmdTable.TxtCommandText.Text = tConn.Query
        Else
            Dim vsq As New SQLStatement
            ' The per-connection listing is used only in multiple-database mode with more than one
            ' connection. Each query is headed with its connection name, and no summary text is
            ' set in that case.
            If VDMSettings.MultipleDatabase And ConnectionsWithReportUDF.Count > 1 Then
                For i = 0 To ConnectionsWithReportUDF.Count - 1
                    Dim tConn As ConnectionSchema
                    tConn = AppConnections.ReturnConnection(ConnectionsWithReportUDF(i))
                    vsq.QueryText = vsq.QueryText & "Query: " & tConn.ConnectionName & vbCrLf & vbCrLf & tConn.Query & vbCrLf & vbCrLf & vbCrLf
                Next
            Else
                Dim tConn As ConnectionSchema
                tConn = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                vsq.QueryText = tConn.Query
                vsq.QuerySummaryText = SearchStringSummary
            End If
            ' The query dialog opens only when ExecuteQuery is set.
            If ExecuteQuery Then vsq.ShowDialog()
        End If



        ' Cleared so the next search takes the query-dialog path unless the flag is set again.
        ImportSQLQuery = False

    End Sub

    ''' <summary>
    ''' Maps a field's data-type index to a command type name. Any index not listed, 0 included,
    ''' gives "String".
    ''' </summary>
    Private Function ReturnCommandDataType(Type As Integer) As String
        Select Case Type
            Case 1
                Return "String"
            Case 2
                Return "DateTime"
            Case 3
                Return "Integer"
            Case 26
                Return "Decimal"
        End Select
        Return "String"
    End Function

    ''' <summary>
    ''' Returns a new, empty list on every call.
    ''' </summary>
    Private Function ReturnViewsConnections() As List(Of String)
        Dim ReturnList As New List(Of String)
        Return ReturnList
    End Function

    Private Function CleanTableExpressionFormulas(ByVal Table As DataTable) As DataTable
        If Table.Rows.Count > 0 Then
            Dim tRow As DataRow = Table.Rows(0)
            For ii = 0 To tRow.ItemArray.Count - 1
                If tRow(ii).ToString.Contains("@VDMEX") Or tRow(ii).ToString.Contains("@VDM.") Then
                    Table.Columns(ii).ColumnName = CStr(tRow(ii))
                End If
            Next
        End If
        Return Table
    End Function

    ''' <summary>
    ''' Writes 0 over DBNull in integer, Decimal, Double and Single columns. The table is changed in
    ''' place and the same object is returned. An exception stops the pass, keeps the rows already
    ''' changed, logs a view error and sets VDMError to 1.
    ''' </summary>
    Private Function CleanTableNumericNulls(ByVal Table As DataTable) As DataTable
        If Table.Rows.Count > 0 Then
            Try
                For Each tRow As DataRow In Table.Rows
                    For ii = 0 To tRow.ItemArray.Count - 1
                        'get the datatype of Each column
                        Dim tCP As System.Type = Table.Columns(ii).DataType
                        If tCP = GetType(Int32) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Int16) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Int32) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Int64) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Decimal) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Long) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Double) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        ElseIf tCP = GetType(Single) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = 0
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                AddViewError(ex.Message, "CleanTableNumericNulls", "Error cleaning Numeric Nulls")
                VDMError = 1
            End Try
        End If
        Return Table
    End Function

    ''' <summary>
    ''' Same pattern as CleanTableNumericNulls, for String columns: DBNull becomes "".
    ''' </summary>
    Private Function CleanTableStringNulls(ByVal Table As DataTable) As DataTable
        If Table.Rows.Count > 0 Then
            Try
                For Each tRow As DataRow In Table.Rows

                    For ii = 0 To tRow.ItemArray.Count - 1
                        'get the datatype of Each column
                        Dim tCP As System.Type = Table.Columns(ii).DataType
                        If tCP Is GetType(System.String) Then
                            If tRow.IsNull(ii) Then
                                tRow(ii) = ""
                            End If
                        End If

                    Next
                Next
            Catch ex As Exception
                AddViewError(ex.Message, "CleanTableStringNulls", "Error cleaning String Nulls")
                VDMError = 1
            End Try
        End If

        Return Table
    End Function

    ''' <summary>
    ''' Restores the same idle controls as FinishGetData after a failed search, then handles the
    ''' failure according to the run type.
    ''' </summary>
    Private Sub SearchFailedToExecute()
        Try
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = BarItemVisibility.Always
            ResetToolStripMenuItem.Enabled = True
            ProgressBar1.EditValue = 0
            ProgressBar1.Visibility = BarItemVisibility.Never
            tmrVDM.Enabled = False
            tmrSearch.Stop()
            AppConnections.SearchInProgress = False
            PrepBadges()


            Select Case RunInfo.Type
                Case "Scheduler"
                    ' A schedule is counted in SchedulesRan only the first time it appears in this
                    ' run, even if several of its jobs fail.
                    RunInfo.SchedulerJob.Job.Export()
                    SchedulerPostProcessing()
                    If Not RunInfo.SchedulesThatRan.Contains(RunInfo.SchedulerJob.Schedule) Then
                        Usage.SchedulesRan += 1
                        RunInfo.SchedulesThatRan.Add(RunInfo.SchedulerJob.Schedule)
                    End If

                    ' Builds the failure key "View||JobName||" followed by the time in M/d/yyyy
                    ' hh:mm tt form. The time has minute precision, so a second failure of the
                    ' same job in the same minute is not added again. A missing or unreadable
                    ' field starts an empty list.
                    Dim tFailedExecutions As List(Of String) = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(RunInfo.SchedulerJob.Schedule.CustomFields.Item("FailedExecutions"))
                    If tFailedExecutions Is Nothing Then tFailedExecutions = New List(Of String)
                    If Not tFailedExecutions.Contains(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName & "||" & Date.Now.ToString("M/d/yyyy hh:mm tt")) Then
                        ' Only a run with an empty FailedJobValue counts, logs and stores the
                        ' failure. When FailedJobValue is set, the run only gets the error log
                        ' below.
                        If RunInfo.SchedulerJob.FailedJobValue = "" Then
                            Usage.ExecutionsFailed += 1
                            WriteLog(ProcessID, RunInfo.View.ViewName, "Job Failed to execute, adding Failed Execution: " & RunInfo.SchedulerJob.Job.View & "\" & RunInfo.SchedulerJob.Job.JobName & "\" & Date.Now.ToString("M/d/yyyy hh:mm tt"), False, "", "Warning", 9040, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            tFailedExecutions.Add(RunInfo.SchedulerJob.Job.View & "||" & RunInfo.SchedulerJob.Job.JobName & "||" & Date.Now.ToString("M/d/yyyy hh:mm tt"))
                            RunInfo.SchedulerJob.Schedule.CustomFields.Item("FailedExecutions") = SchedulerInfo.SetCustomField(tFailedExecutions)
                            ' In a service process, the calendar is reloaded and the updated field
                            ' is copied onto the matching stored appointment. Otherwise the
                            ' calendar is exported instead.
                            If RunInfo.ServiceProcess Then
                                GetUpdatedCalendar(True)
                                For d As Integer = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                                    Dim tBoolean As Boolean = False
                                    ' For a recurring schedule that is not an exception, items are
                                    ' matched by RecurrenceInfo.Id, and Continue For skips the Id
                                    ' check for any item that does not match. Every other schedule
                                    ' is matched by its own Id.
                                    If RunInfo.SchedulerJob.Schedule.RecurrenceInfo IsNot Nothing AndAlso Not RunInfo.SchedulerJob.Schedule.IsException Then
                                        tBoolean = True
                                    End If
                                    If tBoolean Then
                                        If SchedulerDataStorage1.Appointments.Items(d).RecurrenceInfo IsNot Nothing AndAlso SchedulerDataStorage1.Appointments.Items(d).RecurrenceInfo.Id = RunInfo.SchedulerJob.Schedule.RecurrenceInfo.Id Then
                                            CType(SchedulerDataStorage1.Appointments.Items(d), IPersistentObject).CustomFields.Item("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(CType(RunInfo.SchedulerJob.Schedule, IPersistentObject).CustomFields.Item("FailedExecutions")))
                                            Exit For
                                        Else
                                            Continue For
                                        End If
                                    End If
                                    If SchedulerDataStorage1.Appointments.Items(d).Id = RunInfo.SchedulerJob.Schedule.Id Then
                                        CType(SchedulerDataStorage1.Appointments.Items(d), IPersistentObject).CustomFields.Item("FailedExecutions") = SchedulerInfo.SetCustomField(SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(CType(RunInfo.SchedulerJob.Schedule, IPersistentObject).CustomFields.Item("FailedExecutions")))
                                        Exit For
                                    End If
                                Next

                            Else
                                ExportCalendar()
                            End If


                        End If

                    End If

                    ' Logs whenever FailedJobValue is set, whether or not a new failure was stored
                    ' above.
                    If RunInfo.SchedulerJob.FailedJobValue <> "" Then
                        WriteLog(ProcessID, RunInfo.View.ViewName, "The Failed Execution: " & RunInfo.SchedulerJob.FailedJobValue & " did not run successfully.", False, "", "Error", 9041, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End If

                    ' Runs for every scheduler failure, after the failure has been recorded.
                    ProcASJob(True)
                ' The VoV job list is emptied before RunVoVJob.
                Case "VoV"
                    RunInfo.VoVQ.Jobs = New List(Of String)
                    RunVoVJob()
            End Select
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, ex.Message, False, "SearchFailedToExecute", "Error", 6086, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Builds the window title from the product name and job name. For example, product "Analytics"
    ''' with job "Sales" gives "Analytics - Sales". An empty job name gives the product title alone,
    ''' and any unlisted product is titled "VDM". Under Option Compare Text, the product match
    ''' ignores case.
    ''' </summary>
    Public Function GetFormText(JobName As String) As String
        Dim FormText As String = ""
        If JobName = "" Then
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    FormText = "Ontario Reports™"
                Case "Analytics"
                    FormText = "Analytics"
                Case Else
                    FormText = "VDM"
            End Select
        Else
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    FormText = "Ontario Reports™" & " - " & JobName
                Case "Analytics"
                    FormText = "Analytics" & " - " & JobName
                Case Else
                    FormText = "VDM" & " - " & JobName
            End Select
        End If

        Return FormText
    End Function

End Class
