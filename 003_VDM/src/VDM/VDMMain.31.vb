' VDMMain runs a view's query against one connection and leaves the outcome in that connection's
' Result table. QueryConnection chooses one of three routes. If the query contains "@", it runs
' once for each grouping constant. If it holds the multi-query splitter and no SELECT, it fills
' one named table per sub-query into a DataSet. Otherwise it imports from an uploaded data file or
' through the SQL/Excel import routine. Failures are logged and added to ConnectionsWithErrors,
' then rethrown. ReturnOpen builds a query prefix, and TestQueryParameters fills an empty
' parameter value from its defaults or value list.
Option Compare Text

Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraTreeList.Nodes
Imports Microsoft.VisualBasic.DateAndTime
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraReports.UI
Imports System.Threading
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraGrid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraDialogs
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Columns
Imports System.Drawing
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports System.Collections.Generic
Imports DevExpress.XtraWaitForm
Imports System.Runtime.InteropServices.Marshal
Imports DevExpress.Data.Helpers
Imports System.Runtime.Remoting.Channels
Imports System.Linq.Dynamic
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports DevExpress.Utils.Frames
Imports DevExpress.Utils.Text
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraRichEdit
Imports DevExpress.Office
Imports DevExpress.Utils.VisualEffects
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports System.Net.Mail
Imports NAudio
Imports NAudio.Wave

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Reset to False at the start of each QueryConnection call.
    ''' </summary>
    Private SearchWithErrors As Boolean
    ''' <summary>
    ''' Read by the parameterised branch of QueryConnection after LoadConstantValue runs; each
    ''' element drives one QueryWithConstant call.
    ''' </summary>
    Private PartialData As ArrayList

#Region "Querying Routines"

#Region "QueryConnection"

    Private Sub QueryConnection(ByVal cs As ConnectionSchema)

        Dim distinct As String
        Dim e As Exception
        Dim i, j As Integer

        Try

            SearchWithErrors = False

            If Not DependencySearch Then

                Try

                    ' Skipped during a dependency search; any exception is swallowed so the query
                    ' still runs with the command string cs already holds.
                    cs.InitializeCommandString(cs.Query, ApplicationLog)

                Catch e

                    'Did fail but not sure if for a reason

                End Try

            End If

            ' Runs before the route is chosen, so it applies to all three routes.
            ConnectionBeforeQuery(cs)

            ' Under Option Compare Text, InStr ignores case and returns a position, so any "@"
            ' anywhere in the query selects this route.
            If InStr(cs.Query, "@") Then

                If CurrentView.View.CSGrouping Then

                    ' Parameterised queries only run when the view uses grouping; otherwise the
                    ' user gets a message and no query runs.
                    LoadConstantValue(CSGroupingValues)

                    For i = 0 To PartialData.Count - 1

                        ' A QueryDelay of 2 means a 2000 ms pause before every query except the
                        ' first. A closed connection is reopened and registered again in
                        ' ConnectionsInSearch before the query runs. Afterwards it is cleared and
                        ' unregistered.
                        If SearchSettings.QueryDelay > 0 AndAlso i > 0 Then
                            System.Threading.Thread.Sleep(SearchSettings.QueryDelay * 1000)

                            If ConnectionManager.Closed(cs.ConnectionName) Then

                                Dim result As Boolean = ConnectionManager.ReOpenConnection(cs.ConnectionName)
                                ConnectionManager.ConnectionsInSearch.Add(cs)

                            End If

                            cs.QueryWithConstant(PartialData(i))

                            cs.DConnection.Connection.Clear()

                            ConnectionManager.ConnectionsInSearch.Remove(cs)

                            APPEND_APPLICATION_LOG(ApplicationLogSource, CurrentView.View.ViewName,
                                                           "Querying Connection [" & cs.ConnectionName,
                                                           False, "", APPLICATION_CONFIGURATION,
                                                           27894,
                                                           cs)

                        Else

                            cs.QueryWithConstant(PartialData(i))

                        End If

                    Next i

                Else

                    Dim dn As DialogResult = XtraMessageBox.Show("Grouping must be enabled to run a query with parameters.",
                                                                 "Query Connection")

                End If

            ElseIf InStr(cs.Query, CurrentView.View.MultiQuerySplitter) AndAlso Not cs.Query.Contains("Select") AndAlso Not cs.Query.Contains("SELECT") Then

                CurrentView.MultiQuery = True

                Dim queries As String() = Split(cs.Query, CurrentView.View.MultiQuerySplitter)

                CurrentView.MultiQueryDS = New DataSet("MultiQueryReturn")

                For j = 0 To queries.Count - 1

                    Dim tableName As String = ""
                    ' Default table name is the application file name plus a 1-based index; the
                    ' third sub-query gets that name followed by "3".
                    Dim innerTable As String = APPLICATION_APP_FILE_NAME & CStr(j + 1)

                    ' Text before the name splitter is passed to FillDetail. Text after it becomes
                    ' the table name, trimmed and cut at the first application or Oracle
                    ' semicolon.
                    If InStr(queries(j), CurrentView.View.MultiQueryNameSplitter) Then
                        Dim items = Split(queries(j), CurrentView.View.MultiQueryNameSplitter)
                        tableName = items(0)
                        innerTable = items(1).Trim

                        If innerTable.Contains(APPLICATION_SEMICOLON) Then
                            innerTable = innerTable.Substring(0, innerTable.IndexOf(APPLICATION_SEMICOLON)).Trim
                        End If

                        If innerTable.Contains(CONSTANT_Database_Type_Oracle_Semicolon) Then
                            innerTable = innerTable.Substring(0, innerTable.IndexOf(CONSTANT_Database_Type_Oracle_Semicolon)).Trim
                        End If

                    Else
                        tableName = queries(j)
                    End If

                    'Repeat delay if utilized
                    If SearchSettings.QueryDelay > 0 AndAlso j > 0 Then
                        System.Threading.Thread.Sleep(SearchSettings.QueryDelay * 1000)

                        If ConnectionManager.Closed(cs.ConnectionName) Then

                            ConnectionManager.ReOpenConnection(cs.ConnectionName)
                            ConnectionManager.ConnectionsInSearch.Add(cs)

                        End If

                        cs.FillDetail(tableName)

                        cs.DConnection.Connection.Clear()

                        Dim removeConnection As Boolean = ConnectionManager.ConnectionsInSearch.Remove(cs)

                        APPEND_APPLICATION_LOG(ApplicationLogSource, CurrentView.View.ViewName,
                                                   "Querying Connection [" & cs.ConnectionName,
                                                   False, "", APPLICATION_CONFIGURATION,
                                                   27894,
                                                   cs)

                    Else

                        cs.FillDetail(tableName)

                    End If

                    cs.Result.TableName = innerTable

                    If CurrentView.View.ReplaceNumericNulls Then cs.Result = ReplaceNullsInNumericFields(cs.Result)

                    CurrentView.MultiQueryDS.Tables.Add(cs.Result)

                    ' A fresh table is needed because the previous one now belongs to
                    ' MultiQueryDS, and a DataTable can belong to only one DataSet.
                    cs.Result = New DataTable

                Next j

                ' After the loop, cs.Result points at the first sub-query's table, so callers that
                ' read Result still see data.
                cs.Result = CurrentView.MultiQueryDS.Tables(0)

            Else

                'Uploaded Data Function

                If Not CurrentView.View.SummaryOnlyView Then

                    Dim useUploadedDataFile As Boolean = False

                    ' The uploaded file is used only when the connection has file information and
                    ' no SQL database is configured in the search settings.
                    If cs.DataFileInfo IsNot Nothing Then
                        If SearchSettings.SQLDatabase = "" Then
                            useUploadedDataFile = True
                        End If
                    End If

                    If useUploadedDataFile Then
                        For Each p As ViewParameter In CurrentView.View.Parameters

                            ' Result-parameter values set the file location, a comma-separated
                            ' list of locations, or a folder, depending on the parameter's dialog
                            ' type.
                            If p.Type = PS.RESULT_APPLICATION_VIEW_TYPE_PARAMETER Then

                                Select Case p.DialogType

                                    Case RESULT_FILE_TAG
                                        cs.DataFileInfo.Location = p.Value
                                    Case RESULT_FILE_FOLDER_TAG
                                        cs.DataFileInfo.Locations = Split(p.Value, COMMA)
                                    Case RESULT_FOLDER_TAG
                                        cs.DataFileInfo.Directory = p.Value
                                End Select

                            End If

                        Next

                        cs.DataFileInfo.ImportFileToTable(True, True)

                        ' Copy gives cs.Result a table separate from the one DataFileInfo keeps.
                        cs.Result = cs.DataFileInfo.Table.Copy

                    Else

                        ' With no query-builder nodes the import runs once. Otherwise it runs once
                        ' per node, with the name built from the application file name, a comma, a
                        ' space and the 1-based node number.
                        If ReturnQueryBuilderNodes.Count = 0 Then

                            ImportQueryFromSQLExecuteImportFromExcel(cs, APPLICATION_APP_FILE_NAME, CurrentView.View.RedactQuery)

                        Else

                            For n As Integer = 0 To ReturnQueryBuilderNodes.Count - 1

                                ImportQueryFromSQLExecuteImportFromExcel(cs,
                                                                     APPLICATION_APP_FILE_NAME & COMMA & " " &
                                                                     CStr(n + 1), ReturnQueryBuilderNodes(n), n,
                                                                     CurrentView.View.RedactQuery)

                            Next

                        End If

                    End If

                End If

            End If

            ' Runs after whichever route finished, so in the multi-query route it applies to the
            ' first table again.
            If CurrentView.View.ReplaceNumericNulls Then cs.Result = ReplaceNullsInNumericFields(cs.Result)

            distinct = CurrentDistinctConstant

        Catch ex As Exception

            ' The connection name and message are recorded in ConnectionsWithErrors, and
            ' QueryErrorStatus is set to 1 before logging.
            Dim qe As QueryError = New QueryError

            qe.Connection = cs.ConnectionName
            qe._Error = ex.Message

            ConnectionsWithErrors.Add(qe)

            QueryErrorStatus = 1

            APPEND_APPLICATION_LOG(ApplicationLogSource, CurrentView.View.ViewName, ex.Message, False, PS.RESULT_APPLICATION_LOG_QUERIES_EXCEPTION,
                                   APPLICATION_CONFIGURATION, 1987, cs)

            APPEND_ERROR_LOG(ex.Message, METHOD_QueryConnection, "VDMMain")

            ' Application.Exit only asks the message loops to end, so execution continues and the
            ' Throw below still runs.
            If AppAbortOnWarnings Then

                GlobalAbortOnWarnings = True

                Application.Exit()

            End If

            ' The bare Throw keeps the original stack trace for the caller.
            Throw

        End Try

    End Sub
#End Region

#Region "ReturnOpen"

    ''' <summary>
    ''' Returns outString alone when the selected connection's type equals the unimplemented
    ''' constant or isSelect is False. Otherwise it appends RESULT_SELECT_TEXT and restString. If no
    ''' connection is selected, only isSelect decides.
    ''' </summary>
    Private Function ReturnOpen(ByVal outString As String, ByVal restString As String, ByVal isSelect As Boolean) As Object

        Dim k As ConnectionSchema = ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection)

        If k IsNot Nothing Then

            If k.DConnection.ReturnType = CONSTANT_Database_Type_Unimplemented Then
                Return outString
            End If

        End If


        If isSelect Then

            Return outString & RESULT_SELECT_TEXT & restString

        Else

            Return outString

        End If


    End Function

#End Region

#End Region

#Region "Query Parameter Test"

    ''' <summary>
    ''' Fills an empty parameter value in order of preference: DefaultQueryValue as is, then
    ''' DefaultValue formatted by type, then the first ValueList entry. A parameter that already has
    ''' a value is left unchanged.
    ''' </summary>
    Private Sub TestQueryParameters(ByVal p As ViewParameter)

        If p.Value = APPLICATION_EMPTY_STRING AndAlso (p.DefaultValue <> APPLICATION_EMPTY_STRING Or
           p.DefaultQueryValue <> APPLICATION_EMPTY_STRING) Then

            If (p.DefaultQueryValue <> APPLICATION_EMPTY_STRING) Then

                p.Value = p.DefaultQueryValue

            Else
                Select Case p.Type
                    ' Token defaults are stripped of their C and S tags and identifier, split on
                    ' commas, and rebuilt. For items a and b of the double-quote type with
                    ' identifier I, the result is the C tag, IaI, RZCOMMA, IbI, then the S tag. An
                    ' empty default still yields one empty item, so the result is just the C and S
                    ' tags.
                    Case PS.RESULT_APPLICATION_VIEW_TYPE_CS_TOKEN

                        Dim n As String = p.DefaultValue

                        n = n.Replace(RESULT_VIEW_C_TAG, APPLICATION_EMPTY_STRING)
                        n = n.Replace(RESULT_VIEW_S_TAG, APPLICATION_EMPTY_STRING)

                        If p.ObjectIdentifier <> APPLICATION_EMPTY_STRING Then
                            n = n.Replace(p.ObjectIdentifier, APPLICATION_EMPTY_STRING)
                        End If

                        Dim m() As String = n.Split(","c)
                        Dim k As String = RESULT_VIEW_C_TAG

                        For i As Integer = 0 To m.Count - 1

                            Select Case p.DataType

                                Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_STRING

                                    If i = m.Count - 1 Then
                                        k = k & m(i) & RESULT_VIEW_S_TAG
                                    Else
                                        k = k & m(i) & RZCOMMA
                                    End If

                                Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_DOUBLE_QUOTE

                                    If i = m.Count - 1 Then
                                        k = k & p.ObjectIdentifier & m(i) & p.ObjectIdentifier & RESULT_VIEW_S_TAG
                                    Else
                                        k = k & p.ObjectIdentifier & m(i) & p.ObjectIdentifier & RZCOMMA
                                    End If

                                Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_CS_VALUE

                                    If i = m.Count - 1 Then
                                        k = k & p.ObjectIdentifier & m(i) & p.ObjectIdentifier & RESULT_VIEW_S_TAG
                                    Else
                                        k = k & p.ObjectIdentifier & m(i) & p.ObjectIdentifier & RZCOMMA
                                    End If

                                Case Else

                                    If i = m.Count - 1 Then
                                        k = k & m(i) & RESULT_VIEW_S_TAG
                                    Else
                                        k = k & m(i) & RZCOMMA
                                    End If
                            End Select
                        Next

                        p.Value = k
                    Case Else

                        ' A single default value is used raw, except for the double-quote and
                        ' CS-value types, which wrap it in ObjectIdentifier.
                        Select Case p.DataType
                            Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_STRING
                                p.Value = p.DefaultValue
                            Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_DOUBLE_QUOTE
                                p.Value = p.ObjectIdentifier & p.DefaultValue & p.ObjectIdentifier
                            Case PS.RESULT_APPLICATION_VIEW_DATA_TYPE_CS_VALUE
                                p.Value = p.ObjectIdentifier & p.DefaultValue & p.ObjectIdentifier
                            Case Else
                                p.Value = p.DefaultValue
                        End Select

                End Select

            End If

        End If

        If p.Value = APPLICATION_EMPTY_STRING Then

            ' If ValueList is empty too, the value stays empty.
            If p.ValueList.Count > 0 Then

                p.Value = p.ValueList(0).Value

            End If

        End If
    End Sub

#End Region

End Class
End Namespace
