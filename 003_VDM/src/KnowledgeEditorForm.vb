' Builds a maximized DevExpress ribbon window for viewing and editing the knowledge held for one
' named connection. The constructor trims the connection name and creates a
' ConnectionKnowledgeStore from it, plus two services with no arguments. It then runs window
' setup, ribbon building, layout, editor configuration, event wiring and knowledge loading in that
' fixed order. Field initializers create the many controls before that sequence starts, and
' in-memory lists hold each kind of knowledge item for the editors. Because of Option Compare
' Text, string comparisons and Select Case matches in this file ignore case.
Option Compare Text

Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraTab
Imports DevExpress.XtraLayout
Imports System.Threading
Imports System.Text.Json

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Assigned in the constructor before InitializeComponent is called, so BuildWindowTitle reads
    ''' the trimmed name when it sets the window text. Being ReadOnly, it cannot change after
    ''' construction, so the title and the store always agree on the name.
    ''' </summary>
    Private ReadOnly _connectionName As String
    ''' <summary>
    ''' One store per form. It is built from the trimmed name in the constructor and, being
    ''' ReadOnly, is never replaced afterwards, so every later use in the form goes to the same
    ''' store instance.
    ''' </summary>
    Private ReadOnly _store As ConnectionKnowledgeStore
    Private ReadOnly _knowledgeExampleReportService As OpenAIKnowledgeExampleReportService
    Private ReadOnly _knowledgeAutomationService As KnowledgeAutomationService

    ''' <summary>
    ''' Kept as a delegate, so no prompt text is produced during construction. Any code that uses it
    ''' must call it itself and must cope with Nothing, which the constructor's optional parameter
    ''' allows by default.
    ''' </summary>
    Private ReadOnly _initialReportBuilderPromptFactory As Func(Of String)

    ''' <summary>
    ''' These knowledge lists start as empty lists rather than Nothing, so code can count or loop
    ''' over them before anything is loaded. They are not ReadOnly, so a whole list may be replaced
    ''' by a new one instead of being cleared in place.
    ''' </summary>
    Private _joinRules As New List(Of KnowledgeJoinRule)
    Private _exampleReports As New List(Of KnowledgeExampleReport)
    Private _successfulQueries As New List(Of KnowledgeSuccessfulQuery)
    Private _repairLessons As New List(Of KnowledgeRepairLesson)
    Private _userMemories As New List(Of KnowledgeUserMemory)
    Private _schemaVocabulary As New List(Of KnowledgeSchemaVocabularyEntry)
    Private _learningCandidates As New List(Of KnowledgeLearningCandidate)

    Private _ribbonControl As New RibbonControl()
    Private _ribbonStatusBar As New RibbonStatusBar()
    ''' <summary>
    ''' Field initializers that call factory helpers run before the constructor body. At that point
    ''' _connectionName is still Nothing, so these helpers must not depend on constructor state.
    ''' </summary>
    Private _contentPanel As Panel = CreateBorderlessPanel()
    Private _headerPanel As Panel = CreateBorderlessPanel()
    Private _sectionHeaderLabel As LabelControl = CreateHeaderTitleLabel()
    Private _guidanceLabel As New LabelControl()
    ''' <summary>
    ''' Button captions are fixed literals passed in field initializers, so none of them can include
    ''' the connection name, which is not yet assigned when these run.
    ''' </summary>
    Private _saveKnowledgeButton As SimpleButton = CreateButton("Save Knowledge")
    Private _knowledgeTabs As New XtraTabControl()
    Private _schemaTabs As New XtraTabControl()
    Private _agentTabs As New XtraTabControl()
    ''' <summary>
    ''' This box comes from CreateCodeMemoEdit, while the agent instruction boxes on the following
    ''' lines come from CreatePromptPreviewMemoEdit, so its setup differs from theirs even though
    ''' they sit in the same group.
    ''' </summary>
    Private _agentInstructionsTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _intentAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _answerAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _schemaAnswerAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _schemaContextPlannerAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _schemaLookupConceptAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _queryPlannerAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _querySummaryAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _sqlBuilderAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _sqlRepairAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _memoryAnswerAgentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _pendingUnboundedIntentInstructionsTextEdit As MemoEdit = CreatePromptPreviewMemoEdit()
    Private _schemaDiscoveryInstructionsTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _schemaDiscoveryQueryTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _preferredJoinDiscoveryQueryTextEdit As MemoEdit = CreateCodeMemoEdit()
    ''' <summary>
    ''' These eleven limit spin editors are plain new instances. No range, increment or starting
    ''' value is given at declaration, so any bounds must be applied elsewhere before the values are
    ''' trusted.
    ''' </summary>
    Private _limitSchemaTablesSpinEdit As New SpinEdit()
    Private _limitFieldsPerTableSpinEdit As New SpinEdit()
    Private _limitTotalSchemaFieldsSpinEdit As New SpinEdit()
    Private _limitSchemaPromptCharactersSpinEdit As New SpinEdit()
    Private _limitJoinRulesSpinEdit As New SpinEdit()
    Private _limitExampleReportsSpinEdit As New SpinEdit()
    Private _limitSuccessfulQueriesSpinEdit As New SpinEdit()
    Private _limitSuccessfulQuerySummariesSpinEdit As New SpinEdit()
    Private _limitJoinEvidenceSpinEdit As New SpinEdit()
    Private _limitMemoriesSpinEdit As New SpinEdit()
    Private _limitRepairLessonsSpinEdit As New SpinEdit()
    ''' <summary>
    ''' The grid and its view are created as separate objects. Nothing in these declarations links
    ''' the view to the grid, so that pairing has to be made before the grid can show rows through
    ''' this view.
    ''' </summary>
    Private _joinRulesGrid As New GridControl()
    Private _joinRulesView As New GridView()
    ''' <summary>
    ''' Although the names end in TextEdit, the from/to table and column fields here are
    ''' ComboBoxEdit controls. They can therefore carry an item list, such as column names taken
    ''' from _joinRuleSchemaColumnsByTable.
    ''' </summary>
    Private _joinRuleFromTableTextEdit As New ComboBoxEdit()
    Private _joinRuleFromColumnTextEdit As New ComboBoxEdit()
    Private _joinRuleTypeCombo As New ComboBoxEdit()
    Private _joinRuleToTableTextEdit As New ComboBoxEdit()
    Private _joinRuleToColumnTextEdit As New ComboBoxEdit()
    Private _joinRuleAppliesWhenTextEdit As MemoEdit = CreateMemoEdit()
    Private _joinRuleNotesTextEdit As MemoEdit = CreateMemoEdit()
    Private _joinRuleEnabledCheckEdit As New CheckEdit()
    Private _joinRulePreferredCheckEdit As New CheckEdit()
    Private _newJoinRuleButton As SimpleButton = CreateButton("New Join Rule")
    Private _saveJoinRuleButton As SimpleButton = CreateButton("Save Join Rule")
    Private _deleteJoinRuleButton As SimpleButton = CreateButton("Delete Join Rule")
    Private _refreshJoinRulesButton As SimpleButton = CreateButton("Refresh Discovered Joins")
    ''' <summary>
    ''' Each list area gets its own PopupMenu field, created empty. No menu items are added at
    ''' declaration, and nothing here attaches the menu to its grid.
    ''' </summary>
    Private _joinRulesContextMenu As New PopupMenu()
    Private _exampleReportsGrid As New GridControl()
    Private _exampleReportsView As New GridView()
    Private _exampleReportDetailTabs As New XtraTabControl()
    Private _exampleReportNameTextEdit As New TextEdit()
    Private _exampleReportDescriptionTextEdit As MemoEdit = CreateMemoEdit()
    Private _exampleReportRequestTextEdit As MemoEdit = CreateMemoEdit()
    Private _exampleReportSqlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _exampleReportFinishedReportDescriptionTextEdit As MemoEdit = CreateMemoEdit()
    Private _exampleReportFinishedReportXmlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _exampleReportVisualizeDescriptionTextEdit As MemoEdit = CreateMemoEdit()
    Private _exampleReportVisualizeXmlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _exampleReportExpressionsTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _exampleReportParametersTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _saveExampleReportButton As SimpleButton = CreateButton("Save Report")
    Private _deleteExampleReportButton As SimpleButton = CreateButton("Delete Report")
    Private _importExampleReportsButton As SimpleButton = CreateButton("Import From VDM")
    Private _exampleReportsContextMenu As New PopupMenu()
    Private _successfulQueriesGrid As New GridControl()
    Private _successfulQueriesView As New GridView()
    Private _successfulQueryCreatedTextEdit As New TextEdit()
    Private _successfulQueryLastUsedTextEdit As New TextEdit()
    Private _successfulQueryUseCountTextEdit As New TextEdit()
    Private _successfulQueryPromotedTextEdit As New TextEdit()
    Private _successfulQueryProviderTextEdit As New TextEdit()
    Private _successfulQuerySchemaFingerprintTextEdit As New TextEdit()
    Private _successfulQueryRequestSignatureTextEdit As New TextEdit()
    Private _successfulQueryOutputShapeTextEdit As New TextEdit()
    Private _successfulQueryJoinSkeletonTextEdit As New TextEdit()
    Private _successfulQueryConfidenceTextEdit As New TextEdit()
    Private _successfulQueryDisabledTextEdit As New TextEdit()
    Private _successfulQueryDescriptionTextEdit As MemoEdit = CreateMemoEdit()
    Private _successfulQueryResultColumnsTextEdit As MemoEdit = CreateMemoEdit()
    Private _successfulQueryValidationHistoryTextEdit As MemoEdit = CreateMemoEdit()
    Private _successfulQuerySqlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _refreshSuccessfulQueriesButton As SimpleButton = CreateButton("Refresh History")
    Private _deleteSuccessfulQueryButton As SimpleButton = CreateButton("Delete Query")
    Private _promoteSuccessfulQueryButton As SimpleButton = CreateButton("Promote To Example Report")
    Private _toggleSuccessfulQueryDisabledButton As SimpleButton = CreateButton("Disable Query")
    Private _successfulQueriesContextMenu As New PopupMenu()
    Private _repairLessonsGrid As New GridControl()
    Private _repairLessonsView As New GridView()
    Private _repairLessonKindTextEdit As New TextEdit()
    Private _repairLessonAffectedTextEdit As New TextEdit()
    Private _repairLessonEvidenceTextEdit As New TextEdit()
    Private _repairLessonSchemaFingerprintTextEdit As New TextEdit()
    Private _repairLessonStateTextEdit As New TextEdit()
    Private _repairLessonGuidanceTextEdit As MemoEdit = CreateMemoEdit()
    Private _repairLessonIssueTextEdit As MemoEdit = CreateMemoEdit()
    Private _repairLessonFailedTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _repairLessonCorrectedTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _refreshRepairLessonsButton As SimpleButton = CreateButton("Refresh Lessons")
    Private _deleteRepairLessonButton As SimpleButton = CreateButton("Delete Lesson")
    Private _toggleRepairLessonDisabledButton As SimpleButton = CreateButton("Disable Lesson")
    Private _repairLessonsContextMenu As New PopupMenu()
    Private _learningCandidatesGrid As New GridControl()
    Private _learningCandidatesView As New GridView()
    Private _learningHistoryGrid As New GridControl()
    Private _learningHistoryView As New GridView()
    ''' <summary>
    ''' Despite its name, this field is an XtraTabControl, the same type as the other tab fields
    ''' declared in this class.
    ''' </summary>
    Private _learningReviewViews As New XtraTabControl()
    Private _learningCandidateKindTextEdit As New TextEdit()
    Private _learningCandidateStateTextEdit As New TextEdit()
    Private _learningCandidateEvidenceTextEdit As New TextEdit()
    Private _learningCandidateSourceTextEdit As New TextEdit()
    Private _learningCandidateTargetTextEdit As New TextEdit()
    Private _learningCandidateProviderTextEdit As New TextEdit()
    Private _learningCandidateRequestTextEdit As MemoEdit = CreateMemoEdit()
    Private _learningCandidateIssueTextEdit As MemoEdit = CreateMemoEdit()
    Private _learningCandidateNotesTextEdit As MemoEdit = CreateMemoEdit()
    Private _learningCandidateFailedSqlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _learningCandidateCorrectedSqlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _learningCandidateSqlTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _learningCandidateFixtureTextEdit As MemoEdit = CreateCodeMemoEdit()
    Private _refreshLearningCandidatesButton As SimpleButton = CreateButton("Refresh Candidates")
    Private _promoteLearningCandidateButton As SimpleButton = CreateButton("Promote Candidate")
    Private _dismissLearningCandidateButton As SimpleButton = CreateButton("Dismiss Candidate")
    Private _deleteLearningCandidateButton As SimpleButton = CreateButton("Delete Candidate")
    Private _copyLearningCandidateFixtureButton As SimpleButton = CreateButton("Copy Test Case")
    Private _learningCandidatesContextMenu As New PopupMenu()
    Private _memoriesGrid As New GridControl()
    Private _memoriesView As New GridView()
    Private _memoryKindCombo As New ComboBoxEdit()
    Private _memoryImportanceCombo As New ComboBoxEdit()
    Private _memoryScopeCombo As New ComboBoxEdit()
    Private _memoryContentTextEdit As MemoEdit = CreateMemoEdit()
    Private _newMemoryButton As SimpleButton = CreateButton("New Memory")
    Private _saveMemoryButton As SimpleButton = CreateButton("Save Memory")
    Private _deleteMemoryButton As SimpleButton = CreateButton("Delete Memory")
    Private _refreshMemoriesButton As SimpleButton = CreateButton("Refresh Memories")
    Private _memoriesContextMenu As New PopupMenu()
    Private _schemaVocabularyGrid As New GridControl()
    Private _schemaVocabularyView As New GridView()
    Private _schemaVocabularyTermTextEdit As New TextEdit()
    Private _schemaVocabularyVariantsTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyScopeCombo As New ComboBoxEdit()
    Private _schemaVocabularyAppliesToTextEdit As New TextEdit()
    Private _schemaVocabularySourceCombo As New ComboBoxEdit()
    Private _schemaVocabularyConfidenceTextEdit As New TextEdit()
    Private _schemaVocabularyNotesTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyMeaningTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyUnitsTextEdit As New TextEdit()
    Private _schemaVocabularyRowGrainTextEdit As New TextEdit()
    Private _schemaVocabularyMultiplicityTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyAggregationTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyEvidenceTextEdit As MemoEdit = CreateMemoEdit()
    Private _schemaVocabularyEnabledCheckEdit As New CheckEdit()
    Private _newSchemaVocabularyButton As SimpleButton = CreateButton("New Term")
    Private _saveSchemaVocabularyButton As SimpleButton = CreateButton("Save Term")
    Private _deleteSchemaVocabularyButton As SimpleButton = CreateButton("Delete Term")
    Private _refreshSchemaVocabularyButton As SimpleButton = CreateButton("Refresh Terms")
    Private _schemaVocabularyContextMenu As New PopupMenu()
    Private _knowledgeHealthGrid As New GridControl()
    Private _knowledgeHealthView As New GridView()
    Private _knowledgeHealthIssueGrid As New GridControl()
    Private _knowledgeHealthIssueView As New GridView()
    Private _knowledgeHealthStatusLabel As New LabelControl()
    Private _statusConnectionItem As New BarStaticItem()
    Private _statusSummaryItem As New BarStaticItem()
    Private _statusStateItem As New BarStaticItem()
    Private _schemaRefreshStatusBarButton As New BarButtonItem()
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler can update controls
    ''' directly without marshalling. A new Timer starts disabled, so it does nothing until it is
    ''' enabled.
    ''' </summary>
    Private _schemaRefreshStatusTimer As New Windows.Forms.Timer()
    Private _quickSaveKnowledgeBarButton As New BarButtonItem()
    Private _quickCloseBarButton As New BarButtonItem()
    Private _saveKnowledgeBarButton As New BarButtonItem()
    Private _closeBarButton As New BarButtonItem()
    Private _refreshCurrentSectionBarButton As New BarButtonItem()
    Private _pipelineTabBarButton As New BarButtonItem()
    Private _schemaTabBarButton As New BarButtonItem()
    Private _schemaVocabularyTabBarButton As New BarButtonItem()
    Private _exampleReportsTabBarButton As New BarButtonItem()
    Private _successfulQueriesTabBarButton As New BarButtonItem()
    Private _repairLessonsTabBarButton As New BarButtonItem()
    Private _learningReviewTabBarButton As New BarButtonItem()
    Private _memoriesTabBarButton As New BarButtonItem()
    Private _agentsTabBarButton As New BarButtonItem()
    Private _healthTabBarButton As New BarButtonItem()
    Private _newJoinRuleBarButton As New BarButtonItem()
    Private _saveJoinRuleBarButton As New BarButtonItem()
    Private _deleteJoinRuleBarButton As New BarButtonItem()
    Private _refreshJoinRulesBarButton As New BarButtonItem()
    Private _refreshSchemaBarButton As New BarButtonItem()
    Private _saveExampleReportBarButton As New BarButtonItem()
    Private _deleteExampleReportBarButton As New BarButtonItem()
    Private _importExampleReportsBarButton As New BarButtonItem()
    Private _refreshSuccessfulQueriesBarButton As New BarButtonItem()
    Private _deleteSuccessfulQueryBarButton As New BarButtonItem()
    Private _promoteSuccessfulQueryBarButton As New BarButtonItem()
    Private _toggleSuccessfulQueryDisabledBarButton As New BarButtonItem()
    Private _refreshRepairLessonsBarButton As New BarButtonItem()
    Private _deleteRepairLessonBarButton As New BarButtonItem()
    Private _toggleRepairLessonDisabledBarButton As New BarButtonItem()
    Private _refreshLearningCandidatesBarButton As New BarButtonItem()
    Private _promoteLearningCandidateBarButton As New BarButtonItem()
    Private _dismissLearningCandidateBarButton As New BarButtonItem()
    Private _deleteLearningCandidateBarButton As New BarButtonItem()
    Private _copyLearningCandidateFixtureBarButton As New BarButtonItem()
    Private _newMemoryBarButton As New BarButtonItem()
    Private _saveMemoryBarButton As New BarButtonItem()
    Private _deleteMemoryBarButton As New BarButtonItem()
    Private _refreshMemoriesBarButton As New BarButtonItem()
    Private _newSchemaVocabularyBarButton As New BarButtonItem()
    Private _saveSchemaVocabularyBarButton As New BarButtonItem()
    Private _deleteSchemaVocabularyBarButton As New BarButtonItem()
    Private _refreshSchemaVocabularyBarButton As New BarButtonItem()
    Private _resetLimitsBarButton As New BarButtonItem()
    Private _refreshKnowledgeHealthBarButton As New BarButtonItem()
    Private _refreshKnowledgeRetrievalIndexBarButton As New BarButtonItem()
    Private _revalidateAllStaleKnowledgeBarButton As New BarButtonItem()
    Private _cancelKnowledgeRevalidationBarButton As New BarButtonItem()
    Private _quarantineAllInvalidKnowledgeBarButton As New BarButtonItem()
    Private _applySelectedKnowledgeHealthActionBarButton As New BarButtonItem()
    Private _copyKnowledgeHealthDiagnosticsBarButton As New BarButtonItem()
    ''' <summary>
    ''' Each ribbon page takes its caption from this literal at construction. Ten pages are declared
    ''' here, and seven page categories follow.
    ''' </summary>
    Private _homeRibbonPage As New RibbonPage("Home")
    Private _joinRulesRibbonPage As New RibbonPage("Join Rule Tools")
    Private _exampleReportsRibbonPage As New RibbonPage("Example Report Tools")
    Private _successfulQueriesRibbonPage As New RibbonPage("Successful Query Tools")
    Private _repairLessonsRibbonPage As New RibbonPage("Repair Lesson Tools")
    Private _learningReviewRibbonPage As New RibbonPage("Learning Review Tools")
    Private _memoriesRibbonPage As New RibbonPage("Memory Tools")
    Private _schemaVocabularyRibbonPage As New RibbonPage("Schema Vocabulary Tools")
    Private _limitsRibbonPage As New RibbonPage("Limit Tools")
    Private _healthRibbonPage As New RibbonPage("Health Tools")
    Private _schemaRibbonCategory As New RibbonPageCategory()
    Private _exampleReportsRibbonCategory As New RibbonPageCategory()
    Private _successfulQueriesRibbonCategory As New RibbonPageCategory()
    Private _repairLessonsRibbonCategory As New RibbonPageCategory()
    Private _learningReviewRibbonCategory As New RibbonPageCategory()
    Private _memoriesRibbonCategory As New RibbonPageCategory()
    Private _schemaVocabularyRibbonCategory As New RibbonPageCategory()
    ''' <summary>
    ''' Table names are compared ignoring case, so "Orders" and "ORDERS" share one column list.
    ''' </summary>
    Private _joinRuleSchemaColumnsByTable As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Starts as an empty string rather than Nothing. Under Option Compare Text, an = comparison
    ''' against this field in this file ignores case, so two query texts that differ only in letter
    ''' case compare as equal.
    ''' </summary>
    Private _loadedJoinRuleSchemaQuery As String = ""
    ''' <summary>
    ''' Guid is a value type, so this field is never Nothing and always holds some Guid, starting at
    ''' Guid.Empty.
    ''' </summary>
    Private _lastObservedSchemaRefreshJobId As Guid = Guid.Empty

    ''' <summary>
    ''' The property has no setter, so only the form itself can change the flag.
    ''' </summary>
    Public ReadOnly Property HasPersistedChanges As Boolean
        Get
            Return _persistedChanges
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole editor for one connection. The optional prompt factory is stored as given
    ''' and may be Nothing. Controls are built, configured and wired before any knowledge is loaded.
    ''' </summary>
    Public Sub New(connectionName As String, Optional initialReportBuilderPromptFactory As Func(Of String) = Nothing)
        ' A Nothing name becomes "", and surrounding spaces are trimmed. The store, the window
        ' title and every later lookup all use this same trimmed value.
        _connectionName = If(connectionName, "").Trim()
        ' Example: passing "  Sales " or "Sales" gives the store the same name, "Sales", because
        ' trimming happens first. A Nothing name reaches the store as "".
        _store = New ConnectionKnowledgeStore(_connectionName)
        ' Both services are created fresh for every form with parameterless constructors. Nothing
        ' here hands them the store or the connection name, so each form owns its own pair.
        _knowledgeExampleReportService = New OpenAIKnowledgeExampleReportService()
        _knowledgeAutomationService = New KnowledgeAutomationService()
        ' Stored without being invoked, so whatever work the factory does is deferred until the
        ' form calls it, and a Nothing value is kept as Nothing.
        _initialReportBuilderPromptFactory = initialReportBuilderPromptFactory

        InitializeComponent()
        ' Order matters here. The ribbon, layout and editor setup each need the controls made by
        ' the step before them, and loading runs last so every control it fills already exists.
        BuildRibbon()
        BuildLayout()
        ConfigureEditors()
        WireEvents()
        LoadKnowledgeProfile()
    End Sub

#Region "  Layout  "

    Private Sub InitializeComponent()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.Dpi
        Text = BuildWindowTitle()
        StartPosition = FormStartPosition.CenterParent
        ShowIcon = True
        ApplyApplicationIcon()
        MinimumSize = RestoredMinimumSize
        Size = RestoredMaximumSize
        WindowState = FormWindowState.Maximized
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Starts the window centred on the owner's screen at 84% of its working area, clamped to the
    ''' restored size limits. The window is then maximized, and restoring it returns to that centred
    ''' rectangle.
    ''' </summary>
    Public Sub ConfigureInitialWindowBounds(owner As Control)
        ' With no owner the primary screen is used. Otherwise it is the screen showing the owner.
        ' The working area leaves out the taskbar.
        Dim workingArea = If(owner Is Nothing, Screen.PrimaryScreen.WorkingArea, Screen.FromControl(owner).WorkingArea)
        ' This is 84% of the working width, kept within the restored min/max widths. For example,
        ' 1920 * 0.84 = 1612.8, and CInt rounds that to 1613 before the clamp.
        Dim targetWidth = Math.Min(
            RestoredMaximumSize.Width,
            Math.Max(RestoredMinimumSize.Width, CInt(workingArea.Width * 0.84)))
        ' Same rule for height. For example, 1040 * 0.84 = 873.6, which rounds to 874 before the
        ' clamp.
        Dim targetHeight = Math.Min(
            RestoredMaximumSize.Height,
            Math.Max(RestoredMinimumSize.Height, CInt(workingArea.Height * 0.84)))
        ' This caps the size at the working area. On a screen smaller than RestoredMinimumSize the
        ' window still fits rather than spilling off-screen.
        Dim targetSize = New Size(Math.Min(targetWidth, workingArea.Width), Math.Min(targetHeight, workingArea.Height))

        ' Manual is required for the Bounds below to be used. CenterParent, set in
        ' InitializeComponent, would otherwise reposition the window.
        StartPosition = FormStartPosition.Manual
        ' Bounds must be set while the window is Normal so they become the restored bounds.
        ' Setting them while maximized would not give the rectangle the window restores to.
        WindowState = FormWindowState.Normal
        ' Integer division splits the spare space evenly. When the size equals the working area,
        ' the offsets are zero and the window sits at the area's top-left.
        Bounds = New Rectangle(
            workingArea.Left + (workingArea.Width - targetSize.Width) \ 2,
            workingArea.Top + (workingArea.Height - targetSize.Height) \ 2,
            targetSize.Width,
            targetSize.Height)
        ' Maximize only after the restored bounds are in place, so un-maximizing lands on the
        ' centred rectangle.
        WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Called from InitializeComponent right after ShowIcon is set to True, so the chosen icon
    ''' appears in the title bar. It depends only on Application.ProductName, not on any connection
    ''' state, so running it during construction is fine.
    ''' </summary>
    Private Sub ApplyApplicationIcon()
        ' Option Compare Text makes these product-name matches case-insensitive. Any name not
        ' listed gets the VDMv7 icon.
        Select Case Application.ProductName
            Case "Elreria Reports™"
                Icon = AppResources.zaldatro_blue_white_Y37_icon
            ' Both listed product names assign the same icon resource, so the only different
            ' outcome is the Else branch.
            Case "Analytics"
                Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Icon = AppResources.VDMv7
        End Select
    End Sub

    ''' <summary>
    ''' Called from InitializeComponent, which the constructor runs only after assigning
    ''' _connectionName. The name is therefore already set here, unlike during the field
    ''' initializers.
    ''' </summary>
    Private Function BuildWindowTitle() As String
        ' A blank or whitespace name gives the bare title with no " - name" suffix.
        If String.IsNullOrWhiteSpace(_connectionName) Then Return "Edit Knowledge (Beta)"
        ' Example: a connection named Sales gives "Edit Knowledge (Beta) - Sales". The name is
        ' inserted exactly as stored, already trimmed, so stray spaces never appear around it.
        Return $"Edit Knowledge (Beta) - {_connectionName}"
    End Function

#End Region

End Class
