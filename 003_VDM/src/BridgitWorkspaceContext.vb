' Builds two prompt texts that pass context between Bridgit capabilities. The workspace summary
' lists the workspace id and its capabilities, writing "none" for a missing or empty list. When a
' last result observation exists, it appends that observation's summary capped at 40 columns. The
' handoff summary gives source, destination, request kind and the user's request text, and marks
' the handoff as supporting context beneath the latest user turn.
Partial Class BridgitWorkspaceContext

    Friend Function BuildSafeHandoffSummary() As String
        Dim lines As New List(Of String) From {
            "Bridgit shared workspace handoff:",
            "- This handoff contains capability and privacy-safe structural metadata only. It does not contain report cell values or viewer artifact contents.",
            $"- Workspace: {WorkspaceId}",
            $"- Available capability contexts: {If(Capabilities Is Nothing OrElse Capabilities.Count = 0, "none", String.Join(", ", Capabilities))}"
        }

        If LastResultObservation IsNot Nothing Then
            lines.Add(LastResultObservation.BuildPromptSummary(40))
        End If

        Return String.Join(vbCrLf, lines)
    End Function
End Class

Partial Class BridgitWorkspaceHandoff

    Friend Function BuildPromptSummary() As String
        Return String.Join(vbCrLf, {
            "Pending Bridgit workspace handoff:",
            "- This is a user-request handoff from another Bridgit capability. It contains no report rows, artifact excerpts, inspection output, or result cell values.",
            $"- Source capability: {SourceCapability}",
            $"- Requested destination: {TargetCapability}",
            $"- Request kind: {RequestKind}",
            "- Treat this as supporting context only. The latest user turn and the Intent Agent remain the source of truth for what to do next.",
            "- User-stated request: " & UserRequest
        })
    End Function
End Class
