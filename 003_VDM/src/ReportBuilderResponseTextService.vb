' Screens model-written summary and clarification text, treating blank text and a few filler
' answers such as none or N/A as empty. NormalizeSummary prefers the primary text, falls back to
' the second, and returns empty when both are placeholders.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderResponseTextService
    Friend Function NormalizeSummary(primary As String, fallback As String) As String
        Dim normalizedPrimary = If(primary, "").Trim()
        If Not String.IsNullOrWhiteSpace(normalizedPrimary) AndAlso Not IsPlaceholderAgentText(normalizedPrimary) Then
            Return normalizedPrimary
        End If

        Dim normalizedFallback = If(fallback, "").Trim()
        If IsPlaceholderAgentText(normalizedFallback) Then
            Return ""
        End If

        Return normalizedFallback
    End Function

    Friend Function NormalizeAgentClarificationQuestion(value As String) As String
        Dim normalized = If(value, "").Trim()
        If IsPlaceholderAgentText(normalized) Then
            Return ""
        End If

        Return normalized
    End Function

    Friend Function IsPlaceholderAgentText(value As String) As Boolean
        ' Runs of whitespace, dots, hyphens, underscores and slashes become one space before the
        ' comparison, so "N/A." becomes "n a" and "no-clarification_needed" becomes "no
        ' clarification needed".
        Dim normalized = Regex.Replace(If(value, ""), "[\s\.\-_/]+", " ").Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return True
        End If

        Return String.Equals(normalized, "none", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(normalized, "n a", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(normalized, "na", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(normalized, "no clarification", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(normalized, "no clarification needed", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(normalized, "not applicable", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
