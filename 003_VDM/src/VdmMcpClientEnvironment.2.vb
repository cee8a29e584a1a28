''' <summary>
''' Compares client-side URL and API key values, fetched through the reader delegate, against the
''' server address for a port and the stored key hash. It produces display statuses and a readiness
''' flag.
''' </summary>
Friend NotInheritable Class VdmMcpClientEnvironment
    Friend Property UrlStatus As String
    Friend Property KeyStatus As String
    Friend Property IsReady As Boolean

    'Reports only whether the expected URL and API key values are set.
    Friend Shared Function Read(settings As VdmMcpSettings, port As Integer, reader As Func(Of String, String)) As VdmMcpClientEnvironment
        Dim urlValue As String = reader("VDM_MCP_URL")
        Dim keyValue As String = reader("VDM_MCP_API_KEY")
        ' Prefers the stored hash and otherwise hashes the plain token. With neither, expectedHash
        ' is Nothing and the key can never match.
        Dim expectedHash As String = If(settings.ApiKeyHash, If(settings.Token Is Nothing, Nothing, VdmMcpSettings.HashToken(settings.Token)))
        ' The URL must equal the generated address exactly, using ordinal, case-sensitive
        ' comparison.
        Dim urlMatches As Boolean = String.Equals(urlValue, VdmMcpSettingsStore.Address(port), StringComparison.Ordinal)
        Dim keyMatches As Boolean = expectedHash IsNot Nothing AndAlso VdmMcpSettings.MatchesToken(keyValue, expectedHash)
        ' Blank values report Not set before matching is considered, and IsReady needs both values
        ' to match.
        Return New VdmMcpClientEnvironment With {
            .UrlStatus = If(String.IsNullOrWhiteSpace(urlValue), "Not set", If(urlMatches, "Set", "Does not match")),
            .KeyStatus = If(String.IsNullOrWhiteSpace(keyValue), "Not set", If(keyMatches, "Set", "Does not match")),
            .IsReady = urlMatches AndAlso keyMatches
        }
    End Function
End Class
