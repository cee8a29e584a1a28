Partial Class VDMMain

    ''' <summary>True while an MCP master-job handoff is being prepared; the desktop counts as busy meanwhile.</summary>
    Private mcpMasterJobPreparing As Boolean

End Class
