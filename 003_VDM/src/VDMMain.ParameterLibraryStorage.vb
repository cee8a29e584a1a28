' Builds and maintains the parameter-library panel of the main form, along with a few ribbon and
' editor layout tweaks. The library is a JSON document in the default parameters folder, holding a
' category list, parameters grouped by category, and a revision value.
' ReadParameterLibraryDocument is the single entry point for reading it, and every save method
' re-reads the document, replaces one section, and commits through SaveParameterLibraryDocument.
' The field parameterLibraryRevision tracks the revision last loaded or committed and is passed
' back to the store on each commit. SetupParameterLibraryLayout must run before the tree is filled
' by RefreshParameterLibraryFromStorage, and its event handlers are wired only once.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json.Linq

Partial Public Class VDMMain
    Inherits RibbonForm

#Region "ParameterList_IS_DevExpress"
    ''' <summary>
    ''' Category that LoadParameterLibraryCategories adds, and saves, whenever it is missing from
    ''' storage; it always sorts first in the tree.
    ''' </summary>
    Private Const ParameterLibraryDefaultCategoryName As String = "Default"
    Private Const ParameterLibraryFileName As String = "parameter-library.json"
    ''' <summary>
    ''' Revision of the library as last loaded into the tree or committed from this form. It is the
    ''' fallback expected revision when a document carries none.
    ''' </summary>
    Private parameterLibraryRevision As String

    Private parameterPagesHeaderLayout As System.Windows.Forms.TableLayoutPanel
    Private parameterListLibrarySplit As DevExpress.XtraEditors.SplitContainerControl
    Private parameterLibraryGroup As DevExpress.XtraEditors.GroupControl
    Friend ReadOnly parameterLibraryTree As New DevExpress.XtraTreeList.TreeList
    Private ReadOnly parameterLibraryColumn As New DevExpress.XtraTreeList.Columns.TreeListColumn
    Private ReadOnly parameterLibraryToolTipController As New DevExpress.Utils.ToolTipController
    ''' <summary>
    ''' Position of the save icon inside SVGParametersImageCollection. A negative value means the
    ''' icon has not been added yet.
    ''' </summary>
    Private parameterSaveMenuImageIndex As Integer
#End Region

    Friend ChkAutoDetectAceDataTypes As BarCheckItem

    ''' <summary>
    ''' Creates the check item on first use, then recomputes its visibility. If setup leaves the
    ''' item Nothing, the apply step exits without doing anything.
    ''' </summary>
    Friend Sub UpdateAceDataTypeOptionVisibility()
        If ChkAutoDetectAceDataTypes Is Nothing Then
            SetupAutoDetectAceDataTypesOption()
        End If

        ApplyAutoDetectAceDataTypesVisibility()
    End Sub

    Private Sub ApplyAutoDetectAceDataTypesVisibility()
        If ChkAutoDetectAceDataTypes Is Nothing Then
            Exit Sub
        End If

        Dim shouldShow As Boolean = False

        Try
            ' Any failure while resolving the selected connection falls through to the catch, so
            ' the option stays hidden.
            Dim currentConnection = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            If currentConnection IsNot Nothing AndAlso currentConnection.DConnection IsNot Nothing Then
                Dim connectionTypeName As String = ""
                ' ReturnType may throw or return blank; either way the code falls back to the
                ' connection's Type property, and to an empty string when that is Nothing.
                Try
                    connectionTypeName = CStr(currentConnection.DConnection.ReturnType())
                Catch ex As Exception
                    connectionTypeName = ""
                End Try

                If String.IsNullOrWhiteSpace(connectionTypeName) Then
                    connectionTypeName = If(currentConnection.DConnection.Type, "")
                End If

                ' The item is shown only when the type name equals this exact name, ignoring case.
                ' Any other type, or a missing connection, hides it.
                shouldShow = String.Equals(connectionTypeName, "InterProse ACE", StringComparison.OrdinalIgnoreCase)
            End If
        Catch ex As Exception
        End Try

        ChkAutoDetectAceDataTypes.Visibility = If(shouldShow, BarItemVisibility.Always, BarItemVisibility.Never)
    End Sub

    Private Sub SetupAdvancedQueryWordWrapButton()
        ' The designer guard keeps runtime-only setup out of the forms designer. The button starts
        ' checked, so word wrap is on until the user toggles it.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime OrElse chkAdvQueryWordWrap Is Nothing Then Exit Sub

        chkAdvQueryWordWrap.Hint = "Toggle word wrap in the Advanced Query SQL editor."
        chkAdvQueryWordWrap.Checked = True

        Try
            ' An image assigned earlier is kept. A failure to build the fallback SVG is ignored
            ' and leaves the button without an icon.
            If chkAdvQueryWordWrap.ImageOptions.SvgImage Is Nothing Then
                chkAdvQueryWordWrap.ImageOptions.SvgImage = CreateSvgImage("<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32""><path fill=""#0078D4"" d=""M4 6h24v3H4zM4 13h17c3.9 0 7 3.1 7 7s-3.1 7-7 7h-3v-3h3c2.2 0 4-1.8 4-4s-1.8-4-4-4H4zM4 20h12v3H4z""/><path fill=""#0078D4"" d=""M17 18l-6 4 6 4z""/></svg>")
            End If
        Catch ex As Exception
        End Try

        ' Pushes the checked state set above into the editor.
        ApplyAdvancedQueryWordWrap()
    End Sub

    Private Shared Function CreateSvgImage(ByVal svg As String) As DevExpress.Utils.Svg.SvgImage
        ' The markup is turned into UTF-8 bytes and parsed from an in-memory stream, so no file is
        ' involved.
        Using stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(svg))
            Return DevExpress.Utils.Svg.SvgImage.FromStream(stream)
        End Using
    End Function

    Private Sub SetupBuilderChatEntryPoint()
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime OrElse BtnOpenBridgit Is Nothing Then Exit Sub
        BtnOpenBridgit.Visibility = BarItemVisibility.Always
        BtnOpenBridgit.Caption = "Ask Bridgit"
        BtnOpenBridgit.Hint = ""
    End Sub

    Private Sub InitializeAdvancedQueryFilesMirror()
        ' Having a column already marks the tree as configured, so repeat calls do nothing and the
        ' column is not added twice.
        If tvAdvQueryFiles.Columns.Count > 0 Then Exit Sub

        tvAdvQueryFiles.Name = "tvAdvQueryFiles"
        tvAdvQueryFiles.OptionsFilter.FilterMode = DevExpress.XtraTreeList.FilterMode.Smart
        tvAdvQueryFiles.OptionsView.ShowAutoFilterRow = True
        tvAdvQueryFiles.OptionsView.ShowColumns = False
        tvAdvQueryFiles.OptionsView.ShowHorzLines = False
        tvAdvQueryFiles.OptionsView.ShowIndicator = False
        tvAdvQueryFiles.OptionsView.ShowVertLines = False
        tvAdvQueryFiles.SelectImageList = SVGCollectionDatatypes
        tvAdvQueryFiles.StateImageList = SVGCollectionDatatypes
        tvAdvQueryFiles.UseDirectXPaint = DevExpress.Utils.DefaultBoolean.True
        tvAdvQueryFilesColumn.Caption = "Tables"
        tvAdvQueryFilesColumn.FieldName = "Tables"
        tvAdvQueryFilesColumn.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText
        tvAdvQueryFilesColumn.MinWidth = 52
        tvAdvQueryFilesColumn.Name = "tvAdvQueryFilesColumn"
        tvAdvQueryFilesColumn.OptionsColumn.AllowEdit = False
        tvAdvQueryFilesColumn.Visible = True
        tvAdvQueryFilesColumn.VisibleIndex = 0
        tvAdvQueryFiles.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {tvAdvQueryFilesColumn})
    End Sub

    Private Sub SetupParameterPagesHeaderLayout()
        ' The check on parameterPagesHeaderLayout makes this a one-time rearrangement. It also
        ' skips the work when any of the controls it moves is missing.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime OrElse
           PanelControl10 Is Nothing OrElse LabelControl17 Is Nothing OrElse txtNumberOfParameterPages Is Nothing OrElse
           parameterPagesHeaderLayout IsNot Nothing Then Exit Sub

        PanelControl10.SuspendLayout()
        Try
            ' The label and the page-count box are detached from the panel so they can be
            ' re-parented into the table cells below.
            PanelControl10.Controls.Remove(LabelControl17)
            PanelControl10.Controls.Remove(txtNumberOfParameterPages)

            parameterPagesHeaderLayout = New System.Windows.Forms.TableLayoutPanel() With {
                .ColumnCount = 4,
                .Dock = System.Windows.Forms.DockStyle.Fill,
                .Margin = System.Windows.Forms.Padding.Empty,
                .Padding = New System.Windows.Forms.Padding(8, 4, 8, 4),
                .RowCount = 1
            }

            ' The two outer 50% columns split the spare width evenly, and the two auto-size
            ' columns hold the label and box. This keeps the pair centred horizontally whatever
            ' the panel width.
            parameterPagesHeaderLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0F))
            parameterPagesHeaderLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
            parameterPagesHeaderLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
            parameterPagesHeaderLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0F))
            parameterPagesHeaderLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0F))

            LabelControl17.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Horizontal
            LabelControl17.Dock = System.Windows.Forms.DockStyle.Fill
            LabelControl17.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
            LabelControl17.Appearance.Options.UseTextOptions = True
            LabelControl17.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
            LabelControl17.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center

            txtNumberOfParameterPages.Dock = System.Windows.Forms.DockStyle.Fill
            txtNumberOfParameterPages.Margin = System.Windows.Forms.Padding.Empty
            ' A minimum width of 34 stops the filling dock from squeezing the box below a usable
            ' size.
            txtNumberOfParameterPages.MinimumSize = New System.Drawing.Size(34, 0)
            txtNumberOfParameterPages.Size = New System.Drawing.Size(34, txtNumberOfParameterPages.Height)

            parameterPagesHeaderLayout.Controls.Add(LabelControl17, 1, 0)
            parameterPagesHeaderLayout.Controls.Add(txtNumberOfParameterPages, 2, 0)

            PanelControl10.Controls.Add(parameterPagesHeaderLayout)
            ' Fixed height for the header strip, including the 4-pixel top and bottom padding.
            PanelControl10.Height = 32
        Finally
            ' Resuming in Finally keeps the panel from staying in suspended layout if any step
            ' above throws.
            PanelControl10.ResumeLayout(True)
        End Try
    End Sub

    Private Sub SetupParameterLibraryLayout()
        ' Skipped once parameterListLibrarySplit exists, so the controls are built and the
        ' handlers below are attached a single time.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime OrElse
           parameterListLibrarySplit IsNot Nothing OrElse splitContainerParameters Is Nothing OrElse ViewParameterListbox Is Nothing Then Exit Sub

        ConfigureParameterLibraryTree()
        parameterLibraryGroup = New DevExpress.XtraEditors.GroupControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Text = "Parameter Library",
            .Name = "parameterLibraryGroup"
        }
        parameterLibraryGroup.Controls.Add(parameterLibraryTree)
        ' Horizontal = False stacks the two panels vertically, with the parameter list on top and
        ' the library group underneath.
        parameterListLibrarySplit = New DevExpress.XtraEditors.SplitContainerControl() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Horizontal = False,
            .Name = "parameterListLibrarySplit"
        }
        ViewParameterListbox.Dock = System.Windows.Forms.DockStyle.Fill

        parameterListLibrarySplit.Panel1.Controls.Add(ViewParameterListbox)
        parameterListLibrarySplit.Panel2.Controls.Add(parameterLibraryGroup)
        ' Everything previously in the left panel is removed, and the new split becomes its only
        ' child.
        splitContainerParameters.Panel1.Controls.Clear()
        splitContainerParameters.Panel1.Controls.Add(parameterListLibrarySplit)

        AddHandler parameterListLibrarySplit.SizeChanged, AddressOf ParameterListLibrarySplitSizeChanged
        AddHandler parameterLibraryTree.FocusedNodeChanged, AddressOf ParameterLibraryTree_FocusedNodeChanged
        AddHandler parameterLibraryTree.MouseDown, AddressOf ParameterLibraryTree_MouseDown
        AddHandler parameterLibraryTree.MouseMove, AddressOf ParameterLibraryTree_MouseMove
        AddHandler parameterLibraryTree.MouseUp, AddressOf ParameterLibraryTree_MouseUp
        AddHandler parameterLibraryTree.DragEnter, AddressOf ParameterLibraryTree_DragEnter
        AddHandler parameterLibraryTree.DragOver, AddressOf ParameterLibraryTree_DragOver
        AddHandler parameterLibraryTree.DragDrop, AddressOf ParameterLibraryTree_DragDrop
        AddHandler parameterLibraryTree.DoubleClick, AddressOf ParameterLibraryTree_DoubleClick
        AddHandler parameterLibraryTree.PopupMenuShowing, AddressOf ParameterLibraryTree_PopupMenuShowing
        AddHandler parameterLibraryToolTipController.GetActiveObjectInfo, AddressOf ParameterLibraryToolTipController_GetActiveObjectInfo
    End Sub

    ''' <summary>
    ''' Runs between BeginUpdate and EndUpdate so the tree repaints once, after all the settings are
    ''' applied. EndUpdate sits in Finally so the tree cannot stay locked.
    ''' </summary>
    Private Sub ConfigureParameterLibraryTree()
        parameterLibraryTree.BeginUpdate()
        Try
            ' Clearing first makes repeat calls leave exactly one column.
            parameterLibraryTree.Columns.Clear()
            parameterLibraryTree.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {parameterLibraryColumn})
            parameterLibraryTree.AllowDrop = True
            parameterLibraryTree.Dock = System.Windows.Forms.DockStyle.Fill
            parameterLibraryTree.Name = "parameterLibraryTree"
            parameterLibraryTree.OptionsBehavior.Editable = False
            parameterLibraryTree.OptionsFilter.FilterMode = DevExpress.XtraTreeList.FilterMode.Smart
            parameterLibraryTree.OptionsView.ShowAutoFilterRow = True
            parameterLibraryTree.OptionsView.ShowColumns = False
            parameterLibraryTree.OptionsView.ShowHorzLines = False
            parameterLibraryTree.OptionsView.ShowIndicator = False
            parameterLibraryTree.OptionsView.ShowVertLines = False
            parameterLibraryTree.SelectImageList = SVGCollectionDatatypes
            parameterLibraryTree.ToolTipController = parameterLibraryToolTipController
            ' DirectX painting is turned off here, while the query-files tree turns it on.
            parameterLibraryTree.UseDirectXPaint = DevExpress.Utils.DefaultBoolean.False
            parameterLibraryColumn.Caption = "Filter"
            parameterLibraryColumn.FieldName = "Parameter"
            parameterLibraryColumn.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText
            parameterLibraryColumn.MinWidth = 52
            parameterLibraryColumn.Name = "parameterLibraryColumn"
            parameterLibraryColumn.OptionsColumn.AllowEdit = False
            ' Sorting is disabled, so nodes stay in the order LoadParameterLibraryCategories
            ' inserts them.
            parameterLibraryColumn.OptionsColumn.AllowSort = False
            parameterLibraryColumn.Visible = True
            parameterLibraryColumn.VisibleIndex = 0
        Finally
            parameterLibraryTree.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Swallows every exception. Because LoadParameterLibraryCategories clears the nodes before
    ''' reading storage, a failed read leaves the tree empty rather than stale.
    ''' </summary>
    Private Sub RefreshParameterLibraryFromStorage()
        Try
            If parameterLibraryTree Is Nothing OrElse parameterLibraryTree.IsDisposed Then Exit Sub

            parameterLibraryTree.BeginUpdate()
            Try
                LoadParameterLibraryCategories()
            Finally
                parameterLibraryTree.EndUpdate()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadParameterLibraryCategories()
        If parameterLibraryTree Is Nothing OrElse parameterLibraryTree.IsDisposed Then Exit Sub

        parameterLibraryTree.Nodes.Clear()
        Dim libraryDocument = ReadParameterLibraryDocument()
        ' Records the revision this tree was built from; later saves fall back to it and advance
        ' it.
        parameterLibraryRevision = libraryDocument.Revision
        Dim savedCategories = libraryDocument.Categories
        Dim libraryParameters = libraryDocument.Parameters
        ' Categories that only appear as keys in the parameters map are appended to the in-memory
        ' list. They are written back only when the Default branch below saves.
        For Each categoryName In libraryParameters.Keys
            If Not savedCategories.Any(Function(category) String.Equals(category, categoryName, StringComparison.OrdinalIgnoreCase)) Then
                savedCategories.Add(categoryName)
            End If
        Next

        ' When Default is missing, it is inserted at the front and saved at once with the revision
        ' just read. Because parameterLibraryRevision already equals that revision, the save moves
        ' the field to the new revision.
        If Not savedCategories.Any(Function(category) String.Equals(category, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            savedCategories.Insert(0, ParameterLibraryDefaultCategoryName)
            SaveParameterLibraryCategories(savedCategories, libraryDocument.Revision)
        End If

        ' Each path is normalized, blanks are dropped and duplicates removed ignoring case,
        ' keeping the first spelling. Default comes first, then paths by segment count, then by
        ' text. Example: {"Sales\East", " a ", "Default", "A"} becomes "Default", "a",
        ' "Sales\East", so shallower paths are added before deeper ones.
        For Each savedCategory In savedCategories.
            Select(New Func(Of String, String)(Function(path) NormalizeParameterLibraryCategoryPath(path))).
            Where(New Func(Of String, Boolean)(Function(path) path <> "")).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(New Func(Of String, Integer)(Function(path) If(String.Equals(path, ParameterLibraryDefaultCategoryName, StringComparison.OrdinalIgnoreCase), 0, 1))).
            ThenBy(New Func(Of String, Integer)(Function(path) path.Split("\"c).Length)).
            ThenBy(New Func(Of String, String)(Function(path) path))

            AddParameterLibraryCategoryPath(savedCategory)
        Next

        ' Parameter nodes are loaded only after every category path has been added.
        LoadParameterLibraryParameterNodes(libraryParameters)
    End Sub

    ''' <summary>
    ''' Reads the whole document from storage on each call; nothing is cached.
    ''' </summary>
    Private Function ReadParameterLibraryCategories() As System.Collections.Generic.List(Of String)
        Return ReadParameterLibraryDocument().Categories
    End Function

    ''' <summary>
    ''' Re-reads storage so the parameters section is current, but commits against the caller's
    ''' revision rather than the one just read.
    ''' </summary>
    Private Sub SaveParameterLibraryCategories(ByVal categories As IEnumerable(Of String), ByVal expectedRevision As String)
        Dim libraryDocument = ReadParameterLibraryDocument()
        libraryDocument.Revision = expectedRevision
        libraryDocument.Categories = NormalizeParameterLibraryCategories(categories)
        SaveParameterLibraryDocument(libraryDocument)
    End Sub

    ''' <summary>
    ''' Does nothing for a blank path, or when the normalized path is already saved in any letter
    ''' case. Otherwise it appends the path and saves with the revision it just read.
    ''' </summary>
    Private Sub EnsureParameterLibraryCategorySaved(ByVal categoryName As String)
        Dim normalizedCategoryName As String = NormalizeParameterLibraryCategoryPath(categoryName)
        If normalizedCategoryName = "" Then Exit Sub

        Dim libraryDocument = ReadParameterLibraryDocument()
        Dim savedCategories = libraryDocument.Categories
        If Not savedCategories.Any(Function(category) String.Equals(category, normalizedCategoryName, StringComparison.OrdinalIgnoreCase)) Then
            savedCategories.Add(normalizedCategoryName)
            SaveParameterLibraryCategories(savedCategories, libraryDocument.Revision)
        End If
    End Sub

    ''' <summary>
    ''' Splits on backslashes, trims each segment and drops empty ones. Example: " Sales \\ East\"
    ''' becomes "Sales\East", and Nothing or all-blank input gives "".
    ''' </summary>
    Private Function NormalizeParameterLibraryCategoryPath(ByVal categoryPath As String) As String
        Dim segments As System.Collections.Generic.List(Of String) = If(categoryPath, "").Split("\"c) _
            .Select(Function(part) part.Trim()) _
            .Where(Function(part) part <> "") _
            .ToList()
        If segments.Count = 0 Then Return ""
        Return String.Join("\", segments)
    End Function

    ''' <summary>
    ''' Walks from the node up to the root, prepending each category node's text and skipping
    ''' parameter nodes. A parameter under Sales &gt; East therefore yields "Sales\East", and
    ''' Nothing yields "".
    ''' </summary>
    Private Function BuildParameterLibraryCategoryPath(ByVal node As DevExpress.XtraTreeList.Nodes.TreeListNode) As String
        If node Is Nothing Then Return ""

        Dim pathSegments As New System.Collections.Generic.List(Of String)()
        Dim currentNode = node
        Do While currentNode IsNot Nothing
            If IsParameterLibraryParameterNode(currentNode) Then
                currentNode = currentNode.ParentNode
                Continue Do
            End If

            Dim nodeText = Convert.ToString(currentNode.GetValue(parameterLibraryColumn)).Trim()
            If nodeText <> "" Then pathSegments.Insert(0, nodeText)
            currentNode = currentNode.ParentNode
        Loop

        Return NormalizeParameterLibraryCategoryPath(String.Join("\", pathSegments))
    End Function

    ''' <summary>
    ''' Returns the last segment of the normalized path, e.g. "Sales\East" gives "East"; a blank
    ''' path gives "".
    ''' </summary>
    Private Function GetParameterLibraryCategoryDisplayName(ByVal categoryPath As String) As String
        Dim normalizedPath As String = NormalizeParameterLibraryCategoryPath(categoryPath)
        If normalizedPath = "" Then Return ""
        Dim segments As String() = normalizedPath.Split("\"c)
        Return segments(segments.Length - 1)
    End Function

    Private Function GetParameterLibraryFolderPath() As String
        Return GlobalVars.VDMSettings.DefaultParametersDirectory
    End Function

    ''' <summary>
    ''' The store itself is addressed by folder; this full file path is built separately from the
    ''' fixed file name.
    ''' </summary>
    Private Function GetParameterLibraryFilePath() As String
        Return IO.Path.Combine(GetParameterLibraryFolderPath(), ParameterLibraryFileName)
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the index cannot be rendered, so the caller gets an
    ''' item without an icon.
    ''' </summary>
    Private Function GetParameterLibraryMenuImage(ByVal imageIndex As Integer) As Image
        Try
            Return SVGCollectionDatatypes.GetImage(imageIndex, New Size(16, 16))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetParameterMenuImage(ByVal imageIndex As Integer) As Image
        Try
            Return SVGParametersImageCollection.GetImage(imageIndex, New Size(16, 16))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetParameterSaveMenuImage() As Image
        Try
            If iSave Is Nothing OrElse iSave.ImageOptions.SvgImage Is Nothing Then Return Nothing

            ' On first use, the ribbon save button's SVG is appended to the collection and its new
            ' index is remembered, so later calls reuse that entry.
            If parameterSaveMenuImageIndex < 0 Then
                parameterSaveMenuImageIndex = SVGParametersImageCollection.Count
                SVGParametersImageCollection.Add("ParameterLibrarySave", iSave.ImageOptions.SvgImage)
            End If

            Return SVGParametersImageCollection.GetImage(parameterSaveMenuImageIndex, New Size(16, 16))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function ReadParameterLibraryParameters() As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of ViewParameter))
        Return ReadParameterLibraryDocument().Parameters
    End Function

    ''' <summary>
    ''' Re-reads storage so the category list is current, replaces the parameters, and adds a
    ''' category entry for every parameter key not yet listed, ignoring case. It commits against the
    ''' caller's revision.
    ''' </summary>
    Private Sub SaveParameterLibraryParameters(ByVal libraryParameters As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of ViewParameter)), ByVal expectedRevision As String)
        Dim libraryDocument = ReadParameterLibraryDocument()
        libraryDocument.Revision = expectedRevision
        libraryDocument.Parameters = NormalizeParameterLibraryParameters(libraryParameters)
        For Each categoryName In libraryDocument.Parameters.Keys
            If Not libraryDocument.Categories.Any(Function(category) String.Equals(category, categoryName, StringComparison.OrdinalIgnoreCase)) Then
                libraryDocument.Categories.Add(categoryName)
            End If
        Next

        libraryDocument.Categories = NormalizeParameterLibraryCategories(libraryDocument.Categories)
        SaveParameterLibraryDocument(libraryDocument)
    End Sub

    Private Function ReadParameterLibraryDocument() As ParameterLibraryStorageDocument
        Dim libraryDocument As ParameterLibraryStorageDocument = Nothing
        Try
            Dim snapshot = ParameterLibraryStore.Read(GetParameterLibraryFolderPath())
            libraryDocument = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ParameterLibraryStorageDocument)(snapshot.Document.ToString())
            ' The revision comes from the store snapshot, not from the JSON body, so the value
            ' returned always reflects what Read reported.
            libraryDocument.Revision = snapshot.Revision
        Catch ex As Exception
            Throw
        End Try

        ' Read or parse failures are passed to the caller. Otherwise callers get a normalized
        ' document and never Nothing.
        If libraryDocument Is Nothing Then libraryDocument = New ParameterLibraryStorageDocument()
        NormalizeParameterLibraryDocument(libraryDocument)
        Return libraryDocument
    End Function

    Private Sub SaveParameterLibraryDocument(ByVal document As ParameterLibraryStorageDocument)
        Try
            NormalizeParameterLibraryDocument(document)
            ' Uses the document's revision, else the form's tracked revision, else the literal
            ' "missing". For example, a fresh document with both values Nothing commits against
            ' "missing".
            Dim expectedRevision As String = If(document.Revision, If(parameterLibraryRevision, "missing"))
            ' The store receives the serialized document together with the revision it was based
            ' on, and returns the revision of the committed content.
            Dim newRevision As String = ParameterLibraryStore.Commit(
                GetParameterLibraryFolderPath(),
                JObject.FromObject(document),
                expectedRevision)
            ' The tracked revision advances only when it was unset or matched the revision this
            ' save was based on. A save built on some other snapshot still gets its new revision,
            ' but the form's revision does not move.
            If parameterLibraryRevision Is Nothing OrElse
               String.Equals(parameterLibraryRevision, expectedRevision, StringComparison.Ordinal) Then
                parameterLibraryRevision = newRevision
            End If
            document.Revision = newRevision
        Catch ex As Exception
            ' Every failure, including one from the store's commit, is reported in a message box
            ' and not rethrown, so callers carry on as if the call returned normally.
            XtraMessageBox.Show(Me, "The parameter library was not saved. " & ex.Message, "Parameter Library", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

End Class
