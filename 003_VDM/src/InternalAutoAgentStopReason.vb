''' <summary>Why the host stopped an automatic Bridgit agent turn.</summary>
Friend Enum InternalAutoAgentStopReason
    RepairValidationFailed
End Enum
