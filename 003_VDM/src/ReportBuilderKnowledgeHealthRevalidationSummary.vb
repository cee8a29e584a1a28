Imports System.Net.Http

''' <summary>What a Successful Query revalidation checked and what it did.</summary>
Public NotInheritable Class ReportBuilderKnowledgeHealthRevalidationSummary
    Public Property CheckedQueryCount As Integer
    Public Property ValidCount As Integer
    Public Property DisabledModelInvalidCount As Integer
    Public Property SkippedDisabledCount As Integer
    ''' <summary>Disabled queries whose schema fingerprint no longer matches the catalog.</summary>
    Public Property DisabledModelStaleCount As Integer
End Class
