''' <summary>
''' Returns what a report-builder pipeline run produced: intent, query action, SQL or answer,
''' disposition, reason code, any clarification question, the turn trace and the chat response.
''' </summary>
Public NotInheritable Class ReportBuilderPipelineResult
    Public Property Intent As String = ""
    Public Property QueryAction As String = ""
    Public Property Sql As String = ""
    Public Property Answer As String = ""
    Public Property Disposition As String = ""
    Public Property ReasonCode As String = ""
    Public Property ClarificationQuestion As String = ""
    ''' <summary>
    ''' Trace and Response have no default and stay Nothing until set.
    ''' </summary>
    Public Property Trace As ReportBuilderTurnTrace
    Public Property Response As Microsoft.Extensions.AI.ChatResponse
End Class
