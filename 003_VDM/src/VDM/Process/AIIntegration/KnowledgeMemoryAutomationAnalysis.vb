Namespace VDM.Process.AIIntegration

    ''' <summary>
    ''' Small structured snapshot of the pure automation policy result for diagnostics and review.
    ''' </summary>
    ''' <remarks>
    ''' The snapshot complements <see cref="KnowledgeMemoryAutomationResult" /> but does not replace it. The
    ''' result remains the authoritative replay target, while the analysis adds flattened booleans, reason
    ''' codes, preview data, and inferred metadata that are easier to inspect from tests and diagnostics.
    ''' </remarks>
    Public Class KnowledgeMemoryAutomationAnalysis

        ''' <summary>
        ''' Starts as an empty result rather than Nothing, so readers can inspect it without a null
        ''' check even if nothing assigns it.
        ''' </summary>
        Public Property Mutation As New KnowledgeMemoryAutomationResult()
        ''' <summary>
        ''' Text properties default to an empty string, so an unset reason, preview or inferred
        ''' value reads as "" rather than Nothing.
        ''' </summary>
        Public Property ReasonCode As String = ""

        Public Property RequestLength As Integer
        Public Property TrimmedLength As Integer

        Public Property HasRememberInstructionSignal As Boolean
        Public Property HasDurablePreferenceSignal As Boolean
        Public Property HasIdentitySignal As Boolean
        Public Property HasDurableSignal As Boolean
        Public Property HasQuerySignal As Boolean
        Public Property IsExplicitMemoryWrite As Boolean
        Public Property BlockedAsQueryWithoutExplicitMemoryWrite As Boolean

        Public Property NormalizedMemoryContentLength As Integer
        Public Property NormalizedMemoryContentPreview As String = ""
        Public Property InferredKind As String = ""
        Public Property InferredImportance As String = ""

        Public Property WouldReplaceKind As Boolean

    End Class

End Namespace
