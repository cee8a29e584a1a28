Imports Newtonsoft.Json

Partial Public Class KnowledgeEmbeddedExpression
    Public Property Id As String = Guid.NewGuid().ToString("N")
End Class

Partial Public Class KnowledgeJoinRule
    ''' <summary>True when the other rule describes the same relationship (same effective scope signature).</summary>
    Public Function Matches(other As KnowledgeJoinRule) As Boolean
        If other Is Nothing Then Return False
        Return String.Equals(ConnectionKnowledgeStore.GetEffectiveJoinRuleScopeSignature(Me),
                             ConnectionKnowledgeStore.GetEffectiveJoinRuleScopeSignature(other),
                             StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Partial Public Class KnowledgeRepairLesson
    ''' <summary>The lesson's dedupe key, built from its current fields.</summary>
    <JsonIgnore>
    Public ReadOnly Property Signature As String
        Get
            Return ConnectionKnowledgeStore.BuildRepairLessonSignature(Me)
        End Get
    End Property
End Class

Partial Public Class KnowledgeRetrievalOutcomeRecord
    <JsonIgnore>
    Public ReadOnly Property Signature As String
        Get
            Return ConnectionKnowledgeStore.BuildRetrievalOutcomeSignature(Me)
        End Get
    End Property
End Class

Partial Public Class KnowledgeLearningCandidate
    ''' <summary>
    ''' The stored item this candidate stands for: its promotion target once promoted, otherwise the
    ''' candidate itself (the store builds the lesson or query from it).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property SourceItemId As String
        Get
            Return If(String.IsNullOrWhiteSpace(PromotionTargetId), Id, PromotionTargetId)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Signature As String
        Get
            Return ConnectionKnowledgeStore.BuildLearningCandidateSignature(Me)
        End Get
    End Property
End Class
