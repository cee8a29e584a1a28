''' <summary>
''' Compares the MCP URL and API key, as seen through a caller-supplied reader, with the saved
''' settings, and reports a status for each plus an overall readiness flag.
''' </summary>
Friend NotInheritable Class VdmMcpClientEnvironment
    Friend Property UrlStatus As String
    Friend Property KeyStatus As String
    Friend Property IsReady As Boolean

    Friend Shared Function Read(settings As VdmMcpSettings, port As Integer, reader As Func(Of String, String)) As VdmMcpClientEnvironment
        Dim address = reader("VDM_MCP_URL")
        Dim key = reader("VDM_MCP_API_KEY")
        ' Prefers the stored key hash and otherwise hashes a saved plaintext token. With neither,
        ' hash is Nothing, so KeyStatus can only be Not set or Does not match, and IsReady is
        ' false.
        Dim hash = If(settings.ApiKeyHash, If(settings.Token Is Nothing, Nothing, VdmMcpSettings.HashToken(settings.Token)))
        Dim addressMatches = String.Equals(address, VdmMcpSettingsStore.Address(port), StringComparison.Ordinal)
        Dim keyMatches = hash IsNot Nothing AndAlso VdmMcpSettings.MatchesToken(key, hash)
        Return New VdmMcpClientEnvironment With {
            .UrlStatus = If(String.IsNullOrWhiteSpace(address), "Not set", If(addressMatches, "Set", "Does not match")),
            .KeyStatus = If(String.IsNullOrWhiteSpace(key), "Not set", If(keyMatches, "Set", "Does not match")),
            .IsReady = addressMatches AndAlso keyMatches}
    End Function
End Class
