''' <summary>
''' Provider-neutral column types; Unknown comes first, so it is the zero default.
''' </summary>
Friend Enum ReportBuilderLogicalTypeKind
    Unknown
    [String]
    [Integer]
    [Decimal]
    [Boolean]
    [Date]
    DateTime
    Time
    Guid
    Binary
End Enum
