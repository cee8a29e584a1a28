''' <summary>Applies a retained Finished Report Designer checkpoint through the designer registered for the chat.</summary>
Friend NotInheritable Class FinishedReportDesignerCheckpointService

    ''' <summary>
    ''' The constructor is private, so the class is used only through its shared TryApplyAsync.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Commits the checkpoint the hint names (its key; its value is the verification still
    ''' pending) and reports the outcome of each verification. Nothing when no checkpoint is named.
    ''' Earlier messages for the same checkpoint are marked processed.
    ''' </summary>
    Public Shared Async Function TryApplyAsync(chatId As String, revision As String, contract As FinishedReportDesignerAssistantContract, verificationMessages As IEnumerable, hint As KeyValuePair(Of String, String), cancellationToken As Threading.CancellationToken) As Task(Of FinishedReportDesignerCheckpointApplication)
        ' A blank key means no checkpoint is named, so nothing is committed and no message is
        ' touched.
        If String.IsNullOrWhiteSpace(hint.Key) Then Return Nothing
        ' If the registry returns Nothing, the method also returns Nothing before any earlier
        ' message is marked processed.
        Dim result = Await FinishedReportDesignerBridgitRegistry.CommitAsync(chatId, hint.Key, cancellationToken).ConfigureAwait(False)
        If result Is Nothing Then Return Nothing
        ' Items that are not verification messages are skipped by OfType. Matching messages are
        ' changed in place, so the caller's own objects end up marked processed.
        For Each earlier In If(verificationMessages, New Object() {}).OfType(Of FinishedReportDesignerVerificationMessage)()
            If String.Equals(earlier.requestId, hint.Key, StringComparison.Ordinal) Then earlier.processed = True
        Next
        ' The commit's revision wins. The caller's revision (or "") is used only when the commit
        ' reports none.
        Dim application As New FinishedReportDesignerCheckpointApplication With {
            .Contract = contract,
            .Result = result,
            .Succeeded = result.Success,
            .Revision = If(String.IsNullOrEmpty(result.Revision), If(revision, ""), result.Revision)}
        ' The pending verification text is reported only when it is non-blank. On a failed commit,
        ' the registry's error message takes its place.
        If Not String.IsNullOrWhiteSpace(hint.Value) Then
            application.VerificationMessages.Add(New FinishedReportDesignerVerificationMessage With {.requestId = hint.Key, .passed = result.Success, .processed = True, .message = If(result.Success, hint.Value, result.ErrorMessage)})
        End If
        ' Each request in the contract takes the commit's outcome, so all of them pass or fail
        ' together.
        For Each request In If(contract?.verificationRequests, New List(Of FinishedReportDesignerVerificationRequest)())
            application.VerificationMessages.Add(New FinishedReportDesignerVerificationMessage With {
                .requestId = request.requestId, .passed = result.Success, .processed = True,
                .message = If(result.Success, $"Verified on the applied report: {request.description}", result.ErrorMessage)})
        Next
        ' This makes sure a failed commit leaves at least one failing message. For example, with a
        ' blank hint value and no requests, a single failing entry is added under the hint key.
        If Not result.Success AndAlso Not application.VerificationMessages.Any(Function(message) Not message.passed) Then
            application.VerificationMessages.Add(New FinishedReportDesignerVerificationMessage With {.requestId = hint.Key, .passed = False, .processed = True, .message = result.ErrorMessage})
        End If
        ' The status text is split on CRLF or LF, and blank lines are dropped.
        application.ResultMessages.AddRange(If(result.StatusMarkdown, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        If result.Success Then
            Dim snapshot As FinishedReportDesignerSnapshot = Nothing
            ' On success, the captured layout bytes, decoded as UTF-8, become the definition, and
            ' the snapshot's revision replaces the commit's. If capture fails or has no layout,
            ' the definition stays empty.
            If FinishedReportDesignerBridgitRegistry.TryCapture(chatId, snapshot) AndAlso snapshot.Layout IsNot Nothing Then
                result.Definition = System.Text.Encoding.UTF8.GetString(snapshot.Layout)
                application.Revision = snapshot.Revision
            End If
        End If
        Return application
    End Function

End Class
