Imports System
Imports System.Collections.Generic
Imports System.Text.Json
Imports Microsoft.Extensions.AI

''' <summary>
''' Public orchestration request for the Bridgit designer agent.
''' </summary>
Public NotInheritable Class VisualizeDesignerOrchestrationRequest
    ''' <summary>
    ''' Defaults are empty strings and an empty list, so readers need no null checks unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Public Property ChatId As String = ""
    Public Property UserRequest As String = ""
    Public Property ConversationMessages As List(Of ChatMessage) = New List(Of ChatMessage)()
    Public Property ActiveDashboardSummary As String = ""
End Class

''' <summary>
''' Result of the internal designer caller that chooses context capabilities.
''' </summary>
Public NotInheritable Class VisualizeDesignerCapabilitySelectionResult
    Public Property Selection As VisualizeDesignerCapabilitySelection
    Public Property RouterResponse As ChatResponse
    Public Property UsedCompleteFallback As Boolean
End Class

''' <summary>
''' Local planner stage input estimate.
''' </summary>
Public NotInheritable Class VisualizeDesignerPlanningStage

    Public Property CapabilityIds As List(Of String) = New List(Of String)()
    Public Property EstimatedInputTokens As Long
    ''' <summary>
    ''' Nothing means no window size is known.
    ''' </summary>
    Public Property ContextWindowTokenCount As Long?
    Public Property ReservedOutputTokens As Long
    Public Property RequiresLargerContextWindow As Boolean

End Class
