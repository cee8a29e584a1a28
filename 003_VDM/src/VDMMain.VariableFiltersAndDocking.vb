' Keeps the variable filter library tree and its storage in step, moves filters between that
' library and the current view, and builds the docking panels for the tables-and-fields browser
' and the Bridgit chat. Saving walks the tree's category nodes into a case-insensitive dictionary
' keyed by category path, and the default category is always added. Copying uses the filter name,
' trimmed and compared ignoring case, to find a match, and asks before it replaces one. The
' Bridgit panel shares the dock manager that the tables-and-fields setup creates, so that setup
' must run first. Option Compare Text makes every = and <> string test in this file ignore case.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.TextEdit
Imports DevExpress.XtraGrid.Views.Tile
Imports DevExpress.XtraRichEdit.MailMerge
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Docking

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Rebuilds the whole stored library from the tree rather than patching it, so categories and
    ''' filters removed from the tree drop out of storage. Categories come out in depth-first tree
    ''' order, with each parent before its children.
    ''' </summary>
    Private Sub SaveVariableFilterLibraryTreeFilters()
        Dim storageByCategory As New Dictionary(Of String, List(Of VDMVariableFilter))(StringComparer.OrdinalIgnoreCase)
        Dim categories As New List(Of String)()

        For Each rootNode As TreeListNode In variableFilterLibraryTree.Nodes
            CollectVariableFilterLibraryTreeStorage(rootNode, categories, storageByCategory)
        Next

        ' The default category must always be in the stored list, so it goes to the front when the
        ' tree lacks it: categories A and B become [default, A, B].
        If Not categories.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            categories.Insert(0, ParameterLibraryDefaultCategoryName)
        End If

        Dim document As New VariableFilterLibraryStorageDocument() With {
            .Categories = categories,
            .Filters = storageByCategory
        }
        SaveVariableFilterLibraryDocument(document)
    End Sub

    ''' <summary>
    ''' Recurses through category nodes only. Each category path is registered even when it holds no
    ''' filters, so empty categories survive a save. Filter children are appended in tree order,
    ''' taken from their Tag, which must be a VDMVariableFilter whenever
    ''' IsVariableFilterLibraryFilterNode says the node is a filter.
    ''' </summary>
    Private Sub CollectVariableFilterLibraryTreeStorage(categoryNode As TreeListNode,
                                                       categories As List(Of String),
                                                       libraryFilters As Dictionary(Of String, List(Of VDMVariableFilter)))
        If categoryNode Is Nothing OrElse IsVariableFilterLibraryFilterNode(categoryNode) Then
            Return
        End If

        Dim categoryPath As String = BuildVariableFilterLibraryCategoryPath(categoryNode)
        ' A node whose path is empty is skipped together with its whole subtree, because the
        ' method returns before reaching its children.
        If categoryPath = "" Then Return

        If Not categories.Any(Function(category) category.Equals(categoryPath, StringComparison.OrdinalIgnoreCase)) Then
            categories.Add(categoryPath)
        End If

        ' The dictionary ignores case, so two categories whose paths differ only in case share one
        ' filter list.
        If Not libraryFilters.ContainsKey(categoryPath) Then
            libraryFilters(categoryPath) = New List(Of VDMVariableFilter)()
        End If

        For Each childNode As TreeListNode In categoryNode.Nodes
            If IsVariableFilterLibraryFilterNode(childNode) Then
                libraryFilters(categoryPath).Add(CType(childNode.Tag, VDMVariableFilter))
            Else
                CollectVariableFilterLibraryTreeStorage(childNode, categories, libraryFilters)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs only while a library filter is being edited. It refreshes the node caption from the
    ''' filter's current Name and then saves the entire tree. A blank name shows as "Variable
    ''' Filter" in the tree, but the filter's Name itself is left unchanged.
    ''' </summary>
    Private Sub PersistSelectedVariableFilterLibraryFilter()
        If Not IsEditingVariableFilterLibraryFilter() Then Return

        Dim filterName As String = If(CType(selectedVariableFilterLibraryNode.Tag, VDMVariableFilter).Name, "").Trim()
        If filterName = "" Then filterName = "Variable Filter"
        selectedVariableFilterLibraryNode.SetValue(variableFilterLibraryColumn, filterName)
        SaveVariableFilterLibraryTreeFilters()
    End Sub

    ''' <summary>
    ''' Copies the focused library filter into the current view. The object placed in the view is
    ''' the one returned by CloneVariableFilter, not the tree node's Tag. Any exception ends the
    ''' method without a message.
    ''' </summary>
    Private Sub ApplySelectedLibraryVariableFilterToCurrentView()
        Try
            If Not IsVariableFilterLibraryFilterNode(variableFilterLibraryTree.FocusedNode) Then Return

            If GlobalVars.RunInfo Is Nothing Then Return
            Dim currentView As ViewInfo = GlobalVars.RunInfo.View
            ' When RunInfo has no View set, the view comes from ReturnView instead.
            If currentView Is Nothing Then currentView = GlobalVars.RunInfo.ReturnView()
            If currentView Is Nothing Then Return

            Dim libraryFilter As VDMVariableFilter = CType(variableFilterLibraryTree.FocusedNode.Tag, VDMVariableFilter)
            Dim appliedFilter As VDMVariableFilter = CloneVariableFilter(libraryFilter)
            Dim filterName As String = If(appliedFilter?.Name, "").Trim()
            ' A filter with no name cannot be matched or listed, so nothing is applied.
            If filterName = "" Then Return

            If currentView.VariableFilters Is Nothing Then currentView.VariableFilters = New List(Of VDMVariableFilter)()
            ' Match on the trimmed name, ignoring case, and take the first hit: a view filter
            ' named " Totals " matches a library filter named "totals".
            Dim existingIndex As Integer = currentView.VariableFilters.FindIndex(Function(filter) filter IsNot Nothing AndAlso If(filter.Name, "").Trim().Equals(filterName, StringComparison.OrdinalIgnoreCase))

            If existingIndex >= 0 Then
                If XtraMessageBox.Show($"Update the current view variable filter '{filterName}' from the library?", "Variable Filter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Return
                End If
                currentView.VariableFilters(existingIndex) = appliedFilter
                ' lstVariableFilters is kept in the same order as VariableFilters. The bound check
                ' stops a replace when the list is shorter than the filter collection.
                If existingIndex < lstVariableFilters.Items.Count Then lstVariableFilters.Items(existingIndex) = filterName
            Else
                currentView.VariableFilters.Add(appliedFilter)
                lstVariableFilters.Items.Add(filterName)
            End If

            ' Clearing the library node and pointing the list, GlobalVars and the property grid at
            ' the applied filter moves editing over to the view's filter.
            selectedVariableFilterLibraryNode = Nothing
            lstVariableFilters.SelectedItem = filterName
            GlobalVars.SelectedVariableFilter = appliedFilter
            SelectedVariableFilterName = filterName
            PropertyGridVariableFilters.SelectedObject = appliedFilter
            GlobalVars.ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the view filter behind the list selection by its trimmed name, ignoring case. Unlike
    ''' the apply path, it reads only RunInfo.View with no ReturnView fallback. The selected text is
    ''' not trimmed, so an item carrying extra spaces finds nothing.
    ''' </summary>
    Private Function GetSelectedViewVariableFilter() As VDMVariableFilter
        If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing OrElse GlobalVars.RunInfo.View.VariableFilters Is Nothing Then
            Return Nothing
        End If

        If lstVariableFilters Is Nothing OrElse lstVariableFilters.SelectedItem Is Nothing Then
            Return Nothing
        End If

        Dim selectedName As String = Convert.ToString(lstVariableFilters.SelectedItem)
        For Each f As VDMVariableFilter In GlobalVars.RunInfo.View.VariableFilters
            If f Is Nothing Then Continue For
            Dim nm As String = If(f.Name, "").Trim()
            If String.Equals(nm, selectedName, StringComparison.OrdinalIgnoreCase) Then
                Return f
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the selected view filter into a category the user picks. The stored dictionary is read
    ''' fresh from storage, not from the tree, and the tree is reloaded from storage at the end.
    ''' </summary>
    Private Sub AddSelectedViewVariableFilterToVariableFilterLibrary()
        Try
            Dim selectedViewFilter = GetSelectedViewVariableFilter()
            If selectedViewFilter Is Nothing Then Return

            Dim filterName As String = If(selectedViewFilter.Name, "").Trim()
            ' This fallback name appears only in the prompt. The name that is actually saved is
            ' checked on the clone below, so a blank-named filter is dropped after the user has
            ' already chosen a category.
            If filterName = "" Then filterName = "Variable Filter"

            Dim categoryPath As String = PromptForVariableFilterLibrarySaveCategory(filterName)
            ' An empty result means the dialog was cancelled or closed.
            If String.IsNullOrWhiteSpace(categoryPath) Then Return

            Dim storedFiltersByCategory As Dictionary(Of String, List(Of VDMVariableFilter)) = ReadVariableFilterLibraryFilters()
            If Not storedFiltersByCategory.ContainsKey(categoryPath) Then storedFiltersByCategory(categoryPath) = New List(Of VDMVariableFilter)()

            Dim clonedFilter = CloneVariableFilter(selectedViewFilter)
            Dim filterNameToSave As String = If(clonedFilter.Name, "").Trim()
            If filterNameToSave = "" Then Return

            ' A filter with the same name, ignoring case, in the chosen category is replaced in
            ' place only if the user agrees. Declining leaves storage untouched.
            Dim existingIndex As Integer = storedFiltersByCategory(categoryPath).FindIndex(Function(filter) filter IsNot Nothing AndAlso If(filter.Name, "").Trim().Equals(filterNameToSave, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                If XtraMessageBox.Show($"A variable filter named '{filterNameToSave}' already exists in the '{categoryPath}' category. Replace it?", "Variable Filter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Return
                End If
                storedFiltersByCategory(categoryPath)(existingIndex) = clonedFilter
            Else
                storedFiltersByCategory(categoryPath).Add(clonedFilter)
            End If

            ' Order matters: store the filters, make sure the category is recorded, and only then
            ' reload the tree so it shows both.
            SaveVariableFilterLibraryFilters(storedFiltersByCategory)
            EnsureVariableFilterLibraryCategorySaved(categoryPath)
            RefreshVariableFilterLibraryFromStorage()
        Catch ex As Exception
            ' Unlike the apply path, save failures are reported to the user.
            XtraMessageBox.Show($"The variable filter could not be saved to the library: {ex.Message}", "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal dialog for choosing the category. It returns the chosen path normalised, or ""
    ''' when the dialog ends with anything other than OK.
    ''' </summary>
    Private Function PromptForVariableFilterLibrarySaveCategory(filterName As String) As String
        Dim categories As List(Of String) = GetVariableFilterLibraryCategoryPaths()
        Dim currentCategory As String = GetDefaultVariableFilterLibrarySaveCategory()

        ' The suggested category is added before normalising so it can be preselected even when it
        ' is not stored yet.
        If Not categories.Any(Function(category) String.Equals(category, currentCategory, StringComparison.OrdinalIgnoreCase)) Then
            categories.Add(currentCategory)
        End If

        ' Normalise, drop blanks, remove duplicates ignoring case, then put the default category
        ' first and the rest alphabetically: ["b", default, "a", "A"] becomes [default, "a", "b"].
        categories = categories.
            Select(Function(category) NormalizeParameterLibraryCategoryPath(category)).
            Where(Function(category) category <> "").
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(category) If(String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase), 0, 1)).
            ThenBy(Function(category) category).
            ToList()

        Using choiceForm As New XtraForm()
            choiceForm.Text = "Save to Library"
            choiceForm.StartPosition = FormStartPosition.CenterParent
            choiceForm.FormBorderStyle = FormBorderStyle.FixedDialog
            choiceForm.MinimizeBox = False
            choiceForm.MaximizeBox = False
            choiceForm.ShowInTaskbar = False
            choiceForm.ClientSize = New Size(360, 134)

            Dim messageLabel As New DevExpress.XtraEditors.LabelControl() With {
                .Text = $"Variable Filter: {filterName}",
                .AutoSizeMode = LabelAutoSizeMode.None,
                .Location = New Point(12, 14),
                .Size = New Size(336, 20)
            }

            Dim categoryLabel As New DevExpress.XtraEditors.LabelControl() With {
                .Text = "Category",
                .Location = New Point(12, 48)
            }

            Dim categoryDropdown As New DevExpress.XtraEditors.ComboBoxEdit() With {
                .Location = New Point(80, 44),
                .Size = New Size(268, 22)
            }
            ' Disabling the text editor limits the choice to the listed categories.
            categoryDropdown.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

            For Each category In categories
                categoryDropdown.Properties.Items.Add(category)
            Next

            ' The list is normalised but currentCategory is not. If normalising changed its text,
            ' no entry matches and the default category is preselected instead.
            Dim selectedCategory As String = categories.FirstOrDefault(Function(category) category.Equals(currentCategory, StringComparison.OrdinalIgnoreCase))
            If String.IsNullOrWhiteSpace(selectedCategory) Then selectedCategory = ParameterLibraryDefaultCategoryName
            categoryDropdown.EditValue = selectedCategory

            Dim saveButton As New DevExpress.XtraEditors.SimpleButton() With {
                .Text = "Save",
                .DialogResult = DialogResult.OK,
                .Location = New Point(192, 92),
                .Size = New Size(75, 26)
            }

            Dim cancelButton As New DevExpress.XtraEditors.SimpleButton() With {
                .Text = "Cancel",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(273, 92),
                .Size = New Size(75, 26)
            }

            choiceForm.Controls.Add(messageLabel)
            choiceForm.Controls.Add(categoryLabel)
            choiceForm.Controls.Add(categoryDropdown)
            choiceForm.Controls.Add(saveButton)
            choiceForm.Controls.Add(cancelButton)
            ' Enter triggers Save and Escape triggers Cancel through the buttons' DialogResult
            ' values.
            choiceForm.AcceptButton = saveButton
            choiceForm.CancelButton = cancelButton

            If choiceForm.ShowDialog(Me) <> DialogResult.OK Then
                Return ""
            End If

            Return NormalizeParameterLibraryCategoryPath(Convert.ToString(categoryDropdown.EditValue))
        End Using
    End Function

    ''' <summary>
    ''' Merges the stored category list with every key of the stored filter dictionary, so a
    ''' category that has filters but is missing from the list still appears. The default category
    ''' is put first when absent, and the caller goes on to change the returned list.
    ''' </summary>
    Private Function GetVariableFilterLibraryCategoryPaths() As List(Of String)
        Dim categoryNames As List(Of String) = ReadVariableFilterLibraryCategories()
        Dim allFiltersByCategory As Dictionary(Of String, List(Of VDMVariableFilter)) = ReadVariableFilterLibraryFilters()

        For Each categoryName As String In allFiltersByCategory.Keys
            If Not categoryNames.Any(Function(category) category.Equals(categoryName, StringComparison.OrdinalIgnoreCase)) Then
                categoryNames.Add(categoryName)
            End If
        Next

        If Not categoryNames.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            categoryNames.Insert(0, ParameterLibraryDefaultCategoryName)
        End If

        Return categoryNames
    End Function

    ''' <summary>
    ''' Suggests the category of the focused tree node. If the tree is missing or disposed, no node
    ''' is focused, or the node gives no category name, the default category is returned.
    ''' </summary>
    Private Function GetDefaultVariableFilterLibrarySaveCategory() As String
        Dim currentNode As TreeListNode = If(variableFilterLibraryTree Is Nothing OrElse variableFilterLibraryTree.IsDisposed, Nothing, variableFilterLibraryTree.FocusedNode)
        If currentNode IsNot Nothing Then
            Dim currentCategory As String = GetVariableFilterLibraryCategoryNameForNode(currentNode)
            If Not String.IsNullOrWhiteSpace(currentCategory) Then Return currentCategory
        End If

        Return ParameterLibraryDefaultCategoryName
    End Function

    ''' <summary>
    ''' Moves the tables-and-fields browser into a dock panel on the left. It runs once, since the
    ''' panel field is the guard, and does nothing at design time or when any of the required panels
    ''' is missing.
    ''' </summary>
    Private Sub SetupTablesFieldsDocking()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return
        If tablesFieldsDockPanel IsNot Nothing Then Return
        If PanelControl2 Is Nothing OrElse PanelControl7 Is Nothing OrElse PanelControl9 Is Nothing OrElse tvFiles Is Nothing Then
            Return
        End If

        tablesFieldsDockHost = New UserControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Name = "tablesFieldsDockHost"
        }

        tablesFieldsContentHost = New UserControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Name = "tablesFieldsContentHost"
        }
        tablesFieldsContentHost.SuspendLayout()

        PanelControl9.Dock = System.Windows.Forms.DockStyle.Fill
        PanelControl7.Dock = System.Windows.Forms.DockStyle.Top
        ' Windows Forms docks the last-added child first, so PanelControl7 takes the top strip and
        ' PanelControl9 fills what is left.
        tablesFieldsContentHost.Controls.Add(PanelControl9)
        tablesFieldsContentHost.Controls.Add(PanelControl7)
        tablesFieldsContentHost.ResumeLayout(False)
        tablesFieldsContentHost.PerformLayout()

        tablesFieldsDockHost.Controls.Add(tablesFieldsContentHost)

        PanelControl2.Controls.Add(tablesFieldsDockHost)
        ' Index 0 is the front of the z-order, so the dock host is docked after its siblings and
        ' fills the space they leave.
        PanelControl2.Controls.SetChildIndex(tablesFieldsDockHost, 0)

        tablesFieldsBrowserHost = New PanelControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Name = "tablesFieldsBrowserHost"
        }
        tablesFieldsBrowserHost.SuspendLayout()
        ' These three browser controls are moved out of their old parent into the panel that the
        ' dock panel hosts.
        tablesFieldsBrowserHost.Controls.Add(gridFormulas)
        tablesFieldsBrowserHost.Controls.Add(TLMDXFields)
        tablesFieldsBrowserHost.Controls.Add(tvFiles)
        tablesFieldsBrowserHost.ResumeLayout(False)

        tablesFieldsDockManager = New DockManager(components)
        ' Pointing the manager at the host UserControl keeps docking inside that area rather than
        ' across the whole ribbon form.
        tablesFieldsDockManager.Form = tablesFieldsDockHost
        tablesFieldsDockManager.MenuManager = RibbonControl
        ' An auto-hidden panel slides out on click and hides again as soon as it loses activation.
        tablesFieldsDockManager.AutoHiddenPanelShowMode = DevExpress.XtraBars.Docking.AutoHiddenPanelShowMode.MouseClick
        tablesFieldsDockManager.DockingOptions.HidePanelsImmediately = DevExpress.XtraBars.Docking.Helpers.HidePanelsImmediatelyMode.OnDeactivate
        tablesFieldsDockPanel = tablesFieldsDockManager.AddPanel(tablesFieldsBrowserHost, DevExpress.XtraBars.Docking.DockingStyle.Left, "Tables and Fields")
        tablesFieldsDockPanel.Name = "tablesFieldsDockPanel"
        Dim defaultDockWidth As Integer = 450
        tablesFieldsDockPanel.Options.ShowAutoHideButton = True
        tablesFieldsDockPanel.Options.ShowCloseButton = False
        tablesFieldsDockPanel.Options.AllowFloating = True
        tablesFieldsDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
        tablesFieldsDockPanel.Width = defaultDockWidth
        ' OriginalSize is given the same 450 width so the panel's stored size matches its starting
        ' width.
        tablesFieldsDockPanel.OriginalSize = New Size(defaultDockWidth, tablesFieldsDockPanel.OriginalSize.Height)
        AddHandler tablesFieldsDockPanel.SizeChanged, AddressOf TablesFieldsDockPanelLayoutChanged
        AddHandler tablesFieldsDockPanel.VisibleChanged, AddressOf TablesFieldsDockPanelLayoutChanged
        UpdateTablesFieldsHeaderLayout()

        ' With the browser moved into the dock panel, the split container shows only its second
        ' panel.
        splitContainerTablesFields.PanelVisibility = DevExpress.XtraEditors.SplitPanelVisibility.Panel2
    End Sub

    ''' <summary>
    ''' Adds the Bridgit panel on the right of the same dock manager, creating that manager first
    ''' when needed. If setup still fails, for example because a required panel is missing, nothing
    ''' is added. The panel starts hidden at 520 wide.
    ''' </summary>
    Private Sub SetupBridgitDocking()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return
        If bridgitDockPanel IsNot Nothing Then Return
        If tablesFieldsDockManager Is Nothing Then
            SetupTablesFieldsDocking()
        End If
        If tablesFieldsDockManager Is Nothing Then Return

        bridgitDockContentHost = New PanelControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Name = "bridgitDockContentHost"
        }

        bridgitDockPanel = tablesFieldsDockManager.AddPanel(bridgitDockContentHost, DevExpress.XtraBars.Docking.DockingStyle.Right, "Bridgit")
        bridgitDockPanel.Name = "bridgitDockPanel"
        bridgitDockPanel.Options.ShowAutoHideButton = True
        bridgitDockPanel.Options.ShowCloseButton = False
        bridgitDockPanel.Options.AllowFloating = True
        ' The extra header button pops the chat out of this form through
        ' PopOutStandaloneBridgitFromVdmMain.
        BridgeIt_Form.AddBridgitUndockHeaderButton(bridgitDockPanel, AddressOf PopOutStandaloneBridgitFromVdmMain)
        bridgitDockPanel.Width = 520
        bridgitDockPanel.OriginalSize = New Size(520, bridgitDockPanel.OriginalSize.Height)
        bridgitDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        ApplyDockPanelFloatSize(bridgitDockPanel, 520)
        ' Shares the tables panel's layout handler, so resizing or showing either panel runs the
        ' same layout update.
        AddHandler bridgitDockPanel.SizeChanged, AddressOf TablesFieldsDockPanelLayoutChanged
        AddHandler bridgitDockPanel.VisibleChanged, AddressOf TablesFieldsDockPanelLayoutChanged
    End Sub

    ''' <summary>
    ''' Tracks splitter moves and takes an initial snapshot of the ratios straight away.
    ''' </summary>
    Private Sub SetupWorkspaceSplitterRatioTracking()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return

        If SplitContainerControl12 IsNot Nothing Then
            AddHandler SplitContainerControl12.SplitterPositionChanged, AddressOf WorkspaceSplitterPositionChanged
        End If

        CaptureWorkspaceSplitterRatios(True)
    End Sub

    Private Sub SetupTablesFieldsAutoHideClickFilter()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return
        If tablesFieldsAutoHideClickFilter IsNot Nothing Then Return

        ' A single filter is created and registered for the whole application, so it sees mouse
        ' messages before any control does.
        tablesFieldsAutoHideClickFilter = New TablesFieldsAutoHideMessageFilter(Me)
        System.Windows.Forms.Application.AddMessageFilter(tablesFieldsAutoHideClickFilter)
    End Sub

    Private Async Function ApplyBuilderChatAutoRunUiAsync() As Task
        ' The form may close during the 300 ms wait, so it is checked again before the chat is
        ' touched.
        Await Task.Delay(300)
        If IsDisposed OrElse Disposing OrElse builderAiChat Is Nothing Then Return
        builderAiChat.AutoRun = Nothing
    End Function

    Private Sub ApplyBuilderBridgitStreamingSetting()
        If builderAiChat Is Nothing Then Return
        builderAiChat.UseStreaming = DefaultBoolean.False
    End Sub

    ''' <summary>
    ''' Works as a toggle when the chat is already docked in this form: it shows the dock panel if
    ''' hidden and hides it if shown. Otherwise it either pins the chat into this form or shows it
    ''' standalone.
    ''' </summary>
    Private Sub ShowBuilderChatStandaloneForm()
        If My.Forms.BridgeIt_Form.IsDockedInVdmMain(Me) Then
            If Not IsStandaloneBridgitDockShown() Then
                builderChatOpenedFromVdmMainThisSession = True
                My.Forms.BridgeIt_Form.ShowReportBuilderContext(Me)
                SaveBridgitDockPreference(True) ' Record docked-in-VDMMain preference.
            Else
                CloseDockedBridgitFromVdmMain()
            End If
            Return
        End If

        ' Pin when the setting asks for it, when this is the first open this session, or when the
        ' chat is docked in any host. For example, the first call with the setting off pins; after
        ' the user undocks, the flag is true and the next call opens it standalone.
        Dim shouldPinToVdm As Boolean = GlobalVars.VDMSettings.Bridgit_DockInVdmMain _
            OrElse Not builderChatOpenedFromVdmMainThisSession _
            OrElse My.Forms.BridgeIt_Form.IsDockedInAnyHost()

        builderChatOpenedFromVdmMainThisSession = True
        If shouldPinToVdm Then
            ' Open AI assist inside VDMMain by default, but honor the
            ' sticky pin preference when the user clicked the undock button earlier.
            PinStandaloneBridgitToVdmMain()
        Else
            My.Forms.BridgeIt_Form.ShowReportBuilderContext(Me)
        End If
    End Sub

    ''' <summary>
    ''' Any state other than Hidden, including auto-hide, counts as shown.
    ''' </summary>
    Friend Function IsStandaloneBridgitDockShown() As Boolean
        Return bridgitDockPanel IsNot Nothing AndAlso Not (bridgitDockPanel.Visibility = DockVisibility.Hidden)
    End Function

    ''' <summary>
    ''' Docks the chat into this form ahead of time, out of sight, and only once for the form's
    ''' lifetime. The flag is set before the open-chat check, so an open chat skips prehosting for
    ''' good. Calls from other threads are re-posted to the UI thread.
    ''' </summary>
    Private Sub PrehostStandaloneBridgitDock()
        If bridgitDockPrehostStarted OrElse IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() PrehostStandaloneBridgitDock()))
            Return
        End If

        bridgitDockPrehostStarted = True

        If My.Forms.BridgeIt_Form.IsChatUiOpenInAnyHost() Then Return

        SetupBridgitDocking()
        If bridgitDockPanel Is Nothing OrElse bridgitDockContentHost Is Nothing Then Return

        Dim previousOpacity As Double = My.Forms.BridgeIt_Form.Opacity
        Dim previousShowInTaskbar As Boolean = My.Forms.BridgeIt_Form.ShowInTaskbar
        ' Focus suppression stays on only when docking worked. It is cleared on any error and in
        ' the Finally block whenever the chat did not end up docked here.
        suppressBuilderChatFocusUntilDockShown = True
        Try
            ' Zero opacity and no taskbar entry keep the form from showing while it is shown and
            ' docked. Both are restored in Finally.
            My.Forms.BridgeIt_Form.Opacity = 0
            My.Forms.BridgeIt_Form.ShowInTaskbar = False
            My.Forms.BridgeIt_Form.ShowReportBuilderContext(Me)
            My.Forms.BridgeIt_Form.DockIntoVdmMain(Me, bridgitDockContentHost)
            QueueBuilderChatContextRefresh("reportbuilder_prehost", False, True)
            ' The prehosted panel is left hidden until the user opens the chat.
            HideStandaloneBridgitDock(False)
        Catch
            suppressBuilderChatFocusUntilDockShown = False
        Finally
            My.Forms.BridgeIt_Form.Opacity = previousOpacity
            My.Forms.BridgeIt_Form.ShowInTaskbar = previousShowInTaskbar
            If Not My.Forms.BridgeIt_Form.IsDockedInVdmMain(Me) Then
                suppressBuilderChatFocusUntilDockShown = False
            End If
            Try
                ' Gives focus back to this form after the chat form was shown. A failure here is
                ' ignored.
                Activate()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Hides the docked chat panel, posting to the UI thread when called from another thread, and
    ''' does nothing once the form is closing.
    ''' </summary>
    Private Sub CloseDockedBridgitFromVdmMain()
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() CloseDockedBridgitFromVdmMain()))
            Return
        End If

        HideStandaloneBridgitDock(False)
    End Sub

End Class
