''' <summary>
''' Names the kinds of intent override and which layouts an import covers.
''' </summary>
Friend Enum ReportBuilderIntentOverrideKind
    ContractRepair
    StateCorrection
    ModelFallback
    LegacyInference
End Enum

Friend Enum ReportBuilderImportedLayoutScope
    None
    FinishedReportOnly
    VisualizeOnly
    Both
End Enum
