' Per-turn trace whose Generation starts as a new generation trace.
Partial Public NotInheritable Class ReportBuilderTurnTrace
    Public Property Generation As New ReportBuilderGenerationTrace()
End Class
