' Handles clicks on toolbar items, one method per item, and every handler runs the same single
' statement against the shared memo field MemoEdit1. Each click reads the memo's current text and
' caret index, builds a new string with String.Insert at that index, and assigns the result back
' as the memo's whole text. The handlers share no state but the memo, need no order of clicks, and
' never read their sender or event arguments. Any exception raised inside a handler is caught and
' discarded. Method names split the handlers into gauge and FR groups by format and by FullName,
' FileName or FilePath variant, but their bodies are identical.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid.Rows

Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Every toolbar handler below edits this one memo, so replacing or renaming it means updating
    ''' each handler.
    ''' </summary>
    Private MemoEdit1 As MemoEdit

    ''' <summary>
    ''' Puts preset text at the caret without replacing any selected text. Selection length is
    ''' ignored, so a highlighted word stays in place beside the insertion.
    ''' </summary>
    Private Sub BtnGaugeHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFullName.ItemClick
        ' If any step throws, the memo text stays as it was, because the Catch is empty and
        ' nothing is rethrown or reported. For example, a memo reference of Nothing raises
        ' NullReferenceException here and the click simply does nothing.
        Try
            ' Text and SelectionStart are both read before the assignment, so the index refers to
            ' the text as it stood when the button was clicked. String.Insert accepts an index
            ' from 0 through Text.Length: with "abc" and the caret at 3 the insertion lands at the
            ' end, while an index of 4 would throw and be swallowed above. MemoEdit derives from
            ' TextEdit, so the DirectCast only changes the static type and cannot fail for a memo
            ' that is not Nothing.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same caret insertion as BtnGaugeHTMLFullName_ItemClick, with the same index range and the
    ''' same silent failure. The gauge handlers differ only in which button raises them.
    ''' </summary>
    Private Sub BtnGaugeTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFullName.ItemClick
        Try
            ' Assigning Text replaces the memo's entire content with the newly built string rather
            ' than editing it in place, so whatever the memo held before the click is rewritten in
            ' full on every successful run.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Neither sender nor e is read, so the result depends only on the memo's text and caret at the
    ''' moment of the click, not on which bar item or link raised the event.
    ''' </summary>
    Private Sub BtnGaugeTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFileName.ItemClick
        Try
            ' With an empty memo the caret can only be 0, and Insert accepts index 0 on an empty
            ' string, so the handler behaves the same on a blank memo as on a filled one.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause ties this method to the item's ItemClick event, so no AddHandler call is
    ''' needed, but renaming the button field means changing this clause as well.
    ''' </summary>
    Private Sub BtnGaugeTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFilePath.ItemClick
        Try
            ' A negative SelectionStart would also make Insert throw ArgumentOutOfRangeException,
            ' which the Catch below discards in the same way as an index past the end.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' From here on each gauge format has FullName, FileName and FilePath handlers whose bodies are
    ''' identical, so the variant in the name does not change what is inserted or where.
    ''' </summary>
    Private Sub BtnGaugeImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFullName.ItemClick
        Try
            ' String.Insert returns a new string and leaves the one read from Text untouched, so
            ' if the call throws before the assignment is reached, Text is never written.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFilePath.ItemClick
        Try
            ' SelectionStart counts characters of the whole string, line breaks included, so in a
            ' memo holding "a" & vbCrLf & "b" with the caret before b the index is 3 and the
            ' insertion lands right there.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' MHT handlers copy the Image handlers' body; only the button named in Handles differs.
    ''' </summary>
    Private Sub BtnGaugeMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFullName.ItemClick
        Try
            ' Reading Text, reading SelectionStart, calling Insert and setting Text all sit inside
            ' one Try, so a failure in any of them ends the handler at the same empty Catch.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nothing in the PDF handlers opens, names or checks a file; the format appears only in the
    ''' method and button names.
    ''' </summary>
    Private Sub BtnGaugePDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugePDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugePDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The RTF handlers are declared FilePath first, then FullName and FileName; this order has no
    ''' effect because each runs only from its own button's Handles clause.
    ''' </summary>
    Private Sub BtnGaugeRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFullName.ItemClick
        Try
            ' Each click performs its own insertion, and nothing checks whether the same insertion
            ' was already made, so repeated clicks each apply it again at the current caret.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' XLS and XLSX have separate handlers for separate buttons even though the statement they run
    ''' is the same.
    ''' </summary>
    Private Sub BtnGaugeXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This ends the gauge group; the handlers that follow use the FR prefix but change the memo in
    ''' the same way.
    ''' </summary>
    Private Sub BtnGaugeXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The FR handlers repeat the gauge pattern exactly, so any change to how text is inserted has
    ''' to be made in every handler of both groups.
    ''' </summary>
    Private Sub BtnFRCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFullName.ItemClick
        ' Try wraps only the single assignment and no other field is touched, so a failure cannot
        ' leave any other form state part-way updated.
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The FR formats are CSV, DOCX, HTML, Image and MHT, each with FullName, FileName and FilePath
    ''' handlers sharing the body of BtnFRCSVFullName_ItemClick.
    ''' </summary>
    Private Sub BtnFRCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFileName.ItemClick
        Try
            ' SelectionStart is read fresh on every click, so moving the caret between clicks
            ' moves the next insertion; no position is kept in a field.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' BtnFRHTMLFullName and BtnGaugeHTMLFullName are distinct buttons with distinct handlers, yet
    ''' a click on either changes the memo in exactly the same way.
    ''' </summary>
    Private Sub BtnFRHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFullName.ItemClick
        Try
            ' ex is bound by the Catch but never read, so the exception's type and message are
            ' lost once the handler returns.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFilePath.ItemClick
        Try
            ' Changing one FR handler alone would make its button act differently from its
            ' siblings, since none of them calls a shared helper.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFilePath.ItemClick
        Try
            ' This last handler keeps the contract common to all above: touch only MemoEdit1,
            ' ignore the event arguments, and let any exception end the click without a trace.
            MemoEdit1.Text = MemoEdit1.Text.Insert(DirectCast(MemoEdit1, TextEdit).SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
