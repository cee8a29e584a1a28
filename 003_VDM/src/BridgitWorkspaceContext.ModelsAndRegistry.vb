' Keeps a process-wide registry of workspace contexts keyed by a workspace id, plus at most one
' pending user-request handoff per workspace. ResolveWorkspaceId derives a repeatable id from the
' connection and report names, or from a fallback. RegisterCapability creates or merges the
' context stored under that id, and TryGet reads it back. PublishUserRequestHandoff stores a
' handoff aimed at "query_builder" and replaces any earlier one for that workspace.
' TryPeekPendingHandoff reads the handoff and drops it once it is older than four hours, and
' ConsumePendingHandoff removes it only when the caller supplies the matching handoff id.
Partial Public Class BridgitWorkspaceContext
    Public Property WorkspaceId As String = ""
    Public Property ConnectionName As String = ""
    Public Property ReportName As String = ""
    ''' <summary>
    ''' Changed only under a lock on the owning context; AddCapability keeps entries trimmed and
    ''' free of case-insensitive duplicates.
    ''' </summary>
    Public Property Capabilities As New List(Of String)
    Public Property LastResultObservation As BridgitResultObservation
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow

    Public Function HasCapability(capability As String) As Boolean
        SyncLock Me
            ' Takes the same lock as the merge in RegisterCapability, so the list is not read
            ' while another thread is adding to it.
            Return Capabilities.Any(Function(item) String.Equals(item, capability, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function
End Class

Partial Public Class BridgitWorkspaceHandoff
    Public Property HandoffId As String = ""
    Public Property WorkspaceId As String = ""
    Public Property SourceCapability As String = ""
    Public Property TargetCapability As String = ""
    Public Property RequestKind As String = ""
    Public Property UserRequest As String = ""
    ''' <summary>
    ''' PublishUserRequestHandoff sets this to False.
    ''' </summary>
    Public Property ContainsArtifactData As Boolean = False
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
End Class

Friend Module BridgitWorkspaceContextRegistry
    ''' <summary>
    ''' Keys are compared case-insensitively, so workspace ids that differ only in letter case share
    ''' one context.
    ''' </summary>
    Private ReadOnly Workspaces As New Concurrent.ConcurrentDictionary(Of String, BridgitWorkspaceContext)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keyed by workspace id, so each workspace holds at most one pending handoff at a time.
    ''' </summary>
    Private ReadOnly PendingHandoffs As New Concurrent.ConcurrentDictionary(Of String, BridgitWorkspaceHandoff)(StringComparer.OrdinalIgnoreCase)

    Friend Function ResolveWorkspaceId(connectionName As String, reportName As String, Optional fallbackIdentity As String = "") As String
        ' The Chr(0) separator keeps ("AB","C") distinct from ("A","BC"), and trimming plus
        ' upper-casing makes " Sales ","q1" and "SALES","Q1" both yield "SALES" & Chr(0) & "Q1".
        Dim identity = String.Join(Chr(0), _
            (If(connectionName, "")).Trim().ToUpperInvariant(), _
            (If(reportName, "")).Trim().ToUpperInvariant())
        ' When both names are blank the joined text is only the separator, which is not
        ' whitespace, so the separator is stripped before the blank test.
        If String.IsNullOrWhiteSpace(identity.Replace(Chr(0), "")) Then identity = (If(fallbackIdentity, "")).Trim().ToUpperInvariant()

        ' With no usable identity the id is random, so repeated calls return different ids and
        ' nothing can be found again by name.
        If String.IsNullOrWhiteSpace(identity) Then Return "workspace:" & Guid.NewGuid().ToString("N")
        Dim hash = Net48.ToHexString(Net48.HashData(System.Text.Encoding.UTF8.GetBytes(identity))).ToLowerInvariant()
        Return "workspace:" & hash.Substring(0, 24)
    End Function

    Friend Sub RegisterCapability(workspaceId As String, connectionName As String, reportName As String, capability As String, Optional observation As BridgitResultObservation = Nothing)
        Dim resolvedWorkspaceId = (If(workspaceId, "")).Trim()
        If String.IsNullOrWhiteSpace(resolvedWorkspaceId) Then Return

        ' The update path mutates the existing context in place under its lock instead of building
        ' a replacement, so references already handed out by TryGet see the merge.
        Workspaces.AddOrUpdate(
            resolvedWorkspaceId,
            Function(unused) CreateWorkspace(resolvedWorkspaceId, connectionName, reportName, capability, observation),
            Function(unused, existing)
                SyncLock existing
                    ' The names are filled only while empty, so the first non-blank registration
                    ' wins and later different names are ignored.
                    If String.IsNullOrWhiteSpace(existing.ConnectionName) Then existing.ConnectionName = (If(connectionName, "")).Trim()
                    If String.IsNullOrWhiteSpace(existing.ReportName) Then existing.ReportName = (If(reportName, "")).Trim()
                    AddCapability(existing.Capabilities, capability)
                    ' Passing Nothing keeps the previous observation rather than clearing it.
                    If observation IsNot Nothing Then existing.LastResultObservation = observation
                    existing.UpdatedAtUtc = DateTime.UtcNow
                    Return existing
                End SyncLock
            End Function)
    End Sub

    Friend Function TryGet(workspaceId As String, ByRef context As BridgitWorkspaceContext) As Boolean
        context = Nothing
        Dim resolvedWorkspaceId = (If(workspaceId, "")).Trim()
        Return Not String.IsNullOrWhiteSpace(resolvedWorkspaceId) AndAlso Workspaces.TryGetValue(resolvedWorkspaceId, context)
    End Function

    Friend Function PublishUserRequestHandoff(workspaceId As String, sourceCapability As String, requestKind As String, userRequest As String) As BridgitWorkspaceHandoff
        Dim resolvedWorkspaceId = (If(workspaceId, "")).Trim()
        ' The request is trimmed and capped at 2000 characters; if it is blank after trimming,
        ' Nothing is returned and nothing is stored.
        Dim requestText = LimitText(userRequest, 2000)
        If String.IsNullOrWhiteSpace(resolvedWorkspaceId) OrElse String.IsNullOrWhiteSpace(requestText) Then Return Nothing

        Dim handoff As New BridgitWorkspaceHandoff With _
        {
            .HandoffId = Guid.NewGuid().ToString("N"),
            .WorkspaceId = resolvedWorkspaceId,
            .SourceCapability = LimitText(sourceCapability, 80),
            .TargetCapability = "query_builder",
            .RequestKind = LimitText(requestKind, 80),
            .UserRequest = requestText,
            .ContainsArtifactData = False,
            .CreatedAtUtc = DateTime.UtcNow
        }
        ' This overwrites any earlier pending handoff for the workspace, so that handoff's id can
        ' no longer be consumed.
        PendingHandoffs(resolvedWorkspaceId) = handoff
        Return handoff
    End Function

    Friend Function TryPeekPendingHandoff(workspaceId As String, ByRef handoff As BridgitWorkspaceHandoff) As Boolean
        handoff = Nothing
        Dim resolvedWorkspaceId = (If(workspaceId, "")).Trim()
        If String.IsNullOrWhiteSpace(resolvedWorkspaceId) OrElse Not PendingHandoffs.TryGetValue(resolvedWorkspaceId, handoff) Then Return False
        ' Expiry is checked only here, lazily: a handoff created more than four hours ago is
        ' removed on the first peek after that.
        If handoff Is Nothing OrElse handoff.CreatedAtUtc < DateTime.UtcNow.AddHours(-4) Then
            ' The pair form of TryRemove removes the entry only while the key still maps to this
            ' handoff, so a newer handoff published meanwhile survives.
            PendingHandoffs.TryRemove(New KeyValuePair(Of String, BridgitWorkspaceHandoff)(resolvedWorkspaceId, handoff))
            handoff = Nothing
            Return False
        End If

        Return True
    End Function

    Friend Function ConsumePendingHandoff(workspaceId As String, handoffId As String) As Boolean
        Dim handoff As BridgitWorkspaceHandoff = Nothing
        If Not TryPeekPendingHandoff(workspaceId, handoff) OrElse handoff Is Nothing Then Return False
        ' Ids are compared ordinally, so case matters, after the caller's id is trimmed.
        If Not String.Equals(handoff.HandoffId, (If(handoffId, "")).Trim(), StringComparison.Ordinal) Then Return False

        ' This returns False if another caller consumed or replaced the handoff between the peek
        ' and this removal.
        Return PendingHandoffs.TryRemove(New KeyValuePair(Of String, BridgitWorkspaceHandoff)(handoff.WorkspaceId, handoff))
    End Function

    Private Function CreateWorkspace(workspaceId As String, connectionName As String, reportName As String, capability As String, observation As BridgitResultObservation) As BridgitWorkspaceContext
        Dim context As New BridgitWorkspaceContext With {.WorkspaceId = workspaceId}
        context.ConnectionName = (If(connectionName, "")).Trim()
        context.ReportName = (If(reportName, "")).Trim()
        context.LastResultObservation = observation
        AddCapability(context.Capabilities, capability)
        Return context
    End Function

    ''' <summary>
    ''' The capability is trimmed, and blank values or ones already present in any letter case are
    ''' skipped, so the first spelling is kept.
    ''' </summary>
    Private Sub AddCapability(capabilities As IList(Of String), capability As String)
        Dim resolvedCapability = (If(capability, "")).Trim()
        If Not String.IsNullOrWhiteSpace(resolvedCapability) AndAlso capabilities IsNot Nothing AndAlso Not capabilities.Any(Function(item) String.Equals(item, resolvedCapability, StringComparison.OrdinalIgnoreCase)) Then
            capabilities.Add(resolvedCapability)
        End If
    End Sub

    Private Function LimitText(value As String, maxLength As Integer) As String
        Dim text = (If(value, "")).Trim()
        ' A maxLength of zero or less means no cap. For example, "abc def" with a limit of 4
        ' becomes "abc " and then "abc".
        If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
        Return text.Substring(0, maxLength).TrimEnd()
    End Function
End Module
