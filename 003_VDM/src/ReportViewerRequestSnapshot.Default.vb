Partial Friend NotInheritable Class ReportViewerRequestSnapshot

    ''' <summary>What the request mainly asks for; an answer unless the capture says otherwise.</summary>
    Friend Property DominantAction As ReportViewerRequestAction = ReportViewerRequestAction.Answer

    ''' <summary>A snapshot of an empty viewer context that nothing supersedes.</summary>
    Friend Shared Function CreateDefault() As ReportViewerRequestSnapshot
        Return New ReportViewerRequestSnapshot(New ReportViewerVoiceContext(), System.Threading.CancellationToken.None)
    End Function

End Class
