' Lets the user build a cube query on the ribbon form by dragging attribute nodes from the field
' tree into the column-group, row-group and cube-filter trees. Delete buttons remove those nodes
' again, and the form's splitters are sized when it resizes. A drop copies the dragged subtree
' through AddFilterParameter. After each drop or removal, TCubeFilterInGroupBy writes the grouping
' into the view and reports whether a search should run. The view's MDXCube value is state shared
' across drops: the first drop sets it, and drops from a different cube are refused afterwards.
' Option Compare Text makes every string "=" and "<>" here case-insensitive.
Option Compare Text
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPivotGrid
Imports System.Collections
Imports DevExpress.XtraReports.UI
Imports DevExpress.PivotGrid.OLAP
Imports DevExpress.XtraPrinting
Imports System.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraCharts.Wizard
Imports DevExpress.Dashboard
Imports DevExpress.XtraTab
Imports System.Net.Mail

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Node most recently left-clicked in TLMDXFields; TLMDXFieldsNodeClick updates it.
    ''' </summary>
    Private CurrentAdvFilterParameterNode As TreeListNode
    ''' <summary>
    ''' Holds the value CurrentAdvFilterParameterNode had before the latest click, so the previous
    ''' selection stays reachable.
    ''' </summary>
    Private CurrentAdvFilterParameterSourceNode As TreeListNode

    Friend WithEvents TLMDXFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents SplitContainerColumnsAndRows As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents SplitContainerMeasuresAndFilters As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PMMDXCube As DevExpress.XtraBars.PopupMenu
    Friend WithEvents SplitContainerDrillDown As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents GridControlDeepSeeDrillDown As DevExpress.XtraGrid.GridControl
    Friend WithEvents SplitContainerJobViewExecutionProperties As DevExpress.XtraEditors.SplitContainerControl

    Private Sub AdvancedFilterMove(ByVal sender As Object, ByVal e As DragEventArgs) Handles TLColumnGroups.DragDrop, TLRowGroups.DragDrop, TLCubeFilter.DragDrop
        Try
            ' Drag data that does not carry a TreeListNode yields Nothing, and the drop is
            ' ignored.
            Dim SourceNode As TreeListNode = GetNodeOfDragEventArgs(e.Data)
            If SourceNode Is Nothing = True Then Exit Sub
            ' The view's cube is read before being overwritten, so the old value can be compared
            ' with the cube of the dragged node.
            Dim optrans As ViewInfo = Views.ReturnView
            Dim Cube As String = optrans.MDXCube
            optrans.MDXCube = ReturnCube(SourceNode)

            ' No cube chosen yet: the view adopts the dragged node's cube, and the drop goes ahead
            ' without a cube check.
            If Cube = "" Then
                Dim TL As TreeList = CType(sender, TreeList)
                ' Dropping a node back onto the tree it came from does nothing.
                If TL Is SourceNode.TreeList = True Then Exit Sub
                Dim mousePT As TreeListHitInfo = TL.CalcHitInfo(TL.PointToClient(New Point(e.X, e.Y)))
                If SourceNode.ParentNode Is Nothing = False Then
                    If SourceNode.ParentNode.ParentNode Is Nothing = False Then
                        ' Only nodes whose grandparent's first column equals the dimensions
                        ' resource string are copied, which means attributes two levels under that
                        ' node. Other nodes are dropped silently, but the later steps still run.
                        If SourceNode.ParentNode.ParentNode.GetValue(0) = My.Resources.VAttributesfs_DimensionsStr Then
                            If mousePT.Node Is Nothing = True Then
                                ' With no node under the pointer, ParentId -1 appends the copy at
                                ' the root level.
                                AddFilterParameter(TL, SourceNode, -1)
                            Else
                                AddFilterParameter(TL, SourceNode, mousePT.Node.Id)
                            End If
                        End If
                    End If
                End If
                ' Clears MakeChanged before the tree is expanded and the grouping is re-evaluated.
                MakeChanged = False
                TL.ExpandAll()
                If TCubeFilterInGroupBy() = True Then
                    VDMInitiateSearch()
                End If
            Else
                ' A node from another cube shows a message and restores the previous cube, so a
                ' view keeps drawing on a single cube.
                If Cube <> optrans.MDXCube Then
                    Dim dresult As DialogResult =
                        DevExpress.XtraEditors.XtraMessageBox.Show(My.Resources.AllAttributesMainStr & optrans.MDXCube & My.Resources.ProCubeStr)
                    optrans.MDXCube = Cube
                    Exit Sub
                Else
                    Dim TL As TreeList = CType(sender, TreeList)
                    If TL Is SourceNode.TreeList = True Then Exit Sub
                    Dim mousePT As TreeListHitInfo = TL.CalcHitInfo(TL.PointToClient(New Point(e.X, e.Y)))
                    If SourceNode.ParentNode Is Nothing = False Then
                        If SourceNode.ParentNode.ParentNode Is Nothing = False Then
                            If SourceNode.ParentNode.ParentNode.GetValue(0) = My.Resources.VAttributesfs_DimensionsStr Then
                                If mousePT.Node Is Nothing = True Then
                                    ' Dropping onto empty space in a non-empty tree nests the copy
                                    ' under the deepest first-child node instead of at the root.
                                    ' For example, with Year > Quarter already present, a new
                                    ' attribute goes under Quarter, so row and column groups form
                                    ' a single chain.
                                    If TL.Nodes.Count = 0 Then
                                        AddFilterParameter(TL, SourceNode, -1)
                                    Else
                                        Dim LastNode As TreeListNode = ReturnLastTreeListNode(TL.Nodes(0))
                                        AddFilterParameter(TL, SourceNode, LastNode.Id)
                                    End If
                                Else
                                    AddFilterParameter(TL, SourceNode, mousePT.Node.Id)
                                End If
                            End If
                        End If
                    End If
                    MakeChanged = False
                    TL.ExpandAll()
                    If TCubeFilterInGroupBy() = True Then
                        VDMInitiateSearch()
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Follows the first child at each level down to a leaf; later siblings are never visited. For
    ''' root A with children B and C, where B has child D, the result is D.
    ''' </summary>
    Private Function ReturnLastTreeListNode(ByVal CurrentNode As TreeListNode) As TreeListNode
        If CurrentNode.Nodes.Count = 0 Then Return CurrentNode
        Return ReturnLastTreeListNode(CurrentNode.Nodes(0))
    End Function
    ''' <summary>
    ''' Copies ParameterNode and its whole subtree into TL under ParentId. Values are collected in
    ''' the source tree's column order and land in TL's columns by position. Images are copied as
    ''' well, and SetViewChanged runs once for every copied node.
    ''' </summary>
    Private Sub AddFilterParameter(TL As TreeList, ParameterNode As TreeListNode, ParentId As Integer)
        Dim arinfo As New ArrayList
        For Each col As TreeListColumn In ParameterNode.TreeList.Columns
            arinfo.Add(ParameterNode(col))
        Next

        Dim Node As TreeListNode = TL.AppendNode(arinfo.ToArray, ParentId)
        ' ParentId is reused to hold the new node's id, so the recursive calls attach the children
        ' under the copy and the original hierarchy is rebuilt.
        ParentId = Node.Id
        Node.ImageIndex = ParameterNode.ImageIndex
        Node.StateImageIndex = ParameterNode.StateImageIndex
        Node.SelectImageIndex = ParameterNode.SelectImageIndex
        If ParameterNode.HasChildren = True Then
            For Each chNode As TreeListNode In ParameterNode.Nodes
                AddFilterParameter(TL, chNode, ParentId)
            Next
        End If
        SetViewChanged()
    End Sub

    ''' <summary>
    ''' Handles the DragEnter event of the GroupFields and the Measures nodes.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Forms.DragEventArgs"/> instance containing the event data.</param>
    Private Sub OnDragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles TLMeasures.DragEnter, TLColumnGroups.DragEnter, TLRowGroups.DragEnter, TLCubeFilter.DragEnter
        Try
            Dim TL As TreeList = CType(sender, TreeList)
            Dim TN As TreeListNode = GetNodeOfDragEventArgs(e.Data)
            ' Copy is offered only for a node dragged in from another tree. Otherwise e.Effect
            ' keeps its default, and a drop onto the node's own tree is refused.
            If TN Is Nothing = False AndAlso TN.TreeList Is TL = False Then
                e.Effect = DragDropEffects.Copy
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Function GetNodeOfDragEventArgs(ByVal data As System.Windows.Forms.IDataObject) As TreeListNode
        ' GetData returns Nothing when the data holds no TreeListNode, which callers test for.
        Return CType(data.GetData(GetType(TreeListNode)), TreeListNode)
    End Function
    Private Sub TLMDXFieldsNodeClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            ' InThread stays True for the whole click and is reset on both the normal and the
            ' exception path.
            DataConnections.InThread = True
            ' Acts only on a left click, and only when on-demand expansion, on-demand browsing or
            ' multiple databases is enabled.
            If (ExpandOnDemand Or BrowseOnDemand Or ConnectionSettings.MultipleDatabase) And e.Button = Windows.Forms.MouseButtons.Left Then
                If TLMDXFields.Selection(0) Is Nothing = False Then
                    If TLMDXFields.FocusedNode.GetValue(0) <> "" Then
                        ' The previous selection moves into the source field before the new
                        ' selection is recorded.
                        CurrentAdvFilterParameterSourceNode = CurrentAdvFilterParameterNode
                        CurrentAdvFilterParameterNode = TLMDXFields.Selection(0)
                        ' Keeps tvAdvQueryFiles focused on the node whose value matches the
                        ' clicked node's first column.
                        tvAdvQueryFiles.FocusedNode = tvAdvQueryFiles.FindNodeByFieldValue("", TLMDXFields.FocusedNode.GetValue(0))
                        Dim NodeLevel As Integer = ReturnNodeLevel(TLMDXFields.Selection(0), 0)
                        ' In multiple-database mode the level and schema conditions are evaluated,
                        ' but no branch performs any action.
                        If ConnectionSettings.MultipleDatabase Then
                            If NodeLevel = 0 Then
                                If CurrentAdvFilterParameterNode.Nodes.Count = 0 Then
                                Else
                                End If
                            ElseIf NodeLevel = 1 AndAlso CurrentAdvFilterParameterNode.Nodes.Count = 0 AndAlso Not DataConnections.PrefixSchema(ReturnParentNodeAtLevel(CurrentAdvFilterParameterNode, 1).GetDisplayText("")) Then
                            ElseIf NodeLevel = 2 AndAlso CurrentAdvFilterParameterNode.Nodes.Count = 0 AndAlso DataConnections.PrefixSchema(ReturnParentNodeAtLevel(CurrentAdvFilterParameterNode, 2).GetDisplayText("")) Then
                            End If
                        Else
                            If DataConnections.PrefixSchema() Then
                            Else
                                ' A top-level node that has no children yet loads them from the
                                ' selected connection. Because the load happens only while
                                ' Nodes.Count is 0, later clicks on the same node do not reload
                                ' it.
                                If NodeLevel = 0 Then
                                    If CurrentAdvFilterParameterNode.Nodes.Count = 0 Then
                                        ' A closed connection is reopened before SetConnection and
                                        ' the child load use it.
                                        If DataConnections.Closed(DataConnections.SelectedConnection) Then
                                            Dim Reopened As Boolean = DataConnections.ReOpenConnection(DataConnections.SelectedConnection)
                                        End If
                                        ResetTVFilesImages()
                                        DataConnections.SetConnection(DataConnections.SelectedConnection)
                                        LoadTreeNodeChildren(DataConnections.ReturnConnection(DataConnections.SelectedConnection), CurrentAdvFilterParameterNode, "", CStr(CurrentAdvFilterParameterNode.GetValue(0)))
                                    End If
                                ElseIf NodeLevel = 2 Then
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            DataConnections.InThread = False
        Catch ex As Exception
            ' On any failure the thread flag is cleared and the file tree images are reset, so the
            ' tree is not left in a busy state.
            DataConnections.InThread = False
            ResetTVFilesImages()
        End Try
    End Sub
    ''' <summary>
    ''' Sets the cube layout from current control sizes. For example, a 1000-pixel table/fields
    ''' container puts its splitter at 350.
    ''' </summary>
    Public Sub SetCubeSizes()
        Try
            Dim widthstables As Double = (splitContainerTablesFields.Width * 0.35)
            splitContainerTablesFields.SplitterPosition = CInt(widthstables)
            SplitContainerColumnsAndRows.SplitterPosition = CInt((SplitContainerColumnsAndRows.Width / 2))
            ' Placing the splitter at the full width gives the measures panel the whole width.
            SplitContainerMeasuresAndFilters.SplitterPosition = SplitContainerMeasuresAndFilters.Width
            If GridControlDeepSeeDrillDown.Visible = True Then
                ' The drill-down grid gets half the height only while it is visible; otherwise the
                ' splitter moves to the bottom.
                SplitContainerDrillDown.SplitterPosition = ((SplitContainerDrillDown.Height / 2))
            Else
                SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Handles the Resize event of the VDMMain control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    Private Sub VDMMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Query and job splitters are recalculated on every resize, whatever the connection type.
        Try
            setSizesOfAdvQueryFiltersInNewView()
            ResizeNewViewElementsControls()
            setSizesOfJobQueryFiltersInNewView()

            Dim optrans As ConnectionSchema = DataConnections.ReturnConnection(DataConnections.SelectedConnection)
            ' Cube splitters are resized only for CUBE or ASConnection connections, and are
            ' skipped when no connection is selected.
            If Not optrans Is Nothing Then
                If optrans.DConnection.Type = "CUBE" Or optrans.DConnection.Type = "ASConnection" Then
                    SetCubeSizes()
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Gives each of the three panels a third of PanelControl9's height, so a 600-pixel panel gives
    ''' 200 each.
    ''' </summary>
    Private Sub ResizeNewViewElementsControls()

        PanelControl5.Height = PanelControl9.Height / 3
        PanelControl16.Height = PanelControl9.Height / 3
        PanelControl3.Height = PanelControl9.Height / 3
    End Sub
    Private Sub setSizesOfAdvQueryFiltersInNewView()
        Try
            Dim Measure As Single = GetScreenPercentageMeasure()

            Dim mPanelParamsWidth = If(AdvQueryParamsPanelWidth, 1) * Measure
            Dim mPanelDescriptionHeight = If(AdvQueryParamsDescriptionPanelHeight, 1) * Measure

            ' The parameter splitter sits at 60% of PanelControl2's width, for example 300 of 500
            ' pixels.
            Me.SplitContainterParameters.SplitterPosition = PanelControl2.Width - (PanelControl2.Width * 0.4)
            ' The description splitter sits at 60% of the tab control's height.
            Me.SplitContainerParameterDescription.SplitterPosition = TabControlParameters.Height - (TabControlParameters.Height * 0.4)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub setSizesOfJobQueryFiltersInNewView()
        Try
            Dim Measure As Single = GetScreenPercentageMeasure()

            Dim mPanelParamsWidth = If(AdvQueryParamsPanelWidth, 1) * Measure
            Dim mPanelDescriptionHeight = If(AdvQueryParamsDescriptionPanelHeight, 1) * Measure

            ' Job parameters take 35% of PanelJob's width, for example 280 of 800 pixels.
            SplitterASViewsExecutionsParameters.SplitPosition = PanelJob.Width - (PanelJob.Width * 0.65)
            ' Executions splitter at 60% of its container's width.
            SplitContainerASViewsExecutions.SplitterPosition = SplitContainerASViewsExecutions.Width - (SplitContainerASViewsExecutions.Width * 0.4)
            ' Execution properties splitter at 70% of its container's height.
            SplitContainerJobViewExecutionProperties.SplitterPosition = SplitContainerJobViewExecutionProperties.Height - (SplitContainerJobViewExecutionProperties.Height * 0.3)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the screen's horizontal DPI relative to 96, so 144 DPI gives 1.5. The Graphics
    ''' object for the desktop handle is disposed once the value is read.
    ''' </summary>
    Private Function GetScreenPercentageMeasure() As Single
        Dim G As Graphics = Graphics.FromHwnd(IntPtr.Zero)
        Dim k As Single = G.DpiX
        G.Dispose()
        Return k / 96
    End Function

    ''' <summary>
    ''' Handles the ButtonClick event of the BtnRemoveColumnGroup control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="DevExpress.XtraEditors.Controls.ButtonPressedEventArgs"/> instance containing the event data.</param>
    Private Sub BtnRemoveColumnGroup_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles BtnRemoveColumnGroup.ButtonClick
        ' Only the predefined Delete button acts; it removes the focused column group inside
        ' BeginUpdate/EndUpdate.
        Try
            Dim triEdit As ButtonEdit = CType(sender, ButtonEdit)
            Dim Button As EditorButton = e.Button
            Select Case DirectCast(Button.Kind, ButtonPredefines)
                Case ButtonPredefines.Delete
                    With TLColumnGroups
                        .BeginUpdate()
                        TLColumnGroups.Nodes.Remove(TLColumnGroups.FocusedNode)
                        .EndUpdate()
                    End With
                    SetViewChanged()
                    TLColumnGroups.ExpandAll()
                    ' The grouping is reapplied, and the search runs again only if any column or
                    ' row group is left.
                    If TCubeFilterInGroupBy() = True Then
                        VDMInitiateSearch()
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Handles the ButtonClick event of the BtnRemoveRowGroup control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="DevExpress.XtraEditors.Controls.ButtonPressedEventArgs"/> instance containing the event data.</param>
    Private Sub BtnRemoveRowGroup_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles BtnRemoveRowGroup.ButtonClick
        ' Mirrors the column-group removal for the row-group tree.
        Try
            Dim triEdit As ButtonEdit = CType(sender, ButtonEdit)
            Dim Button As EditorButton = e.Button
            Select Case DirectCast(Button.Kind, ButtonPredefines)
                Case ButtonPredefines.Delete
                    With TLRowGroups
                        .BeginUpdate()
                        TLRowGroups.Nodes.Remove(TLRowGroups.FocusedNode)
                        .EndUpdate()
                    End With
                    SetViewChanged()
                    TLRowGroups.ExpandAll()
                    If TCubeFilterInGroupBy() = True Then
                        VDMInitiateSearch()
                    End If
            End Select
        Catch ex As Exception

        End Try

    End Sub
    Private Sub TLMDXFields_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles TLMDXFields.DragOver
        ' The field tree never accepts drops, not even its own nodes, so it acts only as a drag
        ' source.
        e.Effect = DragDropEffects.None
    End Sub
    Private Sub TLMDXFields_CalcNodeDragImageIndex(ByVal sender As Object, ByVal e As CalcNodeDragImageIndexEventArgs) Handles TLMDXFields.CalcNodeDragImageIndex
        ' Index -1 shows no drop-position image while dragging over the field tree.
        e.ImageIndex = -1
    End Sub

    ''' <summary>
    ''' Handles the ButtonClick event of the BtnRemoveMeasure control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="DevExpress.XtraEditors.Controls.ButtonPressedEventArgs"/> instance containing the event data.</param>
    Private Sub BtnRemoveMeasure_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles BtnRemoveMeasure.ButtonClick
        ' Removes the first view measure whose Name matches the focused node's first value
        ' (case-insensitive), then removes the node, keeping the view's list and the tree in step.
        Try
            Dim triEdit As ButtonEdit = CType(sender, ButtonEdit)
            Dim Button As EditorButton = e.Button
            Dim optrans As ViewInfo = Views.ReturnView
            Select Case DirectCast(Button.Kind, ButtonPredefines)
                Case ButtonPredefines.Delete
                    For i = 0 To optrans.Measures.Count - 1
                        If optrans.Measures(i).Name = TLMeasures.FocusedNode.GetValue(0) Then
                            optrans.Measures.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    With TLMeasures
                        .BeginUpdate()
                        TLMeasures.Nodes.Remove(TLMeasures.FocusedNode)
                        .EndUpdate()
                    End With
                    SetViewChanged()
                    TLMeasures.ExpandAll()
                    If TCubeFilterInGroupBy() = True Then
                        VDMInitiateSearch()
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Determines whether In GroupBy.
    ''' </summary>
    ''' <returns>
    '''   <c>true</c> if In GroupBy; otherwise, <c>false</c>.
    ''' </returns>
    Private Function TCubeFilterInGroupBy() As Boolean
        ' SetGroupByInView runs first, so the view reflects both trees before they are counted.
        ' Returns True when any column or row group exists. With no groups, it clears the pivot
        ' preview's data source and fields and returns False, and callers then skip the search.
        SetGroupByInView()
        MakeChanged = False
        If TLColumnGroups.Nodes.Count > 0 Then
            Return True
        Else
            If TLRowGroups.Nodes.Count > 0 Then
                Return True
            Else
                PivotCubePreview.DataSource = Nothing
                PivotCubePreview.Fields.Clear()
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Handles the MouseUp event of the TLMDXFields control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Forms.MouseEventArgs"/> instance containing the event data.</param>
    Private Sub LayoutTLMDXFieldsMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TLMDXFields.MouseUp
        ' A right click opens the cube popup menu at the click point, converted to screen
        ' coordinates.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim TL As TreeList = CType(sender, TreeList)
            Dim menuLocation As Point = TL.PointToScreen(e.Location)
            PMMDXCube.ShowPopup(menuLocation, TL)
        End If
    End Sub
    ''' <summary>
    ''' Expands every node of the field tree; any error is ignored.
    ''' </summary>
    Private Sub BtnExpandAllMDX_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExpandAllMDX.ItemClick
        Try
            TLMDXFields.ExpandAll()
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
