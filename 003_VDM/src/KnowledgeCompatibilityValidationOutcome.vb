''' <summary>
''' Describes whether a post-mutation schema refresh proved every named query
''' compatible with the updated connection knowledge.
''' </summary>
Public Enum KnowledgeCompatibilityValidationOutcome
    Passed
    Failed
    ''' <summary>
    ''' This is a three-way result, so a check only for Failed treats Unchanged as success.
    ''' </summary>
    Unchanged
End Enum
