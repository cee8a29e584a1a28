' Gathers the knowledge stored for a connection (join rules, successful queries, user memories,
' example reports and profile instructions) and renders each kind as a plain-text block, choosing
' the most relevant entries by token overlap with a selection seed. The seed is built from the
' view name, the current report context and the connection name. ScoreKnowledgeCandidate ranks the
' candidates, and each context builder loads, filters, sorts, caps and formats its own kind.
' AppendKnowledgeSection wraps a finished block under a title. The dialect resolvers map
' connection or provider descriptions to SQL dialect and database labels.
Option Compare Text

Imports DevExpress.XtraBars.Ribbon
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Returns an empty list, not Nothing, when there is no profile or no rule list. Null and
    ''' disabled rules are dropped, and each kept rule goes through
    ''' ConnectionKnowledgeStore.CloneJoinRule while keeping the stored order.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderJoinRules(connectionName As String) As List(Of KnowledgeJoinRule)
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        If profile Is Nothing OrElse profile.JoinRules Is Nothing Then Return New List(Of KnowledgeJoinRule)()

        Return profile.JoinRules _
            .Where(Function(rule) rule IsNot Nothing AndAlso rule.IsEnabled) _
            .Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)) _
            .ToList()
    End Function

    ''' <summary>
    ''' Null entries and entries with blank Sql are dropped. The result is sorted newest
    ''' LastUsedAtUtc first, so later ranking ties fall back to recency.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderSuccessfulQueries(connectionName As String) As List(Of KnowledgeSuccessfulQuery)
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        If profile Is Nothing OrElse profile.SuccessfulQueries Is Nothing Then Return New List(Of KnowledgeSuccessfulQuery)()

        Return profile.SuccessfulQueries _
            .Where(Function(query) query IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(query.Sql)) _
            .Select(Function(query) ConnectionKnowledgeStore.CloneSuccessfulQuery(query)) _
            .OrderByDescending(Function(query) query.LastUsedAtUtc) _
            .ToList()
    End Function

    ''' <summary>
    ''' The memories from BridgitUserMemoryStore come first in the combined list and the profile
    ''' memories are appended after them.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderUserMemories(connectionName As String) As List(Of KnowledgeUserMemory)
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        Dim combinedMemories = BridgitUserMemoryStore.LoadMemories()

        If profile IsNot Nothing AndAlso profile.UserMemories IsNot Nothing Then
            combinedMemories.AddRange(profile.UserMemories.Select(Function(memory) ConnectionKnowledgeStore.CloneUserMemory(memory)))
        End If

        Return combinedMemories _
            .Where(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)) _
            .GroupBy(Function(memory) $"{If(memory.Scope, "")}|{If(memory.Id, "")}", StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) ConnectionKnowledgeStore.CloneUserMemory(group.First())) _
            .OrderByDescending(Function(memory) memory.CreatedAtUtc) _
            .ToList()
    End Function

    ''' <summary>
    ''' Joins the non-blank view name, current report context and connection name with single
    ''' spaces. Both return paths yield the same string, which matches
    ''' BuildReportBuilderKnowledgeSelectionSeed.
    ''' </summary>
    Private Function BuildStoredReportBuilderKnowledgeSelectionSeed(connectionName As String) As String
        Dim parts As New List(Of String)()
        Dim viewName = ResolveBuilderChatViewName()
        If Not String.IsNullOrWhiteSpace(viewName) Then parts.Add(viewName)

        Dim currentReportContext = SafeBuildReportBuilderCurrentReportContextPrompt()
        If Not String.IsNullOrWhiteSpace(currentReportContext) Then parts.Add(currentReportContext)

        If Not String.IsNullOrWhiteSpace(connectionName) Then
            parts.Add(connectionName)
            Return String.Join(" ", parts)
        End If

        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' The seed is only used for token matching in ScoreKnowledgeCandidate. For example, view
    ''' "Sales_Orders", a blank context and connection "Prod" give "Sales_Orders Prod".
    ''' </summary>
    Private Function BuildReportBuilderKnowledgeSelectionSeed(connectionName As String) As String
        Dim parts As New List(Of String)()

        Dim viewName = ResolveBuilderChatViewName()
        If Not String.IsNullOrWhiteSpace(viewName) Then parts.Add(viewName)

        Dim currentReportContext = SafeBuildReportBuilderCurrentReportContextPrompt()
        If Not String.IsNullOrWhiteSpace(currentReportContext) Then parts.Add(currentReportContext)

        If Not String.IsNullOrWhiteSpace(connectionName) Then
            parts.Add(connectionName)
        End If

        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Returns "" when there are no examples. Otherwise it lists up to 12 examples, ordered by
    ''' relevance score, with ties broken by Name and then by UserRequest, both ignoring case.
    ''' </summary>
    Private Function BuildStoredReportBuilderExampleContext(connectionName As String, selectionSeed As String, Optional latestUserMessage As String = Nothing, Optional priorSubstantiveUserMessage As String = Nothing) As String
        Dim exampleReports = LoadStoredReportBuilderExampleReports(connectionName)
        If exampleReports.Count = 0 Then Return ""

        ' The scope worked out from the latest and prior user messages decides which imported
        ' layout sections are appended below.
        Dim activeLayoutScope = ReportBuilderImportedLayoutContextHelper.ResolveLayoutScope(latestUserMessage, priorSubstantiveUserMessage)
        Dim sb As New StringBuilder()
        Dim selected = exampleReports _
            .OrderByDescending(Function(exampleReport) ScoreStoredExampleCandidate(selectionSeed, exampleReport)) _
            .ThenBy(Function(exampleReport) exampleReport.Name, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(exampleReport) exampleReport.UserRequest, StringComparer.OrdinalIgnoreCase) _
            .Take(12) _
            .ToList()
        ' Only the first three selected examples that carry imported layout knowledge get layout
        ' sections, which limits how much layout text the context holds.
        Dim immediateExampleIds = selected _
            .Where(Function(exampleReport) HasImportedLayoutKnowledge(exampleReport)) _
            .Take(3) _
            .Select(Function(exampleReport) exampleReport.Id) _
            .ToHashSet(StringComparer.OrdinalIgnoreCase)

        ' Blocks are numbered from 1 and separated by a blank line and a dashed rule. No rule goes
        ' before the first block, because sb is still empty then.
        For i As Integer = 0 To selected.Count - 1
            Dim exampleReport = selected(i)
            If sb.Length > 0 Then
                sb.AppendLine()
                sb.AppendLine("--------------------------------------------------")
            End If
            sb.AppendLine($"Example {i + 1}")
            sb.AppendLine($"Name: {If(String.IsNullOrWhiteSpace(exampleReport.Name), "(unnamed)", exampleReport.Name.Trim())}")
            If Not String.IsNullOrWhiteSpace(exampleReport.Description) Then
                sb.AppendLine($"Description: {exampleReport.Description.Trim()}")
            End If
            If Not String.IsNullOrWhiteSpace(exampleReport.UserRequest) Then
                sb.AppendLine($"Example Prompt: {exampleReport.UserRequest.Trim()}")
            End If
            sb.AppendLine("SQL Template:")
            sb.AppendLine(exampleReport.SqlTemplate.Trim())
            If immediateExampleIds.Contains(exampleReport.Id) Then
                ReportBuilderImportedLayoutContextHelper.AppendImportedLayoutSections(sb, exampleReport, activeLayoutScope)
            End If
        Next

        ' The final Trim removes the trailing line break left by the last AppendLine.
        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Sections always appear in this order: pipeline instructions, schema discovery guidance,
    ''' discovery SQL, preferred join SQL. A blank field leaves its section out. A blank line goes
    ''' only between sections that are present. With no profile, or all fields blank, the result is
    ''' "".
    ''' </summary>
    Private Shared Function BuildStoredReportBuilderProfileGuidanceContext(connectionName As String) As String
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        If profile Is Nothing Then Return ""

        Dim sb As New StringBuilder()

        If Not String.IsNullOrWhiteSpace(profile.AgentInstructions) Then
            sb.AppendLine("Pipeline Instructions:")
            sb.AppendLine(profile.AgentInstructions.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryInstructions) Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.AppendLine("Schema Discovery Guidance:")
            sb.AppendLine(profile.SchemaDiscoveryInstructions.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.AppendLine("Saved Discovery SQL:")
            sb.AppendLine(profile.SchemaDiscoveryQuery.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(profile.PreferredJoinDiscoveryQuery) Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.AppendLine("Saved Preferred Join SQL:")
            sb.AppendLine(profile.PreferredJoinDiscoveryQuery.Trim())
        End If

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Takes the first 12 enabled rules in stored order. Each rule gives a join statement line and
    ''' a relationship line, plus indented AppliesWhen and Notes lines when those are filled in.
    ''' </summary>
    Private Shared Function BuildStoredReportBuilderJoinRuleContext(connectionName As String) As String
        Dim joinRules = LoadStoredReportBuilderJoinRules(connectionName)
        If joinRules.Count = 0 Then Return ""

        Dim sb As New StringBuilder()

        For Each joinRule In joinRules.Take(12)
            sb.AppendLine($"- {ConnectionKnowledgeStore.BuildJoinStatement(joinRule)}")
            sb.AppendLine($"  Relationship: {joinRule.FromTable}.{joinRule.FromColumn} -> {joinRule.ToTable}.{joinRule.ToColumn}")
            If Not String.IsNullOrWhiteSpace(joinRule.AppliesWhen) Then
                sb.AppendLine($"  Applies when: {joinRule.AppliesWhen}")
            End If
            If Not String.IsNullOrWhiteSpace(joinRule.Notes) Then
                sb.AppendLine($"  Notes: {joinRule.Notes}")
            End If
        Next

        Return sb.ToString().Trim()
    End Function

    Private Function BuildStoredReportBuilderSuccessfulQueryContext(connectionName As String, selectionSeed As String) As String
        Dim queries = LoadStoredReportBuilderSuccessfulQueries(connectionName)
        If queries.Count = 0 Then Return ""

        Dim sb As New StringBuilder()
        Dim usedSql As New List(Of String)()
        ' Ranks by relevance to the seed, then by higher UseCount, then by more recent use, and
        ' keeps at most 8 queries.
        Dim selected = queries _
            .OrderByDescending(Function(query) ScoreKnowledgeCandidate(selectionSeed, BuildQueryKnowledgeSearchText(query))) _
            .ThenByDescending(Function(query) query.UseCount) _
            .ThenByDescending(Function(query) query.LastUsedAtUtc) _
            .Take(8)

        For Each query In selected
            If Not String.IsNullOrWhiteSpace(query.Description) Then
                sb.AppendLine($"- Description: {query.Description}")
            End If
            If query.ResultColumns IsNot Nothing AndAlso query.ResultColumns.Count > 0 Then
                ' Lists at most 8 result column names per query, however many are stored.
                sb.AppendLine($"  Result Columns: {String.Join(", ", query.ResultColumns.Take(8))}")
            End If
            If Not String.IsNullOrWhiteSpace(query.Explanation) Then
                sb.AppendLine($"  Explanation: {query.Explanation}")
            End If
            sb.AppendLine($"  SQL: {query.Sql}")
        Next

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Memories are ranked by relevance and then by newest CreatedAtUtc, and at most 12 are kept.
    ''' Each line is tagged with Kind, Importance and Scope in brackets.
    ''' </summary>
    Private Function BuildStoredReportBuilderMemoryContext(connectionName As String, selectionSeed As String) As String
        Dim memories = LoadStoredReportBuilderUserMemories(connectionName)
        If memories.Count = 0 Then Return ""

        Dim sb As New StringBuilder()
        For Each memory In memories _
            .OrderByDescending(Function(item) ScoreKnowledgeCandidate(selectionSeed, BuildUserMemorySearchText(item))) _
            .ThenByDescending(Function(item) item.CreatedAtUtc) _
            .Take(12)
            sb.AppendLine($"- [{memory.Kind}/{memory.Importance}/{memory.Scope}] {memory.Content}")
        Next

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Any run of characters other than letters, digits and underscore becomes one space, so
    ''' "Sales_Orders" stays one token. A blank candidate scores 0. A seed with no usable tokens
    ''' scores any non-blank candidate 1, so filled-in entries still rank above empty ones.
    ''' </summary>
    Private Shared Function ScoreKnowledgeCandidate(selectionSeed As String, candidateText As String) As Integer
        Dim normalizedSeed = Regex.Replace(If(selectionSeed, ""), "[^A-Za-z0-9_]+", " ").Trim()
        Dim normalizedCandidate = Regex.Replace(If(candidateText, ""), "[^A-Za-z0-9_]+", " ").Trim()
        If String.IsNullOrWhiteSpace(normalizedCandidate) Then Return 0
        If String.IsNullOrWhiteSpace(normalizedSeed) Then Return 1

        ' Only seed tokens of at least 3 characters count, lowercased and deduplicated, so a
        ' repeated word scores once.
        Dim tokens As List(Of String) = normalizedSeed.Split({" "c}, StringSplitOptions.RemoveEmptyEntries) _
            .Where(Function(token) token.Length >= 3) _
            .Select(Function(token) token.ToLowerInvariant()) _
            .Distinct() _
            .ToList()
        If tokens.Count = 0 Then Return 1

        Dim lowerCandidate = normalizedCandidate.ToLowerInvariant()
        Dim score As Integer = 0
        ' Matching is substring-based on lowercased text, so "order" also hits "orders". A token
        ' of 8 or more characters adds 3, and a shorter one adds 2. For seed "Sales_Orders Prod"
        ' and candidate "prod sales_orders history", the score is 3 + 2 = 5, but candidate "sales
        ' orders" gets nothing for "sales_orders".
        For Each token In tokens
            If lowerCandidate.Contains(token) Then
                score += If(token.Length >= 8, 3, 2)
            End If
        Next
        Return score
    End Function

    ''' <summary>
    ''' Scores the combined text once and then adds field-specific scores, so fields are weighted
    ''' unevenly. A token found only in UserRequest counts three times, for example "invoice" gives
    ''' 2 + 2×2 = 6. Description, FinishedReportDescription, VisualizeDescription and embedded
    ''' expressions count twice, and Name and SqlTemplate count once.
    ''' </summary>
    Private Shared Function ScoreStoredExampleCandidate(selectionSeed As String, exampleReport As KnowledgeExampleReport) As Integer
        If exampleReport Is Nothing Then Return 0

        Dim embeddedExpressionsText = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(exampleReport.EmbeddedExpressions)
        Return ScoreKnowledgeCandidate(selectionSeed, $"{exampleReport.Name} {exampleReport.Description} {exampleReport.UserRequest} {exampleReport.SqlTemplate} {exampleReport.FinishedReportDescription} {exampleReport.VisualizeDescription} {embeddedExpressionsText}") +
               ScoreKnowledgeCandidate(selectionSeed, exampleReport.UserRequest) * 2 +
               ScoreKnowledgeCandidate(selectionSeed, exampleReport.Description) +
               ScoreKnowledgeCandidate(selectionSeed, exampleReport.FinishedReportDescription) +
               ScoreKnowledgeCandidate(selectionSeed, exampleReport.VisualizeDescription) +
               ScoreKnowledgeCandidate(selectionSeed, embeddedExpressionsText)
    End Function

    ''' <summary>
    ''' Delegates to ReportBuilderImportedLayoutContextHelper. It is the same test
    ''' BuildStoredReportBuilderExampleContext uses to pick its three layout examples.
    ''' </summary>
    Private Shared Function HasImportedLayoutKnowledge(exampleReport As KnowledgeExampleReport) As Boolean
        Return ReportBuilderImportedLayoutContextHelper.HasImportedLayoutKnowledge(exampleReport)
    End Function

    ''' <summary>
    ''' Always passes ReportBuilderImportedLayoutScope.None, whereas the example context passes the
    ''' scope resolved from the user messages.
    ''' </summary>
    Private Shared Sub AppendImportedLayoutSections(sb As StringBuilder, exampleReport As KnowledgeExampleReport)
        ReportBuilderImportedLayoutContextHelper.AppendImportedLayoutSections(sb, exampleReport, ReportBuilderImportedLayoutScope.None)
    End Sub

    ''' <summary>
    ''' Blank content adds nothing. Otherwise it appends a blank line, a rule, the title, a rule and
    ''' the trimmed content as separate list entries.
    ''' </summary>
    Private Shared Sub AppendKnowledgeSection(sections As List(Of String), title As String, content As String)
        If String.IsNullOrWhiteSpace(content) Then Return
        sections.Add("")
        sections.Add("--------------------------------------------------")
        sections.Add(title)
        sections.Add("--------------------------------------------------")
        sections.Add(content.Trim())
    End Sub

    ''' <summary>
    ''' Checks run in order and the first match wins, on the trimmed upper-cased type. "IRIS for
    ''' Health" gives "InterSystems Cache SQL". Null, blank or unmatched types fall through to "SQL
    ''' Server".
    ''' </summary>
    Private Shared Function ResolveReportBuilderDialect(connectionType As String) As String
        Dim normalizedType = (If(connectionType, "")).Trim().ToUpperInvariant()
        If normalizedType.Contains("CACHE") OrElse normalizedType.Contains("IRIS") OrElse normalizedType.Contains("DEEPSEE") Then Return "InterSystems Cache SQL"
        If normalizedType.Contains("ORACLE") Then Return "Oracle SQL"
        If normalizedType.Contains("POSTGRE") Then Return "PostgreSQL"
        If normalizedType.Contains("MYSQL") Then Return "MySQL"
        If normalizedType.Contains("UNIVERSE") OrElse normalizedType.Contains("UNIDATA") OrElse normalizedType.Contains("ROCKET U2") OrElse normalizedType.Contains("ROCKET") Then Return "Rocket U2 SQL"
        Return "SQL Server"
    End Function

    ''' <summary>
    ''' A provider kind such as "SQLServer" is matched after lowercasing. Known kinds map straight
    ''' to a dialect. "generic-sql" or a missing provider falls back to the connection-type rules.
    ''' Any other non-empty kind gives "provider-compatible SQL".
    ''' </summary>
    Private Shared Function ResolveReportBuilderDialect(providerInfo As ReportBuilderProviderInfo, connectionType As String) As String
        Dim normalizedProvider = (If(providerInfo?.ProviderKind, "")).Trim().ToLowerInvariant()
        Select Case normalizedProvider
            Case "sqlserver"
                Return "SQL Server"
            Case "intersystems"
                Return "InterSystems Cache SQL"
            Case "oracle"
                Return "Oracle SQL"
            Case "postgresql"
                Return "PostgreSQL"
            Case "rocket-u2"
                Return "Rocket U2 SQL"
            Case "generic-sql", ""
                Return ResolveReportBuilderDialect(connectionType)
            Case Else
                Return "provider-compatible SQL"
        End Select
    End Function

    ''' <summary>
    ''' Only the InterSystems and Rocket U2 families are renamed, and those checks run before the
    ''' blank/"Unknown" test. Null, blank or "Unknown" becomes "Microsoft SQL Server". Any other
    ''' value is returned unchanged, untrimmed and in its original casing, so "Oracle" stays
    ''' "Oracle".
    ''' </summary>
    Private Shared Function ResolveReportBuilderDatabaseType(connectionType As String) As String
        Dim normalizedType = (If(connectionType, "")).Trim().ToUpperInvariant()
        If normalizedType.Contains("CACHE") OrElse normalizedType.Contains("IRIS") OrElse normalizedType.Contains("DEEPSEE") Then Return "InterSystems Cache"
        If normalizedType.Contains("UNIVERSE") OrElse normalizedType.Contains("UNIDATA") OrElse normalizedType.Contains("ROCKET U2") OrElse normalizedType.Contains("ROCKET") Then Return "Rocket U2"
        If String.IsNullOrWhiteSpace(connectionType) OrElse String.Equals(connectionType, "Unknown", StringComparison.OrdinalIgnoreCase) Then Return "Microsoft SQL Server"
        Return connectionType
    End Function
End Class
