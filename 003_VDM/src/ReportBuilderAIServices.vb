' Plain data classes describe the structured results of several agent steps: evidence requests,
' knowledge-lane searches, answers, query plans, generated SQL, continuity and refusal reviews,
' saved-example classification and summaries of successful queries. They hold data only, with no
' methods. Two of them nest a list of a second class: query plans nest per-output decisions, and
' catalog classifications nest categories. AgentInvocationResult pairs a response id with any one
' of these payloads. Every string member starts as an empty string and every list as a new empty
' list, with the exceptions noted below, so reading a freshly built instance never meets Nothing
' in those members.
Imports System.Collections.Generic
Imports System.Net.Http
Imports DevExpress.AIIntegration
Imports DevExpress.Utils
Imports Markdig
Imports Microsoft.Extensions.AI

Friend NotInheritable Class OpenedReportEvidenceRequestPayload
    Public Property section As String = ""
    Public Property exactReferences As List(Of String) = New List(Of String)()
    Public Property purpose As String = ""
End Class

''' <summary>
''' The lane, the free-text search and the concepts that must be present are kept as separate
''' members, so a search can name concepts it needs apart from its wording.
''' </summary>
Friend NotInheritable Class ReportKnowledgeLaneSearchPayload
    Public Property lane As String = ""
    Public Property searchText As String = ""
    Public Property requiredConcepts As List(Of String) = New List(Of String)()
    Public Property purpose As String = ""
End Class

Friend NotInheritable Class AnswerAgentPayload
    Public Property answer As String = ""
    Public Property explanation As String = ""
End Class

Friend NotInheritable Class SuccessfulQuerySummaryAgentPayload
    Public Property title As String = ""
    Public Property description As String = ""
    Public Property searchPhrases As List(Of String) = New List(Of String)()
    Public Property outputSummary As String = ""
    Public Property filterSummary As String = ""
End Class

''' <summary>
''' The selection refers to candidates by integer number rather than by embedding them, so both
''' selectedCandidateNumbers and each category's candidateNumbers are plain integer lists. The same
''' number can appear at both levels.
''' </summary>
Friend NotInheritable Class SavedExampleCatalogClassificationPayload
    Public Property presentationMode As String = ""
    Public Property selectionReason As String = ""
    Public Property selectedCandidateNumbers As List(Of Integer) = New List(Of Integer)()
    Public Property categories As List(Of SavedExampleCatalogClassificationCategoryPayload) = New List(Of SavedExampleCatalogClassificationCategoryPayload)()
    Public Property clarifyingQuestion As String = ""
End Class

Friend NotInheritable Class SavedExampleCatalogClassificationCategoryPayload
    Public Property label As String = ""
    Public Property summary As String = ""
    Public Property candidateNumbers As List(Of Integer) = New List(Of Integer)()
End Class

''' <summary>
''' The evidence lists are split by kind (fields, tables, filters, outputs, joins, current-SQL
''' dependencies, selected examples, repair needs), so each stays empty independently when the plan
''' gives nothing of that kind.
''' </summary>
Friend NotInheritable Class QueryPlannerAgentPayload
    Public Property summary As String = ""
    Public Property joinStrategy As String = ""
    Public Property filterStrategy As String = ""
    Public Property outputShape As String = ""
    Public Property evidenceFields As List(Of String) = New List(Of String)()
    Public Property evidenceTables As List(Of String) = New List(Of String)()
    Public Property evidenceFilters As List(Of String) = New List(Of String)()
    Public Property evidenceOutputs As List(Of String) = New List(Of String)()
    Public Property evidenceJoins As List(Of String) = New List(Of String)()
    Public Property evidenceCurrentSqlDependencies As List(Of String) = New List(Of String)()
    Public Property evidenceSelectedExamples As List(Of String) = New List(Of String)()
    Public Property evidenceRepairNeeds As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Each entry names one output together with an action, a source table key and column, a target
    ''' table key and column, and the latest-turn evidence behind that action.
    ''' </summary>
    Public Property currentOutputDecisions As List(Of CurrentOutputDecisionPayload) = New List(Of CurrentOutputDecisionPayload)()
    Public Property clarificationQuestion As String = ""
End Class

Friend NotInheritable Class CurrentOutputDecisionPayload
    Public Property outputName As String = ""
    Public Property action As String = ""
    Public Property sourceTableKey As String = ""
    Public Property sourceColumnName As String = ""
    Public Property targetTableKey As String = ""
    Public Property targetColumnName As String = ""
    Public Property latestTurnEvidence As String = ""
End Class

Friend NotInheritable Class SqlBuilderAgentPayload
    Public Property sql As String = ""
    Public Property explanation As String = ""
    Public Property clarificationQuestion As String = ""
End Class

Friend NotInheritable Class CurrentOutputContinuityAgentPayload
    ''' <summary>
    ''' This is the one string here whose default is not empty. An instance whose decision is never
    ''' assigned reads as "clarify", while preservesRequestedOutputs keeps its Boolean default of
    ''' False.
    ''' </summary>
    Public Property decision As String = "clarify"
    Public Property preservesRequestedOutputs As Boolean
    Public Property unauthorizedChanges As List(Of String) = New List(Of String)()
    Public Property revisionInstructions As String = ""
    Public Property userFacingClarification As String = ""
    Public Property reason As String = ""
End Class

Friend NotInheritable Class RefusalReviewAgentPayload
    Public Property classification As String = ""
    Public Property action As String = ""
    Public Property answer As String = ""
    Public Property rationale As String = ""
End Class

''' <summary>
''' The class is generic over the payload type so one wrapper serves every agent class. Payload has
''' no initializer, so it holds the default of TPayload (Nothing for these classes) until it is
''' assigned.
''' </summary>
Friend NotInheritable Class AgentInvocationResult(Of TPayload)
    Public Property ResponseId As String = ""
    Public Property Payload As TPayload
End Class

''' <summary>
''' It combines intent, answer, SQL and warnings in one object. Its successfulQuery-prefixed members
''' mirror the title, description, searchPhrases, outputSummary and filterSummary of
''' SuccessfulQuerySummaryAgentPayload.
''' </summary>
Friend NotInheritable Class ReportBuilderAssistantPayload
    Public Property intent As String = ""
    Public Property answer As String = ""
    Public Property sql As String = ""
    Public Property explanation As String = ""
    Public Property sqlDisposition As String = ""
    Public Property workflowStateSummary As String = ""
    Public Property semanticWarnings As List(Of String) = New List(Of String)()
    Public Property successfulQueryTitle As String = ""
    Public Property successfulQueryDescription As String = ""
    Public Property successfulQuerySearchPhrases As List(Of String) = New List(Of String)()
    Public Property successfulQueryOutputSummary As String = ""
    Public Property successfulQueryFilterSummary As String = ""
End Class
