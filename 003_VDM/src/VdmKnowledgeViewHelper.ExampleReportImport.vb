Partial Public NotInheritable Class VdmKnowledgeViewHelper

    ''' <summary>
    ''' While ExtractExampleReportImport runs on this thread, the dialect it was given ("Oracle",
    ''' "Rocket U2" or "") stands for the connection's type, since an MCP connection id names no
    ''' open connection.
    ''' </summary>
    <ThreadStatic> Private Shared t_ConnectionTypeOverride As String

    ''' <summary>
    ''' ExtractExampleReportImportAsync for a view whose lines are already read: the same result,
    ''' with the generated SQL written in the given dialect.
    ''' </summary>
    Public Shared Function ExtractExampleReportImport(lines As IList(Of String), fileName As String, connectionName As String, dialect As String) As VdmKnowledgeImportResult
        Dim viewLines As List(Of String) = If(lines, New List(Of String)()).ToList()
        Dim parsedView As ParsedVdmView = ParseView(viewLines, IO.Path.GetFileNameWithoutExtension(If(fileName, "")))
        Dim sqlTemplate As String
        t_ConnectionTypeOverride = If(dialect, "")
        Try
            sqlTemplate = If(parsedView.UseAdvancedQuery,
                             NormalizeVdmInlineText(parsedView.AdvancedDetails),
                             BuildGeneratedKnowledgeQuery(parsedView, connectionName))
        Finally
            t_ConnectionTypeOverride = Nothing
        End Try
        Dim finishedReportXml = FilterImportedLayoutXml(ExtractVdmSection(viewLines, "StartFinishedReport", "EndFinishedReport"), True)
        Dim visualizeXml = FilterImportedLayoutXml(ExtractFirstAvailableSection(viewLines,
                                                       Tuple.Create("StartVisualizeData", "EndVisualizeData"),
                                                       Tuple.Create("StartVisualize", "EndVisualize")), True)
        Return New VdmKnowledgeImportResult With {
            .ViewName = parsedView.ViewName,
            .SourceFilePath = If(fileName, "").Trim(),
            .SqlTemplate = NormalizeQueryForSystemCard(sqlTemplate),
            .FinishedReportXml = finishedReportXml,
            .VisualizeXml = visualizeXml,
            .EmbeddedExpressions = BuildImportedExpressions(ParseEmbeddedExpressions(viewLines), finishedReportXml, visualizeXml),
            .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(parsedView.Parameters),
            .VariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(parsedView.VariableFilters)
        }
    End Function

End Class
