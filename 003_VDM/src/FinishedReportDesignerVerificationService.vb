''' <summary>
''' Checks a Finished Report Designer reply against the checkpoint policy before anything is
''' applied: proposals carry operations, applications and final approvals name their checkpoint,
''' and every verification request has an id.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerVerificationService

    ''' <summary>
    ''' The upper bound on operations per reply. A reply with 201 operations gets an issue but is
    ''' still checked further.
    ''' </summary>
    Private Const MaxOperations As Integer = 200

    Private Sub New()
    End Sub

    Public Shared Function TryValidateResponsePolicy(contract As FinishedReportDesignerAssistantContract, ByRef issues As List(Of String)) As Boolean
        ' The out list is always replaced, so the caller gets every problem found, not just the
        ' first.
        issues = New List(Of String)()
        If contract Is Nothing Then
            issues.Add("The Finished Report Designer reply holds no contract.")
            Return False
        End If
        Dim kind = If(contract.responseKind, "").Trim()
        Dim operationCount = If(contract.operations?.Count, 0)
        If kind = "propose_change" AndAlso operationCount = 0 Then issues.Add("propose_change must carry the operations of the proposed draft.")
        ' Either a checkpointId or a finalForRevision satisfies apply_change, even when that final
        ' revision's checkpointId is blank. The block below reports that case.
        If kind = "apply_change" AndAlso String.IsNullOrWhiteSpace(contract.checkpointId) AndAlso contract.finalForRevision Is Nothing Then issues.Add("apply_change must name the checkpoint it applies.")
        If operationCount > MaxOperations Then issues.Add($"A reply may carry at most {MaxOperations} operations; this one has {operationCount}.")
        If contract.finalForRevision IsNot Nothing Then
            If String.IsNullOrWhiteSpace(contract.finalForRevision.checkpointId) Then issues.Add("finalForRevision must name the approved checkpoint.")
            ' The mismatch is checked only when both ids are non-blank. For example, "c1" against
            ' "c2" adds an issue, while "c1" against a blank id is caught by the check above.
            If Not String.IsNullOrWhiteSpace(contract.checkpointId) AndAlso Not String.IsNullOrWhiteSpace(contract.finalForRevision.checkpointId) AndAlso
               Not String.Equals(contract.checkpointId, contract.finalForRevision.checkpointId, StringComparison.Ordinal) Then
                issues.Add("finalForRevision must approve the checkpoint the reply names.")
            End If
            If If(contract.finalForRevision.criteria?.Count, 0) = 0 Then issues.Add("finalForRevision must list the criteria the checkpoint met.")
        End If
        ' A null request entry counts as one without an id.
        If If(contract.verificationRequests, New List(Of FinishedReportDesignerVerificationRequest)()).Any(Function(request) request Is Nothing OrElse String.IsNullOrWhiteSpace(request.requestId)) Then
            issues.Add("Every verification request needs a requestId.")
        End If
        Return issues.Count = 0
    End Function

End Class
