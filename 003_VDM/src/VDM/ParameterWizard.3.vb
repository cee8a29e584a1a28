' Builds the list of choices for a parameter's drop-down by running the SQL held in the
' parameter's default value on the chosen connection, and formats parameter values for query
' actions. PopulateParameterValueCombo picks the connection, substitutes variables into the query,
' logs it, runs it and returns the first column's values. AppendDataType wraps values in
' delimiters by data type. Option Compare Text makes every "=" string comparison here
' case-insensitive, including parameter names, view file names and action codes.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Events
Imports System.Data.OleDb

Namespace VDM
Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Starts False, so the first load runs at once; after a successful load it turns True and
    ''' later loads go through the QueryDelay path.
    ''' </summary>
    Dim blnibcb_ParameterValueSQLQueryResultLoaded As Boolean

#Region " Other Methods "

    ''' <summary>
    ''' Never throws from the query work: any exception is logged and swallowed, and the list
    ''' collected so far, usually empty, is returned. The wait overlay is shown only while the form
    ''' is visible and is always hidden in Finally.
    ''' </summary>
    Private Function PopulateParameterValueCombo(ByVal classParameter As ViewParameter) As List(Of String)
        Dim spParent As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        Dim retCol As List(Of String) = New List(Of String)
        Try
            If Me.Visible Then spParent = ShowWait()
            Try
                ' For a view of views, each job owning a parameter with this name selects the
                ' connection paired with its view file in ViewConnectionList, whose entries are
                ' split as "viewfile,connection". The connection is added and opened first if
                ' unknown. Exit For at the parameter level does not stop the job loop, so the last
                ' matching job wins.
                If VoV.IsVoV Then
                    Dim intJob As Integer
                    For intJob = 0 To VoV.VoV.VoVJobs.Count - 1
                        Dim intParam As Integer
                        For intParam = 0 To VoV.VoV.VoVJobs(intJob).Parameters.Count - 1
                            If VoV.VoV.VoVJobs(intJob).Parameters(intParam).Name = classParameter.Name Then
                                Dim intConnection As Integer
                                For intConnection = 0 To VoV.VoV.ViewConnectionList.Count - 1
                                    ' An entry without a comma makes connLine(1) throw, which
                                    ' lands in the Catch and yields an empty list.
                                    Dim connLine As String() = Split(VoV.VoV.ViewConnectionList(intConnection), ",")
                                    If connLine(0) = IO.Path.GetFileName(VoV.VoV.VoVJobs(intJob).ViewName) Then
                                        If Connections.Exists(connLine(1)) Then
                                            'To make sure if there is no connection change - but only query change
                                            Connections.SetConnection(connLine(1))
                                        Else
                                            Connections.AddConnection(connLine(1))
                                            Connections.OpenConnection(connLine(1))
                                            Connections.SetConnection(connLine(1))
                                        End If
                                        Exit For
                                    End If
                                Next intConnection
                                Exit For
                            End If
                        Next intParam
                    Next intJob
                End If
                Dim selectedConnection As ConnectionSchema
                selectedConnection = Connections.ReturnConnection(Connections.SelectedConnection)

                ' The default value carries the SQL text that produces the choices.
                Dim strQuery As String = classParameter.DefaultValue

                Dim rwSQL As New ReservedWords_and_Special_Characters
                Dim intRWCount As Integer
                For intRWCount = 0 To rwSQL.ReservedWords.Count - 1
                    ' Each reserved-word pattern is substituted repeatedly until it no longer
                    ' matches. The loop therefore ends only if SubstituteVariablesInQuery removes
                    ' the matched text.
                    Do Until System.Text.RegularExpressions.Regex.Match(strQuery, rwSQL.ReservedWords(intRWCount), System.Text.RegularExpressions.RegexOptions.IgnoreCase) Is System.Text.RegularExpressions.Match.Empty
                        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strQuery, rwSQL.ReservedWords(intRWCount),
                                                                                                            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If m.Success Then
                            strQuery = SubstituteVariablesInQuery(rwSQL.ReservedWords(intRWCount), m.Value, classParameter, strQuery, True)
                        End If
                    Loop
                Next
                strQuery = VDMMain.UpdateParameterQuery(strQuery)

                Dim strLogQuery As String = enumActionLogType.Query & strQuery
                ' Redacted reports log a fixed placeholder instead of the SQL text.
                If CurrentReport.RedactQuery Then
                    strLogQuery = enumActionLogType.Query & "Query contains Personally Identifiable Information (PII)"
                End If
                WriteToActionLog(gstrCurrentUser, CurrentReport.ViewName, strLogQuery, False, gstrNoPIIRequestDescription, gstrNoPIIRequestImpact, 27273, selectedConnection)

                Dim dtTemp As DataTable = New DataTable
                ' On a repeat load with a positive delay, the code waits QueryDelay seconds (2
                ' gives 2000 ms). It reopens the connection if it is closed and tracks it in
                ' ConnectionsInSearch. After filling, it closes the connection and drops it from
                ' tracking.
                If vDiagramDesignerVariables.QueryDelay > 0 AndAlso blnibcb_ParameterValueSQLQueryResultLoaded Then
                    Threading.Thread.Sleep(vDiagramDesignerVariables.QueryDelay * 1000)
                    If Connections.Closed(selectedConnection.ConnectionName) Then
                        Dim blnIsOpen As Boolean = Connections.ReOpenConnection(selectedConnection.ConnectionName)
                        Connections.ConnectionsInSearch.Add(selectedConnection)
                    End If

                    selectedConnection.FillDetail(dtTemp, strQuery)

                    selectedConnection.DConnection.Connection.Close()
                    Connections.ConnectionsInSearch.Remove(selectedConnection)

                    WriteToActionLog(gstrCurrentUser, CurrentReport.ViewName, enumActionLogType.Query & " Opened on connection - " & selectedConnection.ConnectionName, False, gstrNoPIIRequestDescription, gstrNoPIIRequestImpact, 27893, selectedConnection)
                Else
                    selectedConnection.FillDetail(dtTemp, strQuery)
                End If
                ' When the fill yields no columns, the connection's own Result table is used
                ' instead.
                If dtTemp.Columns.Count = 0 Then
                    dtTemp = selectedConnection.Result.Copy
                End If
                blnibcb_ParameterValueSQLQueryResultLoaded = True
                ' Renaming the first column lets Sort name it whatever the query called it. A
                ' table with no columns throws here and returns an empty list. Queries containing
                ' "LABEL" in any case keep their own row order.
                dtTemp.Columns(0).ColumnName = "Column1"
                If Not classParameter.DefaultValue.ToUpper.Contains("LABEL") Then
                    dtTemp.DefaultView.Sort = "Column1"
                End If
                ' ToTable applies the sort so the rows below come out in sorted order.
                dtTemp = dtTemp.DefaultView.ToTable
                For Each row As DataRow In dtTemp.Rows
                    retCol.Add(row.Item(0).ToString)
                Next row
            Catch ex As Exception
                WriteToActionLog(gstrCurrentUser, CurrentReport.ViewName, enumActionLogType.Exception & ex.Message, False, gstrNoPIIRequestDescription, gstrNoPIIExceptionImpact, 28893, Connections.ReturnConnection(Connections.SelectedConnection))
            End Try

        Finally
            HideWait(spParent)
        End Try
        Return retCol
    End Function

    ''' <summary>
    ''' For filter, sort, group and row or column select actions, text values and unknown data types
    ''' are wrapped in conDelimiter on both sides, while number and MVItem values pass unchanged.
    ''' For example, "abc" of text type under a filter becomes conDelimiter &amp; "abc" &amp;
    ''' conDelimiter. Any other action returns the value untouched.
    ''' </summary>
    Private Function AppendDataType(ByVal strValue As String, ByVal strAction As String, ByVal classParameter As ViewParameter) As Object
        If strAction = conParameterFilter OrElse strAction = conParameterSort OrElse strAction = conParamterGroupCol OrElse strAction = conParameterGroupRow OrElse strAction = conRowSelect OrElse strAction = conColSelect Then
            Select Case classParameter.DataType
                Case conTypeText
                    Return conDelimiter & strValue & conDelimiter
                Case conTypeNumber
                    Return strValue
                Case conTypeMVItem
                    Return strValue
                Case Else
                    Return conDelimiter & strValue & conDelimiter
            End Select
        End If
        Return strValue
    End Function

#End Region

End Class
End Namespace
