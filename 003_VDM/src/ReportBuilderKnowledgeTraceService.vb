''' <summary>
''' Builds trace records that explain which ranked knowledge candidates were chosen, why they were
''' chosen, and which grounded candidates were left out. Each per-category Describe method turns a
''' ranked item into an anonymous object. That object holds an id, a fixed category tag, a summary,
''' some category-specific fields, a reason string from BuildScoreReason and the full score
''' breakdown from DescribeTraceScores. AddOmittedKnowledge compares original candidates with
''' selected ones by trimmed Id and appends entries for grounded leftovers to a list the caller
''' supplies. It reads Id and summary text through reflection, so it works for any item type.
''' HasGroundedKnowledgeMatch and HasStrongSemanticKnowledgeMatch decide what counts as grounded.
''' </summary>
Friend NotInheritable Class ReportBuilderKnowledgeTraceService

    ''' <summary>
    ''' Every member is shared, so the private constructor leaves no reason to create an instance.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Appends to omitted rather than replacing it, so calls for several categories can share one
    ''' list. The category and reason are copied unchanged into every entry this call adds.
    ''' </summary>
    Friend Shared Sub AddOmittedKnowledge(Of T)(omitted As List(Of Object),
                                                category As String,
                                                originalItems As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
                                                selectedItems As IEnumerable(Of KnowledgeRetrievalRankedItem(Of T)),
                                                reason As String)

        ' A null selectedItems is not an early exit. It means nothing was selected, so every
        ' grounded candidate is listed.
        If omitted Is Nothing OrElse originalItems Is Nothing Then
            Return
        End If

        ' Because the set ignores case, "ABC" and "abc" count as the same selection, and duplicate
        ' selected Ids collapse into one.
        Dim selectedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If selectedItems IsNot Nothing Then
            For Each item In selectedItems
                Dim selectedId = GetKnowledgeTraceId(item)
                If Not String.IsNullOrWhiteSpace(selectedId) Then
                    selectedIds.Add(selectedId)
                End If
            Next
        End If

        ' Only candidates with a grounded match are recorded. Candidates with only weak semantic,
        ' structured or outcome scores leave no trace.
        For Each candidate In originalItems.Where(AddressOf HasGroundedKnowledgeMatch)
            ' A ranked item whose Item is null can still pass the grounded test on its scores
            ' alone. It then gets Id "" and summary "" and is listed.
            Dim candidateId = GetKnowledgeTraceId(candidate)
            ' Selection is matched by trimmed Id, ignoring case. Items with a blank Id can never
            ' match, so each one is listed as omitted even if it was chosen.
            If Not String.IsNullOrWhiteSpace(candidateId) AndAlso selectedIds.Contains(candidateId) Then
                Continue For
            End If

            ' The entry uses PascalCase property names, unlike the lowercase names in the Describe
            ' methods' objects. Scores holds the same ten-part breakdown that DescribeTraceScores
            ' builds.
            omitted.Add(New With {
                .Category = category,
                .Id = candidateId,
                .Summary = GetKnowledgeTraceSummary(candidate),
                .Score = If(candidate Is Nothing, 0.0, candidate.Score),
                .Reason = reason,
                .Scores = DescribeTraceScores(candidate)
            })
        Next

    End Sub

    ''' <summary>
    ''' Reads an "Id" property by reflection, so it works for any T. Trimming means " 7 " and "7"
    ''' match in AddOmittedKnowledge. The result is "" when the item, its Item or the property is
    ''' missing.
    ''' </summary>
    Friend Shared Function GetKnowledgeTraceId(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As String

        If item Is Nothing OrElse item.Item Is Nothing Then
            Return ""
        End If

        Return If(TryGetPropertyValue(item.Item, "Id"), "").Trim()

    End Function

    ''' <summary>
    ''' Reads the candidate properties by reflection, so a type that has only Content still gets a
    ''' summary from Content.
    ''' </summary>
    Friend Shared Function GetKnowledgeTraceSummary(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As String

        If item Is Nothing OrElse item.Item Is Nothing Then
            Return ""
        End If

        ' Returns the first non-blank property in this order. If none is set, it falls back to
        ' ToString.
        For Each prop In New String() {"Name", "Description", "Guidance", "Content", "UserRequest"}
            Dim value = TryGetPropertyValue(item.Item, prop)
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next

        ' This fallback is not trimmed. For a type that does not override ToString, it gives the
        ' type name.
        Return item.Item.ToString()

    End Function

    ''' <summary>
    ''' Lists the components in a fixed order: exact, identifier, lexical, synonym, learned,
    ''' semantic, structured, outcome. For example, exact 2, lexical 3.456 and outcome -1 give
    ''' "selected because exact=2, lexical=3.46, outcome=-1".
    ''' </summary>
    Friend Shared Function BuildScoreReason(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As String

        If item Is Nothing Then
            Return ""
        End If

        Dim reasons As New List(Of String)()

        If item.ExactScore > 0 Then
            ' "0.##" gives 3.456 as "3.46" and 2 as "2". The decimal separator follows the current
            ' culture.
            reasons.Add($"exact={item.ExactScore:0.##}")
        End If
        If item.IdentifierScore > 0 Then
            reasons.Add($"identifier={item.IdentifierScore:0.##}")
        End If
        If item.LexicalScore > 0 Then
            reasons.Add($"lexical={item.LexicalScore:0.##}")
        End If
        If item.SynonymScore > 0 Then
            reasons.Add($"synonym={item.SynonymScore:0.##}")
        End If
        If item.LearnedScore > 0 Then
            reasons.Add($"learned={item.LearnedScore:0.##}")
        End If
        If item.SemanticScore > 0 Then
            reasons.Add($"semantic={item.SemanticScore:0.##}")
        End If
        If item.StructuredScore > 0 Then
            reasons.Add($"structured={item.StructuredScore:0.##}")
        End If
        ' Outcome is shown whenever it is nonzero, because it can be negative. The other parts are
        ' shown only when positive. Recall and the final score are never listed.
        If item.OutcomeScore <> 0 Then
            reasons.Add($"outcome={item.OutcomeScore:0.##}")
        End If

        ' Reached when no listed component applies, including when the only nonzero value is
        ' recall or the final score.
        If reasons.Count = 0 Then
            Return "selected by fallback ordering"
        End If

        Return "selected because " & String.Join(", ", reasons)

    End Function

    ''' <summary>
    ''' Includes all ten components, even those that are zero, under lowercase names. A null item
    ''' gives Nothing, which the Describe methods pass through as their scores field.
    ''' </summary>
    Friend Shared Function DescribeTraceScores(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As Object

        If item Is Nothing Then
            Return Nothing
        End If

        Return New With {
            .final = item.Score,
            .recall = item.RecallScore,
            .semantic = item.SemanticScore,
            .structured = item.StructuredScore,
            .exact = item.ExactScore,
            .lexical = item.LexicalScore,
            .synonym = item.SynonymScore,
            .learned = item.LearnedScore,
            .identifier = item.IdentifierScore,
            .outcome = item.OutcomeScore
        }

    End Function

    ''' <summary>
    ''' The summary shows the join direction as "FromTable.FromColumn -&gt; ToTable.ToColumn". The
    ''' IsEnabled and IsPreferred fields keep PascalCase, unlike the other fields of this object.
    ''' </summary>
    Friend Shared Function DescribeJoinRuleTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeJoinRule)) As Object

        ' A null item or item.Item gives empty text and false flags, so the trace always has the
        ' same shape.
        Dim rule = item?.Item
        Return New With {
            .id = If(rule?.Id, ""),
            .category = "join_rule",
            .summary = If(rule Is Nothing, "", $"{rule.FromTable}.{rule.FromColumn} -> {rule.ToTable}.{rule.ToColumn}"),
            .IsEnabled = If(rule?.IsEnabled, False),
            .IsPreferred = If(rule?.IsPreferred, False),
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' The summary reads "LessonKind: AffectedTable.AffectedColumn". The enabled flag is true
    ''' whenever DisabledAtUtc is null, and a null lesson makes the null-conditional result Nothing,
    ''' so it is true then as well. Missing counts and confidence default to 0.
    ''' </summary>
    Friend Shared Function DescribeRepairLessonTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeRepairLesson)) As Object

        Dim lesson = item?.Item
        Return New With {
            .id = If(lesson?.Id, ""),
            .category = "repair_lesson",
            .summary = If(lesson Is Nothing, "", $"{lesson.LessonKind}: {lesson.AffectedTable}.{lesson.AffectedColumn}"),
            .evidenceCount = If(lesson?.EvidenceCount, 0),
            .confidence = If(lesson?.ConfidenceScore, 0.0),
            .fingerprint = If(lesson?.SchemaFingerprint, ""),
            .enabled = lesson?.DisabledAtUtc Is Nothing,
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' The summary is the query description, shortened by TrimForPrompt with a limit of 280. The
    ''' enabled flag follows the same DisabledAtUtc rule as repair lessons.
    ''' </summary>
    Friend Shared Function DescribeSuccessfulQueryTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)) As Object

        Dim query = item?.Item
        Return New With {
            .id = If(query?.Id, ""),
            .category = "successful_query",
            .summary = ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(If(query?.Description, ""), 280),
            .useCount = If(query?.UseCount, 0),
            .confidence = If(query?.ConfidenceScore, 0.0),
            .fingerprint = If(query?.SchemaFingerprint, ""),
            .enabled = query?.DisabledAtUtc Is Nothing,
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' Uses the same successful-query type under a different category tag. The tables and joins
    ''' lists are parsed from JoinSkeletonSignature, and both are empty lists when the query is
    ''' null, so consumers always get lists.
    ''' </summary>
    Friend Shared Function DescribeJoinSkeletonSupportTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery)) As Object

        Dim query = item?.Item
        Return New With {
            .id = If(query?.Id, ""),
            .category = "join_skeleton_support",
            .summary = ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(If(query?.Description, ""), 280),
            .tables = If(query Is Nothing, New List(Of String)(), ReportBuilderSqlShapeService.ExtractJoinSkeletonTables(query.JoinSkeletonSignature)),
            .joins = If(query Is Nothing, New List(Of String)(), ReportBuilderSqlShapeService.ExtractJoinSkeletonJoins(query.JoinSkeletonSignature)),
            .fingerprint = If(query?.SchemaFingerprint, ""),
            .enabled = query?.DisabledAtUtc Is Nothing,
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' The summary comes from the report Name rather than a description. The source fields default
    ''' to "".
    ''' </summary>
    Friend Shared Function DescribeExampleReportTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)) As Object

        Dim example = item?.Item
        Return New With {
            .id = If(example?.Id, ""),
            .category = "example_report",
            .summary = ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(If(example?.Name, ""), 280),
            .sourceKind = If(example?.SourceKind, ""),
            .sourceView = If(example?.SourceViewName, ""),
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' The summary comes from the memory Content, shortened to 280. The kind, importance and scope
    ''' fields are passed through as text and default to "".
    ''' </summary>
    Friend Shared Function DescribeMemoryTrace(item As KnowledgeRetrievalRankedItem(Of KnowledgeUserMemory)) As Object

        Dim memory = item?.Item
        Return New With {
            .id = If(memory?.Id, ""),
            .category = "memory",
            .summary = ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(If(memory?.Content, ""), 280),
            .kind = If(memory?.Kind, ""),
            .importance = If(memory?.Importance, ""),
            .scope = If(memory?.Scope, ""),
            .reason = BuildScoreReason(item),
            .scores = DescribeTraceScores(item)
        }

    End Function

    ''' <summary>
    ''' Any positive exact, lexical, identifier, synonym or learned score is enough on its own.
    ''' Semantic similarity counts only through the strong test, and structured, outcome and recall
    ''' scores alone never count. For example, lexical 0.1 passes, semantic 23 with structured 5
    ''' passes, and semantic 19 with nothing else fails.
    ''' </summary>
    Friend Shared Function HasGroundedKnowledgeMatch(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As Boolean

        If item Is Nothing Then
            Return False
        End If

        Return item.ExactScore > 0 OrElse
               item.LexicalScore > 0 OrElse
               item.IdentifierScore > 0 OrElse
               item.SynonymScore > 0 OrElse
               item.LearnedScore > 0 OrElse
               HasStrongSemanticKnowledgeMatch(item)

    End Function

    ''' <summary>
    ''' A null item is never strong. Outside this class, this test is also what lets a purely
    ''' semantic candidate appear in omitted traces.
    ''' </summary>
    Friend Shared Function HasStrongSemanticKnowledgeMatch(Of T)(item As KnowledgeRetrievalRankedItem(Of T)) As Boolean

        If item Is Nothing Then
            Return False
        End If

        ' Semantic similarity alone counts at 24 or above, or at 20 or above when the structured
        ' score is at least 2. For example, semantic 22 with structured 1 is not strong.
        Return item.SemanticScore >= 24 OrElse (item.SemanticScore >= 20 AndAlso item.StructuredScore >= 2)

    End Function

    ''' <summary>
    ''' Reads a public property by its case-sensitive name. A missing property, a null value or any
    ''' exception from the lookup or getter all give "".
    ''' </summary>
    Private Shared Function TryGetPropertyValue(instance As Object, propertyName As String) As String

        If instance Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return ""
        End If

        Try
            ' GetProperty by name finds only public properties. It throws when the name is
            ' ambiguous, such as a property that hides a base one, and the Catch below turns that
            ' into "".
            Dim prop = instance.GetType().GetProperty(propertyName)
            If prop Is Nothing Then
                Return ""
            End If

            ' The value is converted with ToString, so a numeric Id of 42 becomes "42" and
            ' compares as text.
            Return If(prop.GetValue(instance)?.ToString(), "")
        Catch
            Return ""
        End Try

    End Function

End Class
