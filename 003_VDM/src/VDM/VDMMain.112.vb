' Handlers for the main ribbon form. They load the report grid's current data into the pivot grid,
' track the tree-list node under the mouse for the expand and collapse buttons, and send several
' filter-control clicks to one shared routine. They also walk nested row and column groups by
' caption to find a group key. State passes between handlers through form fields: currentTLNode is
' set by the tree list's MouseDown before the expand and collapse buttons read it, and
' pvtCurrentHitInfo is set just before the pivot context menu opens. Exceptions in the handlers
' are caught and ignored.
Option Compare Text

Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Net.Http
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports VB = Microsoft.VisualBasic
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The pivot is emptied first (source, fields, groups, filter) so fields and groups from an
    ''' earlier result do not carry over. RetrieveFields then builds fresh fields from the new
    ''' source before the display, date and group helpers run on them. The navigation caption
    ''' depends on whether more than one pivot row came out.
    ''' </summary>
    Private Sub BtnSendToPivotTab_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSendToPivotTab.Click
        Try
            pvtDetails.DataSource = Nothing
            pvtDetails.Fields.Clear()
            pvtDetails.Groups.Clear()
            pvtDetails.ActiveFilter.Clear()
            pvtDetails.DataSource = Me.dvgReportResults.DataSource
            pvtDetails.RetrieveFields()
            AutoShowPivotGridFields(pvtDetails)
            SetupPivotGridControlDateFieldNF(pvtDetails)
            pvtDetails.Groups.Add(PivotGridColumnGroup(pvtDetails))
            Try
                If pvtDetails.Cells.RowCount > 1 Then
                    Me.nbiPivot.Caption = getMasterStringValue(361709)
                Else
                    Me.nbiPivot.Caption = getMasterStringValue(18190)
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hit info from the most recent right-click on the pivot grid, kept so the popup menu's
    ''' handlers can tell what was clicked.
    ''' </summary>
    Dim pvtCurrentHitInfo As PivotGridHitInfo
    Private Sub BtnCollapseAllMDX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCollapseAllMDX.ItemClick
        Try
            TLMDXFields.CollapseAll()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' down holds the last mouse-down location. currentTLNode is the node the expand and collapse
    ''' buttons act on, and previousNode is the node that held that role before the latest click.
    ''' </summary>
    Dim down As Point
    Dim currentTLNode As TreeListNode
    Dim previousNode As TreeListNode
    ''' <summary>
    ''' Each click moves the old current node into previousNode and focuses the node under the
    ''' cursor. If anything fails, currentTLNode is cleared, so the expand and collapse buttons then
    ''' do nothing.
    ''' </summary>
    Private Sub TLMDXFields_MouseDown(sender As Object, e As MouseEventArgs) Handles TLMDXFields.MouseDown
        Try
            down = e.Location
            Dim hitInfo As TreeListHitInfo = TLMDXFields.CalcHitInfo(New Point(e.X, e.Y))

            If hitInfo IsNot Nothing Then
                previousNode = currentTLNode
                currentTLNode = hitInfo.Node
                TLMDXFields.SetFocusedNode(hitInfo.Node)
            Else
            End If
        Catch ex As Exception
            previousNode = currentTLNode
            currentTLNode = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Collapses only the node from the last mouse-down, not the whole tree.
    ''' </summary>
    Private Sub BtnCollapseMDX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCollapseMDX.ItemClick
        Try
            If currentTLNode IsNot Nothing Then
                currentTLNode.Collapse()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ExpandAll opens the chosen node and every level beneath it.
    ''' </summary>
    Private Sub BtnExpandMDX_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnExpandMDX.ItemClick
        Try
            If currentTLNode IsNot Nothing Then
                currentTLNode.ExpandAll()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' These filter controls (operators, fields, the MDS-only and enabled checkboxes) all run
    ''' cmbOperatorsClick, so its behaviour applies to all of them.
    ''' </summary>
    Private Sub cmbOperators_Click(sender As Object, e As EventArgs) Handles cmbOperators.Click
        cmbOperatorsClick()
    End Sub
    Private Sub cmbFilterFields_Click(sender As Object, e As EventArgs) Handles cmbFilterFields.Click
        cmbOperatorsClick()
    End Sub
    Private Sub ChkMDSOnly_Click(sender As Object, e As EventArgs) Handles ChkMDSOnly.Click
        cmbOperatorsClick()
    End Sub
    ''' <summary>
    ''' The forum usage counter goes up before the feed address is looked up, so it counts even when
    ''' opening the address fails.
    ''' </summary>
    Private Sub BtnHelpCommunity_Click(sender As Object, e As EventArgs)
        Try

            VDMUsage.Forum += 1
            Dim strCommunityFeed As String = cVDMLicensing.CommunityFeed(AppVars.LicSite.CompanyID)
            System.Diagnostics.Process.Start(strCommunityFeed)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkFilterEnabled_Click(sender As Object, e As EventArgs) Handles chkFilterEnabled.Click
        cmbOperatorsClick()
    End Sub

    ''' <summary>
    ''' The hit info is stored before ShowPopup so menu commands know the clicked element. The
    ''' screen-coordinate MousePosition is used because the popup is placed in screen space, not
    ''' grid space.
    ''' </summary>
    Private Sub pvtDetails_MouseDown(sender As Object, e As MouseEventArgs) Handles pvtDetails.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                pvtCurrentHitInfo = pvtDetails.CalcHitInfo(New Point(e.X, e.Y))
                PivotMenuStrip.ShowPopup(Windows.Forms.Control.MousePosition)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Goes down indx levels, always through the first child, then returns column 1 of the node it
    ''' reaches. For example, indx = 2 reads anode.Nodes(0).Nodes(0).GetValue(1). A node with no
    ''' children before indx reaches 0 raises an exception.
    ''' </summary>
    Private Function GetMdxTitleValue(indx As Integer, anode As TreeListNode) As String
        Dim title As String = ""
        If indx = 0 Then
            Return anode.GetValue(1).ToString
        Else
            Return GetMdxTitleValue(indx - 1, anode.Nodes(0))
        End If
    End Function
    ''' <summary>
    ''' Walks the nested row groups one level per entry of listRows and returns the MKey of the
    ''' matching leaf group. The given MKey is returned when nothing matches. At the top level
    ''' (rowIndx = 0) only listRows(0) is compared. At deeper levels every entry of listRows is
    ''' tried against every caption. Captions classed as dates are compared as dates; others are
    ''' compared as strings, case-insensitively because of Option Compare Text. Example: listRows
    ''' {"East","Q1"} with indx 2 matches "East", then "Q1" among its children, then resolves within
    ''' Q1's RowValues.
    ''' </summary>
    Private Function GetRowMKey(listRows As List(Of String), indx As Integer, rowCol As List(Of RowGroup), MKey As String, rowIndx As Integer) As String
        ' At the last level the MKey argument is read as a date. The first group whose caption is
        ' not a date ends the search and returns MKey unchanged.
        If indx = 0 Then
            For cl = 0 To rowCol.Count - 1
                If GetDataType(rowCol(cl).Caption) = getMasterStringValue(83597) Then
                    Dim rdate As Date = rowCol(cl).Caption
                    Dim edate As Date = MKey
                    If rdate = edate Then
                        Return rowCol(cl).MKey
                    End If
                Else
                    Return MKey
                End If
            Next
            Return MKey
        Else
            ' Past the first level, any entry of listRows may match, not just the one at rowIndx.
            If rowIndx > 0 Then
                For i = 0 To listRows.Count - 1
                    For cl = 0 To rowCol.Count - 1
                        If GetDataType(rowCol(cl).Caption) = getMasterStringValue(83597) Then
                            Dim rdate As Date = rowCol(cl).Caption
                            If GetDataType(listRows(i)) = getMasterStringValue(83597) Then
                                Dim edate As Date = listRows(i)
                                If rdate = edate Then
                                    Return GetRowMKey(listRows, indx - 1, rowCol(cl).RowValues, MKey, rowIndx + 1)
                                End If
                            End If
                        Else
                            If rowCol(cl).Caption = listRows(i) Then
                                Return GetRowMKey(listRows, indx - 1, rowCol(cl).RowValues, MKey, rowIndx + 1)
                            End If
                        End If
                    Next
                Next
            Else
                For cl = 0 To rowCol.Count - 1
                    If GetDataType(rowCol(cl).Caption) = getMasterStringValue(83597) Then
                        Dim rdate As Date = rowCol(cl).Caption
                        If rdate = listRows(rowIndx) Then
                            Return GetRowMKey(listRows, indx - 1, rowCol(cl).RowValues, MKey, rowIndx + 1)
                        End If
                    Else
                        If rowCol(cl).Caption = listRows(rowIndx) Then
                            Return GetRowMKey(listRows, indx - 1, rowCol(cl).RowValues, MKey, rowIndx + 1)
                        End If
                    End If
                Next
            End If
        End If
        Return MKey
    End Function

    ''' <summary>
    ''' Column counterpart of GetRowMKey with the same matching rules, walking ColValues instead of
    ''' RowValues.
    ''' </summary>
    Private Function GetColMKey(listCols As List(Of String), indx As Integer, colCol As List(Of ColGroup), MKey As String, colIndx As Integer) As String
        If indx = 0 Then
            For cl = 0 To colCol.Count - 1
                If GetDataType(colCol(cl).Caption) = getMasterStringValue(83597) Then
                    Dim rdate As Date = colCol(cl).Caption
                    Dim edate As Date = MKey
                    If rdate = edate Then
                        Return colCol(cl).MKey
                    End If
                Else
                    Return MKey
                End If
            Next
            Return MKey
        Else

            ' As with rows, levels after the first scan all of listCols rather than only
            ' listCols(colIndx).
            If colIndx > 0 Then
                For i = 0 To listCols.Count - 1
                    For cl = 0 To colCol.Count - 1
                        If GetDataType(colCol(cl).Caption) = getMasterStringValue(83597) Then
                            Dim rdate As Date = colCol(cl).Caption
                            If GetDataType(listCols(i)) = getMasterStringValue(83597) Then
                                Dim edate As Date = listCols(i)
                                If rdate = edate Then
                                    Return GetColMKey(listCols, indx - 1, colCol(cl).ColValues, MKey, colIndx + 1)
                                End If
                            End If
                        Else
                            If colCol(cl).Caption = listCols(i) Then
                                Return GetColMKey(listCols, indx - 1, colCol(cl).ColValues, MKey, colIndx + 1)
                            End If
                        End If
                    Next
                Next
            Else
                For cl = 0 To colCol.Count - 1
                    If GetDataType(colCol(cl).Caption) = getMasterStringValue(83597) Then
                        Dim rdate As Date = colCol(cl).Caption
                        If rdate = listCols(colIndx) Then
                            Return GetColMKey(listCols, indx - 1, colCol(cl).ColValues, MKey, colIndx + 1)
                        End If
                    Else
                        If colCol(cl).Caption = listCols(colIndx) Then
                            Return GetColMKey(listCols, indx - 1, colCol(cl).ColValues, MKey, colIndx + 1)
                        End If
                    End If
                Next
            End If
        End If
        Return MKey
    End Function

    ''' <summary>
    ''' Classifies a value by trying a date parse, then a number parse, and falling back to a third
    ''' label. A string that parses both ways is classed as a date because the date test comes
    ''' first. GetRowMKey and GetColMKey compare against the date result to decide between date and
    ''' string matching.
    ''' </summary>
    Private Function GetDataType(FieldValue As String) As String
        Try
            Dim Ret As Date
            If Date.TryParse(FieldValue, Ret) Then
                Return getMasterStringValue(83597)
            End If

            Dim cNum As Decimal
            If Decimal.TryParse(FieldValue, cNum) Then
                Return getMasterStringValue(38255)
            End If
        Catch ex As Exception

        End Try

        Return getMasterStringValue(83673)
    End Function
    ''' <summary>
    ''' Fixed-width files are added with an empty second argument. The text-template variant below
    ''' passes its own second value.
    ''' </summary>
    Private Sub AddDatabaseFileFixedWidth_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddDatabaseFileFixedWidth.ItemClick
        AddDataBaseFile(getMasterStringValue(308614), "")
    End Sub

    Private Sub BtnAddCSVFile_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddDatabaseFileTextTemplate.ItemClick
        AddDataBaseFile(getMasterStringValue(402002), getMasterStringValue(110947))
    End Sub

End Class
End Namespace
