''' <summary>
''' The MCP and Bridgit agents' embedded prompts, named like the scheduler agent's.
''' </summary>
Partial Friend NotInheritable Class ReportBuilderPromptCatalog

    ''' <summary>
    ''' Each method here returns the text stored under one dotted resource name, so renaming or
    ''' moving a prompt file means changing that string too.
    ''' </summary>
    Friend Shared Function BridgitSchedulerAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.Bridgit.scheduler-agent.md")
    End Function

    ''' <summary>
    ''' The three MCP prompts share the VDM.Prompts.MCP prefix and differ only by file name; nothing
    ''' here caches the returned text.
    ''' </summary>
    Friend Shared Function McpFinishedReportExcelAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.MCP.finished-report-excel-agent.md")
    End Function

    Friend Shared Function McpSavedFinishedReportInspectionAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.MCP.saved-finished-report-inspection-agent.md")
    End Function

    Friend Shared Function McpExternalKnowledgeAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.MCP.external-knowledge-agent.md")
    End Function

End Class
