' Inserts fixed text tokens such as "Gauge.PDF.FileName" into a text editor when the matching bar
' item is clicked. Each handler is wired to one item through its Handles clause and does the same
' three steps: it reads SelectedTXTEdit's current text and caret index, builds a new string with
' its token spliced in at that index, and writes the whole string back. SelectedTXTEdit is the
' only state the handlers share. It is read when the click happens, so whichever editor it refers
' to at that moment receives the token. No handler calls another, so the order of clicks decides
' only the order in which tokens appear in the text.
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Inserts the Chart XLS file-name token at the caret. Every handler in this class follows the
    ''' same pattern and differs only in the literal token. Tokens have the form Source.Format.Part,
    ''' where Part is FileName, FilePath or FullName.
    ''' </summary>
    Private Sub BtnChartXLSFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFileName.ItemClick
        ' The empty Catch means any failure leaves the editor untouched and shows nothing to the
        ' user. Examples are no editor being selected or a caret index beyond the end of the text.
        Try

            ' String.Insert puts the token at SelectionStart without replacing selected text, so
            ' any selected text ends up after the token. For example, with Text "ab" and the caret
            ' at 1, the result is "aChart.XLS.FileNameb". Assigning Text replaces the whole
            ' content at once rather than typing at the caret.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' FilePath is the folder token. FullName is the full path including the file name, and
    ''' FileName is the name alone.
    ''' </summary>
    Private Sub BtnChartXLSFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFilePath.ItemClick

        ' With an empty editor and the caret at 0, the result is exactly "Chart.XLS.FilePath",
        ' which is 18 characters long.
        Try

            ' Nothing checks whether the token is already present, so clicking twice inserts it
            ' twice.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Neither sender nor e is read, so the inserted text depends only on which handler runs.
    ''' </summary>
    Private Sub BtnChartXLSFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFullName.ItemClick
        Try

            ' SelectionStart must lie between 0 and the text length inclusive. At the length, the
            ' token is appended, so "x" with the caret at 1 becomes "xChart.XLS.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' "Chart.XLSX.FileName" is 19 characters, one more than the XLS form, because its format
    ''' segment has four letters.
    ''' </summary>
    Private Sub BtnChartXLSXFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFileName.ItemClick
        Try

            ' The format is always followed by a dot, so "Chart.XLS.FileName" does not occur
            ' inside "Chart.XLSX.FileName". A plain text search for either token therefore finds
            ' only that token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The token is inserted with no separator, so "Out" with the caret at 3 becomes
    ''' "OutChart.XLSX.FilePath". Any space or underscore has to be typed by the user.
    ''' </summary>
    Private Sub BtnChartXLSXFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFilePath.ItemClick

        Try

            ' The right-hand side is evaluated before Text is assigned, so SelectionStart is
            ' measured against the old text.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnChartXLSXFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFullName.ItemClick
        Try

            ' Insert returns a new string and leaves the old one as it was. Only the assignment to
            ' Text changes what the editor shows.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gauge tokens use the prefix "Gauge." and cover CSV, DOCX, HTML, Image, MHT, PDF, RTF, Text,
    ''' XLS and XLSX, each with FileName, FilePath and FullName. The spelling and case of each
    ''' literal are exactly what ends up in the editor.
    ''' </summary>
    Private Sub BtnGaugeCSVFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFileName.ItemClick
        ' Text is assigned in a single step after the new string is fully built, so a failure
        ' inside Insert writes nothing at all.
        Try

            ' The token starts at the old caret index, so "a_" with the caret at 2 becomes
            ' "a_Gauge.CSV.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeCSVFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFilePath.ItemClick
        ' If Text itself is Nothing, calling Insert on it throws, and the empty Catch leaves the
        ' editor as it was.
        Try

            ' Inserts "Gauge.CSV.FilePath", which is 18 characters, starting at the caret index.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeCSVFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFullName.ItemClick
        ' This code never sets SelectionStart after the assignment, so where the caret sits
        ' afterwards is left to the editor.
        Try

            ' For example, "Report " has length 7. With the caret at 7, the result is "Report
            ' Gauge.CSV.FullName", which is 7 + 18 = 25 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeDOCXFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFileName.ItemClick

        ' A negative SelectionStart makes Insert throw ArgumentOutOfRangeException, which the
        ' empty Catch swallows like any other failure.
        Try

            ' "Gauge.DOCX.FileName" is 19 characters. It begins exactly where the caret was, and
            ' any text after the caret moves right by 19.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeDOCXFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFilePath.ItemClick

        Try

            ' With the caret at 0, the token goes before all existing text, so "x" becomes
            ' "Gauge.DOCX.FilePathx".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeDOCXFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFullName.ItemClick
        Try

            ' Each Part value (FileName, FilePath and FullName) has exactly 8 letters. Tokens for
            ' the same source and format therefore share one length, which is 19 for DOCX.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Tokens in this group use the prefix "FR." exactly as written and are inserted verbatim like
    ''' the others.
    ''' </summary>
    Private Sub BtnFRCSVFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFileName.ItemClick
        ' The two-letter source segment makes FR tokens three characters shorter than the matching
        ' Gauge ones. For CSV FileName, that is 15 against 18.
        Try

            ' "Out_" with the caret at 4 becomes "Out_FR.CSV.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRCSVFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFilePath.ItemClick
        ' Try starts before any member of SelectedTXTEdit is read, so a failure while reading Text
        ' or SelectionStart is caught as well.
        Try

            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRCSVFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFullName.ItemClick
        Try

            ' Inserts "FR.CSV.FullName", which is 15 characters, at the caret without touching the
            ' text on either side.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRDOCXFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFileName.ItemClick

        Try

            ' "FR.DOCX.FileName" is 16 characters. With Text "ab" and the caret at 2, the result
            ' is "abFR.DOCX.FileName", 18 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRDOCXFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFilePath.ItemClick


        Try

            ' Existing text is kept in full. Only the splice point depends on the caret, and the
            ' spliced text depends only on this handler.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRDOCXFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFullName.ItemClick


        Try

            ' Inserts "FR.DOCX.FullName", 16 characters. Two clicks without moving the caret place
            ' the tokens at whatever index the editor reports each time.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRHTMLFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFileName.ItemClick

        Try

            ' "FR.HTML.FileName" is 16 characters, the same as the DOCX tokens, because both
            ' format segments have four letters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRHTMLFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFilePath.ItemClick

        Try

            ' With the caret in the middle, as in "ab|cd" at index 2, the result is
            ' "abFR.HTML.FilePathcd".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRHTMLFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFullName.ItemClick
        Try

            ' Inserts "FR.HTML.FullName". The whole editor text is rebuilt from the old text plus
            ' this literal.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For the Image group, the format segment is the word "Image" rather than a file extension.
    ''' </summary>
    Private Sub BtnFRImageFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFileName.ItemClick

        Try

            ' "FR.Image.FileName" is 17 characters, the longest FR token in this file, because
            ' "Image" has five letters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRImageFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFilePath.ItemClick

        Try

            ' Inserts "FR.Image.FilePath". An index past the end is caught and leaves the text
            ' unchanged.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRImageFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFullName.ItemClick

        Try

            ' Inserts "FR.Image.FullName" at the caret. The literal is written verbatim, with no
            ' check against any known list of tokens.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRMHTFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFileName.ItemClick

        Try

            ' "FR.MHT.FileName" is 15 characters. Three-letter formats such as MHT, CSV and PDF
            ' all give 15-character FR tokens.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRMHTFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFilePath.ItemClick

        Try

            ' Inserts "FR.MHT.FilePath" at SelectionStart. With an empty editor, the result is
            ' just the token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRMHTFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFullName.ItemClick

        Try

            ' Inserts "FR.MHT.FullName". The old string is discarded once Text is assigned.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRPDFFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFileName.ItemClick

        Try

            ' Inserts "FR.PDF.FileName", which is 15 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnFRPDFFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFilePath.ItemClick

        Try

            ' "doc_" with the caret at 4 becomes "doc_FR.PDF.FilePath".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeHTMLFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFileName.ItemClick

        Try

            ' "Gauge.HTML.FileName" is 19 characters and is inserted at the caret with nothing
            ' added around it.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeHTMLFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFilePath.ItemClick

        Try

            ' Inserts "Gauge.HTML.FilePath". If reading SelectionStart throws, Text is never
            ' assigned.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeHTMLFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFullName.ItemClick
        Try

            ' With the caret at 0 and Text "x", the result is "Gauge.HTML.FullNamex".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeImageFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFileName.ItemClick

        Try

            ' "Gauge.Image.FileName" is 20 characters, the longest token in this file.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeImageFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFilePath.ItemClick

        Try

            ' Inserts "Gauge.Image.FilePath", 20 characters, starting at the caret index.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeImageFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFullName.ItemClick
        Try

            ' "Out " with the caret at 4 becomes "Out Gauge.Image.FullName", which is 24
            ' characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeMHTFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFileName.ItemClick

        Try

            ' Inserts "Gauge.MHT.FileName", 18 characters, at the caret.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeMHTFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFilePath.ItemClick

        Try

            ' Inserts "Gauge.MHT.FilePath". Text after the caret moves right by 18 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeMHTFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFullName.ItemClick
        Try

            ' Inserts "Gauge.MHT.FullName". Failures are swallowed, so the user sees no message
            ' when nothing is inserted.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugePDFFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFileName.ItemClick

        Try

            ' "Gauge.PDF.FileName" is 18 characters. With an empty editor, the result is exactly
            ' the token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugePDFFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFilePath.ItemClick

        Try

            ' "r_" with the caret at 2 becomes "r_Gauge.PDF.FilePath".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the "Gauge.PDF.FullName" token.
    ''' </summary>
    Private Sub BtnGaugePDFFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFullName.ItemClick

        Try

            ' The caret index is read once, before the new string is built, so the token lands
            ' where the caret was at the moment of the click.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' In the RTF group, the handlers for FilePath, FullName and FileName appear in that order
    ''' here. Their order in the file has no effect, since each one is wired by its own Handles
    ''' clause.
    ''' </summary>
    Private Sub BtnGaugeRTFFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFilePath.ItemClick

        Try

            ' Inserts "Gauge.RTF.FilePath", 18 characters, at the caret.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeRTFFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFullName.ItemClick
        Try

            ' With Text "ab" and the caret at 1, the result is "aGauge.RTF.FullNameb".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts "Gauge.RTF.FileName". Renaming the button without updating this Handles clause
    ''' stops the project from compiling, because Handles must name an existing WithEvents field.
    ''' </summary>
    Private Sub BtnGaugeRTFFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFileName.ItemClick

        Try

            ' Inserts "Gauge.RTF.FileName". An out-of-range caret leaves the text as it was.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For the Text group, the format segment is the word "Text" rather than "TXT".
    ''' </summary>
    Private Sub BtnGaugeTextFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFileName.ItemClick

        Try

            ' "Gauge.Text.FileName" is 19 characters, because "Text" has four letters like DOCX
            ' and HTML.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeTextFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFilePath.ItemClick

        Try

            ' Inserts "Gauge.Text.FilePath" with no separator before or after it.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeTextFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFullName.ItemClick
        Try

            ' Inserts "Gauge.Text.FullName". The editor's whole text is replaced with the spliced
            ' string.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FullName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeXLSFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFileName.ItemClick

        Try

            ' Inserts "Gauge.XLS.FileName", 18 characters. It shares its Part and format with the
            ' Chart token but has a different source segment.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeXLSFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFilePath.ItemClick

        Try

            ' "x" with the caret at 0 becomes "Gauge.XLS.FilePathx".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeXLSFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFullName.ItemClick
        Try

            ' Inserts "Gauge.XLS.FullName" at SelectionStart. If Text is Nothing, nothing is
            ' inserted.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The XLSX handlers insert "XLSX" in full, and the XLS handlers insert "XLS". A token that
    ''' changes one must not be pasted into the other group.
    ''' </summary>
    Private Sub BtnGaugeXLSXFileName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFileName.ItemClick

        Try

            ' "Gauge.XLSX.FileName" is 19 characters, one longer than the XLS token, because of
            ' the extra letter in the format segment.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeXLSXFilePath_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFilePath.ItemClick

        Try

            ' Inserts "Gauge.XLSX.FilePath". Text after the caret moves right by 19 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnGaugeXLSXFullName_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFullName.ItemClick

        Try

            ' Inserts "Gauge.XLSX.FullName". This handler follows the same pattern as every other
            ' one in the file.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FullName")
        Catch ex As Exception

        End Try
    End Sub


End Class
