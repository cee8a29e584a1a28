Partial Friend NotInheritable Class KnowledgeRetrievalRankedItem(Of T)
    ''' <summary>The score the item is ranked by, after any adjustments the selector applied.</summary>
    Public ReadOnly Property FinalScore As Double
        Get
            Return Score
        End Get
    End Property

    Public ReadOnly Property SemanticSimilarity As Double
        Get
            Return SemanticScore
        End Get
    End Property

    Public ReadOnly Property OutcomeAdjustment As Double
        Get
            Return OutcomeScore
        End Get
    End Property

    ''' <summary>
    ''' Parts of Score added after ranking (ReportBuilderKnowledgeSelector); each stays 0 unless
    ''' that adjustment was applied.
    ''' </summary>
    Public Property FreshnessAdjustment As Double
    Public Property TrustAdjustment As Double
    Public Property CurationAdjustment As Double
    Public Property SourceQualityAdjustment As Double
    Public Property UsageAdjustment As Double
End Class
