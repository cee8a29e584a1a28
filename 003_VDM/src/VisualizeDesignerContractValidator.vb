''' <summary>The outcome of checking a Visualize Designer contract: success, or the issues as sentences.</summary>
Friend NotInheritable Class VisualizeDesignerContractValidation
    ''' <summary>
    ''' True only when no issue was found, in which case Reason is empty.
    ''' </summary>
    Public Property IsSuccess As Boolean
    Public Property Reason As String = ""
End Class

''' <summary>
''' Checks a Visualize Designer contract before the host acts on it: a supported response kind, a
''' current revision, operations for apply, readable XML for replace_dashboard_xml.
''' </summary>
Friend NotInheritable Class VisualizeDesignerContractValidator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs synchronously and returns a completed task, checking cancellation once at the start;
    ''' issues are collected rather than stopping at the first, so Reason lists all of them.
    ''' </summary>
    Public Shared Function ValidateAsync(contract As VisualizeDesignerAssistantContract, context As VisualizeDesignerValidationContext, cancellationToken As Threading.CancellationToken) As Task(Of VisualizeDesignerContractValidation)
        cancellationToken.ThrowIfCancellationRequested()
        Dim issues As New List(Of String)()
        ' Trimmed and lowercased, so " Apply " counts as apply; a null contract gives an empty
        ' kind.
        Dim kind = If(contract?.responseKind, "").Trim().ToLowerInvariant()
        If contract Is Nothing Then
            issues.Add("No contract was returned")
        ElseIf Not {"apply", "replace_dashboard_xml", "undo_last", "answer_only"}.Contains(kind) Then
            issues.Add($"responseKind `{contract.responseKind}` is not supported")
        Else
            Dim live As DashboardStateRevision = Nothing
            ' The registry's live revision wins over the planned one; when neither is known,
            ' current is empty and the revision check below is skipped.
            Dim current = If(VisualizeDesignerBridgitRegistry.TryGetStateRevision(context?.ChatId, live), live?.Revision, context?.PlannedRevision)
            ' answer_only changes nothing, so it is exempt. Comparison ignores case: expected "R7"
            ' against current "r7" passes.
            If kind <> "answer_only" AndAlso Not String.IsNullOrEmpty(current) AndAlso Not String.Equals(contract.expectedRevision, current, StringComparison.OrdinalIgnoreCase) Then
                issues.Add($"expectedRevision `{contract.expectedRevision}` is not the current revision `{current}`")
            End If
            If kind = "apply" AndAlso Not contract.HasOperations Then issues.Add("responseKind apply needs at least one operation")
            ' Applies to every kind that carries operations, answer_only included.
            If contract.HasOperations AndAlso contract.operations.Any(Function(op) op Is Nothing OrElse String.IsNullOrWhiteSpace(op.operation)) Then issues.Add("Every operation needs an operation name")
            If kind = "replace_dashboard_xml" Then
                Try
                    ' Throwing here sends a blank value through the same handler as malformed XML,
                    ' giving one message for both.
                    If String.IsNullOrWhiteSpace(contract.dashboardXml) Then Throw New Xml.XmlException("empty")
                    XDocument.Parse(contract.dashboardXml)
                Catch ex As Xml.XmlException
                    issues.Add("replace_dashboard_xml needs complete, readable dashboard XML")
                End Try
            End If
            ' Incomplete context is allowed when a snapshot exists; a null context skips this
            ' check.
            If kind <> "answer_only" AndAlso context IsNot Nothing AndAlso Not context.ContextComplete AndAlso Not context.HasContextSnapshot Then
                issues.Add("The change was planned without the dashboard context it needs")
            End If
        End If
        ' Issues are joined with ". ". For example, apply with a stale revision and no operations
        ' fails with both sentences in Reason.
        Return Task.FromResult(New VisualizeDesignerContractValidation With {.IsSuccess = issues.Count = 0, .Reason = String.Join(". ", issues)})
    End Function

End Class
