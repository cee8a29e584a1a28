Imports System.Text.RegularExpressions

Namespace PELLANIA.Admin.ReportBuilder

''' <summary>
''' The planning phase's data helpers. Phase 1 does not run the query: the data handed on is the
''' result shape the SQL declares, and the report rule is the part of the report metadata that
''' names a table the SQL reads.
''' </summary>
Public NotInheritable Class ReportBuilderPhase1Utilities
    Private Shared ReadOnly TablePattern As New Regex("\b(?:FROM|JOIN)\s+(?<table>[\[\]""\w.]+)", RegexOptions.IgnoreCase)

    Public Function GenerateReportData(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return ""
        Dim columns = New ReportBuilderSqlProjectionService(Nothing).Extract(sql).
            Select(Function(item) If(String.IsNullOrWhiteSpace(item.AliasName), item.Expression, item.AliasName).Trim()).
            Where(Function(name) name <> "").ToList()
        Return If(columns.Count = 0, "", "Columns: " & String.Join(", ", columns))
    End Function

    Public Function ExtractReportRule(reportMetaData As String, sql As String, routingReasonCode As String) As String
        Dim tables = TablePattern.Matches(If(sql, "")).Cast(Of Match)().
            Select(Function(match) match.Groups("table").Value.Replace("[", "").Replace("]", "").Replace("""", "")).
            Select(Function(table) table.Substring(table.LastIndexOf("."c) + 1)).
            Where(Function(table) table <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Dim lines = If(reportMetaData, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(line) tables.Any(Function(table) line.IndexOf(table, StringComparison.OrdinalIgnoreCase) >= 0)).
            Select(Function(line) line.Trim()).ToList()
        If lines.Count = 0 Then Return ""
        Dim prefix = If(String.IsNullOrWhiteSpace(routingReasonCode), "", $"[{routingReasonCode.Trim()}] ")
        Return prefix & String.Join(" ", lines)
    End Function
End Class

End Namespace
