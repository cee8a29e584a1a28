Imports System.Net.Http

''' <summary>What "Quarantine all invalid" changed and what it left for review.</summary>
Public NotInheritable Class ReportBuilderKnowledgeQuarantineSummary
    Public Property QuarantinedCount As Integer
    Public Property JoinRuleQuarantinedCount As Integer
    Public Property MovedToReviewCount As Integer
    Public Property AlreadyReviewCount As Integer
End Class
