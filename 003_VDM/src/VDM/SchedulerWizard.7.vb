' Lets the user build template text by clicking toolbar items, each of which splices one bracketed
' placeholder token into a single shared memo editor at the caret. Every handler does the same
' three steps: it reads the caret offset through the TextEdit base, inserts its token into the
' current text with String.Insert, and writes the whole string back to the editor. Chart and Gauge
' items for the same file type and part produce the identical token, so the resulting text does
' not record which group a token came from. Any exception during the insert is caught and
' discarded, leaving the memo unchanged.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class SchedulerWizard

    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' The one editor that every handler in this file writes into. It must be assigned before any
    ''' item is clicked, because a Nothing reference makes the handler throw inside its Try and the
    ''' click is silently ignored.
    ''' </summary>
    Private MemoEdit As MemoEdit

    ''' <summary>
    ''' Worked example: with Text "Out: " (length 5) and the caret at 5, the result is "Out:
    ''' [CSVFILEPATH]", 5 + 13 = 18 characters long.
    ''' </summary>
    Private Sub BtnChartCSVFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFilePath.ItemClick
        Try
            ' MemoEdit derives from TextEdit, so this cast only widens the reference and cannot
            ' fail on a non-Nothing editor. Only SelectionStart is read, not the selection length,
            ' so any selected text is kept and the token is inserted in front of it.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[CSVFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Produces the same token as the Gauge full-name item for CSV further down, so the two buttons
    ''' are interchangeable in their effect on the text.
    ''' </summary>
    Private Sub BtnChartCSVFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFullName.ItemClick
        Try
            ' The new string replaces the editor's Text as a whole rather than editing it in
            ' place, so the memo is rebuilt on each click.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[CSVFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: with Text "abc" and the caret at 0, the token is prepended, giving
    ''' "[DOCXFILENAME]abc" (14 + 3 = 17 characters).
    ''' </summary>
    Private Sub BtnChartDOCXFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFileName.ItemClick
        Try
            ' String.Insert accepts any index from 0 up to the current length; an index outside
            ' that range throws ArgumentOutOfRangeException, which the Catch below swallows, so
            ' Text is not reassigned.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' The FilePath, FullName and FileName items for each format differ only in the literal they
    ''' insert; adding a new format means repeating this handler shape with a new Handles target and
    ''' token.
    ''' </summary>
    Private Sub BtnChartDOCXFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartDOCXFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFullName.ItemClick
        Try
            ' The token is inserted verbatim, brackets included; nothing here checks whether the
            ' same token already appears, so repeated clicks insert duplicates.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: with Text "ab" and the caret at 1, the result is "a[HTMLFILENAME]b".
    ''' </summary>
    Private Sub BtnChartHTMLFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[HTMLFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause binds this method to the item's ItemClick event, so renaming the bar item
    ''' requires updating this clause as well.
    ''' </summary>
    Private Sub BtnChartHTMLFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[HTMLFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' This handler has no return value or other side effect; the only observable result is the
    ''' changed memo text.
    ''' </summary>
    Private Sub BtnChartHTMLFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[HTMLFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: "[IMAGEFILENAME]" is 15 characters, so inserting it into an empty memo at
    ''' caret 0 yields a Text of length 15.
    ''' </summary>
    Private Sub BtnChartImageFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[IMAGEFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartImageFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFilePath.ItemClick
        Try
            ' The exception variable is never read, so a failure leaves no trace; to diagnose a
            ' click that seems to do nothing, start by checking that the editor field is set.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[IMAGEFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartImageFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFullName.ItemClick
        Try
            ' Because SelectionStart is read before Text is reassigned, the offset refers to the
            ' old text, which is the text being inserted into, so the token lands exactly at the
            ' caret.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[IMAGEFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: with Text "x" and the caret at 1, the result is "x[MHTFILENAME]", 1 + 13 =
    ''' 14 characters.
    ''' </summary>
    Private Sub BtnChartMHTFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[MHTFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartMHTFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[MHTFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartMHTFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFullName.ItemClick
        Try
            ' The same steps as every other item; only the literal token differs.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[MHTFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: with Text "abc" and the caret at 1, the result is "a[PDFFILENAME]bc", 16
    ''' characters.
    ''' </summary>
    Private Sub BtnChartPDFFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[PDFFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartPDFFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[PDFFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartPDFFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[PDFFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' The RTF group declares FilePath, FullName and FileName in that order. The order of
    ''' declaration has no effect, because each method is bound by its own Handles clause.
    ''' </summary>
    Private Sub BtnChartRTFFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[RTFFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartRTFFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[RTFFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartRTFFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFileName.ItemClick
        Try
            ' Tokens are written in upper case inside square brackets throughout this file, and a
            ' new item should keep that shape to match its siblings.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[RTFFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' Worked example: clicking this item twice without moving the caret inserts the second token
    ''' at the same offset, which still points in front of the first one, giving
    ''' "[TEXTFILENAME][TEXTFILENAME]".
    ''' </summary>
    Private Sub BtnChartTextFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[TEXTFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartTextFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[TEXTFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartTextFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[TEXTFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartXLSFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFileName.ItemClick
        Try
            ' Worked example: with Text "Sheet" and the caret at 5, the result is
            ' "Sheet[XLSFILENAME]".
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartXLSFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartXLSFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' The XLSX tokens differ from the XLS ones only by the extra X, so swapping the literals
    ''' between these groups would silently change which placeholder the text contains.
    ''' </summary>
    Private Sub BtnChartXLSXFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSXFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartXLSXFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSXFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnChartXLSXFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFullName.ItemClick
        Try
            ' Worked example: "[XLSXFULLNAME]" is 14 characters, so a memo of length 10 grows to
            ' 24.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[XLSXFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    ''' <summary>
    ''' The Gauge items start here. Each one inserts the same literal as the Chart item of the same
    ''' format and part, as the CSV file-path pair below shows.
    ''' </summary>
    Private Sub BtnGaugeCSVFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFileName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[CSVFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeCSVFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFilePath.ItemClick
        Try
            ' Identical token to the Chart CSV file-path item near the top; both edit the same
            ' memo.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[CSVFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeCSVFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[CSVFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeDOCXFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFileName.ItemClick
        Try
            ' Worked example: with Text "Doc " and the caret at 4, the result is "Doc
            ' [DOCXFILENAME]".
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeDOCXFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFilePath.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeDOCXFullName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFullName.ItemClick
        Try
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[DOCXFULLNAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeHTMLFileName_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFileName.ItemClick
        Try
            ' Clicking this item and then the Chart HTML file-name item at the same caret gives
            ' two adjacent identical tokens, because the text has no memory of which group
            ' inserted which token.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[HTMLFILENAME]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub

    Private Sub BtnGaugeHTMLFilePath_OnItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFilePath.ItemClick
        Try
            ' The last handler in the file follows the same pattern: the caret offset is read, the
            ' token is inserted, Text is written back, and any exception leaves the memo
            ' untouched.
            MemoEdit.Text = MemoEdit.Text.Insert(CType(MemoEdit, TextEdit).SelectionStart, "[HTMLFILEPATH]")
        Catch ex As Exception
            '~~> Error Handler
        End Try
    End Sub
End Class
End Namespace
