' Backs the variable filter library tree, in which a node whose Tag holds a VDMVariableFilter is a
' filter and any other node is a category. A right-click builds a new context menu whose actions
' depend on the kind of node clicked. Drag and drop moves a filter, or a whole category subtree,
' by building a copy under the target and then removing the source. Every change to the tree ends
' with SaveVariableFilterLibraryTreeFilters. Selecting a filter node points GlobalVars, the
' property grid and the shared selection fields at that node's VDMVariableFilter and clears any
' selection in lstVariableFilters.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ' ==========================================================
    ' -- Variable filter tab

    Private selectedVariableFilterLibraryNode As TreeListNode
    ''' <summary>
    ''' Name of the filter most recently selected from the library. It is set only in
    ''' SelectVariableFilterLibraryFilterNode and is not cleared when that node is removed.
    ''' </summary>
    Private SelectedVariableFilterName As String
    ''' <summary>
    ''' Keeps the last menu built so the next right-click can dispose of it. The menu must outlive
    ''' this handler, because it stays open after MouseUp returns.
    ''' </summary>
    Private variableFilterLibraryContextMenu As System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Builds and shows the context menu on every right-button release. Each handler below captures
    ''' clickedNode or categoryNodeForMenu as they were at build time.
    ''' </summary>
    Private Sub VariableFilterLibraryTree_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Try
                ' CalcHitInfo can return no node when the click lands on empty space. In that case
                ' clickedNode is Nothing, which the menu treats as the root level.
                Dim clickedNode = variableFilterLibraryTree.CalcHitInfo(e.Location)?.Node

                ' The menu from the previous right-click is released before a new one is built.
                variableFilterLibraryContextMenu?.Dispose()
                Dim contextMenu As New System.Windows.Forms.ContextMenuStrip
                variableFilterLibraryContextMenu = contextMenu

                ' Focusing the clicked node before the menu opens makes the node the menu acts on
                ' the highlighted one.
                If clickedNode IsNot Nothing Then variableFilterLibraryTree.FocusedNode = clickedNode

                ' Right-clicking a filter also selects it, so "Add/Update Current View Variable
                ' Filter" applies the filter the user just clicked rather than an older selection.
                If IsVariableFilterLibraryFilterNode(clickedNode) Then
                    SelectVariableFilterLibraryFilterNode(clickedNode)
                    Dim applyMenu As New System.Windows.Forms.ToolStripMenuItem("Add/Update Current View Variable Filter", GetParameterLibraryMenuImage(ParameterLibraryApplyMenuImageIndex))
                    AddHandler applyMenu.Click, Sub()
                                                    ApplySelectedLibraryVariableFilterToCurrentView()
                                                End Sub
                    contextMenu.Items.Add(applyMenu)

                    Dim deleteMenu As New System.Windows.Forms.ToolStripMenuItem("Remove from Library", GetParameterLibraryMenuImage(ParameterLibraryDeleteMenuImageIndex))
                    AddHandler deleteMenu.Click, Sub()
                                                     RemoveVariableFilterLibraryFilter(clickedNode)
                                                 End Sub
                    contextMenu.Items.Add(deleteMenu)
                End If

                ' A filter maps to its parent category, a category maps to itself, and empty space
                ' maps to Nothing. For example, a filter at the root level gives Nothing and so
                ' offers "Add Category".
                Dim categoryNodeForMenu = GetVariableFilterLibraryCategoryNodeForMenu(clickedNode)
                ' Empty space and category nodes both get this item. Its caption is "Add Category"
                ' when there is no category to nest under, otherwise "Add Subcategory".
                If Not IsVariableFilterLibraryFilterNode(clickedNode) Then
                    Dim addCategoryMenu As New System.Windows.Forms.ToolStripMenuItem(If(categoryNodeForMenu Is Nothing, "Add Category", "Add Subcategory"), GetParameterMenuImage(5))
                    AddHandler addCategoryMenu.Click, Sub()
                                                          AddVariableFilterLibraryCategory(categoryNodeForMenu)
                                                      End Sub
                    contextMenu.Items.Add(addCategoryMenu)
                End If

                If clickedNode IsNot Nothing Then
                    ' Rename, remove and new-filter items appear only for category nodes, never
                    ' for empty space. AddVariableFilterLibraryFilter would ignore a missing
                    ' category in any case.
                    If Not IsVariableFilterLibraryFilterNode(clickedNode) Then
                        Dim renameCategoryMenu As New System.Windows.Forms.ToolStripMenuItem("Rename Category", GetParameterLibraryMenuImage(ParameterLibraryRenameMenuImageIndex))
                        ' The default category stays in the menu but is greyed out.
                        ' RenameVariableFilterLibraryCategory repeats the same check, so it is
                        ' enforced even without the menu.
                        renameCategoryMenu.Enabled = Not IsDefaultVariableFilterLibraryCategoryNode(clickedNode)
                        AddHandler renameCategoryMenu.Click, Sub()
                                                                 RenameVariableFilterLibraryCategory(clickedNode)
                                                             End Sub
                        contextMenu.Items.Add(renameCategoryMenu)

                        Dim removeCategoryMenu As New System.Windows.Forms.ToolStripMenuItem("Remove Category", GetParameterLibraryMenuImage(ParameterLibraryDeleteMenuImageIndex))
                        removeCategoryMenu.Enabled = Not IsDefaultVariableFilterLibraryCategoryNode(clickedNode)
                        AddHandler removeCategoryMenu.Click, Sub()
                                                                 RemoveVariableFilterLibraryCategory(clickedNode)
                                                             End Sub
                        contextMenu.Items.Add(removeCategoryMenu)

                        contextMenu.Items.Add(New System.Windows.Forms.ToolStripSeparator())

                        Dim addMenu As New System.Windows.Forms.ToolStripMenuItem("New Variable Filter", GetParameterMenuImage(5))
                        AddHandler addMenu.Click, Sub()
                                                      AddVariableFilterLibraryFilter(categoryNodeForMenu)
                                                  End Sub
                        contextMenu.Items.Add(addMenu)
                    End If
                End If

                Try
                    ' Tooltips are switched off while the menu is open, and the Closed handler
                    ' switches them back on. Failures here are swallowed so the menu still shows.
                    variableFilterLibraryToolTipController.HideHint()
                    variableFilterLibraryToolTipController.Active = False
                    AddHandler contextMenu.Closed, Sub()
                                                       Try
                                                           variableFilterLibraryToolTipController.Active = True
                                                       Catch
                                                       End Try
                                                   End Sub
                Catch
                End Try

                contextMenu.Show(variableFilterLibraryTree, e.Location)
            Catch ex As Exception
                ' If building or showing the menu fails, tooltips are re-enabled here so they are
                ' not left off with no Closed event to restore them.
                Try
                    variableFilterLibraryToolTipController.Active = True
                Catch
                End Try
            End Try
        End If
    End Sub

    Private Sub VariableFilterLibraryTree_PopupMenuShowing(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.PopupMenuShowingEventArgs)
        Try
            ' Suppresses the TreeList's built-in popup so that the ContextMenuStrip from the
            ' MouseUp handler is the only menu shown.
            e.Allow = False
        Catch
        End Try
    End Sub

    Private Sub VariableFilterLibraryTree_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            ' Offers Move only for a node dragged from this same tree. Any other data leaves the
            ' effect unchanged.
            If GetVariableFilterLibraryDragNode(e.Data) IsNot Nothing Then
                e.Effect = DragDropEffects.Move
            End If
        Catch
        End Try
    End Sub

    Private Sub VariableFilterLibraryTree_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            Dim sourceNode = GetVariableFilterLibraryDragNode(e.Data)
            If sourceNode Is Nothing Then
                e.Effect = DragDropEffects.None
                Return
            End If

            ' The effect is recomputed on every move of the pointer, so an invalid target shows
            ' the no-drop cursor. DragDrop checks the same rule again before changing anything.
            Dim targetCategoryNode = GetVariableFilterLibraryDropCategoryNode(e)
            e.Effect = If(CanDropVariableFilterLibraryNode(sourceNode, targetCategoryNode), DragDropEffects.Move, DragDropEffects.None)
        Catch
            e.Effect = DragDropEffects.None
        End Try
    End Sub

    Private Sub VariableFilterLibraryTree_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            Dim sourceNode = GetVariableFilterLibraryDragNode(e.Data)
            If sourceNode Is Nothing Then Return

            Dim targetCategoryNode = GetVariableFilterLibraryDropCategoryNode(e)
            If Not CanDropVariableFilterLibraryNode(sourceNode, targetCategoryNode) Then Return

            Dim movedNode As TreeListNode = Nothing
            ' Moving a subtree adds and removes many nodes, so the redraw is held until the copy
            ' and the removal are both finished. EndUpdate sits in Finally so the tree is never
            ' left frozen.
            variableFilterLibraryTree.BeginUpdate()
            Try
                If IsVariableFilterLibraryFilterNode(sourceNode) Then
                    movedNode = MoveVariableFilterLibraryFilterNode(sourceNode, targetCategoryNode)
                Else
                    movedNode = MoveVariableFilterLibraryCategoryNode(sourceNode, targetCategoryNode)
                End If
            Finally
                variableFilterLibraryTree.EndUpdate()
            End Try

            ' The parent is expanded, and the moved node focused and reselected, because the move
            ' created a new node object and the old one is gone. Saving happens only when
            ' something was actually moved.
            If movedNode IsNot Nothing Then
                If movedNode.ParentNode IsNot Nothing Then
                    movedNode.ParentNode.Expanded = True
                End If
                variableFilterLibraryTree.FocusedNode = movedNode
                If IsVariableFilterLibraryFilterNode(movedNode) Then
                    SelectVariableFilterLibraryFilterNode(movedNode)
                End If
                SaveVariableFilterLibraryTreeFilters()
            End If
        Catch
        End Try
    End Sub

    Private Function GetVariableFilterLibraryDragNode(ByVal data As System.Windows.Forms.IDataObject) As TreeListNode
        ' The dragged payload must be a TreeListNode that belongs to variableFilterLibraryTree.
        ' Nodes from any other TreeList, and any other data, give Nothing.
        If data Is Nothing OrElse Not data.GetDataPresent(GetType(TreeListNode)) Then Return Nothing

        Dim draggedNode = TryCast(data.GetData(GetType(TreeListNode)), TreeListNode)
        If draggedNode Is Nothing OrElse draggedNode.TreeList IsNot variableFilterLibraryTree Then Return Nothing

        Return draggedNode
    End Function

    Private Function GetVariableFilterLibraryDropCategoryNode(ByVal e As System.Windows.Forms.DragEventArgs) As TreeListNode
        ' DragEventArgs carries screen coordinates, so they are converted to client coordinates
        ' before hit-testing.
        Dim dropPoint = variableFilterLibraryTree.PointToClient(New Point(e.X, e.Y))
        Dim hitInfo = variableFilterLibraryTree.CalcHitInfo(dropPoint)

        If hitInfo Is Nothing OrElse hitInfo.Node Is Nothing Then Return Nothing

        ' Dropping onto a filter targets that filter's category. Dropping on empty space returns
        ' Nothing, meaning the root level.
        If IsVariableFilterLibraryFilterNode(hitInfo.Node) Then
            Return hitInfo.Node.ParentNode
        End If

        Return hitInfo.Node
    End Function

    ''' <summary>
    ''' Filters need a real target category other than their current parent, with no filter of the
    ''' same name already in it. Filters therefore can never be dropped at the root level.
    ''' Categories may go to the root (Nothing) unless they are the default category, the target
    ''' itself, already children of the target, or blocked by a same-named sibling.
    ''' </summary>
    Private Function CanDropVariableFilterLibraryNode(ByVal sourceNode As TreeListNode, ByVal targetCategoryNode As TreeListNode) As Boolean
        If sourceNode Is Nothing Then Return False

        If IsVariableFilterLibraryFilterNode(sourceNode) Then
            ' A filter's Tag is known to be a VDMVariableFilter here because
            ' IsVariableFilterLibraryFilterNode checked its type.
            Return targetCategoryNode IsNot Nothing AndAlso sourceNode.ParentNode IsNot targetCategoryNode AndAlso
                   FindVariableFilterLibraryChildFilterNode(targetCategoryNode, CType(sourceNode.Tag, VDMVariableFilter).Name) Is Nothing
        End If

        If Not IsVariableFilterLibraryCategoryNode(sourceNode) Then Return False
        If IsDefaultVariableFilterLibraryCategoryNode(sourceNode) Then Return False
        If sourceNode Is targetCategoryNode Then Return False
        ' Walking up from the target blocks cycles. For example, dragging category A onto its own
        ' child A\B finds A among B's ancestors and refuses the drop.
        If targetCategoryNode IsNot Nothing AndAlso IsVariableFilterLibraryNodeDescendantOrSelf(targetCategoryNode, sourceNode) Then Return False
        If sourceNode.ParentNode Is targetCategoryNode Then Return False

        Dim sourceCategoryName = Convert.ToString(sourceNode.GetValue(variableFilterLibraryColumn)).Trim()
        Return FindVariableFilterLibraryChildCategoryNode(targetCategoryNode, sourceCategoryName) Is Nothing
    End Function

    ''' <summary>
    ''' The new node is built around the same VDMVariableFilter object taken from the source Tag,
    ''' and only then is the source node removed. The returned node is the new one, not sourceNode.
    ''' </summary>
    Private Function MoveVariableFilterLibraryFilterNode(ByVal sourceNode As TreeListNode, ByVal targetCategoryNode As TreeListNode) As TreeListNode
        If Not IsVariableFilterLibraryFilterNode(sourceNode) OrElse targetCategoryNode Is Nothing Then Return Nothing

        Dim filter = CType(sourceNode.Tag, VDMVariableFilter)
        Dim movedNode = AddVariableFilterLibraryFilterNode(targetCategoryNode, filter)
        RemoveVariableFilterLibraryTreeNode(sourceNode)
        Return movedNode
    End Function

    Private Function MoveVariableFilterLibraryCategoryNode(ByVal sourceNode As TreeListNode, ByVal targetCategoryNode As TreeListNode) As TreeListNode
        If Not IsVariableFilterLibraryCategoryNode(sourceNode) Then Return Nothing

        ' The category is moved by deep-copying it under the target and then deleting the original
        ' subtree.
        Dim movedNode = CopyVariableFilterLibraryCategoryNode(sourceNode, targetCategoryNode)
        RemoveVariableFilterLibraryTreeNode(sourceNode)
        Return movedNode
    End Function

    ''' <summary>
    ''' Recreates a category under targetParentNode (Nothing means the root). Filter children are
    ''' re-added with their existing VDMVariableFilter objects, and sub-categories are copied
    ''' recursively in their original order.
    ''' </summary>
    Private Function CopyVariableFilterLibraryCategoryNode(ByVal sourceNode As TreeListNode, ByVal targetParentNode As TreeListNode) As TreeListNode
        If sourceNode Is Nothing Then Return Nothing

        Dim categoryName = Convert.ToString(sourceNode.GetValue(variableFilterLibraryColumn)).Trim()
        Dim categoryNode = AddVariableFilterLibraryCategoryNode(categoryName, targetParentNode)

        For Each childNode As TreeListNode In sourceNode.Nodes
            If IsVariableFilterLibraryFilterNode(childNode) Then
                AddVariableFilterLibraryFilterNode(categoryNode, CType(childNode.Tag, VDMVariableFilter))
            Else
                CopyVariableFilterLibraryCategoryNode(childNode, categoryNode)
            End If
        Next

        ' The copy takes on the source's expanded state so the user's view of the subtree survives
        ' a move.
        categoryNode.Expanded = sourceNode.Expanded
        Return categoryNode
    End Function

    Private Sub VariableFilterLibraryTree_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Double-clicking applies a filter only when the focused node is a filter.
            ' Double-clicking a category does nothing.
            If IsVariableFilterLibraryFilterNode(variableFilterLibraryTree.FocusedNode) Then
                ApplySelectedLibraryVariableFilterToCurrentView()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The Tag type alone decides a node's kind. Changing what is stored in Tag changes how every
    ''' method in this file treats the node.
    ''' </summary>
    Private Function IsVariableFilterLibraryFilterNode(ByVal node As TreeListNode) As Boolean
        Return node IsNot Nothing AndAlso TypeOf node.Tag Is VDMVariableFilter
    End Function

    Private Function IsVariableFilterLibraryCategoryNode(ByVal node As TreeListNode) As Boolean
        ' Any non-null node that is not a filter counts as a category, whatever its Tag holds.
        Return node IsNot Nothing AndAlso Not IsVariableFilterLibraryFilterNode(node)
    End Function

    Private Function IsDefaultVariableFilterLibraryCategoryNode(ByVal node As TreeListNode) As Boolean
        ' The full path is compared, not just the node's own name. A same-named subcategory under
        ' another category therefore has a longer path and is not treated as the default.
        Return IsVariableFilterLibraryCategoryNode(node) AndAlso
               String.Equals(BuildVariableFilterLibraryCategoryPath(node), ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetVariableFilterLibraryCategoryNodeForMenu(ByVal node As TreeListNode) As TreeListNode
        If node Is Nothing Then Return Nothing
        If IsVariableFilterLibraryFilterNode(node) Then Return node.ParentNode
        Return node
    End Function

    ''' <summary>
    ''' Returns "" for cancel, for a blank name, or for a name containing a backslash. Callers treat
    ''' "" as "do nothing". The backslash is refused because category paths are joined with "\" in
    ''' BuildVariableFilterLibraryCategoryPath.
    ''' </summary>
    Private Function PromptForVariableFilterLibraryCategoryName(ByVal prompt As String, ByVal title As String, Optional ByVal currentName As String = "") As String
        Dim input As New VDMInputBox With {.InputQuestion = prompt, .InputType = title, .InputValue = currentName}
        input.ShowDialog(Me)
        If input.Canceled Then Return ""

        Dim newName = If(input.InputValue, "").Trim()
        If newName = "" Then Return ""
        If newName.Contains("\") Then
            XtraMessageBox.Show("Category names cannot contain '\'.", "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If

        Return newName
    End Function

    ''' <summary>
    ''' Filter names are only trimmed. They are not checked for backslashes, since they never become
    ''' part of a category path.
    ''' </summary>
    Private Function PromptForVariableFilterLibraryFilterName(ByVal prompt As String, ByVal title As String) As String
        Dim input As New VDMInputBox With {.InputQuestion = prompt, .InputType = title}
        input.ShowDialog(Me)
        If input.Canceled Then Return ""

        Return If(input.InputValue, "").Trim()
    End Function

    ''' <summary>
    ''' Searches only the direct children of categoryNode and compares names trimmed and ignoring
    ''' case. For example, " Speed " matches an existing "speed". A null category or a blank name
    ''' finds nothing.
    ''' </summary>
    Private Function FindVariableFilterLibraryChildFilterNode(ByVal categoryNode As TreeListNode, ByVal filterName As String) As TreeListNode
        If categoryNode Is Nothing OrElse String.IsNullOrWhiteSpace(filterName) Then Return Nothing

        For Each childNode As TreeListNode In categoryNode.Nodes
            If IsVariableFilterLibraryFilterNode(childNode) Then
                Dim filter = TryCast(childNode.Tag, VDMVariableFilter)
                Dim childFilterName As String = If(filter Is Nothing, Convert.ToString(childNode.GetValue(variableFilterLibraryColumn)), filter.Name).Trim()
                If String.Equals(childFilterName, filterName.Trim(), StringComparison.OrdinalIgnoreCase) Then Return childNode
            End If
        Next

        Return Nothing
    End Function

    Private Sub AddVariableFilterLibraryFilter(ByVal categoryNode As TreeListNode)
        Try
            ' A filter can only be created inside a category. Nothing is added when the argument
            ' is empty space or a filter node.
            If Not IsVariableFilterLibraryCategoryNode(categoryNode) Then Return

            Dim filterName = PromptForVariableFilterLibraryFilterName("Enter a name for the new variable filter:", "New Variable Filter")
            If filterName = "" Then Return

            ' The duplicate check applies only to the target category, so the same filter name may
            ' exist in different categories.
            If FindVariableFilterLibraryChildFilterNode(categoryNode, filterName) IsNot Nothing Then
                XtraMessageBox.Show("A variable filter with that name already exists in this category.", "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim filter As New VDMVariableFilter With {
                .Name = filterName
            }

            ' The new filter is focused and selected so the property grid opens on it at once, and
            ' the tree is saved right away even though the filter holds only a name.
            Dim filterNode = AddVariableFilterLibraryFilterNode(categoryNode, filter)
            categoryNode.Expanded = True
            variableFilterLibraryTree.FocusedNode = filterNode
            SelectVariableFilterLibraryFilterNode(filterNode)
            SaveVariableFilterLibraryTreeFilters()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' parentCategoryNode may be Nothing, in which case the new category is added at the root
    ''' level. The duplicate check then looks among the root categories.
    ''' </summary>
    Private Sub AddVariableFilterLibraryCategory(ByVal parentCategoryNode As TreeListNode)
        Try
            Dim newCategoryName = PromptForVariableFilterLibraryCategoryName("Enter a name for the new variable filter category:", "Add Variable Filter Category")
            If newCategoryName = "" Then Return

            If FindVariableFilterLibraryChildCategoryNode(parentCategoryNode, newCategoryName) IsNot Nothing Then
                XtraMessageBox.Show("A category with that name already exists here.", "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim categoryNode = AddVariableFilterLibraryCategoryNode(newCategoryName, parentCategoryNode)
            If parentCategoryNode IsNot Nothing Then parentCategoryNode.Expanded = True
            variableFilterLibraryTree.FocusedNode = categoryNode
            SaveVariableFilterLibraryTreeFilters()
        Catch
        End Try
    End Sub

    Private Sub RenameVariableFilterLibraryCategory(ByVal categoryNode As TreeListNode)
        If Not IsVariableFilterLibraryCategoryNode(categoryNode) OrElse IsDefaultVariableFilterLibraryCategoryNode(categoryNode) Then Return

        Try
            Dim currentName = Convert.ToString(categoryNode.GetValue(variableFilterLibraryColumn)).Trim()
            Dim newName = PromptForVariableFilterLibraryCategoryName("Enter a new name for the variable filter category:", "Rename Variable Filter Category", currentName)
            ' Returning early on a case-only difference means renaming "Group" to "group" is
            ' ignored, matching the case-insensitive duplicate rules used elsewhere.
            If newName = "" OrElse String.Equals(newName, currentName, StringComparison.OrdinalIgnoreCase) Then Return

            ' Siblings are found through the category's parent, which is Nothing for a root
            ' category.
            If FindVariableFilterLibraryChildCategoryNode(categoryNode.ParentNode, newName) IsNot Nothing Then
                XtraMessageBox.Show("A category with that name already exists here.", "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Only the displayed name changes. Paths of descendants pick up the new name
            ' automatically, because BuildVariableFilterLibraryCategoryPath reads ancestor names
            ' each time it runs.
            categoryNode.SetValue(variableFilterLibraryColumn, newName)
            SaveVariableFilterLibraryTreeFilters()
        Catch
        End Try
    End Sub

    Private Sub RemoveVariableFilterLibraryCategory(ByVal categoryNode As TreeListNode)
        If Not IsVariableFilterLibraryCategoryNode(categoryNode) OrElse IsDefaultVariableFilterLibraryCategoryNode(categoryNode) Then Return

        Try
            Dim categoryPath = BuildVariableFilterLibraryCategoryPath(categoryNode)
            If XtraMessageBox.Show(String.Format("Remove '{0}' and all saved categories/variable filters under it?", categoryPath), "Variable Filter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Return

            ' If the filter being edited lies anywhere inside the category being removed, the
            ' selection and the property grid are cleared first, so neither keeps pointing at a
            ' node that is about to leave the tree.
            If selectedVariableFilterLibraryNode IsNot Nothing AndAlso IsVariableFilterLibraryNodeDescendantOrSelf(selectedVariableFilterLibraryNode, categoryNode) Then
                selectedVariableFilterLibraryNode = Nothing
                PropertyGridVariableFilters.SelectedObject = Nothing
            End If

            RemoveVariableFilterLibraryTreeNode(categoryNode)
            ' The default category check runs after the removal and before saving, so the saved
            ' tree reflects its result.
            EnsureDefaultVariableFilterLibraryCategory()
            SaveVariableFilterLibraryTreeFilters()
        Catch
        End Try
    End Sub

    Private Sub RemoveVariableFilterLibraryFilter(ByVal filterNode As TreeListNode)
        If Not IsVariableFilterLibraryFilterNode(filterNode) Then Return

        Try
            ' The confirmation uses the node's displayed text rather than the VDMVariableFilter
            ' name.
            Dim filterName = Convert.ToString(filterNode.GetValue(variableFilterLibraryColumn)).Trim()
            If XtraMessageBox.Show(String.Format("Remove '{0}' from the variable filter library?", filterName), "Variable Filter Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Return

            If selectedVariableFilterLibraryNode Is filterNode Then
                selectedVariableFilterLibraryNode = Nothing
                PropertyGridVariableFilters.SelectedObject = Nothing
            End If
            RemoveVariableFilterLibraryTreeNode(filterNode)
            SaveVariableFilterLibraryTreeFilters()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when possibleParent is the node itself or any of its ancestors, found by
    ''' walking ParentNode links up to the root.
    ''' </summary>
    Private Function IsVariableFilterLibraryNodeDescendantOrSelf(ByVal node As TreeListNode, ByVal possibleParent As TreeListNode) As Boolean
        Dim current = node
        Do While current IsNot Nothing
            If current Is possibleParent Then Return True
            current = current.ParentNode
        Loop
        Return False
    End Function

    Private Sub RemoveVariableFilterLibraryTreeNode(ByVal node As TreeListNode)
        If node Is Nothing Then Return

        ' Root-level nodes live in the tree's own Nodes collection, and every other node in its
        ' parent's collection, so removal must go to the matching owner.
        If node.ParentNode Is Nothing Then
            variableFilterLibraryTree.Nodes.Remove(node)
        Else
            node.ParentNode.Nodes.Remove(node)
        End If
    End Sub

    Private Sub SelectVariableFilterLibraryFilterNode(ByVal node As TreeListNode)
        If IsVariableFilterLibraryFilterNode(node) Then
            ' Clearing lstVariableFilters keeps only one selection active, so the property grid
            ' and GlobalVars follow the library node instead.
            If lstVariableFilters IsNot Nothing AndAlso lstVariableFilters.SelectedIndex >= 0 Then
                lstVariableFilters.SelectedIndex = -1
            End If

            selectedVariableFilterLibraryNode = node
            Dim filter = CType(node.Tag, VDMVariableFilter)
            ' The grid edits the filter object held in the node's Tag directly, so changes made
            ' there show up in the library tree's data.
            GlobalVars.SelectedVariableFilter = filter
            SelectedVariableFilterName = filter.Name
            PropertyGridVariableFilters.SelectedObject = filter
        End If
    End Sub

    Private Function IsEditingVariableFilterLibraryFilter() As Boolean
        ' Returns True only while the grid still shows the exact filter object of the selected
        ' library node. Selecting something else in the grid makes this False even though the node
        ' field is still set.
        Return selectedVariableFilterLibraryNode IsNot Nothing AndAlso
               IsVariableFilterLibraryFilterNode(selectedVariableFilterLibraryNode) AndAlso
               PropertyGridVariableFilters IsNot Nothing AndAlso
               PropertyGridVariableFilters.SelectedObject Is selectedVariableFilterLibraryNode.Tag
    End Function

    ''' <summary>
    ''' Walks from the node up to the root, skipping filter nodes and putting each non-blank trimmed
    ''' category name in front. For example, a filter under B under A gives "A\B" before
    ''' normalization. A node with no category above it gives an empty path before normalization.
    ''' </summary>
    Private Function BuildVariableFilterLibraryCategoryPath(ByVal node As TreeListNode) As String
        If node Is Nothing Then Return ""

        Dim parts As New List(Of String)()
        Dim current = node
        Do While current IsNot Nothing
            If IsVariableFilterLibraryFilterNode(current) Then
                current = current.ParentNode
            Else
                Dim categoryName = Convert.ToString(current.GetValue(variableFilterLibraryColumn)).Trim()
                If categoryName <> "" Then
                    parts.Insert(0, categoryName)
                End If
                current = current.ParentNode
            End If
        Loop
        Return NormalizeParameterLibraryCategoryPath(String.Join("\", parts))
    End Function

    ''' <summary>
    ''' For no node, or a node whose category path comes out empty (for example a filter at the root
    ''' level), this falls back to the default category name.
    ''' </summary>
    Private Function GetVariableFilterLibraryCategoryNameForNode(ByVal node As TreeListNode) As String
        If node Is Nothing Then Return ParameterLibraryDefaultCategoryName
        Dim categoryNode = If(IsVariableFilterLibraryFilterNode(node), node.ParentNode, node)
        Dim categoryName = BuildVariableFilterLibraryCategoryPath(categoryNode)
        If categoryName = "" Then categoryName = ParameterLibraryDefaultCategoryName
        Return categoryName
    End Function

End Class
