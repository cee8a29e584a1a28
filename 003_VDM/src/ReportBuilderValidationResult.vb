''' <summary>
''' Declares status, provenance, type-validation outcome and severity enums; each enum's first
''' member, such as Success or LocalAdvisory, is its zero default.
''' </summary>
Public Enum RevQStatusCode
    Success
    Fail
    Warning
End Enum

Friend Enum ReportBuilderValidationProvenance
    LocalAdvisory
    Database
    DataProtection
End Enum

Friend Enum ReportBuilderTypeValidationOutcome
    Passed
    Failed
    Skipped
End Enum

Friend Enum ReportBuilderTypeValidationSeverity
    [Error]
    Warning
End Enum
