''' <summary>
''' Filters a grouped summary table with the view's summary condition (HavingStatement, in
''' DataTable filter syntax) and makes it the current summary result.
''' </summary>
Friend Module SummaryFilter

    ''' <summary>
    ''' Rows that do not meet the condition are removed from table itself. A condition the table
    ''' cannot evaluate is logged and leaves every row in place.
    ''' </summary>
    Friend Sub ProcessSummaryFilter(table As DataTable)
        If table Is Nothing Then Return
        Dim condition As String = If(GlobalVars.RunInfo?.View?.HavingStatement, "").Trim()
        If condition <> "" Then
            Try
                Dim kept As New HashSet(Of DataRow)(table.Select(condition))
                For Each row In table.Rows.Cast(Of DataRow)().Where(Function(r) Not kept.Contains(r)).ToList()
                    table.Rows.Remove(row)
                Next
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error applying summary filter: " & condition & ". " & ex.Message, False, "ProcessSummaryFilter", "Error", 50655, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        End If
        GlobalVars.dtDVSummary = table
        GlobalVars.dtSummaryFiltered = table
    End Sub

End Module
