' Inserts fixed placeholder strings into the editor that SelectedTXTEdit points to, at that
' editor's caret, whenever one of the bar buttons is clicked. Each string has three dot-separated
' segments: a section (Summary, Pivot or Details), a format such as CSV, XLSX or PDF, and a part
' (FileName, FilePath or FullName). The handlers share no state except SelectedTXTEdit, so it has
' to refer to the intended editor before any button is clicked. Each handler discards any
' exception, so a click that cannot insert leaves the text as it was and shows nothing to the
' user.
Imports DevExpress.XtraEditors

Partial Public Class SchedulerWizard
    Inherits XtraForm

    ''' <summary>
    ''' The Handles clause binds this handler to the button, and Handles only compiles when
    ''' BtnSummaryTextFileName is a WithEvents field of this class. The same holds for every handler
    ''' below, so a button renamed in the designer must also be renamed in its Handles clause.
    ''' </summary>
    Private Sub BtnSummaryTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFileName.ItemClick
        ' If SelectedTXTEdit is Nothing, a NullReferenceException is thrown. If SelectionStart is
        ' past the end of Text, String.Insert throws ArgumentOutOfRangeException. Either way the
        ' empty Catch turns the click into a no-op.
        Try
            ' String.Insert builds a new string without removing anything, and the result is
            ' written back over the whole Text. For example, Text abc with SelectionStart 3
            ' becomes abcSummary.Text.FileName, which is 24 characters (3 plus the token's 21).
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFilePath.ItemClick
        Try
            ' For an empty editor with SelectionStart 0, the result is exactly
            ' Summary.Text.FilePath, because inserting at index 0 of an empty string is valid.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFullName.ItemClick
        Try
            ' No separator is added on either side of the token. Text abc_ with the caret at 4
            ' becomes abc_Summary.Text.FullName, so the user has to type any spacing or
            ' punctuation around tokens.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFileName.ItemClick
        Try
            ' Selected text is kept, not replaced. In a xyz b with xyz selected from index 2, the
            ' result is a Summary.CSV.FileNamexyz b, with the token placed just before the old
            ' selection.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFilePath.ItemClick
        Try
            ' Nothing checks whether the token is already in the text, so clicking twice inserts
            ' Summary.CSV.FilePath twice, back to back.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFullName.ItemClick
        Try
            ' Summary.CSV.FullName is 20 characters (7 + 1 + 3 + 1 + 8), so a successful click
            ' lengthens the text by exactly 20.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFileName.ItemClick
        Try
            ' Summary.XLS.FileName and Summary.XLSX.FileName below stay distinct under exact
            ' matching. They first differ at index 11, where this token has a dot and the XLSX one
            ' has an X.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFilePath.ItemClick
        Try
            ' SelectionStart is read while Insert is evaluated, before the new Text is assigned.
            ' The index therefore refers to the text as it stood before this click.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFullName.ItemClick
        Try
            ' As with every handler here, only the literal token and the button differ from its
            ' neighbours.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFileName.ItemClick
        Try
            ' XLSX tokens use the same FileName, FilePath and FullName parts as XLS. Only the
            ' format segment tells them apart.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFilePath.ItemClick
        Try
            ' If the caret is at the very end of the text, SelectionStart equals the text length,
            ' which Insert accepts, and the token is appended.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFullName.ItemClick
        Try
            ' A SelectionStart one past the text length would make Insert throw. The Catch below
            ' then leaves the editor untouched instead of failing the click.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFileName.ItemClick
        Try
            ' To add a format, copy a handler, change the literal token, and point the Handles
            ' clause at a new WithEvents button.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFilePath.ItemClick
        Try
            ' Summary.HTML.FilePath is inserted verbatim. Whatever later reads the text sees only
            ' this literal, with no markers around it.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFullName.ItemClick
        Try
            ' The full-name variant follows the same Section.Format.Part shape as the file-name
            ' and file-path variants.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFileName.ItemClick
        Try
            ' Image is the only format segment here written in mixed case rather than upper case,
            ' so text matching that is case-sensitive must use Image exactly.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFilePath.ItemClick
        Try
            ' Summary.Image.FilePath is 22 characters, so text xy with the caret at 1 becomes
            ' xSummary.Image.FilePathy.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFullName.ItemClick
        Try
            ' Like the handlers above, this one inserts into SelectedTXTEdit, not into the control
            ' that raised the click.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the Summary.RTF.FileName token. Renaming the button means changing this Handles
    ''' clause.
    ''' </summary>
    Private Sub BtnSummaryRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFileName.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFilePath.ItemClick
        Try
            ' The file-path variant for RTF differs from the RTF FileName token above only in its
            ' last segment.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFullName.ItemClick
        Try
            ' A failed insert here is just as silent as elsewhere, and the editor keeps its
            ' previous text.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFileName.ItemClick
        Try
            ' DOCX tokens are upper case in the format segment, matching CSV, XLS, XLSX, HTML,
            ' RTF, MHT and PDF.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFilePath.ItemClick
        Try
            ' With the caret at 0 in report, the result is Summary.DOCX.FilePathreport, because
            ' the token goes before all existing characters.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFullName.ItemClick
        Try
            ' Summary.DOCX.FullName is 21 characters, which is how much the text grows on a
            ' successful click.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFileName.ItemClick
        Try
            ' Summary.MHT.FileName is 20 characters and, like every token, goes in unchanged.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFilePath.ItemClick
        Try
            ' As elsewhere, the whole Text is reassigned instead of edited in place.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFullName.ItemClick
        Try
            ' Clicking repeatedly keeps inserting at the same SelectionStart value if the caret
            ' does not move, so the tokens stack up in front of each other's text.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFileName.ItemClick
        Try
            ' PDF tokens come in the same three parts as the other formats.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFilePath.ItemClick
        Try
            ' For text ab with SelectionStart 2, the result is abSummary.PDF.FilePath.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the Summary.PDF.FullName token.
    ''' </summary>
    Private Sub BtnSummaryPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFullName.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Summary.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ' pivot
    Private Sub BtnPivotCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFileName.ItemClick
        Try
            ' Pivot tokens keep the Format.Part shape of the Summary tokens and change only the
            ' first segment, so Pivot.CSV.FileName and Summary.CSV.FileName differ from the very
            ' first character.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFilePath.ItemClick
        Try
            ' This goes into the same SelectedTXTEdit as the Summary tokens. Nothing here ties a
            ' Pivot token to a particular editor.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFullName.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFileName.ItemClick
        Try
            ' Pivot.DOCX.FileName is 19 characters, so empty text becomes exactly those 19
            ' characters.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFilePath.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFullName.ItemClick
        Try
            ' Like every handler, this one does not validate that SelectedTXTEdit is the editor
            ' the user means. Whatever it references at click time is modified.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFileName.ItemClick
        Try
            ' Pivot.HTML.FileName is inserted at the caret with no separator, the same as the
            ' Summary HTML token.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFilePath.ItemClick
        Try
            ' If the caret index is out of range, the Catch leaves the text unchanged.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Pivot.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFileName.ItemClick
        Try
            ' Details tokens start with the Details segment but otherwise follow the same
            ' Format.Part shape as the Summary and Pivot tokens.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFilePath.ItemClick
        Try
            ' The blank line after this statement does not change behaviour, and the empty Catch
            ' still covers the assignment.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.Text.FilePath")

        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFullName.ItemClick
        Try
            ' Details.Text.FullName is 21 characters, so text x with the caret at 1 becomes
            ' xDetails.Text.FullName.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFileName.ItemClick
        Try
            ' Details.XLS.FileName and Details.XLSX.FileName first differ at index 11, so exact
            ' matching keeps them apart.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFilePath.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFullName.ItemClick
        Try
            ' This handler follows the same pattern as its siblings: read the caret, splice the
            ' token, write the text back.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFileName.ItemClick
        Try
            ' If SelectedTXTEdit is Nothing when this button is clicked, the click has no visible
            ' effect.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFilePath.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFullName.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsRTFLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFLFileName.ItemClick
        Try
            ' The handler and its button carry RTFL in their names, but the inserted token is
            ' Details.RTF.FileName. That token matches the RTF FilePath and FullName tokens below.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFilePath.ItemClick
        Try
            ' Details.RTF.FilePath is inserted at the caret and leaves any selection in place
            ' after it.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFullName.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFileName.ItemClick
        Try
            ' With text out_ and the caret at 4, the result is out_Details.PDF.FileName.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFilePath.ItemClick
        Try
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The handler and button names say FullPath, but the token inserted below is
    ''' Details.PDF.FullName. That is the same part segment every other FullName handler uses, so
    ''' text-based lookups must search for FullName.
    ''' </summary>
    Private Sub BtnDetailsPDFFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFullPath.ItemClick
        Try
            ' Details.PDF.FullName is 20 characters, and any exception from the insert leaves the
            ' editor unchanged.
            Me.SelectedTXTEdit.Text = Me.SelectedTXTEdit.Text.Insert(Me.SelectedTXTEdit.SelectionStart, "Details.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

End Class
