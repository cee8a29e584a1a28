Option Compare Text

''' <summary>
''' Checks shared by Bridgit's workflow tool handlers.
''' </summary>
Friend NotInheritable Class BridgitWorkflowToolHandlers

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The check a tool context puts on SQL stored in a definition (lookup query, default value,
    ''' suppression fragment): only read-only SQL for the context's connection is allowed.
    ''' </summary>
    Friend Shared Function IsAllowedFieldNameFor(context As BridgitViewParameterToolContext) As Func(Of String, Boolean)
        Return context.IsDefinitionSqlReadOnly
    End Function

End Class
