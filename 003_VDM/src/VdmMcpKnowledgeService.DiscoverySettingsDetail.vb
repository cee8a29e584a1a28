' Nests a plain data structure in the partial class that holds schema and join text in several
' variants, with flags and a revision string.
Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' As a structure, each assignment copies every field, and an uninitialized instance holds
    ''' Nothing strings and False flags.
    ''' </summary>
    Friend Structure DiscoverySettingsDetail
        Friend Schema As String
        Friend Joins As String
        Friend Source As String
        Friend OverrideSchema As String
        Friend OverrideJoins As String
        Friend BridgitSchema As String
        Friend BridgitJoins As String
        Friend BridgitHasCustomSchema As Boolean
        Friend BridgitHasCustomJoins As Boolean
        Friend ExpectedRevision As String
        Friend Readable As Boolean
    End Structure

End Class
