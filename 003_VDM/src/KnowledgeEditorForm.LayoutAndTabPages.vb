' Builds the knowledge editor's visual structure: a header with a section title and guidance text
' above a tab control whose pages come from a family of page and panel builder functions. It also
' turns fixed resource keys into ribbon SVG images. BuildLayout is the entry point and calls each
' page builder once, in display order. The builders place form-level controls held in fields (memo
' editors, grids, spin edits, tab controls) into new tab pages, splits and layout groups. Most
' list-style pages share one shape: a content split with a grid in the first panel and an editor
' or viewer in the second, wrapped in a titled section panel. Because those controls are shared
' field instances, running a builder again would reparent them or append duplicate pages rather
' than create new ones.
Option Compare Text

Imports System.IO
Imports System.Text
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTab
Imports DevExpress.XtraVerticalGrid
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Text.Json
Imports Microsoft.Web.WebView2.WinForms
Imports System.Windows.Forms

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Maps a ribbon resource key to an SvgImage built from markup embedded in the code. The key is
    ''' null-safe, trimmed and lower-cased before matching, so " Custom/Health_Audit.svg " and
    ''' "custom/health_audit.svg" select the same case. Returns Nothing for an unrecognised key and
    ''' also when parsing the markup throws, so callers must cope with a missing image.
    ''' </summary>
    Private Shared Function TryLoadCustomRibbonSvgImage(resourceKey As String) As SvgImage

        Dim svgMarkup As String = Nothing
        ' If(resourceKey, "") turns Nothing into an empty string so Trim cannot throw; an empty or
        ' blank key then falls through to Case Else.
        Select Case If(resourceKey, "").Trim().ToLowerInvariant()
            Case "custom/repair_lessons.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#1976D2"" d=""M7 3h14l4 4v22H7z""/>" &
                    "<path fill=""#FFFFFF"" d=""M20 4v5h5z"" opacity="".85""/>" &
                    "<path fill=""#FFFFFF"" d=""M11 11h10v2H11zm0 5h7v2h-7zm0 5h6v2h-6z""/>" &
                    "<path fill=""#43A047"" d=""M21.4 25.6l-3.2-3.2 1.5-1.5 1.7 1.7 4.4-4.4 1.5 1.5z""/>" &
                    "</svg>"
            Case "custom/promote_candidate.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<circle fill=""#1976D2"" cx=""16"" cy=""16"" r=""13""/>" &
                    "<path fill=""#FFFFFF"" d=""M15 8l7 7h-4v7h-6v-7H8z""/>" &
                    "<path fill=""#43A047"" d=""M23.3 25.8l-3.1-3.1 1.4-1.4 1.7 1.7 4.1-4.1 1.4 1.4z""/>" &
                    "</svg>"
            Case "custom/health_audit.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#00897B"" d=""M16 2l11 4v8c0 7.4-4.7 13.2-11 16-6.3-2.8-11-8.6-11-16V6z""/>" &
                    "<path fill=""#FFFFFF"" d=""M14 21l-5-5 2.2-2.2 2.8 2.8 7-7 2.2 2.2z""/>" &
                    "</svg>"
            Case "custom/retrieval_index_refresh.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<ellipse fill=""#1976D2"" cx=""14"" cy=""7"" rx=""10"" ry=""4""/>" &
                    "<path fill=""#1976D2"" d=""M4 7v7c0 2.2 4.5 4 10 4 1.5 0 2.9-.1 4.1-.4A10 10 0 0124 14V7c0 2.2-4.5 4-10 4S4 9.2 4 7zm0 8v7c0 2.2 4.5 4 10 4h.8a10 10 0 01-1-4.3C8.4 21.7 4 19.9 4 18z""/>" &
                    "<path fill=""#43A047"" d=""M26.7 17.2A7 7 0 0017 19l-2-1v6h6l-2-1a4 4 0 116.4 3.2l2.1 2.1a7 7 0 00-.8-11.1z""/>" &
                    "</svg>"
            Case "custom/revalidate_selected.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#1976D2"" d=""M6 3h14l6 6v20H6z""/>" &
                    "<path fill=""#90CAF9"" d=""M20 3v7h6z""/>" &
                    "<path fill=""#FFFFFF"" d=""M13.5 23.5l-4-4 2.2-2.2 1.8 1.8 6.8-6.8 2.2 2.2z""/>" &
                    "</svg>"
            Case "custom/revalidate_all.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#BBDEFB"" d=""M2 7h16v21H2z""/>" &
                    "<path fill=""#90CAF9"" d=""M6 3h16v21H6z""/>" &
                    "<path fill=""#1976D2"" d=""M10 1h14l6 6v21H10z""/>" &
                    "<path fill=""#FFFFFF"" d=""M17 22l-4-4 2.1-2.1 1.9 1.9 7-7 2.1 2.1z""/>" &
                    "</svg>"
            Case "custom/cancel_revalidation.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<circle fill=""#D32F2F"" cx=""16"" cy=""16"" r=""13""/>" &
                    "<path fill=""#FFFFFF"" d=""M10.3 8.9L16 14.6l5.7-5.7 1.4 1.4-5.7 5.7 5.7 5.7-1.4 1.4-5.7-5.7-5.7 5.7-1.4-1.4 5.7-5.7-5.7-5.7z""/>" &
                    "</svg>"
            Case "custom/restore_health_item.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#43A047"" d=""M7 5v6.2A12 12 0 112.7 20l3.8-1.1A8 8 0 1010 12.2V17H1V5z""/>" &
                    "<path fill=""#FFFFFF"" d=""M14 10h4v7h6v4H14z""/>" &
                    "</svg>"
            Case "custom/quarantine_health_item.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#F57C00"" d=""M16 2l11 4v8c0 7.4-4.7 13.2-11 16-6.3-2.8-11-8.6-11-16V6z""/>" &
                    "<path fill=""#FFFFFF"" d=""M11 14h10v10H11zm2-2a3 3 0 016 0v3h-2v-3a1 1 0 00-2 0v3h-2z""/>" &
                    "</svg>"
            Case "custom/quarantine_all_invalid.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#FFB74D"" d=""M8 6l8 3v6c0 5-3.4 9-8 11-4.6-2-8-6-8-11V9z""/>" &
                    "<path fill=""#F57C00"" d=""M21 2l10 4v7c0 6.8-4.3 12.1-10 15-5.7-2.9-10-8.2-10-15V6z""/>" &
                    "<path fill=""#FFFFFF"" d=""M16 13h10v9H16zm2-2a3 3 0 016 0v3h-2v-3a1 1 0 00-2 0v3h-2z""/>" &
                    "</svg>"
            Case "custom/open_health_item.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#F9A825"" d=""M3 7h10l3 3h13v17H3z""/>" &
                    "<path fill=""#1976D2"" d=""M17 13h12v12h-4v-5.2l-8.6 8.6-2.8-2.8 8.6-8.6H17z""/>" &
                    "</svg>"
            Case "custom/copy_diagnostics.svg"
                svgMarkup =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32"">" &
                    "<path fill=""#90A4AE"" d=""M3 3h18v22H3z""/>" &
                    "<path fill=""#1976D2"" d=""M9 7h20v22H9z""/>" &
                    "<path fill=""#FFFFFF"" d=""M13 12h12v2H13zm0 5h12v2H13zm0 5h8v2h-8z""/>" &
                    "</svg>"
            ' Unknown keys return here, before any parsing, so svgMarkup is never Nothing by the
            ' time the Try block runs.
            Case Else
                Return Nothing
        End Select

        ' The markup is encoded as UTF-8 bytes and wrapped in a MemoryStream because
        ' SvgImage.FromStream reads from a stream rather than a string; the Using block disposes
        ' the stream once the image is returned.
        Try
            Dim bytes = Encoding.UTF8.GetBytes(svgMarkup)
            Using stream As New MemoryStream(bytes)
                Return SvgImage.FromStream(stream)
            End Using
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Assembles the form's top-level content: a header panel docked at the top and the knowledge
    ''' tab control filling the rest of a padded content panel.
    ''' </summary>
    Private Sub BuildLayout()
        _contentPanel.Dock = DockStyle.Fill
        _contentPanel.Padding = New Padding(8, 6, 8, 6)

        ' The header starts at HeaderMinimumHeight; UpdateHeaderLayout is called at the end of
        ' this method, once both labels are in place.
        _headerPanel.Dock = DockStyle.Top
        _headerPanel.Height = HeaderMinimumHeight
        _headerPanel.Padding = New Padding(0, 5, 0, 5)
        _sectionHeaderLabel.Dock = DockStyle.Top
        _guidanceLabel.Dock = DockStyle.Top
        _guidanceLabel.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        ' Vertical auto-size lets the wrapped guidance text grow the label's height instead of
        ' being clipped.
        _guidanceLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
        _guidanceLabel.Padding = New Padding(0, 2, 0, 0)
        ' WinForms docks controls starting from the end of the Controls collection, so the section
        ' header label, added last, takes the very top and the guidance label docks beneath it.
        ' Swapping these two Add calls would swap their order on screen.
        _headerPanel.Controls.Add(_guidanceLabel)
        _headerPanel.Controls.Add(_sectionHeaderLabel)

        ' Tabs appear in the order they are added below, so Schema Discovery is the first page and
        ' Health the last.
        _knowledgeTabs.Dock = DockStyle.Fill
        _knowledgeTabs.TabPages.Add(BuildSchemaDiscoveryPage())
        _knowledgeTabs.TabPages.Add(BuildPipelineInstructionsPage())
        _knowledgeTabs.TabPages.Add(BuildLimitsPage())
        _knowledgeTabs.TabPages.Add(BuildSchemaVocabularyPage())
        _knowledgeTabs.TabPages.Add(BuildExampleReportsPage())
        _knowledgeTabs.TabPages.Add(BuildSuccessfulQueriesPage())
        _knowledgeTabs.TabPages.Add(BuildRepairLessonsPage())
        _knowledgeTabs.TabPages.Add(BuildLearningReviewPage())
        _knowledgeTabs.TabPages.Add(BuildMemoriesPage())
        _knowledgeTabs.TabPages.Add(BuildKnowledgeHealthPage())

        ' The same docking rule applies here: the header panel is added after the tab control, so
        ' it is docked to the top first and the tabs fill the remaining space. Adding them in the
        ' other order would let the tabs cover the header.
        _contentPanel.Controls.Add(_knowledgeTabs)
        _contentPanel.Controls.Add(_headerPanel)
        Controls.Add(_contentPanel)
        ' Runs only after the header panel and both labels are parented and docked, so it works on
        ' the finished header.
        UpdateHeaderLayout()
    End Sub

    ''' <summary>
    ''' Pipeline instructions are a single memo editor page built around _agentInstructionsTextEdit.
    ''' </summary>
    Private Function BuildPipelineInstructionsPage() As XtraTabPage
        Return BuildKnowledgeEditorPage("Pipeline Instructions", _agentInstructionsTextEdit)
    End Function

    ''' <summary>
    ''' Schema Discovery hosts its own nested tab control: three memo editor pages for notes and
    ''' discovery and join SQL, followed by a Join Rules grid-and-editor page. Each call appends
    ''' four pages to the shared _schemaTabs field, so BuildLayout calls it once.
    ''' </summary>
    Private Function BuildSchemaDiscoveryPage() As XtraTabPage
        Dim page = New XtraTabPage() With {.Text = "Schema Discovery"}
        Dim content = CreateBorderlessPanel()
        content.Dock = DockStyle.Fill
        _schemaTabs.Dock = DockStyle.Fill
        _schemaTabs.TabPages.Add(BuildKnowledgeEditorPage("Notes", _schemaDiscoveryInstructionsTextEdit))
        _schemaTabs.TabPages.Add(BuildKnowledgeEditorPage("Discovery SQL", _schemaDiscoveryQueryTextEdit))
        _schemaTabs.TabPages.Add(BuildKnowledgeEditorPage("Preferred Join SQL", _preferredJoinDiscoveryQueryTextEdit))
        _schemaTabs.TabPages.Add(BuildKnowledgeContentPage("Join Rules", BuildJoinRulesPanel()))
        content.Controls.Add(_schemaTabs)
        page.Controls.Add(content)
        Return page
    End Function

    Private Function BuildLimitsPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Limits", BuildLimitsPanel())
    End Function

    ''' <summary>
    ''' Configures the eleven limit spin edits, parents them in a layout control and arranges them
    ''' into a schema group and a knowledge group.
    ''' </summary>
    Private Function BuildLimitsPanel() As Control
        ' The first number is 1 for the four schema-context edits and 0 for the seven
        ' knowledge-context edits. The prompt-character edit uses much coarser figures (10000,
        ' 200000, 1000) than the rest, whose third value is always 1.
        ConfigureLimitSpinEdit(_limitSchemaTablesSpinEdit, 1, 250, 1)
        ConfigureLimitSpinEdit(_limitFieldsPerTableSpinEdit, 1, 250, 1)
        ConfigureLimitSpinEdit(_limitTotalSchemaFieldsSpinEdit, 1, 5000, 1)
        ConfigureLimitSpinEdit(_limitSchemaPromptCharactersSpinEdit, 10000, 200000, 1000)
        ConfigureLimitSpinEdit(_limitJoinRulesSpinEdit, 0, 250, 1)
        ConfigureLimitSpinEdit(_limitExampleReportsSpinEdit, 0, 100, 1)
        ConfigureLimitSpinEdit(_limitSuccessfulQueriesSpinEdit, 0, 100, 1)
        ConfigureLimitSpinEdit(_limitSuccessfulQuerySummariesSpinEdit, 0, 100, 1)
        ConfigureLimitSpinEdit(_limitJoinEvidenceSpinEdit, 0, 250, 1)
        ConfigureLimitSpinEdit(_limitMemoriesSpinEdit, 0, 100, 1)
        ConfigureLimitSpinEdit(_limitRepairLessonsSpinEdit, 0, 100, 1)

        Dim layout = CreateEditorLayout()
        Dim root = layout.Root

        ' Every spin edit becomes a child of the layout control before AddCompactLimitItem places
        ' it in a group.
        layout.Controls.Add(_limitSchemaTablesSpinEdit)
        layout.Controls.Add(_limitFieldsPerTableSpinEdit)
        layout.Controls.Add(_limitTotalSchemaFieldsSpinEdit)
        layout.Controls.Add(_limitSchemaPromptCharactersSpinEdit)
        layout.Controls.Add(_limitJoinRulesSpinEdit)
        layout.Controls.Add(_limitExampleReportsSpinEdit)
        layout.Controls.Add(_limitSuccessfulQueriesSpinEdit)
        layout.Controls.Add(_limitSuccessfulQuerySummariesSpinEdit)
        layout.Controls.Add(_limitJoinEvidenceSpinEdit)
        layout.Controls.Add(_limitMemoriesSpinEdit)
        layout.Controls.Add(_limitRepairLessonsSpinEdit)

        ' Two bordered groups are added to the root. Each AddCompactLimitItem call supplies the
        ' short caption shown beside its edit.
        Dim schemaGroup = root.AddGroup()
        schemaGroup.Text = "Schema Context"
        schemaGroup.GroupBordersVisible = True
        AddCompactLimitItem(schemaGroup, _limitSchemaTablesSpinEdit, "Tables")
        AddCompactLimitItem(schemaGroup, _limitFieldsPerTableSpinEdit, "Fields/Table")
        AddCompactLimitItem(schemaGroup, _limitTotalSchemaFieldsSpinEdit, "Total Fields")
        AddCompactLimitItem(schemaGroup, _limitSchemaPromptCharactersSpinEdit, "Schema Chars")

        Dim knowledgeGroup = root.AddGroup()
        knowledgeGroup.Text = "Knowledge Context"
        knowledgeGroup.GroupBordersVisible = True
        AddCompactLimitItem(knowledgeGroup, _limitJoinRulesSpinEdit, "Join Rules")
        AddCompactLimitItem(knowledgeGroup, _limitExampleReportsSpinEdit, "Examples")
        AddCompactLimitItem(knowledgeGroup, _limitSuccessfulQueriesSpinEdit, "Queries")
        AddCompactLimitItem(knowledgeGroup, _limitSuccessfulQuerySummariesSpinEdit, "Summaries")
        AddCompactLimitItem(knowledgeGroup, _limitJoinEvidenceSpinEdit, "Join Evidence")
        AddCompactLimitItem(knowledgeGroup, _limitMemoriesSpinEdit, "Memories")
        AddCompactLimitItem(knowledgeGroup, _limitRepairLessonsSpinEdit, "Repair Lessons")

        Return layout
    End Function

    Private Function BuildSchemaVocabularyPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Schema Vocabulary", BuildSchemaVocabularyPanel())
    End Function

    Private Function BuildExampleReportsPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Example Reports", BuildExampleReportsPanel())
    End Function

    Private Function BuildSuccessfulQueriesPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Successful Queries", BuildSuccessfulQueriesPanel())
    End Function

    Private Function BuildRepairLessonsPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Repair Lessons", BuildRepairLessonsPanel())
    End Function

    Private Function BuildLearningReviewPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Learning Review", BuildLearningReviewPanel())
    End Function

    Private Function BuildMemoriesPage() As XtraTabPage
        Return BuildKnowledgeContentPage("Memories", BuildMemoriesPanel())
    End Function

    ''' <summary>
    ''' Builds an Agents page with eleven memo editor tabs, one per agent instruction text, inside
    ''' the shared _agentTabs control, padded by 6 pixels. Like the Schema Discovery page, each call
    ''' appends to a field-held tab control.
    ''' </summary>
    Private Function BuildAgentsPage() As XtraTabPage
        Dim page = New XtraTabPage() With {.Text = "Agents"}
        Dim content = CreateBorderlessPanel()
        content.Dock = DockStyle.Fill
        content.Padding = New Padding(6)
        _agentTabs.Dock = DockStyle.Fill
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Intent Agent", _intentAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Answer Agent", _answerAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Schema Answer Agent", _schemaAnswerAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Schema Context Planner Agent", _schemaContextPlannerAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Schema Lookup Concept Agent", _schemaLookupConceptAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Query Planner Agent", _queryPlannerAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Query Summary Agent", _querySummaryAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("SQL Builder Agent", _sqlBuilderAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("SQL Repair Agent", _sqlRepairAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Memory Answer Agent", _memoryAnswerAgentInstructionsTextEdit))
        _agentTabs.TabPages.Add(BuildKnowledgeEditorPage("Pending Unbounded Intent Repair", _pendingUnboundedIntentInstructionsTextEdit))
        content.Controls.Add(_agentTabs)
        page.Controls.Add(content)
        Return page
    End Function

    ''' <summary>
    ''' The Health page places a fixed-height status label above a split that holds the health grid
    ''' and its issue grid.
    ''' </summary>
    Private Function BuildKnowledgeHealthPage() As XtraTabPage
        Dim page = New XtraTabPage() With {.Text = "Health"}
        Dim content = CreateBorderlessPanel()
        content.Dock = DockStyle.Fill
        content.Padding = New Padding(6)

        Dim statusBar = CreateBorderlessPanel()
        statusBar.Dock = DockStyle.Top
        ' The status strip is fixed at 44 pixels; the wrapping label is docked to fill it, so its
        ' height comes from the strip rather than from its text.
        statusBar.Height = 44
        _knowledgeHealthStatusLabel.Dock = DockStyle.Fill
        _knowledgeHealthStatusLabel.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        _knowledgeHealthStatusLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
        statusBar.Controls.Add(_knowledgeHealthStatusLabel)

        ConfigureGrid(_knowledgeHealthGrid, _knowledgeHealthView)
        _knowledgeHealthView.OptionsView.ShowGroupPanel = False
        ConfigureGrid(_knowledgeHealthIssueGrid, _knowledgeHealthIssueView)
        _knowledgeHealthIssueView.OptionsView.ShowGroupPanel = False
        ' Moving the focus in the issue grid re-runs UpdateKnowledgeControls, so the form's
        ' controls follow the selected issue. The upper health grid gets no such handler here.
        AddHandler _knowledgeHealthIssueView.FocusedRowChanged, Sub(sender, e) UpdateKnowledgeControls()
        ' The minimum splitter width is given in logical pixels and passed through
        ' ScaleLogicalPixels before the split is created.
        Dim grids = CreateVerticalContentSplit(ScaleLogicalPixels(KnowledgeHealthSplitterMinimumLogicalWidth))
        ' The split is kept in a field so KnowledgeHealthSplit_SizeChanged and other members can
        ' reach it after the page is built.
        _knowledgeHealthSplit = grids
        AddHandler grids.SizeChanged, AddressOf KnowledgeHealthSplit_SizeChanged
        grids.Panel1.Controls.Add(_knowledgeHealthGrid)
        grids.Panel2.Controls.Add(_knowledgeHealthIssueGrid)

        ' The split is added before the status bar, so the top-docked status bar claims its strip
        ' first and the split fills the rest.
        content.Controls.Add(grids)
        content.Controls.Add(statusBar)
        page.Controls.Add(content)
        Return page
    End Function

    ''' <summary>
    ''' Wraps an existing MemoEdit in a panel with 6-pixel padding on a new tab page. Adding the
    ''' editor to the panel removes it from any previous parent, so passing the same editor twice
    ''' leaves it only on the later page.
    ''' </summary>
    Private Shared Function BuildKnowledgeEditorPage(title As String, editor As MemoEdit) As XtraTabPage
        Dim page = New XtraTabPage() With {.Text = title}
        Dim panel = CreateBorderlessPanel()
        panel.Dock = DockStyle.Fill
        panel.Padding = New Padding(6)
        editor.Dock = DockStyle.Fill
        panel.Controls.Add(editor)
        page.Controls.Add(panel)
        Return page
    End Function

    ''' <summary>
    ''' Unlike BuildKnowledgeEditorPage, this adds no padding panel: the given control is docked to
    ''' fill the page directly, so any spacing must come from the control itself.
    ''' </summary>
    Private Shared Function BuildKnowledgeContentPage(title As String, content As Control) As XtraTabPage
        Dim page = New XtraTabPage() With {.Text = title}
        content.Dock = DockStyle.Fill
        page.Controls.Add(content)
        Return page
    End Function

    ''' <summary>
    ''' Puts the join rules grid in the first split panel and its editor in the second, inside a
    ''' section panel titled like the page. The list pages below repeat this split at
    ''' KnowledgeGridSplitterPosition.
    ''' </summary>
    Private Function BuildJoinRulesPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_joinRulesGrid)
        split.Panel2.Controls.Add(BuildJoinRuleEditorPanel())
        Return CreateSectionPanel("Join Rules", split)
    End Function

    Private Function BuildExampleReportsPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_exampleReportsGrid)
        split.Panel2.Controls.Add(BuildExampleReportEditorPanel())
        Return CreateSectionPanel("Example Reports", split)
    End Function

    ''' <summary>
    ''' Here the second panel is a read-only style viewer rather than an editor, and the same
    ''' applies to repair lessons.
    ''' </summary>
    Private Function BuildSuccessfulQueriesPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_successfulQueriesGrid)
        split.Panel2.Controls.Add(BuildSuccessfulQueryViewerPanel())
        Return CreateSectionPanel("Successful Queries", split)
    End Function

    Private Function BuildRepairLessonsPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_repairLessonsGrid)
        split.Panel2.Controls.Add(BuildRepairLessonViewerPanel())
        Return CreateSectionPanel("Repair Lessons", split)
    End Function

    ''' <summary>
    ''' The first panel holds a nested tab control that switches between the candidates grid
    ''' ("Action Needed") and the history grid. A single candidate viewer sits in the second panel
    ''' for both tabs.
    ''' </summary>
    Private Function BuildLearningReviewPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        Dim candidatesPage = New XtraTabPage() With {.Text = "Action Needed"}
        candidatesPage.Controls.Add(_learningCandidatesGrid)
        Dim historyPage = New XtraTabPage() With {.Text = "History"}
        historyPage.Controls.Add(_learningHistoryGrid)
        _learningReviewViews.Dock = DockStyle.Fill
        _learningReviewViews.TabPages.Add(candidatesPage)
        _learningReviewViews.TabPages.Add(historyPage)
        split.Panel1.Controls.Add(_learningReviewViews)
        split.Panel2.Controls.Add(BuildLearningCandidateViewerPanel())
        Return CreateSectionPanel("Learning Review", split)
    End Function

    Private Function BuildMemoriesPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_memoriesGrid)
        split.Panel2.Controls.Add(BuildMemoryEditorPanel())
        Return CreateSectionPanel("Memories", split)
    End Function

    ''' <summary>
    ''' Schema vocabulary follows the grid-and-editor split, but its editor side is itself a tab
    ''' control built below.
    ''' </summary>
    Private Function BuildSchemaVocabularyPanel() As Control
        Dim split = CreateContentSplit(KnowledgeGridSplitterPosition)
        split.Panel1.Controls.Add(_schemaVocabularyGrid)
        split.Panel2.Controls.Add(BuildSchemaVocabularyEditorPanel())
        Return CreateSectionPanel("Schema Vocabulary", split)
    End Function

    ''' <summary>
    ''' Creates a fresh local tab control on each call, unlike the field-backed tab controls above.
    ''' It separates alias editing from meaning and evidence editing.
    ''' </summary>
    Private Function BuildSchemaVocabularyEditorPanel() As Control
        Dim tabs = New XtraTabControl() With {.Dock = DockStyle.Fill}
        tabs.TabPages.Add(BuildKnowledgeContentPage("Vocabulary", BuildSchemaVocabularyAliasEditorPanel()))
        tabs.TabPages.Add(BuildKnowledgeContentPage("Meaning and Evidence", BuildSchemaVocabularyMeaningEditorPanel()))
        Return tabs
    End Function

End Class
