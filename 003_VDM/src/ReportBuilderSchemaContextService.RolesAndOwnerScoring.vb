' Reads free-text report requests into token signals on a SchemaRequestConcepts and classifies
' schema tables and columns into roles using regex tests over normalized names and descriptions.
' It also scores candidate owner tables for a requested token and adds weighted join edges to the
' semantic catalog. The filter parser fills FilterTokens, SubjectTokens and FilterTokenOwners.
' ResolvePreferredOwnerTokens and ScoreOwnerCandidate then read those sets, so parsing must run
' before scoring. The table roles named here drive the blocked-role penalty and the selection
' ranking. Join edges get confidence 100 or 90 from saved rules, 85 from successful queries, and a
' scaled value from catalog relationships.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Runs three independent keyword tests, so one text can add all three groups. For example,
    ''' "demographics with address" adds the general/info/name/address variants and then the address
    ''' variants again; the target set absorbs the duplicates. "profile" or "details" alone also
    ''' triggers the first group.
    ''' </summary>
    Private Shared Sub AddTableSubjectSignals(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))
        ' Returns without touching the concepts when there is no concepts object or the text is
        ' blank.
        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return

        If Regex.IsMatch(text, "\b(?:demographic|demographics|general\s+(?:info|information)|basic\s+(?:info|information)|profile|details)\b", RegexOptions.IgnoreCase) Then
            AddTableSubjectSignalVariants(concepts.TableSubjectSignals, vocabulary, "general", "information", "info", "inf", "name", "address")
        End If

        If Regex.IsMatch(text, "\b(?:address|addresses|addr)\b", RegexOptions.IgnoreCase) Then
            AddTableSubjectSignalVariants(concepts.TableSubjectSignals, vocabulary, "address", "addr")
        End If

        If Regex.IsMatch(text, "\b(?:name|names|first\s+name|last\s+name)\b", RegexOptions.IgnoreCase) Then
            AddTableSubjectSignalVariants(concepts.TableSubjectSignals, vocabulary, "name", "nam", "first", "last")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when some value's vocabulary entry contains at least two of the normalized
    ''' values. The token itself counts if its entry lists it. For example, values "addr" and
    ''' "address" with vocabulary("addr") = {addr, address, street} give an overlap of 2, so the
    ''' result is True.
    ''' </summary>
    Private Shared Function HasSchemaVocabularyBridge(
        vocabulary As Dictionary(Of String, HashSet(Of String)),
        ParamArray values() As String) As Boolean
        If vocabulary Is Nothing OrElse values Is Nothing OrElse values.Length = 0 Then
            Return False
        End If

        ' Normalizing and then deduplicating without regard to case means "Name" and "name"
        ' collapse to one entry. That fails the two-value minimum, so the method returns False.
        Dim normalizedValues = New HashSet(Of String)(values.Select(Function(value) NormalizeIdentifier(value)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)), StringComparer.OrdinalIgnoreCase)
        If normalizedValues.Count < 2 Then Return False

        For Each token In normalizedValues
            Dim semanticVariants As HashSet(Of String) = Nothing
            If Not vocabulary.TryGetValue(token, semanticVariants) OrElse semanticVariants Is Nothing Then Continue For

            Dim overlap = 0
            For Each semanticVariant In semanticVariants
                If normalizedValues.Contains(semanticVariant) Then
                    overlap += 1
                End If
            Next

            If overlap >= 2 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Expands each value through GetSemanticVariants and drops blank results and stop words. A
    ''' null target or null value list makes the call do nothing.
    ''' </summary>
    Private Shared Sub AddTableSubjectSignalVariants(
        target As HashSet(Of String),
        vocabulary As Dictionary(Of String, HashSet(Of String)),
        ParamArray values() As String)
        If target Is Nothing OrElse values Is Nothing Then Return

        For Each value In values
            For Each semanticVariant In GetSemanticVariants(value, vocabulary)
                If String.IsNullOrWhiteSpace(semanticVariant) OrElse CommonSchemaStopWords.Contains(semanticVariant) Then Continue For
                target.Add(semanticVariant)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works in two passes, both gated on a comparison keyword. The first pass keeps only measure
    ''' or specialized-domain tokens; these become filter tokens and ownerless filter concepts, and
    ''' measure tokens also become measure concepts. The second pass takes the word after "filter"
    ''' as an entity that owns its own variants.
    ''' </summary>
    Private Shared Sub AddComparisonFilterConcepts(
        text As String,
        concepts As SchemaRequestConcepts,
        vocabulary As Dictionary(Of String, HashSet(Of String)))
        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return
        ' A request such as "total balance" with no comparison word contributes nothing here, even
        ' though "balance" is a measure token.
        If Not Regex.IsMatch(text, "\b(?:filter|where|only|contains|containing|like|greater|less|equal|over|under|above|below)\b", RegexOptions.IgnoreCase) Then Return

        For Each rawToken In ExtractSearchTokens(text)
            Dim normalizedToken = NormalizeIdentifier(rawToken)
            If String.IsNullOrWhiteSpace(normalizedToken) Then Continue For
            ' For "where balance over 500", "balance" passes the measure test. It therefore lands
            ' in FilterTokens, FilterConcepts and MeasureConcepts, while "where" and "over" are
            ' dropped here.
            If Not IsMeasureRequestToken(normalizedToken) AndAlso Not IsSpecializedDomainToken(normalizedToken) Then Continue For

            For Each semanticVariant In GetSemanticVariants(normalizedToken, vocabulary)
                concepts.FilterTokens.Add(semanticVariant)
            Next
            AddFieldConcept(concepts.FilterConcepts, normalizedToken, Nothing, "requested_filter_owner", vocabulary)

            If IsMeasureRequestToken(normalizedToken) Then
                AddFieldConcept(concepts.MeasureConcepts, normalizedToken, Nothing, "requested_measure_filter_owner", vocabulary)
            End If
        Next

        ' Captures the word after "filter", allowing one optional on/by/to in between. For
        ' example, "filter by county" yields "county". The captured word must start with a letter,
        ' so "filter by 2020" produces no match.
        For Each filterMatch As Match In Regex.Matches(text, "\bfilter\s+(?:(?:on|by|to)\s+)?(?<entity>[A-Za-z][A-Za-z0-9_]*)\b", RegexOptions.IgnoreCase)
            Dim filterEntityToken = NormalizeIdentifier(filterMatch.Groups("entity").Value)
            If String.IsNullOrWhiteSpace(filterEntityToken) OrElse CommonSchemaStopWords.Contains(filterEntityToken) Then Continue For

            ' Each variant of the entity is also added to SubjectTokens, so tables whose domain
            ' tokens share one get the +20 subject bonus in ScoreOwnerCandidate.
            Dim ownerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each semanticVariant In GetSemanticVariants(filterEntityToken, vocabulary)
                concepts.FilterTokens.Add(semanticVariant)
                ownerTokens.Add(semanticVariant)
                concepts.SubjectTokens.Add(semanticVariant)
            Next

            ' Each variant is mapped to the whole variant set, itself included. A later lookup by
            ' any variant therefore returns every variant as a preferred owner.
            For Each ownerToken In ownerTokens
                AddConceptOwner(concepts.FilterTokenOwners, ownerToken, ownerTokens)
            Next
            AddFieldConcept(concepts.FilterConcepts, filterEntityToken, ownerTokens, "requested_filter_owner", vocabulary)
        Next
    End Sub

    ''' <summary>
    ''' Merges owners into the set kept for the normalized token and creates that set on first use.
    ''' Repeated calls only accumulate owners, and blank owners after normalization are skipped.
    ''' </summary>
    Private Shared Sub AddConceptOwner(
        ownerMap As Dictionary(Of String, HashSet(Of String)),
        token As String,
        owners As IEnumerable(Of String))
        If ownerMap Is Nothing OrElse String.IsNullOrWhiteSpace(token) OrElse owners Is Nothing Then Return

        Dim normalizedToken = NormalizeIdentifier(token)
        If String.IsNullOrWhiteSpace(normalizedToken) Then Return

        Dim ownerSet As HashSet(Of String) = Nothing
        If Not ownerMap.TryGetValue(normalizedToken, ownerSet) Then
            ownerSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ownerMap(normalizedToken) = ownerSet
        End If

        For Each owner In owners
            Dim normalizedOwner = NormalizeIdentifier(owner)
            If Not String.IsNullOrWhiteSpace(normalizedOwner) Then
                ownerSet.Add(normalizedOwner)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Treats blank tokens, tokens on either shared list, and any token of one or two characters
    ''' (such as "id") as weak. The token is compared as given, without normalization.
    ''' </summary>
    Private Shared Function IsWeakOwnerToken(token As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then Return True
        Return GetWeakSchemaMatchTokens().Contains(token) OrElse
            GetGenericFieldCoverageTokens().Contains(token) OrElse
            token.Length <= 2
    End Function

    ''' <summary>
    ''' Uses the same two intersections that earn the +20 and +30 in ScoreOwnerCandidate. A table is
    ''' anchored if either the subject or the direct domain tokens touch its domain tokens.
    ''' </summary>
    Private Shared Function IsWeakOwnerTokenAnchored(
        table As SchemaSemanticTable,
        concepts As SchemaRequestConcepts) As Boolean
        If table Is Nothing OrElse concepts Is Nothing Then Return False

        Return table.DomainTokens.Intersect(concepts.SubjectTokens, StringComparer.OrdinalIgnoreCase).Any() OrElse
            table.DomainTokens.Intersect(concepts.DirectDomainTokens, StringComparer.OrdinalIgnoreCase).Any()
    End Function

    ''' <summary>
    ''' The first match wins, and name-based tests run before column-based ones. A name containing
    ''' both "history" and "status" becomes EventHistory. The negative lookahead keeps "state" out
    ''' of StatsAggregate.
    ''' </summary>
    Private Shared Function ClassifyTableRole(table As ReportBuilderSchemaTableMetadata) As SchemaTableRole
        If table Is Nothing Then Return SchemaTableRole.Unknown
        Dim normalized = NormalizeIdentifier(String.Format("{0} {1}", table.Key, table.Description))
        ' A null column list counts as empty. A table with no columns and no name hit fails the
        ' Lookup test, which needs an identifier column, and ends as PrimaryEntity.
        Dim columns = If(table.Columns, New List(Of ReportBuilderSchemaColumnMetadata))
        If Regex.IsMatch(normalized, "(audit|logging|log)$|audit|logging") Then Return SchemaTableRole.AuditLog
        If Regex.IsMatch(normalized, "(history|hist|transaction|activity|event|events)") Then Return SchemaTableRole.EventHistory
        If Regex.IsMatch(normalized, "(status|disposition)") Then Return SchemaTableRole.Status
        If Regex.IsMatch(normalized, "(stats|statistics|stat(?!e)|aggregate|summary|rollup)") Then Return SchemaTableRole.StatsAggregate
        If Regex.IsMatch(normalized, "(balance|balances|amounts|metrics|measures|fact)") Then Return SchemaTableRole.MeasureFact
        Dim identifierColumns = columns.Where(Function(column) ClassifyColumnRole(column) = SchemaColumnRole.Identifier OrElse ClassifyColumnRole(column) = SchemaColumnRole.ForeignKeyCandidate).Count()
        Dim entityColumns = columns.Where(Function(column) ClassifyColumnRole(column) = SchemaColumnRole.Name OrElse ClassifyColumnRole(column) = SchemaColumnRole.Address).Count()
        ' Three columns that are all identifiers or key candidates, with no name or address
        ' column, give Relationship. Four columns with one identifier and no name or address fail
        ' the two-identifier rule and fall to Lookup. Any name or address column makes the table
        ' EntityAttribute before Lookup is considered.
        If identifierColumns >= 2 AndAlso entityColumns = 0 AndAlso columns.Count <= 8 Then Return SchemaTableRole.Relationship
        If entityColumns > 0 Then Return SchemaTableRole.EntityAttribute
        If columns.Count <= 6 AndAlso identifierColumns > 0 Then Return SchemaTableRole.Lookup
        Return SchemaTableRole.PrimaryEntity
    End Function

    ''' <summary>
    ''' The checks run in order and the first match wins, with the primary key flag overriding
    ''' everything. The combined text is matched by substring, so a column "openedate" hits Status
    ''' through "open" before the Date test is reached.
    ''' </summary>
    Private Shared Function ClassifyColumnRole(column As ReportBuilderSchemaColumnMetadata) As SchemaColumnRole
        If column Is Nothing Then Return SchemaColumnRole.Unknown
        Dim normalized = NormalizeIdentifier(String.Format("{0} {1}", column.Name, column.Description))
        If column.IsPrimaryKey OrElse Regex.IsMatch(normalized, "(^id$|rowid|guid|uuid|identifier)") Then Return SchemaColumnRole.Identifier
        ' Any name or description ending in id (other than paid), num or number lands here, ahead
        ' of the date, address and name checks.
        If Regex.IsMatch(normalized, "(.*_id$|.*(?<!pa)id$|.*num$|.*number$)") Then Return SchemaColumnRole.ForeignKeyCandidate
        If Regex.IsMatch(normalized, "(audit|createdby|createddate|modifiedby|modifieddate|updatedby|updateddate|timestamp)") Then Return SchemaColumnRole.AuditMetadata
        If Regex.IsMatch(normalized, "(status|statecode|disposition|active|inactive|closed|open)") Then Return SchemaColumnRole.Status
        ' A Date or DateTime logical type counts as a date even when the name says nothing. Names
        ' containing "listed" or "service" count too.
        If column.LogicalType = ReportBuilderLogicalTypeKind.[Date] OrElse column.LogicalType = ReportBuilderLogicalTypeKind.DateTime OrElse
           Regex.IsMatch(normalized, "(date|dte|time|listed|service)") Then Return SchemaColumnRole.[Date]
        If Regex.IsMatch(normalized, "(address|street|city|state|zip|postal|county|country)") Then Return SchemaColumnRole.Address
        If Regex.IsMatch(normalized, "(name|firstname|lastname|fullname|title)") Then Return SchemaColumnRole.Name
        ' Numeric columns that reach this point become Measure when measure-named and Identifier
        ' otherwise. An integer "age" column is therefore classified as Identifier.
        If column.LogicalType = ReportBuilderLogicalTypeKind.Decimal OrElse column.LogicalType = ReportBuilderLogicalTypeKind.Integer Then
            If Regex.IsMatch(normalized, "(amount|amt|balance|bal|total|count|quantity|qty|volume)") Then Return SchemaColumnRole.Measure
            Return SchemaColumnRole.Identifier
        End If
        ' Only non-numeric columns reach this line, so a text-typed "totalamount" becomes Amount
        ' rather than Measure.
        If Regex.IsMatch(normalized, "(amount|amt|balance|bal|total|count|quantity|qty|volume)") Then Return SchemaColumnRole.Amount
        Return SchemaColumnRole.Unknown
    End Function

    ''' <summary>
    ''' Adds bonuses and penalties to a base of 40. Table, column and concepts are dereferenced
    ''' without null checks. For a Name column on a PrimaryEntity table that shares a subject token
    ''' and matches the preferred owners under requested_output_owner: 40+10+20+45+15+10 = 140. A
    ''' blocked-role table that the request does not name loses 100 more.
    ''' </summary>
    Private Shared Function ScoreOwnerCandidate(
        table As SchemaSemanticTable,
        column As SchemaSemanticColumn,
        concepts As SchemaRequestConcepts,
        reason As String,
        token As String) As Integer
        Dim score = 40
        If column.Role <> SchemaColumnRole.Unknown Then score += 10
        If table.DomainTokens.Intersect(concepts.SubjectTokens, StringComparer.OrdinalIgnoreCase).Any() Then score += 20
        If table.DomainTokens.Intersect(concepts.DirectDomainTokens, StringComparer.OrdinalIgnoreCase).Any() Then score += 30

        ' An empty preferred set gives neither bonus nor penalty. A non-empty set that misses the
        ' table costs 35, which swings the score by 80 against a matching table.
        Dim preferredTokens = ResolvePreferredOwnerTokens(concepts, reason, token)
        If preferredTokens.Count > 0 Then
            If table.DomainTokens.Intersect(preferredTokens, StringComparer.OrdinalIgnoreCase).Any() Then
                score += 45
            Else
                score -= 35
            End If
        End If

        If String.Equals(reason, "requested_measure_owner", StringComparison.OrdinalIgnoreCase) Then
            If column.Role = SchemaColumnRole.Measure OrElse column.Role = SchemaColumnRole.Amount Then
                score += 35
            End If
        End If
        ' The bonus equals AmbiguousUnqualifiedColumnMatchTableLimit, so changing that constant
        ' also shifts date-column filter scoring.
        If String.Equals(reason, "requested_filter_owner", StringComparison.OrdinalIgnoreCase) AndAlso column.Role = SchemaColumnRole.[Date] Then
            score += AmbiguousUnqualifiedColumnMatchTableLimit
        End If
        If String.Equals(reason, "requested_output_owner", StringComparison.OrdinalIgnoreCase) Then
            If column.Role = SchemaColumnRole.Name OrElse column.Role = SchemaColumnRole.Address OrElse column.Role = SchemaColumnRole.Identifier Then
                score += 15
            End If
        End If

        ' IsSpecializedDomainRequested returns True for every non-blocked role, but only blocked
        ' roles reach it here.
        If IsBlockedTableRole(table.Role) AndAlso Not IsSpecializedDomainRequested(table.Role, concepts) Then score -= 100
        If table.Role = SchemaTableRole.EntityAttribute OrElse table.Role = SchemaTableRole.PrimaryEntity OrElse table.Role = SchemaTableRole.Relationship Then score += 10

        Return score
    End Function

    ''' <summary>
    ''' The filter reason reads FilterTokenOwners; every other reason, including
    ''' requested_measure_owner, reads OutputTokenOwners. The stored set itself is returned, so
    ''' changing the result changes the map. The token is looked up as given, while AddConceptOwner
    ''' stores normalized keys.
    ''' </summary>
    Private Shared Function ResolvePreferredOwnerTokens(
        concepts As SchemaRequestConcepts,
        reason As String,
        token As String) As HashSet(Of String)
        If concepts Is Nothing OrElse String.IsNullOrWhiteSpace(token) Then
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim ownerSet As HashSet(Of String) = Nothing
        Dim ownerMap = If(String.Equals(reason, "requested_filter_owner", StringComparison.OrdinalIgnoreCase),
            concepts.FilterTokenOwners,
            concepts.OutputTokenOwners)
        If ownerMap IsNot Nothing AndAlso ownerMap.TryGetValue(token, ownerSet) AndAlso ownerSet IsNot Nothing Then
            Return ownerSet
        End If

        Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsBlockedTableRole(role As SchemaTableRole) As Boolean
        Return role = SchemaTableRole.StatsAggregate OrElse
            role = SchemaTableRole.EventHistory OrElse
            role = SchemaTableRole.Status OrElse
            role = SchemaTableRole.AuditLog
    End Function

    ''' <summary>
    ''' Lets a blocked table escape the penalty only when the direct domain tokens name its kind.
    ''' For example, "audit", "log" or "call" does this for AuditLog.
    ''' </summary>
    Private Shared Function IsSpecializedDomainRequested(
        role As SchemaTableRole,
        concepts As SchemaRequestConcepts) As Boolean
        If concepts Is Nothing Then Return False
        Select Case role
            Case SchemaTableRole.StatsAggregate
                Return concepts.DirectDomainTokens.Overlaps({"stats", "statistics", "stat", "aggregate", "summary"})
            Case SchemaTableRole.EventHistory
                Return concepts.DirectDomainTokens.Overlaps({"history", "activity", "event", "events"})
            Case SchemaTableRole.Status
                Return concepts.DirectDomainTokens.Overlaps({"status", "disposition"})
            Case SchemaTableRole.AuditLog
                Return concepts.DirectDomainTokens.Overlaps({"audit", "log", "logging", "call", "calls"})
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' The match is anchored to the whole token and ignores case, so "totals" does not match. A
    ''' null token is treated as empty and returns False.
    ''' </summary>
    Private Shared Function IsMeasureRequestToken(token As String) As Boolean
        Return Regex.IsMatch(If(token, ""), "^(amount|amt|balance|balances|bal|total|count|quantity|qty|volume)$", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function IsSpecializedDomainToken(token As String) As Boolean
        Return Regex.IsMatch(If(token, ""), "^(audit|log|logging|history|activity|event|events|stats|stat|statistics|aggregate|summary|status|disposition)$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Lower values are preferred. Core entity roles rank 0, MeasureFact 1, Lookup 2, and every
    ''' other role, including blocked roles and Unknown, ranks 5.
    ''' </summary>
    Private Shared Function RoleSelectionPriority(role As SchemaTableRole) As Integer
        Select Case role
            Case SchemaTableRole.PrimaryEntity, SchemaTableRole.EntityAttribute, SchemaTableRole.Relationship
                Return 0
            Case SchemaTableRole.MeasureFact
                Return 1
            Case SchemaTableRole.Lookup
                Return 2
            Case Else
                Return 5
        End Select
    End Function

    ''' <summary>
    ''' Only enabled rules become edges, at confidence 100 when preferred and 90 otherwise. A null
    ''' profile or rule list returns early.
    ''' </summary>
    Private Shared Sub AddSavedJoinRuleEdges(
        semanticCatalog As SchemaSemanticCatalog,
        profile As ConnectionKnowledgeProfile)
        If semanticCatalog Is Nothing OrElse profile?.JoinRules Is Nothing Then Return
        For Each joinRule In profile.JoinRules.Where(Function(item) item IsNot Nothing AndAlso item.IsEnabled)
            AddJoinEdge(semanticCatalog, joinRule.FromTable, joinRule.FromColumn, joinRule.ToTable, joinRule.ToColumn, "join_rule", If(joinRule.IsPreferred, 100, 90))
        Next
    End Sub

    ''' <summary>
    ''' Skips disabled queries and blank signatures, then parses each join text.
    ''' "dbo.Customer.Id=dbo.Order.CustomerId" splits on "=" into two sides. The last dot segment of
    ''' each side is the column ("Id"), and the rest ("dbo.Customer") goes through
    ''' ResolveJoinTableKey. A text with other than one "=" or a side without a dot is skipped.
    ''' </summary>
    Private Shared Sub AddSuccessfulQueryJoinEdges(
        semanticCatalog As SchemaSemanticCatalog,
        profile As ConnectionKnowledgeProfile)
        If semanticCatalog Is Nothing OrElse profile?.SuccessfulQueries Is Nothing Then Return
        For Each query In profile.SuccessfulQueries.Where(Function(item) item IsNot Nothing AndAlso Not item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.JoinSkeletonSignature))
            For Each joinText In ExtractJoinSkeletonJoins(query.JoinSkeletonSignature)
                Dim parts = joinText.Split("="c)
                If parts.Length <> 2 Then Continue For
                Dim leftParts = parts(0).Split("."c)
                Dim rightParts = parts(1).Split("."c)
                If leftParts.Length < 2 OrElse rightParts.Length < 2 Then Continue For
                Dim leftColumn = leftParts.Last().Trim()
                Dim rightColumn = rightParts.Last().Trim()
                Dim leftTable = ResolveJoinTableKey(semanticCatalog, String.Join(".", leftParts.Take(leftParts.Length - 1)))
                Dim rightTable = ResolveJoinTableKey(semanticCatalog, String.Join(".", rightParts.Take(rightParts.Length - 1)))
                AddJoinEdge(semanticCatalog, leftTable, leftColumn, rightTable, rightColumn, "successful_query", 85)
            Next
        Next
    End Sub

    Private Shared Sub AddCatalogRelationshipEdges(
        semanticCatalog As SchemaSemanticCatalog,
        catalog As ReportBuilderSchemaCatalog)
        If semanticCatalog Is Nothing OrElse catalog?.Relationships Is Nothing Then Return
        For Each relationship In catalog.Relationships.Where(Function(item) item IsNot Nothing)
            ' Scales a 0–1 confidence to 0–100 and clamps it. For example, 0.8 becomes 80 and 1.7
            ' becomes 100. A value that rounds to 0, such as 0.004, or a negative value falls back
            ' to 75. Math.Round rounds halves to even, so 0.125 gives 12.
            Dim confidence = CInt(Math.Max(0, Math.Min(100, Math.Round(relationship.Confidence * 100))))
            If confidence = 0 Then confidence = 75
            Dim source = If(String.IsNullOrWhiteSpace(relationship.Source), "catalog_relationship", relationship.Source.Trim())
            AddJoinEdge(semanticCatalog, relationship.FromTable, relationship.FromColumn, relationship.ToTable, relationship.ToColumn, source, confidence)
        Next
    End Sub
End Class
