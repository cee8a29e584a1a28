''' <summary>
''' Declares maintenance modes, audit or repair, and persistence modes, read-write or session
''' overlay.
''' </summary>
Friend Enum KnowledgeMaintenanceMode
    AuditOnly
    ApplySafeRepairs
End Enum

Public Enum KnowledgePersistenceMode
    ReadWrite
    SessionOverlay
End Enum
