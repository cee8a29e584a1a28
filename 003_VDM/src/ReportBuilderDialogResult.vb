Friend Enum ReportBuilderExampleRenderMode
    GuidanceCompact
    DirectReuseFull
End Enum

''' <summary>
''' None is the zero default; Invalid and Ambiguous tell failed selections apart from no selection.
''' </summary>
Friend Enum SavedExampleVisibleSelectionKind
    None
    Category
    Example
    Invalid
    Ambiguous
    ' The names the review service reads for a picked example and a picked category.
    Query = Example
    Report = Category
End Enum
