''' <summary>
''' Declares the four states a schema refresh can report, and a module that numbers the refresh's
''' eighteen steps from 1, with Total as the count.
''' </summary>
Friend Enum KnowledgeSchemaRefreshStatus
    Pending
    Running
    Succeeded
    Failed
End Enum

Friend Module KnowledgeSchemaRefreshSteps

    ''' <summary>
    ''' Total equals the last step number, so dividing a step by Total gives the fraction completed.
    ''' For example, SavingSchemaCatalog is step 4 of 18, about 22 percent. Adding a step means
    ''' raising Total as well.
    ''' </summary>
    Friend Const Total As Integer = 18
    Friend Const RunningDiscoverySql As Integer = 1
    Friend Const MappingSchemaRows As Integer = 2
    Friend Const BuildingSchemaFingerprint As Integer = 3
    Friend Const SavingSchemaCatalog As Integer = 4
    Friend Const VerifyingSavedSchemaCatalog As Integer = 5
    Friend Const RefreshingPreferredJoinRules As Integer = 6
    Friend Const LoadingRetrievalIndex As Integer = 7
    Friend Const BuildingRetrievalEntries As Integer = 8
    Friend Const NormalizingRetrievalEntries As Integer = 9
    Friend Const BuildingLearnedVocabulary As Integer = 10
    Friend Const IndexingLearnedVocabularyLinks As Integer = 11
    Friend Const ApplyingLearnedVocabularyLinks As Integer = 12
    Friend Const PreparingRetrievalEntriesForEmbedding As Integer = 13
    Friend Const ComparingLearnedVocabularySignatures As Integer = 14
    Friend Const CheckingRetrievalEmbeddings As Integer = 15
    Friend Const RefreshingRetrievalEmbeddings As Integer = 16
    Friend Const SavingRetrievalIndex As Integer = 17
    Friend Const CompletingSchemaRefresh As Integer = 18

End Module
