''' <summary>
''' Scores Visualize Designer repair attempts (lower is better: validation issues first, then
''' request words the reply leaves out) and decides whether a new correction improved on the last.
''' </summary>
Friend NotInheritable Class VisualizeDesignerCorrectionService

    Private Sub New()
    End Sub

    Public Shared Function FormatImprovementMessage(contract As VisualizeDesignerAssistantContract, repairAttempt As Integer) As String
        Dim detail = If(String.IsNullOrWhiteSpace(contract?.answer), "The dashboard already meets the request.", contract.answer.Trim())
        If repairAttempt <= 0 Then Return detail
        Return $"I corrected the design after {repairAttempt} review{If(repairAttempt = 1, "", "s")}. {detail}"
    End Function

    ''' <summary>Each validation issue weighs 100; each distinct request word of four letters or more missing from the text weighs 1.</summary>
    Public Shared Function ScoreCorrection(validationIssueCount As Integer, replyText As String, userRequest As String) As Integer
        Dim text = If(replyText, "").ToLowerInvariant()
        Dim missing = System.Text.RegularExpressions.Regex.Split(If(userRequest, "").ToLowerInvariant(), "[^a-z0-9_]+").
            Where(Function(word) word.Length >= 4).Distinct().Count(Function(word) Not text.Contains(word))
        Return Math.Max(0, validationIssueCount) * 100 + missing
    End Function

    Public Shared Function BuildRepairReviewReport(repairAttempt As Integer, score As Integer, previousScore As Integer, reason As String) As String
        Dim previous = If(previousScore = Integer.MaxValue, "none", previousScore.ToString())
        Dim verdict = If(ShouldRejectCorrection(repairAttempt, previousScore, score), "not improved", "accepted")
        Return $"Repair {repairAttempt}: score {score} (previous {previous}), {verdict}. {If(reason, "")}".Trim()
    End Function

    ''' <summary>A repair (not the first attempt) that scores no better than the previous one is rejected.</summary>
    Public Shared Function ShouldRejectCorrection(repairAttempt As Integer, previousScore As Integer, score As Integer) As Boolean
        Return repairAttempt > 0 AndAlso previousScore <> Integer.MaxValue AndAlso score >= previousScore
    End Function

End Class
