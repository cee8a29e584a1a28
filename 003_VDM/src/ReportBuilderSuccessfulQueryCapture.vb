' Holds, for each chat, a query that returned rows until it can be promoted, and judges whether
' such a promotion has gone stale. Upsert stores a capture. TryMarkValidated stamps it with a row
' count and UTC time once formatting-equivalent SQL returns rows. TryTakeApproved removes and
' returns it only after that stamp exists. Both steps discard the capture when the caller's
' conversation instance differs from the stored one. ShouldSkipStalePromotion compares request
' revisions to decide whether the user has moved on since the capture.
Imports System
Imports System.Text.RegularExpressions

Public Class ReportBuilderSuccessfulQueryCapture
    Public Property ChatId As String = ""
    Public Property ConversationInstanceId As String = ""
    Public Property UserRequest As String = ""
    Public Property UserRequestRevision As Long
    Public Property ApprovalUserRequest As String = ""
    Public Property ApprovalUserRequestRevision As Long
    Public Property Explanation As String = ""
    Public Property KnowledgeTitle As String = ""
    Public Property KnowledgeDescription As String = ""
    Public Property KnowledgeSearchPhrases As List(Of String) = New List(Of String)()
    Public Property KnowledgeOutputSummary As String = ""
    Public Property KnowledgeFilterSummary As String = ""
    Public Property Sql As String = ""
    Public Property ResultRowCount As Integer
    ''' <summary>
    ''' Nothing until TryMarkValidated succeeds, and TryTakeApproved refuses a capture without it.
    ''' </summary>
    Public Property ValidatedAtUtc As Date?
End Class

Public Module ReportBuilderSuccessfulQueryCaptureGuards

    ''' <summary>
    ''' Returns True, meaning skip, only when all of these hold: the capture has a revision, the
    ''' user request has advanced past it, the current revision is not the approval revision, and
    ''' the request is not a plain run command for a validated capture. Example: capture 3, current
    ''' 5, approval 5 gives False; capture 3, current 5, approval 0 with "change the filter then
    ''' run" gives True; the same with "run it" on a validated capture gives False.
    ''' </summary>
    Public Function ShouldSkipStalePromotion(captureUserRequestRevision As Long,
                                             currentUserRequestRevision As Long,
                                             approvalUserRequestRevision As Long,
                                             Optional currentUserRequest As String = "",
                                             Optional captureWasValidated As Boolean = False) As Boolean
        ' A revision of zero or less counts as unknown, so the capture is never treated as stale.
        If captureUserRequestRevision <= 0 Then Return False
        If currentUserRequestRevision <= captureUserRequestRevision Then Return False
        If approvalUserRequestRevision > 0 AndAlso currentUserRequestRevision = approvalUserRequestRevision Then Return False
        If IsRunContinuationOfValidatedCapture(currentUserRequest, captureWasValidated) Then Return False
        Return True
    End Function

    Private Function IsRunContinuationOfValidatedCapture(currentUserRequest As String,
                                                         captureWasValidated As Boolean) As Boolean
        If Not captureWasValidated Then Return False

        Dim trimmed = (If(currentUserRequest, "")).Trim()
        If String.IsNullOrWhiteSpace(trimmed) Then Return False

        ' A /run command counts as a continuation whatever follows it, because this check returns
        ' before the edit-word test below.
        If String.Equals(trimmed, "/run", StringComparison.OrdinalIgnoreCase) OrElse
           trimmed.StartsWith("/run ", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' A run-like word is required; because of the word boundaries, "rerun" or "running" on
        ' their own do not match.
        If Not Regex.IsMatch(trimmed,
            "\b(?:run|execute|executing|ran|return\s+the\s+result|return\s+results|get\s+results|show\s+results|send\s+that\s+to\s+run)\b",
            RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' Any edit word, or phrasing such as "before running" or "then run", marks a new request
        ' rather than a continuation.
        Return Not Regex.IsMatch(
            trimmed,
            "\b(?:modify|update|change|adjust|revise|edit|add|remove|drop|replace|before\s+(?:running|rerunning|run)|then\s+(?:run|rerun))\b",
            RegexOptions.IgnoreCase)
    End Function

End Module

Public Module ReportBuilderPendingSuccessfulQueryRegistry

    ''' <summary>
    ''' One pending capture per chat id, compared ordinally and used untrimmed.
    ''' </summary>
    Private ReadOnly _captures As New System.Collections.Concurrent.ConcurrentDictionary(Of String, ReportBuilderSuccessfulQueryCapture)(System.StringComparer.Ordinal)

    Public Sub Upsert(chatId As String, capture As ReportBuilderSuccessfulQueryCapture)
        If String.IsNullOrWhiteSpace(chatId) OrElse capture Is Nothing Then Return
        ' Stores a copy and replaces any earlier capture for the chat, including one that was
        ' already validated.
        _captures(chatId) = CloneCapture(capture)
    End Sub

    Public Function TryMarkValidated(chatId As String, sql As String, resultRowCount As Integer, ByRef capture As ReportBuilderSuccessfulQueryCapture, Optional conversationInstanceId As String = "") As Boolean
        capture = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse
           String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        ' A query that returned no rows never validates a capture.
        If resultRowCount <= 0 Then
            Return False
        End If

        Dim currentCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        If Not _captures.TryGetValue(chatId, currentCapture) OrElse currentCapture Is Nothing Then
            Return False
        End If

        ' A conversation mismatch removes the capture whatever it holds; a blank expected id
        ' accepts any stored conversation.
        If Not ConversationMatches(currentCapture.ConversationInstanceId, conversationInstanceId) Then
            Dim staleCapture As ReportBuilderSuccessfulQueryCapture = Nothing
            _captures.TryRemove(chatId, staleCapture)
            Return False
        End If

        ' Different SQL leaves the capture in place, so a later matching run can still validate
        ' it.
        If Not SqlMatches(currentCapture.Sql, sql) Then
            Return False
        End If

        Dim validatedCapture = CloneCapture(currentCapture)
        validatedCapture.ResultRowCount = resultRowCount
        validatedCapture.ValidatedAtUtc = Date.UtcNow
        ' The replace happens only if the stored entry is still the instance read above; if
        ' another thread replaced or removed it, validation fails and nothing changes.
        If Not _captures.TryUpdate(chatId, validatedCapture, currentCapture) Then
            Return False
        End If
        capture = CloneCapture(validatedCapture)
        Return True
    End Function

    Public Function TryTakeApproved(chatId As String, ByRef capture As ReportBuilderSuccessfulQueryCapture, Optional conversationInstanceId As String = "") As Boolean
        capture = Nothing
        If String.IsNullOrWhiteSpace(chatId) Then Return False

        Dim currentCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        If Not _captures.TryGetValue(chatId, currentCapture) OrElse currentCapture Is Nothing Then
            Return False
        End If

        ' An unvalidated capture stays stored, so it can still be validated and taken later.
        If currentCapture.ResultRowCount <= 0 OrElse Not currentCapture.ValidatedAtUtc.HasValue Then
            Return False
        End If

        If Not ConversationMatches(currentCapture.ConversationInstanceId, conversationInstanceId) Then
            Dim staleCapture As ReportBuilderSuccessfulQueryCapture = Nothing
            _captures.TryRemove(chatId, staleCapture)
            Return False
        End If

        ' Removes only the exact instance that was checked, so when two callers take at once, at
        ' most one of them succeeds.
        If Not DirectCast(_captures, ICollection(Of KeyValuePair(Of String, ReportBuilderSuccessfulQueryCapture))).Remove(
            New KeyValuePair(Of String, ReportBuilderSuccessfulQueryCapture)(chatId, currentCapture)) OrElse currentCapture Is Nothing Then
            Return False
        End If
        capture = CloneCapture(currentCapture)
        Return True
    End Function

    ''' <summary>
    ''' Reads without removing anything and without checking conversation or validation.
    ''' </summary>
    Public Function TryPeek(chatId As String, ByRef capture As ReportBuilderSuccessfulQueryCapture) As Boolean
        capture = Nothing
        If String.IsNullOrWhiteSpace(chatId) Then Return False

        Dim currentCapture As ReportBuilderSuccessfulQueryCapture = Nothing
        If Not _captures.TryGetValue(chatId, currentCapture) OrElse currentCapture Is Nothing Then Return False

        capture = CloneCapture(currentCapture)
        Return capture IsNot Nothing
    End Function

    Public Sub Clear(chatId As String)
        If String.IsNullOrWhiteSpace(chatId) Then Return
        Dim removed As ReportBuilderSuccessfulQueryCapture = Nothing
        _captures.TryRemove(chatId, removed)
    End Sub

    Private Function CloneCapture(capture As ReportBuilderSuccessfulQueryCapture) As ReportBuilderSuccessfulQueryCapture
        If capture Is Nothing Then Return Nothing
        Dim clone = New ReportBuilderSuccessfulQueryCapture With {
            .ChatId = (If(capture.ChatId, "")).Trim(),
            .ConversationInstanceId = (If(capture.ConversationInstanceId, "")).Trim(),
            .UserRequest = (If(capture.UserRequest, "")).Trim(),
            .UserRequestRevision = capture.UserRequestRevision,
            .ApprovalUserRequest = (If(capture.ApprovalUserRequest, "")).Trim(),
            .ApprovalUserRequestRevision = capture.ApprovalUserRequestRevision,
            .Explanation = (If(capture.Explanation, "")).Trim(),
            .KnowledgeTitle = (If(capture.KnowledgeTitle, "")).Trim(),
            .KnowledgeDescription = (If(capture.KnowledgeDescription, "")).Trim()
        }
        ' Phrases are trimmed, blanks are dropped and case-insensitive duplicates are removed with
        ' the first kept, up to eight phrases. Example: [" Sales ", "sales", "", "Q1"] becomes
        ' ["Sales", "Q1"].
        clone.KnowledgeSearchPhrases = If(capture.KnowledgeSearchPhrases, New List(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .Take(8) _
            .ToList()
        clone.KnowledgeOutputSummary = (If(capture.KnowledgeOutputSummary, "")).Trim()
        clone.KnowledgeFilterSummary = (If(capture.KnowledgeFilterSummary, "")).Trim()
        clone.Sql = (If(capture.Sql, "")).Trim()
        clone.ResultRowCount = capture.ResultRowCount
        clone.ValidatedAtUtc = capture.ValidatedAtUtc
        Return clone
    End Function

    Private Function SqlMatches(leftSql As String, rightSql As String) As Boolean
        Return ReportBuilderSqlAuthority.FormattingEquivalent(leftSql, rightSql)
    End Function

    ''' <summary>
    ''' A blank expected id matches anything. Otherwise a blank stored id never matches, and
    ''' non-blank ids must be ordinally equal after trimming.
    ''' </summary>
    Private Function ConversationMatches(pendingConversationInstanceId As String, expectedConversationInstanceId As String) As Boolean
        Dim pendingId = (If(pendingConversationInstanceId, "")).Trim()
        Dim expectedId = (If(expectedConversationInstanceId, "")).Trim()

        If String.IsNullOrWhiteSpace(expectedId) Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(pendingId) Then
            Return False
        End If

        Return String.Equals(pendingId, expectedId, StringComparison.Ordinal)
    End Function
End Module
