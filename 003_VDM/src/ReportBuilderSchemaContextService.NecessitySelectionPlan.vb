' Builds a schema selection plan that decides which catalog tables and columns a report request
' needs. Forced inputs are recorded first at confidence 100: tables from the current SQL, explicit
' tables and explicit columns. Relationship hints are then logged, and owners are inferred from
' the request's tokens and concepts. Every inferred owner either becomes a selected table or, when
' equally confident candidates span several tables, is logged as ambiguous. When the model has
' declared evidence, token-based inference is skipped and declared outputs replace the request's
' output concepts. The single plan object is mutated by every helper, and join-path expansion and
' blocked-table marking run last.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService
    Private Shared Function BuildNecessitySelectionPlan(
            semanticCatalog As SchemaSemanticCatalog,
            latestRequest As String,
            currentReportContext As String,
            explicitForcedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
            explicitForcedColumns As IEnumerable(Of SchemaSelectionDecision),
            currentSqlForcedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
            relationshipHintIdentifiers As HashSet(Of String),
            evidenceNeeds As ReportBuilderEvidenceNeeds) As SchemaSelectionPlan
        ' Concepts are extracted before the catalog check, so even a Nothing catalog yields a plan
        ' carrying parsed concepts; the vocabulary argument is then Nothing through the ?.
        ' operator.
        Dim plan As New SchemaSelectionPlan With {
            .RequestedConcepts = ExtractSchemaRequestConcepts(latestRequest, semanticCatalog?.Vocabulary)
        }

        If semanticCatalog Is Nothing Then
            Return plan
        End If

        ' Evaluated once; it switches off the schema-question, token-owner and subject-signal
        ' steps below and leaves only concept-based resolution.
        Dim hasModelDeclaredEvidence As Boolean = HasModelDeclaredSchemaEvidence(evidenceNeeds)
        ' Each optional collection is swapped for an empty sequence when Nothing, so callers may
        ' pass Nothing for any of them.
        For Each forcedTable As ReportBuilderSchemaTableMetadata In If(currentSqlForcedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)())
            AddSelectedTable(plan, semanticCatalog, forcedTable.Key, "", Nothing, "current_sql_table", 100, "")
        Next

        For Each forcedTable As ReportBuilderSchemaTableMetadata In If(explicitForcedTables, Enumerable.Empty(Of ReportBuilderSchemaTableMetadata)())
            AddSelectedTable(plan, semanticCatalog, forcedTable.Key, "", Nothing, "explicit_table", 100, "")
        Next

        ' An explicit column is logged both as a forced match and as an output owner, and its
        ' table is selected with the decision's own reason, confidence and phrase; Nothing entries
        ' are skipped.
        For Each forcedColumn As SchemaSelectionDecision In If(explicitForcedColumns, Enumerable.Empty(Of SchemaSelectionDecision)())
            If forcedColumn Is Nothing Then
                Continue For
            End If
            plan.ForcedColumnMatches.Add(forcedColumn)
            plan.ResolvedOutputOwners.Add(forcedColumn)
            AddSelectedTable(plan, semanticCatalog, forcedColumn.TableKey, forcedColumn.ColumnName, forcedColumn.MatchedTokens, forcedColumn.Reason, forcedColumn.Confidence, forcedColumn.SourcePhrase)
        Next

        ' Each hint becomes a decision with the identifier as column, token and phrase but no
        ' table key; hints are only recorded here and select no table.
        For Each hintIdentifier As String In If(relationshipHintIdentifiers, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
            plan.RelationshipHints.Add(New SchemaSelectionDecision With {
                .ColumnName = hintIdentifier,
                .Reason = "relationship_hint",
                .MatchedTokens = New List(Of String) From {hintIdentifier},
                .Confidence = 100,
                .SourcePhrase = hintIdentifier
            })
        Next

        ' A direct schema question without declared evidence selects at most 24 subject tables,
        ' each at confidence 75.
        If Not hasModelDeclaredEvidence AndAlso plan.RequestedConcepts.IsSchemaQuestion Then
            For Each subjectTable As SchemaSemanticTable In ResolveSubjectTables(semanticCatalog, plan.RequestedConcepts).Take(24)
                AddSelectedTable(plan, semanticCatalog, subjectTable.Metadata.Key, "", Nothing, "direct_schema_question", 75, "")
            Next
        End If

        If Not hasModelDeclaredEvidence Then
            ' Measure tokens log into the output owners here, while measure concepts further down
            ' log into the filter owners under a different reason.
            ResolveRequiredOwners(semanticCatalog, plan, plan.RequestedConcepts.OutputTokens, "requested_output_owner", plan.ResolvedOutputOwners)
            ResolveRequiredOwners(semanticCatalog, plan, plan.RequestedConcepts.FilterTokens, "requested_filter_owner", plan.ResolvedFilterOwners)
            ResolveRequiredOwners(semanticCatalog, plan, plan.RequestedConcepts.MeasureTokens, "requested_measure_owner", plan.ResolvedOutputOwners)
            AddSubjectSignalTables(semanticCatalog, plan)
        End If
        ' Declared outputs take over from the request's own output concepts only when they hold
        ' some value; otherwise the parsed output concepts are used.
        If evidenceNeeds IsNot Nothing AndAlso HasAnyEvidenceValues(evidenceNeeds.Outputs) Then
            ResolveDeclaredOutputOwners(semanticCatalog, plan, evidenceNeeds.Outputs)
        Else
            ResolveConceptOwners(semanticCatalog, plan, plan.RequestedConcepts.OutputConcepts, "requested_output_owner", plan.ResolvedOutputOwners)
        End If
        ' Filter, measure and sort concepts are resolved whether or not evidence was declared.
        ResolveConceptOwners(semanticCatalog, plan, plan.RequestedConcepts.FilterConcepts, "requested_filter_owner", plan.ResolvedFilterOwners)
        ResolveConceptOwners(semanticCatalog, plan, plan.RequestedConcepts.MeasureConcepts, "requested_measure_filter_owner", plan.ResolvedFilterOwners)
        ResolveConceptOwners(semanticCatalog, plan, plan.RequestedConcepts.SortConcepts, "requested_sort_owner", plan.ResolvedOutputOwners)
        ' Fallback when nothing was selected: up to two subject tables are added for
        ' clarification, using AmbiguousUnqualifiedColumnMatchTableLimit as their confidence.
        If plan.SelectedTables.Count = 0 Then
            For Each subjectTable As SchemaSemanticTable In ResolveSubjectTables(semanticCatalog, plan.RequestedConcepts).Take(2)
                AddSelectedTable(plan, semanticCatalog, subjectTable.Metadata.Key, "", Nothing, "subject_candidate_for_clarification", AmbiguousUnqualifiedColumnMatchTableLimit, "")
            Next
        End If

        ' Runs after all selection so join expansion works on the final table set, before blocked
        ' tables are added.
        ExpandValidatedJoinPaths(semanticCatalog, plan)
        AddBlockedTables(semanticCatalog, plan)
        Return plan
    End Function

    Private Shared Sub ResolveDeclaredOutputOwners(
            semanticCatalog As SchemaSemanticCatalog,
            plan As SchemaSelectionPlan,
            outputs As IEnumerable(Of String))
        If semanticCatalog Is Nothing OrElse plan Is Nothing OrElse outputs Is Nothing Then
            Return
        End If
        ' Blank phrases are dropped and case-insensitive duplicates collapse, so "Total" and
        ' "total" are resolved once.
        For Each outputPhrase As String In outputs.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim requestConcepts As SchemaRequestConcepts = ExtractSchemaRequestConcepts(outputPhrase, semanticCatalog.Vocabulary)
            ' Output and measure concepts of each phrase are resolved together, with a boost of
            ' 100 added to the chosen owner's confidence.
            ResolveConceptOwners(semanticCatalog, plan, requestConcepts.OutputConcepts.Concat(requestConcepts.MeasureConcepts), "requested_output_owner", plan.ResolvedOutputOwners, 100)
        Next
    End Sub

    ''' <summary>
    ''' Picks one owning column for each token, or records the tie when the best candidates disagree
    ''' on the table.
    ''' </summary>
    Private Shared Sub ResolveRequiredOwners(
            semanticCatalog As SchemaSemanticCatalog,
            plan As SchemaSelectionPlan,
            tokens As HashSet(Of String),
            reason As String,
            ownerLog As List(Of SchemaSelectionDecision))
        If semanticCatalog Is Nothing OrElse plan Is Nothing OrElse tokens Is Nothing OrElse tokens.Count = 0 Then
            Return
        End If

        ' Tokens are walked in case-insensitive sorted order, so the set's enumeration order
        ' cannot change which owners are added first.
        For Each token As String In tokens.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)
            Dim candidates As List(Of SchemaSelectionDecision) =
                FindOwnerCandidates(semanticCatalog, plan.RequestedConcepts, token, reason).ToList()

            If candidates.Count = 0 Then
                Continue For
            End If
            ' The first candidate is treated as the best, so its confidence defines the top tier.
            Dim topConfidence As Integer = candidates(0).Confidence
            Dim topCandidates As List(Of SchemaSelectionDecision) =
                candidates.Where(Function(candidate) candidate.Confidence = topConfidence).ToList()
            ' Example: two candidates at 90 from tables A and B are both marked ambiguous and
            ' nothing is selected; two at 90 both from table A are not ambiguous, and the first
            ' one wins.
            If topCandidates.Count > 1 AndAlso
               topCandidates.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).Count() <> 1 Then
                For Each ambiguousCandidate As SchemaSelectionDecision In topCandidates
                    ambiguousCandidate.Reason = "ambiguous_owner_requires_clarification"
                    plan.AmbiguousOwners.Add(ambiguousCandidate)
                Next
                Continue For
            End If

            ' The winning decision object is changed in place, so the logged entry and the
            ' selection share the token as source phrase.
            Dim owner As SchemaSelectionDecision = candidates(0)
            owner.SourcePhrase = token
            ownerLog.Add(owner)
            AddSelectedTable(plan, semanticCatalog, owner.TableKey, owner.ColumnName, owner.MatchedTokens, reason, owner.Confidence, owner.SourcePhrase)
        Next
    End Sub

    ''' <summary>
    ''' Follows the same tie rule as the token version but works on whole concepts and can raise the
    ''' winner's confidence.
    ''' </summary>
    Private Shared Sub ResolveConceptOwners(
            semanticCatalog As SchemaSemanticCatalog,
            plan As SchemaSelectionPlan,
            concepts As IEnumerable(Of SchemaFieldConcept),
            reason As String,
            ownerLog As List(Of SchemaSelectionDecision),
            Optional confidenceBoost As Integer = 0)
        If semanticCatalog Is Nothing OrElse plan Is Nothing OrElse concepts Is Nothing Then
            Return
        End If

        ' Concepts without tokens are skipped, and the rest run in phrase order for a repeatable
        ' result.
        For Each concept As SchemaFieldConcept In concepts.Where(Function(item) item IsNot Nothing AndAlso item.Tokens.Count > 0).OrderBy(Function(item) item.Phrase, StringComparer.OrdinalIgnoreCase)
            Dim candidates As List(Of SchemaSelectionDecision) =
                FindConceptOwnerCandidates(semanticCatalog, plan.RequestedConcepts, concept, reason).ToList()

            If candidates.Count = 0 Then
                Continue For
            End If
            Dim topConfidence As Integer = candidates(0).Confidence
            Dim topCandidates As List(Of SchemaSelectionDecision) =
                candidates.Where(Function(candidate) candidate.Confidence = topConfidence).ToList()
            If topCandidates.Count > 1 AndAlso
               topCandidates.Select(Function(item) item.TableKey).Distinct(StringComparer.OrdinalIgnoreCase).Count() <> 1 Then
                For Each ambiguousCandidate As SchemaSelectionDecision In topCandidates
                    ambiguousCandidate.Reason = "ambiguous_owner_requires_clarification"
                    plan.AmbiguousOwners.Add(ambiguousCandidate)
                Next
                Continue For
            End If

            Dim owner As SchemaSelectionDecision = candidates(0)
            owner.SourcePhrase = concept.Phrase
            ' A negative boost counts as zero; with a boost of 100, a winner at 80 is logged and
            ' selected at 180.
            owner.Confidence += Math.Max(0, confidenceBoost)
            ownerLog.Add(owner)
            AddSelectedTable(plan, semanticCatalog, owner.TableKey, owner.ColumnName, owner.MatchedTokens, reason, owner.Confidence, owner.SourcePhrase)
        Next
    End Sub
End Class
