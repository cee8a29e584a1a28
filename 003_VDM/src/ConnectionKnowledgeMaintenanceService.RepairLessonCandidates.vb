Partial Friend Class ConnectionKnowledgeMaintenanceService
    ''' <summary>True for a learning candidate whose promotion target is a repair lesson.</summary>
    Public Shared Function IsRepairLessonLearningCandidate(candidate As KnowledgeLearningCandidate) As Boolean
        Return candidate IsNot Nothing AndAlso
            String.Equals(ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind), "repair_lesson", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
