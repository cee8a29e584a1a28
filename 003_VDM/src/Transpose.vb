Option Compare Text

Imports System.Text.RegularExpressions

Module Transpose
    ''' <summary>
    ''' Source columns after the first become rows, and source rows become columns. Example: 5 rows
    ''' by 3 columns gives 2 rows by 6 columns. Any failure is logged and an empty table is
    ''' returned.
    ''' </summary>
    Public Function TransposeDatatable(ByVal dt As DataTable, Optional Summary As Boolean = False) As DataTable
        Try
            Dim dtNew As New DataTable()

            'adding columns
            For i As Integer = 0 To dt.Rows.Count
                ' The inclusive bound gives Rows.Count + 1 columns. Column 0 holds the labels and
                ' the rest hold one source row each.
                dtNew.Columns.Add(i.ToString)
            Next

            'first column
            dtNew.Columns(0).ColumnName = dt.Columns(0).ColumnName

            'Check if there are any duplicate columns, so we don't get an error. If there are, add _cntr (i) so we still have different names
            For i As Integer = 0 To dt.Rows.Count - 1
                If dtNew.Columns(Regex.Replace(dt.Rows(i).ItemArray(0).ToString(), "[^\w\\-]", "")) Is Nothing AndAlso Regex.Replace(dt.Rows(i).ItemArray(0).ToString(), "[^\w\\-]", "") <> "" Then
                    dtNew.Columns(i + 1).ColumnName = Regex.Replace(dt.Rows(i).ItemArray(0).ToString(), "[^\w\\-]", "")
                Else
                    ' A repeated or empty cleaned name gets the row index appended, so a second "Total" at
                    ' row 3 becomes "Total_3".
                    dtNew.Columns(i + 1).ColumnName = Regex.Replace(dt.Rows(i).ItemArray(0).ToString(), "[^\w\\-]", "") & "_" & i
                End If
            Next

            'This section resolves a known bug:
            'If there is a mismatch in datatypes, when transposing the datatable, the header with the mismatch gets transposed to null
            'because the first item in the column is used to set the datatype of the column
            'set the newDT datatypes to be the same as the original datatable
            'except for datatypes that should be of type string
            Dim DataType As Type = dt.Columns(1).DataType
            Dim DataTypesMismatch As Boolean = False
            ' Column 0 holds labels and is skipped. The scan stops at the first type that differs
            ' from column 1.
            For i As Integer = 2 To dt.Columns.Count - 1
                If DataType <> dt.Columns(i).DataType Then
                    DataTypesMismatch = True
                    WriteLog(ProcessID, "", "Detected different datatypes, setting datatype to string", False, "", "Info", 11010, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    Exit For
                End If
            Next

            'set the datatype for the new dt
            For i As Integer = 1 To dt.Rows.Count
                ' DataType can only be set here because dtNew has no rows yet. Once data is added,
                ' the type can no longer change.
                If DataTypesMismatch Then
                    dtNew.Columns(i).DataType = GetType(String)
                Else
                    dtNew.Columns(i).DataType = dt.Columns(1).DataType
                End If
            Next

            For i As Integer = 1 To dt.Columns.Count - 1
                Dim newRow As DataRow = dtNew.NewRow()
                If Summary Then
                    'Using the visible columns only from the summary grid
                    Dim ColView As DevExpress.XtraGrid.Views.Base.ColumnView
                    ColView = VDMMain.dvgSummary.MainView
                    ' Grid columns are matched to table columns by position. A position past the
                    ' grid's count, or an empty caption, falls back to the source column name.
                    If i > ColView.Columns.Count() - 1 Then 'Because of the measure fields at the end of the query, there will
                        'be columns with no caption
                        newRow(0) = dt.Columns(i).ToString
                    Else
                        If ColView.Columns(i).Caption = "" Then
                            newRow(0) = dt.Columns(i).ToString
                        Else
                            newRow(0) = ColView.Columns(i).Caption
                        End If
                    End If
                Else
                    Dim ResultsColView As DevExpress.XtraGrid.Views.Base.ColumnView
                    ResultsColView = VDMMain.dvgReportResults.MainView
                    If i > ResultsColView.Columns.Count - 1 Then
                        'Because of the measure fields at the end of the query, there will
                        'be columns with no caption
                        newRow(0) = dt.Columns(i).ToString
                    Else
                        If ResultsColView.Columns(i).Caption = "" Then
                            newRow(0) = dt.Columns(i).ToString
                        Else
                            newRow(0) = ResultsColView.Columns(i).Caption
                        End If
                    End If
                End If

                For j As Integer = 1 To dt.Rows.Count
                    ' Value column j holds source row j - 1, because column 0 holds the label.
                    newRow(j) = dt.Rows(j - 1)(i)
                Next
                dtNew.Rows.Add(newRow)
            Next
            Return dtNew
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error transposing table: " & ex.Message, False, "", "Error", 11009, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Return New DataTable
        End Try
    End Function
End Module
