' Rewrites the field paths of chart series so they name columns directly in the DataTable that the
' chart is bound through. When a chart's DataMember selects a table of a DataSet and no series
' data member is set, each series bound to that same DataSet instance has its argument and value
' paths shortened from "Table.Column" to "Column".
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports System.Data
Imports System.Linq

Friend NotInheritable Class FinishedReportChartBinding

    Private Sub New()
    End Sub

    Friend Shared Sub NormalizeSeriesFieldPaths(ByVal chart As XRChart, ByVal data As DataSet)

        ' Missing input, a series data member in use, or a DataMember that is not a table of the
        ' set leaves every series untouched.
        If chart Is Nothing OrElse data Is Nothing OrElse String.IsNullOrEmpty(chart.DataMember) OrElse
            Not String.IsNullOrEmpty(chart.SeriesDataMember) OrElse Not data.Tables.Contains(chart.DataMember) Then
            Return
        End If

        Dim table As DataTable = data.Tables(chart.DataMember)

        For Each series As Series In chart.Series

            If series.DataSource Is data Then
                series.ArgumentDataMember = RelativeColumnName(series.ArgumentDataMember, table)

                For i As Integer = 0 To series.ValueDataMembers.Count - 1
                    series.ValueDataMembers(i) = RelativeColumnName(series.ValueDataMembers(i), table)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' For table Orders with column Amount, "Orders.Amount" becomes "Amount". "Amount", an empty
    ''' path or a prefix naming another table comes back unchanged.
    ''' </summary>
    Private Shared Function RelativeColumnName(ByVal fieldPath As String, ByVal table As DataTable) As String
        If String.IsNullOrEmpty(fieldPath) OrElse table.Columns.Contains(fieldPath) Then
            Return fieldPath
        End If

        Dim tablePrefix As String = table.TableName & "."

        If fieldPath.StartsWith(tablePrefix, StringComparison.Ordinal) Then
            Dim columnName As String = fieldPath.Substring(tablePrefix.Length)

            If table.Columns.Contains(columnName) Then
                Return columnName
            End If
        End If

        Return fieldPath
    End Function

End Class
