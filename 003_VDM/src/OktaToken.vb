' Holds an access token with its expiry details, mapped from JSON field names, and reports whether
' the token can still be used.
Imports System.Text.Json.Nodes
Imports Newtonsoft.Json

Class OktaToken

    Public Property LoginMethod As String
    <JsonProperty("AccessToken")> Public Property AccessToken As String
    <JsonProperty("expires_in")> Public Property ExpiresIn As Integer
    Public Property ExpiresAt As DateTime
    Public Property Scope As String
    <JsonProperty("token_type")> Public Property TokenType As String
    Public Property MFA As Boolean

    Public ReadOnly Property IsValidAndNotExpiring As Boolean
        Get
            ' ExpiresAt is compared with UTC time and needs more than 30 seconds left, so a token
            ' expiring 20 seconds from now already counts as invalid.
            Return (Not String.IsNullOrEmpty(AccessToken)) AndAlso ExpiresAt > DateTime.UtcNow.AddSeconds(30)
        End Get
    End Property

End Class
