' Stands in for DevExpress XtraTreeList (with Nodes and Columns): a tree of nodes holding one value per column, shown in a TreeView.
Imports System.ComponentModel
Imports System.IO
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Namespace DevExpress.XtraTreeList

    ''' <summary>
    ''' Mimics the tree list on a Windows Forms TreeView: each TreeListNode keeps one value per
    ''' column position and owns a TreeNode whose text joins the visible columns' display texts.
    ''' TreeListNodes keeps the TreeView's collections in step as nodes are added, removed or
    ''' hidden. Focus follows the TreeView's selected node, and a focus change rebuilds the in-place
    ''' editors for the focused row.
    ''' </summary>
    Public Class TreeList
        Inherits TreeView
        Implements ISupportInitialize

        Private ReadOnly _nodes As TreeListNodes
        Private _nextId As Integer
        Private _lastFocused As TreeListNode
        Public ReadOnly Property Columns As TreeListColumnCollection
        Public ReadOnly Property Selection As New TreeListMultiSelection()
        Public ReadOnly Property OptionsView As New TreeListOptionsView()
        Public ReadOnly Property OptionsBehavior As New TreeListOptionsBehavior()
        Public ReadOnly Property OptionsFilter As New TreeListOptionsFilter()
        Public ReadOnly Property OptionsSelection As New TreeListOptionsSelection()
        Public Property FocusedColumn As TreeListColumn
        Public ReadOnly Property Appearance As New TreeListAppearanceCollection()
        Private _selectImages As Object
        Public Shadows Property StateImageList As Object

        ' Node images come from the list when it is a Windows Forms image list.
        Public Property SelectImageList As Object
            Get
                Return _selectImages
            End Get
            Set(value As Object)
                _selectImages = value
                If TypeOf value Is ImageList Then ImageList = DirectCast(value, ImageList)
            End Set
        End Property
        ''' <summary>
        ''' No data source is bound in this stub, so this field and ParentFieldName build no
        ''' hierarchy as they do in DevExpress; only FindNodeByKeyID reads KeyFieldName.
        ''' </summary>
        Public Property KeyFieldName As String = ""
        Public Property ParentFieldName As String = ""
        Public Property TreeLevelWidth As Integer = 18
        Public Property FixedLineWidth As Integer = 2
        Public Property MinWidth As Integer
        Public Property UseDirectXPaint As Object
        Public Property ToolTipController As Object

        Public Event FocusedNodeChanged As FocusedNodeChangedEventHandler
        Public Event PopupMenuShowing As PopupMenuShowingEventHandler
        Public Event CustomDrawNodeCell As CustomDrawNodeCellEventHandler
        Public Event AfterDropNode As AfterDropNodeEventHandler
        ''' <summary>
        ''' Never raised in this stub, so a column's ColumnEdit is the only editor a cell can get;
        ''' DevExpress raises it per cell to let the handler choose an editor.
        ''' </summary>
        Public Event CustomNodeCellEdit As GetCustomNodeCellEditEventHandler
        ''' <summary>
        ''' Never raised in this stub, which has no node drag-and-drop; OptionsBehavior.DragNodes is
        ''' stored but ignored.
        ''' </summary>
        Public Event CalcNodeDragImageIndex As CalcNodeDragImageIndexEventHandler
        Public Event CustomRowFilter As CustomRowFilterEventHandler

        Public Sub New()
            _nodes = New TreeListNodes(Me, Nothing)
            Columns = New TreeListColumnCollection(Me)
            OptionsView.Owner = Me
            HideSelection = False
        End Sub

        Public Shadows ReadOnly Property Nodes As TreeListNodes
            Get
                Return _nodes
            End Get
        End Property

        Friend ReadOnly Property ViewNodes As TreeNodeCollection
            Get
                Return MyBase.Nodes
            End Get
        End Property

        Friend Function NextId() As Integer
            _nextId += 1
            Return _nextId - 1
        End Function

        ''' <summary>
        ''' Does nothing in this stub, unlike DevExpress, where changes are deferred until EndInit;
        ''' here EndInit only copies ShowCheckBoxes to the TreeView.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            CheckBoxes = OptionsView.ShowCheckBoxes
        End Sub

        ' The parent is a node, or a node id (-1 or Nothing: a root node).
        Public Function AppendNode(nodeData As Object, parent As Object) As TreeListNode
            Dim parentNode = TryCast(parent, TreeListNode)
            If parentNode Is Nothing AndAlso parent IsNot Nothing AndAlso Not TypeOf parent Is TreeListNode AndAlso CInt(parent) >= 0 Then parentNode = FindNodeByID(CInt(parent))
            Dim owner = If(parentNode Is Nothing, _nodes, parentNode.Nodes)
            Dim n As New TreeListNode(NextId(), owner)
            n.SetData(nodeData)
            owner.AddNode(n)
            Return n
        End Function

        Public Function AppendNode(nodeData As Object, parent As Object, tag As Object) As TreeListNode
            Dim n = AppendNode(nodeData, parent)
            n.Tag = tag
            Return n
        End Function

        Public Sub DeleteNode(node As TreeListNode)
            If node IsNot Nothing AndAlso node.Owner IsNot Nothing Then node.Owner.Remove(node)
        End Sub

        Public Function GetNodeIndex(node As TreeListNode) As Integer
            Return If(node Is Nothing, -1, node.Index)
        End Function

        ' Moves the node to the given place among its siblings.
        Public Sub SetNodeIndex(node As TreeListNode, index As Integer)
            If node Is Nothing OrElse node.Owner Is Nothing Then Return
            Dim owner = node.Owner
            Dim focused = FocusedNode Is node
            owner.Remove(node)
            owner.Insert(Math.Max(0, Math.Min(index, owner.Count)), node)
            If focused Then FocusedNode = node
        End Sub

        ' Makes the node the last child of the destination (Nothing: a root node); a node can't move under itself.
        Public Function MoveNode(sourceNode As TreeListNode, destinationNode As TreeListNode) As Boolean
            If sourceNode Is Nothing OrElse sourceNode Is destinationNode Then Return False
            If destinationNode IsNot Nothing AndAlso destinationNode.HasAsParent(sourceNode) Then Return False
            Dim focused = FocusedNode Is sourceNode
            sourceNode.Owner.Remove(sourceNode)
            If destinationNode Is Nothing Then _nodes.Add(sourceNode) Else destinationNode.Nodes.Add(sourceNode)
            If focused Then FocusedNode = sourceNode
            Return True
        End Function

        Public Sub ClearNodes()
            _nodes.Clear()
        End Sub

        ' Every node, depth first.
        Public Function GetNodeList() As List(Of TreeListNode)
            Dim all As New List(Of TreeListNode)()
            Walk(_nodes, all, False)
            Return all
        End Function

        Private Shared Sub Walk(nodes As TreeListNodes, into As List(Of TreeListNode), onlyVisible As Boolean)
            For Each n In nodes
                If onlyVisible AndAlso Not n.Visible Then Continue For
                into.Add(n)
                If Not onlyVisible OrElse n.Expanded Then Walk(n.Nodes, into, onlyVisible)
            Next
        End Sub

        Private Function VisibleList() As List(Of TreeListNode)
            Dim all As New List(Of TreeListNode)()
            Walk(_nodes, all, True)
            Return all
        End Function

        Public Function FindNodeByFieldValue(fieldName As String, value As Object) As TreeListNode
            Return GetNodeList().FirstOrDefault(Function(n) SameValue(n.GetValue(fieldName), value))
        End Function

        Public Function FindNodeByKeyID(keyID As Object) As TreeListNode
            Return FindNodeByFieldValue(KeyFieldName, keyID)
        End Function

        Public Function FindNodeByID(nodeID As Integer) As TreeListNode
            Return GetNodeList().FirstOrDefault(Function(n) n.Id = nodeID)
        End Function

        Private Shared Function SameValue(a As Object, b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            If Object.Equals(a, b) Then Return True
            Return String.Equals(a.ToString(), b.ToString())
        End Function

        Public Property FocusedNode As TreeListNode
            Get
                Return If(SelectedNode Is Nothing, Nothing, TryCast(SelectedNode.Tag, TreeListNode))
            End Get
            Set(value As TreeListNode)
                SelectedNode = If(value Is Nothing, Nothing, value.ViewNode)
                If value Is Nothing Then RaiseFocusChange()
            End Set
        End Property

        Public Sub SetFocusedNode(node As TreeListNode)
            FocusedNode = node
        End Sub

        Protected Overrides Sub OnAfterSelect(e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            Dim n = FocusedNode
            If n IsNot Nothing AndAlso Not Selection.Contains(n) Then
                Selection.Clear()
                Selection.Add(n)
            End If
            RaiseFocusChange()
        End Sub

        Friend Sub RaiseFocusChange()
            Dim n = FocusedNode
            If n Is _lastFocused Then Return
            Dim old = _lastFocused
            _lastFocused = n
            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf ShowEditors))
            RaiseEvent FocusedNodeChanged(Me, New FocusedNodeChangedEventArgs(old, n))
        End Sub

        Private ReadOnly _editors As New List(Of Control)()
        Private ReadOnly _editorColumns As New List(Of TreeListColumn)()

        ' The focused row shows the editor (ColumnEdit) of each shown column over its cell, the row shared by the columns'
        ' widths. What is chosen or typed goes into the node at once; the editor raises its settings' events
        ' (SelectedValueChanged, ButtonClick, EditValueChanged) as a cell's editor does.
        Private Sub ShowEditors()
            For Each c In _editors : c.Dispose() : Next
            _editors.Clear()
            _editorColumns.Clear()
            Dim n = FocusedNode
            If n Is Nothing OrElse IsDisposed OrElse Not OptionsBehavior.Editable OrElse OptionsBehavior.ReadOnly Then Return
            Dim cols = Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            If cols.Any(Function(c) c.ColumnEdit IsNot Nothing) Then ItemHeight = Math.Max(ItemHeight, 22)
            For Each c In cols
                Dim col = c
                Dim item = TryCast(c.ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItem)
                If item IsNot Nothing AndAlso c.OptionsColumn.AllowEdit AndAlso Not c.OptionsColumn.ReadOnly Then
                    ' DevExpress opens one in-place editor, for the focused cell, when editing
                    ' starts; here every editable visible column gets its own editor as soon as
                    ' the row gains focus.
                    Dim ed = item.CreateEditor()
                    ed.EditValue = n.GetValue(c)
                    ed.UseProperties(item)
                    AddHandler ed.EditValueChanged, Sub() n.SetValue(col, ed.EditValue)
                    AddHandler ed.Enter, Sub() FocusedColumn = col
                    Controls.Add(ed) : _editors.Add(ed) : _editorColumns.Add(c)
                End If
            Next
            PlaceEditors()
        End Sub

        ' Puts each editor over its cell; again when the list is resized, so the editors follow the cells.
        Private Sub PlaceEditors()
            Dim n = FocusedNode
            If n Is Nothing OrElse _editors.Count = 0 Then Return
            Dim cols = Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            Dim r = n.ViewNode.Bounds, x = r.Left, total = Math.Max(1, cols.Sum(Function(c) c.Width))
            For Each c In cols
                Dim w = c.Width * (ClientSize.Width - r.Left) \ total, i = _editorColumns.IndexOf(c)
                If i >= 0 Then _editors(i).SetBounds(x, r.Top, w, ItemHeight)
                x += w
            Next
        End Sub

        Protected Overrides Sub OnClientSizeChanged(e As EventArgs)
            MyBase.OnClientSizeChanged(e)
            PlaceEditors()
        End Sub

        Protected Overrides Sub OnAfterCheck(e As TreeViewEventArgs)
            MyBase.OnAfterCheck(e)
            Dim n = TryCast(e.Node.Tag, TreeListNode)
            If n IsNot Nothing Then n.CheckedCore = e.Node.Checked
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right Then
                Dim args As New PopupMenuShowingEventArgs() With {.HitInfo = CalcHitInfo(e.Location), .Point = e.Location}
                ' Allow and Menu are not read after the handlers run, so no menu is shown by this
                ' stub; in DevExpress the tree list shows the menu when Allow stays True.
                RaiseEvent PopupMenuShowing(Me, args)
            End If
        End Sub

        Public Function GetAllCheckedNodes() As List(Of TreeListNode)
            Return GetNodeList().Where(Function(n) n.Checked).ToList()
        End Function

        Public Sub CheckAll()
            For Each n In GetNodeList()
                n.Checked = True
            Next
        End Sub

        Public Sub UncheckAll()
            For Each n In GetNodeList()
                n.Checked = False
            Next
        End Sub

        Public Function GetVisibleIndexByNode(node As TreeListNode) As Integer
            Return VisibleList().IndexOf(node)
        End Function

        Public Function GetNodeByVisibleIndex(visibleIndex As Integer) As TreeListNode
            Dim v = VisibleList()
            Return If(visibleIndex >= 0 AndAlso visibleIndex < v.Count, v(visibleIndex), Nothing)
        End Function

        Public ReadOnly Property VisibleNodesCount As Integer
            Get
                Return VisibleList().Count
            End Get
        End Property

        Public Property TopVisibleNodeIndex As Integer
            Get
                Return If(TopNode Is Nothing, 0, GetVisibleIndexByNode(TryCast(TopNode.Tag, TreeListNode)))
            End Get
            Set(value As Integer)
                Dim n = GetNodeByVisibleIndex(value)
                If n IsNot Nothing Then TopNode = n.ViewNode
            End Set
        End Property

        Public Sub CollapseToLevel(level As Integer)
            For Each n In GetNodeList()
                n.Expanded = n.Level < level
            Next
        End Sub

        ''' <summary>
        ''' This method and EndSelection do nothing in this stub; in DevExpress they batch selection
        ''' changes until EndSelection.
        ''' </summary>
        Public Sub BeginSelection()
        End Sub

        Public Sub EndSelection()
        End Sub

        Public Sub FilterNodes()
            For Each n In GetNodeList()
                Dim args As New CustomRowFilterEventArgs(n)
                RaiseEvent CustomRowFilter(Me, args)
                If args.Handled Then n.Visible = args.Visible
            Next
        End Sub

        Public Function CalcHitInfo(pt As Point) As TreeListHitInfo
            Dim h = HitTest(pt)
            Dim info As New TreeListHitInfo()
            If h.Node IsNot Nothing Then
                info.Node = TryCast(h.Node.Tag, TreeListNode)
                info.HitInfoType = If(h.Location = TreeViewHitTestLocations.PlusMinus, HitInfoType.Button, HitInfoType.Cell)
                ' The column is the first visible column, whatever the point's horizontal
                ' position; DevExpress reports the column under the point, and it can also report
                ' headers and indicators, which this stub never does.
                info.Column = Columns.Cast(Of TreeListColumn)().FirstOrDefault(Function(c) c.Visible)
            Else
                info.HitInfoType = If(ClientRectangle.Contains(pt), HitInfoType.Empty, HitInfoType.None)
            End If
            Return info
        End Function

        ' Node text: the visible columns' display texts, as the CustomDrawNodeCell handlers give them.
        Friend Function NodeText(n As TreeListNode) As String
            Dim cols = Columns.Cast(Of TreeListColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            If cols.Count = 0 Then Return n.GetDisplayText(0)
            Return String.Join("  ", cols.Select(Function(c)
                                                     Dim args As New CustomDrawNodeCellEventArgs(n, c, n.GetDisplayText(c))
                                                     ' Handled is ignored here and only CellText is used,
                                                     ' as plain node text; in DevExpress a handler that
                                                     ' sets Handled paints the cell itself.
                                                     RaiseEvent CustomDrawNodeCell(Me, args)
                                                     Return args.CellText
                                                 End Function))
        End Function

        Friend Sub RefreshNodeTexts()
            For Each n In GetNodeList()
                n.UpdateView()
            Next
        End Sub

        Friend Sub RaiseAfterDrop(node As TreeListNode, target As TreeListNode)
            RaiseEvent AfterDropNode(Me, New AfterDropNodeEventArgs(node, target))
        End Sub

        Public Sub RefreshDataSource()
            RefreshNodeTexts()
        End Sub

        ' XML keeps the columns' field names and each node's values, tag-free, nested as in the tree.
        Public Sub ExportToXml(stream As Stream)
            Dim root As New XElement("TreeList",
                New XElement("Columns", Columns.Cast(Of TreeListColumn)().Select(Function(c) New XElement("Column", New XAttribute("FieldName", c.FieldName)))),
                New XElement("Nodes", _nodes.Select(Function(n) NodeXml(n))))
            root.Save(stream)
        End Sub

        Public Sub ExportToXml(fileName As String)
            Using fs As New FileStream(fileName, FileMode.Create)
                ExportToXml(fs)
            End Using
        End Sub

        Private Shared Function NodeXml(n As TreeListNode) As XElement
            Return New XElement("Node", New XAttribute("Checked", n.Checked), New XAttribute("Expanded", n.Expanded),
                New XElement("Values", n.Values.Select(Function(v) If(v Is Nothing OrElse IsDBNull(v), New XElement("V"),
                    New XElement("V", New XAttribute("Type", v.GetType().FullName), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))),
                n.Nodes.Select(Function(c) NodeXml(c)))
        End Function

        Public Sub ImportFromXml(stream As Stream)
            Dim root = XElement.Load(stream)
            BeginUpdate()
            _nodes.Clear()
            Dim cols = root.Element("Columns")
            If cols IsNot Nothing AndAlso Columns.Count = 0 Then
                For Each c In cols.Elements("Column")
                    Columns.AddField(CStr(c.Attribute("FieldName"))).Visible = True
                Next
            End If
            Dim nodes = root.Element("Nodes")
            If nodes IsNot Nothing Then
                For Each e In nodes.Elements("Node")
                    ImportNode(e, Nothing)
                Next
            End If
            EndUpdate()
        End Sub

        Public Sub ImportFromXml(fileName As String)
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                ImportFromXml(fs)
            End Using
        End Sub

        Private Sub ImportNode(e As XElement, parent As TreeListNode)
            Dim vals = e.Element("Values").Elements("V").Select(Function(v) ParseValue(v)).ToArray()
            Dim n = AppendNode(vals, parent)
            For Each c In e.Elements("Node")
                ImportNode(c, n)
            Next
            n.Checked = CBool(e.Attribute("Checked"))
            n.Expanded = CBool(e.Attribute("Expanded"))
        End Sub

        Private Shared Function ParseValue(v As XElement) As Object
            Dim t = CStr(v.Attribute("Type"))
            If t Is Nothing Then Return Nothing
            Dim tp = Type.GetType(t)
            If tp Is Nothing Then Return v.Value
            Return Convert.ChangeType(v.Value, tp, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' These appearance objects are stored but never applied to the TreeView in this stub.
    ''' </summary>
    Public Class TreeListAppearanceCollection
        Public ReadOnly Property Row As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property SelectedRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FocusedRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FocusedCell As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property Empty As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property FilterPanel As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property HeaderPanel As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property EvenRow As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property OddRow As New DevExpress.Utils.AppearanceObject()
    End Class

    Public Class TreeListMultiSelection
        Inherits List(Of TreeListNode)

        ' An index past the selection reads Nothing: callers test Selection(0) IsNot Nothing.
        Default Public Shadows Property Item(index As Integer) As TreeListNode
            Get
                If index < 0 OrElse index >= Count Then Return Nothing
                Return MyBase.Item(index)
            End Get
            Set(value As TreeListNode)
                MyBase.Item(index) = value
            End Set
        End Property

        Public Sub [Set](node As TreeListNode)
            Clear()
            Add(node)
        End Sub

        Public Sub SelectAll()
        End Sub
    End Class

    ''' <summary>
    ''' Only ShowCheckBoxes changes the TreeView in this stub; the other view options are stored and
    ''' ignored.
    ''' </summary>
    Public Class TreeListOptionsView
        Friend Owner As TreeList
        Private _checkBoxes As Boolean
        Public Property ShowColumns As Boolean = True

        Public Property ShowCheckBoxes As Boolean
            Get
                Return _checkBoxes
            End Get
            Set(value As Boolean)
                _checkBoxes = value
                If Owner IsNot Nothing Then Owner.CheckBoxes = value
            End Set
        End Property

        Public Property ShowIndicator As Boolean = True
        Public Property ShowHorzLines As Boolean = True
        Public Property ShowVertLines As Boolean = True
        Public Property ShowAutoFilterRow As Boolean
        Public Property ShowRoot As Boolean = True
        Public Property ShowButtons As Boolean = True
        Public Property ShowFilterPanelMode As Object
        Public Property AutoWidth As Boolean = True
        Public Property FocusRectStyle As Object
        Public Property ShowSummaryFooter As Boolean
        Public Property EnableAppearanceEvenRow As Boolean
        Public Property CheckBoxStyle As Object
    End Class

    ''' <summary>
    ''' Only Editable and ReadOnly are read, by ShowEditors; ReadOnly_ and the other behaviour
    ''' options have no effect in this stub.
    ''' </summary>
    Public Class TreeListOptionsBehavior
        Public Property Editable As Boolean = True
        Public Property ReadOnly_ As Boolean
        Public Property [ReadOnly] As Boolean
        Public Property AllowExpandOnDblClick As Boolean = True
        Public Property AllowIncrementalSearch As Boolean
        ''' <summary>
        ''' Ignored in this stub: checking a node never checks or unchecks its children or parent,
        ''' unlike DevExpress with this option on.
        ''' </summary>
        Public Property AllowRecursiveNodeChecking As Boolean
        Public Property DragNodes As Boolean
        Public Property EnableFiltering As Boolean
        Public Property PopulateServiceColumns As Boolean
        Public Property AutoChangeParent As Boolean = True
    End Class

    Public Class TreeListOptionsFilter
        Public Property AllowFilter As Boolean = True
        Public Property FilterMode As FilterMode
        Public Property ShowAllValuesInFilterPopup As Boolean
    End Class

    Public Class TreeListOptionsSelection
        ''' <summary>
        ''' Ignored in this stub: the TreeView selects one node, and Selection holds only what
        ''' OnAfterSelect or callers put in it.
        ''' </summary>
        Public Property MultiSelect As Boolean
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property InvertSelection As Boolean
        Public Property UseIndicatorForSelection As Boolean
    End Class

    Public Enum FilterMode
        [Default]
        Standard
        Smart
        Extended
        ParentBranch
        EntireBranch
        Matches
        ContainsOrdinal
    End Enum

    Public Enum HitInfoType
        None
        Empty
        Cell
        Button
        Column
        BehindColumn
        RowIndicator
        StateImage
        SelectImage
        Row
        RowPreview
    End Enum

    Public Class TreeListHitInfo
        Public Property Node As TreeListNode
        Public Property Column As TreeListColumn
        Public Property HitInfoType As HitInfoType
    End Class

    Public Delegate Sub FocusedNodeChangedEventHandler(sender As Object, e As FocusedNodeChangedEventArgs)

    Public Class FocusedNodeChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property OldNode As TreeListNode
        Public ReadOnly Property Node As TreeListNode

        Public Sub New(oldNode As TreeListNode, node As TreeListNode)
            Me.OldNode = oldNode
            Me.Node = node
        End Sub
    End Class

    Public Delegate Sub PopupMenuShowingEventHandler(sender As Object, e As PopupMenuShowingEventArgs)

    Public Class PopupMenuShowingEventArgs
        Inherits EventArgs
        Public Property Allow As Boolean = True
        Public Property Menu As Object
        Public Property HitInfo As TreeListHitInfo
        Public Property Point As Point
    End Class

    Public Delegate Sub CustomDrawNodeCellEventHandler(sender As Object, e As CustomDrawNodeCellEventArgs)

    Public Class CustomDrawNodeCellEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As TreeListNode
        Public ReadOnly Property Column As TreeListColumn
        Public Property CellText As String
        Public Property CellValue As Object
        Public Property Handled As Boolean

        Public Sub New(node As TreeListNode, column As TreeListColumn, cellText As String)
            Me.Node = node
            Me.Column = column
            Me.CellText = cellText
            CellValue = node.GetValue(column)
        End Sub
    End Class

    Public Delegate Sub AfterDropNodeEventHandler(sender As Object, e As AfterDropNodeEventArgs)

    Public Class AfterDropNodeEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As TreeListNode
        Public ReadOnly Property DestinationNode As TreeListNode

        Public Sub New(node As TreeListNode, destinationNode As TreeListNode)
            Me.Node = node
            Me.DestinationNode = destinationNode
        End Sub
    End Class

    Public Delegate Sub GetCustomNodeCellEditEventHandler(sender As Object, e As GetCustomNodeCellEditEventArgs)

    Public Class GetCustomNodeCellEditEventArgs
        Inherits EventArgs
        Public Property Node As TreeListNode
        Public Property Column As TreeListColumn
        Public Property RepositoryItem As Object
    End Class

    Public Delegate Sub CalcNodeDragImageIndexEventHandler(sender As Object, e As CalcNodeDragImageIndexEventArgs)

    Public Class CalcNodeDragImageIndexEventArgs
        Inherits EventArgs
        Public Property ImageIndex As Integer = -1
        Public Property Node As TreeListNode
        Public Property DragArgs As DragEventArgs
    End Class

    Public Delegate Sub CustomRowFilterEventHandler(sender As Object, e As CustomRowFilterEventArgs)

    Public Class CustomRowFilterEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As TreeListNode
        Public Property Visible As Boolean = True
        Public Property Handled As Boolean

        Public Sub New(node As TreeListNode)
            Me.Node = node
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Nodes

    Public Class TreeListNode
        Friend Values As New List(Of Object)()
        Friend Owner As TreeListNodes
        Friend ReadOnly ViewNode As New TreeNode()
        Private _checked As Boolean
        Private _visible As Boolean = True
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Nodes As TreeListNodes
        Public Property Tag As Object
        Public Property StateImageIndex As Integer = -1

        Friend Sub New(id As Integer, owner As TreeListNodes)
            Me.Id = id
            Me.Owner = owner
            Nodes = New TreeListNodes(owner.TreeList, Me)
            ViewNode.Tag = Me
        End Sub

        Friend Sub SetData(data As Object)
            Values.Clear()
            If TypeOf data Is DataRow Then
                Dim r = DirectCast(data, DataRow)
                For Each c As TreeListColumn In TreeList.Columns
                    Values.Add(If(r.Table.Columns.Contains(c.FieldName), r(c.FieldName), Nothing))
                Next
            ElseIf TypeOf data Is Array Then
                For Each v In DirectCast(data, Array)
                    Values.Add(v)
                Next
            ElseIf data IsNot Nothing Then
                Values.Add(data)
            End If
            UpdateView()
        End Sub

        Public ReadOnly Property TreeList As TreeList
            Get
                Return If(Owner Is Nothing, Nothing, Owner.TreeList)
            End Get
        End Property

        Public ReadOnly Property ParentNode As TreeListNode
            Get
                Return If(Owner Is Nothing, Nothing, Owner.ParentNode)
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return If(ParentNode Is Nothing, 0, ParentNode.Level + 1)
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Nodes.Count > 0
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.IndexOf(Me))
            End Get
        End Property

        Public ReadOnly Property FirstNode As TreeListNode
            Get
                Return If(Nodes.Count > 0, Nodes(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property LastNode As TreeListNode
            Get
                Return If(Nodes.Count > 0, Nodes(Nodes.Count - 1), Nothing)
            End Get
        End Property

        Public ReadOnly Property NextNode As TreeListNode
            Get
                Dim i = Index
                Return If(i >= 0 AndAlso i + 1 < Owner.Count, Owner(i + 1), Nothing)
            End Get
        End Property

        Public ReadOnly Property PrevNode As TreeListNode
            Get
                Dim i = Index
                Return If(i > 0, Owner(i - 1), Nothing)
            End Get
        End Property

        Private Function ColumnIndex(column As Object) As Integer
            If TypeOf column Is TreeListColumn Then Return DirectCast(column, TreeListColumn).AbsoluteIndex
            If TypeOf column Is String Then
                Dim c = If(TreeList Is Nothing, Nothing, TreeList.Columns.ColumnByFieldName(CStr(column)))
                Return If(c Is Nothing, -1, c.AbsoluteIndex)
            End If
            If column Is Nothing Then Return -1
            Return CInt(column)
        End Function

        Public Function GetValue(column As Object) As Object
            Dim i = ColumnIndex(column)
            Return If(i >= 0 AndAlso i < Values.Count, Values(i), Nothing)
        End Function

        Public Sub SetValue(column As Object, value As Object)
            Dim i = ColumnIndex(column)
            If i < 0 Then Return
            While Values.Count <= i
                Values.Add(Nothing)
            End While
            Values(i) = value
            UpdateView()
        End Sub

        Default Public Property Item(column As Object) As Object
            Get
                Return GetValue(column)
            End Get
            Set(value As Object)
                SetValue(column, value)
            End Set
        End Property

        Public Function GetDisplayText(column As Object) As String
            Dim v = GetValue(column)
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return Convert.ToString(v)
        End Function

        Public Property ImageIndex As Integer
            Get
                Return ViewNode.ImageIndex
            End Get
            Set(value As Integer)
                ViewNode.ImageIndex = value
            End Set
        End Property

        Public Property SelectImageIndex As Integer
            Get
                Return ViewNode.SelectedImageIndex
            End Get
            Set(value As Integer)
                ViewNode.SelectedImageIndex = value
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return ViewNode.IsExpanded
            End Get
            Set(value As Boolean)
                If value Then ViewNode.Expand() Else ViewNode.Collapse()
            End Set
        End Property

        Public Sub ExpandAll()
            ViewNode.ExpandAll()
        End Sub

        Public Sub Collapse()
            ViewNode.Collapse()
        End Sub
        ''' recursive also collapses every child node.
        Public Sub Collapse(recursive As Boolean)
            If recursive Then ViewNode.Collapse(False) Else ViewNode.Collapse()
        End Sub

        Public Sub Expand()
            ViewNode.Expand()
        End Sub

        Friend WriteOnly Property CheckedCore As Boolean
            Set(value As Boolean)
                _checked = value
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                _checked = value
                If ViewNode.Checked <> value Then ViewNode.Checked = value
            End Set
        End Property

        Public Property CheckState As CheckState
            Get
                ' No indeterminate state here: Indeterminate set below reads back as Checked,
                ' whereas DevExpress keeps a third state.
                Return If(_checked, CheckState.Checked, CheckState.Unchecked)
            End Get
            Set(value As CheckState)
                Checked = value <> CheckState.Unchecked
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return TreeList IsNot Nothing AndAlso TreeList.Selection.Contains(Me)
            End Get
            Set(value As Boolean)
                If TreeList Is Nothing Then Return
                If value AndAlso Not Selected Then TreeList.Selection.Add(Me)
                If Not value Then TreeList.Selection.Remove(Me)
            End Set
        End Property

        Public Property Focused As Boolean
            Get
                Return TreeList IsNot Nothing AndAlso TreeList.FocusedNode Is Me
            End Get
            Set(value As Boolean)
                If value AndAlso TreeList IsNot Nothing Then TreeList.FocusedNode = Me
            End Set
        End Property

        ' A hidden node leaves the TreeView but keeps its place among its siblings.
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Return
                _visible = value
                If Owner Is Nothing Then Return
                If value Then
                    Dim pos = Owner.Take(Index).Count(Function(n) n.Visible)
                    Owner.ViewCollection.Insert(pos, ViewNode)
                Else
                    ViewNode.Remove()
                End If
            End Set
        End Property

        Public Function HasAsParent(node As TreeListNode) As Boolean
            Dim p = ParentNode
            While p IsNot Nothing
                If p Is node Then Return True
                p = p.ParentNode
            End While
            Return False
        End Function

        Friend Sub UpdateView()
            If TreeList IsNot Nothing Then ViewNode.Text = TreeList.NodeText(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return GetDisplayText(0)
        End Function
    End Class

    Public Class TreeListNodes
        Inherits System.Collections.ObjectModel.Collection(Of TreeListNode)

        Friend ReadOnly TreeList As TreeList
        Friend ReadOnly ParentNode As TreeListNode

        Friend Sub New(tree As TreeList, parent As TreeListNode)
            TreeList = tree
            ParentNode = parent
        End Sub

        Friend ReadOnly Property ViewCollection As TreeNodeCollection
            Get
                Return If(ParentNode Is Nothing, TreeList.ViewNodes, ParentNode.ViewNode.Nodes)
            End Get
        End Property

        Friend Sub AddNode(n As TreeListNode)
            Add(n)
        End Sub

        Public Overloads Function Add(nodeData As Object) As TreeListNode
            Return TreeList.AppendNode(nodeData, ParentNode)
        End Function

        Public ReadOnly Property FirstNode As TreeListNode
            Get
                Return If(Count > 0, Me(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property LastNode As TreeListNode
            Get
                Return If(Count > 0, Me(Count - 1), Nothing)
            End Get
        End Property

        Public ReadOnly Property TreeListNodesOwner As TreeListNode
            Get
                Return ParentNode
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As TreeListNode)
            item.Owner = Me
            MyBase.InsertItem(index, item)
            item.UpdateView()
            If item.Visible Then ViewCollection.Insert(Me.Take(index).Count(Function(n) n.Visible), item.ViewNode)
            If item.Checked Then item.ViewNode.Checked = True
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item = Me(index)
            MyBase.RemoveItem(index)
            item.ViewNode.Remove()
            TreeList.Selection.Remove(item)
            TreeList.RaiseFocusChange()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            ViewCollection.Clear()
            If ParentNode Is Nothing Then TreeList.Selection.Clear()
            TreeList.RaiseFocusChange()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Columns

    Public Class TreeListColumn
        Inherits Component

        Private _visibleIndex As Integer = -1
        Friend Collection As TreeListColumnCollection
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property Name As String = ""
        Public Property Width As Integer = 75
        Public Property MinWidth As Integer = 20
        Public Property FilterMode As Object
        Public Property ColumnEdit As Object
        Public Property Tag As Object
        Public Property UnboundType As Object
        Public ReadOnly Property OptionsColumn As New TreeListOptionsColumn()
        Public ReadOnly Property OptionsFilter As New TreeListOptionsColumnFilter()

        Public ReadOnly Property AbsoluteIndex As Integer
            Get
                Return If(Collection Is Nothing, -1, Collection.IndexOf(Me))
            End Get
        End Property

        Public ReadOnly Property TreeList As TreeList
            Get
                Return If(Collection Is Nothing, Nothing, Collection.TreeList)
            End Get
        End Property

        Public Function GetCaption() As String
            Return If(Caption = "", FieldName, Caption)
        End Function

        Public Property Visible As Boolean
            Get
                Return _visibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                _visibleIndex = If(value, If(Collection Is Nothing, 0, Collection.Cast(Of TreeListColumn)().Where(Function(c) c.Visible).Count()), -1)
                If TreeList IsNot Nothing Then TreeList.RefreshNodeTexts()
            End Set
        End Property

        Public Property VisibleIndex As Integer
            Get
                Return _visibleIndex
            End Get
            Set(value As Integer)
                _visibleIndex = value
                If TreeList IsNot Nothing Then TreeList.RefreshNodeTexts()
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return GetCaption()
        End Function
    End Class

    Public Class TreeListBand
        Inherits Component
        Public Property Caption As String = ""
        Public Property Name As String = ""
        Public Property Width As Integer = 75
        Public Property Visible As Boolean = True
        Public ReadOnly Property Columns As New List(Of TreeListColumn)()
    End Class

    Public Class TreeListOptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AllowFocus As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property AllowMove As Boolean = True
        Public Property AllowSize As Boolean = True
        Public Property FixedWidth As Boolean
        Public Property ShowInCustomizationForm As Boolean = True
        Public Property AllowMoveToCustomizationForm As Boolean = True
    End Class

    Public Class TreeListOptionsColumnFilter
        Public Property AllowFilter As Boolean = True
        Public Property AllowAutoFilter As Boolean = True
        Public Property FilterPopupMode As Object
    End Class

    Public Class TreeListColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of TreeListColumn)

        Friend ReadOnly TreeList As TreeList

        Public Sub New(tree As TreeList)
            TreeList = tree
        End Sub

        Default Public Overloads ReadOnly Property Item(fieldName As String) As TreeListColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property

        Public Function ColumnByFieldName(fieldName As String) As TreeListColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function ColumnByName(name As String) As TreeListColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overloads Function Add() As TreeListColumn
            Dim c As New TreeListColumn()
            Add(c)
            Return c
        End Function

        Public Function AddField(fieldName As String) As TreeListColumn
            Dim c As New TreeListColumn() With {.FieldName = fieldName}
            Add(c)
            Return c
        End Function

        Public Function AddVisible(fieldName As String) As TreeListColumn
            Dim c = AddField(fieldName)
            c.Visible = True
            Return c
        End Function

        Public Sub AddRange(columns As TreeListColumn())
            For Each c In columns
                Add(c)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As TreeListColumn)
            item.Collection = Me
            MyBase.InsertItem(index, item)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Nodes

    Partial Public Class TreeListNode
        ''' <summary>A node in no tree yet (PopulateTables' AppendNode starts from one before a tree's AppendNode gives the real one).</summary>
        Public Sub New()
            Nodes = New TreeListNodes(Nothing, Me)
            ViewNode.Tag = Me
        End Sub
    End Class

End Namespace
