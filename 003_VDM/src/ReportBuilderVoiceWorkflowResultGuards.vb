''' <summary>
''' Decides from request revisions whether a workflow result matches the user's latest request. A
''' stored result is pending when the latest revision is newer than the result's, e.g. latest 5 and
''' result 4, and current otherwise. An in-flight result counts only when the flag is set, its
''' revision is positive and equal to the latest, and it has no start time or started at most ten
''' minutes ago.
''' </summary>
Public Module ReportBuilderVoiceWorkflowResultGuards

    Public Function HasPendingCurrentResult(hasStoredResult As Boolean,
                                            latestUserRequestRevision As Long,
                                            resultUserRequestRevision As Long) As Boolean
        Return hasStoredResult AndAlso latestUserRequestRevision > resultUserRequestRevision
    End Function

    Public Function HasInFlightCurrentResult(workflowResultInFlight As Boolean,
                                             inFlightUserRequestRevision As Long,
                                             latestUserRequestRevision As Long,
                                             inFlightStartedAtUtc As DateTime?) As Boolean
        If Not workflowResultInFlight Then Return False
        If inFlightUserRequestRevision <= 0 OrElse inFlightUserRequestRevision <> latestUserRequestRevision Then Return False
        If inFlightStartedAtUtc.HasValue AndAlso DateTime.UtcNow.Subtract(inFlightStartedAtUtc.Value).TotalMinutes > 10 Then
            Return False
        End If
        Return True
    End Function

    Public Function HasCurrentResult(hasStoredResult As Boolean,
                                     latestUserRequestRevision As Long,
                                     resultUserRequestRevision As Long) As Boolean
        Return hasStoredResult AndAlso Not HasPendingCurrentResult(hasStoredResult, latestUserRequestRevision, resultUserRequestRevision)
    End Function

End Module
