' Handles the advanced query editor on the main ribbon form. It covers a rich-text SQL box with
' its undo, redo and clipboard buttons and a status label, two check boxes that pick the
' autocomplete filter mode, and a field tree that pops up to insert field values into the query.
' Editor actions update the "Ln:" label and call
' SetAdvQueryUndoRedoCopyDeleteCutButtonEnabledState so the buttons follow the editor. The tree
' shares DoNotCollapseAdvQueryTree and DeleteKeyPressed with other code through
' VDMData.CVM.CVMData. The period key, the comma key and a double click insert a node's value by
' looking at the current paragraph up to the caret, then hide the tree and give focus back to the
' editor. Option Compare Text makes every string "=" in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel.Design
Imports System.Security.Cryptography
Imports System.Type
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Reporting
Imports DevExpress.Data
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraBars
Imports System.Media
Imports DevExpress.Tutorials
Imports DevExpress.Accessibility
Imports System.Text.RegularExpressions
Imports System
Imports System.Net.Http
Imports NAudio.Wave
Imports System.IO.Path
Imports DevExpress.XtraRichEdit
Imports System.Net.Http.Headers
Imports Newtonsoft
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraRichEdit.API.Native


Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


#Region "Control Variable Manager"

#Region "Data Structures - Advanced Query"
    ''' <summary>
    ''' Keeps one of the two mode boxes checked. Checking this box stores "startswith" and clears
    ''' Contains. Unchecking it re-checks Contains, whose own handler then stores "contains".
    ''' Setting the other box's Checked raises that box's CheckedChanged, but the chain stops
    ''' because the last assignment sets a value the box already has.
    ''' </summary>
    Private Sub chkAutoCompleteFilterStartsWith_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkAutoCompleteFilterStartsWith.CheckedChanged
        If chkAutoCompleteFilterStartsWith.Checked Then
            VDMData.CVM.CVMData.Settings.AdvQueryFilterType = "startswith"
            chkAutoCompleteFilterContains.Checked = False

        Else
            chkAutoCompleteFilterContains.Checked = True

        End If
    End Sub
    ''' <summary>
    ''' Mirror of the StartsWith handler: checking stores "contains" and clears StartsWith, and
    ''' unchecking hands the choice back to StartsWith.
    ''' </summary>
    Private Sub chkAutoCompleteFilterContains_CheckedChanged(sender As Object,
       e As DevExpress.XtraBars.ItemClickEventArgs) _
       Handles chkAutoCompleteFilterContains.CheckedChanged
        If chkAutoCompleteFilterContains.Checked Then

            VDMData.CVM.CVMData.Settings.AdvQueryFilterType = "contains"
            chkAutoCompleteFilterStartsWith.Checked = False

        Else
            chkAutoCompleteFilterStartsWith.Checked = True

        End If
    End Sub

    ''' <summary>
    ''' Both mode boxes ask the autocomplete to rebuild its filter on click, so the two click
    ''' handlers behave the same.
    ''' </summary>
    Private Sub chkAutoCompleteFilterContains_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkAutoCompleteFilterContains.ItemClick
        VDMData.CVM.AdvQueryAutoComplete.RefreshFilter()
    End Sub

    Private Sub chkAutoCompleteFilterStartsWith_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkAutoCompleteFilterStartsWith.ItemClick
        VDMData.CVM.AdvQueryAutoComplete.RefreshFilter()
    End Sub

    ''' <summary>
    ''' Runs on key release, after the key has moved the caret. For example, a caret anywhere in the
    ''' third paragraph shows "Ln:3".
    ''' </summary>
    Private Sub txtSQLAdvancedDetails_KeyUp(sender As Object,
       e As System.Windows.Forms.KeyEventArgs) _
       Handles txtSQLAdvancedDetails.KeyUp
        ' The number shown is the 1-based index of the paragraph that holds the caret.
        lblAdvQueryStatus.Text = "Ln:" & (txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition).Index + 1)
    End Sub

    ''' <summary>
    ''' Undo runs only when the editor has history. The label then shows the caret's character
    ''' offset from the document start, not a paragraph number: a caret after ten characters shows
    ''' "Ln:10".
    ''' </summary>
    Private Sub btnAdvQueryUndo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryUndo.ItemClick
        If txtSQLAdvancedDetails.CanUndo Then
            txtSQLAdvancedDetails.Undo()
            lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt
        End If


    End Sub
    ''' <summary>
    ''' The Select Case has only Case Else, so whenever CanRedo is True the redo and the label
    ''' update both run. If Redo throws, the empty Catch skips the label update.
    ''' </summary>
    Private Sub btnAdvQueryRedo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryRedo.ItemClick
        Try


            If txtSQLAdvancedDetails.CanRedo Then

                Select Case True
                    Case Else
                        txtSQLAdvancedDetails.Redo()
                        lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt
                End Select

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copy changes neither the text nor the caret, so the label is left as it is.
    ''' </summary>
    Private Sub btnAdvQueryCopy_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryCopy.ItemClick
        txtSQLAdvancedDetails.Copy()

    End Sub

    ''' <summary>
    ''' Paste moves the caret past the inserted text, so the label is refreshed with the new offset.
    ''' </summary>
    Private Sub btnAdvQueryPaste_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryPaste.ItemClick
        txtSQLAdvancedDetails.Paste()
        lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt

    End Sub

    ''' <summary>
    ''' Cut removes the selection and moves the caret to where it was, so the label is refreshed.
    ''' </summary>
    Private Sub btnAdvQueryCut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAdvQueryCut.ItemClick
        txtSQLAdvancedDetails.Cut()
        lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt

    End Sub

    Private Sub txtSQLAdvancedDetails_LostFocus(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.LostFocus

    End Sub
    ''' <summary>
    ''' Typing in the editor refreshes the caret offset and asks the shared data object to
    ''' re-evaluate the editing buttons.
    ''' </summary>
    Private Sub SQLAdvancedDetails_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSQLAdvancedDetails.KeyPress
        lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt
        VDMData.CVM.CVMData.SetAdvQueryUndoRedoCopyDeleteCutButtonEnabledState()
    End Sub
    ''' <summary>
    ''' A mouse click can move the caret or change the selection, so it does the same refresh as
    ''' typing.
    ''' </summary>
    Private Sub SQLAdvancedDetails_MouseClick(sender As Object, e As MouseEventArgs) Handles txtSQLAdvancedDetails.MouseClick
        lblAdvQueryStatus.Text = "Ln:" & txtSQLAdvancedDetails.Document.CaretPosition.ToInt
        VDMData.CVM.CVMData.SetAdvQueryUndoRedoCopyDeleteCutButtonEnabledState()
    End Sub

    ''' <summary>
    ''' Handles keyboard control of the field tree. The flag is set True on entry, so the period
    ''' branch's test of it always passes; the comma and Backspace branches clear it again. The
    ''' whole body, including the final button refresh, sits in one Try whose empty Catch discards
    ''' any failure.
    ''' </summary>
    Private Sub tvAdvQueryFields_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles tvAdvQueryFields.KeyDown

        Try

            VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = True

            ' Once one of the four listed keys has matched, the Down and Up tests always pass. Up
            ' and Down themselves match no branch here and are left to the tree's own navigation.
            If (e.KeyCode = Keys.Space Or e.KeyCode = Keys.Right Or
               e.KeyCode = Keys.Left Or e.KeyCode = Keys.Enter) AndAlso
               e.KeyCode <> Keys.Down AndAlso e.KeyCode <> Keys.Up Then
                '**** EXPAND/COLLAPSE PARENT NODE ****
                If tvAdvQueryFields.Selection(0) IsNot Nothing Then
                    ' Only a root node that has children toggles; a selected child node is left
                    ' alone.
                    If tvAdvQueryFields.Selection(0).ParentNode Is Nothing Then
                        If tvAdvQueryFields.Selection(0).Nodes.Count > 0 Then
                            ' SuppressKeyPress stops the tree's KeyPress handler from typing a
                            ' space into the query editor while Space toggles a node.
                            If e.KeyCode = Keys.Space Then e.SuppressKeyPress = True

                            ' Flips the node's expansion: an expanded node collapses and a
                            ' collapsed one expands.
                            If tvAdvQueryFields.Selection(0).Expanded = True Then
                                tvAdvQueryFields.Selection(0).Expanded = False
                            Else
                                tvAdvQueryFields.Selection(0).Expanded = True
                            End If
                        End If
                    End If

                End If

            ElseIf e.KeyCode = Keys.OemPeriod Then
                '**** INSERT PARENT NODE ****
                If VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = True Then
                    ' The period key inserts only root nodes.
                    If tvAdvQueryFields.Selection(0) IsNot Nothing Then
                        If tvAdvQueryFields.Selection(0).ParentNode Is Nothing Then
                            '*** WHAT PREFIX SHOULD WE APPEND? ***
                            'CARET | "
                            'EVAL("Smith",
                            'N.[Table1].[Field1] | PadRight(
                            'N.[Table1].[Field1] |, 25)
                            'N.[Table1].[Field3] | & "XXX

                            Dim intCurrPos As Integer
                            Dim paragraph As Paragraph
                            Dim documentRange As DocumentRange
                            Dim regexResultComma As IRegexSearchResult
                            ' The caret offset anchors everything below. The search range runs
                            ' from the paragraph start up to the caret: a paragraph starting at 40
                            ' with the caret at 55 gives a 15-character range.
                            intCurrPos = txtSQLAdvancedDetails.Document.CaretPosition.ToInt


                            paragraph = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                            documentRange = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)

                            '*** GET LAST COMMA IF EXISTS ***
                            regexResultComma = txtSQLAdvancedDetails.Document.StartSearch(New Regex(",", RegexOptions.RightToLeft), documentRange)

                            ' Both searches run right to left over the same range, so their first
                            ' FindNext gives the comma, or the double quote, nearest before the
                            ' caret.
                            Dim paragraphQ As Paragraph
                            Dim documentRangeQ As DocumentRange
                            Dim regexResultDQ As IRegexSearchResult
                            paragraphQ = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                            documentRangeQ = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)
                            '*** GET LAST QUOTE IF EXISTS ***
                            regexResultDQ = txtSQLAdvancedDetails.Document.StartSearch(New Regex(Chr(34), RegexOptions.RightToLeft), documentRange)

                            Dim strChr As String
                            ' strChr is the single character just before the caret, and Chr(40)
                            ' below is "(".
                            strChr = txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(intCurrPos - 1, 1))
                            ' Nothing is inserted unless the paragraph has a comma before the
                            ' caret; the tree then stays visible. Worked case: in "N.[T].[F],
                            ' PadRight(" with the caret at the end, a comma is found and strChr is
                            ' "(", so the node's value is inserted at the caret right after "(".
                            If regexResultComma.FindNext Then
                                If IsNothing(tvAdvQueryFields.Selection(0).GetValue(0)) = False Then

                                    If strChr = Chr(40) Then
                                        '*** INSERT LAST COMMA FOUND, CARET FIELD NAME & QUOTE ***

                                        txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                    Else

                                        ' The matched comma text, upper-cased, goes to
                                        ' LeftGetSplitBeforeLastNode. When that returns True, the
                                        ' value is inserted at the caret and the comma stays in
                                        ' place.
                                        If LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultComma.CurrentResult).ToUpper) Then
                                            txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition,
                                                                                                          tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                        ElseIf regexResultDQ.FindNext Then
                                            ' And evaluates both sides. Insertion at the caret
                                            ' also needs the nearest quote to sit after the
                                            ' nearest comma; otherwise the comma itself is
                                            ' overwritten.
                                            If LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultDQ.CurrentResult).ToUpper) And regexResultDQ.CurrentResult.Start > regexResultComma.CurrentResult.Start Then

                                                Dim dr = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                            Else
                                                ' Replace swaps the matched comma for the field
                                                ' value, so the comma is removed from the query
                                                ' text.
                                                regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                            End If
                                        Else
                                            ' With no double quote between the paragraph start and
                                            ' the caret, the nearest comma is replaced by the
                                            ' value.
                                            regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)

                                        End If
                                    End If
                                End If
                                ' The period branch leaves the flag True, while the comma branch
                                ' clears it. In both, the tree is hidden and focus goes back to
                                ' the editor.
                                VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = True
                                tvAdvQueryFields.Visible = False
                                ActiveControl = txtSQLAdvancedDetails

                                ' Scrolls so the focused node's visible row is at the top. If
                                ' FocusedNode is Nothing this throws and the empty Catch skips the
                                ' button-state refresh.
                                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
                            End If

                        End If
                    End If

                End If

            ElseIf e.KeyCode = Keys.Oemcomma Then
                '*** INSERT PARENT NODE ***

                If VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = True Then
                    ' The comma branch repeats the period logic but has no ParentNode test, so
                    ' child nodes can be inserted as well.
                    If tvAdvQueryFields.Selection(0) IsNot Nothing Then

                        '*** WHAT PREFIX SHOULD WE APPEND? ***
                        'eval(, 
                        '[Table1].[Field1], | 
                        '|[Table1].[Field1], 

                        Dim intCurrPos As Integer
                        Dim paragraph As Paragraph
                        Dim documentRange As DocumentRange
                        Dim regexResultComma As IRegexSearchResult
                        ' Same range as the period branch: from the paragraph start to the caret,
                        ' searched right to left for the nearest comma and double quote.
                        intCurrPos = txtSQLAdvancedDetails.Document.CaretPosition.ToInt

                        paragraph = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                        documentRange = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)

                        '*** GET LAST COMMA IF EXISTS ***
                        regexResultComma = txtSQLAdvancedDetails.Document.StartSearch(New Regex(",", RegexOptions.RightToLeft), documentRange)

                        Dim paragraphQ As Paragraph
                        Dim documentRangeQ As DocumentRange
                        Dim regexResultDQ As IRegexSearchResult
                        paragraphQ = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                        documentRangeQ = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)
                        '*** GET LAST QUOTE IF EXISTS ***
                        regexResultDQ = txtSQLAdvancedDetails.Document.StartSearch(New Regex(Chr(34), RegexOptions.RightToLeft), documentRange)

                        Dim strChr As String
                        ' The character before the caret decides the first case; a "(" there means
                        ' the value is inserted straight after it.
                        strChr = txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(intCurrPos - 1, 1))
                        ' Same decision order as the period key: after "(" insert, then the comma
                        ' test, then the quote-after-comma test, and otherwise replace the nearest
                        ' comma.
                        If regexResultComma.FindNext Then
                            If IsNothing(tvAdvQueryFields.Selection(0).GetValue(0)) = False Then

                                If strChr = Chr(40) Then
                                    '*** INSERT LAST COMMA FOUND, CARET FIELD NAME & QUOTE ***

                                    txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                Else

                                    If LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultComma.CurrentResult).ToUpper) Then
                                        Dim dr As DocumentRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition,
                                                                                                          tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                    ElseIf regexResultDQ.FindNext Then

                                        ' And runs both tests. The value goes in at the caret only
                                        ' when the quote test passes and the quote lies after the
                                        ' comma.
                                        If LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultDQ.CurrentResult).ToUpper) And regexResultDQ.CurrentResult.Start > regexResultComma.CurrentResult.Start Then

                                            Dim dr As DocumentRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                        Else
                                            regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                        End If
                                    Else
                                        regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)

                                    End If
                                End If
                            End If
                            ' Clears the shared flag for other readers; within this handler it is
                            ' set True again on the next key anyway.
                            VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = False
                            tvAdvQueryFields.Visible = False
                            ActiveControl = txtSQLAdvancedDetails

                            ' Scrolls the tree so its focused node's row is at the top, as the
                            ' period branch does.
                            tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
                        End If
                    End If
                End If
            ElseIf e.KeyCode = Keys.Back Then
                ' Backspace clears the keep-open flag and records the press in DeleteKeyPressed.
                ' It also suppresses KeyPress so no backspace character is inserted through the
                ' tree's KeyPress handler, and hands focus to the editor.
                VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = False
                VDMData.CVM.CVMData.DeleteKeyPressed = True
                e.SuppressKeyPress = True
                ActiveControl = txtSQLAdvancedDetails

            End If

            ' Enter, after any expand or collapse above, is suppressed so no line break reaches
            ' the editor through KeyPress. The focused node is then scrolled to the top.
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
            End If
            ' Any branch above may have changed the editor text or focus, so the editing buttons
            ' are re-evaluated.
            VDMData.CVM.CVMData.SetAdvQueryUndoRedoCopyDeleteCutButtonEnabledState()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A double click inserts the clicked node's value with the same rules as the period key, but
    ''' it has no root-only test. The flag is set True and then tested, so the insertion path always
    ''' runs.
    ''' </summary>
    Private Sub tvAdvQueryFields_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFields.MouseDoubleClick

        Try
            VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = True
            ActiveControl = txtSQLAdvancedDetails

            If VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree Then
                If True Then
                    If tvAdvQueryFields.Selection(0) IsNot Nothing Then


                        '*** WHAT PREFIX SHOULD WE APPEND? ***
                        'COMMA | "
                        'EVAL("Smith",
                        'N.[Table1].[Field1] | PadRight(
                        'N.[Table1].[Field1] |, 25)
                        'N.[Table1].[Field3] | & "XXX
                        Dim intCurrPos As Integer
                        Dim paragraph As Paragraph
                        Dim documentRange As DocumentRange
                        Dim regexResultComma As IRegexSearchResult
                        intCurrPos = txtSQLAdvancedDetails.Document.CaretPosition.ToInt


                        paragraph = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                        ' The range covers the current paragraph from its start up to the caret,
                        ' and both regex searches look inside it.
                        documentRange = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)

                        '*** GET LAST COMMA IF EXISTS ***
                        regexResultComma = txtSQLAdvancedDetails.Document.StartSearch(New Regex(",", RegexOptions.RightToLeft), documentRange)

                        Dim paragraphQ As Paragraph
                        Dim documentRangeQ As DocumentRange
                        Dim regexResultDQ As IRegexSearchResult
                        paragraphQ = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                        documentRangeQ = txtSQLAdvancedDetails.Document.CreateRange(paragraph.Range.Start, intCurrPos - paragraph.Range.Start.ToInt)
                        '*** GET LAST QUOTE IF EXISTS ***
                        regexResultDQ = txtSQLAdvancedDetails.Document.StartSearch(New Regex(Chr(34), RegexOptions.RightToLeft), documentRange)

                        Dim strChr As String = ""
                        ' The guard keeps strChr empty at the document start. An empty string
                        ' never equals "(", so the comma tests decide instead.
                        If intCurrPos > 0 Then strChr = txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(intCurrPos - 1, 1))

                        ' The tree is hidden after this block whether or not a comma was found,
                        ' unlike in the key handlers.
                        If regexResultComma.FindNext Then
                            If IsNothing(tvAdvQueryFields.Selection(0).GetValue(0)) = False Then
                                If strChr = Chr(40) Then
                                    '*** INSERT LAST COMMA FOUND, CARET FIELD NAME & QUOTE ***

                                    txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                ElseIf LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultComma.CurrentResult).ToUpper) Then

                                    Dim dr As DocumentRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)

                                ElseIf regexResultDQ.FindNext Then

                                    ' Both operands of And are evaluated. The value goes in at the
                                    ' caret only when the quote follows the nearest comma;
                                    ' otherwise the comma is replaced.
                                    If LeftGetSplitBeforeLastNode(txtSQLAdvancedDetails.Document.GetText(regexResultDQ.CurrentResult).ToUpper) And regexResultDQ.CurrentResult.Start > regexResultComma.CurrentResult.Start Then
                                        Dim rsr As DocumentRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString)

                                    Else
                                        regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                    End If
                                Else
                                    regexResultComma.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)

                                End If
                            End If
                        End If
                        tvAdvQueryFields.Visible = False
                    End If

                End If

            End If
            ' Runs for every double click that does not throw: it clears the flag, hides the tree
            ' and returns focus to the editor.
            VDMData.CVM.CVMData.DoNotCollapseAdvQueryTree = False
            tvAdvQueryFields.Visible = False
            ActiveControl = txtSQLAdvancedDetails

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Forwards each character typed while the tree has focus into the editor at the caret, so the
    ''' user can keep writing the query. Keys whose KeyDown set SuppressKeyPress, such as Enter,
    ''' Backspace and Space on a parent node, never reach this handler, and exceptions here are
    ''' swallowed.
    ''' </summary>
    Private Sub tvAdvQueryFields_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tvAdvQueryFields.KeyPress
        Try
            txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, e.KeyChar)

        Catch ex As Exception
        End Try
    End Sub


#End Region


#End Region
End Class
End Namespace
