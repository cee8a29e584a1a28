''' <summary>
''' Access levels for MCP tools; each enum starts at Off, so Off is the zero default.
''' </summary>
Friend Enum VdmMcpAccessLevel
    Off
    SchemaOnly
    ReadOnlyQueries
    ReadWriteSql
End Enum

Friend Enum VdmMcpCalendarAccess
    Off
    Browse
    Manage
End Enum

Friend Enum VdmMcpKnowledgeAccess
    Off
    Browse
    Manage
End Enum

Friend Enum VdmMcpLibraryAccess
    Off
    Browse
    Manage
End Enum

Friend Enum VdmMcpSchedulerAccess
    Off
    Browse
    Manage
End Enum
