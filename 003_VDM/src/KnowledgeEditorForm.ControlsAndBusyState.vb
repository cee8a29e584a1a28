' Keeps the knowledge editor's panel buttons and ribbon bar items enabled or disabled to match a
' shared busy counter and the current selections. It also runs a nested busy state with an
' overlay, a wait cursor and guidance text, and supplies factory and configuration helpers for
' grids, editors, labels, buttons and layout items. Every BeginKnowledgeBusyState call must be
' paired with an EndKnowledgeBusyState call: the counter decides when the overlay appears and
' disappears, and both calls refresh the controls through UpdateKnowledgeControls.
' ShowBusySafeMessage closes the overlay so that a message box shown mid-operation is visible.
Imports System.ComponentModel
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Utils

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Wraps the orchestrator's repair bootstrap text in the shared markdown preview layout under a
    ''' fixed agent title.
    ''' </summary>
    Private Function BuildPendingUnboundedIntentInstructionsPreview() As String
        Return BuildAgentMarkdownPreview("Pending Unbounded Intent Repair", ReportBuilderOpenAiOrchestrator.BuildPendingUnboundedIntentRepairBootstrap())
    End Function

    ''' <summary>
    ''' Joins the title heading, a blank line, a "## Stage Bootstrap" heading, another blank line
    ''' and the formatted bootstrap with CRLF. If the formatted bootstrap is empty, Trim strips the
    ''' trailing line breaks, so the text ends at "## Stage Bootstrap".
    ''' </summary>
    Private Shared Function BuildAgentMarkdownPreview(ByVal agentName As String, ByVal bootstrap As String) As String
        Return String.Join(vbCrLf,
                           $"# {agentName}",
                           "",
                           "## Stage Bootstrap",
                           "",
                           ReportBuilderOpenAiOrchestrator.FormatPromptMarkdown(bootstrap)).Trim()
    End Function

    ''' <summary>
    ''' Recomputes every button's Enabled flag from scratch, so it is safe to call after any change
    ''' to selection, dirty state or busy state. While busy, everything is disabled except the
    ''' revalidation cancel button. Buttons that act on a record also need a selection. Ribbon bar
    ''' items copy their panel twin's state, so each panel assignment must come before the bar line
    ''' that copies it.
    ''' </summary>
    Private Sub UpdateKnowledgeControls()
        ' The counter is kept by BeginKnowledgeBusyState and EndKnowledgeBusyState, so nested
        ' operations keep the form busy until the last one ends.
        Dim isBusy As Boolean = _busyOperationCount > 0
        Dim schemaRefreshRunning = IsSchemaRefreshRunning()
        ' Saving scalar settings is offered only when an edit has marked them dirty.
        _saveKnowledgeButton.Enabled = Not isBusy AndAlso _scalarDirty
        _newJoinRuleButton.Enabled = Not isBusy
        _saveJoinRuleButton.Enabled = Not isBusy
        _deleteJoinRuleButton.Enabled = Not isBusy AndAlso Me.GetSelectedJoinRule() IsNot Nothing
        _refreshJoinRulesButton.Enabled = Not isBusy
        _saveExampleReportButton.Enabled = Not isBusy
        _deleteExampleReportButton.Enabled = Not isBusy AndAlso Me.GetSelectedExampleReport() IsNot Nothing
        _importExampleReportsButton.Enabled = Not isBusy
        _deleteSuccessfulQueryButton.Enabled = Not isBusy AndAlso Me.GetSelectedSuccessfulQuery() IsNot Nothing
        _promoteSuccessfulQueryButton.Enabled = Not isBusy AndAlso Me.GetSelectedSuccessfulQuery() IsNot Nothing
        _toggleSuccessfulQueryDisabledButton.Enabled = Not isBusy AndAlso Me.GetSelectedSuccessfulQuery() IsNot Nothing
        _refreshSuccessfulQueriesButton.Enabled = Not isBusy
        _deleteRepairLessonButton.Enabled = Not isBusy AndAlso Me.GetSelectedRepairLesson() IsNot Nothing
        _toggleRepairLessonDisabledButton.Enabled = Not isBusy AndAlso Me.GetSelectedRepairLesson() IsNot Nothing
        _refreshRepairLessonsButton.Enabled = Not isBusy
        ' The candidate is read once and reused by the four candidate buttons below, so they all
        ' judge the same selection.
        Dim selectedLearningCandidate As KnowledgeLearningCandidate = Me.GetSelectedLearningCandidate()
        _refreshLearningCandidatesButton.Enabled = Not isBusy
        _promoteLearningCandidateButton.Enabled = Not isBusy AndAlso Me.CanPromoteLearningCandidate(selectedLearningCandidate)
        ' A candidate whose state is already "dismissed" cannot be dismissed again. The comparison
        ' ignores case, so "Dismissed" also counts.
        _dismissLearningCandidateButton.Enabled = Not isBusy AndAlso selectedLearningCandidate IsNot Nothing AndAlso Not String.Equals(selectedLearningCandidate.State, "dismissed", StringComparison.OrdinalIgnoreCase)
        _deleteLearningCandidateButton.Enabled = Not isBusy AndAlso selectedLearningCandidate IsNot Nothing
        ' Copying the fixture needs suggested fixture JSON that is not blank; whitespace-only JSON
        ' disables the button.
        _copyLearningCandidateFixtureButton.Enabled = Not isBusy AndAlso selectedLearningCandidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectedLearningCandidate.SuggestedFixtureJson)
        _newMemoryButton.Enabled = Not isBusy
        _saveMemoryButton.Enabled = Not isBusy
        _deleteMemoryButton.Enabled = Not isBusy AndAlso Me.GetSelectedMemory() IsNot Nothing
        _refreshMemoriesButton.Enabled = Not isBusy
        _newSchemaVocabularyButton.Enabled = Not isBusy
        _saveSchemaVocabularyButton.Enabled = Not isBusy
        _deleteSchemaVocabularyButton.Enabled = Not isBusy AndAlso Me.GetSelectedSchemaVocabulary() IsNot Nothing
        _refreshSchemaVocabularyButton.Enabled = Not isBusy
        ' The schema vocabulary ribbon items mirror the panel buttons set just above instead of
        ' repeating their conditions.
        _newSchemaVocabularyBarButton.Enabled = _newSchemaVocabularyButton.Enabled
        _saveSchemaVocabularyBarButton.Enabled = _saveSchemaVocabularyButton.Enabled
        _deleteSchemaVocabularyBarButton.Enabled = _deleteSchemaVocabularyButton.Enabled
        _refreshSchemaVocabularyBarButton.Enabled = _refreshSchemaVocabularyButton.Enabled
        _refreshKnowledgeHealthBarButton.Enabled = Not isBusy
        ' Rebuilding the retrieval index is blocked while a schema refresh runs, in addition to
        ' the busy check.
        _refreshKnowledgeRetrievalIndexBarButton.Enabled = Not isBusy AndAlso Not schemaRefreshRunning
        ' A revalidation counts as running exactly while its cancellation source field is set.
        Dim knowledgeRevalidationRunning = _knowledgeRevalidationCancellation IsNot Nothing
        Dim selectedKnowledgeHealthIssue As ReportBuilderKnowledgeHealthIssue = GetSelectedKnowledgeHealthIssue()
        ' The selected-issue action button is configured for the current issue before its Enabled
        ' flag is set further down.
        ConfigureSelectedKnowledgeHealthActionButton(selectedKnowledgeHealthIssue)
        ' Bulk revalidation needs a previous health report containing at least one issue whose
        ' ActionKind is "revalidate", compared without regard to case.
        _revalidateAllStaleKnowledgeBarButton.Enabled = Not isBusy AndAlso Not knowledgeRevalidationRunning AndAlso _lastKnowledgeHealthReport IsNot Nothing AndAlso _lastKnowledgeHealthReport.Issues.Any(Function(issue) String.Equals(issue.ActionKind, "revalidate", StringComparison.OrdinalIgnoreCase))
        ' Cancel ignores the busy counter so that a running revalidation can always be stopped.
        _cancelKnowledgeRevalidationBarButton.Enabled = knowledgeRevalidationRunning
        ' Bulk quarantine needs at least one issue that is not null, has CanApply set and has the
        ' ActionKind "quarantine".
        _quarantineAllInvalidKnowledgeBarButton.Enabled = Not isBusy AndAlso Not knowledgeRevalidationRunning AndAlso _lastKnowledgeHealthReport IsNot Nothing AndAlso _lastKnowledgeHealthReport.Issues.Any(Function(issue) issue IsNot Nothing AndAlso issue.CanApply AndAlso String.Equals(issue.ActionKind, "quarantine", StringComparison.OrdinalIgnoreCase))
        _applySelectedKnowledgeHealthActionBarButton.Enabled = Not isBusy AndAlso Not knowledgeRevalidationRunning AndAlso selectedKnowledgeHealthIssue IsNot Nothing
        _copyKnowledgeHealthDiagnosticsBarButton.Enabled = Not isBusy
        _quickSaveKnowledgeBarButton.Enabled = _saveKnowledgeButton.Enabled
        _quickCloseBarButton.Enabled = Not isBusy
        _saveKnowledgeBarButton.Enabled = _saveKnowledgeButton.Enabled
        _closeBarButton.Enabled = Not isBusy
        _newJoinRuleBarButton.Enabled = _newJoinRuleButton.Enabled
        _saveJoinRuleBarButton.Enabled = _saveJoinRuleButton.Enabled
        _deleteJoinRuleBarButton.Enabled = _deleteJoinRuleButton.Enabled
        _refreshJoinRulesBarButton.Enabled = _refreshJoinRulesButton.Enabled
        ' The caption is reset on every refresh.
        _refreshSchemaBarButton.Caption = "Refresh Schema"
        _refreshSchemaBarButton.Enabled = Not isBusy AndAlso Not schemaRefreshRunning
        _saveExampleReportBarButton.Enabled = _saveExampleReportButton.Enabled
        _deleteExampleReportBarButton.Enabled = _deleteExampleReportButton.Enabled
        _importExampleReportsBarButton.Enabled = _importExampleReportsButton.Enabled
        _refreshSuccessfulQueriesBarButton.Enabled = _refreshSuccessfulQueriesButton.Enabled
        _deleteSuccessfulQueryBarButton.Enabled = _deleteSuccessfulQueryButton.Enabled
        _promoteSuccessfulQueryBarButton.Enabled = _promoteSuccessfulQueryButton.Enabled
        _toggleSuccessfulQueryDisabledBarButton.Enabled = _toggleSuccessfulQueryDisabledButton.Enabled
        _refreshRepairLessonsBarButton.Enabled = _refreshRepairLessonsButton.Enabled
        _deleteRepairLessonBarButton.Enabled = _deleteRepairLessonButton.Enabled
        _toggleRepairLessonDisabledBarButton.Enabled = _toggleRepairLessonDisabledButton.Enabled
        _refreshLearningCandidatesBarButton.Enabled = _refreshLearningCandidatesButton.Enabled
        _promoteLearningCandidateBarButton.Enabled = _promoteLearningCandidateButton.Enabled
        _dismissLearningCandidateBarButton.Enabled = _dismissLearningCandidateButton.Enabled
        _deleteLearningCandidateBarButton.Enabled = _deleteLearningCandidateButton.Enabled
        _copyLearningCandidateFixtureBarButton.Enabled = _copyLearningCandidateFixtureButton.Enabled
        _newMemoryBarButton.Enabled = _newMemoryButton.Enabled
        _saveMemoryBarButton.Enabled = _saveMemoryButton.Enabled
        _deleteMemoryBarButton.Enabled = _deleteMemoryButton.Enabled
        _refreshMemoriesBarButton.Enabled = _refreshMemoriesButton.Enabled
        ' Both the caption and the availability of the generic refresh item depend on which
        ' section is currently shown.
        _refreshCurrentSectionBarButton.Caption = GetRefreshCurrentSectionCaption()
        _refreshCurrentSectionBarButton.Enabled = Not isBusy AndAlso CanRefreshCurrentSection()
        UpdateRibbonContext()
        UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' Errors go through the busy-safe path so that the overlay cannot cover the message box.
    ''' </summary>
    Private Sub ShowError(ByVal message As String)
        ShowBusySafeMessage(message)
    End Sub

    ''' <summary>
    ''' The counter makes the busy state re-entrant: only the transition from zero to one shows the
    ''' overlay and the wait cursor. Every call still replaces the guidance text and refreshes the
    ''' controls. For example, two nested calls leave the count at 2 with a single overlay.
    ''' </summary>
    Private Sub BeginKnowledgeBusyState(ByVal statusText As String)
        _busyOperationCount += 1
        If _busyOperationCount = 1 Then
            ' The handle is kept so that EndKnowledgeBusyState or ShowBusySafeMessage can close
            ' this exact overlay.
            _busyOverlayHandle = SplashScreenManager.ShowOverlayForm(Me)
            Me.UseWaitCursor = True
            Me.Cursor = Cursors.WaitCursor
        End If
        _guidanceLabel.Text = statusText
        UpdateKnowledgeControls()
    End Sub

    ''' <summary>
    ''' Closes the overlay and resets the cursor before the modal box so the user can see and click
    ''' it. Afterwards the wait cursor returns if an operation is still running, but the overlay
    ''' stays closed. Clearing the handle stops EndKnowledgeBusyState from closing it a second time.
    ''' </summary>
    Private Sub ShowBusySafeMessage(ByVal message As String)
        If _busyOverlayHandle IsNot Nothing Then
            SplashScreenManager.CloseOverlayForm(_busyOverlayHandle)
            _busyOverlayHandle = Nothing
        End If
        Me.UseWaitCursor = False
        Me.Cursor = Cursors.Default
        XtraMessageBox.Show(Me, message, "Knowledge")
        If _busyOperationCount > 0 Then
            Me.UseWaitCursor = True
            Me.Cursor = Cursors.WaitCursor
        End If
    End Sub

    ''' <summary>
    ''' The decrement is guarded, so an unmatched extra call leaves the count at zero instead of
    ''' making it negative. Only reaching zero tears down the overlay and cursor, restores the
    ''' normal guidance text and re-enables the controls. Going from 2 to 1 changes nothing visible.
    ''' </summary>
    Private Sub EndKnowledgeBusyState()
        If _busyOperationCount > 0 Then
            _busyOperationCount -= 1
        End If
        If _busyOperationCount = 0 Then
            If _busyOverlayHandle IsNot Nothing Then
                SplashScreenManager.CloseOverlayForm(_busyOverlayHandle)
                _busyOverlayHandle = Nothing
            End If
            Me.UseWaitCursor = False
            Me.Cursor = Cursors.Default
            UpdateGuidanceText()
            UpdateKnowledgeControls()
        End If
    End Sub

    ''' <summary>
    ''' Makes the view the grid's main view and registers it in the view collection. The grid is set
    ''' up for display only, with no editing, no focused-cell highlight and no group panel.
    ''' ColumnAutoWidth is off, so columns keep their own widths instead of being squeezed to fit
    ''' the grid.
    ''' </summary>
    Private Shared Sub ConfigureGrid(ByVal grid As GridControl, ByVal view As GridView)
        grid.Dock = DockStyle.Fill
        grid.MainView = view
        grid.ViewCollection.Add(view)
        view.GridControl = grid
        view.OptionsBehavior.Editable = False
        view.OptionsBehavior.ReadOnly = True
        view.OptionsSelection.EnableAppearanceFocusedCell = False
        view.OptionsView.ShowGroupPanel = False
        view.OptionsView.ColumnAutoWidth = False
    End Sub

    ''' <summary>
    ''' The prompt also shows for an empty string, not only for a null value.
    ''' </summary>
    Private Shared Sub ConfigureTextEdit(ByVal editor As TextEdit, ByVal nullPrompt As String)
        editor.Properties.NullValuePrompt = nullPrompt
        editor.Properties.NullValuePromptShowForEmptyValue = True
    End Sub

    ''' <summary>
    ''' Sets up an integer-only spinner limited to the given range. An increment below 1, such as 0
    ''' or -5, becomes 1, and the "n0" mask shows whole numbers. Unlike the shared helpers, this
    ''' method is an instance method because it wires an instance handler.
    ''' </summary>
    Private Sub ConfigureLimitSpinEdit(ByVal editor As SpinEdit, ByVal minimumValue As Integer, ByVal maximumValue As Integer, Optional ByVal increment As Integer = 1)
        editor.Properties.IsFloatValue = False
        editor.Properties.MinValue = minimumValue
        editor.Properties.MaxValue = maximumValue
        editor.Properties.Increment = Math.Max(1, increment)
        editor.Properties.Mask.EditMask = "n0"
        editor.Properties.NullValuePromptShowForEmptyValue = True
        ' Removing the handler before adding it means calling this method twice on the same editor
        ' still attaches a single handler, instead of firing the change handler twice per edit.
        RemoveHandler editor.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
        AddHandler editor.EditValueChanged, AddressOf ScalarEditor_EditValueChanged
    End Sub

    ''' <summary>
    ''' The Standard text style lets the user type free text as well as pick from the list.
    ''' </summary>
    Private Shared Sub ConfigureComboBoxEdit(ByVal editor As ComboBoxEdit, ByVal nullPrompt As String)
        editor.Properties.NullValuePrompt = nullPrompt
        editor.Properties.NullValuePromptShowForEmptyValue = True
        editor.Properties.TextEditStyle = TextEditStyles.Standard
    End Sub

    ''' <summary>
    ''' A vertical scrollbar is added only when none is set, so a memo that already uses both
    ''' scrollbars keeps that choice.
    ''' </summary>
    Private Shared Sub ConfigureExampleMemoField(ByVal editor As MemoEdit, ByVal nullPrompt As String)
        editor.Properties.NullValuePrompt = nullPrompt
        editor.Properties.NullValuePromptShowForEmptyValue = True
        If editor.Properties.ScrollBars = ScrollBars.None Then
            editor.Properties.ScrollBars = ScrollBars.Vertical
        End If
    End Sub

    Private Shared Function CreateBorderlessPanel() As PanelControl
        Return New PanelControl() With {.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder}
    End Function

    ''' <summary>
    ''' The label grows vertically to fit wrapped text. UpdateHeaderLayout later sets its height
    ''' explicitly.
    ''' </summary>
    Private Shared Function CreateHeaderTitleLabel() As LabelControl
        Dim label As New LabelControl() With {.AutoSizeMode = LabelAutoSizeMode.Vertical}
        label.Appearance.Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        label.Padding = New Padding(0, 0, 0, 2)
        Return label
    End Function

    Private Shared Function CreateSectionLabel(ByVal text As String) As LabelControl
        Return New LabelControl() With {
            .Text = text,
            .Dock = DockStyle.Left,
            .Padding = New Padding(0, 8, 12, 0)
        }
    End Function

    Private Shared Function CreateGuidanceLabel() As LabelControl
        Return New LabelControl() With {
            .AutoSizeMode = LabelAutoSizeMode.Vertical,
            .Padding = New Padding(0, 0, 0, 10)
        }
    End Function

    ''' <summary>
    ''' With wrapping off and GrowAndShrink sizing, the strip stays a single row or column and sizes
    ''' itself to its buttons.
    ''' </summary>
    Private Shared Function CreateButtonStrip(ByVal direction As FlowDirection) As FlowLayoutPanel
        Return New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = direction,
            .WrapContents = False,
            .Padding = Padding.Empty,
            .Margin = Padding.Empty
        }
    End Function

    ''' <summary>
    ''' The fixed 160x34 size is a starting point; ApplyButtonSizing later resizes the width of the
    ''' form's buttons.
    ''' </summary>
    Private Shared Function CreateButton(ByVal caption As String) As SimpleButton
        Return New SimpleButton() With {
            .Text = caption,
            .AutoSize = False,
            .Size = New Size(160, 34)
        }
    End Function

    Private Shared Function CreateMemoEdit() As MemoEdit
        Return New MemoEdit()
    End Function

    ''' <summary>
    ''' Code editing uses no word wrap, horizontal and vertical scrollbars and a monospaced font, so
    ''' long lines stay intact.
    ''' </summary>
    Private Shared Function CreateCodeMemoEdit() As MemoEdit
        Dim editor As MemoEdit = CreateMemoEdit()
        editor.Properties.WordWrap = False
        editor.Properties.ScrollBars = ScrollBars.Both
        editor.Properties.Appearance.Font = New Font("Consolas", 10.0!)
        Return editor
    End Function

    ''' <summary>
    ''' A read-only, word-wrapped memo for showing prompt markdown such as the agent previews built
    ''' above.
    ''' </summary>
    Private Shared Function CreatePromptPreviewMemoEdit() As MemoEdit
        Dim editor As MemoEdit = CreateMemoEdit()
        editor.Properties.ReadOnly = True
        editor.Properties.WordWrap = True
        editor.Properties.ScrollBars = ScrollBars.Vertical
        editor.Properties.AcceptsReturn = True
        editor.Properties.Appearance.Font = New Font("Segoe UI", 10.0!)
        Return editor
    End Function

    Private Shared Function CreateEditorLabel(ByVal text As String) As LabelControl
        Return New LabelControl() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0, 0, 0, 6)
        }
    End Function

    ''' <summary>
    ''' Puts the caption on the left in a fixed 110-pixel column whose text wraps. A MaxSize width
    ''' of 0 leaves the width unlimited, so items stretch horizontally while their height is fixed.
    ''' Controls that match neither branch keep the default layout constraints.
    ''' </summary>
    Private Shared Sub AddLabeledItem(ByVal root As LayoutControlGroup, ByVal control As Control, ByVal caption As String, Optional ByVal memoHeightOverride As Integer = 0)
        Dim item As LayoutControlItem = root.AddItem(caption, control)
        item.TextVisible = True
        item.TextLocation = Locations.Left
        item.TextToControlDistance = 8
        item.TextSize = New Size(110, 13)
        item.Padding = New DevExpress.XtraLayout.Utils.Padding(0, 0, 2, 2)
        item.AppearanceItemCaption.Options.UseTextOptions = True
        item.AppearanceItemCaption.TextOptions.WordWrap = WordWrap.Wrap
        ' This check must come first: MemoEdit derives from TextEdit and would otherwise match the
        ' single-line branch and get the 30-pixel height.
        If TypeOf control Is MemoEdit Then
            Dim memo As MemoEdit = DirectCast(control, MemoEdit)
            ' A positive override wins; otherwise a wrapping memo gets 84 pixels and a
            ' non-wrapping memo gets 120. For example, a code memo (WordWrap off) gets 120 and a
            ' prompt preview memo gets 84.
            Dim controlHeight As Integer = If(memoHeightOverride > 0, memoHeightOverride, If(memo.Properties.WordWrap, 84, 120))
            item.SizeConstraintsType = SizeConstraintsType.Custom
            item.MinSize = New Size(260, controlHeight)
            item.MaxSize = New Size(0, controlHeight)
            Return
        End If
        If TypeOf control Is TextEdit OrElse TypeOf control Is ComboBoxEdit OrElse TypeOf control Is CheckEdit OrElse TypeOf control Is FlowLayoutPanel Then
            item.SizeConstraintsType = SizeConstraintsType.Custom
            item.MinSize = New Size(220, 30)
            item.MaxSize = New Size(0, 30)
        End If
    End Sub

    ''' <summary>
    ''' Min and max sizes are both 300x30, so the limit row never stretches. The caption column is
    ''' wider than in AddLabeledItem (125 pixels).
    ''' </summary>
    Private Shared Sub AddCompactLimitItem(ByVal root As LayoutControlGroup, ByVal control As Control, ByVal caption As String)
        Dim item As LayoutControlItem = root.AddItem(caption, control)
        item.TextVisible = True
        item.TextLocation = Locations.Left
        item.TextToControlDistance = 8
        item.TextSize = New Size(125, 13)
        item.Padding = New DevExpress.XtraLayout.Utils.Padding(0, 0, 2, 2)
        item.AppearanceItemCaption.Options.UseTextOptions = True
        item.AppearanceItemCaption.TextOptions.WordWrap = WordWrap.Wrap
        item.SizeConstraintsType = SizeConstraintsType.Custom
        item.MinSize = New Size(300, 30)
        item.MaxSize = New Size(300, 30)
    End Sub

    Private Shared Sub SetReadOnly(ByVal ParamArray editors() As TextEdit)
        For Each editor As TextEdit In editors
            editor.Properties.ReadOnly = True
        Next
    End Sub

    ''' <summary>
    ''' These widths are minimums only: SetButtonWidth widens a button further when its caption
    ''' needs more space.
    ''' </summary>
    Private Sub ApplyButtonSizing()
        SetButtonWidth(_saveKnowledgeButton, 150)
        SetButtonWidth(_newJoinRuleButton, 120)
        SetButtonWidth(_saveJoinRuleButton, 120)
        SetButtonWidth(_deleteJoinRuleButton, 125)
        SetButtonWidth(_refreshJoinRulesButton, 185)
        SetButtonWidth(_saveExampleReportButton, 120)
        SetButtonWidth(_deleteExampleReportButton, 125)
        SetButtonWidth(_importExampleReportsButton, 165)
        SetButtonWidth(_refreshSuccessfulQueriesButton, 150)
        SetButtonWidth(_deleteSuccessfulQueryButton, 125)
        SetButtonWidth(_promoteSuccessfulQueryButton, 165)
        SetButtonWidth(_toggleSuccessfulQueryDisabledButton, 135)
        SetButtonWidth(_refreshRepairLessonsButton, 150)
        SetButtonWidth(_deleteRepairLessonButton, 125)
        SetButtonWidth(_toggleRepairLessonDisabledButton, 135)
        SetButtonWidth(_refreshLearningCandidatesButton, 165)
        SetButtonWidth(_promoteLearningCandidateButton, 160)
        SetButtonWidth(_dismissLearningCandidateButton, 155)
        SetButtonWidth(_deleteLearningCandidateButton, 150)
        SetButtonWidth(_copyLearningCandidateFixtureButton, 150)
        SetButtonWidth(_newMemoryButton, 130)
        SetButtonWidth(_saveMemoryButton, 130)
        SetButtonWidth(_deleteMemoryButton, 135)
        SetButtonWidth(_refreshMemoriesButton, 150)
        SetButtonWidth(_newSchemaVocabularyButton, 120)
        SetButtonWidth(_saveSchemaVocabularyButton, 120)
        SetButtonWidth(_deleteSchemaVocabularyButton, 125)
        SetButtonWidth(_refreshSchemaVocabularyButton, 135)
    End Sub

    ''' <summary>
    ''' Sets the width to the larger of the minimum and the measured caption width plus 28 pixels of
    ''' padding. For example, a caption measuring 140 pixels with a minimum of 120 gives 168. Null
    ''' buttons are skipped.
    ''' </summary>
    Private Shared Sub SetButtonWidth(ByVal button As SimpleButton, ByVal minimumWidth As Integer)
        If button Is Nothing Then
            Return
        End If
        button.Width = Math.Max(minimumWidth, TextRenderer.MeasureText(button.Text, button.Font).Width + 28)
    End Sub

    ''' <summary>
    ''' Recomputes the header height from the wrapped heights of the section title and the guidance
    ''' label, so longer guidance text grows the header. The header never drops below
    ''' HeaderMinimumHeight.
    ''' </summary>
    Private Sub UpdateHeaderLayout()
        If _headerPanel Is Nothing OrElse _headerPanel.IsDisposed Then
            Return
        End If
        ' The content width minus its horizontal padding is used, with a floor of 300. For
        ' example, a 250-pixel client width with 20 pixels of padding is still measured at 300.
        Dim availableWidth As Integer = Math.Max(300, _contentPanel.ClientSize.Width - _contentPanel.Padding.Horizontal)
        SetLabelPreferredHeight(_sectionHeaderLabel, availableWidth)
        SetLabelPreferredHeight(_guidanceLabel, availableWidth)
        Dim preferredHeight As Integer = _sectionHeaderLabel.Height + _guidanceLabel.Height + _headerPanel.Padding.Vertical
        _headerPanel.Height = Math.Max(HeaderMinimumHeight, preferredHeight)
    End Sub

    ''' <summary>
    ''' Measures the text with word breaks at the given width and an unbounded height, so the result
    ''' is the full wrapped height. NoPrefix keeps '&amp;' literal during measurement.
    ''' </summary>
    Private Shared Sub SetLabelPreferredHeight(ByVal label As LabelControl, ByVal availableWidth As Integer)
        If label Is Nothing OrElse label.IsDisposed Then
            Return
        End If
        ' Uses the appearance font when one is set and falls back to the control font otherwise.
        Dim labelFont As Font = If(label.Appearance.Font, label.Font)
        ' Appending a space makes empty or null text still measure as one line instead of a zero
        ' size. The measuring width never falls below 50.
        Dim textSize As Size = TextRenderer.MeasureText((If(label.Text, "")) & " ", labelFont, New Size(Math.Max(50, availableWidth), Integer.MaxValue), TextFormatFlags.Top Or TextFormatFlags.Left Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        ' The height is at least one font line plus padding plus 2 pixels, even when the measured
        ' text is shorter.
        label.Height = Math.Max(labelFont.Height + label.Padding.Vertical + 2, textSize.Height + label.Padding.Vertical)
    End Sub

    ''' <summary>
    ''' A null, empty or whitespace-only connection name gives the bare "Connection" header.
    ''' </summary>
    Private Function BuildConnectionHeaderText() As String
        If String.IsNullOrWhiteSpace(_connectionName) Then
            Return "Connection"
        End If
        Return $"Connection: {_connectionName}"
    End Function

End Class
