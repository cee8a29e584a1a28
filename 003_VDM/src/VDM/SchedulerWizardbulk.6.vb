' Inserts fixed placeholder tokens into a memo editor's text at the caret whenever a bar item is
' clicked. Each handler reads SelectionStart, splices a literal of the form
' Source_Export_To_FORMAT_Part into the current Text with String.Insert, and writes the whole
' string back. The handlers share only the memo field and keep no other state. No call order is
' needed, and clicking an item again inserts its token again. An exception inside a handler is
' caught and dropped, and the memo keeps the text it had before.
Namespace VDM
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Every handler here reads and rewrites this one editor; if it is Nothing when an item is
    ''' clicked, the resulting exception is caught and no text changes.
    ''' </summary>
    Private MemoEdit71 As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Bound through Handles to the bar item's ItemClick; sender and e are never read, so which
    ''' token is inserted depends only on which handler runs.
    ''' </summary>
    Private Sub BtnPivotHTMLFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFileName.ItemClick
        ' String.Insert throws when SelectionStart is past the end of the text, and the Catch then
        ' skips the assignment, so the memo keeps its old value.
        Try

            ' For example, Text "Save as " with the caret at 8 becomes "Save as
            ' Pivot_Export_To_HTML_FileName", because an index equal to the length appends at the
            ' end.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_HTML_FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same steps as the file-name handler above; only the literal differs, ending in
    ''' FilePath instead of FileName.
    ''' </summary>
    Private Sub BtnPivotHTMLFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFilePath.ItemClick
        Try

            ' Only SelectionStart is used, so a selection is not replaced: with "abc" and "b"
            ' selected (start 1), the result is "a", then the token, then "bc".
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_HTML_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotHTMLFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFullName.ItemClick
        Try

            ' With the caret at 0, the token goes in front of all existing text; nothing is
            ' inserted around it.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_HTML_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The text gets the literal exactly as written, with IMAGE in upper case, whatever casing the
    ''' handler and button names use.
    ''' </summary>
    Private Sub BtnPivotImageFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFileName.ItemClick
        Try

            ' No space or delimiter is added on either side of the token, so any separator that
            ' readers of this text need must already be in the memo.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_IMAGE_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotImageFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFilePath.ItemClick
        Try

            ' The whole Text is reassigned rather than edited in place, so the new string is built
            ' first; if Insert fails, nothing is written.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_IMAGE_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotImageFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFullName.ItemClick
        Try

            ' The FullName literal differs from the FileName and FilePath ones only in its last
            ' part, so code that reads the memo back must match the whole token.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_IMAGE_FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotMHTFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFileName.ItemClick
        Try

            ' Same splice for the MHT format; the format is written in upper case between
            ' "Export_To_" and the final part.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_MHT_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotMHTFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFilePath.ItemClick
        Try

            ' The Catch block is empty, so a failure here shows no message and leaves no trace in
            ' the memo.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_MHT_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotMHTFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFullName.ItemClick
        Try

            ' Each click adds a new copy of the token; the handler does not check whether the text
            ' already contains it.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_MHT_FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotPDFFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFileName.ItemClick
        Try

            ' A worked length check: "Pivot_Export_To_PDF_FileName" is 28 characters, so inserting
            ' it into a 10-character text always gives 38 characters.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_PDF_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotPDFFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFilePath.ItemClick
        Try

            ' The PDF path token goes in the same way as the others; only the literal tells it
            ' apart.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_PDF_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotPDFFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFullName.ItemClick
        Try

            ' Same splice at SelectionStart; the caret position is taken fresh on each click.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_PDF_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The RTF handlers appear in the order Path, FullName, Name; each one is wired on its own
    ''' through Handles, so their order here does not change behaviour.
    ''' </summary>
    Private Sub BtnPivotRTFFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_RTF_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotRTFFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFullName.ItemClick
        Try

            ' Inserts the RTF full-name literal; the steps match the other FullName handlers.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_RTF_FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotRTFFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFileName.ItemClick
        Try

            ' Same caret splice for the RTF file-name literal, with the Catch again hiding any
            ' range error.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_RTF_FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For the text format, the literal spells out TEXT in upper case rather than using a file
    ''' extension.
    ''' </summary>
    Private Sub BtnPivotTextFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_TEXT_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotTextFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFilePath.ItemClick
        Try

            ' An empty memo with the caret at 0 ends up holding only the token.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_TEXT_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotTextFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFullName.ItemClick
        Try

            ' Replaces the memo's Text with the new string built from the old one; no other
            ' control or field is touched.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_TEXT_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' XLS and XLSX use separate literals and separate handlers, so inserting one never changes the
    ''' other.
    ''' </summary>
    Private Sub BtnPivotXLSFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLS_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotXLSFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFilePath.ItemClick
        Try

            ' Same pattern for the XLS path literal, inserted at the current caret.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLS_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotXLSFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLS_FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotXLSXFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFileName.ItemClick
        Try

            ' Inserts the XLSX file-name literal; its suffix keeps it distinct from the XLS token
            ' above.
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLSX_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotXLSXFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLSX_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPivotXLSXFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Pivot_Export_To_XLSX_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The chart handlers work exactly like the pivot ones, but their tokens start with "Chart_"
    ''' instead of "Pivot_".
    ''' </summary>
    Private Sub BtnChartCSVFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFileName.ItemClick
        Try

            ' For example, Text "x" with the caret at 1 gives "x" followed by
            ' "Chart_Export_To_CSV_FileName", a 29-character result (1 + 28).
            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_CSV_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartCSVFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_CSV_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartCSVFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_CSV_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For DOCX, the Name, Path and FullName handlers insert three different literals through the
    ''' same steps.
    ''' </summary>
    Private Sub BtnChartDOCXFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_DOCX_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartDOCXFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_DOCX_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartDOCXFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_DOCX_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For HTML, the chart tokens differ from the pivot HTML tokens only by their first part.
    ''' </summary>
    Private Sub BtnChartHTMLFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_HTML_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartHTMLFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_HTML_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartHTMLFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_HTML_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' IMAGE appears in upper case in the chart literals, just as in the pivot ones.
    ''' </summary>
    Private Sub BtnChartImageFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_IMAGE_FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartImageFile_Path_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFilePath.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_IMAGE_FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartImageFile_FullName_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFullName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_IMAGE_FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same caret-position splice for the chart MHT file-name literal; a failure is swallowed and
    ''' the memo stays as it was.
    ''' </summary>
    Private Sub BtnChartMHTFile_Name_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFileName.ItemClick
        Try

            MemoEdit71.Text = MemoEdit71.Text.Insert(MemoEdit71.SelectionStart, _
                "Chart_Export_To_MHT_FileName")
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
