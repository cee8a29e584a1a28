' Builds the form's ribbon, its section pages, its quick access toolbar and its status bar in one
' BeginInit/EndInit pass. BuildRibbon first gives each button a caption, hint and large SVG icon
' through ConfigureRibbonButton. That method resolves the icon by passing a list of candidate keys
' to TryLoadRibbonSvgImage, which returns the first one that loads. BuildRibbon then fills the
' Home page, the hidden section pages and the status bar, registers every item and page with the
' ribbon, and attaches the ribbon and status bar to the form. A single button object can appear in
' several places as separate links, so its state is shared wherever it shows.
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Every button must be configured before it is linked into groups, and every page must be
    ''' filled before it is added to the ribbon, so the steps run in this order. A second call would
    ''' add the same items, pages and controls again.
    ''' </summary>
    Private Sub BuildRibbon()
        ' Paired with EndInit at the end of the method, so the style settings and collection
        ' changes made in between are applied together rather than one by one.
        _ribbonControl.BeginInit()
        _ribbonControl.RibbonStyle = RibbonControlStyle.Office2013
        _ribbonControl.ItemPanelStyle = RibbonItemPanelStyle.Office2019
        ' The application button is hidden, and both customize switches are turned off, so the
        ' quick access toolbar has no customize drop-down.
        _ribbonControl.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False
        _ribbonControl.ShowToolbarCustomizeItem = False
        _ribbonControl.Toolbar.ShowCustomizeItem = False
        ' The quick access toolbar sits above the ribbon tabs. It holds Save, Refresh Section and
        ' Close, which are linked further down.
        _ribbonControl.ToolbarLocation = RibbonQuickAccessToolbarLocation.Above
        _ribbonControl.Dock = DockStyle.Top

        ' The quick access toolbar save button and the Profile-group save button are two distinct
        ' items with the same caption, hint and icon keys. Any click handling has to cover both to
        ' behave the same.
        ConfigureRibbonButton(_quickSaveKnowledgeBarButton, "Save Knowledge", "Save profile-wide instructions and saved knowledge for this connection.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_quickCloseBarButton, "Close", "Close the knowledge workspace.", "svgimages/outlook%20inspired/close.svg", "devav/actions/close.svg")
        ConfigureRibbonButton(_saveKnowledgeBarButton, "Save Knowledge", "Save profile-wide instructions and saved knowledge for this connection.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_closeBarButton, "Close", "Close the knowledge workspace.", "svgimages/outlook%20inspired/close.svg", "devav/actions/close.svg")
        ConfigureRibbonButton(_refreshCurrentSectionBarButton, "Refresh Section", "Refresh the currently active section.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ' This caption is replaced with "Schema Refresh: Ready" by ConfigureRibbonStatusBar, which
        ' runs later. Reversing those two calls would leave the status bar showing only "Schema
        ' Refresh".
        ConfigureRibbonButton(_schemaRefreshStatusBarButton, "Schema Refresh", "Show the current schema refresh status.", "svgimages/xaf/action_search.svg", "devav/actions/search.svg")
        ConfigureRibbonButton(_pipelineTabBarButton, "Pipeline Instructions", "Open Pipeline Instructions.", "svgimages/icon%20builder/actions_book.svg", "svgimages/xaf/bo_audit_changehistory.svg")
        ConfigureRibbonButton(_schemaTabBarButton, "Schema Discovery", "Open Schema Discovery.", "svgimages/icon%20builder/actions_database.svg", "svgimages/xaf/bo_database.svg")
        ' The icon keys are tried left to right and the first that loads wins. Here, if the text
        ' icon is not found, the translate icon is used, then the localization icon; if none
        ' loads, the button has no icon.
        ConfigureRibbonButton(_schemaVocabularyTabBarButton, "Schema Vocabulary", "Open Schema Vocabulary.", "svgimages/spreadsheet%20functions/text.svg", "svgimages/icon%20builder/actions_translate.svg", "svgimages/business%20objects/bo_localization.svg")
        ConfigureRibbonButton(_exampleReportsTabBarButton, "Example Reports", "Open Example Reports.", "svgimages/business%20objects/bo_report.svg", "svgimages/reports/report.svg")
        ConfigureRibbonButton(_successfulQueriesTabBarButton, "Successful Queries", "Open Successful Queries.", "svgimages/dashboards/editquery.svg", "svgimages/xaf/action_search.svg")
        ' A "custom/" key is tried first like any other key. If it yields nothing, the lookup
        ' falls through to the stock validation and checkbox icons listed after it.
        ConfigureRibbonButton(_repairLessonsTabBarButton, "Repair Lessons", "Open learned repair lessons.", "custom/repair_lessons.svg", "svgimages/xaf/action_validation.svg", "svgimages/actions/checkbox.svg")
        ConfigureRibbonButton(_learningReviewTabBarButton, "Learning Review", "Open captured Ask Bridgit learning candidates.", "svgimages/xaf/action_validation.svg", "svgimages/actions/checkbox.svg", "devav/actions/search.svg")
        ConfigureRibbonButton(_memoriesTabBarButton, "Memories", "Open Memories.", "svgimages/icon%20builder/actions_bookmark.svg", "svgimages/xaf/bo_note.svg", "svgimages/icon%20builder/actions_book.svg")
        ConfigureRibbonButton(_agentsTabBarButton, "Agents", "Open Agents.", "svgimages/business%20objects/bo_user.svg", "svgimages/business%20objects/bo_address.svg")
        ConfigureRibbonButton(_healthTabBarButton, "Health", "Open knowledge health diagnostics.", "svgimages/xaf/action_validation.svg", "devav/actions/search.svg")

        ' The buttons from here on act on one section each. They are linked only into that
        ' section's ribbon page in ConfigureRibbonContextPages.
        ConfigureRibbonButton(_newJoinRuleBarButton, "New Join Rule", "Create a new join rule.", "svgimages/icon%20builder/actions_addcircled.svg", "devav/actions/add.svg")
        ConfigureRibbonButton(_saveJoinRuleBarButton, "Save Join Rule", "Save the active join rule.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_deleteJoinRuleBarButton, "Delete Join Rule", "Delete the selected join rule.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_refreshJoinRulesBarButton, "Refresh Discovered Joins", "Refresh discovered joins using Preferred Join SQL.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_refreshSchemaBarButton, "Refresh Schema", "Refresh the schema catalog using Discovery SQL.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_saveExampleReportBarButton, "Save Report", "Save the active example report.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_deleteExampleReportBarButton, "Delete Report", "Delete the selected example report.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_importExampleReportsBarButton, "Import From VDM", "Import one or more VDM views as example reports.", "svgimages/actions/open.svg", "svgimages/outlook%20inspired/open.svg")
        ConfigureRibbonButton(_refreshSuccessfulQueriesBarButton, "Refresh History", "Refresh the successful query history.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_deleteSuccessfulQueryBarButton, "Delete Query", "Delete the selected successful query.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_promoteSuccessfulQueryBarButton, "Promote To Example Report", "Promote the selected successful query into Example Reports.", "svgimages/business%20objects/bo_report.svg", "svgimages/xaf/action_report_showdesigner.svg")
        ' The same toggle item serves both directions. Its caption here is the initial "Disable
        ' Query" text, and the hint covers re-enabling as well.
        ConfigureRibbonButton(_toggleSuccessfulQueryDisabledBarButton, "Disable Query", "Disable or re-enable the selected successful query for direct reuse.", "svgimages/xaf/action_deactivate.svg", "svgimages/actions/cancel.svg", "svgimages/outlook%20inspired/cancel.svg")
        ConfigureRibbonButton(_refreshRepairLessonsBarButton, "Refresh Lessons", "Refresh learned repair lessons.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_deleteRepairLessonBarButton, "Delete Lesson", "Delete the selected repair lesson.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_toggleRepairLessonDisabledBarButton, "Disable Lesson", "Disable or re-enable the selected repair lesson.", "svgimages/xaf/action_deactivate.svg", "svgimages/actions/cancel.svg", "svgimages/outlook%20inspired/cancel.svg")
        ConfigureRibbonButton(_refreshLearningCandidatesBarButton, "Refresh Candidates", "Refresh captured learning candidates from the knowledge store.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_promoteLearningCandidateBarButton, "Promote Candidate", "Promote the selected candidate into saved Ask Bridgit knowledge when enough evidence is available.", "custom/promote_candidate.svg", "svgimages/xaf/action_validation.svg")
        ConfigureRibbonButton(_dismissLearningCandidateBarButton, "Dismiss Candidate", "Mark the selected candidate as dismissed so it stays recorded but out of the review queue.", "svgimages/actions/cancel.svg", "svgimages/outlook%20inspired/cancel.svg")
        ConfigureRibbonButton(_deleteLearningCandidateBarButton, "Delete Candidate", "Delete the selected learning candidate.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_copyLearningCandidateFixtureBarButton, "Copy Test Case", "Copy the candidate's suggested eval test case JSON to the clipboard.", "svgimages/edit/copy.svg", "svgimages/actions/copy.svg", "devav/actions/copy.svg")
        ConfigureRibbonButton(_newMemoryBarButton, "New Memory", "Create a new saved memory.", "svgimages/icon%20builder/actions_addcircled.svg", "devav/actions/add.svg")
        ConfigureRibbonButton(_saveMemoryBarButton, "Save Memory", "Save the active memory.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_deleteMemoryBarButton, "Delete Memory", "Delete the selected memory.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_refreshMemoriesBarButton, "Refresh Memories", "Refresh saved memories from the knowledge store.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_newSchemaVocabularyBarButton, "New Term", "Create a new schema vocabulary term.", "svgimages/icon%20builder/actions_addcircled.svg", "devav/actions/add.svg")
        ConfigureRibbonButton(_saveSchemaVocabularyBarButton, "Save Term", "Save the active schema vocabulary term.", "svgimages/xaf/action_save.svg", "devav/actions/save.svg")
        ConfigureRibbonButton(_deleteSchemaVocabularyBarButton, "Delete Term", "Delete the selected schema vocabulary term.", "svgimages/xaf/action_delete.svg", "svgimages/outlook%20inspired/delete.svg")
        ConfigureRibbonButton(_refreshSchemaVocabularyBarButton, "Refresh Terms", "Refresh schema vocabulary from the knowledge store.", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ConfigureRibbonButton(_resetLimitsBarButton, "Reset Defaults", "Restore the default context limits for this profile.", "svgimages/xaf/action_reset.svg", "svgimages/xaf/action_refresh.svg", "devav/actions/refresh.svg")
        ' These Health buttons each pass a single custom key. When that key does not load,
        ' TryLoadRibbonSvgImage returns Nothing and the button shows its caption only, because the
        ' raster image is also cleared.
        ConfigureRibbonButton(_refreshKnowledgeHealthBarButton, "Refresh Health", "Run a read-only knowledge health audit.", "custom/health_audit.svg")
        ConfigureRibbonButton(_refreshKnowledgeRetrievalIndexBarButton, "Refresh Retrieval Index", "Rebuild retrieval data and embeddings only; this does not validate saved SQL.", "custom/retrieval_index_refresh.svg")
        ConfigureRibbonButton(_revalidateAllStaleKnowledgeBarButton, "Revalidate All Stale", "Safely validate all stale Successful Queries without loading report rows.", "custom/revalidate_all.svg")
        ' The hint describes cancelling as taking effect after the item currently being validated,
        ' not as interrupting it.
        ConfigureRibbonButton(_cancelKnowledgeRevalidationBarButton, "Cancel Revalidation", "Stop after the current validation item.", "custom/cancel_revalidation.svg")
        ConfigureRibbonButton(_quarantineAllInvalidKnowledgeBarButton, "Quarantine All Invalid", "Reversibly quarantine every definitively invalid knowledge item shown by Health.", "custom/quarantine_all_invalid.svg")
        ConfigureRibbonButton(_applySelectedKnowledgeHealthActionBarButton, "Open Selected Item", "Open the selected Health item in its knowledge editor.", "custom/open_health_item.svg")
        ConfigureRibbonButton(_copyKnowledgeHealthDiagnosticsBarButton, "Copy Diagnostics", "Copy the current knowledge health diagnostics.", "custom/copy_diagnostics.svg")

        ' The pages and the status bar are filled before the items and pages are registered below.
        ' Everything is still inside the BeginInit block, so the order within that block does not
        ' trigger intermediate layouts.
        ConfigureRibbonHomePage()
        ConfigureRibbonContextPages()
        ConfigureRibbonStatusBar()

        ' Every BarItem that is linked anywhere (page groups, quick access toolbar, status bar) is
        ' registered in the ribbon's Items collection. This includes the ribbon's own
        ' ExpandCollapseItem and the three status items, which are not buttons.
        _ribbonControl.Items.AddRange(New BarItem() {
            _ribbonControl.ExpandCollapseItem,
            _statusConnectionItem,
            _statusSummaryItem,
            _statusStateItem,
            _schemaRefreshStatusBarButton,
            _quickSaveKnowledgeBarButton,
            _quickCloseBarButton,
            _saveKnowledgeBarButton,
            _closeBarButton,
            _refreshCurrentSectionBarButton,
            _pipelineTabBarButton,
            _schemaTabBarButton,
            _schemaVocabularyTabBarButton,
            _exampleReportsTabBarButton,
            _successfulQueriesTabBarButton,
            _repairLessonsTabBarButton,
            _learningReviewTabBarButton,
            _memoriesTabBarButton,
            _agentsTabBarButton,
            _healthTabBarButton,
            _newJoinRuleBarButton,
            _saveJoinRuleBarButton,
            _deleteJoinRuleBarButton,
            _refreshJoinRulesBarButton,
            _refreshSchemaBarButton,
            _saveExampleReportBarButton,
            _deleteExampleReportBarButton,
            _importExampleReportsBarButton,
            _refreshSuccessfulQueriesBarButton,
            _deleteSuccessfulQueryBarButton,
            _promoteSuccessfulQueryBarButton,
            _toggleSuccessfulQueryDisabledBarButton,
            _refreshRepairLessonsBarButton,
            _deleteRepairLessonBarButton,
            _toggleRepairLessonDisabledBarButton,
            _refreshLearningCandidatesBarButton,
            _promoteLearningCandidateBarButton,
            _dismissLearningCandidateBarButton,
            _deleteLearningCandidateBarButton,
            _copyLearningCandidateFixtureBarButton,
            _newMemoryBarButton,
            _saveMemoryBarButton,
            _deleteMemoryBarButton,
            _refreshMemoriesBarButton,
            _newSchemaVocabularyBarButton,
            _saveSchemaVocabularyBarButton,
            _deleteSchemaVocabularyBarButton,
            _refreshSchemaVocabularyBarButton,
            _resetLimitsBarButton,
            _refreshKnowledgeHealthBarButton,
            _refreshKnowledgeRetrievalIndexBarButton,
            _revalidateAllStaleKnowledgeBarButton,
            _cancelKnowledgeRevalidationBarButton,
            _quarantineAllInvalidKnowledgeBarButton,
            _applySelectedKnowledgeHealthActionBarButton,
            _copyKnowledgeHealthDiagnosticsBarButton
        })

        ' The array order is the tab order, with Home first. All pages after Home were set
        ' invisible in ConfigureRibbonContextPages, so only Home shows a tab until a page is made
        ' visible.
        _ribbonControl.Pages.AddRange(New RibbonPage() { _homeRibbonPage, _joinRulesRibbonPage, _exampleReportsRibbonPage, _successfulQueriesRibbonPage, _repairLessonsRibbonPage, _learningReviewRibbonPage, _memoriesRibbonPage, _schemaVocabularyRibbonPage, _limitsRibbonPage, _healthRibbonPage })
        ' Assigning the status bar to the ribbon here, and the ribbon to the status bar below,
        ' links the two in both directions.
        _ribbonControl.StatusBar = _ribbonStatusBar

        ' These links reuse the quick save and quick close items plus the shared Refresh Section
        ' item. Refresh Section is otherwise not placed in any page group.
        _ribbonControl.QuickToolbarItemLinks.Add(_quickSaveKnowledgeBarButton)
        _ribbonControl.QuickToolbarItemLinks.Add(_refreshCurrentSectionBarButton)
        _ribbonControl.QuickToolbarItemLinks.Add(_quickCloseBarButton)

        _ribbonStatusBar.Ribbon = _ribbonControl
        ' The RibbonForm's Ribbon and StatusBar properties tie the controls to the form's chrome.
        ' Adding them to Controls places them on the form, with the status bar added before the
        ' ribbon.
        Me.Ribbon = _ribbonControl
        Me.StatusBar = _ribbonStatusBar
        Me.Controls.Add(_ribbonStatusBar)
        Me.Controls.Add(_ribbonControl)
        ' Closes the initialization block opened at the start. All the settings, items, pages and
        ' links configured above take effect from here.
        _ribbonControl.EndInit()
    End Sub

    ''' <summary>
    ''' The Home page gets one "Profile" group with Save Knowledge, Refresh Schema and Close. It is
    ''' the only page left visible by default.
    ''' </summary>
    Private Sub ConfigureRibbonHomePage()
        Dim profileGroup As New RibbonPageGroup("Profile")
        profileGroup.ItemLinks.Add(_saveKnowledgeBarButton)
        profileGroup.ItemLinks.Add(_refreshSchemaBarButton)
        profileGroup.ItemLinks.Add(_closeBarButton)
        _homeRibbonPage.Groups.Add(profileGroup)
    End Sub

    ''' <summary>
    ''' Each section page gets exactly one named group of its own buttons and is hidden right after
    ''' being filled. Showing the page that matches the active section is left to other code.
    ''' </summary>
    Private Sub ConfigureRibbonContextPages()
        Dim rulesGroup As New RibbonPageGroup("Rules")
        rulesGroup.ItemLinks.Add(_newJoinRuleBarButton)
        rulesGroup.ItemLinks.Add(_saveJoinRuleBarButton)
        rulesGroup.ItemLinks.Add(_deleteJoinRuleBarButton)
        rulesGroup.ItemLinks.Add(_refreshJoinRulesBarButton)
        _joinRulesRibbonPage.Groups.Add(rulesGroup)
        _joinRulesRibbonPage.Visible = False

        Dim reportsGroup As New RibbonPageGroup("Reports")
        reportsGroup.ItemLinks.Add(_saveExampleReportBarButton)
        reportsGroup.ItemLinks.Add(_deleteExampleReportBarButton)
        reportsGroup.ItemLinks.Add(_importExampleReportsBarButton)
        _exampleReportsRibbonPage.Groups.Add(reportsGroup)
        _exampleReportsRibbonPage.Visible = False

        Dim queriesGroup As New RibbonPageGroup("Queries")
        queriesGroup.ItemLinks.Add(_refreshSuccessfulQueriesBarButton)
        queriesGroup.ItemLinks.Add(_deleteSuccessfulQueryBarButton)
        queriesGroup.ItemLinks.Add(_promoteSuccessfulQueryBarButton)
        queriesGroup.ItemLinks.Add(_toggleSuccessfulQueryDisabledBarButton)
        _successfulQueriesRibbonPage.Groups.Add(queriesGroup)
        _successfulQueriesRibbonPage.Visible = False

        Dim lessonsGroup As New RibbonPageGroup("Lessons")
        lessonsGroup.ItemLinks.Add(_refreshRepairLessonsBarButton)
        lessonsGroup.ItemLinks.Add(_deleteRepairLessonBarButton)
        lessonsGroup.ItemLinks.Add(_toggleRepairLessonDisabledBarButton)
        _repairLessonsRibbonPage.Groups.Add(lessonsGroup)
        _repairLessonsRibbonPage.Visible = False

        Dim candidatesGroup As New RibbonPageGroup("Candidates")
        candidatesGroup.ItemLinks.Add(_refreshLearningCandidatesBarButton)
        candidatesGroup.ItemLinks.Add(_promoteLearningCandidateBarButton)
        candidatesGroup.ItemLinks.Add(_dismissLearningCandidateBarButton)
        candidatesGroup.ItemLinks.Add(_deleteLearningCandidateBarButton)
        candidatesGroup.ItemLinks.Add(_copyLearningCandidateFixtureBarButton)
        _learningReviewRibbonPage.Groups.Add(candidatesGroup)
        _learningReviewRibbonPage.Visible = False

        Dim memoriesGroup As New RibbonPageGroup("Memories")
        memoriesGroup.ItemLinks.Add(_newMemoryBarButton)
        memoriesGroup.ItemLinks.Add(_saveMemoryBarButton)
        memoriesGroup.ItemLinks.Add(_deleteMemoryBarButton)
        memoriesGroup.ItemLinks.Add(_refreshMemoriesBarButton)
        _memoriesRibbonPage.Groups.Add(memoriesGroup)
        _memoriesRibbonPage.Visible = False

        Dim termsGroup As New RibbonPageGroup("Terms")
        termsGroup.ItemLinks.Add(_newSchemaVocabularyBarButton)
        termsGroup.ItemLinks.Add(_saveSchemaVocabularyBarButton)
        termsGroup.ItemLinks.Add(_deleteSchemaVocabularyBarButton)
        termsGroup.ItemLinks.Add(_refreshSchemaVocabularyBarButton)
        _schemaVocabularyRibbonPage.Groups.Add(termsGroup)
        _schemaVocabularyRibbonPage.Visible = False

        Dim limitsGroup As New RibbonPageGroup("Limits")
        ' _saveKnowledgeBarButton is already linked on the Home page. Adding it here creates a
        ' second link to the same item, so its caption, enabled state and click behave identically
        ' on the Home and Limits pages.
        limitsGroup.ItemLinks.Add(_saveKnowledgeBarButton)
        limitsGroup.ItemLinks.Add(_resetLimitsBarButton)
        _limitsRibbonPage.Groups.Add(limitsGroup)
        _limitsRibbonPage.Visible = False

        ' The Health group holds the most buttons of any page, seven in all. Its single group,
        ' like the others, is named after its page.
        Dim healthGroup As New RibbonPageGroup("Health")
        healthGroup.ItemLinks.Add(_refreshKnowledgeHealthBarButton)
        healthGroup.ItemLinks.Add(_refreshKnowledgeRetrievalIndexBarButton)
        healthGroup.ItemLinks.Add(_revalidateAllStaleKnowledgeBarButton)
        healthGroup.ItemLinks.Add(_cancelKnowledgeRevalidationBarButton)
        healthGroup.ItemLinks.Add(_quarantineAllInvalidKnowledgeBarButton)
        healthGroup.ItemLinks.Add(_applySelectedKnowledgeHealthActionBarButton)
        healthGroup.ItemLinks.Add(_copyKnowledgeHealthDiagnosticsBarButton)
        _healthRibbonPage.Groups.Add(healthGroup)
        _healthRibbonPage.Visible = False
    End Sub

    ''' <summary>
    ''' These captions are the starting text only; they are set once here and can be changed later
    ''' by assigning a new Caption. The schema refresh button's caption set here overrides the one
    ''' given in BuildRibbon.
    ''' </summary>
    Private Sub ConfigureRibbonStatusBar()
        _statusConnectionItem.Caption = "Connection"
        _statusSummaryItem.Caption = "Ready"
        _statusStateItem.Caption = "Ready"
        ' Right alignment moves the state item and the schema refresh button to the right end of
        ' the status bar, while the connection and summary items stay at the left.
        _statusStateItem.Alignment = BarItemLinkAlignment.Right
        _schemaRefreshStatusBarButton.Caption = "Schema Refresh: Ready"
        _schemaRefreshStatusBarButton.Alignment = BarItemLinkAlignment.Right

        _ribbonStatusBar.ItemLinks.Add(_statusConnectionItem)
        _ribbonStatusBar.ItemLinks.Add(_statusSummaryItem)
        _ribbonStatusBar.ItemLinks.Add(_statusStateItem)
        _ribbonStatusBar.ItemLinks.Add(_schemaRefreshStatusBarButton)
    End Sub

    ''' <summary>
    ''' Shared, because it touches only the button passed in. Each call sets the same paint style,
    ''' large ribbon size and 28×28 SVG size, so only the caption, hint and icon keys differ from
    ''' button to button.
    ''' </summary>
    Private Shared Sub ConfigureRibbonButton(button As BarButtonItem, caption As String, hint As String, ParamArray svgResourceKeys() As String)
        button.Caption = caption
        button.Hint = hint
        button.PaintStyle = BarItemPaintStyle.CaptionGlyph
        button.RibbonStyle = RibbonItemStyles.Large
        ' The raster image is cleared so the icon comes only from SvgImage. When no key resolves,
        ' the SvgImage is set to Nothing and the button is left with its caption alone.
        button.ImageOptions.Image = Nothing
        button.ImageOptions.SvgImage = TryLoadRibbonSvgImage(svgResourceKeys)
        button.ImageOptions.SvgImageSize = New Size(28, 28)
    End Sub

    ''' <summary>
    ''' Walks the keys in order and, for each one, asks the custom loader first and then the
    ''' DevExpress image cache, returning the first non-null image. For example, with
    ''' "custom/repair_lessons.svg", "svgimages/xaf/action_validation.svg" and
    ''' "svgimages/actions/checkbox.svg", the second key is used only if both lookups for the first
    ''' return nothing or throw. An empty key list returns Nothing.
    ''' </summary>
    Private Shared Function TryLoadRibbonSvgImage(ParamArray svgResourceKeys() As String) As SvgImage
        For Each svgResourceKey In svgResourceKeys
            ' A null, empty or whitespace-only key is skipped without attempting either lookup.
            If String.IsNullOrWhiteSpace(svgResourceKey) Then Continue For
            ' Both lookups share one Try block, so an exception from either one abandons that key
            ' and moves on to the next. No exception escapes to ConfigureRibbonButton.
            Try
                ' The custom lookup comes first, so if the same key resolves in both places, the
                ' custom image wins.
                Dim customImage = TryLoadCustomRibbonSvgImage(svgResourceKey)
                If customImage IsNot Nothing Then
                    Return customImage
                End If
                ' The keys are the cache's resource paths, written with %20 where a folder name
                ' contains a space, such as "svgimages/outlook%20inspired/close.svg".
                Dim devExpressImage = DevExpress.Images.ImageResourceCache.Default.GetSvgImage(svgResourceKey)
                If devExpressImage IsNot Nothing Then
                    Return devExpressImage
                End If
            Catch
            End Try
        Next
        ' Reached when every key was blank, failed to load or threw. The caller then assigns
        ' Nothing to SvgImage, and the button renders without an icon.
        Return Nothing
    End Function

End Class
