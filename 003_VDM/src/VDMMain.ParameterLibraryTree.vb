' Builds and drives a tree of saved query parameters grouped under backslash-separated category
' paths. Storage documents are normalized first, then loaded into the tree, creating each category
' level on demand and tagging each parameter node with its ViewParameter. The mouse handlers share
' the drag node and the mouse-down point. A left press records them, a move past the system drag
' size starts a drag, and the drag events pick the drop category, call the move helpers and then
' save. A right-click builds a fresh context menu and turns off the tooltip while the menu is
' open; otherwise the tooltip shows a parameter's type and data type.
Option Compare Text

Imports System.IO
Imports System.Security.Principal
Imports DevExpress.PivotGrid
Imports DevExpress.Utils.Menu
Imports System.Data.SqlClient
Imports DevExpress.Data
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPivotGrid.Localization


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    Private updatingBeltalorParameterSettings As Boolean
    ''' <summary>
    ''' Image indexes used by category nodes and by GetParameterLibraryMenuImage; each must match a
    ''' position in the image collection those lookups use.
    ''' </summary>
    Private Const ParameterLibraryCategoryImageIndex As Integer = 47
    Private Const ParameterLibraryApplyMenuImageIndex As Integer = 41
    Private Const ParameterLibraryDeleteMenuImageIndex As Integer = 15
    Private Const ParameterLibraryRenameMenuImageIndex As Integer = 42

    ''' <summary>
    ''' Set on a left press only when a node is hit, and cleared as soon as a drag starts, so one
    ''' press starts at most one drag.
    ''' </summary>
    Private parameterLibraryDragNode As DevExpress.XtraTreeList.Nodes.TreeListNode
    ''' <summary>
    ''' Client point of the last left press; MouseMove measures against it to decide whether the
    ''' drag threshold has been passed.
    ''' </summary>
    Private parameterLibraryMouseDownLocation As Point
    ''' <summary>
    ''' The most recent right-click menu, kept so the next right-click can dispose it.
    ''' </summary>
    Private parameterLibraryContextMenu As ContextMenuStrip

    ''' <summary>
    ''' Fixes the document in place: null collections are replaced, both collections are normalized,
    ''' and each parameter category missing from the category list is appended. The list is
    ''' normalized again at the end so the appended names also go through deduplication. Example:
    ''' Categories {"Sales"} with parameter keys {"Sales", "Finance"} ends with "Finance" added
    ''' after "Sales", plus the default category.
    ''' </summary>
    Private Sub NormalizeParameterLibraryDocument(ByVal document As ParameterLibraryStorageDocument)
        If (document.Categories Is Nothing) Then
            document.Categories = New List(Of String)
        End If

        If (document.Parameters Is Nothing) Then
            document.Parameters = New Dictionary(Of String, List(Of ViewParameter))(StringComparer.OrdinalIgnoreCase)
        End If

        document.Categories = NormalizeParameterLibraryCategories(document.Categories)
        document.Parameters = NormalizeParameterLibraryParameters(document.Parameters)

        ' Categories is changed while Parameters.Keys is enumerated; these are different
        ' collections, so the enumeration stays valid. Copying into name keeps the lambda off the
        ' loop variable.
        For Each categoryName As String In document.Parameters.Keys
            Dim name As String = categoryName
            If (Not document.Categories.Any(Function(categoryPath) String.Equals(categoryPath, name, StringComparison.OrdinalIgnoreCase))) Then
                document.Categories.Add(name)
            End If
        Next

        document.Categories = NormalizeParameterLibraryCategories(document.Categories)
    End Sub

    ''' <summary>
    ''' Each entry is passed through the path normalizer, and results that are empty are dropped.
    ''' Distinct keeps the first spelling when two entries differ only by case. A null input yields
    ''' a list holding just the default category. The default is inserted at index 0 only when it is
    ''' absent; if it is already present, it keeps its position.
    ''' </summary>
    Private Function NormalizeParameterLibraryCategories(ByVal categories As IEnumerable(Of String)) As List(Of String)
        Dim normalizedCategories As List(Of String) = (From category As String In If(categories, Enumerable.Empty(Of String)())
                                                       Select NormalizeParameterLibraryCategoryPath(category)).Where(Function(category) category <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        If (Not normalizedCategories.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase))) Then
            normalizedCategories.Insert(0, ParameterLibraryDefaultCategoryName)
        End If

        Return normalizedCategories
    End Function

    ''' <summary>
    ''' Rebuilds the dictionary with case-insensitive keys and normalized paths. If two keys
    ''' normalize to the same path, the later one overwrites the earlier one rather than merging.
    ''' Null lists become empty lists, and null parameters or parameters with a blank name are
    ''' dropped. The lists are new, but the ViewParameter objects are the same instances. The
    ''' default category key is always present in the result.
    ''' </summary>
    Private Function NormalizeParameterLibraryParameters(ByVal libraryParameters As Dictionary(Of String, List(Of ViewParameter))) As Dictionary(Of String, List(Of ViewParameter))
        Dim normalizedParameters As New Dictionary(Of String, List(Of ViewParameter))(StringComparer.OrdinalIgnoreCase)
        If (libraryParameters IsNot Nothing) Then
            For Each pair As KeyValuePair(Of String, List(Of ViewParameter)) In libraryParameters
                Dim categoryPath As String = NormalizeParameterLibraryCategoryPath(pair.Key)
                If (categoryPath <> "") Then
                    normalizedParameters(categoryPath) = If(pair.Value, New List(Of ViewParameter)).Where(Function(parameter) parameter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(parameter.Name)).ToList()
                End If
            Next
        End If

        If (Not normalizedParameters.ContainsKey(ParameterLibraryDefaultCategoryName)) Then
            normalizedParameters(ParameterLibraryDefaultCategoryName) = New List(Of ViewParameter)
        End If

        Return normalizedParameters
    End Function

    ''' <summary>
    ''' Adds nodes without clearing the tree first. Category levels are found or created by path,
    ''' but parameter nodes are appended with no duplicate check, so loading the same data twice
    ''' repeats the parameters. Does nothing when the tree is missing or disposed.
    ''' </summary>
    Private Sub LoadParameterLibraryParameterNodes(ByVal libraryParameters As Dictionary(Of String, List(Of ViewParameter)))
        If (parameterLibraryTree Is Nothing OrElse parameterLibraryTree.IsDisposed) Then
            Return
        End If

        If (libraryParameters Is Nothing) Then
            Return
        End If

        For Each pair As KeyValuePair(Of String, List(Of ViewParameter)) In libraryParameters
            Dim categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode = AddParameterLibraryCategoryPath(pair.Key)
            If (categoryNode Is Nothing) Then
                Continue For
            End If

            For Each parameter As ViewParameter In pair.Value
                AddParameterLibraryParameterNode(categoryNode, parameter)
            Next
        Next

        parameterLibraryTree.ExpandAll()
    End Sub

    ''' <summary>
    ''' Guarantees that a root node for the default category exists, using the same case-insensitive
    ''' lookup as the other category helpers.
    ''' </summary>
    Private Sub EnsureDefaultParameterLibraryCategory()
        If (parameterLibraryTree Is Nothing OrElse parameterLibraryTree.IsDisposed) Then
            Return
        End If

        If (FindParameterLibraryRootNode(ParameterLibraryDefaultCategoryName) Is Nothing) Then
            AddParameterLibraryCategoryNode(ParameterLibraryDefaultCategoryName)
        End If
    End Sub

    ''' <summary>
    ''' Root-only overload: skips blank names and names that already exist as a root category, so it
    ''' never creates a duplicate root.
    ''' </summary>
    Private Sub AddParameterLibraryCategoryNode(ByVal categoryName As String)
        If (String.IsNullOrWhiteSpace(categoryName)) Then
            Return
        End If

        If (FindParameterLibraryRootNode(categoryName) IsNot Nothing) Then
            Return
        End If

        AddParameterLibraryCategoryNode(categoryName, Nothing)
    End Sub

    ''' <summary>
    ''' Appends the trimmed name under parentNode, or at root level when parentNode is Nothing.
    ''' Callers do the duplicate check; returns Nothing for a blank name.
    ''' </summary>
    Private Function AddParameterLibraryCategoryNode(ByVal categoryName As String, ByVal parentNode As DevExpress.XtraTreeList.Nodes.TreeListNode) As DevExpress.XtraTreeList.Nodes.TreeListNode
        If (String.IsNullOrWhiteSpace(categoryName)) Then
            Return Nothing
        End If

        Dim categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode = parameterLibraryTree.AppendNode(New Object() {categoryName.Trim()}, parentNode)
        categoryNode.ImageIndex = ParameterLibraryCategoryImageIndex
        categoryNode.SelectImageIndex = ParameterLibraryCategoryImageIndex
        Return categoryNode
    End Function

    ''' <summary>
    ''' Walks the normalized path one segment at a time, reusing an existing child category or
    ''' creating it. For example, "Sales\Monthly" finds or creates root "Sales", then finds or
    ''' creates "Monthly" under it, and returns the "Monthly" node. An empty normalized path returns
    ''' Nothing, and callers skip that category.
    ''' </summary>
    Private Function AddParameterLibraryCategoryPath(ByVal categoryPath As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim normalizedCategoryPath As String = NormalizeParameterLibraryCategoryPath(categoryPath)
        If (normalizedCategoryPath = "") Then
            Return Nothing
        End If

        Dim currentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        For Each categoryName As String In normalizedCategoryPath.Split("\"c)
            Dim existingNode As DevExpress.XtraTreeList.Nodes.TreeListNode = FindParameterLibraryChildCategoryNode(currentNode, categoryName)
            If (existingNode Is Nothing) Then
                existingNode = AddParameterLibraryCategoryNode(categoryName, currentNode)
            End If

            currentNode = existingNode
        Next

        Return currentNode
    End Function

    ''' <summary>
    ''' The node shows the normalized name, or the raw name when normalization yields "". Tag holds
    ''' the ViewParameter itself, which the tooltip and selection code read back from the node.
    ''' </summary>
    Private Function AddParameterLibraryParameterNode(ByVal categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal parameter As ViewParameter) As DevExpress.XtraTreeList.Nodes.TreeListNode
        If (categoryNode Is Nothing OrElse parameter Is Nothing) Then
            Return Nothing
        End If

        Dim parameterName As String = NormalizeAdvancedQueryParameterName(parameter.Name)
        If (parameterName = "") Then
            parameterName = parameter.Name
        End If

        Dim parameterNode As DevExpress.XtraTreeList.Nodes.TreeListNode = parameterLibraryTree.AppendNode(New Object() {parameterName}, categoryNode)
        Dim imageIndex As Integer = GetAdvancedQueryParameterNodeImageIndex(parameter)
        parameterNode.ImageIndex = imageIndex
        parameterNode.SelectImageIndex = imageIndex
        parameterNode.Tag = parameter
        Return parameterNode
    End Function

    ''' <summary>
    ''' Turns the stored type into a display label, ignoring case. For example, "date time picker"
    ''' becomes "Date Picker". The IN variants and unknown types keep their stored, trimmed text. A
    ''' null parameter yields "".
    ''' </summary>
    Private Function GetParameterLibraryParameterTypeText(ByVal parameter As ViewParameter) As String
        Dim typeText As String = If(parameter?.Type, "").Trim()
        If (typeText = "") Then
            Return ""
        End If

        Select Case typeText.ToUpperInvariant()
            Case "VALUE"
                Return "Value"
            Case "COMBOBOX"
                Return "Combobox"
            Case "IN", "IN NO PARENTHESIS"
                Return typeText
            Case "DATE TIME PICKER", "DATE PICKER"
                Return "Date Picker"
            Case "OPEN DIALOG", "OPEN FILE DIALOG"
                Return "Open File Dialog"
            Case Else
                Return typeText
        End Select
    End Function

    ''' <summary>
    ''' Turns a .NET type name into a short label. For example, "System.Int64" becomes "Integer".
    ''' "None" yields "", so no data type line appears in the tooltip.
    ''' </summary>
    Private Function GetParameterLibraryParameterDataTypeText(ByVal parameter As ViewParameter) As String
        Dim dataTypeText As String = If(parameter?.DataType, "").Trim()
        If (dataTypeText = "") Then
            Return ""
        End If

        Select Case dataTypeText.ToUpperInvariant()
            Case "NONE"
                Return ""
            Case "SYSTEM.STRING"
                Return "String"
            Case "SYSTEM.INT16", "SYSTEM.INT32", "SYSTEM.INT64"
                Return "Integer"
            Case "SYSTEM.DECIMAL", "SYSTEM.DOUBLE", "SYSTEM.SINGLE"
                Return "Decimal"
            Case "SYSTEM.DATETIME"
                Return "Date"
            Case "SYSTEM.BOOLEAN"
                Return "Boolean"
            Case Else
                ' Unlisted System types lose only the prefix; for example, "System.Guid" becomes
                ' "Guid". Other text is returned trimmed.
                If (dataTypeText.StartsWith("System.", StringComparison.OrdinalIgnoreCase)) Then
                    Return dataTypeText.Substring("System.".Length)
                End If

                Return dataTypeText
        End Select
    End Function

    ''' <summary>
    ''' Shows a hint only over parameter nodes, with one line for each non-empty label; when both
    ''' labels are empty there is no hint. The node is passed as the hint's object, so moving to
    ''' another node is seen as a new hint. Errors are swallowed so hovering can never raise.
    ''' </summary>
    Private Sub ParameterLibraryToolTipController_GetActiveObjectInfo(ByVal sender As Object, ByVal e As DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventArgs)
        Try
            If (e.SelectedControl IsNot parameterLibraryTree) Then
                Return
            End If

            Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo = parameterLibraryTree.CalcHitInfo(e.ControlMousePosition)
            If (hitInfo Is Nothing OrElse hitInfo.Node Is Nothing OrElse Not IsParameterLibraryParameterNode(hitInfo.Node)) Then
                Return
            End If

            Dim parameter As ViewParameter = TryCast(hitInfo.Node.Tag, ViewParameter)
            Dim typeText As String = GetParameterLibraryParameterTypeText(parameter)
            Dim dataTypeText As String = GetParameterLibraryParameterDataTypeText(parameter)
            If (typeText = "" AndAlso dataTypeText = "") Then
                Return
            End If

            Dim tooltipLines As New List(Of String)
            If (typeText <> "") Then
                tooltipLines.Add(String.Format("Type: {0}", typeText))
            End If

            If (dataTypeText <> "") Then
                tooltipLines.Add(String.Format("Datatype: {0}", dataTypeText))
            End If

            e.Info = New DevExpress.Utils.ToolTipControlInfo(hitInfo.Node, String.Join(Environment.NewLine, tooltipLines))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Root-level lookup by a single category name; a blank name returns Nothing.
    ''' </summary>
    Private Function FindParameterLibraryRootNode(ByVal categoryName As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        If (String.IsNullOrWhiteSpace(categoryName)) Then
            Return Nothing
        End If

        Return FindParameterLibraryChildCategoryNode(Nothing, categoryName)
    End Function

    ''' <summary>
    ''' Searches only the direct children of parentNode, or the root nodes when parentNode is
    ''' Nothing. Parameter nodes are skipped so a parameter whose text equals a category name never
    ''' matches. Compares the column text with the trimmed name, ignoring case, and returns the
    ''' first match.
    ''' </summary>
    Private Function FindParameterLibraryChildCategoryNode(ByVal parentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal categoryName As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        If (String.IsNullOrWhiteSpace(categoryName)) Then
            Return Nothing
        End If

        Dim nodes As DevExpress.XtraTreeList.Nodes.TreeListNodes = If(parentNode Is Nothing, parameterLibraryTree.Nodes, parentNode.Nodes)
        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In nodes
            If (IsParameterLibraryParameterNode(node)) Then
                Continue For
            End If

            Dim nodeCategoryName As String = Convert.ToString(node.GetValue(parameterLibraryColumn))
            If (String.Equals(nodeCategoryName, categoryName.Trim(), StringComparison.OrdinalIgnoreCase)) Then
                Return node
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Read-only version of AddParameterLibraryCategoryPath: it creates nothing and returns Nothing
    ''' at the first missing segment, so "Sales\Weekly" is not found when only "Sales" exists.
    ''' </summary>
    Private Function FindParameterLibraryCategoryNode(ByVal categoryPath As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim normalizedCategoryPath As String = NormalizeParameterLibraryCategoryPath(categoryPath)
        If (normalizedCategoryPath = "") Then
            Return Nothing
        End If

        Dim currentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        For Each categoryName As String In normalizedCategoryPath.Split("\"c)
            currentNode = FindParameterLibraryChildCategoryNode(currentNode, categoryName)
            If (currentNode Is Nothing) Then
                Return Nothing
            End If
        Next

        Return currentNode
    End Function

    ''' <summary>
    ''' Re-applies the default splitter position whenever the split container changes size.
    ''' </summary>
    Private Sub ParameterListLibrarySplitSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ApplyDefaultParameterLibrarySplitter()
    End Sub

    Private Sub ParameterLibraryTree_FocusedNodeChanged(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.FocusedNodeChangedEventArgs)
        ' While updatingBeltalorParameterSettings is set, focus changes do not reselect a
        ' parameter.
        If (updatingBeltalorParameterSettings) Then
            Return
        End If

        Try
            ' Only parameter nodes trigger a selection; focusing a category does nothing here.
            If (Not IsParameterLibraryParameterNode(e.Node)) Then
                Return
            End If

            SelectParameterLibraryParameterNode(e.Node)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The stored location and drag node are reset before the hit test, so a press on empty space
    ''' cannot start a drag from a node left over from an earlier press. Setting FocusedNode raises
    ''' no change event when the node is already focused, so the explicit select call still runs the
    ''' selection for a repeated click.
    ''' </summary>
    Private Sub ParameterLibraryTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            Try
                parameterLibraryMouseDownLocation = e.Location
                parameterLibraryDragNode = Nothing
                Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo = parameterLibraryTree.CalcHitInfo(e.Location)
                If (hitInfo Is Nothing OrElse hitInfo.Node Is Nothing) Then
                    Return
                End If

                parameterLibraryTree.FocusedNode = hitInfo.Node
                parameterLibraryDragNode = hitInfo.Node
                If (IsParameterLibraryParameterNode(hitInfo.Node)) Then
                    SelectParameterLibraryParameterNode(hitInfo.Node)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ParameterLibraryTree_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left AndAlso parameterLibraryDragNode IsNot Nothing) Then
            Try
                ' Movement smaller than SystemInformation.DragSize on both axes is ignored. For
                ' example, with a 4x4 size, a press at (10,10) and a move to (12,13) returns,
                ' while a move to (15,10) starts the drag.
                If (Math.Abs(e.X - parameterLibraryMouseDownLocation.X) < SystemInformation.DragSize.Width AndAlso Math.Abs(e.Y - parameterLibraryMouseDownLocation.Y) < SystemInformation.DragSize.Height) Then
                    Return
                End If

                Dim nodeToDrag As DevExpress.XtraTreeList.Nodes.TreeListNode = parameterLibraryDragNode
                ' Cleared before DoDragDrop, which blocks until the drop ends, so later MouseMove
                ' events cannot start a second drag.
                parameterLibraryDragNode = Nothing
                parameterLibraryTree.DoDragDrop(nodeToDrag, DragDropEffects.Move)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The menu depends on what was clicked. A parameter node gets apply and remove. A category
    ''' node or empty space gets Add Category or Add Subcategory, depending on whether
    ''' GetParameterLibraryCategoryNodeForMenu returned a category. A category node also gets
    ''' rename, remove and New Parameter, and rename and remove are disabled for the default
    ''' category.
    ''' </summary>
    Private Sub ParameterLibraryTree_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            Try
                Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo = parameterLibraryTree.CalcHitInfo(e.Location)
                Dim node As DevExpress.XtraTreeList.Nodes.TreeListNode = If(hitInfo Is Nothing, Nothing, hitInfo.Node)
                ' The menu from the previous right-click is released before a new one is built.
                parameterLibraryContextMenu?.Dispose()
                Dim menu As New ContextMenuStrip()
                parameterLibraryContextMenu = menu
                If (node IsNot Nothing) Then
                    parameterLibraryTree.FocusedNode = node
                End If

                If (IsParameterLibraryParameterNode(node)) Then
                    SelectParameterLibraryParameterNode(node)
                    Dim applyToCurrentViewItem As New ToolStripMenuItem("Add/Update Current View Parameter", GetParameterLibraryMenuImage(ParameterLibraryApplyMenuImageIndex))
                    AddHandler applyToCurrentViewItem.Click, AddressOf ApplySelectedParameterLibraryParameterToCurrentView
                    menu.Items.Add(applyToCurrentViewItem)

                    Dim deleteItem As New ToolStripMenuItem("Remove from Library", GetParameterLibraryMenuImage(ParameterLibraryDeleteMenuImageIndex))
                    AddHandler deleteItem.Click, AddressOf DeleteSelectedParameterLibraryParameterNodes
                    menu.Items.Add(deleteItem)
                End If

                Dim categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode = GetParameterLibraryCategoryNodeForMenu(node)
                If (Not IsParameterLibraryParameterNode(node)) Then
                    Dim newCategoryItem As New ToolStripMenuItem(If(categoryNode Is Nothing, "Add Category", "Add Subcategory"), GetParameterMenuImage(5))
                    ' The lambdas capture categoryNode as it was when the menu was built, not the
                    ' focus at click time.
                    AddHandler newCategoryItem.Click, Sub() AddParameterLibraryCategory(categoryNode)
                    menu.Items.Add(newCategoryItem)
                End If

                If (node IsNot Nothing AndAlso Not IsParameterLibraryParameterNode(node)) Then
                    Dim renameCategoryItem As New ToolStripMenuItem("Rename Category", GetParameterLibraryMenuImage(ParameterLibraryRenameMenuImageIndex))
                    renameCategoryItem.Enabled = Not IsDefaultParameterLibraryCategoryNode(node)
                    AddHandler renameCategoryItem.Click, AddressOf RenameSelectedParameterLibraryCategory
                    menu.Items.Add(renameCategoryItem)

                    Dim deleteCategoryItem As New ToolStripMenuItem("Remove Category", GetParameterLibraryMenuImage(ParameterLibraryDeleteMenuImageIndex))
                    deleteCategoryItem.Enabled = Not IsDefaultParameterLibraryCategoryNode(node)
                    AddHandler deleteCategoryItem.Click, AddressOf DeleteSelectedParameterLibraryCategory
                    menu.Items.Add(deleteCategoryItem)
                    menu.Items.Add(New ToolStripSeparator())

                    Dim addParameterItem As New ToolStripMenuItem("New Parameter", GetParameterMenuImage(5))
                    AddHandler addParameterItem.Click, Sub() AddParameterLibraryParameter(categoryNode)
                    menu.Items.Add(addParameterItem)
                End If

                ' The hint is hidden and the tooltip turned off so it cannot cover the menu; the
                ' Closed handler is attached here for the menu's close.
                Try
                    parameterLibraryToolTipController.HideHint()
                    parameterLibraryToolTipController.Active = False
                    AddHandler menu.Closed, AddressOf ParameterLibraryTree_PopupMenuClosed
                Catch ex As Exception

                End Try

                menu.Show(parameterLibraryTree, e.Location)
            Catch ex As Exception
                ' If building or showing the menu fails, the tooltip is turned back on so it is
                ' not left disabled.
                Try
                    parameterLibraryToolTipController.Active = True
                Catch
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Blocks the tree's built-in popup menu so only the ContextMenuStrip from MouseUp appears.
    ''' </summary>
    Private Sub ParameterLibraryTree_PopupMenuShowing(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.PopupMenuShowingEventArgs)
        Try
            e.Allow = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts only TreeListNode data that belongs to this tree, as checked by
    ''' GetParameterLibraryDragNode; any other data keeps the default effect.
    ''' </summary>
    Private Sub ParameterLibraryTree_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If (GetParameterLibraryDragNode(e.Data) IsNot Nothing) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Re-evaluated at each pointer position, so the cursor shows whether the category under it can
    ''' accept the node; any error shows no-drop.
    ''' </summary>
    Private Sub ParameterLibraryTree_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            Dim dragNode As DevExpress.XtraTreeList.Nodes.TreeListNode = GetParameterLibraryDragNode(e.Data)
            If (dragNode Is Nothing) Then
                e.Effect = DragDropEffects.None
                Return
            End If

            Dim categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode = GetParameterLibraryDropCategoryNode(e)
            e.Effect = If(CanDropParameterLibraryNode(dragNode, categoryNode), DragDropEffects.Move, DragDropEffects.None)
        Catch ex As Exception
            e.Effect = DragDropEffects.None
        End Try
    End Sub

    ''' <summary>
    ''' The drop target is checked again because it can differ from the last DragOver check.
    ''' EndUpdate is in Finally so the tree resumes painting even if a move throws. Focus, selection
    ''' and saving happen only when a move helper returned a node.
    ''' </summary>
    Private Sub ParameterLibraryTree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            Dim dragNode As DevExpress.XtraTreeList.Nodes.TreeListNode = GetParameterLibraryDragNode(e.Data)
            If (dragNode Is Nothing) Then
                Return
            End If

            Dim categoryNode As DevExpress.XtraTreeList.Nodes.TreeListNode = GetParameterLibraryDropCategoryNode(e)
            If (Not CanDropParameterLibraryNode(dragNode, categoryNode)) Then
                Return
            End If

            Dim movedNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
            parameterLibraryTree.BeginUpdate()
            Try
                If (IsParameterLibraryParameterNode(dragNode)) Then
                    movedNode = MoveParameterLibraryParameterNode(dragNode, categoryNode)
                Else
                    movedNode = MoveParameterLibraryCategoryNode(dragNode, categoryNode)
                End If
            Finally
                parameterLibraryTree.EndUpdate()
            End Try

            If (movedNode IsNot Nothing) Then
                If (movedNode.ParentNode IsNot Nothing) Then
                    movedNode.ParentNode.Expanded = True
                End If

                parameterLibraryTree.FocusedNode = movedNode
                If (IsParameterLibraryParameterNode(movedNode)) Then
                    SelectParameterLibraryParameterNode(movedNode)
                End If

                SaveParameterLibraryTreeParameters()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null data object, for non-node data, and for nodes owned by another
    ''' TreeList, so nodes cannot be dropped between trees.
    ''' </summary>
    Private Function GetParameterLibraryDragNode(ByVal data As IDataObject) As DevExpress.XtraTreeList.Nodes.TreeListNode
        If (data Is Nothing OrElse Not data.GetDataPresent(GetType(DevExpress.XtraTreeList.Nodes.TreeListNode))) Then
            Return Nothing
        End If

        Dim dragNode As DevExpress.XtraTreeList.Nodes.TreeListNode = TryCast(data.GetData(GetType(DevExpress.XtraTreeList.Nodes.TreeListNode)), DevExpress.XtraTreeList.Nodes.TreeListNode)
        If (dragNode Is Nothing OrElse dragNode.TreeList IsNot parameterLibraryTree) Then
            Return Nothing
        End If

        Return dragNode
    End Function

    Private Function GetParameterLibraryDropCategoryNode(ByVal e As DragEventArgs) As DevExpress.XtraTreeList.Nodes.TreeListNode
        ' DragEventArgs gives screen coordinates, so they are converted to client coordinates
        ' before the hit test.
        Dim clientPoint As Point = parameterLibraryTree.PointToClient(New Point(e.X, e.Y))
        Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo = parameterLibraryTree.CalcHitInfo(clientPoint)
        If (hitInfo Is Nothing OrElse hitInfo.Node Is Nothing) Then
            Return Nothing
        End If

        ' Dropping onto a parameter targets the category that contains it; dropping on empty space
        ' gives Nothing, which is passed on to CanDropParameterLibraryNode.
        If (IsParameterLibraryParameterNode(hitInfo.Node)) Then
            Return hitInfo.Node.ParentNode
        End If

        Return hitInfo.Node
    End Function

End Class
