Option Compare Text

Imports ModelContextProtocol

''' <summary>
''' The running VDM version and the changelog section of MCP help. The release history is what
''' this build records; a since_version narrows it to releases after that version.
''' </summary>
Friend NotInheritable Class VdmMcpReleaseNotes

    Private Sub New()
    End Sub

    ''' <summary>Dated numbered releases this build knows of, newest first (none are recorded in this build).</summary>
    Private Shared ReadOnly Releases As New List(Of (Version As Version, ReleasedOn As Date, Changes As String()))

    Friend Shared ReadOnly Property RunningVersion As Version
        Get
            Return If(GetType(VdmMcpReleaseNotes).Assembly.GetName().Version, New Version(0, 0, 0, 0))
        End Get
    End Property

    ''' <summary>
    ''' Releases newer than sinceVersion (a four-part version) up to the running version; without
    ''' sinceVersion, the latest recorded release date and the calendar day before it.
    ''' </summary>
    Friend Shared Function Describe(sinceVersion As String, running As Version) As Object
        Dim since As Version = Nothing
        If sinceVersion IsNot Nothing AndAlso (Not Version.TryParse(sinceVersion.Trim(), since) OrElse since.Revision < 0) Then
            Throw New McpException("since_version must be a four-part VDM version such as 2026.11.10.0.")
        End If
        Dim selected = Releases.Where(Function(item) item.Version <= running)
        If since IsNot Nothing Then
            selected = selected.Where(Function(item) item.Version > since)
        ElseIf Releases.Count > 0 Then
            Dim latest = Releases.Max(Function(item) item.ReleasedOn)
            selected = selected.Where(Function(item) item.ReleasedOn >= latest.AddDays(-1))
        End If
        Return New With {
            .running_version = running.ToString(),
            .since_version = If(since Is Nothing, Nothing, since.ToString()),
            .running_is_newer = since IsNot Nothing AndAlso running > since,
            .releases = selected.OrderByDescending(Function(item) item.Version).Select(Function(item) New With {
                .version = item.Version.ToString(), .released_on = item.ReleasedOn.ToString("yyyy-MM-dd"), .changes = item.Changes}).ToArray(),
            .pending_changes = Array.Empty(Of String)(),
            .history_recorded = Releases.Count > 0}
    End Function

End Class
