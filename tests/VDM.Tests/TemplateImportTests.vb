' A database file of template type OBDAVIO read through the program's templates (TemplateProcessing.ProcessTemplates), as
' a refresh of the file's table reads it.
Public Class TemplateImportTests
    Implements IDisposable

    Private ReadOnly report As String = Path.Combine(Path.GetTempPath(), "vdm-template-" & Guid.NewGuid().ToString("N") & ".txt")

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(report)
    End Sub

    ' The agency performance by client report prints 56-line pages: 5 heading lines, then a client's current, YTD and
    ' TTD lines and a blank line each; a full page ends with its last client's TTD line. Each client gets a row.
    <Fact>
    Public Sub EveryClientOfAFullAgencyPerformancePageGetsARow()
        Dim lines As New List(Of String) From {"AGENCY PERFORMANCE BY CLIENT", "MONTH END 03/31/2024  DB MAIN".PadRight(131), "", "", ""}
        For client = 1 To 13
            lines.AddRange({("C" & client).PadRight(11) & "CLIENT " & client, "", "", ""}.Select(Function(l) l.PadRight(131)))
        Next
        lines.RemoveAt(lines.Count - 1) ' the page is full: the last client's blank line would be line 57
        lines.AddRange({"AGENCY PERFORMANCE BY CLIENT", "MONTH END 03/31/2024  DB MAIN".PadRight(131), "", "", ""})
        lines.AddRange({"C14".PadRight(11) & "CLIENT 14", "", "", ""}.Select(Function(l) l.PadRight(131)))
        lines.AddRange({"AGENCY TOTALS", "".PadRight(131), "".PadRight(131), "".PadRight(131)})
        IO.File.WriteAllLines(report, lines)

        Dim templates = GetType(VDMMain).Assembly.GetType("TemplateProcessing")
        Dim tables = CType(templates.GetMethod("ProcessTemplates").Invoke(Nothing, {"OBDAVIO_AgencyPerfByClient_Short", New List(Of Integer), True, "Single", report, Nothing, "", False, "", Nothing, False, False}), List(Of DataTable))
        Assert.Equal(Enumerable.Range(1, 14).Select(Function(c) "C" & c), tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ClientID"))))
    End Sub

End Class
