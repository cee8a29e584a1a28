' This partial form drives the report-setup tree lists. The filter tree holds one condition per
' row. New rows get "WHERE" in the second cell and the CONTAINS operator caption in the fourth,
' and the value goes in column 2. The grouping, summary and sorting trees each reset to a single
' default row. Button-edit handlers add, delete, outdent and indent rows. Filter edits then call
' SetAndCreateStatement and usually RefreshStatement to rebuild the statement text. Values reach
' column 2 through popup menus that are rebuilt on every open from the current view's parameters
' and report tables, from user-defined fields, or from a chosen list file. Option Compare Text
' makes string comparisons here, including Select Case, case-insensitive.
Option Compare Text

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Tab control that contains tbPageFilter; ResetTLFilter switches it to that page.
    ''' </summary>
    Friend WithEvents tbFSGS As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tbPageFilter As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TLFilter As DevExpress.XtraTreeList.TreeList
    Friend WithEvents cmbFilterFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents BarSubFields As DevExpress.XtraBars.BarSubItem
    Friend WithEvents TLFilterMenu As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BarSubParameters As DevExpress.XtraBars.BarSubItem
    Friend WithEvents TLGrouping As DevExpress.XtraTreeList.TreeList
    Friend WithEvents cmbGroup As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents TLSummary As DevExpress.XtraTreeList.TreeList
    Friend WithEvents CmbSummaryField As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents TLSorting As DevExpress.XtraTreeList.TreeList
    Friend WithEvents cmbSortFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents BarSubDefinedFields As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SVGCollectionDatatypes As DevExpress.Utils.SvgImageCollection

#Region "Definitions"

    ''' <summary>
    ''' Set to TLFilter's focused row on every focus change, so it holds the most recently focused
    ''' filter row.
    ''' </summary>
    Private CurrentFilterNode As DevExpress.XtraTreeList.Nodes.TreeListNode

    ''' <summary>
    ''' Maps an operator caption to its short code, for example "IS NOT BETWEEN" gives "NBETWEEN".
    ''' Because of Option Compare Text, "is not between" matches too. "IN" and "CONTAINED IN" both
    ''' give "IN", "File" and "Param" pass through unchanged, and any unknown caption gives an empty
    ''' string.
    ''' </summary>
    Private Function ReturnAndOr(FilterCaption As String) As String
        Select Case FilterCaption
            Case "EQUALS"
                Return "EQ"
            Case "DOES NOT EQUAL"
                Return "DNE"
            Case "GREATER THAN"
                Return "GT"
            Case "LESS THAN"
                Return "LT"
            Case "GREATER THAN OR EQUAL"
                Return "GTE"
            Case "LESS THAN OR EQUAL"
                Return "LTE"
            Case "DOES NOT CONTAIN"
                Return "DNC"
            Case "IS EMPTY"
                Return "ISEMPTY"
            Case "IS NOT EMPTY"
                Return "ISNEMPTY"
            Case "LIKE"
                Return "LIKE"
            Case "CONTAINS"
                Return "CONTAINS"
            Case "IS BETWEEN"
                Return "BETWEEN"
            Case "IN"
                Return "IN"
            Case "OUT"
                Return "OUT"
            Case "IS NOT BETWEEN"
                Return "NBETWEEN"
            Case "CONTAINED IN"
                Return "IN"
            Case "File"
                Return "File"
            Case "Param"
                Return "Param"
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "REPORT SETUP"

#Region "REPORT - TREELISTS"
    ''' <summary>
    ''' Row buttons: Up inserts a sibling after the focused row, Close deletes it, SpinLeft outdents
    ''' and SpinRight indents. Any exception is swallowed, including the one raised when no row is
    ''' focused.
    ''' </summary>
    Private Sub btnAddFilter_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddFilter.ButtonClick
        Try
            Dim editor As DevExpress.XtraEditors.ButtonEdit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                    TLFilter.BeginUpdate()
                    Dim prevnode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                    ' The new row gets the focused row's parent, so it becomes a sibling; a
                    ' root-level row leaves prevnode as Nothing and the new row is added at root
                    ' level.
                    If TLFilter.FocusedNode.ParentNode Is Nothing Then

                    Else
                        prevnode = TLFilter.FocusedNode.ParentNode
                    End If
                    ' AppendNode puts the row last among its siblings, and the next line moves it
                    ' just after the focused row. For example, with the focused row at index 1 of
                    ' four siblings, the new row is appended at index 4 and then moved to index 2.
                    Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.AppendNode(New Object() {"", "WHERE", "", "CONTAINS", Nothing, True}, prevnode)
                    TLFilter.SetNodeIndex(Node, TLFilter.GetNodeIndex(TLFilter.FocusedNode) + 1)
                    TLFilter.EndUpdate()
                    TLFilter.ExpandAll()
                    SetAndCreateStatement()
                    RefreshStatement()
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Close
                    TLFilter.BeginUpdate()
                    TLFilter.DeleteNode(TLFilter.FocusedNode)
                    TLFilter.EndUpdate()
                    ' Deleting the only row would leave an empty filter, so a single default WHERE
                    ' row is recreated and the field list is kept; this path rebuilds the
                    ' statement without calling RefreshStatement.
                    If TLFilter.Nodes.Count = 0 Then
                        ResetTLFilter(False)
                        SetAndCreateStatement()
                    Else
                        TLFilter.ExpandAll()
                        SetAndCreateStatement()
                        RefreshStatement()
                    End If
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.SpinLeft
                    TLFilter.BeginUpdate()
                    If TLFilter.FocusedNode.ParentNode IsNot Nothing Then
                        ' Outdent moves the row to its grandparent. For a child of a root-level
                        ' row the grandparent is Nothing. The returned flag is not used.
                        Dim moved As Boolean = TLFilter.MoveNode(TLFilter.FocusedNode, TLFilter.FocusedNode.ParentNode.ParentNode)
                    End If
                    TLFilter.EndUpdate()
                    TLFilter.ExpandAll()
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.SpinRight
                    TLFilter.BeginUpdate()
                    ' Indent: the focused row becomes a child of its previous sibling.
                    Dim prevnode As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.FocusedNode.PrevNode
                    Dim moved As Boolean = TLFilter.MoveNode(TLFilter.FocusedNode, prevnode)
                    TLFilter.EndUpdate()
                    TLFilter.ExpandAll()
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the filter tree to one root WHERE/CONTAINS row, optionally clears the field choices,
    ''' and brings the filter tab forward.
    ''' </summary>
    Public Sub ResetTLFilter(ClearFields As Boolean)
        TLFilter.Nodes.Clear()
        Dim PARENTNODE As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLFilter.AppendNode(New Object() {"", "WHERE", "", "CONTAINS", Nothing, True}, PARENTNODE)
        If ClearFields = True Then
            cmbFilterFields.Items.Clear()
        End If
        tbFSGS.SelectedTabPage = tbPageFilter
    End Sub

    ''' <summary>
    ''' Same reset pattern as the filter tree: one root row captioned "GROUP 1", with field choices
    ''' cleared only when asked.
    ''' </summary>
    Public Sub ResetTLGroup(ClearFields As Boolean)
        TLGrouping.Nodes.Clear()
        Dim PARENTNODE As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLGrouping.AppendNode(New Object() {"", "GROUP 1"}, PARENTNODE)
        If ClearFields Then
            cmbGroup.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Reset to a single "SUMMARY 1" row; summary field choices are cleared only when ClearFields
    ''' is True.
    ''' </summary>
    Private Sub ResetTLSummary(ClearFields As Boolean)
        TLSummary.Nodes.Clear()
        Dim PARENTNODE As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSummary.AppendNode(New Object() {"", "SUMMARY 1"}, PARENTNODE)
        If ClearFields Then
            CmbSummaryField.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Reset to a single "SORT 1" row; sort field choices are cleared only when ClearFields is
    ''' True.
    ''' </summary>
    Private Sub ResetTLSorting(ClearFields As Boolean)
        TLSorting.Nodes.Clear()
        Dim PARENTNODE As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSorting.AppendNode(New Object() {"", "SORT 1"}, PARENTNODE)
        If ClearFields Then
            cmbSortFields.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Runs when focus leaves the field editor, not on each value change, and rebuilds the
    ''' statement without refreshing it.
    ''' </summary>
    Private Sub TLFilter_EditValueChanged(sender As Object, e As System.EventArgs) Handles cmbFilterFields.Leave
        Try
            TLFilter.ExpandAll()
            SetAndCreateStatement()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After a field is picked, focus moves to column 2 so the value can be entered next.
    ''' </summary>
    Private Sub cmbFilterFields_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbFilterFields.SelectedValueChanged
        Try
            TLFilter.BeginSelection()
            TLFilter.FocusedColumn = TLFilter.Columns(2)
            TLFilter.EndSelection()
            If Not bEventStoppingProcess Then
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Only the ellipsis button acts. Both menus are rebuilt immediately before the popup opens at
    ''' the mouse position, so they match the current view and tables.
    ''' </summary>
    Private Sub btnFilterInText_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnValueText.ButtonClick
        Dim editor As DevExpress.XtraEditors.ButtonEdit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
        Select Case e.Button.Kind
            Case DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis
                PrepTLFilterMenu()
                PrepTLFieldsMenu()
                TLFilterMenu.ShowPopup(MousePosition)
        End Select
    End Sub

    ''' <summary>
    ''' The items are collected before ClearLinks, because clearing removes only the links.
    ''' Detaching TLFilter_MenuClick and disposing each item keeps repeated openings from piling up
    ''' items and handlers. One button is then added for each parameter of the current view; with no
    ''' parameters, Params is -1 and the loop does not run.
    ''' </summary>
    Private Sub PrepTLFilterMenu()
        '------HIDDEN PARAMETERS
        Dim oldItems As New List(Of DevExpress.XtraBars.BarItem)
        For Each oldLink As DevExpress.XtraBars.BarItemLink In BarSubParameters.ItemLinks
            oldItems.Add(oldLink.Item)
        Next
        BarSubParameters.ClearLinks()
        For Each oldItem As DevExpress.XtraBars.BarItem In oldItems
            RemoveHandler oldItem.ItemClick, AddressOf TLFilter_MenuClick
            oldItem.Dispose()
        Next
        Dim TempView As ViewInfo = ViewInfoCollection.ReturnView()
        Dim Params As Integer = TempView.Parameters.Count - 1
        For k As Integer = 0 To Params
            Dim Param As ViewParameter = TempView.Parameters(k)
            Dim btnitem As New DevExpress.XtraBars.BarButtonItem
            btnitem.Caption = Param.Name
            AddHandler btnitem.ItemClick, AddressOf TLFilter_MenuClick
            Dim newlink As DevExpress.XtraBars.BarItemLink = BarSubParameters.AddItem(btnitem)
        Next
    End Sub

    ''' <summary>
    ''' Fills the user-defined-fields submenu from the selected connection. A Nothing list leaves
    ''' the submenu empty, and any exception is swallowed, leaving whatever was added up to that
    ''' point.
    ''' </summary>
    Public Sub PrepUDFS()
        Try
            BarSubDefinedFields.ClearLinks()
            Dim userdfields As List(Of String) = U2.ReturnUDFsIRIS(cmbOraSelect.ReturnConnection(cmbOraSelect.SelectedConnection))
            If Not userdfields Is Nothing Then
                For k As Integer = 0 To userdfields.Count - 1
                    Dim btnitem As New DevExpress.XtraBars.BarButtonItem
                    btnitem.Caption = userdfields(k)
                    AddHandler btnitem.ItemClick, AddressOf TLFilter_MenuClick
                    Dim newlink As DevExpress.XtraBars.BarItemLink = BarSubDefinedFields.AddItem(btnitem)
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the clicked item's caption into column 2 of the focused row, then returns focus to
    ''' the tree.
    ''' </summary>
    Private Sub TLFilter_MenuClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), e.Item.Caption)
        Dim success As Boolean = TLFilter.Focus()
    End Sub

    ''' <summary>
    ''' Builds one submenu per report table, captioned with the table name, and one button per field
    ''' inside it. Each button's icon index comes from the field's DataTypeIndex.
    ''' </summary>
    Private Sub PrepTLFieldsMenu()
        '---COLUMNS
        BarSubFields.ClearLinks()
        Dim Tables As Integer = ViewInfoCollection.View.ReportTables.Count - 1
        For t As Integer = 0 To Tables
            Dim Table As PELLANIATable = ViewInfoCollection.View.ReportTables(t)
            Dim SubCat_SubItem As New DevExpress.XtraBars.BarSubItem With {.Caption = Table.TableName, .Manager = BarSubFields.Manager, .ImageIndex = 0}
            ' The same image collection is assigned on every pass, so each ImageIndex on these
            ' items resolves against the data-type icons.
            SubCat_SubItem.Manager.Images = SVGCollectionDatatypes
            Dim Fields As Integer = Table.Fields.Count - 1
            For f As Integer = 0 To Fields
                Dim btnitem As New DevExpress.XtraBars.BarButtonItem
                btnitem.Caption = Table.Fields(f).FieldName
                btnitem.ImageIndex = CInt(Table.Fields(f).DataTypeIndex)
                AddHandler btnitem.ItemClick, AddressOf TLFilterUDFBarSubbut_MenuClick
                Dim newlink As DevExpress.XtraBars.BarItemLink = SubCat_SubItem.AddItem(btnitem)
            Next
            Dim newlink4 As DevExpress.XtraBars.BarItemLink = BarSubFields.AddItem(SubCat_SubItem)
        Next
    End Sub

    Private Sub TLFilterUDFBarSubbut_MenuClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        ' e.Link.OwnerItem is the table submenu, so choosing field Name under table Customers
        ' stores "Customers.Name". The statement is refreshed here but not rebuilt.
        TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), e.Link.OwnerItem.Caption & "." & e.Item.Caption)
        Dim success As Boolean = TLFilter.Focus()
        RefreshStatement()
    End Sub

    ''' <summary>
    ''' Leaving the value editor rebuilds the statement and then refreshes it.
    ''' </summary>
    Private Sub txtFilterValue_Leave(sender As Object, e As EventArgs) Handles txtFilterValue.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
        RefreshStatement()
    End Sub

    Private Sub btnValueText_Leave(sender As Object, e As EventArgs) Handles btnValueText.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
        RefreshStatement()
    End Sub

    ''' <summary>
    ''' Leaving the operator editor rebuilds the statement only.
    ''' </summary>
    Private Sub cmb_Operators_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbOperators.Leave
        TLFilter.ExpandAll()
        SetAndCreateStatement()
    End Sub

    ''' <summary>
    ''' Once an operator is chosen, focus moves on to the value column, as it does after picking a
    ''' field.
    ''' </summary>
    Private Sub cmbOperators_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbOperators.SelectedValueChanged
        Try
            TLFilter.BeginSelection()
            TLFilter.FocusedColumn = TLFilter.Columns(2)
            TLFilter.EndSelection()
            If Not bEventStoppingProcess Then
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A row dropped by drag and drop changes the tree shape, so the statement is rebuilt.
    ''' </summary>
    Private Sub TLFilter_AfterDropNode(sender As Object, e As DevExpress.XtraTreeList.AfterDropNodeEventArgs) Handles TLFilter.AfterDropNode
        SetAndCreateStatement()
        If Not bEventStoppingProcess Then
        End If
    End Sub

    Private Sub TLFilter_FocusedNodeChanged(sender As Object, e As DevExpress.XtraTreeList.FocusedNodeChangedEventArgs) Handles TLFilter.FocusedNodeChanged
        Try
            ' Kept in step with the tree's focus even when bEventStoppingProcess is set.
            CurrentFilterNode = TLFilter.FocusedNode
            If Not bEventStoppingProcess Then
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "IN TEXT FUNCTIONALITY"
    ''' <summary>
    ''' Picks a .txt list file starting in the lists directory; concatenating with "" turns a
    ''' Nothing directory into an empty string.
    ''' </summary>
    Private Sub btnAddList_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAddList.ItemClick
        OpenFileDialog1.Filter = "List files (*.txt)|*.txt"
        OpenFileDialog1.InitialDirectory = ViewManagerConnection.ListsDirectory & ""
        ' FileName is cleared first so that a cancelled dialog leaves ListFileURL empty and the
        ' focused row is left unchanged.
        OpenFileDialog1.FileName = ""
        Dim result As DialogResult = OpenFileDialog1.ShowDialog()
        ListFileURL = OpenFileDialog1.FileName
        If ListFileURL = "" Then

        Else
            ' The value is stored with a "File: " prefix in column 2 of the focused row.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "File: " & ListFileURL)
            Dim success As Boolean = TLFilter.Focus()
        End If
    End Sub

#End Region

#Region "GROUPING"
    ''' <summary>
    ''' Leaving the connective editor rebuilds the statement.
    ''' </summary>
    Private Sub cmbAndOr_EditValueChanged(sender As Object, e As EventArgs) Handles cmbAndOr.Leave
        SetAndCreateStatement()
    End Sub

    Private Sub cmbAndOr_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbAndOr.SelectedValueChanged
        ' The statement is rebuilt on every selection. The column hop and refresh are skipped
        ' while bEventStoppingProcess is set, and focus ends on column 3.
        SetAndCreateStatement()
        If Not bEventStoppingProcess Then
            TLFilter.BeginSelection()
            TLFilter.FocusedColumn = TLFilter.Columns(2)
            TLFilter.FocusedColumn = TLFilter.Columns(3)
            TLFilter.EndSelection()
            RefreshStatement()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the filter row buttons for the grouping tree. Every action clears bGroupingCurrent,
    ''' but only add and delete refresh the statement. Any exception, such as no focused row, is
    ''' swallowed.
    ''' </summary>
    Private Sub btnAddRemoveGroup_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddRemoveGroup.ButtonClick
        Try
            Dim editor As DevExpress.XtraEditors.ButtonEdit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                    TLGrouping.BeginUpdate()
                    Dim prevnode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                    If TLGrouping.FocusedNode.ParentNode Is Nothing Then

                    Else
                        prevnode = TLGrouping.FocusedNode.ParentNode
                    End If
                    ' Every inserted row is captioned "GROUP 1" wherever it is placed.
                    Dim Node As DevExpress.XtraTreeList.Nodes.TreeListNode = TLGrouping.AppendNode(New Object() {"", "GROUP 1"}, prevnode)
                    ' Places the appended row directly after the focused row, using the same index
                    ' arithmetic as the filter tree.
                    TLGrouping.SetNodeIndex(Node, TLGrouping.GetNodeIndex(TLGrouping.FocusedNode) + 1)
                    TLGrouping.EndUpdate()
                    RefreshStatement()
                    bGroupingCurrent = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Close
                    TLGrouping.BeginUpdate()
                    TLGrouping.DeleteNode(TLGrouping.FocusedNode)
                    TLGrouping.EndUpdate()
                    ' Deleting the last group row restores the single default row and keeps the
                    ' group field choices.
                    If TLGrouping.Nodes.Count = 0 Then
                        ResetTLGroup(False)
                    Else

                    End If
                    RefreshStatement()
                    bGroupingCurrent = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.SpinLeft
                    TLGrouping.BeginUpdate()
                    If TLGrouping.FocusedNode.ParentNode IsNot Nothing Then
                        ' Moves the row to its grandparent, or to root level when its parent is a
                        ' root-level row.
                        Dim moved As Boolean = TLGrouping.MoveNode(TLGrouping.FocusedNode, TLGrouping.FocusedNode.ParentNode.ParentNode)
                    End If
                    TLGrouping.EndUpdate()
                    bGroupingCurrent = False
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.SpinRight
                    TLGrouping.BeginUpdate()
                    Dim prevnode As DevExpress.XtraTreeList.Nodes.TreeListNode = TLGrouping.FocusedNode.PrevNode
                    ' Indents the group row under its previous sibling.
                    Dim moved As Boolean = TLGrouping.MoveNode(TLGrouping.FocusedNode, prevnode)
                    TLGrouping.EndUpdate()
                    bGroupingCurrent = False
            End Select
        Catch ex As Exception

        End Try

    End Sub

#End Region

#End Region

End Class
End Namespace
