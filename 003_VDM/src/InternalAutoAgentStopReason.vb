''' <summary>Why the designer's automatic agent stopped on its own rather than at the user's request.</summary>
Friend Enum InternalAutoAgentStopReason
    ''' <summary>The repaired design still failed validation.</summary>
    RepairValidationFailed
End Enum
