''' <summary>
''' Both subroutines accept a column name and have empty bodies, so calling them has no effect.
''' </summary>
Module CountAndTotalCells

    Sub UpdateDVGReportResultTotals(ByVal ColName As String)
    End Sub

    Sub UpdateDVGSummaryTotals(ByVal ColName As String)
    End Sub

End Module
