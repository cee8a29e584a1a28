' Plain mutable container that bundles a planning step's schema context, planner output and chat
' reply, with no logic of its own.
Imports Microsoft.Extensions.AI

Friend NotInheritable Class ReportBuilderPlannerSchemaFlowResult
    Friend Property QuerySchema As ReportBuilderSchemaContextResult
    Friend Property PlannerPayload As QueryPlannerAgentPayload
    ''' <summary>
    ''' Starts as an empty string rather than Nothing until it is assigned.
    ''' </summary>
    Friend Property PlannerResponseId As String = ""
    Friend Property ClarificationResponse As ChatResponse
End Class
