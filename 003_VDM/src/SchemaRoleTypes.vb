''' <summary>
''' Classifies columns and tables by role; both enums start with Unknown, so an unset role reads as
''' Unknown.
''' </summary>
Friend Enum SchemaColumnRole
    Unknown
    Identifier
    ForeignKeyCandidate
    Name
    Address
    [Date]
    Amount
    Status
    Measure
    AuditMetadata
End Enum

Friend Enum SchemaTableRole
    Unknown
    PrimaryEntity
    EntityAttribute
    Relationship
    MeasureFact
    EventHistory
    Status
    StatsAggregate
    AuditLog
    Lookup
End Enum
