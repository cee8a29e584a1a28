' Inserts fixed placeholder tokens into a text editor from toolbar clicks: each handler splices
' its one token into the editor that SelectedTXTEdit refers to, at that editor's caret, and writes
' the longer string back. None of these handlers assigns SelectedTXTEdit, so which box receives a
' token depends on what that field holds when the click arrives. The handlers keep no state of
' their own, so clicks may come in any order, and each one works on whatever text the previous
' clicks left behind. Tokens come from the Details, Summary and Pivot scopes, with a single Pivot
' token in this file.
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.PivotGrid
Imports DevExpress.PivotGrid.PivotTable
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraTreeList.Columns

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Every handler in this form follows one pattern: read the current text, insert a fixed token
    ''' at SelectionStart and write the result back to the same box. Tokens are built as
    ''' Scope.Format.Part. Scope is Details, Summary or Pivot. Part is FileName for the file's name,
    ''' FilePath for its folder, or FullName for the full path. For example, the XLSX folder of a
    ''' details export is "Details.XLSX.FilePath". The token string, not the button or routine name,
    ''' is what ends up in the template, so its spelling decides what it stands for.
    ''' </summary>
    Private Sub BtnDetailsHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsHTMLFullName.ItemClick
        ' The Catch is empty, so any exception from the read, the Insert or the write back is
        ' dropped without a message. A failed insert looks to the user like a button that did
        ' nothing, and the box keeps its old text because Text is assigned only after Insert has
        ' returned.
        Try
            ' The token goes in with no space or separator added, so it joins whatever text is on
            ' either side. With Text "Report: " (8 characters) and the caret at 8, the result is
            ' "Report: Details.HTML.FullName". With Text "Report" and the caret at 6, it becomes
            ' "ReportDetails.HTML.FullName". Insert uses only SelectionStart, so selected text is
            ' not replaced: the token lands just before the selection, and the selected characters
            ' stay in place after it.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the HTML handler above. "Details.Image.FileName" is 22 characters, so with
    ''' Text "ab" and the caret at 1 the box becomes "aDetails.Image.FileNameb", 24 characters in
    ''' all.
    ''' </summary>
    Private Sub BtnDetailsImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsImageFileName.ItemClick
        ' If SelectedTXTEdit is Nothing when this runs, reading its Text raises
        ' NullReferenceException. The Catch absorbs it, so the click changes no box at all.
        Try
            ' The right side is built in full before the assignment, reading Text and
            ' SelectionStart from the same editor, so the box is written once with the finished
            ' string.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each routine's Handles clause names exactly one bar item. If that WithEvents item is renamed
    ''' without updating the clause, the project no longer compiles, because Handles must name an
    ''' existing event source.
    ''' </summary>
    Private Sub BtnDetailsImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsImageFilePath.ItemClick
        ' String.Insert raises ArgumentOutOfRangeException when the index is past the end of the
        ' string. Should SelectionStart ever exceed the text length, that exception also ends in
        ' the Catch, and the text stays as it was.
        Try
            ' No check is made for a token already in the box. Two clicks with the caret at 0 both
            ' times give "Details.Image.FilePathDetails.Image.FilePath".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The three Image handlers differ only in the Part segment. Scope and Format stay
    ''' "Details.Image" in each, so a template can name the file, the folder and the full path of
    ''' one export side by side.
    ''' </summary>
    Private Sub BtnDetailsImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsImageFullName.ItemClick
        ' With empty Text and the caret at 0, the result is the token alone,
        ' "Details.Image.FullName", 22 characters long.
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Details.MHT.FileName" is 20 characters. That is two fewer than its Image counterpart,
    ''' because the Format segment has three letters here against five.
    ''' </summary>
    Private Sub BtnDetailsMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsMHTFileName.ItemClick
        Try
            ' The whole Text is replaced rather than typed into, and SelectionStart is not set
            ' afterwards, so where the caret sits after the click is left to the control.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsMHTFilePath.ItemClick
        Try
            ' With Text "Folder " (7 characters) and the caret at 7, the result is "Folder
            ' Details.MHT.FilePath", 27 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The sender and e arguments are never read. The inserted token depends only on which routine
    ''' runs, not on the caption or state of the clicked item.
    ''' </summary>
    Private Sub BtnDetailsMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Details.PDF.FileName" has the same 20-character length as the MHT token above, since both
    ''' Format segments have three letters.
    ''' </summary>
    Private Sub BtnDetailsPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsPDFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like every handler here, this one writes to a single target. If SelectedTXTEdit refers to a
    ''' different editor than the one the user last typed in, the token lands in that other editor.
    ''' </summary>
    Private Sub BtnDetailsPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Both this routine and BtnSummaryPDFFullName_ItemClick write a FullName Part. The Details and
    ''' Summary full-path tokens for PDF therefore differ only in their first segment.
    ''' </summary>
    Private Sub BtnDetailsPDFFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsPDFFullPath.ItemClick
        Try
            ' The routine name says FullPath, but the token written is Details.PDF.FullName. That
            ' matches the Part name the other formats use for the full path, so templates only
            ' ever contain FullName for this value.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The RTF handlers are declared in the order FilePath, FullName, FileName. Declaration order
    ''' has no effect, since each runs only when its own item raises ItemClick.
    ''' </summary>
    Private Sub BtnDetailsRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsRTFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Details.RTF.FullName" is 20 characters. Inserting it at the caret of an empty box gives
    ''' exactly that string.
    ''' </summary>
    Private Sub BtnDetailsRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The routine name carries an extra L after RTF. The token written is Details.RTF.FileName,
    ''' the same Part name used by every other format.
    ''' </summary>
    Private Sub BtnDetailsRTFLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsRTFLFileName.ItemClick
        ' The Try and the empty Catch follow the same shape as in every other handler, so a
        ' failure here also leaves the text unchanged and shows nothing.
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Here Text is a Format segment, a word inside the token. It has no link to the Text property
    ''' that the same statement reads and writes.
    ''' </summary>
    Private Sub BtnDetailsTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsTextFileName.ItemClick
        Try
            ' "Details.Text.FileName" is 21 characters. With Text "Out:" and the caret at 4, the
            ' result is "Out:Details.Text.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsTextFilePath.ItemClick
        Try
            ' The caret index is read once, before Insert runs. The token therefore goes where the
            ' caret was at the moment of the click, even though the text then grows by 21
            ' characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A dot follows the Format segment, so "Details.XLS.FileName" is not a substring of
    ''' "Details.XLSX.FileName": the character after XLS is "." in one token and "X" in the other.
    ''' </summary>
    Private Sub BtnDetailsXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Details.XLS.FilePath" is 20 characters, one fewer than the XLSX form, which differs only by
    ''' the extra X.
    ''' </summary>
    Private Sub BtnDetailsXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Details.XLSX.FileName" is 21 characters, the same length as the Text token, since XLSX and
    ''' Text both have four letters.
    ''' </summary>
    Private Sub BtnDetailsXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After this handler the Scope segment changes to Summary. The Format and Part segments keep
    ''' the same spellings, so the Details and Summary lists line up token by token.
    ''' </summary>
    Private Sub BtnDetailsXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnDetailsXLSXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Summary" and "Details" both have seven letters, so a Summary token and its Details twin are
    ''' the same length. "Summary.PDF.FileName" and "Details.PDF.FileName" are 20 characters each.
    ''' </summary>
    Private Sub BtnSummaryCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryCSVFileName.ItemClick
        Try
            ' Summary tokens mirror the Details ones format by format, and also include CSV and
            ' DOCX. Only the first segment differs, so "Summary.CSV.FileName" and a Details token
            ' of the same format and Part can both appear in one template without overlapping.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryCSVFilePath.ItemClick
        Try
            ' "Summary.CSV.FilePath" is 20 characters. With Text "Dir=" and the caret at 4, the
            ' result is "Dir=Summary.CSV.FilePath".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' DOCX appears only under Summary in this file. "Summary.DOCX.FileName" is 21 characters,
    ''' since DOCX has four letters.
    ''' </summary>
    Private Sub BtnSummaryDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryDOCXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryDOCXFullName.ItemClick
        Try
            ' With the caret at 0 the token goes in front of all existing text: "x" becomes
            ' "Summary.DOCX.FullNamex".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Summary HTML handlers cover all three Parts, FileName, FilePath and FullName.
    ''' </summary>
    Private Sub BtnSummaryHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryHTMLFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryHTMLFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryImageFileName.ItemClick
        Try
            ' The call is split over two lines only for width. The token is still one literal,
            ' Summary.Image.FileName, with no break or space inside it, so it matches the one-line
            ' tokens character for character.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart,
                                                               "Summary.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same two-line layout as the Summary Image FileName handler, with the token still a single
    ''' unbroken literal.
    ''' </summary>
    Private Sub BtnSummaryImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart,
                                                               "Summary.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryImageFullName.ItemClick
        Try
            ' "Summary.Image.FullName" is 22 characters. With Text "ab" and the caret at 2, the
            ' result is "abSummary.Image.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart,
                                                               "Summary.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Summary.MHT.FileName" is 20 characters. A failed insert here is dropped by the Catch just
    ''' like the others, so the box keeps its previous text.
    ''' </summary>
    Private Sub BtnSummaryMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryMHTFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A Summary PDF token never matches its Details PDF twin, because the first segment differs
    ''' while the rest of the string is identical.
    ''' </summary>
    Private Sub BtnSummaryPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryPDFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The token written is Summary.PDF.FullName.
    ''' </summary>
    Private Sub BtnSummaryPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' As in the Details section, the Summary RTF handlers are declared FilePath, FullName,
    ''' FileName, which does not affect which button fires which routine.
    ''' </summary>
    Private Sub BtnSummaryRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryRTFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The token written is Summary.RTF.FileName.
    ''' </summary>
    Private Sub BtnSummaryRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryRTFFileName.ItemClick
        ' "Summary.RTF.FileName" is 20 characters. A second click with the caret still at the same
        ' point inserts it again in front of the first copy.
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' As under Details, Text is the name of a format here, not the editor property of the same
    ''' name.
    ''' </summary>
    Private Sub BtnSummaryTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryTextFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Summary.XLS.FileName" cannot be confused with "Summary.XLSX.FileName", for the same
    ''' dot-after-format reason as the Details pair.
    ''' </summary>
    Private Sub BtnSummaryXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' "Summary.XLSX.FileName" is 21 characters. Inserted at the caret of "Out:" with the caret at
    ''' 4, it gives "Out:Summary.XLSX.FileName".
    ''' </summary>
    Private Sub BtnSummaryXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This is the last Summary handler. The Pivot handler after it follows the same read, insert
    ''' and write steps.
    ''' </summary>
    Private Sub BtnSummaryXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnSummaryXLSXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Summary.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pivot is the third scope. Its token keeps the same Scope.Format.Part form as the Details and
    ''' Summary ones, so Pivot.CSV.FileName stands for the name of the pivot CSV file in the same
    ''' way that Summary.CSV.FileName does for the summary export.
    ''' </summary>
    Private Sub BtnPivotCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnPivotCSVFileName.ItemClick
        ' Pivot.CSV.FileName is the only Pivot token this file inserts.
        Try
            ' "Pivot.CSV.FileName" is 18 characters, two shorter than "Summary.CSV.FileName",
            ' because Pivot has five letters to Summary's seven. With Text "Pivot: " and the caret
            ' at 7, the result is "Pivot: Pivot.CSV.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub

End Class
