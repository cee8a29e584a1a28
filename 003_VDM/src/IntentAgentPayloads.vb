''' <summary>
''' Holds four mutable property-bag types that have no behaviour of their own: a wide record of
''' intent, state, memory, evidence and schema-lookup fields; a sealed subclass that adds recovery
''' fields; and two small sealed records about report knowledge. Every String property starts as
''' empty text or a fixed word, and every List property starts as a new empty list. A fresh instance
''' can therefore be read without Nothing checks, unless a caller assigns Nothing. Integer and
''' Boolean properties take the language defaults of 0 and False.
''' </summary>
Friend Class IntentAgentPayload
    Public Property intent As String = ""
    Public Property summary As String = ""
    Public Property openedReportAction As String = ""
    Public Property queryAction As String = ""
    Public Property pendingUnboundedAction As String = ""
    ''' <summary>
    ''' Left at 0 when not assigned, and nothing here tells an unset count apart from a real zero.
    ''' </summary>
    Public Property previewRowCount As Integer
    Public Property memoryAction As String = ""
    Public Property memoryScope As String = ""
    Public Property memoryKind As String = ""
    Public Property memoryImportance As String = ""
    Public Property memoryContent As String = ""
    Public Property memoryDeleteAll As Boolean
    ''' <summary>
    ''' Each list property gets its own new list for each instance, so adding items to one payload
    ''' never affects another.
    ''' </summary>
    Public Property memoryTargetIds As New List(Of String)
    Public Property successfulQueryFeedbackAction As String = ""
    Public Property rejectedQueryFeedbackAction As String = ""
    Public Property pendingStateTarget As String = ""
    Public Property isReplyToPendingQuestion As Boolean
    Public Property requiresSchemaLookup As Boolean
    Public Property userCorrectionTarget As String = ""
    Public Property savedExampleReferenceKind As String = ""
    Public Property savedExampleDisposition As String = ""
    Public Property currentSqlEditKind As String = ""
    Public Property safetyDecisionIntent As String = ""
    Public Property followUpMode As String = ""
    Public Property latestTurnDisposition As String = ""
    Public Property latestTurnActionEvidence As String = ""
    Public Property effectiveUserRequest As String = ""
    Public Property requestKind As String = ""
    Public Property workflowPath As String = ""
    Public Property userGoal As String = ""
    Public Property sourceReferences As New List(Of String)
    Public Property blockingReason As String = ""
    Public Property blockingAlternatives As New List(Of String)
    Public Property stateAction As String = ""
    Public Property stateActiveObjective As String = ""
    Public Property stateTaskSummary As String = ""
    Public Property stateConstraints As New List(Of String)
    Public Property stateUnresolvedAsks As New List(Of String)
    Public Property stateConfidence As Integer
    Public Property stateReason As String = ""
    Public Property parameterValues As New List(Of VdmParameterValuePayload)
    Public Property schemaMappingActions As New List(Of SchemaMappingActionPayload)
    Public Property savedExampleMode As String = ""
    Public Property savedExampleSourceKind As String = ""
    Public Property savedExampleSearchText As String = ""
    Public Property evidenceFields As New List(Of String)
    Public Property evidenceTables As New List(Of String)
    Public Property evidenceFilters As New List(Of String)
    Public Property evidenceOutputs As New List(Of String)
    Public Property evidenceJoins As New List(Of String)
    Public Property evidenceCurrentSqlDependencies As New List(Of String)
    Public Property evidenceSelectedExamples As New List(Of String)
    Public Property evidenceRepairNeeds As New List(Of String)
    Public Property savedExamplePrimaryReference As String = ""
    ''' <summary>
    ''' This and schemaRequestedResultKind are the only IntentAgentPayload strings with a non-empty
    ''' default, so an unset payload reads "concept" and "mixed" here rather than empty text.
    ''' </summary>
    Public Property schemaRetrievalMode As String = "concept"
    Public Property schemaRequestedResultKind As String = "mixed"
    Public Property schemaTableNames As New List(Of String)
    Public Property schemaIncludeColumns As Boolean
    Public Property schemaIncludeRelationships As Boolean
    Public Property schemaColumnSelectionMode As String = ""
    Public Property schemaLookupTerms As New List(Of SchemaLookupConceptTermPayload)
    Public Property openedReportEvidenceRequests As New List(Of OpenedReportEvidenceRequestPayload)
    Public Property clarificationQuestion As String = ""

End Class

''' <summary>
''' This sealed subclass carries every IntentAgentPayload property plus the four recovery ones
''' below, so it can be passed wherever an IntentAgentPayload is expected.
''' </summary>
Friend NotInheritable Class IntentRecoveryAgentPayload
    Inherits IntentAgentPayload

    Public Property recoveryAction As String = ""
    Public Property recoveryReason As String = ""
    ''' <summary>
    ''' Like stateConfidence, this Integer stays 0 until it is set.
    ''' </summary>
    Public Property recoveryConfidence As Integer
    Public Property userFacingMessage As String = ""
End Class

''' <summary>
''' This type is unrelated to IntentAgentPayload; with nothing assigned, knowledgeRole still reads
''' "none" and schemaRole reads "primary".
''' </summary>
Friend NotInheritable Class ReportKnowledgeAgentPayload
    Public Property knowledgeRole As String = "none"
    Public Property selectedKnowledgeReferences As New List(Of String)
    Public Property schemaRole As String = "primary"
    Public Property reason As String = ""
End Class

''' <summary>
''' This sealed type also starts schemaRole as "primary", and both of its lists start empty, so a
''' plan with no entries reads as zero items rather than Nothing.
''' </summary>
Friend NotInheritable Class ReportKnowledgeRetrievalPlanPayload
    Public Property searches As New List(Of ReportKnowledgeLaneSearchPayload)
    Public Property openedReportEvidenceRequests As New List(Of OpenedReportEvidenceRequestPayload)
    Public Property schemaRole As String = "primary"
    Public Property reason As String = ""
End Class
