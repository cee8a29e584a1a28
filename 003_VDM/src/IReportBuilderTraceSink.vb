''' <summary>
''' Receives a report builder turn trace together with an event-type string.
''' </summary>
Friend Interface IReportBuilderTraceSink
    Sub LogTrace(trace As ReportBuilderTurnTrace, eventType As String)
End Interface
