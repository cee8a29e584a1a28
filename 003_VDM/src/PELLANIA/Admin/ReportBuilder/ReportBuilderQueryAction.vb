Namespace PELLANIA.Admin.ReportBuilder

''' <summary>What a planning run decided to do with the request.</summary>
Public Enum ReportBuilderQueryAction
    Answer
    Clarify
    QueryWithApproval
End Enum

End Namespace
