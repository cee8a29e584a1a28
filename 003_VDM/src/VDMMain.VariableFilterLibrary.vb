' Keeps a library of saved variable filters in one JSON file under the configured variable-filters
' folder, and shows it as a tree of category folders that hold filter leaves. Every read goes
' through ReadVariableFilterLibraryDocument, which normalizes the document. Every write reads the
' current file first, replaces one part and rewrites the whole file, so categories and filters
' stay merged. The tree is rebuilt from storage by clearing it, adding the category paths in a
' fixed order and then hanging filter nodes under them. Mouse handlers focus and select filter
' nodes and start a move drag that carries the node, and a tooltip shows a filter's statement.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json
Imports System.IO

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' This name is joined to the folder from the settings, so moving that setting moves the
    ''' library file with it.
    ''' </summary>
    Private Const VariableFilterLibraryFileName As String = "variable-filter-library.json"
    Private Const VariableFilterLibraryFilterImageIndex As Integer = 45

    ''' <summary>
    ''' The tree has one column, and every node's value is its display text: a category segment or a
    ''' filter name.
    ''' </summary>
    Friend ReadOnly variableFilterLibraryTree As New TreeList
    Private ReadOnly variableFilterLibraryColumn As New TreeListColumn
    Private ReadOnly variableFilterLibraryToolTipController As New ToolTipController

    ''' <summary>
    ''' This is the node pressed at the last left MouseDown. MouseMove turns it into a drag once the
    ''' pointer has moved far enough, then clears it.
    ''' </summary>
    Private variableFilterLibraryDragNode As TreeListNode
    Private variableFilterLibraryMouseDownLocation As Point
    ''' <summary>
    ''' This flag is set by each document read. Saves check it so that a file that exists but could
    ''' not be parsed is never overwritten with an empty or partial document.
    ''' </summary>
    Private variableFilterLibraryReadFailed As Boolean

    Private Sub ConfigureVariableFilterLibraryTree()
        ' BeginUpdate is paired with EndUpdate in Finally, so the tree is not left with painting
        ' suspended if a setting throws.
        variableFilterLibraryTree.BeginUpdate()
        Try
            ' Clearing the columns first means running this setup again does not add the column
            ' twice.
            variableFilterLibraryTree.Columns.Clear()
            variableFilterLibraryTree.Columns.AddRange({
                variableFilterLibraryColumn
            })

            variableFilterLibraryTree.AllowDrop = True
            variableFilterLibraryTree.Dock = System.Windows.Forms.DockStyle.Fill
            variableFilterLibraryTree.Name = "variableFilterLibraryTree"
            variableFilterLibraryTree.OptionsBehavior.Editable = False
            variableFilterLibraryTree.OptionsFilter.FilterMode = CType(4, DevExpress.XtraTreeList.FilterMode)
            ' The auto-filter row stays visible even though column headers are hidden, so the user
            ' can still type to narrow the tree. Matching is done on display text.
            variableFilterLibraryTree.OptionsView.ShowAutoFilterRow = True
            variableFilterLibraryTree.OptionsView.ShowColumns = False
            variableFilterLibraryTree.OptionsView.ShowHorzLines = False
            variableFilterLibraryTree.OptionsView.ShowIndicator = False
            variableFilterLibraryTree.OptionsView.ShowVertLines = False
            ' Category and filter nodes both take their ImageIndex and SelectImageIndex from this
            ' shared image collection.
            variableFilterLibraryTree.SelectImageList = SVGCollectionDatatypes
            variableFilterLibraryTree.ToolTipController = variableFilterLibraryToolTipController
            variableFilterLibraryTree.UseDirectXPaint = DevExpress.Utils.DefaultBoolean.False

            variableFilterLibraryColumn.Caption = "Variable Filter"
            variableFilterLibraryColumn.FieldName = "VariableFilter"
            variableFilterLibraryColumn.FilterMode = ColumnFilterMode.DisplayText
            variableFilterLibraryColumn.MinWidth = 52
            variableFilterLibraryColumn.Name = "variableFilterLibraryColumn"
            variableFilterLibraryColumn.OptionsColumn.AllowEdit = False
            variableFilterLibraryColumn.OptionsColumn.AllowSort = False
            variableFilterLibraryColumn.Visible = True
            variableFilterLibraryColumn.VisibleIndex = 0
        Finally
            variableFilterLibraryTree.EndUpdate()
        End Try
    End Sub

    Private Sub RefreshVariableFilterLibraryFromStorage()
        Try
            If variableFilterLibraryTree Is Nothing OrElse variableFilterLibraryTree.IsDisposed Then
                Return
            End If
            ' Suspending updates stops the tree from repainting for each node while it is cleared
            ' and rebuilt.
            variableFilterLibraryTree.BeginUpdate()
            Try
                LoadVariableFilterLibraryCategories()
            Finally
                variableFilterLibraryTree.EndUpdate()
            End Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadVariableFilterLibraryCategories()
        If variableFilterLibraryTree Is Nothing OrElse variableFilterLibraryTree.IsDisposed Then
            Return
        End If

        ' The rebuild starts from an empty tree, so nothing from an earlier load is kept.
        variableFilterLibraryTree.Nodes.Clear()
        Dim librarySavedFilterCategories = ReadVariableFilterLibraryCategories()
        Dim libraryFilters = ReadVariableFilterLibraryFilters()

        ' A category that only appears as a key in the filter dictionary is still shown, even when
        ' the category list does not name it.
        For Each libraryCategory In libraryFilters.Keys
            If Not librarySavedFilterCategories.Any(Function(savedCategory) String.Equals(savedCategory, libraryCategory, StringComparison.OrdinalIgnoreCase)) Then
                librarySavedFilterCategories.Add(libraryCategory)
            End If
        Next

        If Not librarySavedFilterCategories.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            librarySavedFilterCategories.Insert(0, ParameterLibraryDefaultCategoryName)
            SaveVariableFilterLibraryCategories(librarySavedFilterCategories)
        End If

        ' Paths are normalized, blanks dropped and duplicates removed case-insensitively. They are
        ' ordered with the default category first, then by depth, then by name. Example: "B",
        ' "A\X", "A" and the default sort to the default, "A", "B", "A\X", so root folders appear
        ' in that order.
        For Each librarySavedCategory In (
            From savedCategory In librarySavedFilterCategories.Select(Function(category) NormalizeParameterLibraryCategoryPath(category)).Where(Function(category) category <> "").Distinct(StringComparer.OrdinalIgnoreCase)
            Order By If(String.Equals(savedCategory, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase), 0, 1), savedCategory.Split("\"c).Length, savedCategory
        )
            ' Each path reuses existing segment nodes and creates missing ones, so "A\X" ends up
            ' under the same "A" node as the path "A".
            AddVariableFilterLibraryCategoryPath(librarySavedCategory)
        Next

        ' Filter nodes are added last. Their category lookups then find the folders built above
        ' instead of creating new ones.
        LoadVariableFilterLibraryFilterNodes(libraryFilters)
    End Sub

    Private Function ReadVariableFilterLibraryCategories() As List(Of String)
        Return ReadVariableFilterLibraryDocument().Categories
    End Function

    ''' <summary>
    ''' Only the category list is replaced. The filters come from a fresh read of the file, so they
    ''' are written back unchanged.
    ''' </summary>
    Private Sub SaveVariableFilterLibraryCategories(ByVal categories As IEnumerable(Of String))
        Dim document = ReadVariableFilterLibraryDocument()
        document.Categories = NormalizeVariableFilterLibraryCategories(categories)
        SaveVariableFilterLibraryDocument(document)
    End Sub

    ''' <summary>
    ''' Blank or normalized-empty names are ignored. The file is written only when the category is
    ''' not already saved, case-insensitively.
    ''' </summary>
    Private Sub EnsureVariableFilterLibraryCategorySaved(ByVal categoryName As String)
        Dim librarySavedFilterCategory = NormalizeParameterLibraryCategoryPath(categoryName)
        If librarySavedFilterCategory = "" Then
            Return
        End If
        Dim librarySavedFilterCategories = ReadVariableFilterLibraryCategories()
        Dim hasSavedCategory = librarySavedFilterCategories.Any(Function(savedCategory) String.Equals(savedCategory, librarySavedFilterCategory, StringComparison.OrdinalIgnoreCase))
        If Not hasSavedCategory Then
            librarySavedFilterCategories.Add(librarySavedFilterCategory)
            SaveVariableFilterLibraryCategories(librarySavedFilterCategories)
        End If
    End Sub

    Private Function GetVariableFilterLibraryFolderPath() As String
        Return GlobalVars.VDMSettings.DefaultVariableFiltersDirectory
    End Function

    Private Function GetVariableFilterLibraryFilePath() As String
        Return Path.Combine(GetVariableFilterLibraryFolderPath(), VariableFilterLibraryFileName)
    End Function

    Private Function ReadVariableFilterLibraryFilters() As Dictionary(Of String, List(Of VDMVariableFilter))
        Return ReadVariableFilterLibraryDocument().Filters
    End Function

    Private Sub SaveVariableFilterLibraryFilters(ByVal libraryFilters As Dictionary(Of String, List(Of VDMVariableFilter)))
        Dim document = ReadVariableFilterLibraryDocument()
        document.Filters = NormalizeVariableFilterLibraryFilters(libraryFilters)
        For Each libraryCategory In document.Filters.Keys
            If Not document.Categories.Any(Function(savedCategory) String.Equals(savedCategory, libraryCategory, StringComparison.OrdinalIgnoreCase)) Then
                document.Categories.Add(libraryCategory)
            End If
        Next
        document.Categories = NormalizeVariableFilterLibraryCategories(document.Categories)
        SaveVariableFilterLibraryDocument(document)
    End Sub

    ''' <summary>
    ''' The flag is reset on every call, so it always describes the most recent read. A missing file
    ''' is not a failure and yields a new, empty document.
    ''' </summary>
    Private Function ReadVariableFilterLibraryDocument() As VariableFilterLibraryStorageDocument
        Dim document As VariableFilterLibraryStorageDocument = Nothing
        variableFilterLibraryReadFailed = False
        Try
            Dim libraryFileName = GetVariableFilterLibraryFilePath()
            If File.Exists(libraryFileName) Then
                document = JsonConvert.DeserializeObject(Of VariableFilterLibraryStorageDocument)(File.ReadAllText(libraryFileName))
            End If
        Catch ex As Exception
            variableFilterLibraryReadFailed = True
        End Try

        If document Is Nothing Then
            document = New VariableFilterLibraryStorageDocument()
        End If
        ' Normalizing here means callers never see null lists, and the default category is always
        ' present.
        NormalizeVariableFilterLibraryDocument(document)
        Return document
    End Function

    Private Sub SaveVariableFilterLibraryDocument(ByVal document As VariableFilterLibraryStorageDocument)
        Try
            ' The IOException is caught below and shown as a warning, so the user is told and the
            ' file is left as it was.
            If variableFilterLibraryReadFailed Then
                Throw New IOException("The variable filter library file could not be read, so it was not overwritten.")
            End If
            ' The document is normalized again because callers may have changed its lists after
            ' reading it.
            NormalizeVariableFilterLibraryDocument(document)
            Dim libraryFolder = GetVariableFilterLibraryFolderPath()
            If Not Directory.Exists(libraryFolder) Then
                Directory.CreateDirectory(libraryFolder)
            End If
            ' The whole file is rewritten as indented JSON. A failure to create the folder or
            ' write the file is reported to the user.
            File.WriteAllText(GetVariableFilterLibraryFilePath(), JsonConvert.SerializeObject(document, Formatting.Indented))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Variable Filter Library", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Null lists are replaced, then both parts are normalized. Filter keys missing from the
    ''' category list are appended, and the list is normalized once more to keep the default
    ''' category and remove duplicates.
    ''' </summary>
    Private Sub NormalizeVariableFilterLibraryDocument(ByVal document As VariableFilterLibraryStorageDocument)
        If document.Categories Is Nothing Then
            document.Categories = New List(Of String)()
        End If
        If document.Filters Is Nothing Then
            document.Filters = New Dictionary(Of String, List(Of VDMVariableFilter))(StringComparer.OrdinalIgnoreCase)
        End If
        document.Categories = NormalizeVariableFilterLibraryCategories(document.Categories)
        document.Filters = NormalizeVariableFilterLibraryFilters(document.Filters)
        For Each libraryCategory In document.Filters.Keys
            If Not document.Categories.Any(Function(savedCategory) String.Equals(savedCategory, libraryCategory, StringComparison.OrdinalIgnoreCase)) Then
                document.Categories.Add(libraryCategory)
            End If
        Next
        document.Categories = NormalizeVariableFilterLibraryCategories(document.Categories)
    End Sub

    ''' <summary>
    ''' Each entry is normalized, empty results are dropped, and duplicates are removed
    ''' case-insensitively, keeping the first spelling. The default category is inserted at index 0
    ''' when absent. Example: {"a", "A", ""} gives {default, "a"}.
    ''' </summary>
    Private Function NormalizeVariableFilterLibraryCategories(ByVal categories As IEnumerable(Of String)) As List(Of String)
        Dim normalized = (
            From category In If(categories Is Nothing, Enumerable.Empty(Of String)(), categories)
            Select normalizedCategory = NormalizeParameterLibraryCategoryPath(category)
            Where normalizedCategory <> ""
        ).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If Not normalized.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            normalized.Insert(0, ParameterLibraryDefaultCategoryName)
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' This always returns a new dictionary with case-insensitive keys, whatever comparer the
    ''' deserializer used. Null filters and filters with blank names are dropped. Keys that become
    ''' equal after normalizing collide, and the later entry replaces the earlier one. The default
    ''' key always exists, with an empty list if needed.
    ''' </summary>
    Private Function NormalizeVariableFilterLibraryFilters(ByVal libraryFilters As Dictionary(Of String, List(Of VDMVariableFilter))) As Dictionary(Of String, List(Of VDMVariableFilter))
        Dim normalized As New Dictionary(Of String, List(Of VDMVariableFilter))(StringComparer.OrdinalIgnoreCase)
        Dim normalizedName As String
        If libraryFilters IsNot Nothing Then
            For Each savedFilter In libraryFilters
                normalizedName = NormalizeParameterLibraryCategoryPath(savedFilter.Key)
                If normalizedName <> "" Then
                    normalized(normalizedName) = If(savedFilter.Value, New List(Of VDMVariableFilter)()).Where(Function(filter) filter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(filter.Name)).ToList()
                End If
            Next
        End If
        If Not normalized.ContainsKey(ParameterLibraryDefaultCategoryName) Then
            normalized(ParameterLibraryDefaultCategoryName) = New List(Of VDMVariableFilter)()
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Only Name and Statement are copied into a new instance, so edits to the copy do not reach
    ''' the stored filter.
    ''' </summary>
    Private Function CloneVariableFilter(ByVal filter As VDMVariableFilter) As VDMVariableFilter
        If filter Is Nothing Then
            Return Nothing
        End If

        Return New VDMVariableFilter() With {
            .Name = filter.Name,
            .Statement = filter.Statement
        }
    End Function

    ''' <summary>
    ''' Each key resolves to its folder node, which is created if no category path produced it. The
    ''' filter objects themselves are attached to their nodes as Tag.
    ''' </summary>
    Private Sub LoadVariableFilterLibraryFilterNodes(ByVal libraryFilters As Dictionary(Of String, List(Of VDMVariableFilter)))
        If variableFilterLibraryTree Is Nothing OrElse variableFilterLibraryTree.IsDisposed OrElse libraryFilters Is Nothing Then
            Return
        End If

        For Each savedFilter In libraryFilters
            Dim categoryNode = AddVariableFilterLibraryCategoryPath(savedFilter.Key)
            If categoryNode Is Nothing Then
                Continue For
            End If

            For Each filter In savedFilter.Value
                AddVariableFilterLibraryFilterNode(categoryNode, filter)
            Next
        Next

        ' The whole tree is expanded after every load, so filters are visible without opening
        ' folders.
        variableFilterLibraryTree.ExpandAll()
    End Sub

    Private Sub EnsureDefaultVariableFilterLibraryCategory()
        If variableFilterLibraryTree Is Nothing OrElse variableFilterLibraryTree.IsDisposed Then
            Return
        End If

        If FindVariableFilterLibraryRootNode(ParameterLibraryDefaultCategoryName) IsNot Nothing Then
            Return
        End If

        AddVariableFilterLibraryCategoryNode(ParameterLibraryDefaultCategoryName)
    End Sub

    ''' <summary>
    ''' This overload adds a root folder only when no root category with that name exists yet.
    ''' </summary>
    Private Sub AddVariableFilterLibraryCategoryNode(ByVal categoryName As String)
        If String.IsNullOrWhiteSpace(categoryName) Then
            Return
        End If

        If FindVariableFilterLibraryRootNode(categoryName) IsNot Nothing Then
            Return
        End If

        AddVariableFilterLibraryCategoryNode(categoryName, Nothing)
    End Sub

    Private Function AddVariableFilterLibraryCategoryNode(ByVal categoryName As String, ByVal parentNode As TreeListNode) As TreeListNode
        If String.IsNullOrWhiteSpace(categoryName) Then
            Return Nothing
        End If

        ' The value stored is the trimmed name. Lookups compare against it, trimmed and
        ' case-insensitively.
        Dim node = variableFilterLibraryTree.AppendNode(New Object() {
            categoryName.Trim()
        }, parentNode)

        node.ImageIndex = ParameterLibraryCategoryImageIndex
        node.SelectImageIndex = ParameterLibraryCategoryImageIndex
        Return node
    End Function

    Private Function AddVariableFilterLibraryCategoryPath(ByVal categoryPath As String) As TreeListNode
        Dim relativePath = NormalizeParameterLibraryCategoryPath(categoryPath)
        If relativePath = "" Then
            Return Nothing
        End If

        Dim currentNode As TreeListNode = Nothing
        ' Path segments are split on backslashes. Each step looks for the segment under the
        ' current node, starting at the roots, and creates it if missing. The last segment's node
        ' is returned.
        For Each categoryName In relativePath.Split("\"c)
            Dim existingNode = FindVariableFilterLibraryChildCategoryNode(currentNode, categoryName)
            currentNode = If(existingNode Is Nothing, AddVariableFilterLibraryCategoryNode(categoryName, currentNode), existingNode)
        Next

        Return currentNode
    End Function

    Private Function AddVariableFilterLibraryFilterNode(ByVal categoryNode As TreeListNode, ByVal filter As VDMVariableFilter) As TreeListNode
        If categoryNode Is Nothing OrElse filter Is Nothing OrElse String.IsNullOrWhiteSpace(filter.Name) Then
            Return Nothing
        End If

        Dim node = variableFilterLibraryTree.AppendNode(New Object() {
            filter.Name.Trim()
        }, categoryNode)

        node.ImageIndex = VariableFilterLibraryFilterImageIndex
        node.SelectImageIndex = VariableFilterLibraryFilterImageIndex
        ' The Tag holds the library's own filter instance, which the tooltip and selection code
        ' read back.
        node.Tag = filter
        Return node
    End Function

    Private Sub VariableFilterLibraryToolTipController_GetActiveObjectInfo(ByVal sender As Object, ByVal e As ToolTipControllerGetActiveObjectInfoEventArgs)
        Try
            If e.SelectedControl IsNot variableFilterLibraryTree Then
                Return
            End If

            Dim hitInfo = variableFilterLibraryTree.CalcHitInfo(e.ControlMousePosition)
            ' Only filter nodes get a tooltip. Folders and empty space show nothing.
            If hitInfo Is Nothing OrElse hitInfo.Node Is Nothing OrElse Not IsVariableFilterLibraryFilterNode(hitInfo.Node) Then
                Return
            End If

            Dim filter = TryCast(hitInfo.Node.Tag, VDMVariableFilter)
            Dim statement = (If(filter?.Statement, "")).Trim()
            If statement = "" Then
                Return
            End If

            ' Long statements are cut to 300 characters plus "...". For example, a 450-character
            ' statement shows 303 characters.
            If statement.Length > 300 Then
                statement = statement.Substring(0, 300) + "..."
            End If

            ' The info is keyed by the node, so the tooltip belongs to the hovered filter.
            e.Info = New ToolTipControlInfo(
                hitInfo.Node,
                statement
            )
        Catch ex As Exception

        End Try
    End Sub

    Private Function FindVariableFilterLibraryRootNode(ByVal categoryName As String) As TreeListNode
        If String.IsNullOrWhiteSpace(categoryName) Then
            Return Nothing
        End If

        Return FindVariableFilterLibraryChildCategoryNode(Nothing, categoryName)
    End Function

    ''' <summary>
    ''' Filter nodes are skipped, so a filter whose name matches a folder name is never taken for
    ''' that folder. Names are compared trimmed and case-insensitively.
    ''' </summary>
    Private Function FindVariableFilterLibraryChildCategoryNode(ByVal parentNode As TreeListNode, ByVal categoryName As String) As TreeListNode
        If String.IsNullOrWhiteSpace(categoryName) Then
            Return Nothing
        End If

        Dim nodes = If(parentNode Is Nothing, variableFilterLibraryTree.Nodes, parentNode.Nodes)
        For Each existingNode As TreeListNode In nodes
            If IsVariableFilterLibraryFilterNode(existingNode) Then
                Continue For
            End If

            Dim existingCategoryName = Convert.ToString(existingNode.GetValue(variableFilterLibraryColumn))
            If String.Equals(existingCategoryName, categoryName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return existingNode
            End If
        Next

        Return Nothing
    End Function

    Private Sub VariableFilterListLibrarySplitSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ApplyDefaultVariableFilterLibrarySplitter()
    End Sub

    Private Sub VariableFilterLibraryTree_FocusedNodeChanged(ByVal sender As Object, ByVal e As FocusedNodeChangedEventArgs)
        Try
            Dim node = e.Node
            If Not IsVariableFilterLibraryFilterNode(node) Then
                Return
            End If

            ' Keyboard navigation selects filters through this handler. Folder nodes are ignored.
            SelectVariableFilterLibraryFilterNode(node)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VariableFilterLibraryTree_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Try
            ' The press point and drag candidate are reset on every left press, so an earlier
            ' press cannot start a drag later.
            variableFilterLibraryMouseDownLocation = e.Location
            variableFilterLibraryDragNode = Nothing

            Dim hitInfo = variableFilterLibraryTree.CalcHitInfo(e.Location)
            If hitInfo Is Nothing OrElse hitInfo.Node Is Nothing Then
                Return
            End If

            variableFilterLibraryTree.FocusedNode = hitInfo.Node
            variableFilterLibraryDragNode = hitInfo.Node
            ' Focusing a node that is already focused raises no change event, so a filter is
            ' selected here directly. Clicking it again still applies it.
            If IsVariableFilterLibraryFilterNode(hitInfo.Node) Then
                SelectVariableFilterLibraryFilterNode(hitInfo.Node)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VariableFilterLibraryTree_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse variableFilterLibraryDragNode Is Nothing Then
            Return
        End If

        Try
            Dim diffX = Math.Abs(e.X - variableFilterLibraryMouseDownLocation.X)
            Dim diffY = Math.Abs(e.Y - variableFilterLibraryMouseDownLocation.Y)
            ' A drag starts only once the pointer moves at least the system drag size along either
            ' axis. For example, with a 4×4 size, a move of 3 pixels right and 2 pixels down does
            ' nothing, while 4 pixels right starts the drag.
            If diffX < SystemInformation.DragSize.Width AndAlso diffY < SystemInformation.DragSize.Height Then
                Return
            End If

            Dim nodeToDrag = variableFilterLibraryDragNode
            ' The candidate is cleared before DoDragDrop, so one press starts at most one drag.
            ' The node itself is the drag data, offered as a move.
            variableFilterLibraryDragNode = Nothing
            variableFilterLibraryTree.DoDragDrop(nodeToDrag, DragDropEffects.Move)
        Catch ex As Exception

        End Try
    End Sub

End Class
