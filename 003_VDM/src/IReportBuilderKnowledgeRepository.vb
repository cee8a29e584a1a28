''' <summary>
''' Loads and saves connection knowledge profiles by connection name; saving takes an optional
''' retrieval-index flag that is True by default.
''' </summary>
Friend Interface IReportBuilderKnowledgeRepository

    Function LoadProfile(connectionName As String) As ConnectionKnowledgeProfile
    Sub SaveProfile(connectionName As String, profile As ConnectionKnowledgeProfile, Optional updateRetrievalIndex As Boolean = True)

End Interface
