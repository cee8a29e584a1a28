' Detects an optional marker at the start of query text and turns it into a connection choice.
' Parse strips a leading {TYPE: name} block whose type is CONNECTIONPROFILE, CONPRO or CONNECTION,
' and records the profile name. ResolveConnection is called afterwards with that result. It
' returns the caller's default when no marker was found; otherwise it gets the named connection
' from GlobalVars.AppConnections, adding, opening or reopening it as needed. The shared
' SelectedConnection is restored before it returns or throws.
Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Parses and resolves opt-in query connection profile markers.
''' </summary>
Friend NotInheritable Class QueryConnectionMarkerResolver

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: "  {ConPro: Sales} SELECT 1" gives profile "Sales" and query "SELECT 1", since the
    ''' match includes leading and trailing whitespace. Text with no colon, an unknown type or no
    ''' leading brace block comes back unchanged with HasConnectionProfile False. A null query
    ''' becomes "".
    ''' </summary>
    Friend Shared Function Parse(query As String) As QueryConnectionMarkerInfo

        Dim info As New QueryConnectionMarkerInfo With {
            .Query = If(query, ""),
            .HasConnectionProfile = False,
            .ConnectionProfile = ""
        }

        ' The character class forbids braces, so nested braces do not match and only one brace
        ' block at the very start is examined.
        Dim match = Regex.Match(info.Query, "^\s*\{(?<marker>[^{}]+)\}\s*", RegexOptions.CultureInvariant)
        If Not match.Success Then Return info

        Dim marker = match.Groups("marker").Value.Trim()
        Dim colonIndex = marker.IndexOf(":"c)
        If colonIndex < 0 Then Return info

        Dim markerType = marker.Substring(0, colonIndex).Trim().ToUpperInvariant()
        If markerType = "CONNECTIONPROFILE" OrElse markerType = "CONPRO" OrElse markerType = "CONNECTION" Then
            info.HasConnectionProfile = True
            info.ConnectionProfile = marker.Substring(colonIndex + 1).Trim()
            info.Query = info.Query.Substring(match.Length)
        End If

        Return info

    End Function

    ''' <summary>
    ''' contextLabel only prefixes error messages; a blank label becomes "Query".
    ''' </summary>
    Friend Shared Function ResolveConnection(defaultConnection As ConnectionSchema, markerInfo As QueryConnectionMarkerInfo, contextLabel As String) As ConnectionSchema

        If Not markerInfo.HasConnectionProfile Then Return defaultConnection

        Dim profileName = If(markerInfo.ConnectionProfile, "").Trim()
        Dim label = If(String.IsNullOrWhiteSpace(contextLabel), "Query", contextLabel.Trim())

        If String.IsNullOrWhiteSpace(profileName) Then Throw New InvalidOperationException(label & " has an empty connection profile marker.")

        ' Saved so the Finally can put it back whatever the calls below do, including when one of
        ' them throws.
        Dim originalConnection = GlobalVars.AppConnections.SelectedConnection

        Try
            ' There are three cases. If no connection is registered under the name, the profile
            ' must exist; it is then added and opened. If one is registered but closed, it is
            ' reopened. Otherwise the open connection is used as it is.
            If Not GlobalVars.AppConnections.Exists(profileName) Then
                If Not GlobalVars.AppConnections.ProfileExists(profileName) Then Throw New InvalidOperationException(label & " references a connection profile that does not exist: " & profileName)
                GlobalVars.AppConnections.AddConnection(profileName)
                If Not GlobalVars.AppConnections.OpenConnection(profileName) Then Throw New InvalidOperationException(label & " could not open connection profile: " & profileName)
            ElseIf GlobalVars.AppConnections.Closed(profileName) Then
                ' AndAlso short-circuits, so OpenConnection is tried only when ReOpenConnection
                ' returns False.
                If Not GlobalVars.AppConnections.ReOpenConnection(profileName) AndAlso Not GlobalVars.AppConnections.OpenConnection(profileName) Then
                    Throw New InvalidOperationException(label & " could not reopen connection profile: " & profileName)
                End If
            End If

            Dim connection = GlobalVars.AppConnections.ReturnConnection(profileName)
            If connection Is Nothing Then Throw New InvalidOperationException(label & " could not resolve connection profile: " & profileName)

            Return connection
        Finally
            GlobalVars.AppConnections.SelectedConnection = originalConnection
        End Try

    End Function

End Class
