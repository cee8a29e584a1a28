''' <summary>
''' Checks SQL text against one named connection's knowledge and returns a validation result.
''' </summary>
Public Interface IKnowledgeCompatibilityValidator
    Function Validate(connectionName As String, sql As String) As KnowledgeCompatibilityValidationResult
End Interface
