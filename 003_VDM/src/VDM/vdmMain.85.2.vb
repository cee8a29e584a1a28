' Drives the advanced SQL editor: Tab completion from a field list, dragging file-tree nodes into
' the editor, and the auto-complete option. Tab inserts the selected field at the caret or
' replaces the word before it, depending on what precedes the caret. Mouse down on the file tree
' records the press point and node, mouse move starts the drag past the system threshold,
' drag-over moves the caret and paints a marker, and drop inserts the node text. Option Compare
' Text makes string comparisons here case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Where the mouse was pressed on the file tree; set by MouseDown and read by MouseMove to
    ''' measure drag distance.
    ''' </summary>
    Dim ptBoxDown As System.Drawing.Point
    ''' <summary>
    ''' Each click or mouse down first copies this into nodeTarget, so nodeTarget always holds the
    ''' previous source.
    ''' </summary>
    Dim nodeSource As DevExpress.XtraTreeList.Nodes.TreeListNode
    Dim nodeTarget As DevExpress.XtraTreeList.Nodes.TreeListNode
    ''' <summary>
    ''' Created on the first drag-over and reused for every later marker paint.
    ''' </summary>
    Dim g As Graphics

    ''' <summary>
    ''' Tab accepts the visible field suggestion, Up/Down moves focus into the list, Escape hides
    ''' it, and every key turns on advanced query mode.
    ''' </summary>
    Private Sub txtSQLAdvancedDetails_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSQLAdvancedDetails.KeyDown
        Try
            If e.KeyCode = Keys.Tab And tvAdvQueryFields.Visible = True Then
                Dim iPosition As Integer
                Dim iWordStart As Integer

                iPosition = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
                Dim match As DevExpress.XtraRichEdit.API.Native.Paragraph = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                ' Spans from the start of the caret's paragraph to the caret; a paragraph starting
                ' at 10 with the caret at 25 gives a 15-character range.
                Dim range As DevExpress.XtraRichEdit.API.Native.DocumentRange = txtSQLAdvancedDetails.Document.CreateRange(match.Range.Start, iPosition - match.Range.Start.ToInt())
                ' RightToLeft makes the first FindNext return the match closest to the caret.
                Dim result As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult = txtSQLAdvancedDetails.Document.StartSearch(New Regex(ObfuscationConso, System.Text.RegularExpressions.RegexOptions.RightToLeft), range)

                Dim match2 As DevExpress.XtraRichEdit.API.Native.Paragraph = txtSQLAdvancedDetails.Document.Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition)
                Dim range2 As DevExpress.XtraRichEdit.API.Native.DocumentRange = txtSQLAdvancedDetails.Document.CreateRange(match.Range.Start, iPosition - match.Range.Start.ToInt())
                Dim result2 As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult = txtSQLAdvancedDetails.Document.StartSearch(New Regex(ObfuscationKey, System.Text.RegularExpressions.RegexOptions.RightToLeft), range)

                ' Reads the single character just before the caret.
                iWordStart = iPosition - 1
                Dim cLastChar1 As String
                cLastChar1 = txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(iWordStart, 1))
                ' Only when a match exists before the caret is the field inserted and Tab
                ' swallowed; otherwise Tab passes through, but the list is still hidden.
                If result.FindNext Then
                    If tvAdvQueryFields.Selection(0).GetValue(0) IsNot Nothing Then


                        ' After "{" the field is inserted at the caret instead of replacing text.
                        If cLastChar1 = "{" Then
                            Dim oInsertedRange As DevExpress.XtraRichEdit.API.Native.DocumentRange
                            oInsertedRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString())
                        Else
                            ' If the nearest match is a keyword such as WHERE, it is kept and the
                            ' field is inserted after it.
                            If Check_Term_Is_Column_Or_Operator(txtSQLAdvancedDetails.Document.GetText(result.CurrentResult).ToUpper()) Then
                                txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString())
                            Else
                                If result2.FindNext Then
                                    ' A keyword found by the second pattern that starts after the
                                    ' first match sits nearer the caret, so the field is inserted;
                                    ' otherwise the first match is replaced.
                                    If Check_Term_Is_Column_Or_Operator(txtSQLAdvancedDetails.Document.GetText(result2.CurrentResult).ToUpper) And result2.CurrentResult.Start > result.CurrentResult.Start Then
                                        txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection(0).GetValue(0).ToString())
                                    Else
                                        result.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                    End If
                                Else
                                    result.Replace(tvAdvQueryFields.Selection(0).GetValue(0).ToString)
                                End If
                            End If
                        End If
                    End If

                    ' Stops the Tab character from being typed after completion.
                    e.SuppressKeyPress = True
                End If
                tvAdvQueryFields.Visible = False
            ElseIf (e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up) And tvAdvQueryFields.Visible = True Then
                ' Suppressed so the caret does not move while focus goes to the list.
                e.SuppressKeyPress = True
                Me.ActiveControl = tvAdvQueryFields
            ElseIf e.KeyCode = Keys.Escape Then
                tvAdvQueryFields.Visible = False
            ElseIf e.KeyCode = Keys.Back Then
                backspaceclicked = True
            End If

            ' Both flags are cleared after every key, and again in the Catch block.
            previousmultilinearray = False
            valueinsertedinmultilinearray = False

            'Also activate advanced sql 
            If chkUseAdvancedQuery.Checked = False Then chkUseAdvancedQuery.Checked = True
        Catch ex As Exception
            ' If anything fails while accepting with Tab, the list is hidden anyway.
            If e.KeyCode = Keys.Tab Then tvAdvQueryFields.Visible = False
            previousmultilinearray = False
            valueinsertedinmultilinearray = False
        End Try
    End Sub

    ''' <summary>
    ''' True only for the seven listed keywords; "(SELECT" catches a subquery opened without a
    ''' space.
    ''' </summary>
    Private Function Check_Term_Is_Column_Or_Operator(xx As String) As Boolean

        Select Case xx
            Case "SELECT"
                Return True
            Case "FROM"
                Return True
            Case "WHERE"
                Return True
            Case "CALL"
                Return True
            Case "AND"
                Return True
            Case "OR"
                Return True
            Case "(SELECT"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A left click on a top-level node focuses the node with the same value in tvFiles, and
    ''' nodeSource then takes tvFiles' selection, not this tree's node.
    ''' </summary>
    Private Sub tvAdvQueryFiles_Click(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFiles.Click
        Try
            If bAdvancedFieldsActive And e.Button = MouseButtons.Left Then
                If tvAdvQueryFiles.Selection(0).ParentNode Is Nothing Then
                    tvFiles.FocusedNode = tvFiles.FindNodeByFieldValue("", tvAdvQueryFiles.FocusedNode.GetValue(0))
                    nodeTarget = nodeSource
                    nodeSource = tvFiles.Selection(0)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Double-click inserts the selected node's first column value at the caret; errors are
    ''' ignored.
    ''' </summary>
    Private Sub tvAdvQueryFiles_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFiles.MouseDoubleClick
        Try
            'Insert Adv Query Field
            txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFiles.Selection(0).GetValue(0))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub tvAdvQueryFiles_MouseMove(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFiles.MouseMove
        Try
            ' Bitwise test, so the drag starts while the left button is held even with other
            ' buttons down.
            If (e.Button And MouseButtons.Left) <> 0 Then

                Dim iDeltaX As Integer = e.X - ptBoxDown.X
                Dim iDeltaY As Integer = e.Y - ptBoxDown.Y
                ' A drag starts once movement from the press point reaches the system drag size on
                ' either axis.
                If Math.Abs(iDeltaX) >= SystemInformation.DragSize.Width Or Math.Abs(iDeltaY) >= SystemInformation.DragSize.Height Then
                    ' nodeSource is the payload, but the drop handler reads the tree's selection
                    ' instead.
                    Dim iRes = tvAdvQueryFiles.DoDragDrop(nodeSource, DragDropEffects.Move)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Hit-tests the press point so the node under the mouse becomes nodeSource and gets focus; on
    ''' failure nodeSource is cleared after being shifted into nodeTarget.
    ''' </summary>
    Private Sub tvAdvQueryFiles_MouseDown(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFiles.MouseDown
        Try
            ptBoxDown = e.Location
            Dim hitInfo As DevExpress.XtraTreeList.TreeListHitInfo
            hitInfo = tvAdvQueryFiles.CalcHitInfo(New Point(e.X, e.Y))

            If Not hitInfo Is Nothing Then
                nodeTarget = nodeSource
                nodeSource = hitInfo.Node
                Dim iRes = tvAdvQueryFiles.SetFocusedNode(hitInfo.Node)
            End If
        Catch ex As Exception
            nodeTarget = nodeSource
            nodeSource = Nothing
        End Try
    End Sub

    Private Sub txtSQLAdvancedDetails_DragOver(sender As Object, e As DragEventArgs) Handles txtSQLAdvancedDetails.DragOver
        ' Screen mouse position goes to client pixels and then to document units, which
        ' GetPositionFromPoint expects.
        Dim p As Point = txtSQLAdvancedDetails.PointToClient(Control.MousePosition)
        p = DevExpress.Office.Utils.Units.PixelsToDocuments(p, txtSQLAdvancedDetails.DpiX, txtSQLAdvancedDetails.DpiY)
        Dim hit As DevExpress.XtraRichEdit.API.Native.DocumentPosition = txtSQLAdvancedDetails.GetPositionFromPoint(p)
        ' Over no text position nothing happens, so caret and marker stay unchanged.
        If hit Is Nothing Then
            Return
        End If
        ' The caret bounds come back in document units and are turned into pixels for painting.
        Dim r As Rectangle = DevExpress.Office.Utils.Units.DocumentsToPixels(txtSQLAdvancedDetails.GetBoundsFromPosition(hit), txtSQLAdvancedDetails.DpiX, txtSQLAdvancedDetails.DpiY)
        txtSQLAdvancedDetails.Document.CaretPosition = hit
        If g Is Nothing Then
            g = txtSQLAdvancedDetails.CreateGraphics()
        End If
        r.Width = 2 * lineWidth
        ' Refresh clears the marker from the previous drag-over so only one is shown.
        txtSQLAdvancedDetails.Refresh()
        g.FillRectangle(Brushes.Blue, r)
        txtSQLAdvancedDetails.ScrollToCaret()
    End Sub

    Private Sub txtSQLAdvancedDetails_DragEnter(sender As Object, e As DragEventArgs) Handles txtSQLAdvancedDetails.DragEnter
        Try
            ' Any drop effect is accepted from any source.
            e.Effect = DragDropEffects.All
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkAutoComplete_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkAutoComplete.CheckedChanged
        If chkAutoComplete.Checked Then
            msOptions.AutoComplete = True

        Else
            msOptions.AutoComplete = False
        End If
        ' Options are saved only when not being loaded, so applying stored options to controls
        ' does not write them back.
        If msOptions.LoadingOptions = False Then SaveOptions()
    End Sub

    ''' <summary>
    ''' A node with children inserts its value followed by each child's value; a leaf inserts only
    ''' its value; both then get a closing parenthesis.
    ''' </summary>
    Private Sub txtSQLAdvancedDetails_DragDrop(sender As Object, e As DragEventArgs) Handles txtSQLAdvancedDetails.DragDrop
        Try
            If tvAdvQueryFiles.Selection(0).HasChildren = True Then
                Dim iCreateTables As Integer
                Dim sData As String
                Dim sCreateStatement As String
                Dim sTemp As String
                sData = tvAdvQueryFiles.Selection(0).GetValue(0)
                sCreateStatement = ""
                ' With parent P and children A, B this builds "P) " + two newlines + "A" + newline
                ' + "P) " + two newlines + "B"; only the last child has no trailing newline.
                For iCreateTables = 0 To tvAdvQueryFiles.Selection(0).Nodes.Count - 1
                    If iCreateTables = tvAdvQueryFiles.Selection(0).Nodes.Count - 1 Then
                        sCreateStatement = sCreateStatement & sData & ") " & vbNewLine & vbNewLine & tvAdvQueryFiles.Selection(0).Nodes(iCreateTables).GetValue(0)
                    Else
                        sTemp = tvAdvQueryFiles.Selection(0).GetValue(0)
                        sCreateStatement = sCreateStatement & sData & ") " & vbNewLine & vbNewLine & tvAdvQueryFiles.Selection(0).Nodes(iCreateTables).GetValue(0) & vbNewLine
                    End If
                Next

                Dim oInsertedRange As DevExpress.XtraRichEdit.API.Native.DocumentRange
                oInsertedRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, sCreateStatement)
            Else
                Dim oInsertedRange As DevExpress.XtraRichEdit.API.Native.DocumentRange
                oInsertedRange = txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFiles.Selection(0).GetValue(0))
            End If

            ' Added at the caret after either branch.
            txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, ")")
            ' Focus returns to the editor so typing continues at the drop point.
            Me.ActiveControl = txtSQLAdvancedDetails
            txtSQLAdvancedDetails.ScrollToCaret()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
