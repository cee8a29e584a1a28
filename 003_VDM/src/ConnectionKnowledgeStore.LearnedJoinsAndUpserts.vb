' Turns SQL text and evidence records into stored knowledge for one connection profile.
' ExtractLearnedJoinRules uses regular expressions to find column equalities in JOIN…ON and WHERE
' clauses, and resolves aliases through a map built from FROM/JOIN references.
' UpsertLearnedJoinEvidence counts each sighting of a rule under a case-insensitive signature, and
' PromoteLearnedJoinEvidenceIfReady then turns evidence into a disabled suggestion, an enabled
' rule or a preferred rule inside profile.JoinRules. The public Upsert methods share one pattern:
' they throw on null arguments, look up a match by signature, merge the match into its existing
' slot, or else add a normalized clone. Every method mutates the caller's list in place, so
' callers own any locking or persistence around these lists.
Imports System.Text.RegularExpressions

Partial Public Class ConnectionKnowledgeStore

    ''' <summary>
    ''' Records one sighting of a join rule and returns the stored evidence, or Nothing when either
    ''' argument is Nothing or the rule yields a blank signature. A match is updated in its current
    ''' slot; a new entry goes to the front of the list.
    ''' </summary>
    Private Shared Function UpsertLearnedJoinEvidence(existingEvidence As List(Of KnowledgeLearnedJoinEvidence),
                                                      learnedRule As KnowledgeJoinRule,
                                                      sourceKind As String,
                                                      sourceName As String,
                                                      sourceId As String,
                                                      isValidatedSuccessfulQuery As Boolean,
                                                      isRepairValidated As Boolean) As KnowledgeLearnedJoinEvidence
        If existingEvidence Is Nothing OrElse learnedRule Is Nothing Then
            Return Nothing
        End If

        ' The signature comes from a trimmed copy with a normalized join type, so differences in
        ' spacing or join-type spelling collapse into the same evidence entry.
        Dim learnedEvidence = BuildLearnedJoinEvidence(learnedRule)
        If String.IsNullOrWhiteSpace(learnedEvidence.Signature) Then
            Return Nothing
        End If

        Dim existingIndex = existingEvidence.FindIndex(Function(item) String.Equals(item.Signature, learnedEvidence.Signature, StringComparison.OrdinalIgnoreCase))
        Dim nowUtc = DateTime.UtcNow
        Dim targetEvidence As KnowledgeLearnedJoinEvidence
        If existingIndex >= 0 Then
            ' The update is made on the value returned by CloneLearnedJoinEvidence, and that value
            ' is written back into the same slot at the end.
            targetEvidence = CloneLearnedJoinEvidence(existingEvidence(existingIndex))
        Else
            targetEvidence = learnedEvidence
            ' FirstSeenAtUtc is set only for new evidence, so a repeat sighting keeps its original
            ' first-seen time and refreshes only LastSeenAtUtc.
            targetEvidence.FirstSeenAtUtc = nowUtc
        End If

        targetEvidence.LastSeenAtUtc = nowUtc
        targetEvidence.LastSourceKind = NormalizeLearnedJoinSourceKind(sourceKind)
        targetEvidence.LastSourceName = If(sourceName, "").Trim()
        ' Within one call the successful-query and imported-VDM counters exclude each other: a
        ' validated successful query whose source kind is imported_vdm raises only
        ' SuccessfulQueryEvidenceCount. The repair counter is independent, so a call with both
        ' flags True raises two counters.
        If isValidatedSuccessfulQuery Then
            targetEvidence.SuccessfulQueryEvidenceCount += 1
        ElseIf String.Equals(targetEvidence.LastSourceKind, "imported_vdm", StringComparison.OrdinalIgnoreCase) Then
            targetEvidence.ImportedVdmEvidenceCount += 1
        End If
        If isRepairValidated Then
            targetEvidence.RepairEvidenceCount += 1
        End If

        ' Sources are merged and the counters updated before the confidence is computed, so
        ' ComputeLearnedJoinConfidence sees this sighting. Swapping these steps would leave the
        ' score one sighting behind.
        targetEvidence.Sources = MergeLearnedJoinSources(targetEvidence.Sources,
                                                         targetEvidence.LastSourceKind,
                                                         targetEvidence.LastSourceName,
                                                         sourceId,
                                                         nowUtc)
        targetEvidence.ConfidenceScore = ComputeLearnedJoinConfidence(targetEvidence)
        targetEvidence.State = NormalizeLearnedJoinState(targetEvidence.State)

        If existingIndex >= 0 Then
            existingEvidence(existingIndex) = targetEvidence
        Else
            existingEvidence.Insert(0, targetEvidence)
        End If

        Return targetEvidence
    End Function

    ''' <summary>
    ''' Sets evidence.State and may add or change a rule in profile.JoinRules. A catalog resolution
    ''' failure leaves the evidence "observed". A matching existing rule is linked and, if its
    ''' source is learned, may be enabled or preferred. Otherwise a new rule is created from the
    ''' counters or the evidence stays "observed".
    ''' </summary>
    Private Shared Sub PromoteLearnedJoinEvidenceIfReady(profile As ConnectionKnowledgeProfile,
                                                         evidence As KnowledgeLearnedJoinEvidence,
                                                         catalog As ReportBuilderSchemaCatalog)
        If profile Is Nothing OrElse evidence Is Nothing OrElse profile.JoinRules Is Nothing Then
            Return
        End If

        Dim candidateRule = BuildJoinRuleFromLearnedEvidence(evidence)
        Dim resolutionError As String = Nothing
        ' The candidate is canonicalized against the catalog before any signature is compared. If
        ' it cannot be resolved, no rule is touched, and resolutionError is discarded.
        If Not ConnectionKnowledgeMaintenanceService.TryCanonicalizeJoinRule(candidateRule, catalog, resolutionError) Then
            evidence.State = "observed"
            Return
        End If

        Dim candidateSignature = BuildJoinRuleSignature(candidateRule)
        ' A blank signature returns without changing State, so the evidence keeps whatever state
        ' it already had.
        If String.IsNullOrWhiteSpace(candidateSignature) Then
            Return
        End If

        ' Each existing rule's signature is recomputed on every lookup and compared
        ' case-insensitively with the canonicalized candidate.
        Dim existingIndex = profile.JoinRules.FindIndex(Function(item) String.Equals(BuildJoinRuleSignature(item), candidateSignature, StringComparison.OrdinalIgnoreCase))
        If existingIndex >= 0 Then
            Dim existingRule = profile.JoinRules(existingIndex)
            ' The evidence is linked to the matching rule even when that rule is left unchanged
            ' below.
            evidence.PromotedJoinRuleId = existingRule.Id
            Dim existingSource = NormalizeRuleSource(existingRule.Source)
            ' Only rules whose normalized source is learned_suggested or learned_successful_query
            ' can be upgraded here, and only once at least one successful query has been counted.
            ' Rules from any other source are never modified, although the evidence still links to
            ' them.
            If evidence.SuccessfulQueryEvidenceCount > 0 AndAlso
               (String.Equals(existingSource, "learned_suggested", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(existingSource, "learned_successful_query", StringComparison.OrdinalIgnoreCase)) Then
                Dim changed As Boolean = False
                ' Enabling a disabled suggestion also moves its source to
                ' learned_successful_query, so its origin now reads as query-confirmed.
                If Not existingRule.IsEnabled Then
                    existingRule.Source = "learned_successful_query"
                    existingRule.IsEnabled = True
                    existingRule.Notes = MergeNotes(existingRule.Notes, BuildLearnedJoinNotes(evidence,
                                                                                             "Enabled after approved successful query evidence."))
                    changed = True
                End If
                ' A rule that is already enabled but not preferred can still gain preference here
                ' once independent evidence appears.
                If HasIndependentSuccessfulQueryEvidence(evidence) AndAlso Not existingRule.IsPreferred Then
                    existingRule.IsPreferred = True
                    existingRule.Notes = MergeNotes(existingRule.Notes, BuildLearnedJoinNotes(evidence,
                                                                                             "Promoted to preferred after independent approved successful query evidence."))
                    changed = True
                End If
                ' JoinStatement is rebuilt only when a flag changed, so an unchanged rule keeps
                ' its stored statement text.
                If changed Then
                    existingRule.JoinStatement = BuildJoinStatement(existingRule)
                End If
            End If
            ' The state follows the existing rule's enabled flag. A disabled learned_suggested
            ' rule with no successful-query evidence therefore stays "suggested".
            evidence.State = If(existingRule.IsEnabled, "promoted", "suggested")
            Return
        End If

        ' Successful-query evidence outranks imported VDM evidence. For example, counts of 1
        ' success and 5 imports give an enabled, non-preferred rule; 0 successes and 2 imports
        ' give a disabled suggestion; 0 and 1 leave the evidence "observed" with no rule added.
        If evidence.SuccessfulQueryEvidenceCount > 0 Then
            candidateRule.Source = "learned_successful_query"
            candidateRule.IsEnabled = True
            candidateRule.IsPreferred = HasIndependentSuccessfulQueryEvidence(evidence)
            candidateRule.Notes = BuildLearnedJoinNotes(evidence,
                                                        If(candidateRule.IsPreferred,
                                                           "Promoted to preferred after independent approved successful query evidence.",
                                                           "Enabled after approved successful query evidence; independent confirmation is required before preference."))
        ElseIf evidence.ImportedVdmEvidenceCount >= 2 Then
            candidateRule.Source = "learned_suggested"
            candidateRule.IsEnabled = False
            candidateRule.IsPreferred = False
            candidateRule.Notes = BuildLearnedJoinNotes(evidence,
                                                        "Suggested from repeated imported VDM report evidence. Review before enabling.")
        Else
            evidence.State = "observed"
            Return
        End If

        ' The builder's DiscoveredAtUtc default is replaced with the evidence's first-seen time.
        candidateRule.DiscoveredAtUtc = evidence.FirstSeenAtUtc
        candidateRule.JoinStatement = BuildJoinStatement(candidateRule)

        ' The Id and enabled state are read from the rule UpsertJoinRule returns, not from
        ' candidateRule, so the evidence points at whatever rule the profile actually holds.
        Dim persistedRule = UpsertJoinRule(profile.JoinRules, candidateRule)
        evidence.PromotedJoinRuleId = persistedRule.Id
        evidence.State = If(persistedRule.IsEnabled, "promoted", "suggested")
    End Sub

    ''' <summary>
    ''' Independence needs at least two counted successes and either two or more distinct non-blank
    ''' source IDs among successful_query sources, or no successful_query sources recorded at all.
    ''' Example: a count of 3 with source IDs "a", "A" and "" gives one distinct ID, so False; a
    ''' count of 2 with no recorded success sources gives True.
    ''' </summary>
    Friend Shared Function HasIndependentSuccessfulQueryEvidence(evidence As KnowledgeLearnedJoinEvidence) As Boolean
        If evidence Is Nothing OrElse evidence.SuccessfulQueryEvidenceCount < 2 Then
            Return False
        End If

        ' When Sources is Nothing it is treated as empty, which sends the check to the count-only
        ' fallback below.
        Dim successSources = If(evidence.Sources, New List(Of KnowledgeLearnedJoinSource)()) _
            .Where(Function(source) source IsNot Nothing AndAlso
                   String.Equals(NormalizeLearnedJoinSourceKind(source.SourceKind), "successful_query", StringComparison.OrdinalIgnoreCase)) _
            .ToList()
        ' Source IDs are trimmed and compared case-insensitively, and blank IDs are dropped.
        ' Repeated sightings from one source therefore never count as independent.
        Dim distinctSuccessSources = successSources _
            .Select(Function(source) If(source.SourceId, "").Trim()) _
            .Where(Function(sourceId) Not String.IsNullOrWhiteSpace(sourceId)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .Count()
        If distinctSuccessSources >= 2 Then
            Return True
        End If

        ' This fallback applies only when no success source is recorded. If success sources exist
        ' but share one ID, the result stays False whatever the count.
        Return successSources.Count = 0 AndAlso evidence.SuccessfulQueryEvidenceCount >= 2
    End Function

    ''' <summary>
    ''' The new evidence starts as "observed" with confidence 0. Only the normalized endpoint fields
    ''' are carried over from the rule; JoinStatement is blanked before the signature is built.
    ''' </summary>
    Private Shared Function BuildLearnedJoinEvidence(rule As KnowledgeJoinRule) As KnowledgeLearnedJoinEvidence
        Dim normalizedRule = CloneJoinRule(rule)
        normalizedRule.FromTable = If(normalizedRule.FromTable, "").Trim()
        normalizedRule.FromColumn = If(normalizedRule.FromColumn, "").Trim()
        normalizedRule.ToTable = If(normalizedRule.ToTable, "").Trim()
        normalizedRule.ToColumn = If(normalizedRule.ToColumn, "").Trim()
        normalizedRule.JoinType = NormalizeJoinType(normalizedRule.JoinType)
        normalizedRule.JoinStatement = ""

        Return New KnowledgeLearnedJoinEvidence With {
            .Signature = BuildJoinRuleSignature(normalizedRule),
            .FromTable = normalizedRule.FromTable,
            .FromColumn = normalizedRule.FromColumn,
            .JoinType = normalizedRule.JoinType,
            .ToTable = normalizedRule.ToTable,
            .ToColumn = normalizedRule.ToColumn,
            .State = "observed",
            .ConfidenceScore = 0
        }
    End Function

    ''' <summary>
    ''' The candidate starts as a disabled, non-preferred rule with source "learned".
    ''' PromoteLearnedJoinEvidenceIfReady overwrites these flags and the source. An unset first-seen
    ''' time (MinValue) is replaced with the current UTC time.
    ''' </summary>
    Private Shared Function BuildJoinRuleFromLearnedEvidence(evidence As KnowledgeLearnedJoinEvidence) As KnowledgeJoinRule
        Return New KnowledgeJoinRule With {
            .Source = "learned",
            .FromTable = If(evidence.FromTable, "").Trim(),
            .FromColumn = If(evidence.FromColumn, "").Trim(),
            .JoinType = NormalizeJoinType(evidence.JoinType),
            .ToTable = If(evidence.ToTable, "").Trim(),
            .ToColumn = If(evidence.ToColumn, "").Trim(),
            .AppliesWhen = "Use when the query needs both tables and no more specific profile guidance overrides this relationship.",
            .IsEnabled = False,
            .IsPreferred = False,
            .DiscoveredAtUtc = If(evidence.FirstSeenAtUtc = DateTime.MinValue, DateTime.UtcNow, evidence.FirstSeenAtUtc)
        }
    End Function

    ''' <summary>
    ''' Returns candidate join rules from one SQL text: every JOIN…ON clause and the first WHERE
    ''' clause are scanned for column equalities. WHERE equalities are treated as inner joins.
    ''' Comments are stripped first. Blank or comment-only SQL returns an empty list, and duplicate
    ''' signatures are removed at the end.
    ''' </summary>
    Private Shared Function ExtractLearnedJoinRules(sql As String) As List(Of KnowledgeJoinRule)
        Dim sanitizedSql = StripSqlComments(sql)
        If String.IsNullOrWhiteSpace(sanitizedSql) Then
            Return New List(Of KnowledgeJoinRule)()
        End If

        ' The alias map is built once over the whole comment-free text and shared by every clause
        ' scanned below.
        Dim aliasMap = BuildSqlAliasMap(sanitizedSql)
        Dim rules As New List(Of KnowledgeJoinRule)()
        ' A table reference is one to three dot-separated parts, each bracketed, double-quoted or
        ' a bare word.
        Const tableReferencePattern As String =
            "(?:\[[^\]]+\]|""[^""]+""|[A-Za-z0-9_$#]+)(?:\.(?:\[[^\]]+\]|""[^""]+""|[A-Za-z0-9_$#]+)){0,2}"
        ' The lazy conditions group stops at the next JOIN, WHERE, GROUP BY, ORDER BY, HAVING or
        ' the end of the text. Example: "JOIN B b ON b.AId = a.Id LEFT JOIN C c ON c.BId = b.Id
        ' WHERE …" yields two matches, with conditions "b.AId = a.Id " and "c.BId = b.Id ". A JOIN
        ' with no ON clause does not match at that position.
        Dim joinPattern As String =
            "\b(?<joinType>(?:INNER|LEFT|RIGHT|FULL|CROSS)?\s*(?:OUTER\s+)?JOIN)\s+" &
            "(?<table>" & tableReferencePattern & ")" &
            "(?:\s+(?:AS\s+)?(?<alias>(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)))?" &
            "\s+ON\s+(?<conditions>.*?)" &
            "(?=\b(?:INNER|LEFT|RIGHT|FULL|CROSS)?\s*(?:OUTER\s+)?JOIN\b|\bWHERE\b|\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|$)"

        ' Singleline lets a condition span line breaks. The captured join type may be bare "JOIN"
        ' or include OUTER, and NormalizeJoinType maps it before each rule is built.
        For Each joinMatch As Match In Regex.Matches(sanitizedSql, joinPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            AddComparisonJoinRules(rules, aliasMap, joinMatch.Groups("conditions").Value, NormalizeJoinType(joinMatch.Groups("joinType").Value))
        Next

        ' Regex.Match returns only the first WHERE, so equalities in any later WHERE clause in the
        ' text are not scanned here.
        Dim whereMatch = Regex.Match(sanitizedSql, "\bWHERE\b\s+(?<conditions>.*?)(?=\bGROUP\s+BY\b|\bORDER\s+BY\b|\bHAVING\b|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If whereMatch.Success Then
            AddComparisonJoinRules(rules, aliasMap, whereMatch.Groups("conditions").Value, "INNER JOIN")
        End If

        Return DeduplicateLearnedJoinRules(rules)
    End Function

    ''' <summary>
    ''' Adds a rule for each "prefix.column = prefix.column" comparison in the condition text. The
    ''' left side becomes From and the right side becomes To, as written. A comparison is skipped
    ''' when any part is blank or both prefixes resolve to the same table, which also drops
    ''' self-joins written with two aliases of one table.
    ''' </summary>
    Private Shared Sub AddComparisonJoinRules(rules As List(Of KnowledgeJoinRule),
                                              aliasMap As Dictionary(Of String, String),
                                              conditionText As String,
                                              joinType As String)
        If rules Is Nothing OrElse String.IsNullOrWhiteSpace(conditionText) Then
            Return
        End If

        ' Here an identifier must start with a letter or underscore, so numeric literals such as
        ' 1.5 = 2.0 never match as column comparisons.
        Const identifierPattern As String = "(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)"
        ' The prefix allows up to three parts before the column. For "s.dbo.T.Col" the left group
        ' takes "s.dbo.T" and the column is "Col".
        Dim qualifiedPrefixPattern As String = $"{identifierPattern}(?:\.{identifierPattern}){{0,2}}"
        Dim comparisonPattern As String =
            $"(?<left>{qualifiedPrefixPattern})\.(?<leftColumn>{identifierPattern})\s*=\s*" &
            $"(?<right>{qualifiedPrefixPattern})\.(?<rightColumn>{identifierPattern})"

        For Each comparisonMatch As Match In Regex.Matches(conditionText, comparisonPattern, RegexOptions.IgnoreCase)
            ' Each prefix is resolved through the alias map, so "o.Id" is stored under the table
            ' that alias o was registered for.
            Dim leftTable = ResolveSqlTableReference(aliasMap, comparisonMatch.Groups("left").Value)
            Dim rightTable = ResolveSqlTableReference(aliasMap, comparisonMatch.Groups("right").Value)
            Dim leftColumn = CleanSqlIdentifier(comparisonMatch.Groups("leftColumn").Value)
            Dim rightColumn = CleanSqlIdentifier(comparisonMatch.Groups("rightColumn").Value)

            ' The same-table test ignores case, matching the case-insensitive alias map.
            If Not String.IsNullOrWhiteSpace(leftTable) AndAlso
               Not String.IsNullOrWhiteSpace(rightTable) AndAlso
               Not String.IsNullOrWhiteSpace(leftColumn) AndAlso
               Not String.IsNullOrWhiteSpace(rightColumn) AndAlso
               Not String.Equals(leftTable, rightTable, StringComparison.OrdinalIgnoreCase) Then
                rules.Add(New KnowledgeJoinRule With {
                    .Source = "learned",
                    .FromTable = leftTable,
                    .FromColumn = leftColumn,
                    .JoinType = NormalizeJoinType(joinType),
                    .ToTable = rightTable,
                    .ToColumn = rightColumn,
                    .IsEnabled = False,
                    .IsPreferred = False
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Registers each table that directly follows FROM or JOIN under three keys: its full name, its
    ''' last segment, and its explicit alias if it has one. Because AddAlias never overwrites, the
    ''' earliest table wins when two tables share a last segment or an alias.
    ''' </summary>
    Private Shared Function BuildSqlAliasMap(sql As String) As Dictionary(Of String, String)
        Dim aliasMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Const tableReferencePattern As String =
            "(?:\[[^\]]+\]|""[^""]+""|[A-Za-z0-9_$#]+)(?:\.(?:\[[^\]]+\]|""[^""]+""|[A-Za-z0-9_$#]+)){0,2}"
        Const tablePattern As String = "\b(?:FROM|JOIN)\s+" &
                                       "(?<table>" & tableReferencePattern & ")" &
                                       "(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)))?"

        For Each tableMatch As Match In Regex.Matches(sql, tablePattern, RegexOptions.IgnoreCase)
            Dim tableName = CleanSqlCompositeIdentifier(tableMatch.Groups("table").Value)
            If String.IsNullOrWhiteSpace(tableName) Then
                Continue For
            End If

            AddAlias(aliasMap, tableName, tableName)
            ' Registering the last segment lets a reference like "Orders.Id" resolve to the
            ' schema-qualified name that appeared after FROM.
            AddAlias(aliasMap, GetIdentifierTail(tableName), tableName)

            Dim aliasName = CleanSqlIdentifier(tableMatch.Groups("alias").Value)
            If Not String.IsNullOrWhiteSpace(aliasName) AndAlso
               Not IsSqlClauseKeyword(aliasName) Then
                AddAlias(aliasMap, aliasName, tableName)
            End If
        Next

        Return aliasMap
    End Function

    ''' <summary>
    ''' Keys are compared case-insensitively through the dictionary's comparer. A Nothing
    ''' dictionary, or a blank alias or table after cleaning, is ignored.
    ''' </summary>
    Private Shared Sub AddAlias(aliases As Dictionary(Of String, String), aliasName As String, tableName As String)
        Dim normalizedAlias = CleanSqlIdentifier(aliasName)
        Dim normalizedTable = CleanSqlCompositeIdentifier(tableName)
        If aliases Is Nothing OrElse
           String.IsNullOrWhiteSpace(normalizedAlias) OrElse
           String.IsNullOrWhiteSpace(normalizedTable) Then
            Return
        End If

        ' First registration wins, so later tables cannot redirect an alias that is already
        ' mapped.
        If Not aliases.ContainsKey(normalizedAlias) Then
            aliases(normalizedAlias) = normalizedTable
        End If
    End Sub

    ''' <summary>
    ''' Returns the mapped table for an alias or name, or the cleaned text itself when there is no
    ''' entry, so unregistered references still produce a table name. Blank input yields "".
    ''' </summary>
    Private Shared Function ResolveSqlTableReference(aliasMap As Dictionary(Of String, String), value As String) As String
        Dim normalizedValue = CleanSqlCompositeIdentifier(value)
        If String.IsNullOrWhiteSpace(normalizedValue) Then
            Return ""
        End If

        Dim resolvedTable As String = Nothing
        If aliasMap IsNot Nothing AndAlso
           aliasMap.TryGetValue(normalizedValue, resolvedTable) Then
            Return resolvedTable
        End If

        Return normalizedValue
    End Function

    ''' <summary>
    ''' Keeps the first rule per case-insensitive signature and drops Nothing entries and blank
    ''' signatures. Order is preserved, so a rule from a JOIN clause comes before any duplicate
    ''' found in the WHERE clause. Signatures are recomputed for every comparison.
    ''' </summary>
    Private Shared Function DeduplicateLearnedJoinRules(rules As IEnumerable(Of KnowledgeJoinRule)) As List(Of KnowledgeJoinRule)
        Dim results As New List(Of KnowledgeJoinRule)()
        If rules Is Nothing Then
            Return results
        End If

        For Each rule In rules
            If rule Is Nothing OrElse String.IsNullOrWhiteSpace(BuildJoinRuleSignature(rule)) Then
                Continue For
            End If
            If Not results.Any(Function(existing) String.Equals(BuildJoinRuleSignature(existing),
                                                                BuildJoinRuleSignature(rule),
                                                                StringComparison.OrdinalIgnoreCase)) Then
                results.Add(rule)
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Throws on Nothing arguments. A VDM report with a view name is matched by view name first;
    ''' failing that, any report is matched by equal source kind and normalized SQL signature. A
    ''' match is merged into its slot and returned directly. A new report is cloned, gets a 32-digit
    ''' GUID Id if blank, and is appended at the end of the list, unlike the other upserts, which
    ''' insert at the front.
    ''' </summary>
    Public Shared Function UpsertExampleReport(existingReports As List(Of KnowledgeExampleReport),
                                               exampleReport As KnowledgeExampleReport) As KnowledgeExampleReport
        If existingReports Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingReports))
        End If
        If exampleReport Is Nothing Then
            Throw New ArgumentNullException(NameOf(exampleReport))
        End If

        Dim matchIndex As Integer = -1
        Dim sourceKind = NormalizeExampleSourceKind(exampleReport.SourceKind)
        Dim sourceViewName = If(exampleReport.SourceViewName, "").Trim()

        If String.Equals(sourceKind, "vdm", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(sourceViewName) Then
            matchIndex = existingReports.FindIndex(Function(item)
                                                       Return String.Equals(NormalizeExampleSourceKind(item.SourceKind), "vdm", StringComparison.OrdinalIgnoreCase) AndAlso
                                                              String.Equals(If(item.SourceViewName, "").Trim(), sourceViewName, StringComparison.OrdinalIgnoreCase)
                                                   End Function)
        End If

        ' This SQL-based lookup also runs when a VDM report's view name found no match, so a
        ' renamed view can still merge by its SQL.
        If matchIndex < 0 Then
            matchIndex = existingReports.FindIndex(Function(item)
                                                       Return String.Equals(NormalizeExampleSourceKind(item.SourceKind), sourceKind, StringComparison.OrdinalIgnoreCase) AndAlso
                                                              String.Equals(NormalizeExampleSqlSignature(item.SqlTemplate), NormalizeExampleSqlSignature(exampleReport.SqlTemplate), StringComparison.OrdinalIgnoreCase)
                                                   End Function)
        End If

        If matchIndex >= 0 Then
            Dim existingId = existingReports(matchIndex).Id
            Dim mergedReport = MergeExampleReports(existingReports(matchIndex), exampleReport)
            ' The stored report keeps the existing Id whatever Id the merge produced.
            mergedReport.Id = existingId
            existingReports(matchIndex) = mergedReport
            Return mergedReport
        End If

        Dim newReport = CloneExampleReport(exampleReport)
        newReport.Id = If(String.IsNullOrWhiteSpace(newReport.Id), Guid.NewGuid().ToString("N"), newReport.Id)
        existingReports.Add(newReport)
        Return newReport
    End Function

    ''' <summary>
    ''' Matching goes in three tiers: equal normalized SQL, then equal pattern signature, then equal
    ''' output-shape signature. A later tier runs only when the earlier ones found nothing and its
    ''' own signature is non-blank. Signatures of stored items are recomputed on each lookup rather
    ''' than read from their fields.
    ''' </summary>
    Public Shared Function UpsertSuccessfulQuery(existingQueries As List(Of KnowledgeSuccessfulQuery),
                                                 successfulQuery As KnowledgeSuccessfulQuery) As KnowledgeSuccessfulQuery
        If existingQueries Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingQueries))
        End If
        If successfulQuery Is Nothing Then
            Throw New ArgumentNullException(NameOf(successfulQuery))
        End If

        Dim sqlSignature = NormalizeExampleSqlSignature(successfulQuery.Sql)
        Dim patternSignature = BuildSuccessfulQueryPatternSignature(successfulQuery)
        Dim shapeSignature = BuildSuccessfulQueryShapeSignature(successfulQuery)
        Dim matchedByPattern As Boolean = False
        Dim matchedByShape As Boolean = False
        Dim matchIndex = existingQueries.FindIndex(Function(item)
                                                       Return String.Equals(NormalizeExampleSqlSignature(item.Sql), sqlSignature, StringComparison.OrdinalIgnoreCase)
                                                   End Function)
        If matchIndex < 0 AndAlso Not String.IsNullOrWhiteSpace(patternSignature) Then
            matchIndex = existingQueries.FindIndex(Function(item)
                                                       Return String.Equals(BuildSuccessfulQueryPatternSignature(item), patternSignature, StringComparison.OrdinalIgnoreCase)
                                                   End Function)
            matchedByPattern = matchIndex >= 0
        End If
        If matchIndex < 0 AndAlso Not String.IsNullOrWhiteSpace(shapeSignature) Then
            matchIndex = existingQueries.FindIndex(Function(item)
                                                       Return String.Equals(BuildSuccessfulQueryShapeSignature(item), shapeSignature, StringComparison.OrdinalIgnoreCase)
                                                   End Function)
            matchedByShape = matchIndex >= 0
        End If

        If matchIndex >= 0 Then
            ' A match found through pattern or shape with different SQL is passed to the merge as
            ' a variant. Example: two queries that differ only in a filter value but share a
            ' pattern signature merge with treatAsVariant True.
            Dim treatAsVariant = (matchedByPattern OrElse matchedByShape) AndAlso
                                 Not String.Equals(NormalizeExampleSqlSignature(existingQueries(matchIndex).Sql), sqlSignature, StringComparison.OrdinalIgnoreCase)
            Dim mergedReport = MergeSuccessfulQueries(existingQueries(matchIndex), successfulQuery, treatAsVariant)
            existingQueries(matchIndex) = mergedReport
            ' The merge branch returns a clone of the stored query, while the insert branch
            ' returns the stored object itself.
            Return CloneSuccessfulQuery(mergedReport)
        End If

        ' New queries are normalized before storage. Ids and timestamps get defaults, with
        ' LastUsedAtUtc defaulting to the creation time. Counts become at least 1, and confidence
        ' is clamped to 0–1 (1.4 becomes 1.0, -0.2 becomes 0.0).
        Dim newQuery = CloneSuccessfulQuery(successfulQuery)
        newQuery.Id = If(String.IsNullOrWhiteSpace(newQuery.Id), Guid.NewGuid().ToString("N"), newQuery.Id)
        newQuery.CreatedAtUtc = If(newQuery.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, newQuery.CreatedAtUtc)
        newQuery.LastUsedAtUtc = If(newQuery.LastUsedAtUtc = DateTime.MinValue, newQuery.CreatedAtUtc, newQuery.LastUsedAtUtc)
        newQuery.UseCount = Math.Max(1, newQuery.UseCount)
        newQuery.VariantCount = Math.Max(1, newQuery.VariantCount)
        newQuery.ResultColumns = NormalizeResultColumns(newQuery.ResultColumns)
        ' PatternSignature and LastSeenFilterSummary are always recomputed, whereas the request,
        ' output-shape and join-skeleton signatures are derived only when the incoming value is
        ' blank.
        newQuery.PatternSignature = BuildSuccessfulQueryPatternSignature(newQuery)
        newQuery.LastSeenFilterSummary = ExtractFilterShape(newQuery.Sql)
        newQuery.RequestSignature = If(String.IsNullOrWhiteSpace(newQuery.RequestSignature), BuildRequestSignature(newQuery.UserRequest), newQuery.RequestSignature)
        newQuery.OutputShapeSignature = If(String.IsNullOrWhiteSpace(newQuery.OutputShapeSignature), BuildSuccessfulQueryShapeSignature(newQuery), newQuery.OutputShapeSignature)
        newQuery.JoinSkeletonSignature = If(String.IsNullOrWhiteSpace(newQuery.JoinSkeletonSignature), BuildSuccessfulQueryJoinSkeletonSignature(newQuery.Sql), newQuery.JoinSkeletonSignature)
        newQuery.ConfidenceScore = Math.Max(0.0, Math.Min(1.0, newQuery.ConfidenceScore))
        newQuery.Parameters = CloneKnowledgeParameters(newQuery.Parameters)
        If newQuery.ValidationHistory Is Nothing Then
            newQuery.ValidationHistory = New List(Of KnowledgeSuccessfulQueryValidationEvent)()
        End If
        ' The newest query goes to the front of the list.
        existingQueries.Insert(0, newQuery)
        Return newQuery
    End Function

    ''' <summary>
    ''' Stores or merges a repair lesson and always returns a clone. Existing lessons are matched on
    ''' their stored Signature field against a signature computed from the incoming lesson.
    ''' </summary>
    Public Shared Function UpsertRepairLesson(existingLessons As List(Of KnowledgeRepairLesson),
                                              repairLesson As KnowledgeRepairLesson) As KnowledgeRepairLesson
        If existingLessons Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingLessons))
        End If
        If repairLesson Is Nothing Then
            Throw New ArgumentNullException(NameOf(repairLesson))
        End If
        ' A lesson whose trimmed validation source is validated_execution but whose validation
        ' returned zero or fewer rows is rejected with Nothing and nothing is stored. Other
        ' sources with zero rows pass.
        If String.Equals(If(repairLesson.ValidationSource, "").Trim(), "validated_execution", StringComparison.OrdinalIgnoreCase) AndAlso
           repairLesson.ValidationResultRowCount <= 0 Then
            Return Nothing
        End If

        Dim signature = BuildRepairLessonSignature(repairLesson)
        Dim matchIndex = existingLessons.FindIndex(Function(item)
                                                        Return String.Equals(item.Signature, signature, StringComparison.OrdinalIgnoreCase)
                                                    End Function)
        If matchIndex >= 0 Then
            Dim mergedLesson = MergeRepairLessons(existingLessons(matchIndex), repairLesson)
            existingLessons(matchIndex) = mergedLesson
            Return CloneRepairLesson(mergedLesson)
        End If

        Dim newLesson = CloneRepairLesson(repairLesson)
        ' As in the other upserts, defaults fill unset values only: Id, timestamps, an evidence
        ' count of at least 1, and confidence clamped to 0–1.
        newLesson.Id = If(String.IsNullOrWhiteSpace(newLesson.Id), Guid.NewGuid().ToString("N"), newLesson.Id)
        newLesson.CreatedAtUtc = If(newLesson.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, newLesson.CreatedAtUtc)
        newLesson.LastUsedAtUtc = If(newLesson.LastUsedAtUtc = DateTime.MinValue, newLesson.CreatedAtUtc, newLesson.LastUsedAtUtc)
        newLesson.EvidenceCount = Math.Max(1, newLesson.EvidenceCount)
        newLesson.ConfidenceScore = Math.Max(0.0, Math.Min(1.0, newLesson.ConfidenceScore))
        ' A supplied request signature is trimmed; otherwise one is derived from
        ' ValidatorIssueSummary.
        newLesson.SourceRequestSignature = If(String.IsNullOrWhiteSpace(newLesson.SourceRequestSignature),
                                              BuildRequestSignature(newLesson.ValidatorIssueSummary),
                                              newLesson.SourceRequestSignature.Trim())
        existingLessons.Insert(0, newLesson)
        Return CloneRepairLesson(newLesson)
    End Function

    ''' <summary>
    ''' Returns Nothing without storing anything when the record's signature is blank. Otherwise it
    ''' merges on a stored-Signature match or inserts a defaulted clone at the front, returning a
    ''' clone either way.
    ''' </summary>
    Public Shared Function UpsertRetrievalOutcomeRecord(existingRecords As List(Of KnowledgeRetrievalOutcomeRecord),
                                                        outcomeRecord As KnowledgeRetrievalOutcomeRecord) As KnowledgeRetrievalOutcomeRecord
        If existingRecords Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingRecords))
        End If
        If outcomeRecord Is Nothing Then
            Throw New ArgumentNullException(NameOf(outcomeRecord))
        End If

        Dim signature = BuildRetrievalOutcomeSignature(outcomeRecord)
        If String.IsNullOrWhiteSpace(signature) Then
            Return Nothing
        End If

        Dim matchIndex = existingRecords.FindIndex(Function(item)
                                                        Return String.Equals(item.Signature, signature, StringComparison.OrdinalIgnoreCase)
                                                    End Function)
        If matchIndex >= 0 Then
            Dim mergedRecord = MergeRetrievalOutcomeRecords(existingRecords(matchIndex), outcomeRecord)
            existingRecords(matchIndex) = mergedRecord
            Return CloneRetrievalOutcomeRecord(mergedRecord)
        End If

        Dim newRecord = CloneRetrievalOutcomeRecord(outcomeRecord)
        newRecord.Id = If(String.IsNullOrWhiteSpace(newRecord.Id), Guid.NewGuid().ToString("N"), newRecord.Id)
        newRecord.FirstSeenAtUtc = If(newRecord.FirstSeenAtUtc = DateTime.MinValue, DateTime.UtcNow, newRecord.FirstSeenAtUtc)
        ' LastSeenAtUtc defaults to the possibly just-defaulted FirstSeenAtUtc, so a new record
        ' never keeps MinValue in either field.
        newRecord.LastSeenAtUtc = If(newRecord.LastSeenAtUtc = DateTime.MinValue, newRecord.FirstSeenAtUtc, newRecord.LastSeenAtUtc)
        newRecord.EvidenceCount = Math.Max(1, newRecord.EvidenceCount)
        existingRecords.Insert(0, newRecord)
        Return CloneRetrievalOutcomeRecord(newRecord)
    End Function

    ''' <summary>
    ''' Unlike retrieval outcomes, a blank signature is not rejected here, so candidates with blank
    ''' signatures match one another. New candidates get their kind and state normalized and their
    ''' confidence clamped to 0–1.
    ''' </summary>
    Public Shared Function UpsertLearningCandidate(existingCandidates As List(Of KnowledgeLearningCandidate),
                                                   candidate As KnowledgeLearningCandidate) As KnowledgeLearningCandidate
        If existingCandidates Is Nothing Then
            Throw New ArgumentNullException(NameOf(existingCandidates))
        End If
        If candidate Is Nothing Then
            Throw New ArgumentNullException(NameOf(candidate))
        End If

        Dim signature = BuildLearningCandidateSignature(candidate)
        Dim matchIndex = existingCandidates.FindIndex(Function(item)
                                                           Return String.Equals(item.Signature, signature, StringComparison.OrdinalIgnoreCase)
                                                       End Function)
        If matchIndex >= 0 Then
            Dim mergedCandidate = MergeLearningCandidates(existingCandidates(matchIndex), candidate)
            existingCandidates(matchIndex) = mergedCandidate
            Return CloneLearningCandidate(mergedCandidate)
        End If

        Dim newCandidate = CloneLearningCandidate(candidate)
        newCandidate.Id = If(String.IsNullOrWhiteSpace(newCandidate.Id), Guid.NewGuid().ToString("N"), newCandidate.Id)
        newCandidate.CreatedAtUtc = If(newCandidate.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, newCandidate.CreatedAtUtc)
        ' LastObservedAtUtc falls back to the creation time so a new candidate always has an
        ' observation time.
        newCandidate.LastObservedAtUtc = If(newCandidate.LastObservedAtUtc = DateTime.MinValue, newCandidate.CreatedAtUtc, newCandidate.LastObservedAtUtc)
        newCandidate.EvidenceCount = Math.Max(1, newCandidate.EvidenceCount)
        newCandidate.CandidateKind = NormalizeLearningCandidateKind(newCandidate.CandidateKind)
        newCandidate.State = NormalizeLearningCandidateState(newCandidate.State)
        newCandidate.ConfidenceScore = Math.Max(0.0, Math.Min(1.0, newCandidate.ConfidenceScore))
        existingCandidates.Insert(0, newCandidate)
        Return CloneLearningCandidate(newCandidate)
    End Function
End Class
