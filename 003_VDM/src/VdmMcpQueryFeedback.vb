' Keeps short-lived, in-memory receipts that tie a knowledge search, a failed query or a
' successful query result to the MCP feedback session, connection profile and grant version that
' produced them. A later tool call can then cite that evidence by a 32-character id.
' AttachSelection records which ranked Knowledge entries a search returned, AttachRepair records a
' rejected identifier, and Offer records one complete result set as a ballot; when a receipt is
' issued, its id is added to the returned payload or exception. Link resolves retrieval and repair
' ids onto an Evidence plan, and GetBallot resolves a ballot id. Option Compare Text makes the =
' and <> string comparisons below case-insensitive, including the SQL check in Link.
Option Compare Text

Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports ModelContextProtocol
Imports MySql.Data.MySqlClient
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Friend NotInheritable Class VdmMcpQueryFeedback
    ''' <summary>
    ''' One stored receipt. Client, ConnectionId and Version form the binding that Require checks,
    ''' Expires is 20 minutes after issue, and Value holds a Selection, Failure or Ballot.
    ''' </summary>
    Private Class Receipt
        Friend Client As String
        Friend ConnectionId As String
        Friend Version As Long
        Friend Expires As DateTimeOffset
        Friend Value As Object
    End Class

    ''' <summary>
    ''' Describes one executed query. Link fills Repair, Request and Selected from receipts, and a
    ''' correction's Revision, Target, Fingerprint, Lineage and Slot must equal those of the failed
    ''' plan.
    ''' </summary>
    Friend Class Evidence
        Friend Sql, Target, Provider, Version, Fingerprint, Revision, Request, Lineage As String
        Friend Slot As Integer
        Friend Selected() As KnowledgeRetrievalOutcomeRecord
        Friend Repair As KnowledgeRepairLesson
        Friend Parameters() As VdmMcpViewParameter
    End Class

    ''' <summary>
    ''' Snapshot of one search. Items is keyed by ranking group and entry id, which is the form
    ''' callers must send back as used knowledge ids.
    ''' </summary>
    Private Class Selection
        Friend Revision, Fingerprint, Request As String
        Friend Items As Dictionary(Of String, KnowledgeRetrievalOutcomeRecord)
    End Class

    Private Class Failure
        Friend Plan As Evidence
        Friend Lesson As KnowledgeRepairLesson
    End Class

    ''' <summary>
    ''' Offer fills only Plan, Columns and Rows.
    ''' </summary>
    Friend Class Ballot
        Friend Plan As Evidence
        Friend Columns() As String
        Friend Rows As Integer
        Friend Choice As String
        Friend Saved As Object
    End Class

    ''' <summary>
    ''' Shared by every method and guarded by SyncLock on this dictionary. Keys are Guid strings in
    ''' N format, compared ordinally.
    ''' </summary>
    Private ReadOnly entries As New Dictionary(Of String, Receipt)(StringComparer.Ordinal)

    ''' <summary>
    ''' Purges expired receipts first, then returns Nothing while 512 live receipts remain. Callers
    ''' treat Nothing as no receipt and return their payload unchanged.
    ''' </summary>
    Private Function Issue(connectionId As String, version As Long, value As Object) As String
        SyncLock entries
            Dim now = DateTimeOffset.UtcNow
            ' The keys are copied with ToArray before removal, because a Dictionary cannot be
            ' modified while it is being enumerated.
            For Each key In (
                From item In entries
                Where item.Value.Expires <= now
                Select expiredKey = item.Key).ToArray()
                entries.Remove(key)
            Next

            If entries.Count >= 512 Then Return Nothing
            Dim id = Guid.NewGuid().ToString("N")
            entries.Add(id, New Receipt With {.Client = VdmMcpToolContract.FeedbackSessionId, .ConnectionId = connectionId, .Version = version, .Expires = now.AddMinutes(20), .Value = value})
            Return id
        End SyncLock
    End Function

    ''' <summary>
    ''' Every condition must hold: length 32, present, unexpired, same grant version, connection
    ''' matched ignoring case, same session compared ordinally, and a value of type T. Otherwise one
    ''' generic McpException is thrown. The receipt is not removed, so the same id resolves again
    ''' until it expires.
    ''' </summary>
    Private Function Require(Of T As Class)(id As String, profile As String, version As Long) As T
        SyncLock entries
            Dim item As Receipt = Nothing
            If id IsNot Nothing AndAlso id.Length = 32 AndAlso entries.TryGetValue(id, item) AndAlso item.Expires > DateTimeOffset.UtcNow AndAlso item.Version = version AndAlso String.Equals(item.ConnectionId, profile, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.Client, VdmMcpToolContract.FeedbackSessionId, StringComparison.Ordinal) AndAlso TypeOf item.Value Is T Then Return DirectCast(item.Value, T)
        End SyncLock
        Throw New McpException("This feedback receipt is unavailable for this MCP session, connection and grant.")
    End Function
    Friend Function GetBallot(id As String, profile As String, version As Long) As Ballot
        Return Require(Of Ballot)(id, profile, version)
    End Function

    ''' <summary>
    ''' Report-service connections supply their own fingerprint. Other connections get a hex hash of
    ''' the type name and the connection string joined by a NUL character, so the same string under
    ''' two provider types gives two targets.
    ''' </summary>
    Friend Shared Function SourceTarget(connection As DbConnection) As String
        Dim report = TryCast(connection, VdmMcpReportServiceConnection)
        If report IsNot Nothing Then Return report.TargetFingerprint
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(connection.GetType().FullName & vbNullChar & connection.ConnectionString)))
    End Function

    ''' <summary>
    ''' Two connection types are mapped directly; any other type is looked up in the adapter
    ''' registry by its full type name.
    ''' </summary>
    Friend Shared Function ProviderKind(connection As DbConnection) As String
        If TypeOf connection Is MySqlConnection Then Return "mysql"
        If TypeOf connection Is VdmMcpAceConnection Then Return "postgresql"
        Return ReportBuilderTypeProviderAdapterRegistry.Resolve(connection.GetType().FullName, False).ProviderKind
    End Function

    ''' <summary>
    ''' Accepts only SELECT or WITH text of up to 16000 characters with no quotes, #, $ or comment
    ''' markers, and no digit that begins a token. For example, "SELECT col1 FROM t" passes because
    ''' its 1 follows letters, while "SELECT TOP 5 x FROM t" fails on the 5.
    ''' </summary>
    Friend Shared Function Shareable(sql As String) As Boolean
        Return sql.Length <= 16000 AndAlso
               Regex.IsMatch(sql, "^\s*(SELECT|WITH)\b", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) AndAlso
               sql.IndexOfAny(New Char() {"'"c, """"c, "#"c}) < 0 AndAlso
               Not sql.Contains("--") AndAlso
               Not sql.Contains("/*") AndAlso
               Not sql.Contains("$") AndAlso
               Not Regex.IsMatch(sql, "(?<![\p{L}\p{N}_])[0-9]")
    End Function

    ''' <summary>
    ''' Returns the original result when the request is blank or longer than 2000 characters, when
    ''' no rankings object exists, when no entry is recognised, or when the store is full. Otherwise
    ''' it returns the re-serialised JsonObject with retrieval_id added, so the return type depends
    ''' on the path taken.
    ''' </summary>
    Friend Function AttachSelection(profile As String, version As Long, userRequest As String, result As Object) As Object
        If String.IsNullOrWhiteSpace(userRequest) OrElse userRequest.Length > 2000 Then Return result
        Dim payload = JsonSerializer.SerializeToNode(Of Object)(result, DirectCast(Nothing, JsonSerializerOptions)).AsObject()
        ' native_weighted_rankings is read only when rankings is absent.
        Dim rankings = TryCast(If(payload("rankings"), payload("native_weighted_rankings")), JsonObject)
        If rankings Is Nothing Then Return result
        Dim selection As New Selection With {
            .Request = userRequest.Trim(),
            .Revision = payload("snapshot_revision").GetValue(Of String)(),
            .Fingerprint = payload("schema_fingerprint")?.GetValue(Of String)(),
            .Items = New Dictionary(Of String, KnowledgeRetrievalOutcomeRecord)(StringComparer.Ordinal)}
        For Each item In rankings
            Dim kind As String
            ' Ranking groups other than these five are skipped.
            Select Case item.Key
                Case "successful_queries" : kind = "successful_query"
                Case "example_reports" : kind = "example_report"
                Case "join_rules" : kind = "join_rule"
                Case "repair_lessons" : kind = "repair_lesson"
                Case "memories" : kind = "memory"
                Case Else : Continue For
            End Select

            For Each entry In item.Value.AsArray()
                Dim id = entry("entry_id").GetValue(Of String)()
                ' The group name and entry id are joined, so "memories" and "7" give "memories:7".
                ' A repeated id within one group overwrites the earlier record.
                selection.Items(item.Key & ":" & id) = New KnowledgeRetrievalOutcomeRecord With {
                    .CandidateKind = kind,
                    .CandidateId = id,
                    .LastScore = entry("final_score").GetValue(Of Double)()}
            Next
        Next

        If selection.Items.Count = 0 Then Return result
        Dim retrievalId = Issue(profile, version, selection)
        If retrievalId Is Nothing Then Return result
        payload("retrieval_id") = retrievalId
        Return payload
    End Function
    ''' <summary>
    ''' The repair check runs first, so the request copied from the failed plan must then equal the
    ''' retrieval's request. Because of Option Compare Text, SQL that differs only in letter case
    ''' counts as unchanged and is rejected.
    ''' </summary>
    Friend Sub Link(plan As Evidence, profile As String, version As Long, retrievalId As String, used As List(Of String), repairOf As String)
        If repairOf IsNot Nothing Then
            Dim correction = Require(Of Failure)(repairOf, profile, version)
            With correction.Plan
                If .Revision <> plan.Revision OrElse
                   .Target <> plan.Target OrElse
                   .Fingerprint <> plan.Fingerprint OrElse
                   .Lineage <> plan.Lineage OrElse
                   .Slot <> plan.Slot OrElse
                   .Sql = plan.Sql Then Throw New McpException("The correction must use changed SQL for the same query source, connection and Knowledge revision.")
                plan.Repair = New KnowledgeRepairLesson With {.FailedSql = correction.Plan.Sql, .AffectedTable = correction.Lesson.AffectedTable, .AffectedColumn = correction.Lesson.AffectedColumn, .ValidatorIssueSummary = correction.Lesson.ValidatorIssueSummary}
                plan.Request = .Request
            End With
        End If

        ' Either argument starts validation of both. A used list without a retrieval_id fails in
        ' Require, and a retrieval_id without a list fails the count check.
        If Not retrievalId Is Nothing OrElse Not used Is Nothing Then
            If used Is Nothing OrElse used.Count = 0 OrElse used.Count > 25 OrElse used.Any(Function(key) String.IsNullOrEmpty(key)) OrElse used.Distinct(StringComparer.Ordinal).Count <> used.Count Then Throw New McpException("Supply the retrieval_id and 1 to 25 distinct used_knowledge_ids from that search.")
            Dim selection = Require(Of Selection)(retrievalId, profile, version)
            If selection.Revision <> plan.Revision OrElse selection.Fingerprint <> plan.Fingerprint OrElse (Not String.IsNullOrEmpty(plan.Request) AndAlso plan.Request <> selection.Request) OrElse used.Any(Function(key) Not selection.Items.ContainsKey(key)) Then Throw New McpException("A selected entry, schema or Knowledge revision does not match this retrieval. Inspect current Knowledge.")
            plan.Request = selection.Request
            ' Selected keeps the caller's order of used keys.
            plan.Selected = used.Select(Function(key) selection.Items(key)).ToArray()
        End If
    End Sub

    ''' <summary>
    ''' Only a single result set with at least one row, no stored procedure and no truncation of
    ''' results, cells or columns earns a ballot. Any other result, or any result when the store is
    ''' full, comes back unchanged.
    ''' </summary>
    Friend Function Offer(profile As String, version As Long, plan As Evidence, result As Object) As Object
        Dim payload = JsonSerializer.SerializeToNode(Of Object)(result, DirectCast(Nothing, JsonSerializerOptions)).AsObject()
        Dim sets = payload("result_sets").AsArray()
        Dim rows = payload("returned_rows").GetValue(Of Integer)()
        If rows <= 0 OrElse sets.Count <> 1 OrElse payload("stored_procedure_executed").GetValue(Of Boolean)() OrElse payload("results_truncated").GetValue(Of Boolean)() OrElse payload("cells_truncated").GetValue(Of Boolean)() OrElse sets(0)("columns_truncated").GetValue(Of Boolean)() Then Return result
        Dim columns = sets(0)("columns").AsArray().Select(Function(column) column("name").GetValue(Of String)()).ToArray()
        Dim id = Issue(profile, version, New Ballot With {.Plan = plan, .Columns = columns, .Rows = rows})
        If id Is Nothing Then Return result
        ' expires_in_minutes matches the 20-minute lifetime set in Issue.
        payload("knowledge_feedback") = JsonSerializer.SerializeToNode(New With {.feedback_id = id, .expires_in_minutes = 20, .destination = "mcp", .prompt = "Save this query to MCP Knowledge for " & profile & "? You can approve, reject or skip."}, DirectCast(Nothing, JsonSerializerOptions))
        Return payload
    End Function

    ''' <summary>
    ''' Records a failure only for execution-stage errors on a plan that has a schema fingerprint.
    ''' The new receipt id goes into ex.Data under VDM.MCP.repair_of, the id that Link accepts as
    ''' repairOf.
    ''' </summary>
    Friend Sub AttachRepair(profile As String, version As Long, plan As Evidence, ex As DbException)
        If String.IsNullOrEmpty(plan.Fingerprint) OrElse TryCast(ex.Data("VDM.MCP.execution_stage"), String) <> "query_execution" Then Return
        Dim tableMissing As Boolean
        Dim pattern As String = Nothing
        Dim sql = TryCast(ex, SqlException)
        Dim mySql = TryCast(ex, MySqlException)
        Dim sqlite = TryCast(ex, SqliteException)
        ' Among these numbers, 208 and 1146 mark a missing table and the rest a column, and the
        ' name is the first quoted token in the message. SQLite code 1 counts as a table error
        ' only when the message says no such table.
        If sql IsNot Nothing AndAlso {207, 208, 209, 4104}.Contains(sql.Number) Then tableMissing = sql.Number = 208 : pattern = "['""](?<name>[\p{L}_][\p{L}\p{N}_$.]{0,255})['""]"
        If mySql IsNot Nothing AndAlso {1052, 1054, 1146}.Contains(mySql.Number) Then tableMissing = mySql.Number = 1146 : pattern = "['""](?<name>[\p{L}_][\p{L}\p{N}_$.]{0,255})['""]"
        If sqlite IsNot Nothing AndAlso sqlite.SqliteErrorCode = 1 Then tableMissing = sqlite.Message.Contains("no such table: ", StringComparison.OrdinalIgnoreCase) : pattern = "(?:no such column|no such table|ambiguous column name):\s*(?<name>[\p{L}_][\p{L}\p{N}_$.]{0,255})"
        If pattern Is Nothing Then Return
        Dim match = Regex.Match(ex.Message, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If Not match.Success Then Return
        ' Only the last dotted part is kept, so "dbo.Orders" becomes "Orders".
        Dim reported = match.Groups("name").Value.Split("."c).Last()
        ' The name must occur in the failed SQL as a whole identifier, not inside a longer one;
        ' otherwise no lesson is recorded.
        If Not Regex.IsMatch(plan.Sql, "(?<![\p{L}\p{N}_$])" & Regex.Escape(reported) & "(?![\p{L}\p{N}_$])", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) Then Return
        Dim lesson As New KnowledgeRepairLesson With {.FailedSql = plan.Sql, .AffectedTable = If(tableMissing, reported, ""), .AffectedColumn = If(tableMissing, "", reported), .ValidatorIssueSummary = "Database rejected the " & If(tableMissing, "table", "column") & " identifier."}
        Dim id = Issue(profile, version, New Failure With {.Plan = plan, .Lesson = lesson})
        If id IsNot Nothing Then ex.Data("VDM.MCP.repair_of") = id
    End Sub
End Class
