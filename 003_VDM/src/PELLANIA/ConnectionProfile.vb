' Holds login and connection settings as plain auto-properties with no logic of their own, so any
' checking of the values is left to the code that reads them.
Namespace PELLANIA
Public Class ConnectionProfile
    Public Property LoginServer As String = ""
    Public Property LoginDatabase As String = ""
    Public Property LoginUserName As String = ""
    Public Property LoginPassword As String = ""
    Public Property LoginTrustedConnection As Boolean
    Public Property LoginConnectionType As String = ""
    Public Property LoginDSN As String = ""
    Public Property LoginSelectProduct As String = ""
    Public Property LoginPrefixSchema As Boolean
    Public Property LoginQuickLogon As Boolean
    ''' <summary>
    ''' Unlike the Login string properties, View, DataServiceConnector and APIKey have no
    ''' initializer, so they start as Nothing rather than an empty string.
    ''' </summary>
    Public Property View As String
    Public Property VoVConnection As String = ""
    ''' <summary>
    ''' Starts as an empty list, so callers can add to it without creating one first.
    ''' </summary>
    Public Property Profiles As New List(Of String)
    Public Property TLSSSL As Boolean
    Public Property UseDataServiceConnector As Boolean
    Public Property DataServiceConnector As String
    Public Property APIKey As String
    Public Property Encrypted As Boolean
    Public Property TrustServerCertificate As Boolean
End Class
End Namespace
