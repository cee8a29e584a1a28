' Implements the parameter library tree and the variable filter library panel. A node is a
' parameter when its Tag holds a ViewParameter; any other node is a category. Drag-drop checks and
' moves, the add, rename and remove commands, and the prompts all edit the tree directly. After
' each change, SaveParameterLibraryTreeParameters rebuilds the whole stored document from the
' tree, so the tree is the source of truth. The field selectedParameterLibraryNode, ParameterGrid
' and ParameterScrollableControl are shared with the view-parameter editor, so library and view
' editing must clear each other's selection. With Option Compare Text, plain = string tests such
' as newName = "" ignore case.
Option Compare Text

Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraCharts
Imports DevExpress.Utils
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraTreeList
Imports System.Dynamic
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports DevExpress.Utils.Svg
Imports DevExpress.AIIntegration
Imports DevExpress.XtraReports.UI

Partial Public Class VDMMain
    Inherits RibbonForm

    ''' <summary>Parameter/filter list and Variable Filter Library tree splitter.</summary>
    Private variableFilterListLibrarySplit As SplitContainerControl
    ''' <summary>Variable Filter Library panel.</summary>
    Private variableFilterLibraryGroup As GroupControl

    ''' <summary>
    ''' Rules for a drop. A parameter may go to any category except its current parent, and it needs
    ''' a target, so it cannot land at top level. A category may move only if it is not the default
    ''' one, is not dropped on itself or into its own subtree (which would form a cycle), and does
    ''' not already sit under the target. The target must also not hold a same-named child category.
    ''' </summary>
    Private Function CanDropParameterLibraryNode(sourceNode As TreeListNode, targetCategoryNode As TreeListNode) As Boolean
        If sourceNode Is Nothing Then
            Return False
        End If

        If IsParameterLibraryParameterNode(sourceNode) Then
            If targetCategoryNode Is Nothing Then
                Return False
            End If

            Return sourceNode.ParentNode IsNot targetCategoryNode
        End If

        If Not IsParameterLibraryCategoryNode(sourceNode) OrElse IsDefaultParameterLibraryCategoryNode(sourceNode) Then
            Return False
        End If

        If sourceNode Is targetCategoryNode Then
            Return False
        End If

        ' A Nothing target skips the subtree check, because a top-level drop cannot create a
        ' cycle. For example, dragging Sales onto its own grandchild Sales>Q1>Old walks up from
        ' Old, reaches Sales, and the drop is rejected.
        If targetCategoryNode IsNot Nothing AndAlso IsParameterLibraryNodeDescendantOrSelf(targetCategoryNode, sourceNode) Then
            Return False
        End If

        If sourceNode.ParentNode Is targetCategoryNode Then
            Return False
        End If

        ' The name is trimmed the same way CopyParameterLibraryCategoryNode trims it. This means
        ' the duplicate check tests exactly the name the moved copy will carry.
        Dim sourceName = Convert.ToString(sourceNode.GetValue(parameterLibraryColumn)).Trim()
        Return FindParameterLibraryChildCategoryNode(targetCategoryNode, sourceName) Is Nothing
    End Function

    ''' <summary>
    ''' The move adds a new node under the target that carries the same ViewParameter instance, not
    ''' a clone, and then detaches the source node. The caller should focus the returned node,
    ''' because the source node no longer belongs to the tree.
    ''' </summary>
    Private Function MoveParameterLibraryParameterNode(sourceNode As TreeListNode, targetCategoryNode As TreeListNode) As TreeListNode
        If Not IsParameterLibraryParameterNode(sourceNode) OrElse targetCategoryNode Is Nothing Then
            Return Nothing
        End If

        Dim parameter = CType(sourceNode.Tag, ViewParameter)
        Dim newNode = AddParameterLibraryParameterNode(targetCategoryNode, parameter)
        RemoveParameterLibraryTreeNode(sourceNode)
        Return newNode
    End Function

    ''' <summary>
    ''' Moves a category by deep-copying its subtree under the target and then removing the
    ''' original. Every node in the moved branch is therefore a new TreeListNode object.
    ''' </summary>
    Private Function MoveParameterLibraryCategoryNode(sourceNode As TreeListNode, targetCategoryNode As TreeListNode) As TreeListNode
        If Not IsParameterLibraryCategoryNode(sourceNode) Then
            Return Nothing
        End If

        Dim newNode = CopyParameterLibraryCategoryNode(sourceNode, targetCategoryNode)
        RemoveParameterLibraryTreeNode(sourceNode)
        Return newNode
    End Function

    ''' <summary>
    ''' Recursive copy that keeps child order. Parameter children reuse their ViewParameter
    ''' instances, and category children are copied recursively under the new node. Expanded is set
    ''' only after all children exist, so an expanded source also shows its copied children as
    ''' expanded.
    ''' </summary>
    Private Function CopyParameterLibraryCategoryNode(sourceNode As TreeListNode, targetParentNode As TreeListNode) As TreeListNode
        If sourceNode Is Nothing Then
            Return Nothing
        End If

        Dim categoryName = Convert.ToString(sourceNode.GetValue(parameterLibraryColumn)).Trim()
        Dim newNode = AddParameterLibraryCategoryNode(categoryName, targetParentNode)
        For Each childNode As TreeListNode In sourceNode.Nodes
            If IsParameterLibraryParameterNode(childNode) Then
                AddParameterLibraryParameterNode(newNode, CType(childNode.Tag, ViewParameter))
            Else
                CopyParameterLibraryCategoryNode(childNode, newNode)
            End If
        Next
        newNode.Expanded = sourceNode.Expanded
        Return newNode
    End Function

    ''' <summary>
    ''' Only a double-click on a parameter node applies it to the current view. Any exception from
    ''' the apply is swallowed, so a failure leaves the UI unchanged and shows no message.
    ''' </summary>
    Private Sub ParameterLibraryTree_DoubleClick(sender As Object, e As EventArgs)
        Try
            If IsParameterLibraryParameterNode(parameterLibraryTree.FocusedNode) Then
                ApplySelectedLibraryParameterToCurrentView()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Classification rests only on the Tag's type. A node whose Tag is Nothing or some other
    ''' object is treated as a category.
    ''' </summary>
    Private Function IsParameterLibraryParameterNode(node As TreeListNode) As Boolean
        Return node IsNot Nothing AndAlso TypeOf node.Tag Is ViewParameter
    End Function

    Private Function IsParameterLibraryCategoryNode(node As TreeListNode) As Boolean
        Return node IsNot Nothing AndAlso Not IsParameterLibraryParameterNode(node)
    End Function

    ''' <summary>
    ''' Any parameter can be deleted. A category can be deleted unless it is the default category,
    ''' which must always exist.
    ''' </summary>
    Private Function CanDeleteParameterLibraryNode(node As TreeListNode) As Boolean
        If node Is Nothing Then
            Return False
        End If

        If IsParameterLibraryParameterNode(node) Then
            Return True
        End If

        Return IsParameterLibraryCategoryNode(node) AndAlso Not IsDefaultParameterLibraryCategoryNode(node)
    End Function

    ''' <summary>
    ''' Compares the node's full built path with the default name, ignoring case. A nested category
    ''' whose own text matches the default name does not count as the default unless its built path
    ''' matches too.
    ''' </summary>
    Private Function IsDefaultParameterLibraryCategoryNode(node As TreeListNode) As Boolean
        Return IsParameterLibraryCategoryNode(node) AndAlso
            String.Equals(BuildParameterLibraryCategoryPath(node), ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Context-menu actions on a parameter apply to its parent category, so "add parameter" from a
    ''' parameter adds a sibling. A top-level parameter's ParentNode is Nothing.
    ''' </summary>
    Private Function GetParameterLibraryCategoryNodeForMenu(node As TreeListNode) As TreeListNode
        If node Is Nothing Then
            Return Nothing
        End If

        If IsParameterLibraryParameterNode(node) Then
            Return node.ParentNode
        End If

        Return node
    End Function

    ''' <summary>
    ''' Returns "" when the dialog is canceled, the input is blank, or the name contains a
    ''' backslash, and every caller treats "" as "abort". The input is trimmed, so "  Sales " comes
    ''' back as "Sales".
    ''' </summary>
    Private Function PromptForParameterLibraryCategoryName(prompt As String, title As String, Optional currentName As String = "") As String
        Dim inputBox As New VDMInputBox With {
            .InputQuestion = prompt,
            .InputType = title,
            .InputValue = currentName
        }

        inputBox.ShowDialog(Me)
        If inputBox.Canceled Then
            Return ""
        End If

        ' InputValue may be Nothing, so it falls back to "" before Trim.
        Dim newName = If(inputBox.InputValue, "").Trim()
        If newName = "" Then
            Return ""
        End If

        If newName.Contains("\") Then
            XtraMessageBox.Show("Category names cannot contain '\'.", "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If

        Return newName
    End Function

    ''' <summary>
    ''' The raw input goes through NormalizeAdvancedQueryParameterName, and "" still means abort. A
    ''' '?' is rejected because stored names are wrapped in '?' by FormatAdvancedQueryParameterName.
    ''' </summary>
    Private Function PromptForParameterLibraryParameterName(prompt As String, title As String) As String
        Dim inputBox As New VDMInputBox With {
            .InputQuestion = prompt,
            .InputType = title
        }

        inputBox.ShowDialog(Me)
        If inputBox.Canceled Then
            Return ""
        End If

        Dim newName = NormalizeAdvancedQueryParameterName(inputBox.InputValue)
        If newName = "" Then
            Return ""
        End If

        If newName.Contains("?") Then
            XtraMessageBox.Show("Parameter names cannot contain '?'.", "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If

        Return newName
    End Function

    ''' <summary>
    ''' Wraps the normalized name in '?' markers. For example, if "Region" normalizes to itself it
    ''' becomes "?Region?". A name that normalizes to "" yields "" rather than "??".
    ''' </summary>
    Private Function FormatAdvancedQueryParameterName(parameterName As String) As String
        Dim normalized = NormalizeAdvancedQueryParameterName(parameterName)
        If normalized = "" Then
            Return ""
        End If

        Return "?" & normalized & "?"
    End Function

    ''' <summary>
    ''' Searches only the direct children of one category, not nested categories. Names on both
    ''' sides are normalized and compared ignoring case, so a stored "?Region?" and a typed "region"
    ''' match whenever normalization maps both to the same text.
    ''' </summary>
    Private Function FindParameterLibraryChildParameterNode(categoryNode As TreeListNode, parameterName As String) As TreeListNode
        If categoryNode Is Nothing Then
            Return Nothing
        End If

        Dim normalizedName = NormalizeAdvancedQueryParameterName(parameterName)
        If normalizedName = "" Then
            Return Nothing
        End If

        For Each node As TreeListNode In categoryNode.Nodes
            If Not IsParameterLibraryParameterNode(node) Then
                Continue For
            End If

            Dim parameter = TryCast(node.Tag, ViewParameter)
            Dim nodeName = If(parameter Is Nothing, Convert.ToString(node.GetValue(parameterLibraryColumn)), parameter.Name)
            If String.Equals(NormalizeAdvancedQueryParameterName(nodeName), normalizedName, StringComparison.OrdinalIgnoreCase) Then
                Return node
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The order is: validate the category, prompt, check for a duplicate within this category
    ''' only, create the parameter with its '?'-wrapped name, insert it, then open it in the editor
    ''' and save. Exceptions are swallowed silently.
    ''' </summary>
    Private Sub AddParameterLibraryParameter(categoryNode As TreeListNode)
        Try
            If Not IsParameterLibraryCategoryNode(categoryNode) Then
                Return
            End If

            Dim parameterName = PromptForParameterLibraryParameterName("Enter a name for the new parameter:", "New Parameter")
            If parameterName = "" Then
                Return
            End If

            If FindParameterLibraryChildParameterNode(categoryNode, parameterName) IsNot Nothing Then
                XtraMessageBox.Show("A parameter with that name already exists in this category.", "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim parameter As New ViewParameter With {
                .Name = FormatAdvancedQueryParameterName(parameterName)
            }

            Dim parameterNode = AddParameterLibraryParameterNode(categoryNode, parameter)
            categoryNode.Expanded = True
            parameterLibraryTree.FocusedNode = parameterNode
            ' Loads the new parameter into the grid and the scrollable editor, so the user can
            ' edit it right away. Later edits reach storage through
            ' PersistSelectedParameterLibraryParameter.
            SelectParameterLibraryParameterNode(parameterNode)
            SaveParameterLibraryTreeParameters()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' parentCategoryNode may be Nothing, so the duplicate check and the insert receive Nothing
    ''' too. Expanding is done only when a real parent exists.
    ''' </summary>
    Private Sub AddParameterLibraryCategory(parentCategoryNode As TreeListNode)
        Try
            Dim categoryName = PromptForParameterLibraryCategoryName("Enter a name for the new parameter category:", "Add Parameter Category")
            If categoryName = "" Then
                Return
            End If

            If FindParameterLibraryChildCategoryNode(parentCategoryNode, categoryName) IsNot Nothing Then
                XtraMessageBox.Show("A category with that name already exists here.", "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim categoryNode = AddParameterLibraryCategoryNode(categoryName, parentCategoryNode)
            If parentCategoryNode IsNot Nothing Then
                parentCategoryNode.Expanded = True
            End If
            parameterLibraryTree.FocusedNode = categoryNode
            SaveParameterLibraryTreeParameters()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The default category cannot be renamed. A rename that differs only in case from the old name
    ''' is treated as no change and returns without saving.
    ''' </summary>
    Private Sub RenameParameterLibraryCategory(categoryNode As TreeListNode)
        If Not IsParameterLibraryCategoryNode(categoryNode) OrElse IsDefaultParameterLibraryCategoryNode(categoryNode) Then
            Return
        End If

        Try
            Dim oldName = Convert.ToString(categoryNode.GetValue(parameterLibraryColumn)).Trim()
            Dim newName = PromptForParameterLibraryCategoryName("Enter a new name for the parameter category:", "Rename Parameter Category", oldName)
            If newName = "" OrElse String.Equals(newName, oldName, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            ' Duplicates are checked among siblings, meaning the children of the category's own
            ' parent.
            If FindParameterLibraryChildCategoryNode(categoryNode.ParentNode, newName) IsNot Nothing Then
                XtraMessageBox.Show("A category with that name already exists here.", "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Only the node's text changes. Because the save rebuilds every path from the tree,
            ' all descendant categories are re-keyed under the new path in the stored document at
            ' the same time.
            categoryNode.SetValue(parameterLibraryColumn, newName)
            SaveParameterLibraryTreeParameters()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes a whole category subtree after a Yes/No confirmation that shows its full path. The
    ''' default category is refused before any prompt appears.
    ''' </summary>
    Private Sub RemoveParameterLibraryCategory(categoryNode As TreeListNode)
        If Not IsParameterLibraryCategoryNode(categoryNode) OrElse IsDefaultParameterLibraryCategoryNode(categoryNode) Then
            Return
        End If

        Try
            Dim categoryPath = BuildParameterLibraryCategoryPath(categoryNode)
            If XtraMessageBox.Show($"Remove '{categoryPath}' and all saved categories/parameters under it?", "Parameter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If

            ' If the parameter now being edited lies anywhere inside the doomed subtree, the
            ' editor is cleared first. Otherwise the grid would keep editing a ViewParameter that
            ' is no longer in the tree.
            If selectedParameterLibraryNode IsNot Nothing AndAlso IsParameterLibraryNodeDescendantOrSelf(selectedParameterLibraryNode, categoryNode) Then
                selectedParameterLibraryNode = Nothing
                ClearParameters()
                ParameterScrollableControl.Controls.Clear()
                ParameterGrid.SelectedObject = Nothing
            End If

            RemoveParameterLibraryTreeNode(categoryNode)
            ' Restores the default category if the removal left it missing. This runs before the
            ' save so the stored document still holds it.
            EnsureDefaultParameterLibraryCategory()
            SaveParameterLibraryTreeParameters()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes one parameter after confirmation, using the node's displayed caption in the prompt.
    ''' The editor is cleared only when this exact node is the one being edited.
    ''' </summary>
    Private Sub RemoveParameterLibraryParameter(parameterNode As TreeListNode)
        If Not IsParameterLibraryParameterNode(parameterNode) Then
            Return
        End If

        Try
            Dim parameterName = Convert.ToString(parameterNode.GetValue(parameterLibraryColumn)).Trim()
            If XtraMessageBox.Show($"Remove '{parameterName}' from the parameter library?", "Parameter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If

            If selectedParameterLibraryNode Is parameterNode Then
                selectedParameterLibraryNode = Nothing
                ClearParameters()
                ParameterScrollableControl.Controls.Clear()
                ParameterGrid.SelectedObject = Nothing
            End If

            RemoveParameterLibraryTreeNode(parameterNode)
            SaveParameterLibraryTreeParameters()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks up the ParentNode chain starting at node itself. For example, with C under B under A,
    ''' asking about C and A checks C, then B, then A, and returns True. Unrelated nodes return
    ''' False once the chain ends at a top-level node.
    ''' </summary>
    Private Function IsParameterLibraryNodeDescendantOrSelf(node As TreeListNode, possibleParent As TreeListNode) As Boolean
        Dim currentNode = node
        While currentNode IsNot Nothing
            If currentNode Is possibleParent Then
                Return True
            End If
            currentNode = currentNode.ParentNode
        End While
        Return False
    End Function

    ''' <summary>
    ''' Top-level nodes are held in the tree's own Nodes collection, and nested ones in their
    ''' parent's collection. Removing from the wrong collection would leave the node in place.
    ''' </summary>
    Private Sub RemoveParameterLibraryTreeNode(node As TreeListNode)
        If node Is Nothing Then
            Return
        End If

        If node.ParentNode Is Nothing Then
            parameterLibraryTree.Nodes.Remove(node)
        Else
            node.ParentNode.Nodes.Remove(node)
        End If
    End Sub

    Private Sub SelectParameterLibraryParameterNode(node As TreeListNode)
        If Not IsParameterLibraryParameterNode(node) Then
            Return
        End If

        If ViewParameterListbox IsNot Nothing AndAlso ViewParameterListbox.SelectedIndex >= 0 Then
            ' Keep view-parameter and parameter-library edit modes mutually exclusive.
            ViewParameterListbox.SelectedIndex = -1
        End If

        ' The order matters: record the node, clear old editor controls, repaint, then bind the
        ' grid before CreateParameter builds the editor. IsEditingParameterLibraryParameter
        ' depends on the grid holding this node's Tag.
        selectedParameterLibraryNode = node
        Dim parameter = CType(node.Tag, ViewParameter)
        ClearParameters()
        ParameterScrollableControl.Controls.Clear()
        ' Control.Update paints the now-empty panel at once, before the new parameter controls are
        ' built.
        ParameterScrollableControl.Update()
        ParameterGrid.SelectedObject = parameter
        CreateParameter(parameter)
    End Sub

    ''' <summary>
    ''' True only while the grid holds the very same instance stored in the selected node's Tag.
    ''' Once the grid switches to a view parameter or a clone, library persistence stops, so view
    ''' edits never reach the library.
    ''' </summary>
    Private Function IsEditingParameterLibraryParameter() As Boolean
        Return selectedParameterLibraryNode IsNot Nothing AndAlso
               IsParameterLibraryParameterNode(selectedParameterLibraryNode) AndAlso
               ParameterGrid IsNot Nothing AndAlso
               ParameterGrid.SelectedObject Is selectedParameterLibraryNode.Tag
    End Function

    ''' <summary>
    ''' Resolves the category path for a node, using the parent for a parameter node. A Nothing
    ''' node, or a path that builds to "", falls back to the default category name.
    ''' </summary>
    Private Function GetParameterLibraryCategoryNameForNode(node As TreeListNode) As String
        If node Is Nothing Then
            Return ParameterLibraryDefaultCategoryName
        End If

        Dim categoryNode = If(IsParameterLibraryParameterNode(node), node.ParentNode, node)
        Dim categoryPath = BuildParameterLibraryCategoryPath(categoryNode)
        If categoryPath = "" Then
            Return ParameterLibraryDefaultCategoryName
        End If

        Return categoryPath
    End Function

    ''' <summary>
    ''' Flattens the whole tree depth-first into an ordered category list and a path-keyed
    ''' dictionary of parameter lists. The dictionary ignores case. The default category is put
    ''' first when the walk did not find it, and the current parameterLibraryRevision is stored with
    ''' the document.
    ''' </summary>
    Private Sub SaveParameterLibraryTreeParameters()
        Dim libraryParameters As New Dictionary(Of String, List(Of ViewParameter))(StringComparer.OrdinalIgnoreCase)
        Dim categories As New List(Of String)
        For Each rootNode As TreeListNode In parameterLibraryTree.Nodes
            CollectParameterLibraryTreeStorage(rootNode, categories, libraryParameters)
        Next
        If Not categories.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            categories.Insert(0, ParameterLibraryDefaultCategoryName)
        End If

        Dim document As New ParameterLibraryStorageDocument With {
            .Categories = categories,
            .Parameters = libraryParameters,
            .Revision = parameterLibraryRevision
        }
        SaveParameterLibraryDocument(document)
    End Sub

    ''' <summary>
    ''' Records each category path once, ignoring case, and always creates its parameter list. This
    ''' is why empty categories survive a save. Two categories whose paths differ only in case share
    ''' one entry, and their parameters merge into one list.
    ''' </summary>
    Private Sub CollectParameterLibraryTreeStorage(categoryNode As TreeListNode, categories As List(Of String), libraryParameters As Dictionary(Of String, List(Of ViewParameter)))
        If categoryNode Is Nothing OrElse IsParameterLibraryParameterNode(categoryNode) Then
            Return
        End If

        Dim categoryPath = BuildParameterLibraryCategoryPath(categoryNode)
        If categoryPath = "" Then
            Return
        End If

        ' Because of the case-insensitive test, the first spelling met in tree order is the one
        ' kept in the list.
        If Not categories.Any(Function(category) String.Equals(category, categoryPath, StringComparison.OrdinalIgnoreCase)) Then
            categories.Add(categoryPath)
        End If

        If Not libraryParameters.ContainsKey(categoryPath) Then
            libraryParameters(categoryPath) = New List(Of ViewParameter)()
        End If

        For Each childNode As TreeListNode In categoryNode.Nodes
            If IsParameterLibraryParameterNode(childNode) Then
                libraryParameters(categoryPath).Add(CType(childNode.Tag, ViewParameter))
            Else
                CollectParameterLibraryTreeStorage(childNode, categories, libraryParameters)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes grid edits back into the tree. The caption is refreshed from the parameter's
    ''' normalized name, falling back to the raw Name when normalization gives "". The icon is
    ''' updated from the parameter, and then the whole library is saved.
    ''' </summary>
    Private Sub PersistSelectedParameterLibraryParameter()
        If Not IsEditingParameterLibraryParameter() Then
            Return
        End If

        Dim parameter = CType(selectedParameterLibraryNode.Tag, ViewParameter)
        Dim newName = NormalizeAdvancedQueryParameterName(parameter.Name)
        If newName = "" Then
            newName = parameter.Name
        End If

        selectedParameterLibraryNode.SetValue(parameterLibraryColumn, newName)
        Dim imageIndex = GetAdvancedQueryParameterNodeImageIndex(parameter)
        selectedParameterLibraryNode.ImageIndex = imageIndex
        selectedParameterLibraryNode.SelectImageIndex = imageIndex
        SaveParameterLibraryTreeParameters()
    End Sub

    ''' <summary>
    ''' Copies the focused library parameter into the current view. It needs a focused parameter
    ''' node, a RunInfo and a current view. The library object is cloned, so later view edits do not
    ''' change the library.
    ''' </summary>
    Private Sub ApplySelectedLibraryParameterToCurrentView()
        Try
            If Not IsParameterLibraryParameterNode(parameterLibraryTree.FocusedNode) Then
                Return
            End If

            If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.ReturnView() Is Nothing Then
                Return
            End If

            Dim sourceParameter = CType(parameterLibraryTree.FocusedNode.Tag, ViewParameter).Clone()
            Dim parameterName = NormalizeAdvancedQueryParameterName(sourceParameter.Name)
            If parameterName = "" Then
                Return
            End If

            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
            If view.Parameters Is Nothing Then
                view.Parameters = New List(Of ViewParameter)()
            End If

            ' The match uses normalized names and ignores case, the same rule as the library's
            ' duplicate check. FindIndex returns -1 when no view parameter matches.
            Dim existingIndex = view.Parameters.FindIndex(Function(parameter) String.Equals(NormalizeAdvancedQueryParameterName(parameter.Name), parameterName, StringComparison.OrdinalIgnoreCase))
            If existingIndex >= 0 Then
                If XtraMessageBox.Show($"Update the current view parameter '{parameterName}' from the library?",
                                       "Parameter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Return
                End If

                ' Replacing an existing parameter keeps its Order, so its position in the view
                ' does not change.
                sourceParameter.Order = view.Parameters(existingIndex).Order
                view.Parameters(existingIndex) = sourceParameter
                ' Assumes the list box items are in the same order as view.Parameters. The count
                ' guard only skips the caption update when the list is shorter.
                If existingIndex < ViewParameterListbox.Items.Count Then
                    ViewParameterListbox.Items(existingIndex) = parameterName
                End If
            Else
                ' A new parameter gets Order equal to the new count. For example, with three
                ' parameters already present, the added one gets Order 4.
                sourceParameter.Order = view.Parameters.Count + 1
                view.Parameters.Add(sourceParameter)
                ViewParameterListbox.Items.Add(parameterName)
            End If

            ' Clears the library selection so the editor now belongs to the view parameter. The
            ' grid is bound to the clone, so IsEditingParameterLibraryParameter stays False.
            ' ChangesMade then marks the view as modified.
            selectedParameterLibraryNode = Nothing
            ViewParameterListbox.SelectedItem = parameterName
            ParameterGrid.SelectedObject = sourceParameter
            CreateParameter(sourceParameter)
            GlobalVars.ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs once. Once variableFilterListLibrarySplit exists the guard returns early, and it also
    ''' returns at design time or when the host controls are missing. Because the handlers are
    ''' attached only here, they are never attached twice.
    ''' </summary>
    Private Sub SetupVariableFilterLibraryLayout()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime OrElse
           variableFilterListLibrarySplit IsNot Nothing OrElse
           SplitContainerControl8 Is Nothing OrElse
           lstVariableFilters Is Nothing Then
            Return
        End If

        ConfigureVariableFilterLibraryTree()
        variableFilterLibraryGroup = New GroupControl() With {
            .Dock = DockStyle.Fill,
            .Text = "Variable Filter Library",
            .Name = "variableFilterLibraryGroup"
        }
        variableFilterLibraryGroup.Controls.Add(variableFilterLibraryTree)

        ' Setting Horizontal to False stacks the panels vertically. The existing filter list goes
        ' on top and the library group below it.
        variableFilterListLibrarySplit = New SplitContainerControl() With {
            .Dock = DockStyle.Fill,
            .Horizontal = False,
            .Name = "variableFilterListLibrarySplit"
        }
        lstVariableFilters.Dock = DockStyle.Fill
        ' Adding lstVariableFilters to the new panel moves it out of its previous parent, as
        ' WinForms allows only one parent per control.
        variableFilterListLibrarySplit.Panel1.Controls.Add(lstVariableFilters)
        variableFilterListLibrarySplit.Panel2.Controls.Add(variableFilterLibraryGroup)

        ' Clears whatever is left in the host panel before the new split takes its place. The
        ' filter list has already been moved, so it is not discarded.
        SplitContainerControl8.Panel1.Controls.Clear()
        SplitContainerControl8.Panel1.Controls.Add(variableFilterListLibrarySplit)

        ' These are the tree's drag, click, focus, menu and tooltip handlers. Without this wiring
        ' the library panel would show but not respond to input.
        AddHandler variableFilterListLibrarySplit.SizeChanged, AddressOf VariableFilterListLibrarySplitSizeChanged
        AddHandler variableFilterLibraryTree.FocusedNodeChanged, AddressOf VariableFilterLibraryTree_FocusedNodeChanged
        AddHandler variableFilterLibraryTree.MouseDown, AddressOf VariableFilterLibraryTree_MouseDown
        AddHandler variableFilterLibraryTree.MouseMove, AddressOf VariableFilterLibraryTree_MouseMove
        AddHandler variableFilterLibraryTree.MouseUp, AddressOf VariableFilterLibraryTree_MouseUp
        AddHandler variableFilterLibraryTree.DragEnter, AddressOf VariableFilterLibraryTree_DragEnter
        AddHandler variableFilterLibraryTree.DragOver, AddressOf VariableFilterLibraryTree_DragOver
        AddHandler variableFilterLibraryTree.DragDrop, AddressOf VariableFilterLibraryTree_DragDrop
        AddHandler variableFilterLibraryTree.DoubleClick, AddressOf VariableFilterLibraryTree_DoubleClick
        AddHandler variableFilterLibraryTree.PopupMenuShowing, AddressOf VariableFilterLibraryTree_PopupMenuShowing
        AddHandler variableFilterLibraryToolTipController.GetActiveObjectInfo, AddressOf VariableFilterLibraryToolTipController_GetActiveObjectInfo
    End Sub

End Class
