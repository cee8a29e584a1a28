' Rule-based upkeep of a connection's knowledge profile, done with regular expressions and plain
' lookups, with no model involved. Memory requests are classified by a fixed order of regex checks
' into one KnowledgeMemoryAutomationResult. Vocabulary seeding splits each table and column name
' into words, maps abbreviations through SchemaAbbreviations and merges the terms into the
' profile. Join discovery runs SQL on a connection from GlobalVars.AppConnections, maps and
' dedupes the rows, and MergeDiscoveredJoinRules then folds that list into the profile's rules
' through ConnectionKnowledgeStore.UpsertJoinRule.
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Rule-based knowledge upkeep for a connection profile: seeding a new profile, turning plain
''' memory requests into memory changes, describing a successful query's projection, deriving
''' schema vocabulary from a catalog, and importing join rules from the profile's Preferred Join
''' SQL.
''' </summary>
Public Class KnowledgeAutomationService

    ''' <summary>Built-in abbreviations that schema names use, mapped to the word they stand for.</summary>
    Private Shared ReadOnly SchemaAbbreviations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"num", "number"}, {"nbr", "number"}, {"no", "number"},
        {"amt", "amount"}, {"bal", "balance"}, {"cur", "current"}, {"prin", "principal"},
        {"desc", "description"}, {"dte", "date"}, {"dt", "date"}, {"cd", "code"},
        {"nam", "name"}, {"nm", "name"}, {"fnm", "first name"}, {"lnm", "last name"},
        {"tel", "phone"}, {"ph", "phone"}, {"rel", "relationship"},
        {"inf", "information"}, {"info", "information"}, {"qty", "quantity"},
        {"addr", "address"}, {"acct", "account"}, {"cust", "customer"}, {"emp", "employee"},
        {"dept", "department"}, {"cnt", "count"}, {"pct", "percent"}, {"yr", "year"}, {"mth", "month"}
    }

    ''' <summary>
    ''' Marks vocabulary entries this class created. Later seeding extends only entries that carry
    ''' this value and leaves every other entry alone.
    ''' </summary>
    Private Const DerivedVocabularySource As String = "schema_catalog"

    ''' <summary>
    ''' Fills what a new or older profile lacks: its connection name, the ReportBuilder prompt the
    ''' editor was opened with (only when the profile has none) and empty lists. True when anything
    ''' changed, so the caller knows to save.
    ''' </summary>
    Public Function EnsureSeededProfile(profile As ConnectionKnowledgeProfile, connectionName As String, reportBuilderPrompt As String) As Boolean
        ' A null profile reports no change, so nothing is saved.
        If profile Is Nothing Then Return False
        Dim changed = False

        ' Values are filled only when the profile's own value is blank and the argument is not, so
        ' an existing name or prompt is never overwritten.
        If String.IsNullOrWhiteSpace(profile.ConnectionName) AndAlso Not String.IsNullOrWhiteSpace(connectionName) Then
            profile.ConnectionName = connectionName.Trim()
            changed = True
        End If
        ' The timestamp moves only together with a newly filled prompt.
        If String.IsNullOrWhiteSpace(profile.ReportBuilderPrompt) AndAlso Not String.IsNullOrWhiteSpace(reportBuilderPrompt) Then
            profile.ReportBuilderPrompt = reportBuilderPrompt.Trim()
            profile.ReportBuilderPromptUpdatedOn = DateTime.UtcNow
            changed = True
        End If
        ' Each list is replaced only when it is Nothing. An existing empty list is kept and does
        ' not count as a change.
        If profile.JoinRules Is Nothing Then profile.JoinRules = New List(Of KnowledgeJoinRule)() : changed = True
        If profile.LearnedJoinEvidence Is Nothing Then profile.LearnedJoinEvidence = New List(Of KnowledgeLearnedJoinEvidence)() : changed = True
        If profile.ExampleReports Is Nothing Then profile.ExampleReports = New List(Of KnowledgeExampleReport)() : changed = True
        If profile.SuccessfulQueries Is Nothing Then profile.SuccessfulQueries = New List(Of KnowledgeSuccessfulQuery)() : changed = True
        If profile.RepairLessons Is Nothing Then profile.RepairLessons = New List(Of KnowledgeRepairLesson)() : changed = True
        If profile.UserMemories Is Nothing Then profile.UserMemories = New List(Of KnowledgeUserMemory)() : changed = True
        If profile.SchemaVocabulary Is Nothing Then profile.SchemaVocabulary = New List(Of KnowledgeSchemaVocabularyEntry)() : changed = True
        If profile.LearningCandidates Is Nothing Then profile.LearningCandidates = New List(Of KnowledgeLearningCandidate)() : changed = True
        If profile.ContextLimits Is Nothing Then profile.ContextLimits = New KnowledgeContextLimits() : changed = True
        Return changed
    End Function

    ''' <summary>
    ''' Reads a plain-language memory request. "Forget all memories" deletes everything; "my name
    ''' is X" / "call me X" replaces the identity memory; a request that says "prefer" or
    ''' "preference" (or "always"/"from now on") replaces the preference memory; "remember ..." /
    ''' "note that ..." saves an instruction. Anything else gives an empty result.
    ''' </summary>
    Public Function AnalyzeMemoryRequest(requestText As String) As KnowledgeMemoryAutomationResult
        Dim result As New KnowledgeMemoryAutomationResult()
        ' Whitespace runs collapse to single spaces so phrases like "my name is" match across line
        ' breaks. Nothing becomes empty and returns the empty result.
        Dim text = Regex.Replace(If(requestText, ""), "\s+", " ").Trim()
        If text.Length = 0 Then Return result

        ' Checked first, so a delete-all request wins over every other pattern. The words must
        ' come in order: "clear every memory" matches, "memories: forget all" does not.
        If Regex.IsMatch(text, "\b(forget|delete|clear|remove)\b.*\b(all|every)\b.*\bmemor(y|ies)\b", RegexOptions.IgnoreCase) Then
            result.DeleteAll = True
            result.Summary = "delete all memories"
            Return result
        End If

        ' The name runs up to the first . , ; ! or ?, so "My name is Ana, thanks" gives "Ana".
        Dim identity = Regex.Match(text, "\b(?:my name is|call me)\s+(?<name>[^.,;!?]+)", RegexOptions.IgnoreCase)
        If identity.Success Then
            Dim name = identity.Groups("name").Value.Trim()
            ' A name that trims to empty falls through to the remaining checks.
            If name.Length > 0 Then
                Return BuildMemoryResult("identity", "user", $"The user's name is {name}.", True)
            End If
        End If

        ' Strips a leading save verb with optional "please", "that/this/my" and punctuation:
        ' "Please remember that totals use UTC" becomes "totals use UTC".
        Dim content = Regex.Replace(text, "^(please\s+)?(remember|save|store|note|keep in mind|memorize)(\s+(that|this|my))?\s*[:,-]?\s*", "", RegexOptions.IgnoreCase).Trim()
        Dim isPreference = Regex.IsMatch(text, "\b(prefer|prefers|preferred|preference|preferences|always|from now on)\b", RegexOptions.IgnoreCase)
        ' A request counts as a save when a prefix was stripped above or a save phrase appears
        ' anywhere in it.
        Dim isSaveRequest = Not String.Equals(content, text, StringComparison.Ordinal) OrElse
                            Regex.IsMatch(text, "\b(remember|memorize|keep in mind|save (this|that|my)|note that)\b", RegexOptions.IgnoreCase)

        If isPreference AndAlso (isSaveRequest OrElse Regex.IsMatch(text, "^(i|my|always|from now on)\b", RegexOptions.IgnoreCase)) Then
            ' "Remember my preference is landscape" is first stripped to "preference is landscape"
            ' and then to "landscape", stored as "Landscape.".
            content = Regex.Replace(content, "^(my\s+)?preferences?\s*(is|are|:)\s*", "", RegexOptions.IgnoreCase).Trim()
            ' Text that held only the preference lead-in saves nothing.
            If content.Length = 0 Then Return result
            Return BuildMemoryResult("preference", "user", CapitalizeSentence(content), True)
        End If

        ' Instructions are profile-scoped and replace no kind, so several can accumulate.
        If isSaveRequest AndAlso content.Length > 0 Then
            Return BuildMemoryResult("instruction", "profile", CapitalizeSentence(content), False)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The summary follows the scope: "save user memory" or "save profile memory". ReplaceKinds
    ''' stays empty unless replaceKind is set.
    ''' </summary>
    Private Shared Function BuildMemoryResult(kind As String, scope As String, content As String, replaceKind As Boolean) As KnowledgeMemoryAutomationResult
        Dim result As New KnowledgeMemoryAutomationResult With {.Scope = scope, .Summary = $"save {scope} memory"}
        If replaceKind Then result.ReplaceKinds.Add(kind)
        result.MemoriesToUpsert.Add(New KnowledgeUserMemory With {
            .Kind = kind,
            .Scope = scope,
            .Content = content
        })
        Return result
    End Function

    Private Shared Function CapitalizeSentence(value As String) As String
        Dim text = If(value, "").Trim()
        If text.Length = 0 Then Return text
        text = Char.ToUpperInvariant(text(0)) & text.Substring(1)
        ' A final period is added unless the text already ends in . ! or ?, so "use utc" becomes
        ' "Use utc.".
        If Not ".!?".Contains(text(text.Length - 1)) Then text &= "."
        Return text
    End Function

    ''' <summary>
    ''' Describes what a successful query returns: "Lists Region and Total." for two columns, "Lists
    ''' A, B and C." for three, and at most eight names followed by "and N more". Without columns
    ''' the first sentence of the explanation is used.
    ''' </summary>
    Public Function BuildSuccessfulQueryDescription(explanation As String, resultColumns As IEnumerable(Of String)) As String
        Dim columns = ConnectionKnowledgeStore.NormalizeResultColumns(resultColumns)
        If columns.Count > 0 Then
            Const maxNamed As Integer = 8
            Dim named = columns.Take(maxNamed).ToList()
            Dim remaining = columns.Count - named.Count
            ' Ten columns name the first eight and end "and 2 more columns."; nine end "and 1 more
            ' column.".
            If remaining > 0 Then
                Return $"Lists {String.Join(", ", named)} and {remaining} more column{If(remaining = 1, "", "s")}."
            End If
            If named.Count = 1 Then Return $"Lists {named(0)}."
            ' Up to eight columns are all named, with "and" before the last: A, B and C gives
            ' "Lists A, B and C.".
            Return $"Lists {String.Join(", ", named.Take(named.Count - 1))} and {named.Last()}."
        End If

        Dim cleaned = ReportBuilderKnowledgeContextRenderingService.CleanSuccessfulQueryMetadataText(explanation)
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""
        ' Lazily matches up to the first . ! or ? followed by whitespace or the end, so "3.5" does
        ' not end a sentence. Text with no terminator is returned whole.
        Dim firstSentence = Regex.Match(cleaned, "^.+?[.!?](\s|$)")
        Return If(firstSentence.Success, firstSentence.Value.Trim(), cleaned.Trim())
    End Function

    ''' <summary>
    ''' Adds vocabulary for the abbreviations the catalog's table and column names use ("RecordNum"
    ''' gives term "number" with variant "num"). Entries the user made are left alone; entries this
    ''' seeding made earlier gain new variants. Returns how many entries were added or extended.
    ''' </summary>
    Friend Function SeedSchemaVocabularyFromCatalog(profile As ConnectionKnowledgeProfile, catalog As ReportBuilderSchemaCatalog) As Integer
        ' Returns 0 without creating anything when the catalog or its tables are missing.
        If profile Is Nothing OrElse catalog Is Nothing OrElse catalog.Tables Is Nothing Then Return 0
        If profile.SchemaVocabulary Is Nothing Then profile.SchemaVocabulary = New List(Of KnowledgeSchemaVocabularyEntry)()

        ' term -> (abbreviations seen, first place seen)
        Dim found As New Dictionary(Of String, Tuple(Of HashSet(Of String), String))(StringComparer.OrdinalIgnoreCase)
        For Each table In catalog.Tables
            If table Is Nothing Then Continue For
            ' A table name is scanned too, and its place is the table key itself.
            CollectAbbreviations(table.Key, table.Key, found)
            For Each column In If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata)())
                If column Is Nothing Then Continue For
                CollectAbbreviations(column.Name, $"{table.Key}.{column.Name}", found)
            Next
        Next

        Dim changedCount = 0
        For Each pair In found
            Dim existing = profile.SchemaVocabulary.FirstOrDefault(Function(entry) entry IsNot Nothing AndAlso String.Equals(entry.Term, pair.Key, StringComparison.OrdinalIgnoreCase))
            If existing Is Nothing Then
                ' A new entry gets sorted variants, the first place the term was seen, and a fixed
                ' confidence of 0.6.
                profile.SchemaVocabulary.Add(New KnowledgeSchemaVocabularyEntry With {
                    .Term = pair.Key,
                    .Variants = pair.Value.Item1.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList(),
                    .AppliesTo = pair.Value.Item2,
                    .Notes = "Derived from abbreviated schema names.",
                    .EvidenceSource = If(catalog.SchemaFingerprint, ""),
                    .Source = DerivedVocabularySource,
                    .ConfidenceScore = 0.6
                })
                changedCount += 1
            ElseIf String.Equals(existing.Source, DerivedVocabularySource, StringComparison.OrdinalIgnoreCase) Then
                If existing.Variants Is Nothing Then existing.Variants = New List(Of String)()
                ' Missing variants are appended unsorted, and the entry counts once however many
                ' are added.
                Dim missing = pair.Value.Item1.Where(Function(item) Not existing.Variants.Contains(item, StringComparer.OrdinalIgnoreCase)).ToList()
                If missing.Count > 0 Then
                    existing.Variants.AddRange(missing)
                    changedCount += 1
                End If
            End If
        Next
        Return changedCount
    End Function

    Private Shared Sub CollectAbbreviations(identifier As String, place As String, found As Dictionary(Of String, Tuple(Of HashSet(Of String), String)))
        If String.IsNullOrWhiteSpace(identifier) Then Return
        ' The schema part of "dbo.Table" is not a word of the name.
        Dim namePart = identifier.Substring(identifier.LastIndexOf("."c) + 1)
        For Each token In SplitIdentifierWords(namePart)
            Dim term As String = Nothing
            ' Words not in the table are skipped. The lookup ignores case, so "AMT" finds "amt".
            If Not SchemaAbbreviations.TryGetValue(token, term) Then Continue For
            Dim entry As Tuple(Of HashSet(Of String), String) = Nothing
            If Not found.TryGetValue(term, entry) Then
                ' The place recorded is that of the first identifier that produced the term; later
                ' ones only add variants.
                entry = Tuple.Create(New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), place)
                found(term) = entry
            End If
            ' Variants are stored lowercase, so "AMT" is kept as "amt".
            entry.Item1.Add(token.ToLowerInvariant())
        Next
    End Sub

    ''' <summary>"CreatedDte" gives Created, Dte; "Record_Inf" gives Record, Inf; "TotalAMT" gives Total, AMT.</summary>
    Private Shared Function SplitIdentifierWords(identifier As String) As IEnumerable(Of String)
        ' Alternatives are an uppercase run not followed by lowercase, an optional capital plus
        ' lowercase letters, or digits. "RecordNum2" gives Record, Num, 2, and underscores
        ' separate words because nothing matches them.
        Return Regex.Matches(identifier, "[A-Z]+(?![a-z])|[A-Z]?[a-z]+|[0-9]+").
            Cast(Of Match)().
            Select(Function(match) match.Value).
            Where(Function(word) word.Length > 0)
    End Function

    ''' <summary>
    ''' Runs the profile's Preferred Join SQL on the named connection and turns each recognizable row
    ''' into a preferred join rule. Rows need the foreign table/column and the primary table/column
    ''' (any of the accepted aliases); other rows are skipped.
    ''' </summary>
    Public Async Function DiscoverJoinRulesAsync(connectionName As String, discoverySql As String, cancellationToken As CancellationToken) As Task(Of List(Of KnowledgeJoinRule))
        Dim rules As New List(Of KnowledgeJoinRule)()
        ' Blank inputs return an empty list without touching any connection.
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.IsNullOrWhiteSpace(discoverySql) Then Return rules
        cancellationToken.ThrowIfCancellationRequested()

        ' The synchronous query runs on the thread pool. The token only stops it before it starts,
        ' and errors from a missing connection propagate to the caller.
        Dim table = Await Task.Run(Function() RunDiscoverySql(connectionName, discoverySql.Trim()), cancellationToken).ConfigureAwait(False)
        If table Is Nothing Then Return rules

        For Each row As DataRow In table.Rows
            cancellationToken.ThrowIfCancellationRequested()
            Dim rule = MapJoinRuleRow(row)
            If rule Is Nothing Then Continue For
            ' Rows describing the same relationship collapse to the first one seen.
            If Not rules.Any(Function(existing) existing.Matches(rule)) Then rules.Add(rule)
        Next
        Return rules
    End Function

    Private Shared Function RunDiscoverySql(connectionName As String, discoverySql As String) As DataTable
        ' A missing connection, or one without DConnection, throws instead of returning an empty
        ' table.
        Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
        If connection Is Nothing OrElse connection.DConnection Is Nothing Then
            Throw New InvalidOperationException($"Connection '{connectionName}' is not available.")
        End If
        ' After reopening, the connection is looked up again and checked once more before use.
        If GlobalVars.AppConnections.Closed(connectionName) Then
            GlobalVars.AppConnections.ReOpenConnection(connectionName)
            connection = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If connection Is Nothing OrElse connection.DConnection Is Nothing Then
                Throw New InvalidOperationException($"Connection '{connectionName}' could not be reopened.")
            End If
        End If

        ' FillDetail may also write the connection's Result, so it is put back afterwards.
        Dim originalResult As DataTable = If(connection.Result IsNot Nothing, connection.Result.Copy(), Nothing)
        Try
            Dim table As New DataTable()
            connection.FillDetail(table, discoverySql)
            ' An empty fill with rows in Result takes those rows instead. A copy is returned so
            ' the restore in Finally does not change it.
            If table.Rows.Count = 0 AndAlso connection.Result IsNot Nothing AndAlso connection.Result.Rows.Count > 0 Then
                Return connection.Result.Copy()
            End If
            Return table
        Finally
            ' Runs on success and on exception alike.
            If originalResult IsNot Nothing Then connection.Result = originalResult
        End Try
    End Function

    Friend Shared Function MapJoinRuleRow(row As DataRow) As KnowledgeJoinRule
        ' Aliases are tried in order and the first non-blank value wins, so ForeignTable beats
        ' FromTable when both are present.
        Dim fromTable = ReadRowText(row, "ForeignTable", "FromTable", "SourceTable", "ChildTable", "LeftTable")
        Dim fromColumn = ReadRowText(row, "ForeignKey", "FromColumn", "SourceColumn", "ChildColumn", "LeftColumn")
        Dim toTable = ReadRowText(row, "PrimaryTable", "ToTable", "TargetTable", "DestinationTable", "ParentTable", "RightTable")
        Dim toColumn = ReadRowText(row, "PrimaryKey", "ToColumn", "TargetColumn", "DestinationColumn", "ParentColumn", "RightColumn")
        ' All four endpoints are required; a row missing any of them gives Nothing and is skipped
        ' by the caller.
        If String.IsNullOrWhiteSpace(fromTable) OrElse String.IsNullOrWhiteSpace(fromColumn) OrElse
           String.IsNullOrWhiteSpace(toTable) OrElse String.IsNullOrWhiteSpace(toColumn) Then
            Return Nothing
        End If

        Dim rule As New KnowledgeJoinRule With {
            .Source = If(ReadRowText(row, "Source"), ""),
            .FromTable = fromTable,
            .FromColumn = fromColumn,
            .ToTable = toTable,
            .ToColumn = toColumn,
            .JoinType = ConnectionKnowledgeStore.NormalizeJoinType(ReadRowText(row, "JoinType")),
            .Notes = ReadRowText(row, "Notes"),
            .AppliesWhen = ReadRowText(row, "AppliesWhen"),
            .JoinStatement = ReadRowText(row, "JoinStatement"),
            .IsEnabled = ReadRowFlag(row, True, "Enabled", "IsEnabled"),
            .IsPreferred = ReadRowFlag(row, True, "Preferred", "IsPreferred"),
            .DiscoveredAtUtc = DateTime.UtcNow
        }
        If String.IsNullOrWhiteSpace(rule.Source) Then rule.Source = "preferred_join_sql"
        ' A statement is built from the endpoints only when the row supplied none.
        If String.IsNullOrWhiteSpace(rule.JoinStatement) Then rule.JoinStatement = ConnectionKnowledgeStore.BuildJoinStatement(rule)
        Return rule
    End Function

    Private Shared Function ReadRowText(row As DataRow, ParamArray columnNames As String()) As String
        For Each name In columnNames
            ' Column names match ignoring case, and each alias searches the row's columns again.
            Dim column = row.Table.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(item) String.Equals(item.ColumnName, name, StringComparison.OrdinalIgnoreCase))
            If column Is Nothing OrElse row.IsNull(column) Then Continue For
            Dim value = Convert.ToString(row(column)).Trim()
            ' Whitespace-only values count as missing, so the next alias is tried.
            If value.Length > 0 Then Return value
        Next
        Return ""
    End Function

    Private Shared Function ReadRowFlag(row As DataRow, defaultValue As Boolean, ParamArray columnNames As String()) As Boolean
        Dim text = ReadRowText(row, columnNames)
        If text.Length = 0 Then Return defaultValue
        ' Only these spellings are recognized; anything else, such as "maybe", falls back to the
        ' default.
        Select Case text.ToLowerInvariant()
            Case "1", "true", "yes", "y", "t" : Return True
            Case "0", "false", "no", "n", "f" : Return False
        End Select
        Return defaultValue
    End Function

    ''' <summary>
    ''' Merges discovered rules into the profile's list. A rule that matches a quarantined rule is
    ''' not brought back. Returns how many rules were added or updated.
    ''' </summary>
    Public Function MergeDiscoveredJoinRules(existingRules As List(Of KnowledgeJoinRule), discoveredRules As IEnumerable(Of KnowledgeJoinRule)) As Integer
        If existingRules Is Nothing OrElse discoveredRules Is Nothing Then Return 0
        Dim mergedCount = 0
        For Each rule In discoveredRules
            ' Rules without both table names are skipped and not counted.
            If rule Is Nothing OrElse String.IsNullOrWhiteSpace(rule.FromTable) OrElse String.IsNullOrWhiteSpace(rule.ToTable) Then Continue For
            Dim current = existingRules.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Matches(rule))
            ' A quarantined match blocks the rule entirely, so discovery never revives or updates
            ' it.
            If current IsNot Nothing AndAlso current.QuarantinedAtUtc.HasValue Then Continue For
            ' A JSON snapshot taken before the upsert lets the count include only rules whose
            ' stored form actually changed.
            Dim before = If(current Is Nothing, Nothing, Newtonsoft.Json.JsonConvert.SerializeObject(current))
            Dim stored = ConnectionKnowledgeStore.UpsertJoinRule(existingRules, rule)
            ' A new rule always counts. A re-discovered rule whose serialized form is unchanged
            ' after the upsert does not.
            If before Is Nothing OrElse Not String.Equals(before, Newtonsoft.Json.JsonConvert.SerializeObject(stored), StringComparison.Ordinal) Then
                mergedCount += 1
            End If
        Next
        Return mergedCount
    End Function

End Class
