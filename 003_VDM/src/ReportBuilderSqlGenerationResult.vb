''' <summary>
''' Classifies SQL preview changes and safety outcomes; Allow and Allowed both equal Passed, so all
''' three compare equal.
''' </summary>
Friend Enum ReportBuilderSqlPreviewChangeKind
    None
    CosmeticOnly
    ContentChanged
End Enum

Friend Enum ReportBuilderSqlSafetyOutcome
    Passed
    NeedsRepair
    PreviewOnly
    AnswerOnly
    Clarification
    Allow = Passed
    Allowed = Passed
End Enum
