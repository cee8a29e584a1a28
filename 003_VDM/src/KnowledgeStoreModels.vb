''' <summary>
''' Plain data holders with no methods: one describes a vocabulary term with its variants and
''' metadata, one accumulates evidence and outcome scores for a payload decision, and one
''' accumulates outcome evidence for a retrieval candidate. Each instance gets its own identifier
''' and UTC timestamps at construction. Strings start empty rather than Nothing. Nullable dates stay
''' Nothing until the matching event is recorded.
''' </summary>
Public Class KnowledgeSchemaVocabularyEntry
    ''' <summary>
    ''' Format "N" gives 32 hexadecimal digits without hyphens, generated anew for every instance,
    ''' as are the Ids of the other two classes.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property CreatedAtUtc As Date = Date.UtcNow
    ''' <summary>
    ''' Nothing means no use has been recorded; unlike CreatedAtUtc it gets no default.
    ''' </summary>
    Public Property LastUsedAtUtc As Date?

    Public Property Term As String = ""
    ''' <summary>
    ''' Starts as an empty list, so variants can be added without creating it first.
    ''' </summary>
    Public Property Variants As New List(Of String)

    Public Property Scope As String = "any"
    Public Property AppliesTo As String = ""
    Public Property Notes As String = ""
    Public Property Meaning As String = ""
    Public Property Units As String = ""
    Public Property RowGrain As String = ""
    Public Property RelationshipMultiplicity As String = ""
    Public Property AggregationGuidance As String = ""
    Public Property EvidenceSource As String = ""

    Public Property IsEnabled As Boolean = True
    Public Property Source As String = "manual"
    ''' <summary>
    ''' A newly constructed entry starts at full confidence, 1.0.
    ''' </summary>
    Public Property ConfidenceScore As Double = 1.0
End Class

Public Class KnowledgePayloadOptimizationRecord
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property RequestShapeSignature As String = ""
    Public Property PayloadDecisionSignature As String = ""
    Public Property ProviderKind As String = ""
    Public Property SchemaFingerprintHash As String = ""
    ''' <summary>
    ''' Count and total both start at zero, so a per-evidence average taken on a fresh record would
    ''' divide by zero.
    ''' </summary>
    Public Property EvidenceCount As Integer
    Public Property OutcomeScoreTotal As Double
    Public Property LastOutcomeScore As Double
    Public Property LastSeenAtUtc As Date = Date.UtcNow
    Public Property LastSuccessfulAtUtc As Date?
    Public Property LastFailureAtUtc As Date?

    Public Property AveragePromptCharacters As Double
    Public Property LastReasonCode As String = ""
End Class

Public Class KnowledgeRetrievalOutcomeRecord
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property CandidateKind As String = ""
    Public Property CandidateId As String = ""
    Public Property RequestSignature As String = ""
    Public Property RequestText As String = ""
    Public Property StageName As String = ""
    Public Property ProviderKind As String = ""
    Public Property ProviderVersion As String = ""
    Public Property SchemaFingerprint As String = ""
    Public Property SelectionRole As String = ""
    Public Property SelectionSource As String = ""
    Public Property SentSection As String = ""
    Public Property SelectionReason As String = ""

    Public Property EvidenceCount As Integer
    Public Property PositiveEvidenceCount As Integer
    Public Property NegativeEvidenceCount As Integer
    Public Property AmbiguousEvidenceCount As Integer
    Public Property OutcomeScoreTotal As Double
    Public Property LastOutcomeScore As Double

    ''' <summary>
    ''' Each default calls Date.UtcNow separately, so on a new record FirstSeenAtUtc and
    ''' LastSeenAtUtc can differ by a few ticks.
    ''' </summary>
    Public Property FirstSeenAtUtc As Date = Date.UtcNow
    Public Property LastSeenAtUtc As Date = Date.UtcNow
    Public Property LastPositiveAtUtc As Date?
    Public Property LastNegativeAtUtc As Date?
    Public Property LastAmbiguousAtUtc As Date?

    Public Property LastOutcomeKind As String = ""
    Public Property LastIssueSummary As String = ""
    Public Property LastChatId As String = ""
    Public Property LastConversationInstanceId As String = ""

    Public Property LastResultRowCount As Integer
    Public Property LastScore As Double
    Public Property LastRecallScore As Double
    Public Property LastSemanticScore As Double
    Public Property LastStructuredScore As Double
    Public Property LastExactScore As Double
    Public Property LastLexicalScore As Double
    Public Property LastSynonymScore As Double
    Public Property LastLearnedScore As Double
    Public Property LastIdentifierScore As Double
    Public Property LastOutcomeScoreContribution As Double
    ''' <summary>
    ''' Defaults to 1.0, unlike the other numeric fields here, which start at zero.
    ''' </summary>
    Public Property LastOutcomeCreditWeight As Double = 1.0
End Class
