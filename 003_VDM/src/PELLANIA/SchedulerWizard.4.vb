' Builds scheduled-view SQL by substituting each parameter of the shared ViewInfo V into a command
' text, and handles the value-entry controls of a parameter panel. ReplaceDevParas walks
' V.Parameters and asks Po for the operator configured in A.Main.ParametersList. UpdateAllStatment
' and OperatorHandler then frame the value, quoting symbols are stripped when a reserved-word
' pattern matches, and the parameter name is swapped in the command. The key handlers clean pasted
' text and move entered values into the panel's list, checking them against the grid when the
' parameter restricts its values. V must be assigned before ReplaceDevParas or the Enter handler
' runs, and Option Compare Text makes every = and Select Case string test here case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports System.Data.SqlClient
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports System.Text.RegularExpressions

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits XtraForm

    ''' <summary>
    ''' Shared view definition; ReplaceDevParas reads its Parameters, and the Enter handler uses
    ''' them to find the parameter that a panel belongs to.
    ''' </summary>
    Dim V As ViewInfo
    ''' <summary>
    ''' Returns the POperator of the first ParametersList entry whose Name matches Paramname,
    ''' ignoring case, or an empty string when none matches.
    ''' </summary>
    Private Function Po(ByVal Paramname As String) As String
        For q2 = 0 To A.Main.ParametersList.Count - 1
            If Paramname = A.Main.ParametersList(q2).Name Then
                Return A.Main.ParametersList(q2).POperator

            End If


        Next
        Return ""
    End Function

    ''' <summary>
    ''' Removes the literal NULL (case-sensitive) and every Quotssymbol, then frames the value: Is
    ''' Not gives Quotssymbol before and ")" after, Is gives "(" before and Quotssymbol after, and
    ''' IN wraps it in parentheses. Any other operator returns the value untouched, NULL included.
    ''' </summary>
    Private Function OperatorHandler(ByVal value As String, ByVal operator1 As String) As String
        Select Case operator1
            Case "Is Not"
                value = value.Replace("NULL", "")
                Return Divelements.Quotssymbol & value.Replace(Divelements.Quotssymbol, "") & ")"

            Case "Is"
                value = value.Replace("NULL", "")
                Return "(" & value.Replace(Divelements.Quotssymbol, "") & Divelements.Quotssymbol
            Case "IN"
                value = value.Replace("NULL", "")
                Return "(" & value.Replace(Divelements.Quotssymbol, "") & ")"

            Case Else
                Return value
        End Select

    End Function
    ''' <summary>
    ''' Folds six operators onto the three framings: the null tests map to Is Not and Is, NOT IN
    ''' shares Is Not, LIKE shares Is, and NOT LIKE shares IN. Cases are tried top to bottom, and
    ''' unknown operators leave the statement as it is.
    ''' </summary>
    Private Function UpdateAllStatment(ByVal Statment As String, ByVal operator1 As String) As String
        Select Case operator1

            Case Divelements.IsNotNull

                Return OperatorHandler(Statment, "Is Not")
            Case Divelements.IsNullS

                Return OperatorHandler(Statment, "Is")
            Case "IN"

                Return OperatorHandler(Statment, "IN")
            Case "NOT IN"

                Return OperatorHandler(Statment, "Is Not")
            Case "LIKE"

                Return OperatorHandler(Statment, "Is")
            Case "NOT LIKE"

                Return OperatorHandler(Statment, "IN")
            Case Else
                Return Statment
        End Select


    End Function

    ''' <summary>
    ''' Parameters are processed in list order, and each String.Replace rewrites every
    ''' case-sensitive occurrence of the name, including one inside a longer name.
    ''' </summary>
    Private Function ReplaceDevParas(ByVal SchCmd As String) As Object

        For q1 = 0 To V.Parameters.Count - 1

            Dim aparam As New ViewParameter

            aparam = V.Parameters(q1)
            Dim paramnames As String = Po(aparam.Name)
            ' An empty string from Po means no operator entry, so the value keeps its entered
            ' form.
            If paramnames <> "" Then
                aparam.Value = UpdateAllStatment(aparam.Value, paramnames)
            End If
            Dim d1 As New A.Main.ReservedWords


            For wop = 0 To d1.ReservedWords.Count - 1

                ' Only the first matching reserved-word pattern counts: it strips Quotssymbol on
                ' non-Access connections or TPostSymbol on Access, and Exit For ends the scan.
                Dim MVS As Match = Regex.Match(aparam.Value, d1.ReservedWords(wop), RegexOptions.IgnoreCase)
                If MVS.Success Then
                    If Not A.Main.CONN.IsAccess Then

                        aparam.Value = aparam.Value.Replace(Divelements.Quotssymbol, "")
                    Else
                        aparam.Value = aparam.Value.Replace(Divelements.TPostSymbol, "")

                    End If

                    Exit For
                End If

            Next
            Dim gotit As Integer = 0

            If aparam.AllowSuppressSQL Then


                ' A value equal to SuppressValue (ignoring case) removes the name, so the whole
                ' condition drops out of the command.
                If aparam.Value = aparam.SuppressValue Then
                    SchCmd = SchCmd.Replace(aparam.Name, "")
                Else


                    ' The name becomes SQLStatement and then every remaining name, including one
                    ' inside SQLStatement, becomes the value. For example, 'WHERE 1=1 @P' with
                    ' SQLStatement 'AND Col = @P' and value '5' gives 'WHERE 1=1 AND Col = 5'.
                    SchCmd = SchCmd.Replace(aparam.Name, aparam.SQLStatement)
                    SchCmd = SchCmd.ToString.Replace(aparam.Name, aparam.Value)

                End If

            Else
                SchCmd = SchCmd.Replace(aparam.Name, aparam.Value)

            End If

        Next
        Return SchCmd

    End Function
    ''' <summary>
    ''' Draws a right-pointing arrow with a shaft ending at the tip (16,10) and two head strokes,
    ''' each coordinate multiplied by ScaleX or ScaleY so the arrow follows display scaling.
    ''' </summary>
    Private Sub ArrowPanel_Paint(sender As Object, e As PaintEventArgs)
        Using arrowPen As New Pen(Brushes.Black, 2 * A.Main.ScaleY)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(arrowPen, New Point(16 * A.Main.ScaleX, 10 * A.Main.ScaleY), New Point(10 * A.Main.ScaleX, 5 * A.Main.ScaleY))
        e.Graphics.DrawLine(arrowPen, New Point(16 * A.Main.ScaleX, 10 * A.Main.ScaleY), New Point(10 * A.Main.ScaleX, 15 * A.Main.ScaleY))
        e.Graphics.DrawLine(arrowPen, New Point(16 * A.Main.ScaleX, 10 * A.Main.ScaleY), New Point(4 * A.Main.ScaleX, 10 * A.Main.ScaleY))
        End Using

    End Sub
    ''' <summary>
    ''' Replaces Ctrl+V in the sibling TextBoxadds with a cleaned paste; Modifiers must equal
    ''' Keys.Control exactly, so Ctrl+Shift+V is not intercepted.
    ''' </summary>
    Private Sub TextBoxAdds_KeyDown(sender As Object, e As KeyEventArgs)
        Dim txtAdds As TextEdit = sender.Parent.Controls("TextBoxadds")
        If e.Modifiers = Keys.Control Then
            If e.KeyCode = Keys.V Then
                ' Suppressing the key press stops the default paste from also inserting the raw
                ' clipboard text.
                e.SuppressKeyPress = True
                Dim copiedText As String = Clipboard.GetText(TextDataFormat.Text)
                ' Existing doublestorage symbols are removed before doublequotess is turned into
                ' doublestorage, so every doublestorage left in the text comes from a
                ' doublequotess.
                If copiedText.Contains(Divelements.doublequotess) Then

                    copiedText = copiedText.Replace(Divelements.myString3, "")
                    copiedText = copiedText.Replace(Divelements.myString5, "")
                    copiedText = copiedText.Replace(Divelements.Quotssymbol, "")
                    copiedText = copiedText.Replace(Divelements.doublestorage, "")
                    copiedText = copiedText.Replace(Divelements.doublequotess, Divelements.doublestorage)

                Else
                    copiedText = copiedText.Replace(Divelements.myString3, "")
                    copiedText = copiedText.Replace(Divelements.myString5, "")
                    copiedText = copiedText.Replace(Divelements.Quotssymbol, "")


                End If
                If copiedText.EndsWith(Divelements.doublestorage) Then
                    ' Substring drops a single trailing character.
                    copiedText = copiedText.Substring(0, copiedText.Length - 1)
                End If
                ' The cleaned text replaces the whole box content instead of being inserted at the
                ' caret; an empty clipboard clears the box.
                txtAdds.Text = copiedText
            End If
        End If

    End Sub

    ''' <summary>
    ''' On Enter, moves typed values into ListBoxControlPara, with the sibling controls found by
    ''' name on the parent. The parameter used is the one whose name without AtSymbol equals the
    ''' parent's Text; if none matches, a new ViewParameter with its default RestrictList is used.
    ''' </summary>
    Private Sub TextBoxAdds_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Asc(e.KeyChar) = 13 Then
            Dim listParams As ListBoxControl = sender.Parent.Controls("ListBoxControlPara")
            Dim txtAdds As TextEdit = sender.Parent.Controls("TextBoxadds")
            Dim gridParams As GridControl = sender.Parent.Controls("GridControlParas")
            Dim paramsView As ColumnView = gridParams.MainView
            Dim THEparamss As New ViewParameter
            For Each scp In V.Parameters
                If scp.Name.Replace(Divelements.AtSymbol, "") = sender.Parent.Text.ToString Then
                    THEparamss = scp
                    Exit For
                End If
            Next
            Dim rest = THEparamss.RestrictList
            ' Empty input or a value already in the list adds nothing; focus simply returns to the
            ' box.
            If listParams.Items.Contains(txtAdds.Text) Or txtAdds.Text = "" Then
                txtAdds.Focus()
            Else

                If txtAdds.Text.Contains(Divelements.doublestorage) Then
                    ' Splits on commas and trims each item; an item already in the list, including
                    ' one added earlier in this loop, is skipped.
                    Dim tt = txtAdds.Text.Split(","c)

                    Dim Listofnotexist As New List(Of String)
                    For Each item In tt
                        If listParams.Items.Contains(item.Trim) = False Then

                            ' With RestrictList set, an item is accepted only if it equals,
                            ' ignoring case, the first column of some grid row; rejected items are
                            ' gathered for one message.
                            If rest Then
                                Dim iscorrect = True
                                iscorrect = False
                                For i2 = 0 To paramsView.RowCount - 1
                                    Dim row1 = paramsView.GetDataRow(i2)

                                    If row1(0).ToString.ToUpper = item.Trim.ToUpper Then
                                        iscorrect = True
                                        Exit For
                                    End If
                                Next
                                If iscorrect Then
                                    listParams.Items.Add(item.Trim)
                                Else
                                    Listofnotexist.Add(item.Trim)
                                End If
                            Else
                                listParams.Items.Add(item.Trim)

                            End If

                        End If
                    Next

                    If Listofnotexist.Count > 0 Then

                        Dim bitem As String = ""
                        ' Names at most eleven rejected items: indexes 0 to 9 are joined with
                        ' doublestorage, and index 10 is appended without a separator before the
                        ' loop stops. For example, 15 rejections produce a message that counts 15
                        ' but names 11.
                        For i1 = 0 To Listofnotexist.Count - 1
                            If (i1 > 9) Then
                                bitem = bitem & Listofnotexist(i1)
                                Exit For
                            End If
                            If i1 < Listofnotexist.Count - 1 Then
                                bitem = bitem & Listofnotexist(i1) & Divelements.doublestorage
                            Else
                                bitem = bitem & Listofnotexist(i1)
                            End If

                        Next
                        Dim bb = DevExpress.XtraEditors.XtraMessageBox.Show($"{Listofnotexist.Count} items are not allowed which are: {bitem}", "Allowed Values")

                    End If
                Else

                    ' A single value gets the same check without trimming, and a rejection shows
                    ' its own message.
                    If rest Then
                        Dim iscorrect = True
                        iscorrect = False
                        For i2 = 0 To paramsView.RowCount - 1
                            Dim row1 = paramsView.GetDataRow(i2)

                            If row1(0).ToString.ToUpper = txtAdds.Text.ToUpper Then
                                iscorrect = True
                                Exit For
                            End If
                        Next
                        If iscorrect Then
                            listParams.Items.Add(txtAdds.Text)
                        Else
                            Dim bb = DevExpress.XtraEditors.XtraMessageBox.Show($"{txtAdds.Text} not exist", "Allowed Values")
                        End If
                    Else
                        listParams.Items.Add(txtAdds.Text)

                    End If


                End If

                ' The box is cleared after every attempt, rejected values included.
                txtAdds.Text = ""
                txtAdds.Focus()
            End If

        End If

    End Sub


End Class
End Namespace
