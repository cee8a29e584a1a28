' Connects every interactive piece of the knowledge editor form to its behaviour: tab pages, grid
' views, panel buttons, ribbon and quick-access bar items, the schema refresh status timer and the
' resize events. Most actions have both a panel button and a ribbon item, and both are routed to
' the same form method, so each action is written once and reached from two places. Tab changes
' keep the guidance text, the active ribbon page and some deferred layout in step with the page
' being shown. Grid focus changes rebind the matching detail editor. Long-running work is awaited
' inside Async Sub lambdas so the UI thread stays responsive while it runs.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Base
Imports SharedClasses.Knowledge

Partial Public Class KnowledgeEditorForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Attaches all the handlers in one pass and then builds the grid context menus. AddHandler
    ''' does not remove earlier subscriptions, so if this runs a second time every handler is
    ''' attached twice and each click or tab change does its work twice. It should therefore run
    ''' once, after the controls it uses have been created.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler _saveKnowledgeButton.Click, AddressOf SaveKnowledgeButton_Click
        ' Runs whenever a different top-level knowledge page is shown. The guidance text is
        ' updated first, then the ribbon page that belongs to the new tab is activated, and
        ' finally the health page splitter setup is queued rather than run immediately.
        AddHandler _knowledgeTabs.SelectedPageChanged,
            Sub(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs)
                UpdateGuidanceText()
                ActivatePendingOrActiveRibbonPage()
                QueueKnowledgeHealthSplitterInitialization()
            End Sub
        ' Mouse presses on the tab strip go to a named handler, kept apart from the page-change
        ' logic above.
        AddHandler _knowledgeTabs.MouseDown, AddressOf KnowledgeTabs_MouseDown
        ' A change of the schema sub-tab refreshes the guidance text and, for one particular page,
        ' first makes sure the join rule schema catalog is current before the ribbon is realigned.
        AddHandler _schemaTabs.SelectedPageChanged,
            Sub(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs)
                UpdateGuidanceText()
                ' The caption is compared without regard to case, so "join rules" also matches.
                ' The null-conditional gives Nothing when no page is selected, and String.Equals
                ' then returns False, so nothing is loaded. Renaming the tab caption would
                ' silently stop this catalog check.
                If String.Equals(_schemaTabs.SelectedTabPage?.Text, "Join Rules", StringComparison.OrdinalIgnoreCase) Then
                    EnsureJoinRuleSchemaCatalogCurrent()
                End If
                ' The ribbon follows the top-level tab name rather than the schema sub-tab, so
                ' moving between schema sub-pages keeps the ribbon of the enclosing page.
                ActivateRibbonForTopLevelTab(GetActiveTopLevelTabName())
            End Sub
        ' Agent sub-tab changes only update the guidance text; they have no ribbon or data side
        ' effects.
        AddHandler _agentTabs.SelectedPageChanged,
            Sub(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs)
                UpdateGuidanceText()
            End Sub
        ' Switching between example report detail pages likewise only changes the guidance text.
        AddHandler _exampleReportDetailTabs.SelectedPageChanged,
            Sub(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs)
                UpdateGuidanceText()
            End Sub
        ' Both the form's Resize and the content panel's Resize recompute the header layout. The
        ' header is therefore relaid whichever of the two reports a size change.
        AddHandler Resize, Sub(sender As Object, e As EventArgs)
            UpdateHeaderLayout()
        End Sub
        AddHandler _contentPanel.Resize, Sub(sender As Object, e As EventArgs)
            UpdateHeaderLayout()
        End Sub
        ' 1000 milliseconds, so the status tick fires roughly once per second while the timer
        ' runs. Only the interval and the Tick handler are set here; starting and stopping the
        ' timer is left to other code.
        _schemaRefreshStatusTimer.Interval = 1000
        AddHandler _schemaRefreshStatusTimer.Tick, AddressOf SchemaRefreshStatusTimer_Tick
        ' Clicking the status bar item is handled separately from the timer tick, so the displayed
        ' status and the click action stay independent.
        AddHandler _schemaRefreshStatusBarButton.ItemClick, AddressOf SchemaRefreshStatusBarButton_ItemClick
        ' The four free-text settings editors share one change handler, so any edit in them goes
        ' through the same scalar-value handling.
        AddHandler _agentInstructionsTextEdit.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
        AddHandler _schemaDiscoveryInstructionsTextEdit.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
        AddHandler _schemaDiscoveryQueryTextEdit.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
        AddHandler _preferredJoinDiscoveryQueryTextEdit.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
        ' The join rule's from-table and to-table editors each have their own handler, because a
        ' change to each end of the rule is handled separately.
        AddHandler _joinRuleFromTableTextEdit.EditValueChanged, AddressOf JoinRuleFromTable_EditValueChanged
        AddHandler _joinRuleToTableTextEdit.EditValueChanged, AddressOf JoinRuleToTable_EditValueChanged
        ' Moving the focused row in the join rules grid rebinds the join rule editor to the newly
        ' focused rule.
        AddHandler _joinRulesView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedJoinRule()
        End Sub
        ' "New" only clears the editor. Nothing is saved or deleted until Save is pressed.
        AddHandler _newJoinRuleButton.Click, Sub(sender As Object, e As EventArgs)
            ClearJoinRuleEditor()
        End Sub
        ' Async Sub is needed because Click expects a Sub. The awaited save yields the UI thread
        ' while it runs, and any exception it lets escape is raised on the UI context instead of
        ' being returned to the caller.
        AddHandler _saveJoinRuleButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                  Await SaveJoinRuleAsync()
                                              End Sub
        AddHandler _deleteJoinRuleButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                    Await DeleteSelectedJoinRuleAsync()
                                                End Sub
        ' Refreshing join rules re-runs join discovery instead of just reloading the grid.
        AddHandler _refreshJoinRulesButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                      Await RefreshDiscoveredJoinsAsync()
                                                  End Sub
        ' Focus changes in the example reports grid load the selected report into its editor.
        AddHandler _exampleReportsView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedExampleReport()
        End Sub
        ' Saving an example report adds it from the current editor contents through
        ' AddExampleReportFromEditor.
        AddHandler _saveExampleReportButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                       Await AddExampleReportFromEditor()
                                                   End Sub
        AddHandler _deleteExampleReportButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                         Await DeleteSelectedExampleReportAsync()
                                                     End Sub
        ' The import is wrapped by RunKnowledgeOperationAsync, which receives a status message and
        ' the import routine as a delegate. The same pair is passed from the ribbon item further
        ' down, so both entry points run the import identically.
        AddHandler _importExampleReportsButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                          Await RunKnowledgeOperationAsync("Importing VDM example reports...", AddressOf ImportVdmExampleReports)
                                                      End Sub
        ' Focus changes in the successful queries grid bind the selected query to its detail view.
        AddHandler _successfulQueriesView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedSuccessfulQuery()
        End Sub
        AddHandler _refreshSuccessfulQueriesButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                              Await RefreshSuccessfulQueriesAsync()
                                                          End Sub
        AddHandler _deleteSuccessfulQueryButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                           Await DeleteSelectedSuccessfulQueryAsync()
                                                       End Sub
        ' Promote is routed to PromoteSelectedSuccessfulQueryToExampleReport. The panel button and the
        ' ribbon item both use it.
        AddHandler _promoteSuccessfulQueryButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                            Await PromoteSelectedSuccessfulQueryToExampleReport()
                                                        End Sub
        ' One command flips the disabled state of the selected successful query, so enabling and
        ' disabling share a single button.
        AddHandler _toggleSuccessfulQueryDisabledButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                                   Await ToggleSelectedSuccessfulQueryDisabledAsync()
                                                               End Sub
        ' The repair lessons grid follows the same pattern: a focus change binds the lesson, and
        ' the buttons below refresh it, delete it or toggle its disabled state.
        AddHandler _repairLessonsView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedRepairLesson()
        End Sub
        AddHandler _refreshRepairLessonsButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                          Await RefreshRepairLessonsAsync()
                                                      End Sub
        AddHandler _deleteRepairLessonButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                        Await DeleteSelectedRepairLessonAsync()
                                                    End Sub
        AddHandler _toggleRepairLessonDisabledButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                                Await ToggleSelectedRepairLessonDisabledAsync()
                                                            End Sub
        ' The candidates view and the history view share one detail binder. This handler only
        ' rebinds when the history view is not the active page, so a focus change in the hidden
        ' grid cannot overwrite the details shown for the visible one.
        AddHandler _learningCandidatesView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            If Not IsLearningHistoryViewActive() Then
                BindSelectedLearningCandidate()
            End If
        End Sub
        ' This is the mirror of the check above: the history grid rebinds only while the history
        ' page is the active one.
        AddHandler _learningHistoryView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            If IsLearningHistoryViewActive() Then
                BindSelectedLearningCandidate()
            End If
        End Sub
        ' When the review page switches, the details are rebound straight away from the newly
        ' active view. Without this they would still show the row from the page that was just left
        ' until the focus moved.
        AddHandler _learningReviewViews.SelectedPageChanged,
            Sub(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs)
                BindSelectedLearningCandidate()
            End Sub
        AddHandler _refreshLearningCandidatesButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                               Await RefreshLearningCandidatesAsync()
                                                           End Sub
        ' Promote, dismiss and delete each act on the currently selected learning candidate and
        ' are awaited, so the UI thread stays free while they run.
        AddHandler _promoteLearningCandidateButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                              Await PromoteSelectedLearningCandidateAsync()
                                                          End Sub
        AddHandler _dismissLearningCandidateButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                              Await DismissSelectedLearningCandidateAsync()
                                                          End Sub
        AddHandler _deleteLearningCandidateButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                             Await DeleteSelectedLearningCandidateAsync()
                                                         End Sub
        ' Copying the fixture runs synchronously, with no await.
        AddHandler _copyLearningCandidateFixtureButton.Click, Sub(sender As Object, e As EventArgs)
            CopySelectedLearningCandidateFixture()
        End Sub
        ' The memories grid follows the grid, editor and button pattern used for join rules: a
        ' focus change binds, New clears, and Save, Delete and Refresh are awaited.
        AddHandler _memoriesView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedMemory()
        End Sub
        AddHandler _newMemoryButton.Click, Sub(sender As Object, e As EventArgs)
            ClearMemoryEditor()
        End Sub
        AddHandler _saveMemoryButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                Await SaveMemoryAsync()
                                            End Sub
        AddHandler _deleteMemoryButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                  Await DeleteMemoryAsync()
                                              End Sub
        AddHandler _refreshMemoriesButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                     Await RefreshMemoriesAsync()
                                                 End Sub
        ' Schema vocabulary uses the same pattern again, with its own grid, editor and four
        ' commands.
        AddHandler _schemaVocabularyView.FocusedRowChanged, Sub(sender As Object, e As FocusedRowChangedEventArgs)
            BindSelectedSchemaVocabulary()
        End Sub
        AddHandler _newSchemaVocabularyButton.Click, Sub(sender As Object, e As EventArgs)
            ClearSchemaVocabularyEditor()
        End Sub
        AddHandler _saveSchemaVocabularyButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                          Await SaveSchemaVocabularyAsync()
                                                      End Sub
        AddHandler _deleteSchemaVocabularyButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                            Await DeleteSchemaVocabularyAsync()
                                                        End Sub
        AddHandler _refreshSchemaVocabularyButton.Click, Async Sub(sender As Object, e As EventArgs)
                                                             Await RefreshSchemaVocabularyAsync()
                                                         End Sub
        ' Resetting limits runs synchronously from the ribbon; there is no panel button for it
        ' here.
        AddHandler _resetLimitsBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            ResetLimitsToDefaults()
        End Sub
        ' The quick-access save and the main ribbon save share SaveKnowledgeBarButton_ItemClick.
        ' The panel save button wired at the top uses SaveKnowledgeButton_Click instead, a
        ' separate handler.
        AddHandler _quickSaveKnowledgeBarButton.ItemClick, AddressOf SaveKnowledgeBarButton_ItemClick
        ' Both close items simply call Close, so any closing logic the form has runs the same way
        ' for either.
        AddHandler _quickCloseBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            Close()
        End Sub
        AddHandler _saveKnowledgeBarButton.ItemClick, AddressOf SaveKnowledgeBarButton_ItemClick
        AddHandler _closeBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            Close()
        End Sub
        ' The refresh routine receives UpdateGuidanceText as a delegate, so the guidance text can
        ' be redrawn as part of refreshing whichever section is current.
        AddHandler _refreshCurrentSectionBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                  Await RefreshCurrentSectionAsync(AddressOf UpdateGuidanceText)
                                                              End Sub
        ' Each navigation item selects a top-level page by its name. The selection then raises the
        ' SelectedPageChanged handler above, which updates the guidance and the ribbon.
        AddHandler _pipelineTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Pipeline Instructions")
        End Sub
        AddHandler _schemaTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Schema Discovery")
        End Sub
        AddHandler _schemaVocabularyTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Schema Vocabulary")
        End Sub
        AddHandler _exampleReportsTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Example Reports")
        End Sub
        AddHandler _successfulQueriesTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Successful Queries")
        End Sub
        AddHandler _repairLessonsTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Repair Lessons")
        End Sub
        AddHandler _learningReviewTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Learning Review")
        End Sub
        AddHandler _memoriesTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Memories")
        End Sub
        AddHandler _agentsTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Agents")
        End Sub
        AddHandler _healthTabBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            SelectKnowledgeTab("Health")
        End Sub
        ' From here on the ribbon items mirror the panel buttons, calling the same methods as
        ' their panel counterparts, so a change to one of those methods affects both entry points.
        AddHandler _newJoinRuleBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            ClearJoinRuleEditor()
        End Sub
        AddHandler _saveJoinRuleBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                         Await SaveJoinRuleAsync()
                                                     End Sub
        AddHandler _deleteJoinRuleBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                           Await DeleteSelectedJoinRuleAsync()
                                                       End Sub
        AddHandler _refreshJoinRulesBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                             Await RefreshDiscoveredJoinsAsync()
                                                         End Sub
        ' The schema refresh is only started and is not awaited; it runs in the background, and
        ' its progress is reported through the status timer and status item wired above.
        AddHandler _refreshSchemaBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            StartBackgroundSchemaCatalogRefresh()
        End Sub
        AddHandler _saveExampleReportBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                              Await AddExampleReportFromEditor()
                                                          End Sub
        AddHandler _deleteExampleReportBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                Await DeleteSelectedExampleReportAsync()
                                                            End Sub
        ' Uses the same status message and delegate as the panel import button.
        AddHandler _importExampleReportsBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                 Await RunKnowledgeOperationAsync("Importing VDM example reports...", AddressOf ImportVdmExampleReports)
                                                             End Sub
        AddHandler _refreshSuccessfulQueriesBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                     Await RefreshSuccessfulQueriesAsync()
                                                                 End Sub
        AddHandler _deleteSuccessfulQueryBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                  Await DeleteSelectedSuccessfulQueryAsync()
                                                              End Sub
        AddHandler _promoteSuccessfulQueryBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                   Await PromoteSelectedSuccessfulQueryToExampleReport()
                                                               End Sub
        AddHandler _toggleSuccessfulQueryDisabledBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                          Await ToggleSelectedSuccessfulQueryDisabledAsync()
                                                                      End Sub
        AddHandler _refreshRepairLessonsBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                 Await RefreshRepairLessonsAsync()
                                                             End Sub
        AddHandler _deleteRepairLessonBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                               Await DeleteSelectedRepairLessonAsync()
                                                           End Sub
        AddHandler _toggleRepairLessonDisabledBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                       Await ToggleSelectedRepairLessonDisabledAsync()
                                                                   End Sub
        AddHandler _refreshLearningCandidatesBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                      Await RefreshLearningCandidatesAsync()
                                                                  End Sub
        AddHandler _promoteLearningCandidateBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                     Await PromoteSelectedLearningCandidateAsync()
                                                                 End Sub
        AddHandler _dismissLearningCandidateBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                     Await DismissSelectedLearningCandidateAsync()
                                                                 End Sub
        AddHandler _deleteLearningCandidateBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                    Await DeleteSelectedLearningCandidateAsync()
                                                                End Sub
        AddHandler _copyLearningCandidateFixtureBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            CopySelectedLearningCandidateFixture()
        End Sub
        AddHandler _newMemoryBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            ClearMemoryEditor()
        End Sub
        AddHandler _saveMemoryBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                       Await SaveMemoryAsync()
                                                   End Sub
        AddHandler _deleteMemoryBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                         Await DeleteMemoryAsync()
                                                     End Sub
        AddHandler _refreshMemoriesBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                            Await RefreshMemoriesAsync()
                                                        End Sub
        AddHandler _newSchemaVocabularyBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            ClearSchemaVocabularyEditor()
        End Sub
        AddHandler _saveSchemaVocabularyBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                 Await SaveSchemaVocabularyAsync()
                                                             End Sub
        AddHandler _deleteSchemaVocabularyBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                   Await DeleteSchemaVocabularyAsync()
                                                               End Sub
        AddHandler _refreshSchemaVocabularyBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                    Await RefreshSchemaVocabularyAsync()
                                                                End Sub
        ' Reloading knowledge health runs synchronously, while the retrieval index rebuild is only
        ' started and is not awaited.
        AddHandler _refreshKnowledgeHealthBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            RefreshKnowledgeHealth()
        End Sub
        AddHandler _refreshKnowledgeRetrievalIndexBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            StartHealthRetrievalIndexRefresh()
        End Sub
        ' Revalidation of stale successful queries is awaited and is given False as its only
        ' argument.
        AddHandler _revalidateAllStaleKnowledgeBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                        Await RevalidateStaleSuccessfulQueriesAsync(False)
                                                                    End Sub
        ' Cancellation goes through the shared token source. The null-conditional makes the click
        ' do nothing when no source exists, for example when no revalidation has ever been
        ' started.
        AddHandler _cancelKnowledgeRevalidationBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            _knowledgeRevalidationCancellation?.Cancel()
        End Sub
        ' Quarantining invalid knowledge from this item calls the join rule quarantine routine.
        AddHandler _quarantineAllInvalidKnowledgeBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                          Await QuarantineInvalidJoinRulesAsync()
                                                                      End Sub
        ' Applies the action chosen for the selected health entry and awaits it, like the other
        ' health commands that change stored data.
        AddHandler _applySelectedKnowledgeHealthActionBarButton.ItemClick, Async Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
                                                                               Await ApplySelectedKnowledgeHealthActionAsync()
                                                                           End Sub
        ' Copying diagnostics runs synchronously and does not modify any stored knowledge.
        AddHandler _copyKnowledgeHealthDiagnosticsBarButton.ItemClick, Sub(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            CopyKnowledgeHealthDiagnostics()
        End Sub
        ' The grid context menus are set up last, once every handler above is attached.
        ConfigureKnowledgeGridContextMenus()
    End Sub

End Class
