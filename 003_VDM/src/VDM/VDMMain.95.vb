' Handles the editing events of the sort, grouping, summary and filter tree lists on the main
' ribbon form, and of the file tree. Many handlers change a tree list and then call
' SetAndCreateStatement, so the statement and preview follow each edit. The handlers that test
' bNoFill do nothing while it is True, so filling the controls from code causes no rebuild.
' Several handlers move focus between two columns inside BeginSelection/EndSelection before
' rebuilding. Option Compare Text makes every = and <> string test here ignore case, including the
' caption test and the empty-string tests.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars

Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports DevExpress.XtraEditors.Repository
Imports CrystalDecisions.ReportSource
Imports Newtonsoft.Json
Imports DevExpress.Utils
Imports DevExpress.Utils.Commands
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraLayout.Helpers
Imports DevExpress.XtraBars.Ribbon.Design
Imports System.Net.Http
Imports DevExpress.DataAccess.Native.Web
Imports Plugins

Namespace VDM
Partial Public Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private CopiedFromNode As DevExpress.XtraTreeList.Nodes.TreeListNode

    ''' <summary>
    ''' Edits the sort tree through the button that was pressed. Minus inserts a blank sibling,
    ''' Delete removes the node, Up moves it out one level and Down moves it in one level. Any
    ''' exception is swallowed, so a click with no focused node does nothing.
    ''' </summary>
    Private Sub btnAddRemoveSort_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddRemoveSort.ButtonClick
        Try
            Dim edit As DevExpress.XtraEditors.ButtonEdit
            edit = CType(sender, DevExpress.XtraEditors.ButtonEdit)
            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Minus
                    With TLSorting
                        ' begin updating
                        .BeginUpdate()
                        ' a) get a root node for appending a subnode
                        Dim aRootNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
                        ' The empty branch leaves aRootNode as Nothing, so a new node next to a
                        ' top-level node is appended at the top level.
                        If TLSorting.FocusedNode.ParentNode Is Nothing Then
                        Else
                            aRootNode = TLSorting.FocusedNode.ParentNode
                        End If
                        ' The new node has an empty first column and a translated caption in the
                        ' second. CustomDrawNodeCell later draws the empty first cell with
                        ' placeholder text.
                        Dim newNode As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSorting.AppendNode(New Object() {"", VDMLangMap.Translate(334168)}, aRootNode)
                        ' AppendNode adds the node at the end of its sibling list, so it is moved
                        ' to just after the focused node. For example, if the focused node is at
                        ' index 2, the new node goes to index 3.
                        TLSorting.SetNodeIndex(newNode, TLSorting.GetNodeIndex(TLSorting.FocusedNode) + 1)


                        ' end updating
                        .EndUpdate()
                    End With
                    ' refresh preview
                    Call frmResultsViewer.SetAndCreateStatement()

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Delete
                    ' begin updating
                    With TLSorting
                        .BeginUpdate()
                        ' a) remove focused node
                        TLSorting.DeleteNode(TLSorting.FocusedNode)
                        ' end updating
                        .EndUpdate()
                    End With
                    ' When the last sort node has been deleted, the up/down buttons are switched
                    ' off and the statement is not rebuilt. Otherwise the preview is refreshed.
                    If TLSorting.Nodes.Count = 0 Then
                        CheckButtonUpDown(False)
                    Else
                        Call frmResultsViewer.SetAndCreateStatement()
                    End If
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                    With TLSorting
                        ' begin updating
                        .BeginUpdate()
                        ' a) change parents
                        If TLSorting.FocusedNode.ParentNode IsNot Nothing Then
                            ' Makes the node a sibling of its former parent. When the parent is a
                            ' top-level node, the grandparent is Nothing, so the node moves to the
                            ' top level. Top-level nodes are left as they are. Up and Down do not
                            ' rebuild the statement.
                            TLSorting.MoveNode(TLSorting.FocusedNode, TLSorting.FocusedNode.ParentNode.ParentNode)
                        End If


                        ' end updating
                        .EndUpdate()
                    End With
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down

                    With TLSorting
                        ' b) move up
                        .BeginUpdate()
                        ' The focused node becomes a child of its previous sibling. The first
                        ' sibling has none and stays where it is.
                        Dim n As DevExpress.XtraTreeList.Nodes.TreeListNode = TLSorting.FocusedNode.PrevNode
                        Dim berror As Boolean = False
                        If n IsNot Nothing Then berror = TLSorting.MoveNode(TLSorting.FocusedNode, n)
                        ' end updating
                        .EndUpdate()
                    End With
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only changes what is painted. The node value stays empty, so code that reads the cell still
    ''' sees "".
    ''' </summary>
    Private Sub TLSorting_CustomDrawNodeCell(sender As Object, e As DevExpress.XtraTreeList.CustomDrawNodeCellEventArgs) Handles TLSorting.CustomDrawNodeCell
        ' Because of Option Compare Text, the caption must match the translated text only up to
        ' case. And evaluates both sides.
        If (e.Column.Caption = VDMLangMap.Translate(333936)) _
            And e.CellText = "" Then
            e.CellText = VDMLangMap.Translate(392387)
        End If
    End Sub

    ' Handler to treat grouping as an un-ordered list.
#Region "Grouping focus fix"

    ''' <summary>
    ''' Runs when the grouping choice changes, unless bNoFill is set. Focus goes to column 1 and
    ''' back to column 0 inside one selection batch, and then the statement is rebuilt.
    ''' </summary>
    Private Sub cmbGroup_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbGroup.SelectedValueChanged

        If bNoFill = False Then
            Me.TLGrouping.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLGrouping.FocusedColumn = Me.TLGrouping.Columns(1)
            Me.TLGrouping.FocusedColumn = Me.TLGrouping.Columns(0)
            Me.TLGrouping.EndSelection()

            'call populate grouping
            Call frmResultsViewer.SetAndCreateStatement()

            ' The change has already been sent to the statement, so the pending-apply flag is
            ' cleared.
            bIsApplyButtonDirty = False
        End If

    End Sub

    ''' <summary>
    ''' Works like cmbGroup_SelectedValueChanged, but moves focus the other way, so focus ends on
    ''' column 1 instead of column 0.
    ''' </summary>
    Private Sub cmbGroupOption_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbGroupOption.SelectedValueChanged
        If bNoFill = False Then
            'begin selection
            Me.TLGrouping.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLGrouping.FocusedColumn = Me.TLGrouping.Columns(0)
            Me.TLGrouping.FocusedColumn = Me.TLGrouping.Columns(1)

            'end selection
            Me.TLGrouping.EndSelection()

            'call populate grouping
            Call frmResultsViewer.SetAndCreateStatement()

            bIsApplyButtonDirty = False

        End If
    End Sub

    ''' <summary>
    ''' Does the same for the summary list, ending focus on column 0. There is no Handles clause, so
    ''' this handler runs only if it is attached elsewhere.
    ''' </summary>
    Private Sub TLSummary_ReturnedName_EditValueChanged(sender As Object, e As EventArgs)
        If bNoFill = False Then
            'begin selection
            Me.TLSummary.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLSummary.FocusedColumn = Me.TLSummary.Columns(1)
            Me.TLSummary.FocusedColumn = Me.TLSummary.Columns(0)

            'end selection
            Me.TLSummary.EndSelection()

            Call frmResultsViewer.SetAndCreateStatement()

            bIsApplyButtonDirty = False

        End If
    End Sub

    ''' <summary>
    ''' The summary counterpart of the option handler: focus passes through column 0 and ends on
    ''' column 1.
    ''' </summary>
    Private Sub TLSummary_Option_EditValueChanged(sender As Object, e As EventArgs)
        If bNoFill = False Then
            'begin selection
            Me.TLSummary.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLSummary.FocusedColumn = Me.TLSummary.Columns(0)
            Me.TLSummary.FocusedColumn = Me.TLSummary.Columns(1)

            'end selection
            Me.TLSummary.EndSelection()

            Call frmResultsViewer.SetAndCreateStatement()

            bIsApplyButtonDirty = False

        End If
    End Sub

    ''' <summary>
    ''' The sorting versions end focus on column 0 here and on column 1 in the option handler.
    ''' Unlike the grouping and summary handlers, they leave bIsApplyButtonDirty unchanged.
    ''' </summary>
    Private Sub TLSorting_ReturnedName_EditValueChanged(sender As Object, e As EventArgs)
        If bNoFill = False Then
            'begin selection
            Me.TLSorting.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLSorting.FocusedColumn = Me.TLSorting.Columns(1)
            Me.TLSorting.FocusedColumn = Me.TLSorting.Columns(0)

            'end selection
            Me.TLSorting.EndSelection()

            Call frmResultsViewer.SetAndCreateStatement()
        End If
    End Sub

    Private Sub TLSorting_Option_EditValueChanged(sender As Object, e As EventArgs)
        If bNoFill = False Then
            'begin selection
            Me.TLSorting.BeginSelection()

            ' Let's play with the focused column to fix this drag order thing
            Me.TLSorting.FocusedColumn = Me.TLSorting.Columns(0)
            Me.TLSorting.FocusedColumn = Me.TLSorting.Columns(1)

            'end selection
            Me.TLSorting.EndSelection()

            Call frmResultsViewer.SetAndCreateStatement()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Here the flag is cleared before the rebuild rather than after it.
    ''' </summary>
    Private Sub txtReturnedName_EditValueChanged(sender As Object, e As EventArgs)
        If bNoFill = False Then
            bIsApplyButtonDirty = False
            Call frmResultsViewer.SetAndCreateStatement()
        End If
    End Sub

    Private Sub txtReturnedNameGroup_EditValueChanged(sender As Object, e As EventArgs) Handles txtReturnedNameGroup.EditValueChanged
        If bNoFill = False Then
            bIsApplyButtonDirty = False
            Call frmResultsViewer.SetAndCreateStatement()
        End If
    End Sub




    ''' <summary>
    ''' Copies the ribbon check state to the results grid view, so numeric nulls are replaced
    ''' exactly when the item is checked.
    ''' </summary>
    Private Sub chkReplaceNumericNulls_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkReplaceNumericNulls.CheckedChanged
        If chkReplaceNumericNulls.Checked = True Then
            frmResultsViewer.ourgrid.View.ReplaceNumericNulls = True
        Else
            frmResultsViewer.ourgrid.View.ReplaceNumericNulls = False
        End If
    End Sub

    Private Sub NoSQL_ItemClick(sender As Object, e As ItemClickEventArgs)
        NoSQL.Show()
    End Sub


    ''' <summary>
    ''' Opens the custom list dialog for the focused filter row. The dialog starts with the row's
    ''' current value from column 2 and with a data type taken from the field named in column 0. It
    ''' then writes the result back and rebuilds the statement.
    ''' </summary>
    Private Sub BtnCreateEditValueList_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCreateEditValueList.ItemClick
        Dim _customlist As CustomList = New CustomList
        _customlist.ListValue = TLFilter.FocusedNode.GetValue(TLFilter.Columns(2))
        Dim strvalue As String = TLFilter.FocusedNode.GetValue(TLFilter.Columns(0))

        Dim strFDR As String = ""
        Dim strColumn As String = ""

        ' For an empty field name, only strvalue is replaced. strFDR and strColumn stay "", so the
        ' column lookup below finds nothing.
        If strvalue = "" Then
            strvalue = VDMLangMap.Translate(392387)
        Else
            Dim valParts() As String
            valParts = Split(strvalue, VDMLangMap.Translate(16185), , CompareMethod.Text)

            ' Splits the field name on the translated separator. With two parts, the first is the
            ' prefix and the second is the column. With three, the first two are joined again as
            ' the prefix, so "A<sep>B<sep>C" gives "A<sep>B" and "C". Any other count leaves both
            ' empty.
            Select Case valParts.Count
                Case 2
                    strFDR = valParts(0)
                    strColumn = valParts(1)
                Case 3
                    strFDR = valParts(0) & VDMLangMap.Translate(16185) & valParts(1)
                    strColumn = valParts(2)
            End Select
        End If


        ' If no grid column has a title that matches, the data type falls back to 0.
        If dxGetColumnFromTitleLanguage(GetdxColumns(frmResultsViewer.ourgrid.View, strFDR), strColumn) Is Nothing Then
            _customlist.FieldDataType = 0
        Else
            _customlist.FieldDataType = CInt(dxGetColumnFromTitleLanguage(GetdxColumns(frmResultsViewer.ourgrid.View, strFDR), strColumn).DataTypeIndex)
        End If

        _customlist.ShowDialog()
        ' A non-empty list is stored wrapped in translated opening and closing text. An empty
        ' result clears the value. In both cases focus moves from column 0 back to column 2.
        If _customlist.ListValue <> "" Then
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), VDMLangMap.Translate(3521) & _customlist.ListValue & VDMLangMap.Translate(3524))
            TLFilter.FocusedColumn = TLFilter.Columns(0)
            TLFilter.FocusedColumn = TLFilter.Columns(2)
        Else
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "")
            TLFilter.FocusedColumn = TLFilter.Columns(0)
            TLFilter.FocusedColumn = TLFilter.Columns(2)
        End If
        ' The dialog is disposed only after ListValue has been read.
        _customlist.Dispose()
        SetAndCreateStatement()
    End Sub

    Private Sub tvFiles_MouseClick(sender As Object, e As MouseEventArgs) Handles tvFiles.MouseClick
        Try
            Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo = tvFiles.CalcHitInfo(New System.Drawing.Point(e.X, e.Y))

            Select Case hitInfo.HitInfoType
                ' Only clicks on empty space or behind the columns clear the focus. Clicks on
                ' nodes keep the default behaviour.
                Case DevExpress.XtraTreeList.HitInfoType.Empty, DevExpress.XtraTreeList.HitInfoType.None, DevExpress.XtraTreeList.HitInfoType.BehindColumn
                    tvFiles.BeginUpdate()
                    ' The top index is read before focus is cleared and then restored, so a click
                    ' on blank space does not change the scroll position.
                    Dim index As Integer = tvFiles.TopVisibleNodeIndex
                    tvFiles.FocusedNode = Nothing
                    tvFiles.TopVisibleNodeIndex = index
                    tvFiles.EndUpdate()
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Private Sub tvFiles_PopupMenuShowing(sender As Object, e As DevExpress.XtraTreeList.PopupMenuShowingEventArgs) Handles tvFiles.PopupMenuShowing
        Try
            ' The file tree never shows a context menu.
            e.Allow = False
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAtTodayXYearsOut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtTodayXYearsOut.ItemClick
        Try
            ' Puts a translated preset expression into the value column of the focused filter row,
            ' then returns focus to the filter list. The statement is not rebuilt here. If no row
            ' is focused, the exception is ignored.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), VDMLangMap.Translate(298730))
            Dim res As Boolean = TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAtTodayXMonthsAgo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtTodayXMonthsAgo.ItemClick
        Try
            ' Same as the years-out preset, with a different translated expression.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), VDMLangMap.Translate(298800))
            Dim res As Boolean = TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAtTodayXMonthsOut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtTodayXMonthsOut.ItemClick
        Try
            ' Same as the other presets, with a different translated expression.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), VDMLangMap.Translate(298874))
            Dim res As Boolean = TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
