''' <summary>
''' How knowledge evidence ids tell their source: evidence the MCP side owns carries the "mcp:"
''' prefix (ordinal, case-sensitive, as VdmMcpKnowledgeSnapshot adds it).
''' </summary>
Friend NotInheritable Class ConnectionKnowledgeEvidenceSchema

    Private Sub New()
    End Sub

    Friend Shared Function IsMcp(id As String) As Boolean
        Return id IsNot Nothing AndAlso id.StartsWith("mcp:", StringComparison.Ordinal)
    End Function

End Class
