' Turns the knowledge editor's input controls into knowledge items, finds the item behind the
' focused row of each grid, and builds the guidance text for whichever tab is selected. Each
' ReadXFromEditor method takes the item Id from a control's Tag, uses a new Id when the Tag is
' empty, looks up the saved item with that Id, and passes both versions to MergeEditorItem. The
' GetSelectedX methods read the "Id" cell of a grid's focused row and find the matching item in
' the form's lists. Guidance text and agent previews are chosen by tab caption text, so renaming a
' tab caption changes which branch runs. Option Compare Text makes the Select Case caption matches
' ignore case.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTab

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The name box's Tag holds the Id of the report being edited. An empty Tag means a new report,
    ''' which gets a 32-character hex Guid in "N" format.
    ''' </summary>
    Private Function ReadExampleReportFromEditor() As KnowledgeExampleReport
        Dim itemId = TryCast(_exampleReportNameTextEdit.Tag, String)
        If itemId Is Nothing Then
            itemId = Guid.NewGuid().ToString("N")
        End If
        ' Ids are matched ignoring case. When no saved report matches, existingItem is Nothing and
        ' the fields below that depend on it fall back to empty values.
        Dim existingItem = _exampleReports.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))
        ' The editor has no controls for the Source* fields or Parameters, so they come from the
        ' saved report. A new report gets empty strings and an empty parameter list instead.
        Dim editedItem = New KnowledgeExampleReport With {
            .Id = itemId,
            .Name = _exampleReportNameTextEdit.Text.Trim(),
            .Description = _exampleReportDescriptionTextEdit.Text.Trim(),
            .UserRequest = _exampleReportRequestTextEdit.Text.Trim(),
            .SqlTemplate = _exampleReportSqlTextEdit.Text.Trim(),
            .SourceSqlTemplate = If(existingItem Is Nothing, "", existingItem.SourceSqlTemplate),
            .SourceSqlSha256 = If(existingItem Is Nothing, "", existingItem.SourceSqlSha256),
            .SourceKind = If(existingItem Is Nothing, "", existingItem.SourceKind),
            .SourceViewName = If(existingItem Is Nothing, "", existingItem.SourceViewName),
            .SourceFilePath = If(existingItem Is Nothing, "", existingItem.SourceFilePath),
            .FinishedReportDescription = _exampleReportFinishedReportDescriptionTextEdit.Text.Trim(),
            .FinishedReportXml = _exampleReportFinishedReportXmlTextEdit.Text.Trim(),
            .VisualizeDescription = _exampleReportVisualizeDescriptionTextEdit.Text.Trim(),
            .VisualizeXml = _exampleReportVisualizeXmlTextEdit.Text.Trim(),
            .EmbeddedExpressions = ConnectionKnowledgeStore.ParseEmbeddedExpressionsText(_exampleReportExpressionsTextEdit.Text),
            .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(If(existingItem?.Parameters, New List(Of ViewParameter)()))
        }
        ' The listed property names are the fields this editor exposes. The Source* fields and
        ' Parameters are left out of the list, so they keep the values set above.
        Return ConnectionKnowledgeProfilePersistence.MergeEditorItem(
            _exampleReportNameTextEdit,
            editedItem,
            existingItem,
            "Name",
            "Description",
            "UserRequest",
            "SqlTemplate",
            "FinishedReportDescription",
            "FinishedReportXml",
            "VisualizeDescription",
            "VisualizeXml",
            "EmbeddedExpressions")
    End Function

    ''' <summary>
    ''' Same flow as the example-report reader, but the item Id is kept in the kind combo's Tag
    ''' instead of a text box.
    ''' </summary>
    Private Function ReadMemoryFromEditor() As KnowledgeUserMemory
        Dim itemId = TryCast(_memoryKindCombo.Tag, String)
        If itemId Is Nothing Then
            itemId = Guid.NewGuid().ToString("N")
        End If
        Dim existingItem = _userMemories.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))
        ' Convert.ToString turns a null EditValue into an empty string before it is normalized.
        ' The Normalize helpers decide what an empty or unknown kind, importance or scope becomes.
        Dim editedItem = New KnowledgeUserMemory With {
            .Id = itemId,
            .Kind = ConnectionKnowledgeStore.NormalizeMemoryKind(Convert.ToString(_memoryKindCombo.EditValue)),
            .Importance = ConnectionKnowledgeStore.NormalizeMemoryImportance(Convert.ToString(_memoryImportanceCombo.EditValue)),
            .Scope = ConnectionKnowledgeStore.NormalizeMemoryScope(Convert.ToString(_memoryScopeCombo.EditValue)),
            .Content = _memoryContentTextEdit.Text.Trim()
        }
        ' Only these four property names are passed, which matches the four fields the memory
        ' editor sets.
        Return ConnectionKnowledgeProfilePersistence.MergeEditorItem(
            _memoryKindCombo,
            editedItem,
            existingItem,
            "Kind",
            "Importance",
            "Scope",
            "Content")
    End Function

    ''' <summary>
    ''' Confidence defaults to 1.0. A failed TryParse sets its output to 0, so the next line puts
    ''' back 1.0. Blank or non-numeric input therefore means full confidence, not zero.
    ''' </summary>
    Private Function ReadSchemaVocabularyFromEditor() As KnowledgeSchemaVocabularyEntry
        Dim confidence As Double = 1.0
        ' TryParse uses the current culture, so the decimal separator the user types must match
        ' the machine's locale.
        If Not Double.TryParse(_schemaVocabularyConfidenceTextEdit.Text.Trim(), confidence) Then
            confidence = 1.0
        End If
        ' The term box's Tag carries the Id of the entry being edited. When it is empty, the entry
        ' is treated as new and gets a fresh Guid.
        Dim itemId = TryCast(_schemaVocabularyTermTextEdit.Tag, String)
        If itemId Is Nothing Then
            itemId = Guid.NewGuid().ToString("N")
        End If
        Dim existingItem = _schemaVocabulary.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))
        ' ConfidenceScore is clamped to the range 0 to 1. For example, "1.5" is stored as 1.0,
        ' "-0.2" as 0.0, and "abc" as 1.0 through the fallback above.
        Dim editedItem = New KnowledgeSchemaVocabularyEntry With {
            .Id = itemId,
            .Term = _schemaVocabularyTermTextEdit.Text.Trim(),
            .Variants = ParseSchemaVocabularyVariants(_schemaVocabularyVariantsTextEdit.Text),
            .Scope = ConnectionKnowledgeStore.NormalizeSchemaVocabularyScope(Convert.ToString(_schemaVocabularyScopeCombo.EditValue)),
            .AppliesTo = _schemaVocabularyAppliesToTextEdit.Text.Trim(),
            .Source = ConnectionKnowledgeStore.NormalizeSchemaVocabularySource(Convert.ToString(_schemaVocabularySourceCombo.EditValue)),
            .ConfidenceScore = Math.Max(0R, Math.Min(1.0R, confidence)),
            .Notes = _schemaVocabularyNotesTextEdit.Text.Trim(),
            .Meaning = _schemaVocabularyMeaningTextEdit.Text.Trim(),
            .Units = _schemaVocabularyUnitsTextEdit.Text.Trim(),
            .RowGrain = _schemaVocabularyRowGrainTextEdit.Text.Trim(),
            .RelationshipMultiplicity = _schemaVocabularyMultiplicityTextEdit.Text.Trim(),
            .AggregationGuidance = _schemaVocabularyAggregationTextEdit.Text.Trim(),
            .EvidenceSource = _schemaVocabularyEvidenceTextEdit.Text.Trim(),
            .IsEnabled = _schemaVocabularyEnabledCheckEdit.Checked
        }
        ' Every field the vocabulary editor sets is listed here, including IsEnabled and
        ' ConfidenceScore, so the merge covers the whole form.
        Return ConnectionKnowledgeProfilePersistence.MergeEditorItem(
            _schemaVocabularyTermTextEdit,
            editedItem,
            existingItem,
            "Term",
            "Variants",
            "Scope",
            "AppliesTo",
            "Source",
            "ConfidenceScore",
            "Meaning",
            "Units",
            "RowGrain",
            "RelationshipMultiplicity",
            "AggregationGuidance",
            "EvidenceSource",
            "Notes",
            "IsEnabled")
    End Function

    ''' <summary>
    ''' Splits on any run of commas, CR or LF characters and trims each piece before normalizing.
    ''' For example, "qty, quantity\r\nQTY" becomes "qty", "quantity", "QTY". Null input is treated
    ''' as an empty string, and any blank pieces are left to NormalizeSchemaVocabularyTerms.
    ''' </summary>
    Private Shared Function ParseSchemaVocabularyVariants(value As String) As List(Of String)
        Return ConnectionKnowledgeStore.NormalizeSchemaVocabularyTerms(
            Regex.Split(If(value, ""), "[,\r\n]+").Select(Function(item) item.Trim()))
    End Function

    ''' <summary>
    ''' Reads the "Id" cell of the focused grid row and finds the join rule with that Id, ignoring
    ''' case. Returns Nothing when no rule matches.
    ''' </summary>
    Private Function GetSelectedJoinRule() As KnowledgeJoinRule

        Dim itemId = Convert.ToString(_joinRulesView.GetFocusedRowCellValue("Id"))
        Return _joinRules.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Same lookup as the join rules, applied to the example reports grid and list.
    ''' </summary>
    Private Function GetSelectedExampleReport() As KnowledgeExampleReport

        Dim itemId = Convert.ToString(_exampleReportsView.GetFocusedRowCellValue("Id"))
        Return _exampleReports.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Same focused-row Id lookup, applied to the successful queries grid and list.
    ''' </summary>
    Private Function GetSelectedSuccessfulQuery() As KnowledgeSuccessfulQuery

        Dim itemId = Convert.ToString(_successfulQueriesView.GetFocusedRowCellValue("Id"))
        Return _successfulQueries.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Same focused-row Id lookup, applied to the repair lessons grid and list.
    ''' </summary>
    Private Function GetSelectedRepairLesson() As KnowledgeRepairLesson

        Dim itemId = Convert.ToString(_repairLessonsView.GetFocusedRowCellValue("Id"))
        Return _repairLessons.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Both grids show items from the same _learningCandidates list. The Id is read from the
    ''' History grid when that tab is active, and from the action grid otherwise.
    ''' </summary>
    Private Function GetSelectedLearningCandidate() As KnowledgeLearningCandidate

        Dim itemId = Convert.ToString(If(IsLearningHistoryViewActive(), _learningHistoryView.GetFocusedRowCellValue("Id"), _learningCandidatesView.GetFocusedRowCellValue("Id")))
        Return _learningCandidates.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Detection relies on the tab caption being "History", ignoring case. A null selected tab
    ''' gives Nothing, which does not equal "History", so the method returns False.
    ''' </summary>
    Private Function IsLearningHistoryViewActive() As Boolean
        Return String.Equals(_learningReviewViews.SelectedTabPage?.Text, "History", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Same focused-row Id lookup, applied to the memories grid and list. It searches both user and
    ''' profile memories.
    ''' </summary>
    Private Function GetSelectedMemory() As KnowledgeUserMemory

        Dim itemId = Convert.ToString(_memoriesView.GetFocusedRowCellValue("Id"))
        Return _userMemories.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Same focused-row Id lookup, applied to the schema vocabulary grid and list.
    ''' </summary>
    Private Function GetSelectedSchemaVocabulary() As KnowledgeSchemaVocabularyEntry

        Dim itemId = Convert.ToString(_schemaVocabularyView.GetFocusedRowCellValue("Id"))
        Return _schemaVocabulary.FirstOrDefault(Function(item) String.Equals(item.Id, itemId, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Returns the first argument that is not null or whitespace, trimmed. For example, ("", "  x
    ''' ") gives "x". With all blank arguments or a null array it returns "".
    ''' </summary>
    Private Shared Function FirstLearningCandidateText(ParamArray values() As String) As String
        If values Is Nothing Then
            Return ""
        End If
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Formats the promotion target as "kind:id". With kind "K" and id "7" it gives "K:7". A blank
    ''' id gives just "K", a blank kind with id "7" gives ":7", and blanks for both give "".
    ''' </summary>
    Private Shared Function BuildLearningCandidateTargetText(candidate As KnowledgeLearningCandidate) As String
        If candidate Is Nothing Then
            Return ""
        End If
        Dim targetKind = If(candidate.PromotionTargetKind, "").Trim()
        Dim targetId = If(candidate.PromotionTargetId, "").Trim()
        If String.IsNullOrWhiteSpace(targetKind) AndAlso String.IsNullOrWhiteSpace(targetId) Then
            Return ""
        End If
        If String.IsNullOrWhiteSpace(targetId) Then
            Return targetKind
        End If
        Return $"{targetKind}:{targetId}"
    End Function

    ''' <summary>
    ''' Promotion needs a candidate the maintenance service calls actionable that is not already
    ''' promoted with a target. Only the two listed kinds can pass, and each needs its own SQL and
    ''' text fields to be non-blank.
    ''' </summary>
    Private Shared Function CanPromoteLearningCandidate(candidate As KnowledgeLearningCandidate) As Boolean
        If candidate Is Nothing OrElse Not ConnectionKnowledgeMaintenanceService.IsLearningCandidateActionable(candidate) Then
            Return False
        End If
        ' A "promoted" state alone does not block promotion. Promotion is refused only when a
        ' PromotionTargetId is also recorded.
        If String.Equals(candidate.State, "promoted", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(candidate.PromotionTargetId) Then
            Return False
        End If
        Dim kind = ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
        Select Case kind
            Case "successful_query"
                ' A successful query needs SQL (Sql first, CorrectedSql as fallback) and request
                ' text (EffectiveUserRequest first, UserRequest as fallback).
                Return Not String.IsNullOrWhiteSpace(FirstLearningCandidateText(candidate.Sql, candidate.CorrectedSql)) AndAlso
                    Not String.IsNullOrWhiteSpace(FirstLearningCandidateText(candidate.EffectiveUserRequest, candidate.UserRequest))
            Case "repair_lesson"
                ' A repair lesson needs the failing SQL (FailedSql, or Sql as fallback) and a
                ' CorrectedSql. CorrectedSql has no fallback.
                Return Not String.IsNullOrWhiteSpace(FirstLearningCandidateText(candidate.FailedSql, candidate.Sql)) AndAlso
                    Not String.IsNullOrWhiteSpace(candidate.CorrectedSql)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Adds the note as a new line stamped with the UTC time in the "u" pattern (yyyy-MM-dd
    ''' HH:mm:ssZ). A blank note leaves the trimmed existing notes unchanged and adds no timestamp.
    ''' </summary>
    Private Shared Function AppendLearningCandidateReviewNote(existingNotes As String, note As String) As String
        Dim current = If(existingNotes, "").Trim()
        Dim addition = If(note, "").Trim()
        If String.IsNullOrWhiteSpace(addition) Then
            Return current
        End If
        Dim entry = $"{DateTime.UtcNow:u} {addition}"
        If String.IsNullOrWhiteSpace(current) Then
            Return entry
        End If
        Return $"{current}{Environment.NewLine}{entry}"
    End Function

    ''' <summary>
    ''' Sets the header and guidance labels from the selected main tab, and for Schema Discovery and
    ''' Agents also from the selected sub-tab. It then refreshes the header layout and control
    ''' state.
    ''' </summary>
    Private Sub UpdateGuidanceText()

        Dim selectedTab = _knowledgeTabs.SelectedTabPage
        Dim guidanceText = "Configure the saved knowledge that ReportBuilder should use for this connection."

        ' With no tab selected, only the generic text is shown. This path skips UpdateHeaderLayout
        ' but still calls UpdateKnowledgeControls.
        If selectedTab Is Nothing Then
            _sectionHeaderLabel.Text = "Knowledge"
            _guidanceLabel.Text = guidanceText
            UpdateKnowledgeControls()
            Return
        End If

        ' Cases match the tab captions, not tab objects. Because of Option Compare Text they
        ' ignore case. An unknown caption keeps the generic text set above.
        Select Case selectedTab.Text
            Case "Pipeline Instructions"
                guidanceText = "Pipeline Instructions are profile-wide operating rules for the assistant. Use this area for reusable business guidance, output conventions, default handling, and workflow expectations that should influence many requests for this connection profile."
            Case "Limits"
                guidanceText = "Limits cap the derived schema and saved-knowledge context sent to the model for this profile. Ranking still happens first; these values are final backstops for tables, fields, examples, successful queries, joins, memories, and repair lessons."
            Case "Schema Discovery"
                ' The general Schema Discovery text is set first. It is replaced only when a
                ' sub-tab is selected whose caption matches one of the three known names.
                Dim selectedSchemaTab = _schemaTabs.SelectedTabPage
                guidanceText = "Schema Discovery defines how the application understands the live database structure for this profile. Use Notes to describe schema conventions and caveats, use Discovery SQL to provide the metadata query the app should execute, Preferred Join SQL to import authoritative joins, and Join Rules to review or save relationship paths."
                If selectedSchemaTab IsNot Nothing Then
                    If String.Equals(selectedSchemaTab.Text, "Discovery SQL", StringComparison.OrdinalIgnoreCase) Then
                        guidanceText = "Discovery SQL must return one row per schema field using the existing column order: SchemaName, TableName, ColumnName, DataType, TableDescription, ColumnDescription, IsPrimaryKey, IsNullable, MaxLength, Precision, Scale. It may append IsIndexed, IsUnique, and IndexNames; existing custom queries that return only the original columns remain valid. TableName and ColumnName are required; all metadata columns may return NULL or blank when unavailable. IndexNames may contain one name or a comma-separated list. Put user-searchable field codes, aliases, and business labels in ColumnDescription when they are not the actual ColumnName."
                    ElseIf String.Equals(selectedSchemaTab.Text, "Preferred Join SQL", StringComparison.OrdinalIgnoreCase) Then
                        guidanceText = "Preferred Join SQL must return one row per relationship the application should save as a Join Rule. Return ForeignTable, ForeignKey, PrimaryTable, and PrimaryKey; these four values are required. Optional columns are JoinType, Notes, JoinStatement, Enabled, Preferred, AppliesWhen, and Source. If JoinStatement is blank, the app builds one from the table and column values. Equivalent aliases are also accepted: FromTable/SourceTable/ChildTable/LeftTable, FromColumn/SourceColumn/ChildColumn/LeftColumn, ToTable/TargetTable/DestinationTable/ParentTable/RightTable, and ToColumn/TargetColumn/DestinationColumn/ParentColumn/RightColumn."
                    ElseIf String.Equals(selectedSchemaTab.Text, "Join Rules", StringComparison.OrdinalIgnoreCase) Then
                        guidanceText = "Join Rules are structured, profile-specific relationship rules imported from Preferred Join SQL or saved manually. Preferred Join SQL should return one row per relationship with ForeignTable, ForeignKey, PrimaryTable, and PrimaryKey required; optional columns include JoinType, Notes, JoinStatement, Enabled, Preferred, AppliesWhen, and Source. Refresh Discovered Joins runs that query, maps recognizable rows into Join Rules, and the agents treat enabled rules as first-class grounding guidance."
                    End If
                End If
            Case "Schema Vocabulary"
                ' Counts are formatted with N0, so they show group separators and no decimals. For
                ' example, 1234 entries show as "1,234" in an en-US culture.
                guidanceText = $"Schema Vocabulary stores profile-specific terms and aliases. Use Meaning and Evidence to record supported meanings, units, row grain, relationship multiplicity, and aggregation guidance with their evidence source. Identify the applicable table or field and leave unknown facts blank. Existing Notes remain available to Bridgit. Saved terms: {_schemaVocabulary.Count:N0}."
            Case "Example Reports"
                guidanceText = $"Example Reports are curated reusable report patterns for this profile. Save representative request wording, a description of when the pattern applies, and an optional SQL template or join path along with any imported layout knowledge so the assistant can reuse proven report shapes without storing dozens of materially identical variants. Saved example reports: {_exampleReports.Count:N0}."
            Case "Successful Queries"
                guidanceText = $"Successful Queries are managed runtime history for this profile. They record query shapes that actually executed successfully with returned rows, help retrieval and reuse, and can be deleted or promoted into curated Example Reports when you want the assistant to intentionally keep a pattern. Saved successful queries: {_successfulQueries.Count:N0}."
            Case "Repair Lessons"
                guidanceText = $"Repair Lessons are validated failure-to-correction records captured from ReportBuilder repairs only after corrected SQL executes with returned rows. Enabled lessons are indexed and retrieved before SQL generation so future agents can avoid repeating a known repair, and lessons can be deleted when they are wrong or stale. Saved repair lessons: {_repairLessons.Count:N0}."
            Case "Learning Review"
                ' Counts candidates the same way CanPromoteLearningCandidate screens them. History
                ' is the total minus the actionable count, so the two numbers always add up to the
                ' list size.
                Dim actionableLearningCount = _learningCandidates.Where(Function(candidate) ConnectionKnowledgeMaintenanceService.IsLearningCandidateActionable(candidate)).Count()
                guidanceText = $"Action Needed contains only candidates with a supported curator action. History retains grouped observations, promoted events, dismissed items, and archived legacy records. Action needed: {actionableLearningCount:N0}; history: {_learningCandidates.Count - actionableLearningCount:N0}."
            Case "Memories"
                ' Only the scope "user", ignoring case, counts as user. Every other scope value,
                ' including blank, is counted as profile.
                Dim userCount = _userMemories.Where(Function(memory) String.Equals(memory.Scope, "user", StringComparison.OrdinalIgnoreCase)).Count()
                Dim profileCount = _userMemories.Count - userCount
                ' The global memory file path is read from BridgitUserMemoryStore each time the
                ' text is built.
                guidanceText = $"Memories are explicitly managed durable context. User memories follow this Windows user across VDM connection profiles; profile memories contain connection-specific reporting and database knowledge. Use Example Reports for executable SQL and layout patterns. Saved memories: {_userMemories.Count:N0} ({userCount:N0} user, {profileCount:N0} profile). Global user-memory file: {BridgitUserMemoryStore.GetStoragePath()}"
            Case "Agents"
                guidanceText = BuildAgentGuidanceText()
        End Select

        ' The header title comes from BuildActiveSectionTitle. The layout update runs after both
        ' labels are set, so it sees the new text.
        _sectionHeaderLabel.Text = BuildActiveSectionTitle()
        _guidanceLabel.Text = guidanceText
        UpdateHeaderLayout()
        UpdateKnowledgeControls()

    End Sub

    ''' <summary>
    ''' Picks the description by agent sub-tab caption. A null selected tab gives Nothing, which
    ''' matches no named case and falls through to the general text.
    ''' </summary>
    Private Function BuildAgentGuidanceText() As String
        Select Case _agentTabs.SelectedTabPage?.Text
            Case "Intent Agent"
                Return "The Intent Agent is the router. It decides whether the latest user request should be handled as a direct answer, a schema question, or a SQL/query-generation task, and it prevents the rest of the pipeline from taking the wrong path."
            Case "Answer Agent"
                Return "The Answer Agent handles non-SQL responses. It answers app, schema, and support questions directly from the current workspace context, memories, and schema-aware context when needed, without returning executable SQL as the primary result."
            Case "Schema Answer Agent"
                Return "The Schema Answer Agent answers schema-oriented questions from local knowledge and the supplied schema context without generating executable SQL as the primary result."
            Case "Schema Context Planner Agent"
                Return "The Schema Context Planner Agent decides what schema context should be retrieved for a schema question: concept search, table columns, relationships, or table-and-relationship context."
            Case "Schema Lookup Concept Agent"
                Return "The Schema Lookup Concept Agent extracts normalized schema search terms from business concepts, identifiers, descriptions, aliases, and quoted metadata text."
            Case "Query Planner Agent"
                Return "The Query Planner Agent turns a grounded data request into a structured plan for source tables, joins, filters, and output shape before SQL is generated."
            Case "Query Summary Agent"
                Return "The Query Summary Agent writes the short user-facing response after a query has already been applied."
            Case "SQL Builder Agent"
                Return "The SQL Builder Agent produces one grounded read-only SELECT statement for data requests. It uses the live schema context, saved examples, memories, and the current request to build SQL while avoiding invented tables, columns, and unsafe statements."
            Case "SQL Repair Agent"
                Return "The SQL Repair Agent gets a previously generated SQL statement plus deterministic schema-validation errors. Its job is to correct invalid table or qualified column references against the live catalog, or return one clarification question if grounded repair is not possible."
            Case "Memory Answer Agent"
                Return "The Memory Answer Agent answers saved-memory recall questions using only retrieved memory context."
            Case "Pending Unbounded Intent Repair"
                Return "The Pending Unbounded Intent Repair prompt resolves a user's answer to an active filter/sample/full-run safety decision."
            Case Else
                Return "Review the live built-in Markdown instructions used by each Ask Bridgit staged agent for this connection."
        End Select
    End Function

    ''' <summary>
    ''' Fills eleven instruction editors, one per agent tab, from the current orchestrator
    ''' bootstraps. Run it again to pick up changes in those builders.
    ''' </summary>
    Private Sub RefreshAgentInstructionEditors()
        _intentAgentInstructionsTextEdit.Text = BuildIntentAgentInstructionsPreview()
        _answerAgentInstructionsTextEdit.Text = BuildAnswerAgentInstructionsPreview()
        _schemaAnswerAgentInstructionsTextEdit.Text = BuildSchemaAnswerAgentInstructionsPreview()
        _schemaContextPlannerAgentInstructionsTextEdit.Text = BuildSchemaContextPlannerAgentInstructionsPreview()
        _schemaLookupConceptAgentInstructionsTextEdit.Text = BuildSchemaLookupConceptAgentInstructionsPreview()
        _queryPlannerAgentInstructionsTextEdit.Text = BuildQueryPlannerAgentInstructionsPreview()
        _querySummaryAgentInstructionsTextEdit.Text = BuildQuerySummaryAgentInstructionsPreview()
        _sqlBuilderAgentInstructionsTextEdit.Text = BuildSqlBuilderAgentInstructionsPreview()
        _sqlRepairAgentInstructionsTextEdit.Text = BuildSqlRepairAgentInstructionsPreview()
        _memoryAnswerAgentInstructionsTextEdit.Text = BuildMemoryAnswerAgentInstructionsPreview()
        _pendingUnboundedIntentInstructionsTextEdit.Text = BuildPendingUnboundedIntentInstructionsPreview()
    End Sub

    ''' <summary>
    ''' Each preview builder passes a display title and the orchestrator's bootstrap text to
    ''' BuildAgentMarkdownPreview.
    ''' </summary>
    Private Function BuildIntentAgentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Intent Agent", ReportBuilderOpenAiOrchestrator.BuildIntentBootstrap())
    End Function

    Private Function BuildAnswerAgentInstructionsPreview() As String
        ' The Answer and Schema Answer previews use the same bootstrap builder. False selects the
        ' general answer variant, and True selects the schema variant shown on the next preview.
        Return BuildAgentMarkdownPreview("Answer Agent", ReportBuilderOpenAiOrchestrator.BuildAnswerBootstrap(False))
    End Function

    Private Function BuildSchemaAnswerAgentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Schema Answer Agent", ReportBuilderOpenAiOrchestrator.BuildAnswerBootstrap(True))
    End Function

    Private Function BuildSchemaContextPlannerAgentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Schema Context Planner Agent", ReportBuilderOpenAiOrchestrator.BuildSchemaLookupRetrievalPlanBootstrap())
    End Function

    Private Function BuildSchemaLookupConceptAgentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Schema Lookup Concept Agent", ReportBuilderOpenAiOrchestrator.BuildSchemaLookupConceptBootstrap())
    End Function

    Private Function BuildQueryPlannerAgentInstructionsPreview() As String
        ' The planner bootstrap takes a Boolean, and False is passed here. That is the only
        ' variant this preview shows.
        Return BuildAgentMarkdownPreview("Query Planner Agent", ReportBuilderOpenAiOrchestrator.BuildPlannerBootstrap(False))
    End Function

    Private Function BuildQuerySummaryAgentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Query Summary Agent", ReportBuilderOpenAiOrchestrator.BuildQuerySummaryBootstrap())
    End Function

    Private Function BuildSqlBuilderAgentInstructionsPreview() As String
        ' The SQL builder bootstrap is also called with False, so only that variant of its
        ' instructions appears in the editor.
        Return BuildAgentMarkdownPreview("SQL Builder Agent", ReportBuilderOpenAiOrchestrator.BuildSqlBuilderBootstrap(False))
    End Function

    Private Function BuildSqlRepairAgentInstructionsPreview() As String
        ' The repair bootstrap takes no arguments, so this preview shows a single fixed set of
        ' repair instructions.
        Return BuildAgentMarkdownPreview("SQL Repair Agent", ReportBuilderOpenAiOrchestrator.BuildRepairBootstrap())
    End Function

    Private Function BuildMemoryAnswerAgentInstructionsPreview() As String
        ' The memory-answer preview is the last one built in this file. The pending-intent preview
        ' is built through its own builder, called from RefreshAgentInstructionEditors.
        Return BuildAgentMarkdownPreview("Memory Answer Agent", ReportBuilderOpenAiOrchestrator.BuildMemoryAnswerBootstrap())
    End Function

End Class
