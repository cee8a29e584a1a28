''' <summary>
''' Plain data holders for report-builder knowledge lookups: a request pairing a lane with a query,
''' and a snapshot that records one chat request at one stage along with candidate items, each
''' carrying its selection details and scores.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeExpansionRequest

    Public Property Lane As String = ""
    Public Property Query As String = ""

End Class

Friend NotInheritable Class ReportBuilderKnowledgeOutcomeSnapshot

    Public Property ChatId As String = ""
    Public Property ConversationInstanceId As String = ""
    Public Property ConnectionName As String = ""
    Public Property StageName As String = ""
    Public Property RequestText As String = ""
    Public Property RequestSignature As String = ""
    Public Property UserRequestRevision As Long
    ''' <summary>
    ''' Taken from the UTC clock when the object is constructed, so a snapshot has a capture time
    ''' even if no caller assigns one.
    ''' </summary>
    Public Property CapturedAtUtc As DateTime = DateTime.UtcNow
    Public Property Items As New List(Of ReportBuilderKnowledgeOutcomeSnapshotItem)

End Class

Friend NotInheritable Class ReportBuilderKnowledgeOutcomeSnapshotItem

    Public Property CandidateKind As String = ""
    Public Property CandidateId As String = ""
    Public Property Summary As String = ""
    ''' <summary>
    ''' Defaults to the text "selected", so an item whose role is never assigned reads as selected.
    ''' </summary>
    Public Property SelectionRole As String = "selected"
    Public Property SelectionSource As String = ""
    Public Property SentSection As String = ""
    Public Property SelectionReason As String = ""
    Public Property Score As Double
    Public Property RecallScore As Double
    Public Property SemanticScore As Double
    Public Property StructuredScore As Double
    Public Property ExactScore As Double
    Public Property LexicalScore As Double
    Public Property SynonymScore As Double
    Public Property LearnedScore As Double
    Public Property IdentifierScore As Double
    Public Property OutcomeScore As Double

End Class
