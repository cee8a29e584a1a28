' Drives an autocomplete popup tree (tvAdvQueryFields) for the rich-edit SQL box, plus a %token%
' autocorrect. The ContentChanged handler reads the character just typed, searches the caret's
' paragraph leftward for a space, and calls PopulateTableAndFields to place, scroll and show the
' tree. When the tree loses focus, its handler writes the selected node's first column into the
' editor, either at the caret or over the search match. The flags AutoCompleteCodeLookup and
' AutoCompeleteClientSelection and the field g_TableCode carry state between these handlers.
' Option Compare Text makes = and Select Case string comparisons case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports DevExpress.Office.NumberConverters
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports VDM.GlobalConstants
Imports VDM.Common

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Runs on every edit of the SQL box; the autocomplete part runs only when the AutoComplete
    ''' setting is on and glbArlNoAutoCompelete is off.
    ''' </summary>
    Private Sub txtSQLAdvancedDetails_ContentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSQLAdvancedDetails.ContentChanged
        Try
            If PivoSplashScreen.AutoComplete = True AndAlso glbArlNoAutoCompelete = False Then
                ' The caret must be past position 0, because the next lines read the single
                ' character at caretpos - 1.
                If txtSQLAdvancedDetails.Document.CaretPosition.ToInt > 0 Then
                    Dim caretpos As Integer = txtSQLAdvancedDetails.Document.CaretPosition.ToInt
                    ' The one character just left of the caret, taken as the key just typed; the
                    ' Select Case below branches on it.
                    Dim StrLastChrPressed As String = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(caretpos - 1, 1))
                    Dim StrChrPressedSearch As String = ""
                    'RichEdit Special character to try "}" g
                    Select Case StrLastChrPressed
                        Case "}"
                            ' The search range runs from the start of the caret's paragraph up to
                            ' the caret. With RightToLeft, FindNext returns the space nearest the
                            ' caret, so only text on the current line is examined.
                            Dim rngParagraph As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                            Dim docRange As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                            Dim srchRes As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                            srchRes = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex(" ", RegexOptions.RightToLeft), docRange)
                            If srchRes.FindNext Then
                                ShowSQLSyntax("")
                                ' Focuses the tree node whose Table_Name equals the uppercased
                                ' match text. If no node matches, FocusedNode is Nothing and the
                                ' next line throws into the empty Catch.
                                tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FindNodeByFieldValue("Table_Name", CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(srchRes.CurrentResult).ToUpper)
                                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.FocusedNode.Id
                            End If
                            ' For "}" the popup is positioned and shown whether or not a space was
                            ' found before the caret.
                            PopulateTableAndFields()
                        ' For "{" the popup appears only when a space precedes the caret on the
                        ' same paragraph.
                        Case "{"
                            Dim rngParagraph As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                            Dim docRange As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                            Dim srchRes As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                            srchRes = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex(" ", RegexOptions.RightToLeft), docRange)
                            If srchRes.FindNext Then
                                ShowSQLSyntax("")
                                PopulateTableAndFields()
                            End If
                        Case Else
                            ' While the popup is already open, each further keystroke passes the
                            ' text at the last space to ShowSQLSyntax and repositions the popup.
                            If tvAdvQueryFields.Visible = True Then
                                Dim rngParagraph As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                                Dim docRange As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                                Dim srchRes As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                                srchRes = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex(" ", RegexOptions.RightToLeft), docRange)
                                If srchRes.FindNext Then
                                    ShowSQLSyntax(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(srchRes.CurrentResult).ToUpper)
                                    PopulateTableAndFields()
                                End If
                            Else
                                ' AutoCompleteCodeLookup is a one-shot request: it is cleared
                                ' before use, so the following keystroke hides the popup unless
                                ' something sets the flag again.
                                If AutoCompleteCodeLookup = True Then
                                    AutoCompleteCodeLookup = False

                                    Dim rngParagraph As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                                    Dim docRange As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                                    Dim srchRes As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                                    srchRes = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex(" ", RegexOptions.RightToLeft), docRange)
                                    If srchRes.FindNext Then
                                        ShowSQLSyntax(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(srchRes.CurrentResult).ToUpper)
                                        PopulateTableAndFields()
                                    End If
                                Else
                                    ' Any other key while the popup is hidden and no lookup is
                                    ' pending keeps the popup hidden.
                                    tvAdvQueryFields.Visible = False
                                End If
                            End If
                    End Select
                End If
            End If

            ' These checks run on every content change, even with autocomplete off. An exception
            ' in the block above jumps to the empty Catch and skips them for that edit.
            If txtSQLAdvancedDetails.Document.Text = "" Then
                InitializeRichedit()
            End If

            ' String.Contains is a method call, so Option Compare Text does not apply here and the
            ' splitter match is case-sensitive.
            If txtSQLAdvancedDetails.Document.Text.Contains(ActiveQuery.View.MultiQuerySplitter) = False Then
                'The query no longer belongs to a Multipart query. We can not repeat a group of tables by using Part Loops.
                ActiveQuery.MultiQuery = False
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Places the popup just below and right of the caret, then chooses which node is scrolled to
    ''' the top and focused. It shows the tree only if it has visible nodes.
    ''' </summary>
    Private Sub PopulateTableAndFields()
        Dim location As DocumentPosition = txtSQLAdvancedDetails.Document.CaretPosition
        ' GetBoundsFromPosition returns the caret character's box in document units. These are
        ' converted to pixels at the editor's DPI, then to screen coordinates, then to this form's
        ' client coordinates.
        Dim txtWordBounds As Rectangle = Me.txtSQLAdvancedDetails.GetBoundsFromPosition(location)
        Dim txtWordBoundsPx As Rectangle = DevExpress.Office.Utils.Units.DocumentsToPixels(txtWordBounds, Me.txtSQLAdvancedDetails.DpiX, Me.txtSQLAdvancedDetails.DpiY)

        Dim pt As Point = Me.txtSQLAdvancedDetails.PointToScreen(New Point(txtWordBoundsPx.Right, txtWordBoundsPx.Bottom))
        tvAdvQueryFields.Location = Me.PointToClient(pt)

        ' Make sure the tooltip is always within the bound of the form
        If tvAdvQueryFields.Location.X + tvAdvQueryFields.Width > Me.Width Then
            ' Shifts the popup left by the overflow. Example: form width 800, popup X 700 and
            ' width 200 give diff -100, so X becomes 600.
            Dim diff As Integer = Me.Width - tvAdvQueryFields.Location.X - tvAdvQueryFields.Width
            tvAdvQueryFields.Location = New Point(tvAdvQueryFields.Location.X + diff, tvAdvQueryFields.Location.Y)
        End If
        If tvAdvQueryFields.Location.Y + tvAdvQueryFields.Height > Me.Height Then
            ' Lifts the popup by the overflow plus a further 110. Example: form height 600, Y 500
            ' and popup height 200 give diff -100, so Y becomes 500 - 100 - 110 = 290.
            Dim diff As Integer = Me.Height - tvAdvQueryFields.Location.Y - tvAdvQueryFields.Height
            tvAdvQueryFields.Location = New Point(tvAdvQueryFields.Location.X, tvAdvQueryFields.Location.Y + diff - 110)
        End If

        ' g_TableCode is set by the tree's LostFocus handler from the last pick. When it is set,
        ' the popup reopens on that table's node.
        If g_TableCode <> "" Then
            ' If that table's node exists but is hidden, the tree scrolls to its parent and
            ' focuses the parent instead.
            If Not tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode) Is Nothing AndAlso tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode).Visible = False Then
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode).ParentNode)
                tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode).ParentNode
            Else
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode))
                tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FindNodeByFieldValue("Table_Name", g_TableCode)
            End If
        Else
            ' With no remembered table and no focused node, the tree just scrolls to the top.
            If tvAdvQueryFields.FocusedNode Is Nothing Then
                tvAdvQueryFields.TopVisibleNodeIndex = 0
            ElseIf tvAdvQueryFields.FocusedNode.Visible = False AndAlso Not tvAdvQueryFields.FocusedNode.ParentNode Is Nothing Then
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode.ParentNode)
                tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FocusedNode.ParentNode
            Else
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
                tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FocusedNode
            End If
        End If

        ' The popup is shown and raised above sibling controls only when the tree has visible
        ' rows; otherwise it stays hidden.
        If tvAdvQueryFields.VisibleNodesCount > 0 Then
            tvAdvQueryFields.Show()
            tvAdvQueryFields.BringToFront()
        Else
            tvAdvQueryFields.Visible = False
        End If
    End Sub

    Private Sub ShowSQLSyntax(ByVal strSQLCommand As String)
    End Sub
    ''' <summary>
    ''' Loads an image from this assembly's manifest resources, with names prefixed by "VDM.". The
    ''' image is copied into a new Bitmap, because an Image from Image.FromStream needs its stream
    ''' kept open and both Using blocks dispose the stream on return.
    ''' </summary>
    Private Function GetEmbeddedImage(name As String) As Image
        Dim ai As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Using str As IO.Stream = ai.GetManifestResourceStream("VDM." & name)
            Using img As Image = Image.FromStream(str)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Tells the autocorrect scan where a word boundary lies. "%" must be tested first because
    ''' Char.IsPunctuation is true for it, and without this case the scan would stop before reaching
    ''' a token's opening %.
    ''' </summary>
    Private Function IsWhiteSpaceReplacement(theChar As Char) As Boolean
        If theChar = "%"c Then
            Return False
        Else
            Return theChar = ChrW(13) OrElse theChar = ChrW(10) OrElse Char.IsPunctuation(theChar) OrElse Char.IsSeparator(theChar) OrElse Char.IsWhiteSpace(theChar)
        End If
    End Function

    ''' <summary>
    ''' Maps a %token% to its replacement text, or to an empty string when the token is unknown.
    ''' </summary>
    Private Function ReplaceText(word As String) As String
        Dim lcword As String = word.ToLower
        ' The length check needs at least one character between the two % signs. Example: "%21%"
        ' passes Substring(1, 2) = "21" to TryParse and returns the English cardinal words for 21.
        If lcword.Length > 2 AndAlso lcword(0) = "%"c AndAlso lcword.EndsWith("%") Then
            Dim lvDate As Integer = 0
            If Integer.TryParse(lcword.Substring(1, lcword.Length - 2), lvDate) Then
                Dim converter As OrdinalBasedNumberConverter = OrdinalBasedNumberConverter.CreateConverter(DevExpress.Office.NumberConverters.NumberingFormat.CardinalText, LanguageId.English)
                Return converter.ConvertNumber(CLng(lvDate))
            End If
        End If

        ' lcword is lowered and then uppered, so "%dd%", "%DD%" and "%Dd%" all match the same
        ' case.
        Dim captLcword As String = lcword.ToUpper
        Select Case captLcword
            ' When NLSDates is on, dates use the fixed "yyMd" format (two-digit year, then
            ' unpadded month and day); otherwise they use the current culture's short date
            ' pattern. %DD% gives today, %LL% yesterday and %MM% tomorrow.
            Case "%DD%" : If PivoSplashScreen.NLSDates Then Return Date.Now.ToString("yyMd") Else Return Date.Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Case "%LL%" : If PivoSplashScreen.NLSDates Then Return Date.Now.AddDays(-1).ToString("yyMd") Else Return Date.Now.AddDays(-1).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Case "%MM%" : If PivoSplashScreen.NLSDates Then Return Date.Now.AddDays(1).ToString("yyMd") Else Return Date.Now.AddDays(1).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            ' %HH% gives the current time in the culture's short time pattern, whatever the
            ' NLSDates setting.
            Case "%HH%" : Return Date.Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Case Else
                ' An empty result tells SpellCheck_AutoCorrect to leave the text unchanged.
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Handles the editor's AutoCorrect event and replaces a %token% that ends at the caret with
    ''' the output of ReplaceText.
    ''' </summary>
    Private Sub SpellCheck_AutoCorrect(sender As Object, e As AutoCorrectEventArgs) Handles txtSQLAdvancedDetails.AutoCorrect
        Dim corInfo As AutoCorrectInfo = e.AutoCorrectInfo

        ' Suppress standard autocorrect event processing.
        e.AutoCorrectInfo = Nothing
        ' Replace characters up to a white space with a corresponding symbol.
        If corInfo.Text.Length <= 0 Then
            ' With empty text there is nothing to scan, and the standard correction stays
            ' cancelled.
            Return
        End If

        ' Each DecrementStartPosition widens the range by one character to the left and returns
        ' False at the start of the text. Text(0) is therefore the character just added.
        While corInfo.DecrementStartPosition()
            If IsWhiteSpaceReplacement(corInfo.Text(0)) Then
                ' Hitting a separator before any % means no token is present, so nothing is
                ' replaced.
                Exit While
            End If
            ' The first % met while scanning left starts the token. The range then covers the %
            ' through to the caret, and only a non-empty replacement is handed back to the editor.
            If corInfo.Text(0) = "%"c Then
                Dim replText As String = ReplaceText(corInfo.Text)
                If Not String.IsNullOrEmpty(replText) Then
                    corInfo.ReplaceWith = replText
                    e.AutoCorrectInfo = corInfo
                End If
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Despite its name, this handles tvAdvQueryFields.LostFocus and commits the user's pick from
    ''' the popup into the editor.
    ''' </summary>
    Private Sub txtSQLAdvancedDetails_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvAdvQueryFields.LostFocus

        Try

            Dim caretpos As Integer

            ' Losing focus ends any pending lookup, so the next keystroke hides the popup unless a
            ' lookup is requested again.
            AutoCompleteCodeLookup = False

            ' A top-level node stores its own first column in g_TableCode; a child node stores its
            ' parent's. Either way the next popup reopens on that table. An empty selection throws
            ' here and the Catch hides the popup.
            If tvAdvQueryFields.Selection.Item(0).ParentNode Is Nothing Then
                g_TableCode = tvAdvQueryFields.Selection.Item(0).GetValue(0)
            Else
                g_TableCode = tvAdvQueryFields.Selection.Item(0).ParentNode.GetValue(0)
            End If

            ' Text is written into the editor only when AutoCompeleteClientSelection was set
            ' before focus left the tree.
            If AutoCompeleteClientSelection = True Then

                Select Case True
                    ' A Nothing first selection item falls into this empty case and inserts
                    ' nothing.
                    Case tvAdvQueryFields.Selection.Item(0) Is Nothing

                    Case Else

                        'RichEdit Special character to try "}" g
                        caretpos = txtSQLAdvancedDetails.Document.CaretPosition.ToInt
                        ' Same leftward search as in ContentChanged: srchRes finds the space
                        ' nearest the caret on the current paragraph.
                        Dim rngParagraph As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                        Dim docRange As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                        Dim srchRes As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                        srchRes = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex(" ", RegexOptions.RightToLeft), docRange)

                        Dim rngParagraph3 As Paragraph = TryCast(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).Paragraphs.Get(txtSQLAdvancedDetails.Document.CaretPosition), Paragraph)
                        Dim docRange3 As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(rngParagraph.Range.Start, caretpos - rngParagraph.Range.Start.ToInt)
                        Dim srchRes3 As DevExpress.XtraRichEdit.API.Native.IRegexSearchResult
                        ' srchRes3 finds the word nearest the caret within the same range, using
                        ' \w+ right-to-left.
                        srchRes3 = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).StartSearch(New System.Text.RegularExpressions.Regex("\w+", RegexOptions.RightToLeft), docRange)


                        ' The character just before the caret decides whether the value goes
                        ' straight in after a "{".
                        Dim PreWord As String = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).CreateRange(caretpos - 1, 1))

                        If srchRes.FindNext Then
                            If Not tvAdvQueryFields.Selection.Item(0).GetValue(0) Is Nothing Then

                                Select Case PreWord
                                    Case "{"
                                        ' After "{" the selected value is inserted at the caret
                                        ' and no existing text is replaced.
                                        Dim Text As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection.Item(0).GetValue(0).ToString)

                                    Case Else
                                        ' When IsDelimeter accepts the uppercased text of the
                                        ' space match, the value is inserted at the caret.
                                        If IsDelimeter(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(srchRes.CurrentResult).ToUpper) = True Then
                                            Dim Text As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection.Item(0).GetValue(0).ToString)

                                        Else
                                            If srchRes3.FindNext = True Then
                                                ' If the last word is accepted by IsDelimeter and
                                                ' starts after the last space, the value is inserted
                                                ' at the caret, leaving that word in place.
                                                If IsDelimeter(CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).GetText(srchRes3.CurrentResult).ToUpper) = True And srchRes3.CurrentResult.Start > srchRes.CurrentResult.Start Then
                                                    Dim Text As DocumentRange = CType(txtSQLAdvancedDetails.Document, DevExpress.XtraRichEdit.API.Native.SubDocument).InsertText(txtSQLAdvancedDetails.Document.CaretPosition, tvAdvQueryFields.Selection.Item(0).GetValue(0).ToString)

                                                Else
                                                    ' Otherwise the space match itself is overwritten
                                                    ' with the selected value.
                                                    srchRes.Replace(tvAdvQueryFields.Selection.Item(0).GetValue(0).ToString)

                                                End If
                                            Else
                                                srchRes.Replace(tvAdvQueryFields.Selection.Item(0).GetValue(0).ToString)

                                            End If

                                        End If
                                End Select

                            End If
                        End If

                        tvAdvQueryFields.Visible = False

                End Select

                ' Clearing the flag means a later focus loss without a fresh selection writes
                ' nothing.
                AutoCompeleteClientSelection = False
                'Clear Popup
                tvAdvQueryFields.Visible = False
                ' Returns keyboard focus to the editor so typing continues where the value was
                ' placed.
                Me.ActiveControl = txtSQLAdvancedDetails
            End If

        Catch ex As Exception
            ' On any failure the selection flag is reset and the popup hidden, so a failed insert
            ' never leaves the popup open.
            AutoCompeleteClientSelection = False
            tvAdvQueryFields.Visible = False
        End Try
    End Sub
End Class
End Namespace
