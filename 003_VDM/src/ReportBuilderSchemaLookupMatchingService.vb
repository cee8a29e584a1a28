' Ranks schema catalog entries (table, column, data type and description) against lookup terms and
' returns scored matches whose confidence runs from 1 to 100. NormalizeSchemaLookupTerms turns a
' concept payload into terms, and BuildSchemaLookupTextProfile reduces each candidate field to
' token and compact forms. BuildLocalSchemaLookupMatch then adds up per-term weights from
' ResolveSchemaTermMatchWeight, which picks a scope and scales the 0–5 strength from
' ResolveSchemaTermMatchStrength. BuildMultiRequiredSchemaLookupMatches runs that scorer once per
' required term, prefers tables that cover every required term, and otherwise merges the per-term
' lists. The class holds no state, since every member is Shared. Option Compare Text makes the =
' and Select Case string tests below case-insensitive, while String.Contains and Regex patterns
' without IgnoreCase stay case-sensitive.
Option Compare Text

Friend NotInheritable Class ReportBuilderSchemaLookupMatchingService

    ''' <summary>
    ''' Upper bound on the list returned by BuildMultiRequiredSchemaLookupMatches; in its per-term
    ''' fallback it is also split among the matched required terms, e.g. 250 \ 3 = 83 matches per
    ''' term.
    ''' </summary>
    Private Const MaxSchemaLookupFinalMatches As Integer = 250

    ''' <summary>
    ''' Scores one candidate against all terms. It returns Nothing when a required term misses, when
    ''' nothing matches at all, or when fewer than half of several non-required terms match.
    ''' Otherwise the per-term weights and bonuses are summed, scaled by coverage and clamped to a
    ''' 1–100 confidence, and an exact compact-identifier hit in the description lifts that to at
    ''' least 96.
    ''' </summary>
    Friend Shared Function BuildLocalSchemaLookupMatch(
            candidate As SchemaLookupCandidate,
            lookupTerms As List(Of SchemaLookupTerm),
            connectionName As String) As SchemaLookupResolvedMatch

        If candidate Is Nothing OrElse lookupTerms Is Nothing OrElse lookupTerms.Count = 0 Then
            Return Nothing
        End If

        ' Each field is trimmed and profiled separately so scoped terms can be checked against
        ' that field alone; fullText joins all four fields, including DataType, which has no
        ' profile of its own, as the last-resort scope for any-scoped terms.
        Dim descriptionText As String = If(candidate.Description, "").Trim()
        Dim columnText As String = If(candidate.ColumnName, "").Trim()
        Dim tableText As String = If(candidate.TableName, "").Trim()
        Dim fullText As String = $"{candidate.TableName} {candidate.ColumnName} {candidate.DataType} {candidate.Description}".Trim()
        Dim descriptionProfile As SchemaLookupTextProfile = BuildSchemaLookupTextProfile(descriptionText)
        Dim columnProfile As SchemaLookupTextProfile = BuildSchemaLookupTextProfile(columnText)
        Dim tableProfile As SchemaLookupTextProfile = BuildSchemaLookupTextProfile(tableText)
        Dim fullProfile As SchemaLookupTextProfile = BuildSchemaLookupTextProfile(fullText)

        Dim matchedTerms As New List(Of String)()
        Dim matchedClasses As New List(Of String)()
        Dim matchScore As Integer = 0

        ' Computed up front because the coverage ratio below depends on whether any required term
        ' exists; Nothing entries are excluded here.
        Dim requiredTermSet As List(Of SchemaLookupTerm) = lookupTerms.
            Where(Function(lookupTerm) lookupTerm IsNot Nothing AndAlso lookupTerm.Required).
            ToList()

        For Each lookupTerm In lookupTerms
            Dim matchWeight As Integer = ResolveSchemaTermMatchWeight(
                lookupTerm,
                descriptionProfile,
                columnProfile,
                tableProfile,
                fullProfile)

            ' A term counts only with a positive weight. A required term with weight 0 rejects the
            ' candidate at once, so after the loop every required term has matched.
            If matchWeight > 0 Then
                matchedTerms.Add(lookupTerm.Term)
                ' Normalized so ResolveStrongestSchemaLookupMatchClass later sees only exact,
                ' variant or related.
                matchedClasses.Add(NormalizeSchemaLookupMatchClass(lookupTerm.MatchClass))
                matchScore += matchWeight
            ElseIf lookupTerm.Required Then
                Return Nothing
            End If
        Next

        ' Reached only when there are no required terms and none of the optional ones matched.
        If matchedTerms.Count = 0 Then
            Return Nothing
        End If

        ' With required terms the ratio is matched-required over required-count, which is always 1
        ' at this point because any miss already returned. Without them it is distinct matched
        ' terms over all terms, e.g. 2 of 3 gives 0.667.
        Dim requiredTermCount As Integer = If(requiredTermSet.Count > 0, requiredTermSet.Count, lookupTerms.Count)
        Dim matchedRequiredTermCount As Integer =
            If(requiredTermSet.Count > 0,
               requiredTermSet.AsEnumerable().Count(Function(lookupTerm) matchedTerms.Contains(lookupTerm.Term, StringComparer.OrdinalIgnoreCase)),
               matchedTerms.Distinct(StringComparer.OrdinalIgnoreCase).Count())
        Dim requiredCoverageRatio As Double = matchedRequiredTermCount / CDbl(Math.Max(1, requiredTermCount))

        ' Rejects weak partial matches of multi-term lookups that have no required terms: 1
        ' matched term of 4 gives 0.25 and returns Nothing, while 2 of 4 (0.5) passes.
        If requiredTermSet.Count = 0 AndAlso lookupTerms.Count > 1 AndAlso requiredCoverageRatio < 0.5R Then
            Return Nothing
        End If

        ' Bonuses apply only to lookups with two or more terms. The bonus is +35 when each term
        ' weighs at least 24, which holds for any description or column hit, and +18 when each
        ' term merely weighs above 0. Weights are recomputed per term, and a Nothing term weighs 0
        ' and blocks both bonuses.
        If lookupTerms.Count > 1 AndAlso lookupTerms.All(Function(lookupTerm) ResolveSchemaTermMatchWeight(lookupTerm, descriptionProfile, columnProfile, tableProfile, fullProfile) >= 24) Then
            matchScore += 35
        ElseIf lookupTerms.Count > 1 AndAlso lookupTerms.All(Function(lookupTerm) ResolveSchemaTermMatchWeight(lookupTerm, descriptionProfile, columnProfile, tableProfile, fullProfile) > 0) Then
            matchScore += 18
        End If

        ' A non-blank description earns a flat +5, so documented columns edge ahead of otherwise
        ' equal ones.
        If Not String.IsNullOrWhiteSpace(candidate.Description) Then
            matchScore += 5
        End If

        ' Coverage gets a 0.25 head start, capped at 1, before scaling, and the result is clamped
        ' to 1–100. Example: score 41 at coverage 0.5 gives CInt(41 * 0.75) = 31. Two required
        ' terms weighing 44 each, plus 35 and 5, give 128, which is clamped to 100.
        Dim confidence As Integer = Math.Max(1, Math.Min(100, CInt(matchScore * Math.Min(1R, requiredCoverageRatio + 0.25R))))
        ' Only compact identifier variants from any- or description-scoped terms are checked, and
        ' only as whole description tokens.
        Dim exactIdentifierMatches As List(Of String) =
            ResolveExactDescriptionIdentifierMatches(
                descriptionProfile,
                lookupTerms)
        ' Default labels for a plain token match; matchedTerm lists each matched term once,
        ' ignoring case.
        Dim source As String = "local_catalog"
        Dim matchType As String = "token"
        Dim matchedTerm As String = String.Join(", ", matchedTerms.Distinct(StringComparer.OrdinalIgnoreCase))
        Dim reason As String = $"Local token match: {matchedTerm}"

        ' An exact identifier in the description overrides the token labels and raises confidence
        ' to at least 96, even when the summed score was low.
        If exactIdentifierMatches.Count > 0 Then
            confidence = Math.Max(confidence, 96)
            source = "description_metadata"
            matchType = "description_identifier"
            matchedTerm = String.Join(", ", exactIdentifierMatches)
            reason = $"Exact identifier matched schema description metadata: {matchedTerm}"
        End If

        ' MatchClass is the strongest class among the matched terms: exact before variant before
        ' related.
        Return New SchemaLookupResolvedMatch With {
            .Candidate = candidate,
            .Reason = reason,
            .Confidence = confidence,
            .Source = source,
            .MatchType = matchType,
            .MatchedTerm = matchedTerm,
            .MatchClass = ResolveStrongestSchemaLookupMatchClass(matchedClasses)
        }
    End Function

    ''' <summary>
    ''' Handles lookups with two or more required terms, which BuildLocalSchemaLookupMatch alone
    ''' would reject unless a single column matched all of them. Each required term is scored
    ''' independently across all candidates. If every term found something, tables covering all
    ''' terms are returned first; otherwise the best matches per term are merged. Returns an empty
    ''' list for no candidates, fewer than two required terms, or no hits at all.
    ''' </summary>
    Friend Shared Function BuildMultiRequiredSchemaLookupMatches(
            candidates As List(Of SchemaLookupCandidate),
            lookupTerms As List(Of SchemaLookupTerm),
            connectionName As String) As List(Of SchemaLookupResolvedMatch)

        If candidates Is Nothing OrElse candidates.Count = 0 OrElse lookupTerms Is Nothing Then
            Return New List(Of SchemaLookupResolvedMatch)()
        End If

        Dim requiredTerms As List(Of SchemaLookupTerm) = lookupTerms.
            Where(Function(lookupTerm) lookupTerm IsNot Nothing AndAlso lookupTerm.Required).
            ToList()

        If requiredTerms.Count < 2 Then
            Return New List(Of SchemaLookupResolvedMatch)()
        End If

        ' Keyed by term text ignoring case. Two required terms with the same Term, possible when
        ' they differ in scope or class, share one entry, and the later term's matches replace the
        ' earlier one's.
        Dim termMatchesByKey As New Dictionary(Of String, List(Of SchemaLookupResolvedMatch))(StringComparer.OrdinalIgnoreCase)

        For Each requiredTerm In requiredTerms
            ' A one-term lookup marked Required, so each candidate is judged on this term alone.
            ' Its scope may widen from column_name to any so compact identifiers can also be found
            ' in descriptions.
            Dim singleTermLookup As New List(Of SchemaLookupTerm) From {
                New SchemaLookupTerm With {
                    .Term = requiredTerm.Term,
                    .Variants = requiredTerm.Variants,
                    .MatchScope = ResolveIndependentRequiredSchemaLookupScope(requiredTerm),
                    .Required = True,
                    .MatchClass = requiredTerm.MatchClass
                }
            }

            ' BuildLocalSchemaLookupMatch never gives a confidence below 1, so the Confidence
            ' filter in effect only drops rejected (Nothing) candidates. Ties are ordered by table
            ' name, then column name, so results are repeatable.
            Dim termMatches As List(Of SchemaLookupResolvedMatch) =
                candidates.
                Select(Function(candidate) BuildLocalSchemaLookupMatch(candidate, singleTermLookup, connectionName)).
                Where(Function(match) match IsNot Nothing AndAlso match.Confidence > 0).
                OrderByDescending(Function(match) match.Confidence).
                ThenBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase).
                ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase).
                ToList()

            ' Terms with no hits are left out of the dictionary, and matchedRequiredTerms is
            ' derived from that absence next.
            If termMatches.Count > 0 Then
                termMatchesByKey(requiredTerm.Term) = termMatches
            End If
        Next

        Dim matchedRequiredTerms As List(Of SchemaLookupTerm) = requiredTerms.
            Where(Function(requiredTerm) termMatchesByKey.ContainsKey(requiredTerm.Term)).
            ToList()

        If matchedRequiredTerms.Count = 0 Then
            Return New List(Of SchemaLookupResolvedMatch)()
        End If

        ' The table-level path runs only when every required term matched somewhere; it regroups
        ' all per-term matches by table name.
        If matchedRequiredTerms.Count = requiredTerms.Count Then
            Dim tableLevelMatches As IEnumerable(Of SchemaLookupResolvedMatch) =
                termMatchesByKey.Values.
                SelectMany(Function(termMatches) termMatches).
                GroupBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase).
                Where(Function(tableGroup)
                          ' A table qualifies only if each required term is covered by at least
                          ' one of its matches, by tokens or by reason text. A match found for one
                          ' term may also cover another.
                          Dim tableMatches As List(Of SchemaLookupResolvedMatch) = tableGroup.ToList()
                          Return matchedRequiredTerms.All(Function(requiredTerm) tableMatches.
                                                              Any(Function(match) SchemaResolvedMatchCoversTerm(match, requiredTerm)))
                      End Function).
                SelectMany(Function(tableGroup)
                               ' Yields one match per required term per qualifying table: the
                               ' highest-confidence covering column, with ties broken by column
                               ' name, boosted by 35 and given the table-level reason prefix. The
                               ' same column can be chosen for several terms.
                               Return matchedRequiredTerms.Select(
                                   Function(requiredTerm)
                                       Dim requiredMatches As IEnumerable(Of SchemaLookupResolvedMatch) =
                                           tableGroup.
                                           Where(Function(match) SchemaResolvedMatchCoversTerm(match, requiredTerm)).
                                           OrderByDescending(Function(match) match.Confidence).
                                           ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase)
                                       Return BoostSchemaLookupMatch(
                                           requiredMatches.First(),
                                           "Table-level required field match")
                                   End Function)
                           End Function)

            ' Collapses entries with the same table, column and reason to the best one, then
            ' orders and caps. A column picked for several terms survives more than once only when
            ' its chosen matches carry different reasons.
            Dim scopedTableLevelMatches As List(Of SchemaLookupResolvedMatch) = tableLevelMatches.
                GroupBy(Function(match) $"{match.Candidate.TableName}|{match.Candidate.ColumnName}|{match.Reason}", StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.OrderByDescending(Function(match) match.Confidence).First()).
                OrderByDescending(Function(match) match.Confidence).
                ThenBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase).
                ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase).
                Take(MaxSchemaLookupFinalMatches).
                ToList()

            ' When no single table covers every required term the list is empty, and the code
            ' falls through to the per-term path.
            If scopedTableLevelMatches.Count > 0 Then
                Return scopedTableLevelMatches
            End If
        End If

        ' Fallback path. Each matched required term contributes its top
        ' MaxSchemaLookupFinalMatches \ n matches, at least 1, e.g. 83 each for 3 terms, so no
        ' single term can fill the whole result. Each match is boosted by 35 and given a "Required
        ' field match" prefix. Unmatched required terms contribute nothing.
        Dim independentTermMatches As IEnumerable(Of SchemaLookupResolvedMatch) =
            matchedRequiredTerms.
            SelectMany(
                Function(requiredTerm)
                    Return termMatchesByKey(requiredTerm.Term).
                        Take(Math.Max(1, MaxSchemaLookupFinalMatches \ matchedRequiredTerms.Count)).
                        Select(Function(match) BoostSchemaLookupMatch(match, "Required field match"))
                End Function)

        ' Same dedupe, ordering and cap as the table-level path.
        Dim independentSchemaLookupMatches As List(Of SchemaLookupResolvedMatch) = independentTermMatches.
            GroupBy(Function(match) $"{match.Candidate.TableName}|{match.Candidate.ColumnName}|{match.Reason}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.OrderByDescending(Function(match) match.Confidence).First()).
            OrderByDescending(Function(match) match.Confidence).
            ThenBy(Function(match) match.Candidate.TableName, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(match) match.Candidate.ColumnName, StringComparer.OrdinalIgnoreCase).
            Take(MaxSchemaLookupFinalMatches).
            ToList()

        Return independentSchemaLookupMatches
    End Function

    ''' <summary>
    ''' Gate around ResolveExactDescriptionIdentifierMatches. Unless forceFacsFieldLookup is set, it
    ''' returns an empty list for connections whose name lacks the text FACS in any case. It also
    ''' returns an empty list for a Nothing profile or Nothing terms.
    ''' </summary>
    Friend Shared Function ResolveFacsDescriptionFieldCodeMatches(
            connectionName As String,
            descriptionProfile As SchemaLookupTextProfile,
            lookupTerms As List(Of SchemaLookupTerm),
            Optional forceFacsFieldLookup As Boolean = False) As List(Of String)

        If (Not forceFacsFieldLookup AndAlso Not IsFacsSchemaProfile(connectionName)) OrElse
           descriptionProfile Is Nothing OrElse
           lookupTerms Is Nothing Then
            Return New List(Of String)()
        End If

        Return ResolveExactDescriptionIdentifierMatches(descriptionProfile, lookupTerms)
    End Function

    ''' <summary>
    ''' Collects the compact identifier variants that appear as whole tokens in the description,
    ''' returned in normalized form and distinct ignoring case. Terms scoped to column_name or
    ''' table_name are skipped because the identifier must be found in the description text.
    ''' </summary>
    Friend Shared Function ResolveExactDescriptionIdentifierMatches(
            descriptionProfile As SchemaLookupTextProfile,
            lookupTerms As List(Of SchemaLookupTerm)) As List(Of String)

        If descriptionProfile Is Nothing OrElse lookupTerms Is Nothing Then
            Return New List(Of String)()
        End If

        ' A Nothing token list is treated as empty; the comparer makes each lookup
        ' case-insensitive.
        Dim descriptionTokenSet As New HashSet(Of String)(If(descriptionProfile.Tokens, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
        Dim exactIdentifierMatches As New List(Of String)()

        For Each lookupTerm In lookupTerms
            If lookupTerm Is Nothing Then Continue For

            Dim normalizedMatchScope As String = NormalizeSchemaLookupMatchScope(lookupTerm.MatchScope)
            If Not String.Equals(normalizedMatchScope, "any", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(normalizedMatchScope, "description", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            For Each termVariant In If(lookupTerm.Variants, New List(Of String)())
                ' Free-text variants are ignored here; only single-word identifiers of four or
                ' more normalized characters qualify.
                If Not IsCompactSchemaIdentifierTerm(termVariant) Then Continue For

                Dim normalizedVariant As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(termVariant)
                Dim variantSeparatorless As String = NormalizeSchemaLookupSeparatorless(normalizedVariant)
                ' A hit is either on the normalized variant or on its separatorless form, the
                ' latter only when at least 3 characters long.
                If descriptionTokenSet.Contains(normalizedVariant) OrElse
                   (variantSeparatorless.Length >= 3 AndAlso descriptionTokenSet.Contains(variantSeparatorless)) Then
                    exactIdentifierMatches.Add(normalizedVariant)
                End If
            Next
        Next

        Return exactIdentifierMatches.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Case-insensitive substring test for FACS; a blank or Nothing name is False.
    ''' </summary>
    Friend Shared Function IsFacsSchemaProfile(connectionName As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(connectionName) AndAlso
               connectionName.IndexOf("FACS", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Turns a concept payload into lookup terms. Each raw term's text and variants become one
    ''' variant set, its scope and class are normalized, and entries with the same Term, scope and
    ''' class are merged. A Nothing payload, Nothing entries, and entries whose text is only stop
    ''' words or words under 3 characters produce no terms.
    ''' </summary>
    Friend Shared Function NormalizeSchemaLookupTerms(payload As SchemaLookupConceptPayload) As List(Of SchemaLookupTerm)
        Dim lookupTerms As New List(Of SchemaLookupTerm)()
        If payload Is Nothing OrElse payload.terms Is Nothing Then
            Return lookupTerms
        End If

        For Each rawTerm In payload.terms
            If rawTerm Is Nothing Then Continue For

            Dim normalizedVariants As HashSet(Of String) = NormalizeSchemaLookupTermVariants(
                rawTerm.term,
                rawTerm.variants)
            If normalizedVariants.Count = 0 Then Continue For

            ' The canonical Term is the first element the set enumerates, so it need not equal the
            ' raw term text.
            Dim canonicalTerm As String = normalizedVariants.First()
            Dim normalizedMatchScope As String = NormalizeSchemaLookupMatchScope(rawTerm.matchScope)
            ' A required column_name term with a compact identifier variant is widened to any, so
            ' a code that appears only in a column description can still satisfy it.
            If rawTerm.required AndAlso
               String.Equals(normalizedMatchScope, "column_name", StringComparison.OrdinalIgnoreCase) AndAlso
               normalizedVariants.Any(Function(variantValue) IsCompactSchemaIdentifierTerm(variantValue)) Then
                normalizedMatchScope = "any"
            End If

            ' A term of class related is never required, whatever the payload says; otherwise the
            ' Required flag is copied from the payload.
            lookupTerms.Add(New SchemaLookupTerm With {
                .Term = canonicalTerm,
                .Variants = normalizedVariants.ToList(),
                .MatchScope = normalizedMatchScope,
                .Required = rawTerm.required AndAlso Not String.Equals(NormalizeSchemaLookupMatchClass(rawTerm.matchClass), "related", StringComparison.OrdinalIgnoreCase),
                .MatchClass = NormalizeSchemaLookupMatchClass(rawTerm.matchClass)
            })
        Next

        ' Merges duplicates keyed by Term|scope|class, ignoring case. Variants are unioned,
        ' Required holds if any copy was required, and the first copy supplies the other fields.
        ' OrderBy is stable, so exact terms come first, then variant, then related, each keeping
        ' its payload order.
        Return lookupTerms.
            GroupBy(
                Function(item) $"{item.Term}|{item.MatchScope}|{item.MatchClass}",
                StringComparer.OrdinalIgnoreCase).
            Select(
                Function(group)
                    Dim variantSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim firstTerm As SchemaLookupTerm = group.First()
                    For Each groupedTerm In group
                        For Each variantValue In groupedTerm.Variants
                            variantSet.Add(variantValue)
                        Next
                    Next

                    Return New SchemaLookupTerm With {
                        .Term = firstTerm.Term,
                        .Variants = variantSet.ToList(),
                        .MatchScope = firstTerm.MatchScope,
                        .Required = group.Any(Function(item) item.Required),
                        .MatchClass = firstTerm.MatchClass
                    }
                End Function).
            OrderBy(Function(item) ResolveSchemaLookupMatchClassPriority(item.MatchClass)).
            ToList()
    End Function

    ''' <summary>
    ''' Only variant and related survive, lower-cased; every other value, including Nothing, blank
    ''' or unknown text, becomes exact.
    ''' </summary>
    Friend Shared Function NormalizeSchemaLookupMatchClass(value As String) As String
        Dim normalizedValue As String = If(value, "").Trim().ToLowerInvariant()
        If normalizedValue = "variant" OrElse normalizedValue = "related" Then
            Return value.Trim().ToLowerInvariant()
        End If

        Return "exact"
    End Function

    ''' <summary>
    ''' Lower numbers sort first: exact 0, variant 1, related 2.
    ''' </summary>
    Friend Shared Function ResolveSchemaLookupMatchClassPriority(value As String) As Integer
        Dim normalizedValue As String = NormalizeSchemaLookupMatchClass(value)
        If normalizedValue = "exact" Then Return 0
        If normalizedValue = "variant" Then Return 1
        Return 2
    End Function

    ''' <summary>
    ''' Returns the class with the lowest priority number among the values. Nothing or an empty
    ''' sequence gives exact, and so does any unknown value after normalization.
    ''' </summary>
    Friend Shared Function ResolveStrongestSchemaLookupMatchClass(values As IEnumerable(Of String)) As String
        Dim strongestMatchClass As String = If(values, Enumerable.Empty(Of String)()).
            Select(Function(value) NormalizeSchemaLookupMatchClass(value)).
            OrderBy(Function(value) ResolveSchemaLookupMatchClassPriority(value)).
            FirstOrDefault()
        If Not String.IsNullOrWhiteSpace(strongestMatchClass) Then
            Return strongestMatchClass
        End If

        Return "exact"
    End Function

    ''' <summary>
    ''' Changes the given term objects in place. A table_name-scoped term whose variant normalizes
    ''' to an unresolved table name gets scope any, so it can also match columns and descriptions.
    ''' The scope text is compared as stored, ignoring case, so it expects scopes already normalized
    ''' as NormalizeSchemaLookupTerms does. The same list is returned, and Nothing input gives an
    ''' empty list.
    ''' </summary>
    Friend Shared Function BroadenUnresolvedPlannedTableLookupTerms(
            lookupTerms As List(Of SchemaLookupTerm),
            unresolvedPlannedTableNames As List(Of String)) As List(Of SchemaLookupTerm)

        If lookupTerms Is Nothing OrElse lookupTerms.Count = 0 OrElse
           unresolvedPlannedTableNames Is Nothing OrElse unresolvedPlannedTableNames.Count = 0 Then
            Return If(lookupTerms, New List(Of SchemaLookupTerm)())
        End If

        Dim unresolvedTables As HashSet(Of String) = unresolvedPlannedTableNames.
            Select(Function(item) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item)).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            ToHashSet(StringComparer.OrdinalIgnoreCase)
        If unresolvedTables.Count = 0 Then
            Return lookupTerms
        End If

        For Each lookupTerm In lookupTerms
            If lookupTerm Is Nothing OrElse
               lookupTerm.Variants Is Nothing OrElse
               lookupTerm.Variants.Count = 0 Then
                Continue For
            End If

            If lookupTerm.Variants.Select(Function(item) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item)).Any(Function(item) unresolvedTables.Contains(item)) AndAlso
                    String.Equals(lookupTerm.MatchScope, "table_name", StringComparison.OrdinalIgnoreCase) Then
                lookupTerm.MatchScope = "any"
            End If
        Next

        Return lookupTerms
    End Function

    ''' <summary>
    ''' Builds a case-insensitive variant set from the term text and then each extra variant;
    ''' AddSchemaLookupTermVariants decides which forms each string contributes.
    ''' </summary>
    Friend Shared Function NormalizeSchemaLookupTermVariants(term As String, variants As IEnumerable(Of String)) As HashSet(Of String)
        Dim variantSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddSchemaLookupTermVariants(variantSet, term)

        For Each [variant] In If(variants, Enumerable.Empty(Of String)())
            AddSchemaLookupTermVariants(variantSet, [variant])
        Next

        Return variantSet
    End Function

    ''' <summary>
    ''' Maps scope text to description, column_name, table_name or any. Column, field and field_name
    ''' become column_name, and table becomes table_name. Anything else, including Nothing, falls
    ''' back to any, the broadest scope.
    ''' </summary>
    Friend Shared Function NormalizeSchemaLookupMatchScope(value As String) As String
        Dim normalizedScope As String = If(value, "").Trim().ToLowerInvariant()

        If normalizedScope = "description" OrElse
           normalizedScope = "column_name" OrElse
           normalizedScope = "table_name" OrElse
           normalizedScope = "any" Then
            Return value.Trim().ToLowerInvariant()
        End If

        If normalizedScope = "column" OrElse
           normalizedScope = "field" OrElse
           normalizedScope = "field_name" Then
            Return "column_name"
        End If

        If normalizedScope = "table" Then
            Return "table_name"
        End If

        Return "any"
    End Function

    ''' <summary>
    ''' Scope for a required term scored on its own: the same as NormalizeSchemaLookupMatchScope,
    ''' except that column_name widens to any when a variant is a compact identifier, matching the
    ''' widening in NormalizeSchemaLookupTerms.
    ''' </summary>
    Friend Shared Function ResolveIndependentRequiredSchemaLookupScope(lookupTerm As SchemaLookupTerm) As String
        Dim normalizedScope As String = NormalizeSchemaLookupMatchScope(lookupTerm?.MatchScope)
        If lookupTerm Is Nothing Then Return normalizedScope

        If String.Equals(normalizedScope, "column_name", StringComparison.OrdinalIgnoreCase) AndAlso
           (If(lookupTerm.Variants, New List(Of String)())).Any(Function(variantValue) IsCompactSchemaIdentifierTerm(variantValue)) Then
            Return "any"
        End If

        Return normalizedScope
    End Function

    ''' <summary>
    ''' Accepts single identifier-like words only. The raw value may not contain whitespace,
    ''' underscores, hyphens or dots. After normalization it must have at least 4 characters and
    ''' match ^[A-Z][A-Z0-9]*$, which is case-sensitive, so the normalized token must be upper case.
    ''' A normalized ABC12 qualifies, and ABC is too short.
    ''' </summary>
    Friend Shared Function IsCompactSchemaIdentifierTerm(value As String) As Boolean
        Dim normalizedValue As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedValue) Then Return False
        If System.Text.RegularExpressions.Regex.IsMatch(normalizedValue, "[\s_\-\.]") Then Return False

        Dim normalizedToken As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(normalizedValue)
        Return normalizedToken.Length >= 4 AndAlso
               System.Text.RegularExpressions.Regex.IsMatch(normalizedToken, "^[A-Z][A-Z0-9]*$") AndAlso
               System.Text.RegularExpressions.Regex.IsMatch(normalizedToken, "[A-Z]")
    End Function

    ''' <summary>
    ''' Pulls the concept out of a question-like phrase and returns its non-stop-word tokens,
    ''' distinct ignoring case. If the concept yields no tokens, the whole input is tokenized
    ''' instead.
    ''' </summary>
    Friend Shared Function ExtractSchemaLookupTokens(value As String) As List(Of String)
        Dim lookupConceptText As String = ExtractSchemaLookupConceptText(value)

        Dim conceptTokens As List(Of String) =
            ExtractSchemaTextTokens(lookupConceptText).
            Where(Function(token) Not IsSchemaLookupStopWord(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        If conceptTokens.Count > 0 Then
            Return conceptTokens
        End If

        Return ExtractSchemaTextTokens(value).
            Where(Function(token) Not IsSchemaLookupStopWord(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Matches words that start with a letter (then letters, digits or underscores) and runs of
    ''' digits, expands each via ExpandSchemaTextToken, and keeps forms of 3 or more characters,
    ''' distinct ignoring case. So two-character words and numbers such as 42 are dropped, while 123
    ''' is kept.
    ''' </summary>
    Friend Shared Function ExtractSchemaTextTokens(value As String) As List(Of String)
        Return System.Text.RegularExpressions.Regex.Matches(
                If(value, ""),
                "[A-Za-z][A-Za-z0-9_]*|\d+").
            Cast(Of System.Text.RegularExpressions.Match)().
            SelectMany(Function(match) ExpandSchemaTextToken(match.Value)).
            Where(Function(token) token.Length >= 3).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Profiles one text three ways for ResolveSchemaTermMatchStrength: its expanded tokens, the
    ''' whole text normalized as one identifier, and that form with everything outside A–Z and 0–9
    ''' removed.
    ''' </summary>
    Friend Shared Function BuildSchemaLookupTextProfile(value As String) As SchemaLookupTextProfile
        Dim compactText As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)

        Return New SchemaLookupTextProfile With {
            .Tokens = ExtractSchemaTextTokens(value),
            .Compact = compactText,
            .SeparatorlessCompact = NormalizeSchemaLookupSeparatorless(compactText)
        }
    End Function

    ''' <summary>
    ''' Boolean view of ResolveSchemaTermMatchStrength; any strength above 0 counts.
    ''' </summary>
    Friend Shared Function SchemaTermMatches(lookupTerm As SchemaLookupTerm, candidateProfile As SchemaLookupTextProfile) As Boolean
        Return ResolveSchemaTermMatchStrength(lookupTerm, candidateProfile) > 0
    End Function

    ''' <summary>
    ''' Returns the best strength over all variants. A whole-token match scores 5 or 3, with 5 when
    ''' the variant has an underscore or several components. A match only inside the compact text
    ''' scores 4 or 2, a prefix relation with a token scores 1, and no match scores 0. Example: a
    ''' one-word variant found only inside a longer column name gives 2, which column_name scope
    ''' turns into 28 + 6 = 34.
    ''' </summary>
    Friend Shared Function ResolveSchemaTermMatchStrength(lookupTerm As SchemaLookupTerm, candidateProfile As SchemaLookupTextProfile) As Integer
        If lookupTerm Is Nothing OrElse
           lookupTerm.Variants Is Nothing OrElse
           lookupTerm.Variants.Count = 0 OrElse
           candidateProfile Is Nothing Then
            Return 0
        End If

        Dim candidateTokens As List(Of String) = If(candidateProfile.Tokens, New List(Of String)())
        Dim candidateTokenSet As New HashSet(Of String)(candidateTokens, StringComparer.OrdinalIgnoreCase)
        Dim candidateCompact As String = If(candidateProfile.Compact, "")
        Dim candidateSeparatorless As String = If(candidateProfile.SeparatorlessCompact, "")
        Dim strongestMatch As Integer = 0

        For Each termVariant In lookupTerm.Variants
            If String.IsNullOrWhiteSpace(termVariant) Then Continue For

            Dim normalizedTokenCompact As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(termVariant)
            Dim normalizedTokenSeparatorless As String = NormalizeSchemaLookupSeparatorless(normalizedTokenCompact)
            If String.IsNullOrWhiteSpace(normalizedTokenCompact) Then Continue For

            ' Whole-token hit on the normalized variant; an underscore marks a multi-part
            ' identifier, which scores higher.
            If candidateTokenSet.Contains(normalizedTokenCompact) Then
                strongestMatch = Math.Max(
                    strongestMatch,
                    If(normalizedTokenCompact.Contains("_"c), 5, 3))
            End If

            ' Same check on the separatorless form, so spaced or hyphenated variants can still
            ' meet a joined token; the strength follows HasMultipleSchemaLookupComponents on the
            ' raw variant.
            If normalizedTokenSeparatorless.Length >= 3 AndAlso candidateTokenSet.Contains(normalizedTokenSeparatorless) Then
                strongestMatch = Math.Max(
                    strongestMatch,
                    If(HasMultipleSchemaLookupComponents(termVariant), 5, 3))
            End If

            ' Substring hits inside the compact text rank below token hits; the 3-character
            ' minimum keeps very short variants from matching almost anywhere.
            If normalizedTokenCompact.Length >= 3 AndAlso candidateCompact.Contains(normalizedTokenCompact) Then
                strongestMatch = Math.Max(
                    strongestMatch,
                    If(normalizedTokenCompact.Contains("_"c), 4, 2))
            End If

            If normalizedTokenSeparatorless.Length >= 3 AndAlso candidateSeparatorless.Contains(normalizedTokenSeparatorless) Then
                strongestMatch = Math.Max(
                    strongestMatch,
                    If(HasMultipleSchemaLookupComponents(termVariant), 4, 2))
            End If

            ' Weakest signal: the variant and a token, each at least 3 characters, where one
            ' starts with the other. Compact identifiers are excluded so a code does not match
            ' merely by sharing a prefix with another code.
            If candidateTokens.Any(
                Function(candidateToken)
                    If IsCompactSchemaIdentifierTerm(termVariant) Then Return False
                    Return (normalizedTokenCompact.Length >= 3 AndAlso candidateToken.StartsWith(normalizedTokenCompact, StringComparison.OrdinalIgnoreCase)) OrElse
                           (candidateToken.Length >= 3 AndAlso normalizedTokenCompact.StartsWith(candidateToken, StringComparison.OrdinalIgnoreCase))
                End Function) Then
                strongestMatch = Math.Max(strongestMatch, 1)
            End If
        Next

        Return strongestMatch
    End Function

    ''' <summary>
    ''' Checks raw, un-normalized variants and returns True on the first hit. A hit is a token equal
    ''' ignoring case, a case-sensitive substring of compactCandidate, or a prefix relation of 3 or
    ''' more characters either way.
    ''' </summary>
    Friend Shared Function SchemaTermMatches(
            lookupTerm As SchemaLookupTerm,
            candidateTokens As List(Of String),
            compactCandidate As String) As Boolean

        If lookupTerm Is Nothing OrElse
           lookupTerm.Variants Is Nothing OrElse
           lookupTerm.Variants.Count = 0 Then
            Return False
        End If

        For Each termVariant In lookupTerm.Variants
            If String.IsNullOrWhiteSpace(termVariant) Then Continue For

            If candidateTokens.Any(Function(candidateToken) String.Equals(candidateToken, termVariant, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If

            If compactCandidate.Contains(termVariant) Then
                Return True
            End If

            If candidateTokens.Any(
                Function(candidateToken)
                    Return (termVariant.Length >= 3 AndAlso candidateToken.StartsWith(termVariant, StringComparison.OrdinalIgnoreCase)) OrElse
                           (candidateToken.Length >= 3 AndAlso termVariant.StartsWith(candidateToken, StringComparison.OrdinalIgnoreCase))
                End Function) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Turns strength into a weight by scope. Fixed scopes use only their own field, with base 32
    ''' for description, 28 for column and 22 for table. Scope any tries description (30), then
    ''' column (24), then table (14), and finally the joined text (8), returning the first field
    ''' that matches. So a weak description hit is used even when the column would weigh more.
    ''' Example: strength 3 in a column under any gives 24 + 2 × 6 = 36.
    ''' </summary>
    Friend Shared Function ResolveSchemaTermMatchWeight(
            lookupTerm As SchemaLookupTerm,
            descriptionProfile As SchemaLookupTextProfile,
            columnProfile As SchemaLookupTextProfile,
            tableProfile As SchemaLookupTextProfile,
            fullProfile As SchemaLookupTextProfile) As Integer

        If lookupTerm Is Nothing Then Return 0

        Dim normalizedMatchScope As String = NormalizeSchemaLookupMatchScope(lookupTerm.MatchScope)
        If normalizedMatchScope = "description" Then
            Return ResolveScopedSchemaTermMatchWeight(lookupTerm, descriptionProfile, 32, 6)
        End If

        If normalizedMatchScope = "column_name" Then
            Return ResolveScopedSchemaTermMatchWeight(lookupTerm, columnProfile, 28, 6)
        End If

        If normalizedMatchScope = "table_name" Then
            Return ResolveScopedSchemaTermMatchWeight(lookupTerm, tableProfile, 22, 5)
        End If

        Dim descriptionMatch As Integer = ResolveScopedSchemaTermMatchWeight(lookupTerm, descriptionProfile, 30, 6)
        If descriptionMatch > 0 Then Return descriptionMatch

        Dim columnMatch As Integer = ResolveScopedSchemaTermMatchWeight(lookupTerm, columnProfile, 24, 6)
        If columnMatch > 0 Then Return columnMatch

        Dim tableMatch As Integer = ResolveScopedSchemaTermMatchWeight(lookupTerm, tableProfile, 14, 4)
        If tableMatch > 0 Then Return tableMatch

        Return ResolveScopedSchemaTermMatchWeight(lookupTerm, fullProfile, 8, 3)
    End Function

    ''' <summary>
    ''' Description test on raw variants. It is True when a variant equals a description token
    ''' ignoring case, or when a multi-token variant appears as consecutive entries in
    ''' descriptionTokens, in that list's order.
    ''' </summary>
    Friend Shared Function SchemaDescriptionTermMatches(
            lookupTerm As SchemaLookupTerm,
            descriptionTokens As List(Of String),
            compactDescription As String) As Boolean

        If lookupTerm Is Nothing OrElse
           lookupTerm.Variants Is Nothing OrElse
           lookupTerm.Variants.Count = 0 Then
            Return False
        End If

        Dim descriptionTokenSet As New HashSet(Of String)(If(descriptionTokens, New List(Of String)()), StringComparer.OrdinalIgnoreCase)

        For Each termVariant In lookupTerm.Variants
            If String.IsNullOrWhiteSpace(termVariant) Then Continue For

            If descriptionTokenSet.Contains(termVariant) Then Return True

            Dim variantTokens As List(Of String) = ExtractSchemaTextTokens(termVariant)
            If variantTokens.Count > 1 Then
                If ContainsContiguousSchemaTokenPhrase(If(descriptionTokens, New List(Of String)()), variantTokens) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Normalizes the value, then strips every character outside upper-case A–Z and 0–9, such as
    ''' underscores and hyphens, so joined and separated spellings compare equal.
    ''' </summary>
    Friend Shared Function NormalizeSchemaLookupSeparatorless(value As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(
            ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value),
            "[^A-Z0-9]+",
            "")
    End Function

    ''' <summary>
    ''' Question words and schema vocabulary that carry no concept. The token is normalized first,
    ''' and Option Compare Text makes this Select Case case-insensitive.
    ''' </summary>
    Friend Shared Function IsSchemaLookupStopWord(token As String) As Boolean
        Dim normalizedToken As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(token)

        Select Case normalizedToken
            Case "WHAT", "WHICH", "LIST", "SHOW", "FIND", "FIELD", "FIELDS", "NAME", "NAMES",
                 "COLUMN", "COLUMNS", "TABLE", "TABLES", "ASSOCIATED", "RELATED", "CONTAIN",
                 "CONTAINS", "CONTAINING", "WITH", "FOR", "THE", "AND", "ARE", "THAT",
                 "HAVE", "HAS", "DESCRIPTION", "DESCRIPTIONS", "SCHEMA", "METADATA",
                 "LOOK", "LOOKING", "SEARCH", "AVAILABLE", "AVAIL", "INTO", "FROM", "CURRENT"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Adds the forms of one string. The whole string normalized, and its separatorless form, are
    ''' added only when each has at least 3 characters and every token is a content word. The lone
    ''' content token is also added when exactly one remains, and a string with no content tokens
    ''' adds nothing. For "customer name", NAME is a stop word, so only the customer token is added
    ''' and the two-word form is not.
    ''' </summary>
    Private Shared Sub AddSchemaLookupTermVariants(variants As HashSet(Of String), value As String)
        If variants Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return

        Dim tokens As List(Of String) = ExtractSchemaTextTokens(value)
        Dim lookupTokens As List(Of String) = tokens.
            Where(Function(token) Not IsSchemaLookupStopWord(token)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If lookupTokens.Count = 0 Then Return

        Dim valueTokens As List(Of String) = ExtractSchemaTextTokens(value)
        Dim allTokensAreContent As Boolean = If(
            valueTokens.Count > 0,
            valueTokens.All(Function(token) Not IsSchemaLookupStopWord(token)),
            False)
        Dim compactVariant As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        Dim separatorlessVariant As String = NormalizeSchemaLookupSeparatorless(value)

        If allTokensAreContent AndAlso compactVariant.Length >= 3 AndAlso Not IsSchemaLookupStopWord(compactVariant) Then
            variants.Add(compactVariant)
        End If

        If allTokensAreContent AndAlso separatorlessVariant.Length >= 3 AndAlso Not IsSchemaLookupStopWord(separatorlessVariant) Then
            variants.Add(separatorlessVariant)
        End If

        If lookupTokens.Count = 1 Then
            variants.Add(lookupTokens(0))
        End If
    End Sub

    ''' <summary>
    ''' Tests whether a match relates to a required term. The term's normalized variants are
    ''' compared with tokens from the matched term, column, table and description; failing that, any
    ''' variant found as a substring of Reason counts. The table-level grouping uses this to decide
    ''' which matches cover which term.
    ''' </summary>
    Friend Shared Function SchemaResolvedMatchCoversTerm(match As SchemaLookupResolvedMatch, requiredTerm As SchemaLookupTerm) As Boolean
        If match Is Nothing OrElse requiredTerm Is Nothing Then Return False

        Dim requiredVariantSet As HashSet(Of String) = NormalizeSchemaLookupTermVariants(requiredTerm.Term, requiredTerm.Variants)
        Dim requiredTokenSet As HashSet(Of String) = requiredVariantSet.
            Select(Function(value) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToHashSet(StringComparer.OrdinalIgnoreCase)

        If requiredTokenSet.Count = 0 Then Return False

        Dim matchTokenSet As HashSet(Of String) = ExtractSchemaTextTokens(
                $"{If(match.MatchedTerm, "")} {If(match.Candidate?.ColumnName, "")} {If(match.Candidate?.TableName, "")} {If(match.Candidate?.Description, "")}").
            Select(Function(value) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToHashSet(StringComparer.OrdinalIgnoreCase)

        Return matchTokenSet.Overlaps(requiredTokenSet) OrElse
               (Not String.IsNullOrWhiteSpace(match.Reason) AndAlso requiredTokenSet.Any(Function(value) match.Reason.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0))
    End Function

    ''' <summary>
    ''' Returns a new match with confidence raised by 35 and capped at 100 (50 becomes 85, 70
    ''' becomes 100), and with the reason prefixed; the input object is not changed.
    ''' </summary>
    Private Shared Function BoostSchemaLookupMatch(match As SchemaLookupResolvedMatch, reasonPrefix As String) As SchemaLookupResolvedMatch
        If match Is Nothing Then Return Nothing

        Return New SchemaLookupResolvedMatch With {
            .Candidate = match.Candidate,
            .Confidence = Math.Min(100, match.Confidence + 35),
            .Reason = $"{reasonPrefix}: {match.Reason}",
            .Source = match.Source,
            .MatchType = match.MatchType,
            .MatchedTerm = match.MatchedTerm,
            .MatchClass = match.MatchClass
        }
    End Function

    ''' <summary>
    ''' The first pattern takes the text after "associated with", "related to" or "for". The second
    ''' takes the text between a search verb and a trailing field, column or table word, so "show
    ''' customer fields" gives "customer". The first pattern wins, so "looking for order fields"
    ''' yields "order fields" because "for" matches. Otherwise the trimmed input is returned.
    ''' </summary>
    Private Shared Function ExtractSchemaLookupConceptText(value As String) As String
        Dim normalizedValue As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedValue) Then Return ""

        Dim relationMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            normalizedValue,
            "\b(?:associated with|related to|for)\s+(?<concept>.+)$",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If relationMatch.Success Then Return relationMatch.Groups("concept").Value.Trim()

        Dim lookupMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            normalizedValue,
            "\b(?:looking for|look for|find|search for|show|list)\s+(?<concept>.+?)\s+\b(?:field names?|fields?|column names?|columns?|tables?)\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If lookupMatch.Success Then Return lookupMatch.Groups("concept").Value.Trim()

        Return normalizedValue
    End Function

    ''' <summary>
    ''' Expands one regex match into its normalized whole form, each underscore-separated part of 3
    ''' or more characters, and its separatorless form of 3 or more characters.
    ''' ExtractSchemaTextTokens removes duplicates afterwards and drops any whole form shorter than
    ''' 3.
    ''' </summary>
    Private Shared Function ExpandSchemaTextToken(value As String) As IEnumerable(Of String)
        Dim expandedTokens As New List(Of String)()
        Dim compactToken As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(value)
        If String.IsNullOrWhiteSpace(compactToken) Then Return expandedTokens

        expandedTokens.Add(compactToken)

        For Each underscoreToken In compactToken.Split("_"c)
            If underscoreToken.Length >= 3 Then
                expandedTokens.Add(underscoreToken)
            End If
        Next

        Dim separatorlessToken As String = NormalizeSchemaLookupSeparatorless(compactToken)
        If separatorlessToken.Length >= 3 Then
            expandedTokens.Add(separatorlessToken)
        End If

        Return expandedTokens
    End Function

    ''' <summary>
    ''' The weight is base + (strength − 1) × bonus for a strength above 0, and 0 otherwise.
    ''' Example: base 30, bonus 6 and strength 4 give 30 + 18 = 48, while strength 1 gives just the
    ''' base.
    ''' </summary>
    Private Shared Function ResolveScopedSchemaTermMatchWeight(
            lookupTerm As SchemaLookupTerm,
            candidateProfile As SchemaLookupTextProfile,
            baseWeight As Integer,
            phraseBonus As Integer) As Integer

        Dim matchStrength As Integer = ResolveSchemaTermMatchStrength(lookupTerm, candidateProfile)
        If matchStrength <= 0 Then Return 0

        Return baseWeight + (Math.Max(0, matchStrength - 1) * phraseBonus)
    End Function

    ''' <summary>
    ''' True only when the raw value contains an underscore, whitespace, hyphen or dot and yields at
    ''' least two distinct token forms of 3 or more characters; a plain single word is always False.
    ''' </summary>
    Private Shared Function HasMultipleSchemaLookupComponents(value As String) As Boolean
        Dim normalizedValue As String = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedValue) Then Return False

        If System.Text.RegularExpressions.Regex.IsMatch(normalizedValue, "[_\s\-.]+") Then
            Return ExtractSchemaTextTokens(normalizedValue).Count >= 2
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sliding-window check that phraseTokens occur consecutively in candidateTokens, ignoring
    ''' case. Example: [A, B, C] contains [B, C] at start index 1. An empty phrase, or one longer
    ''' than the candidate list, gives False.
    ''' </summary>
    Private Shared Function ContainsContiguousSchemaTokenPhrase(
            candidateTokens As List(Of String),
            phraseTokens As List(Of String)) As Boolean

        If candidateTokens Is Nothing OrElse
           phraseTokens Is Nothing OrElse
           phraseTokens.Count = 0 OrElse
           candidateTokens.Count < phraseTokens.Count Then
            Return False
        End If

        For startIndex As Integer = 0 To candidateTokens.Count - phraseTokens.Count
            Dim allPhraseTokensMatch As Boolean = True

            For phraseIndex As Integer = 0 To phraseTokens.Count - 1
                If Not String.Equals(
                    candidateTokens(startIndex + phraseIndex),
                    phraseTokens(phraseIndex),
                    StringComparison.OrdinalIgnoreCase) Then
                    allPhraseTokensMatch = False
                    Exit For
                End If
            Next

            If allPhraseTokensMatch Then Return True
        Next

        Return False
    End Function

End Class
