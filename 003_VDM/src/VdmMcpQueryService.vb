' Turns VDM view text into a list of per-query records, checks the list, and turns it back into
' text. Parse splits the text on ";;". For each segment it takes an optional leading
' connection-profile marker, an {MDSQuery} marker through AdvancedQueryMdsMarker.TryStrip, and a
' trailing MQN_As result name, then calls Validate on the whole list. Render calls Validate again
' and rebuilds the same marker and delimiter layout, so the text it writes can be parsed back.
' VdmMcpVisualizeRequest only carries the inputs for a visualize call. Option Compare Text makes
' the plain `<>` string comparisons below case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports ModelContextProtocol


Friend NotInheritable Class VdmMcpViewQuery

    Public Property ConnectionId As String
    Public Property Sql As String
    Public Property MqName As String
    Public Property IsMdsQuery As Boolean

    ''' <summary>
    ''' Builds a new record with the same field values. Passing Nothing, or omitting sql, keeps the
    ''' current SQL.
    ''' </summary>
    Friend Function Copy(Optional sql As String = Nothing) As VdmMcpViewQuery

        Return New VdmMcpViewQuery With { .ConnectionId = Me.ConnectionId, .Sql = If(sql, Me.Sql), .MqName = Me.MqName, .IsMdsQuery = Me.IsMdsQuery }

    End Function

    ''' <summary>
    ''' A Nothing list, or one holding only Nothing items, gives False.
    ''' </summary>
    Friend Shared Function HasMdsQuery(queries As IEnumerable(Of VdmMcpViewQuery)) As Boolean
        Return queries IsNot Nothing AndAlso queries.Any(Function(query) query IsNot Nothing AndAlso query.IsMdsQuery)
    End Function

    Friend Shared Function Parse(connectionId As String,
                                 sql As String,
                                 Optional mqName As String = Nothing,
                                 Optional fragment As Boolean = False) As List(Of VdmMcpViewQuery)

        VdmMcpQueryViewStore.ValidateSql(sql)

        ' "a;;b;;" splits into "a", "b" and "". The loop below drops trailing blank parts but
        ' always keeps at least one, so an empty input still yields one segment.
        Dim sqlList As List(Of String) = sql.Split({";;"}, StringSplitOptions.None).ToList

        While sqlList.Count > 1 AndAlso String.IsNullOrWhiteSpace(sqlList.Last)
            sqlList.RemoveAt(sqlList.Count - 1)
        End While

        ' An mq_name given for the whole call can name only a single query.
        If (sqlList.Count > 1) AndAlso (Not String.IsNullOrWhiteSpace(mqName)) Then Throw New McpException("mq_name applies to one query. Use MQN_As in each native segment or set_query_name on a draft.")

        Dim result As New List(Of VdmMcpViewQuery)

        For Each rawSegment In sqlList

            Dim segment As String = rawSegment.Trim
            ' Each segment uses the view's connection id unless a marker of its own replaces it.
            Dim currentQueryId As String = connectionId

            Dim profileMarker = LeadingProfileMarker.Match(segment)
            If profileMarker.Success Then
                currentQueryId = profileMarker.Groups("profile").Value.Trim
                segment = segment.Substring(profileMarker.Length)
            End If

            Dim querySql As String = Nothing

            ' The MDS marker is checked after any profile marker has been removed. A profile
            ' marker before it, or one right after it, is rejected on the next line.
            Dim hasMdsMarker As Boolean = AdvancedQueryMdsMarker.TryStrip(segment, querySql)
            If hasMdsMarker Then

                If profileMarker.Success OrElse LeadingProfileMarker.IsMatch(querySql) Then Throw New McpException("The {MDSQuery} query always runs on VDM's MDS SQL Database. Remove its connection profile marker.")

                ' An MDS query always reverts to the view's connection id.
                currentQueryId = connectionId
                segment = querySql

            End If

            Dim currentQueryName As String = mqName
            ' The search is ordinal and case-sensitive, and the first match wins. For "select 1
            ' MQN_As Totals" the SQL becomes "select 1" and the name becomes "Totals".
            Dim queryNameMarker = segment.IndexOf("MQN_As", StringComparison.Ordinal)

            If queryNameMarker >= 0 Then
                If Not String.IsNullOrWhiteSpace(currentQueryName) Then Throw New McpException("Supply mq_name or MQN_As, not both.")

                currentQueryName = segment.Substring(queryNameMarker + "MQN_As".Length).Trim
                If String.IsNullOrWhiteSpace(currentQueryName) Then Throw New McpException("MQN_As requires a result name.")

                segment = segment.Substring(0, queryNameMarker).TrimEnd
            End If

            ' This runs after the name is removed, so "{MDSQuery} MQN_As X" with no SQL fails
            ' here.
            If hasMdsMarker AndAlso String.IsNullOrWhiteSpace(segment) Then Throw New McpException("The {MDSQuery} query has no SQL after the marker.")


            result.Add(New VdmMcpViewQuery With {.ConnectionId = currentQueryId, .Sql = segment, .MqName = currentQueryName, .IsMdsQuery = hasMdsMarker})

        Next

        ' Checks the whole list against the view's connection id. The fragment flag skips the MDS
        ' source-name checks.
        Validate(connectionId, result, fragment)

        Return result

    End Function

    ''' <summary>
    ''' Anchored at the start and case-insensitive, and it accepts three keyword spellings. The
    ''' profile is everything up to the closing brace with no braces inside, and the whitespace that
    ''' follows is consumed as well.
    ''' </summary>
    Private Shared ReadOnly LeadingProfileMarker As New Regex("^\s*\{\s*(?:ConnectionProfile|ConPro|Connection)\s*:(?<profile>[^{}]*)\}\s*", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)

    Friend Shared Sub Validate(connectionId As String, queries As IReadOnlyList(Of VdmMcpViewQuery), Optional fragment As Boolean = False)

        ' Lists that are Nothing, empty or longer than 100 queries are rejected.
        If queries Is Nothing OrElse queries.Count = 0 OrElse queries.Count > 100 Then Throw New McpException("A view must contain between 1 and 100 queries.")

        ' Names are compared case-insensitively, and default names use the 1-based position. So a
        ' first query named "results2" clashes with an unnamed second query.
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim mdsQueryCount As Integer = 0

        For i As Integer = 0 To queries.Count - 1

            Dim query = queries(i)
            If query Is Nothing Then Throw New McpException("A view cannot contain an empty query.")

            VdmMcpQueryViewStore.ValidateSql(query.Sql)

            ' These delimiters would split or rename the query when the rendered text is parsed
            ' again.
            If query.Sql.Contains(";;", StringComparison.Ordinal) OrElse query.Sql.Contains("MQN_As", StringComparison.Ordinal) Then Throw New McpException("Use separate queries and mq_name for VDM's reserved ;; and MQN_As delimiters.")

            ' The id must fit inside "{ConnectionProfile:...}" and come back unchanged. Parse
            ' trims the profile, so surrounding whitespace would be lost, and braces would break
            ' the marker pattern.
            If String.IsNullOrWhiteSpace(query.ConnectionId) OrElse query.ConnectionId <> query.ConnectionId.Trim OrElse query.ConnectionId.IndexOfAny({"}"c, "{"c, ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse query.ConnectionId.Contains(";;", StringComparison.Ordinal) OrElse query.ConnectionId.Contains("MQN_As", StringComparison.Ordinal) Then Throw New McpException("Profile name cannot be represented in a VDM connection marker.")

            ' Render writes a single query without any marker, so it can only run on the view's
            ' own connection.
            If queries.Count = 1 AndAlso Not String.Equals(connectionId, query.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("A single query must use the view's connection_id.")

            Dim name = query.MqName
            If name IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(name) OrElse name <> name.Trim OrElse name.Length > 120 OrElse name.IndexOfAny({ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse name.Contains(";;", StringComparison.Ordinal) OrElse name.Contains("MQN_As", StringComparison.Ordinal) OrElse name.Contains("--", StringComparison.Ordinal) OrElse name.Contains("//", StringComparison.Ordinal)) Then Throw New McpException("mq_name must be 1-120 characters without newlines or VDM query/comment delimiters. Omit it for ResultsN.")
            If Not names.Add(If(name, $"Results{i + 1}")) Then Throw New McpException("Query result names must be unique, including default ResultsN names.")

            Dim strippedSql As String = Nothing
            ' An MDS marker must come from the IsMdsQuery flag, not from text that is still inside
            ' the SQL.
            If AdvancedQueryMdsMarker.TryStrip(query.Sql, strippedSql) Then Throw New McpException($"Query {i + 1} starts with {{MDSQuery}} inside its SQL. Supply the MDS query as its own segment that starts with {{MDSQuery}}.")

            If query.IsMdsQuery Then

                mdsQueryCount += 1

                If Not String.Equals(connectionId, query.ConnectionId, StringComparison.OrdinalIgnoreCase) Then Throw New McpException("The {MDSQuery} query belongs to the view's connection_id; it cannot name another profile.")
                If LeadingProfileMarker.IsMatch(query.Sql) Then Throw New McpException("The {MDSQuery} query always runs on VDM's MDS SQL Database. Remove its connection profile marker.")

            End If

        Next

        If mdsQueryCount > 1 Then Throw New McpException("Only one query can start with {MDSQuery}.")

        ' Fragments skip these checks, so a partial list can be validated before its source
        ' queries are added.
        If mdsQueryCount = 1 AndAlso Not fragment Then

            If queries.Count < 2 Then Throw New McpException("An {MDSQuery} view needs at least one source query before or after the MDS query.")

            For i As Integer = 0 To queries.Count - 1

                If Not queries(i).IsMdsQuery Then

                    ' Source result names, explicit or ResultsN, must pass
                    ' AdvancedQueryMdsMarker.IsValidSourceName.
                    Dim sourceName As String = If(queries(i).MqName, "Results" & (i + 1).ToString)

                    If Not AdvancedQueryMdsMarker.IsValidSourceName(sourceName) Then Throw New McpException($"Source query {i + 1} is named '{sourceName}', which can't be an MDS temp table name. Use letters, digits and underscores only (at most 116), starting with a letter or underscore.")

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Validate runs as a full view (fragment False), and the finished text also goes through
    ''' VdmMcpQueryViewStore.ValidateSql.
    ''' </summary>
    Friend Shared Function Render(connectionId As String, queries As IReadOnlyList(Of VdmMcpViewQuery)) As String

        Validate(connectionId, queries, False)

        ' One query is returned as its SQL alone, with no marker or name lines.
        If queries.Count = 1 Then Return VdmMcpQueryViewStore.ValidateSql(queries(0).Sql)

        ' Each query becomes a marker line, its SQL, and an optional "MQN_As name" line. The
        ' marker is {MDSQuery} for the MDS query and {ConnectionProfile:id} otherwise. For
        ' example: "{ConnectionProfile:Sales}", a newline, "select 1", a newline, "MQN_As Totals".
        Dim views = queries.Select(Function(query) (If(query.IsMdsQuery, "{MDSQuery}", $"{{ConnectionProfile:{query.ConnectionId}}}") & Environment.NewLine & query.Sql & If(query.MqName Is Nothing, "", Environment.NewLine & "MQN_As " & query.MqName)))

        ' ";;" sits on its own line between queries, which is the delimiter that Parse splits on.
        Return VdmMcpQueryViewStore.ValidateSql(String.Join(Environment.NewLine & ";;" & Environment.NewLine, views))

    End Function

End Class

''' <summary>
''' Holds the inputs for one visualize call: target ids, revisions, dashboard XML, notes,
''' capabilities and parameter values.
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
    ''' <summary>
    ''' Parameter values stay as raw JSON elements, keyed by string.
    ''' </summary>
    Friend Property ParameterValues As Dictionary(Of String, Text.Json.JsonElement)
    ''' <summary>
    ''' Defaults to 100 rows and a 30-second timeout when the caller sets neither.
    ''' </summary>
    Friend Property MaxRows As Integer = 100
    Friend Property TimeoutSeconds As Integer = 30

End Class
