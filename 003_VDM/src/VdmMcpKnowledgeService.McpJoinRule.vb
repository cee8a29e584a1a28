Partial Friend NotInheritable Class VdmMcpKnowledgeService
    ''' <summary>
    ''' A discovered join rule as MCP Knowledge keeps it: a copy that takes the id of the saved rule
    ''' with the same canonical join, so the merge updates that rule instead of adding another.
    ''' </summary>
    Private Shared Function McpJoinRule(rule As KnowledgeJoinRule, existingBySignature As ILookup(Of String, KnowledgeJoinRule), catalog As ReportBuilderSchemaCatalog) As KnowledgeJoinRule
        Dim copy = ConnectionKnowledgeStore.CloneJoinRule(rule)
        Dim saved = existingBySignature(JoinRefreshSignature(rule, catalog)).FirstOrDefault()
        If saved IsNot Nothing Then copy.Id = saved.Id
        ' The saved rule carries the catalog spelling, so the copy takes it too and the merge finds that rule.
        ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(copy, catalog, Nothing)
        Return copy
    End Function
End Class
