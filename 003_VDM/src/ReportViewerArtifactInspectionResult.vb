''' <summary>
''' Models the outcome of inspecting a report artifact to answer a question. A payload carries the
''' four answer fields. A per-attempt record adds the attempt number and code interpreter tracking.
''' A final result keeps the chosen answer, a retry reason and the list of attempts, and turns its
''' status and text into a sentence to be spoken.
''' </summary>
Friend NotInheritable Class ReportViewerArtifactInspectionPayload
    Public Property verificationStatus As String = ""
    Public Property answer As String = ""
    Public Property evidenceSources As New List(Of String)()
    Public Property missingEvidence As String = ""
End Class

Friend NotInheritable Class ReportViewerArtifactInspectionAttempt
    Public Property AttemptNumber As Integer
    Public Property VerificationStatus As String = ""
    Public Property Answer As String = ""
    Public Property EvidenceSources As New List(Of String)()
    Public Property MissingEvidence As String = ""
    Public Property CodeInterpreterRequested As Boolean
    Public Property CodeInterpreterUsed As Boolean
    Public Property CodeInterpreterStatus As String = ""
    Public Property CodeInterpreterContainerId As String = ""

    Public ReadOnly Property CodeInterpreterCompleted As Boolean
        Get
            ' Counts as completed when the interpreter was never requested. Otherwise it must have
            ' been used and report status "completed" in any letter case, so requested but unused
            ' gives False.
            Return Not CodeInterpreterRequested OrElse
                   (CodeInterpreterUsed AndAlso
                    String.Equals(CodeInterpreterStatus, "completed", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
End Class

Friend NotInheritable Class ReportViewerArtifactInspectionResult
    Public Property VerificationStatus As String = ""
    Public Property Answer As String = ""
    Public Property EvidenceSources As New List(Of String)()
    Public Property MissingEvidence As String = ""
    Public Property RetryReason As String = ""
    Public Property Attempts As New List(Of ReportViewerArtifactInspectionAttempt)()

    Public Function BuildVoiceText(contentLabel As String) As String
        ' A non-blank answer is spoken only for "verified" or "ambiguous" status. A verified
        ' result with a blank answer skips the next check and falls through to the fallback
        ' sentence.
        If String.Equals(VerificationStatus, "verified", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(VerificationStatus, "ambiguous", StringComparison.OrdinalIgnoreCase) Then
            If Not String.IsNullOrWhiteSpace(Answer) Then
                Return Answer.Trim()
            End If
        End If

        If String.Equals(VerificationStatus, "ambiguous", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(MissingEvidence) Then
            Return MissingEvidence.Trim()
        End If

        ' Only a Nothing label becomes "report". Example: status "failed", label Nothing and
        ' MissingEvidence " no totals " give "The requested detail could not be verified from the
        ' report. no totals".
        Dim value As String = "The requested detail could not be verified from the " & (If(contentLabel, "report")) & "."
        If Not String.IsNullOrWhiteSpace(MissingEvidence) Then
            value += " " & MissingEvidence.Trim()
        End If
        Return value
    End Function
End Class
