' Builds the editor and viewer panels that the knowledge editor form shows for each kind of
' knowledge entry: schema vocabulary, join rules, example reports, successful queries, repair
' lessons, learning candidates and memories. Most builders follow the same sequence. They first
' configure editor fields that belong to the form (placeholder text, combo items, read-only
' flags). They then create a layout with CreateEditorLayout, add each editor to that layout's
' Controls, and finally register each editor with the root group through AddLabeledItem, where the
' call order sets the order in which items reach the group. The editors are form-level fields
' shared with code that loads and saves values, so each builder hands out the same control
' instances rather than new ones. Combo lists are filled with Items.AddRange, which appends, so a
' builder is meant to run once per editor set; a second call would list every choice twice.
Imports DevExpress.Utils
Imports DevExpress.Utils.Layout
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraTab

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Builds the alias tab of the schema vocabulary editor: the canonical term, its variants,
    ''' where it applies, its provenance, a confidence value and an enabled flag, all in one labeled
    ''' column.
    ''' </summary>
    Private Function BuildSchemaVocabularyAliasEditorPanel() As Control
        ConfigureTextEdit(_schemaVocabularyTermTextEdit, "Canonical term")
        ' Variants use a memo rather than a single-line edit because the placeholder allows either
        ' one alias per line or a comma-separated list; splitting that text into separate aliases
        ' happens outside this method.
        ConfigureExampleMemoField(_schemaVocabularyVariantsTextEdit, "One alias per line, or comma-separated aliases.")
        ConfigureTextEdit(_schemaVocabularyAppliesToTextEdit, "Optional table, column, or schema area")
        ' The 0.00 to 1.00 range appears only as placeholder text; this method attaches no mask or
        ' validation to the editor, so the value arrives as free text.
        ConfigureTextEdit(_schemaVocabularyConfidenceTextEdit, "0.00 to 1.00")
        ConfigureExampleMemoField(_schemaVocabularyNotesTextEdit, "Why this vocabulary belongs to this profile.")
        ' Scope and source choices are fixed string lists, and a stored value must match one of
        ' these spellings to be listed; AddRange appends to whatever the combo already holds.
        _schemaVocabularyScopeCombo.Properties.Items.AddRange(New Object() {"any", "table", "column", "field", "relationship"})
        _schemaVocabularySourceCombo.Properties.Items.AddRange(New Object() {"manual", "learned", "imported", "system-seeded"})
        _schemaVocabularyEnabledCheckEdit.Text = "Enabled"

        ' Each editor must be a child of the layout control before AddLabeledItem can place it in
        ' the root group, which is why every Controls.Add call comes before the labeled-item
        ' calls.
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_schemaVocabularyTermTextEdit)
        layoutControl.Controls.Add(_schemaVocabularyVariantsTextEdit)
        layoutControl.Controls.Add(_schemaVocabularyScopeCombo)
        layoutControl.Controls.Add(_schemaVocabularyAppliesToTextEdit)
        layoutControl.Controls.Add(_schemaVocabularySourceCombo)
        layoutControl.Controls.Add(_schemaVocabularyConfidenceTextEdit)
        layoutControl.Controls.Add(_schemaVocabularyNotesTextEdit)
        layoutControl.Controls.Add(_schemaVocabularyEnabledCheckEdit)
        ' All eight items pass 0 as the last argument, unlike the viewer panels further down,
        ' which pass larger values for their long memo fields.
        AddLabeledItem(root, _schemaVocabularyTermTextEdit, "Term", 0)
        AddLabeledItem(root, _schemaVocabularyVariantsTextEdit, "Variants", 0)
        AddLabeledItem(root, _schemaVocabularyScopeCombo, "Scope", 0)
        AddLabeledItem(root, _schemaVocabularyAppliesToTextEdit, "Applies To", 0)
        AddLabeledItem(root, _schemaVocabularySourceCombo, "Source", 0)
        AddLabeledItem(root, _schemaVocabularyConfidenceTextEdit, "Confidence", 0)
        AddLabeledItem(root, _schemaVocabularyNotesTextEdit, "Notes", 0)
        AddLabeledItem(root, _schemaVocabularyEnabledCheckEdit, "State", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds the meaning tab of the schema vocabulary editor, which captures verified semantics:
    ''' meaning, units, row grain, join multiplicity, aggregation rules and the evidence behind
    ''' them.
    ''' </summary>
    Private Function BuildSchemaVocabularyMeaningEditorPanel() As Control
        ' The placeholders ask the user to leave unknown facts blank, so an empty field here
        ' stands for "not verified" rather than an omission the form must fill.
        ConfigureExampleMemoField(_schemaVocabularyMeaningTextEdit, "Verified meaning, including whether a field is a flag, code, count, or measure. Leave unknown facts blank.")
        ConfigureTextEdit(_schemaVocabularyUnitsTextEdit, "Verified units and scale, if known")
        ConfigureTextEdit(_schemaVocabularyRowGrainTextEdit, "What one row represents and the key identifying it")
        ConfigureExampleMemoField(_schemaVocabularyMultiplicityTextEdit, "Verified relationship direction and matching rows; note whether a join can multiply rows.")
        ConfigureExampleMemoField(_schemaVocabularyAggregationTextEdit, "Supported calculation, deduplication key, exclusions, and null handling. Leave unknown rules blank.")
        ' The evidence placeholder states that names and a successful run alone do not count as
        ' verification; this is guidance text only and is not enforced here.
        ConfigureExampleMemoField(_schemaVocabularyEvidenceTextEdit, "Identify the documentation, schema constraint, reviewed SQL/report, or user confirmation supporting these facts. Names and successful execution alone do not verify meaning.")

        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        ' The editors are added in a loop instead of one Controls.Add call per line; the array
        ' order matches the labeled-item order below, so both lists change together when a field
        ' is added.
        For Each editor As Control In New Control() { _
            _schemaVocabularyMeaningTextEdit, _
            _schemaVocabularyUnitsTextEdit, _
            _schemaVocabularyRowGrainTextEdit, _
            _schemaVocabularyMultiplicityTextEdit, _
            _schemaVocabularyAggregationTextEdit, _
            _schemaVocabularyEvidenceTextEdit}
            layoutControl.Controls.Add(editor)
        Next
        AddLabeledItem(root, _schemaVocabularyMeaningTextEdit, "Meaning", 0)
        AddLabeledItem(root, _schemaVocabularyUnitsTextEdit, "Units and Scale", 0)
        AddLabeledItem(root, _schemaVocabularyRowGrainTextEdit, "Row Grain and Key", 0)
        AddLabeledItem(root, _schemaVocabularyMultiplicityTextEdit, "Relationship Multiplicity", 0)
        AddLabeledItem(root, _schemaVocabularyAggregationTextEdit, "Aggregation Guidance", 0)
        AddLabeledItem(root, _schemaVocabularyEvidenceTextEdit, "Evidence Source", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds the join rule editor: source and target table/column pickers, the join type,
    ''' free-text conditions and notes, and two flags that share one layout row.
    ''' </summary>
    Private Function BuildJoinRuleEditorPanel() As Control
        ' The four table and column fields go through ConfigureComboBoxEdit rather than
        ' ConfigureTextEdit; their item lists are not filled here, unlike the join type combo
        ' below.
        ConfigureComboBoxEdit(_joinRuleFromTableTextEdit, "Source table")
        ConfigureComboBoxEdit(_joinRuleFromColumnTextEdit, "Source column")
        ConfigureComboBoxEdit(_joinRuleToTableTextEdit, "Target table")
        ConfigureComboBoxEdit(_joinRuleToColumnTextEdit, "Target column")
        ConfigureExampleMemoField(_joinRuleAppliesWhenTextEdit, "When this join rule applies.")
        ConfigureExampleMemoField(_joinRuleNotesTextEdit, "Additional notes or alias guidance.")
        ' Join type choices are the four SQL keyword phrases, stored as the exact text shown.
        _joinRuleTypeCombo.Properties.Items.AddRange(New Object() {"INNER JOIN", "LEFT JOIN", "RIGHT JOIN", "FULL JOIN"})
        _joinRuleEnabledCheckEdit.Text = "Enabled"
        _joinRulePreferredCheckEdit.Text = "Preferred"
        ' The Enabled and Preferred check edits sit in a left-to-right flow panel so that both
        ' occupy the single "Flags" layout item instead of two rows.
        Dim flags As FlowLayoutPanel = CreateButtonStrip(FlowDirection.LeftToRight)
        flags.Dock = DockStyle.Fill
        ' The right margin of ContextMenuGlyphSize spaces the first check box from the second, and
        ' Preferred gets no margin so no trailing gap is left at the end of the strip.
        _joinRuleEnabledCheckEdit.Margin = New Padding(0, 0, ContextMenuGlyphSize, 0)
        _joinRulePreferredCheckEdit.Margin = Padding.Empty
        flags.Controls.Add(_joinRuleEnabledCheckEdit)
        flags.Controls.Add(_joinRulePreferredCheckEdit)

        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_joinRuleFromTableTextEdit)
        layoutControl.Controls.Add(_joinRuleFromColumnTextEdit)
        layoutControl.Controls.Add(_joinRuleTypeCombo)
        layoutControl.Controls.Add(_joinRuleToTableTextEdit)
        layoutControl.Controls.Add(_joinRuleToColumnTextEdit)
        layoutControl.Controls.Add(_joinRuleAppliesWhenTextEdit)
        layoutControl.Controls.Add(_joinRuleNotesTextEdit)
        ' The flow panel itself, not the two check edits, is the child of the layout control, so
        ' moving either flag into its own row means removing it from the strip first.
        layoutControl.Controls.Add(flags)
        AddLabeledItem(root, _joinRuleFromTableTextEdit, "From Table", 0)
        AddLabeledItem(root, _joinRuleFromColumnTextEdit, "From Column", 0)
        AddLabeledItem(root, _joinRuleTypeCombo, "Join Type", 0)
        AddLabeledItem(root, _joinRuleToTableTextEdit, "To Table", 0)
        AddLabeledItem(root, _joinRuleToColumnTextEdit, "To Column", 0)
        AddLabeledItem(root, _joinRuleAppliesWhenTextEdit, "Applies When", 0)
        AddLabeledItem(root, _joinRuleNotesTextEdit, "Notes", 0)
        AddLabeledItem(root, flags, "Flags", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds the example report editor as a tab control with five pages: Query, Finished Reports,
    ''' Visualize, Expressions and Parameters. It returns the form's tab control field itself rather
    ''' than a wrapper.
    ''' </summary>
    Private Function BuildExampleReportEditorPanel() As Control
        ConfigureTextEdit(_exampleReportNameTextEdit, "Reusable report name")
        ConfigureExampleMemoField(_exampleReportDescriptionTextEdit, "What this example report is for and when it applies.")
        ConfigureExampleMemoField(_exampleReportRequestTextEdit, "Natural-language request wording the user might ask.")
        ConfigureExampleMemoField(_exampleReportSqlTextEdit, "SQL template or join pattern to preserve.")
        ConfigureExampleMemoField(_exampleReportFinishedReportDescriptionTextEdit, "Detailed explanation of the imported finished report layout.")
        ConfigureExampleMemoField(_exampleReportFinishedReportXmlTextEdit, "Imported finished report XML.")
        ConfigureExampleMemoField(_exampleReportVisualizeDescriptionTextEdit, "Detailed explanation of the imported visualization layout.")
        ConfigureExampleMemoField(_exampleReportVisualizeXmlTextEdit, "Imported visualization XML.")
        ConfigureExampleMemoField(_exampleReportExpressionsTextEdit, "Imported expressions rendered as readable blocks.")
        ConfigureExampleMemoField(_exampleReportParametersTextEdit, "Imported parameter configuration rendered as readable blocks.")
        ' Parameters is the only memo on these pages made read-only here; the imported expression,
        ' XML and description memos stay editable.
        _exampleReportParametersTextEdit.Properties.ReadOnly = True

        _exampleReportDetailTabs.Dock = DockStyle.Fill
        ' Existing pages are cleared first so the tab control always holds exactly these five
        ' pages in this order, even if it had pages before.
        _exampleReportDetailTabs.TabPages.Clear()
        ' Only the Query page uses a label-and-editor layout; the two XML pages use a split, and
        ' Expressions and Parameters each hold a single memo through BuildKnowledgeEditorPage.
        _exampleReportDetailTabs.TabPages.Add(BuildKnowledgeContentPage("Query", BuildExampleReportQueryEditor()))
        _exampleReportDetailTabs.TabPages.Add(BuildExampleReportXmlPage("Finished Reports", _exampleReportFinishedReportDescriptionTextEdit, _exampleReportFinishedReportXmlTextEdit))
        _exampleReportDetailTabs.TabPages.Add(BuildExampleReportXmlPage("Visualize", _exampleReportVisualizeDescriptionTextEdit, _exampleReportVisualizeXmlTextEdit))
        _exampleReportDetailTabs.TabPages.Add(BuildKnowledgeEditorPage("Expressions", _exampleReportExpressionsTextEdit))
        _exampleReportDetailTabs.TabPages.Add(BuildKnowledgeEditorPage("Parameters", _exampleReportParametersTextEdit))
        Return _exampleReportDetailTabs
    End Function

    ''' <summary>
    ''' Lays out the editable query fields (name, description, example prompt, SQL template) for the
    ''' Query tab of the example report editor.
    ''' </summary>
    Private Function BuildExampleReportQueryEditor() As Control
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_exampleReportNameTextEdit)
        layoutControl.Controls.Add(_exampleReportDescriptionTextEdit)
        layoutControl.Controls.Add(_exampleReportRequestTextEdit)
        layoutControl.Controls.Add(_exampleReportSqlTextEdit)
        AddLabeledItem(root, _exampleReportNameTextEdit, "Name", 0)
        AddLabeledItem(root, _exampleReportDescriptionTextEdit, "Description", 0)
        AddLabeledItem(root, _exampleReportRequestTextEdit, "Example Prompt", 0)
        AddLabeledItem(root, _exampleReportSqlTextEdit, "SQL Template", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Creates one tab page that splits an imported layout into a description memo in the first
    ''' panel and the raw XML memo in the second, each under its own caption. It is shared by the
    ''' Finished Reports and Visualize tabs.
    ''' </summary>
    Private Shared Function BuildExampleReportXmlPage(ByVal title As String, ByVal descriptionEditor As MemoEdit, ByVal xmlEditor As MemoEdit) As XtraTabPage
        Dim page As New XtraTabPage() With {.Text = title}
        ' The split is created with CreateContentSplit(250) and added to the page without a Dock
        ' setting in this method.
        Dim split As SplitContainerControl = CreateContentSplit(250)
        split.Panel1.Controls.Add(BuildLabeledEditorPanel("Description", descriptionEditor))
        split.Panel2.Controls.Add(BuildLabeledEditorPanel("XML", xmlEditor))
        page.Controls.Add(split)
        Return page
    End Function

    ''' <summary>
    ''' Wraps a single memo in a borderless panel with 6 pixels of padding so that the editor fills
    ''' the panel inside that margin; it is the caption-free version of BuildLabeledEditorPanel.
    ''' </summary>
    Private Shared Function BuildKnowledgeEditorPanel(ByVal editor As MemoEdit) As Control
        Dim panel As Control = CreateBorderlessPanel()
        panel.Dock = DockStyle.Fill
        panel.Padding = New Padding(6)
        ' Setting Dock on the editor changes the caller's control directly, so an editor passed
        ' here keeps Fill docking wherever it is later placed.
        editor.Dock = DockStyle.Fill
        panel.Controls.Add(editor)
        Return panel
    End Function

    ''' <summary>
    ''' Builds a padded panel with a caption label across the top and the memo filling the rest.
    ''' </summary>
    Private Shared Function BuildLabeledEditorPanel(ByVal labelText As String, ByVal editor As MemoEdit) As Control
        Dim panel As Control = CreateBorderlessPanel()
        panel.Dock = DockStyle.Fill
        panel.Padding = New Padding(6)
        Dim label As LabelControl = CreateEditorLabel(labelText)
        label.Dock = DockStyle.Top
        editor.Dock = DockStyle.Fill
        ' The Fill editor is added before the Top label because WinForms docks controls in reverse
        ' order of addition; this lets the label claim its strip first and the editor take what
        ' remains, instead of the editor sliding under the label.
        panel.Controls.Add(editor)
        panel.Controls.Add(label)
        Return panel
    End Function

    ''' <summary>
    ''' Builds a read-only viewer for a stored successful query, showing usage statistics,
    ''' identification fields such as the schema fingerprint and request signature, and long memos
    ''' for the description, result columns, validation history and SQL.
    ''' </summary>
    Private Function BuildSuccessfulQueryViewerPanel() As Control
        ' The single-line fields are switched to read-only in one SetReadOnly call, while the memo
        ' editors are handled one by one below because that call takes a TextEdit array.
        SetReadOnly(New TextEdit() {_successfulQueryCreatedTextEdit, _successfulQueryLastUsedTextEdit, _successfulQueryUseCountTextEdit, _successfulQueryPromotedTextEdit, _successfulQueryProviderTextEdit, _successfulQuerySchemaFingerprintTextEdit, _successfulQueryRequestSignatureTextEdit, _successfulQueryOutputShapeTextEdit, _successfulQueryJoinSkeletonTextEdit, _successfulQueryConfidenceTextEdit, _successfulQueryDisabledTextEdit})
        ConfigureExampleMemoField(_successfulQueryDescriptionTextEdit, "")
        ConfigureExampleMemoField(_successfulQueryResultColumnsTextEdit, "")
        ConfigureExampleMemoField(_successfulQueryValidationHistoryTextEdit, "")
        ConfigureExampleMemoField(_successfulQuerySqlTextEdit, "")
        ' ReadOnly is assigned after ConfigureExampleMemoField, so this later assignment is what
        ' the memo ends with in this panel.
        _successfulQueryDescriptionTextEdit.Properties.ReadOnly = True
        _successfulQueryResultColumnsTextEdit.Properties.ReadOnly = True
        _successfulQueryValidationHistoryTextEdit.Properties.ReadOnly = True
        _successfulQuerySqlTextEdit.Properties.ReadOnly = True
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_successfulQueryCreatedTextEdit)
        layoutControl.Controls.Add(_successfulQueryLastUsedTextEdit)
        layoutControl.Controls.Add(_successfulQueryUseCountTextEdit)
        layoutControl.Controls.Add(_successfulQueryPromotedTextEdit)
        layoutControl.Controls.Add(_successfulQueryProviderTextEdit)
        layoutControl.Controls.Add(_successfulQuerySchemaFingerprintTextEdit)
        layoutControl.Controls.Add(_successfulQueryRequestSignatureTextEdit)
        layoutControl.Controls.Add(_successfulQueryOutputShapeTextEdit)
        layoutControl.Controls.Add(_successfulQueryJoinSkeletonTextEdit)
        layoutControl.Controls.Add(_successfulQueryConfidenceTextEdit)
        layoutControl.Controls.Add(_successfulQueryDisabledTextEdit)
        layoutControl.Controls.Add(_successfulQueryDescriptionTextEdit)
        layoutControl.Controls.Add(_successfulQueryResultColumnsTextEdit)
        layoutControl.Controls.Add(_successfulQueryValidationHistoryTextEdit)
        layoutControl.Controls.Add(_successfulQuerySqlTextEdit)
        AddLabeledItem(root, _successfulQueryCreatedTextEdit, "Created", 0)
        AddLabeledItem(root, _successfulQueryLastUsedTextEdit, "Last Used", 0)
        AddLabeledItem(root, _successfulQueryUseCountTextEdit, "Use Count", 0)
        AddLabeledItem(root, _successfulQueryPromotedTextEdit, "Promoted", 0)
        AddLabeledItem(root, _successfulQueryProviderTextEdit, "Provider", 0)
        AddLabeledItem(root, _successfulQuerySchemaFingerprintTextEdit, "Schema Fingerprint", 0)
        AddLabeledItem(root, _successfulQueryRequestSignatureTextEdit, "Request Signature", 0)
        AddLabeledItem(root, _successfulQueryOutputShapeTextEdit, "Output Shape", 0)
        AddLabeledItem(root, _successfulQueryJoinSkeletonTextEdit, "Join Skeleton", 0)
        AddLabeledItem(root, _successfulQueryConfidenceTextEdit, "Confidence", 0)
        AddLabeledItem(root, _successfulQueryDisabledTextEdit, "Reuse State", 0)
        ' Description, result columns and validation history pass 54 as the last argument, while
        ' SQL passes 0 like the single-line fields.
        AddLabeledItem(root, _successfulQueryDescriptionTextEdit, "Description", 54)
        AddLabeledItem(root, _successfulQueryResultColumnsTextEdit, "Result Columns", 54)
        AddLabeledItem(root, _successfulQueryValidationHistoryTextEdit, "Validation History", 54)
        AddLabeledItem(root, _successfulQuerySqlTextEdit, "SQL", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds a read-only viewer for a repair lesson: kind, affected item, evidence, schema and
    ''' state on single lines, then guidance, issue, failed and corrected text as memos.
    ''' </summary>
    Private Function BuildRepairLessonViewerPanel() As Control
        ' The single-line fields go through SetReadOnly, while the four memos are made read-only
        ' individually after they are configured.
        SetReadOnly(New TextEdit() {_repairLessonKindTextEdit, _repairLessonAffectedTextEdit, _repairLessonEvidenceTextEdit, _repairLessonSchemaFingerprintTextEdit, _repairLessonStateTextEdit})
        ConfigureExampleMemoField(_repairLessonGuidanceTextEdit, "")
        ConfigureExampleMemoField(_repairLessonIssueTextEdit, "")
        ConfigureExampleMemoField(_repairLessonFailedTextEdit, "")
        ConfigureExampleMemoField(_repairLessonCorrectedTextEdit, "")
        _repairLessonGuidanceTextEdit.Properties.ReadOnly = True
        _repairLessonIssueTextEdit.Properties.ReadOnly = True
        _repairLessonFailedTextEdit.Properties.ReadOnly = True
        _repairLessonCorrectedTextEdit.Properties.ReadOnly = True
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_repairLessonKindTextEdit)
        layoutControl.Controls.Add(_repairLessonAffectedTextEdit)
        layoutControl.Controls.Add(_repairLessonEvidenceTextEdit)
        layoutControl.Controls.Add(_repairLessonSchemaFingerprintTextEdit)
        layoutControl.Controls.Add(_repairLessonStateTextEdit)
        layoutControl.Controls.Add(_repairLessonGuidanceTextEdit)
        layoutControl.Controls.Add(_repairLessonIssueTextEdit)
        layoutControl.Controls.Add(_repairLessonFailedTextEdit)
        layoutControl.Controls.Add(_repairLessonCorrectedTextEdit)
        AddLabeledItem(root, _repairLessonKindTextEdit, "Kind", 0)
        AddLabeledItem(root, _repairLessonAffectedTextEdit, "Affected", 0)
        AddLabeledItem(root, _repairLessonEvidenceTextEdit, "Evidence", 0)
        AddLabeledItem(root, _repairLessonSchemaFingerprintTextEdit, "Schema", 0)
        AddLabeledItem(root, _repairLessonStateTextEdit, "State", 0)
        ' Guidance and Issue use HeaderMinimumHeight as the last argument, whereas the Failed and
        ' Corrected memos pass 80.
        AddLabeledItem(root, _repairLessonGuidanceTextEdit, "Guidance", HeaderMinimumHeight)
        AddLabeledItem(root, _repairLessonIssueTextEdit, "Issue", HeaderMinimumHeight)
        AddLabeledItem(root, _repairLessonFailedTextEdit, "Failed", 80)
        AddLabeledItem(root, _repairLessonCorrectedTextEdit, "Corrected", 80)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds a read-only viewer for a learning candidate, with six single-line descriptors and
    ''' seven memos covering the request, issue, notes, the failed and corrected SQL, the candidate
    ''' SQL and a test case in JSON.
    ''' </summary>
    Private Function BuildLearningCandidateViewerPanel() As Control
        ' None of the thirteen editors in this panel stays editable: the six single-line fields
        ' are set here and the seven memos below.
        SetReadOnly(New TextEdit() {_learningCandidateKindTextEdit, _learningCandidateStateTextEdit, _learningCandidateEvidenceTextEdit, _learningCandidateSourceTextEdit, _learningCandidateTargetTextEdit, _learningCandidateProviderTextEdit})
        ConfigureExampleMemoField(_learningCandidateRequestTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateIssueTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateNotesTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateFailedSqlTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateCorrectedSqlTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateSqlTextEdit, "")
        ConfigureExampleMemoField(_learningCandidateFixtureTextEdit, "")
        _learningCandidateRequestTextEdit.Properties.ReadOnly = True
        _learningCandidateIssueTextEdit.Properties.ReadOnly = True
        _learningCandidateNotesTextEdit.Properties.ReadOnly = True
        _learningCandidateFailedSqlTextEdit.Properties.ReadOnly = True
        _learningCandidateCorrectedSqlTextEdit.Properties.ReadOnly = True
        _learningCandidateSqlTextEdit.Properties.ReadOnly = True
        _learningCandidateFixtureTextEdit.Properties.ReadOnly = True
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_learningCandidateKindTextEdit)
        layoutControl.Controls.Add(_learningCandidateStateTextEdit)
        layoutControl.Controls.Add(_learningCandidateEvidenceTextEdit)
        layoutControl.Controls.Add(_learningCandidateSourceTextEdit)
        layoutControl.Controls.Add(_learningCandidateTargetTextEdit)
        layoutControl.Controls.Add(_learningCandidateProviderTextEdit)
        layoutControl.Controls.Add(_learningCandidateRequestTextEdit)
        layoutControl.Controls.Add(_learningCandidateIssueTextEdit)
        layoutControl.Controls.Add(_learningCandidateNotesTextEdit)
        layoutControl.Controls.Add(_learningCandidateFailedSqlTextEdit)
        layoutControl.Controls.Add(_learningCandidateCorrectedSqlTextEdit)
        layoutControl.Controls.Add(_learningCandidateSqlTextEdit)
        layoutControl.Controls.Add(_learningCandidateFixtureTextEdit)
        AddLabeledItem(root, _learningCandidateKindTextEdit, "Kind", 0)
        AddLabeledItem(root, _learningCandidateStateTextEdit, "State", 0)
        AddLabeledItem(root, _learningCandidateEvidenceTextEdit, "Evidence", 0)
        AddLabeledItem(root, _learningCandidateSourceTextEdit, "Source", 0)
        AddLabeledItem(root, _learningCandidateTargetTextEdit, "Target", 0)
        AddLabeledItem(root, _learningCandidateProviderTextEdit, "Provider", 0)
        ' The last AddLabeledItem argument rises from HeaderMinimumHeight for the prose memos to
        ' 80 for the SQL memos and 110 for the test case JSON.
        AddLabeledItem(root, _learningCandidateRequestTextEdit, "Request", HeaderMinimumHeight)
        AddLabeledItem(root, _learningCandidateIssueTextEdit, "Issue", HeaderMinimumHeight)
        AddLabeledItem(root, _learningCandidateNotesTextEdit, "Notes", HeaderMinimumHeight)
        AddLabeledItem(root, _learningCandidateFailedSqlTextEdit, "Failed SQL", 80)
        AddLabeledItem(root, _learningCandidateCorrectedSqlTextEdit, "Corrected SQL", 80)
        AddLabeledItem(root, _learningCandidateSqlTextEdit, "SQL", 80)
        AddLabeledItem(root, _learningCandidateFixtureTextEdit, "Test Case JSON", 110)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds the memory editor, with kind, importance and scope chosen from fixed lists and the
    ''' content typed into a memo.
    ''' </summary>
    Private Function BuildMemoryEditorPanel() As Control
        ' Kind values are stored as lower-case identifiers with underscores, so a stored value
        ' must match one of these spellings exactly to be listed.
        _memoryKindCombo.Properties.Items.AddRange(New Object() {"instruction", "preference", "schema_hint", "term_mapping", "note", "output", "identity"})
        _memoryImportanceCombo.Properties.Items.AddRange(New Object() {"high", "normal", "low"})
        _memoryScopeCombo.Properties.Items.AddRange(New Object() {"user", "profile", "session"})
        ' The placeholder explains the user and profile scopes only; the session choice offered by
        ' the scope combo is not described in it.
        ConfigureExampleMemoField(_memoryContentTextEdit, "Use user for preferences that follow you across VDM, or profile for connection-specific knowledge.")
        Dim layoutControl As LayoutControl = CreateEditorLayout()
        Dim root As LayoutControlGroup = layoutControl.Root
        layoutControl.Controls.Add(_memoryKindCombo)
        layoutControl.Controls.Add(_memoryImportanceCombo)
        layoutControl.Controls.Add(_memoryScopeCombo)
        layoutControl.Controls.Add(_memoryContentTextEdit)
        AddLabeledItem(root, _memoryKindCombo, "Kind", 0)
        AddLabeledItem(root, _memoryImportanceCombo, "Importance", 0)
        AddLabeledItem(root, _memoryScopeCombo, "Scope", 0)
        AddLabeledItem(root, _memoryContentTextEdit, "Content", 0)
        Return layoutControl
    End Function

    ''' <summary>
    ''' Builds a padded section with a 42-pixel header strip at the top, which holds the section
    ''' label, and the given content filling the rest.
    ''' </summary>
    Private Shared Function CreateSectionPanel(ByVal title As String, ByVal content As Control) As PanelControl
        Dim section As PanelControl = CreateBorderlessPanel()
        section.Dock = DockStyle.Fill
        section.Padding = New Padding(6)
        Dim header As PanelControl = CreateBorderlessPanel()
        header.Dock = DockStyle.Top
        header.Height = 42
        Dim label As LabelControl = CreateSectionLabel(title)
        ' The caller's content control is re-docked to Fill, which overrides any Dock value it had
        ' before.
        content.Dock = DockStyle.Fill
        ' Content is added before the header for the same reverse docking order as in
        ' BuildLabeledEditorPanel, so the header keeps its 42-pixel strip and the content fills
        ' what is left.
        section.Controls.Add(content)
        section.Controls.Add(header)
        ' The label is placed inside the header panel, not inside the section, so it stays within
        ' the 42-pixel strip.
        header.Controls.Add(label)
        Return section
    End Function
End Class
