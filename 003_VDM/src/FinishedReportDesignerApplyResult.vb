Partial Friend Class FinishedReportDesignerApplyResult

    ''' <summary>The report layout XML as applied; empty until a checkpoint is committed.</summary>
    Public Property Definition As String = ""

End Class
