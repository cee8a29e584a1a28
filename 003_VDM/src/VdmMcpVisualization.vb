' Parses, checks and renders the text of a multi-query view, where segments are separated by ";;",
' may start with a {ConnectionProfile:name} marker and may end with "MQN_As name". Parse splits
' that text into VdmMcpViewQuery items and then runs Validate. Render runs Validate again and
' joins the items back into the same format, so text it produces can be parsed back into the same
' queries. VdmMcpVisualizeRequest only carries the inputs of a visualize call. Option Compare Text
' makes the <> comparisons below case-insensitive.
Option Compare Text

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpViewQuery

    Public Property ConnectionId As String
    Public Property Sql As String
    Public Property MqName As String

    Friend Shared Function Parse(connectionId As String, sql As String,
                                 Optional mqName As String = Nothing) As List(Of VdmMcpViewQuery)
        VdmMcpQueryViewStore.ValidateSql(sql)
        ' Trailing blank segments are dropped while more than one remains, so "a;;b;;" yields two
        ' queries, but blank text still yields one segment.
        Dim segments = sql.Split(";;", StringSplitOptions.None).ToList()
        While segments.Count > 1 AndAlso String.IsNullOrWhiteSpace(segments.Last())
            segments.RemoveAt(segments.Count - 1)
        End While
        ' A single mq_name cannot be assigned to several segments, so it is allowed only when one
        ' segment remains.
        If segments.Count > 1 AndAlso Not String.IsNullOrWhiteSpace(mqName) Then
            Throw New McpException(
                "mq_name applies to one query. Use MQN_As in each native segment or set_query_name on a draft.")
        End If
        Dim queries As New List(Of VdmMcpViewQuery)
        For Each segment In segments
            Dim text = segment.Trim()
            Dim activeConnection = connectionId
            ' The marker is matched only at the start of a segment. For example, "{ConPro: Sales}
            ' SELECT 1" gives connection "Sales" and SQL "SELECT 1". Segments without a marker
            ' keep the view's connectionId.
            Dim marker = Regex.Match(text,
                "^\s*\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:(?<profile>[^{}]*)\}\s*",
                RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If marker.Success Then
                activeConnection = marker.Groups("profile").Value.Trim()
                text = text.Substring(marker.Length)
            End If
            Dim activeMqName = mqName
            ' The search is ordinal and case-sensitive, and everything after the first MQN_As is
            ' the name. For example, "SELECT 1 MQN_As Totals" gives SQL "SELECT 1" and name
            ' "Totals".
            Dim delimiter = text.IndexOf("MQN_As", StringComparison.Ordinal)
            If delimiter >= 0 Then
                If Not String.IsNullOrWhiteSpace(activeMqName) Then
                    Throw New McpException(
                        "Supply mq_name or MQN_As, not both.")
                End If
                activeMqName = text.Substring(delimiter + "MQN_As".Length).Trim()
                If String.IsNullOrWhiteSpace(activeMqName) Then
                    Throw New McpException("MQN_As requires a result name.")
                End If
                text = text.Substring(0, delimiter).TrimEnd()
            End If
            queries.Add(New VdmMcpViewQuery With {
                .ConnectionId = activeConnection,
                .Sql = text,
                .MqName = activeMqName
            })
        Next
        ' Validation uses the caller's connectionId, so a single segment whose marker names
        ' another profile is rejected.
        Validate(connectionId, queries)
        Return queries
    End Function

    Friend Shared Sub Validate(connectionId As String, queries As IReadOnlyList(Of VdmMcpViewQuery))
        If queries Is Nothing OrElse queries.Count = 0 OrElse queries.Count > 100 Then
            Throw New McpException("A view must contain between 1 and 100 queries.")
        End If

        ' Names are compared ignoring case, so "Totals" and "totals" collide.
        Dim resultNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For index = 0 To queries.Count - 1
            Dim query = queries(index)
            If query Is Nothing Then
                Throw New McpException("A view cannot contain an empty query.")
            End If
            VdmMcpQueryViewStore.ValidateSql(query.Sql)
            ' The SQL must not contain the reserved delimiters, because Render would emit them and
            ' they would split or rename the query when parsed again.
            If query.Sql.Contains(";;", StringComparison.Ordinal) OrElse
               query.Sql.Contains("MQN_As", StringComparison.Ordinal) Then
                Throw New McpException(
                    "Use separate queries and mq_name for VDM's reserved ;; and MQN_As delimiters.")
            End If
            ' The profile name is written inside a {...} marker on its own line. Braces, line
            ' breaks, surrounding spaces or delimiters in it would change how Parse reads it back.
            If String.IsNullOrWhiteSpace(query.ConnectionId) OrElse
               query.ConnectionId <> query.ConnectionId.Trim() OrElse
               query.ConnectionId.IndexOfAny({"}"c, "{"c, ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse
               query.ConnectionId.Contains(";;", StringComparison.Ordinal) OrElse
               query.ConnectionId.Contains("MQN_As", StringComparison.Ordinal) Then
                Throw New McpException(
                    "Profile name cannot be represented in a VDM connection marker.")
            End If
            ' Render writes no marker for a single query, so that query's profile must equal the
            ' view's connection.
            If queries.Count = 1 AndAlso
               Not String.Equals(connectionId, query.ConnectionId, StringComparison.OrdinalIgnoreCase) Then
                Throw New McpException(
                    "A single query must use the view's connection_id.")
            End If
            Dim mqName = query.MqName
            ' Nothing means the default ResultsN name is used. An explicit name must survive being
            ' written after "MQN_As" on one line.
            If mqName IsNot Nothing AndAlso
               (String.IsNullOrWhiteSpace(mqName) OrElse mqName <> mqName.Trim() OrElse
                mqName.Length > 120 OrElse
                mqName.IndexOfAny({ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse
                mqName.Contains(";;", StringComparison.Ordinal) OrElse
                mqName.Contains("MQN_As", StringComparison.Ordinal) OrElse
                mqName.Contains("--", StringComparison.Ordinal) OrElse
                mqName.Contains("//", StringComparison.Ordinal)) Then
                Throw New McpException(
                    "mq_name must be 1-120 characters without newlines or VDM query/comment delimiters. Omit it for ResultsN.")
            End If
            ' Unnamed queries take a 1-based default name. An explicit "Results2" on the first
            ' query therefore clashes with an unnamed second query.
            If Not resultNames.Add(If(mqName, "Results" & (index + 1).ToString())) Then
                Throw New McpException(
                    "Query result names must be unique, including default ResultsN names.")
            End If
        Next
    End Sub

    Friend Shared Function Render(connectionId As String,
                                  queries As IReadOnlyList(Of VdmMcpViewQuery)) As String
        Validate(connectionId, queries)
        ' A single query is returned as bare SQL, with no marker or MQN_As line.
        If queries.Count = 1 Then Return VdmMcpQueryViewStore.ValidateSql(queries(0).Sql)
        ' Each segment becomes a marker line, then the SQL, then an optional "MQN_As name" line.
        ' Segments are joined by ";;" on its own line.
        Dim segments = queries.Select(
            Function(query) "{ConnectionProfile:" & query.ConnectionId & "}" & Environment.NewLine &
                query.Sql &
                If(query.MqName Is Nothing, "", Environment.NewLine & "MQN_As " & query.MqName))
        Return VdmMcpQueryViewStore.ValidateSql(
            String.Join(Environment.NewLine & ";;" & Environment.NewLine, segments))
    End Function

End Class

''' <summary>
''' Default limits are 100 rows and 30 seconds when the caller sets neither.
''' </summary>
Friend NotInheritable Class VdmMcpVisualizeRequest
    Friend Property ConnectionId As String
    Friend Property ViewId As String
    Friend Property DashboardId As String
    Friend Property ExpectedRevision As String
    Friend Property GuidanceRevision As String
    Friend Property DashboardXml As String
    Friend Property ViewName As String
    Friend Property ReviewNotes As String
    Friend Property CapabilityIds As String()
    Friend Property ParameterValues As Dictionary(Of String, JsonElement)
    Friend Property MaxRows As Integer = 100
    Friend Property TimeoutSeconds As Integer = 30
End Class
