' Gives the SchedulerWizard form's bar items one handler each that splices a fixed placeholder
' token, shaped Source.Format.Part, into the editor that SelectedTXTEdit refers to, at its caret.
' Every handler takes the same path: it reads Text and SelectionStart, builds a new string with
' String.Insert, then assigns that string back to Text. The only shared state is that editor
' reference and its content. The handlers do not depend on each other and need no call order, and
' each click acts on whichever editor SelectedTXTEdit points to at that moment. This part holds
' the Pivot tokens from HTML FullName onward, the Chart tokens and the Gauge CSV FileName token,
' while the Pivot CSV, DOCX, HTML FileName and HTML FilePath handlers sit in the summary-token
' part of the same partial class.
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Each button writes one fixed literal. Editing a string here changes what lands in the
    ''' template, while renaming the button or the method alone does not.
    ''' </summary>
    Private Sub BtnPivotHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFullName.ItemClick
        ' Any exception is caught here and dropped, including a null editor or an index past the
        ' end of Text. The user sees no message, and the text keeps its previous value because the
        ' assignment never runs.
        Try
            ' Insert only adds text and never replaces a selection. With "Hello World", "World"
            ' selected and SelectionStart at 6, the result is "Hello Pivot.HTML.FullNameWorld".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.HTML.FullName")
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' A second click inserts the token again. Nothing checks whether the template already contains
    ''' it.
    ''' </summary>
    Private Sub BtnPivotImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFileName.ItemClick
        ' Neither sender nor e is read, so the result depends only on the editor's current Text
        ' and SelectionStart, not on which bar item or link raised the click.
        Try
            ' The token goes in with no space or delimiter around it. With "abc" and the caret at
            ' 3, the text becomes "abcPivot.Image.FileName", so any separator has to be typed by
            ' the user.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FileName")
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Insert is evaluated before the assignment, so SelectionStart is read against the text as it
    ''' was before this click.
    ''' </summary>
    Private Sub BtnPivotImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFilePath.ItemClick
        ' With the caret at 0 the token is put in front, so "out" becomes
        ' "Pivot.Image.FilePathout".
        Try
            ' The text grows by exactly the token's length, 20 characters here. A 7-character
            ' "report_" with the caret at 7 ends as a 27-character string.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Nothing checks whether the caret sits inside an existing token. With "Pivot.Image.FileName"
    ''' and the caret at 6, just after "Pivot.", this click yields
    ''' "Pivot.Pivot.Image.FullNameImage.FileName".
    ''' </summary>
    Private Sub BtnPivotImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFullName.ItemClick
        Try
            ' On an empty editor SelectionStart is 0, so the text becomes exactly
            ' "Pivot.Image.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserted text and typed text cannot be told apart afterwards. A user typing
    ''' "Pivot.MHT.FileName" by hand produces the same content as this click.
    ''' </summary>
    Private Sub BtnPivotMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFileName.ItemClick
        Try
            ' The whole Text is rebuilt and reassigned in one step rather than edited in place.
            ' The old content is kept only through the string passed to Insert.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FileName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Insert accepts any index from 0 to Text.Length inclusive. At Text.Length the token is
    ''' appended, so a caret after the 5-character "x.mht" gives "x.mhtPivot.MHT.FilePath".
    ''' </summary>
    Private Sub BtnPivotMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The three MHT handlers insert literals of equal length, 18 characters each, because
    ''' FileName, FilePath and FullName all have eight letters.
    ''' </summary>
    Private Sub BtnPivotMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFullName.ItemClick
        Try
            ' Insert indexes Text by characters and counts a CR LF line break as two. So in "a",
            ' CR LF, "b", an index of 3 places the token directly before "b".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The pivot PDF buttons differ only in the last segment (FileName, FilePath or FullName). Each
    ''' must keep its own literal so the three stay distinguishable in the template.
    ''' </summary>
    Private Sub BtnPivotPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFileName.ItemClick
        Try
            ' For "Report " with the caret at 7, the 18-character token is appended and the text
            ' becomes "Report Pivot.PDF.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FileName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Two clicks on an empty editor give "Pivot.PDF.FilePathPivot.PDF.FilePath" wherever the caret
    ''' ends up after the first click, because both halves are the same literal.
    ''' </summary>
    Private Sub BtnPivotPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFilePath.ItemClick
        Try
            ' FilePath and FileName share "Pivot.PDF.File", the first 14 characters. Only the last
            ' four characters, Path or Name, tell the two tokens apart.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserts the Pivot.PDF.FullName token.
    ''' </summary>
    Private Sub BtnPivotPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Buttons are matched to handlers by Handles, so the order of methods in this file has no
    ''' effect on which token a button inserts.
    ''' </summary>
    Private Sub BtnPivotRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFilePath.ItemClick
        Try
            ' For the 10-character template "Saved to: " with the caret at its end, the result is
            ' "Saved to: Pivot.RTF.FilePath", 28 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFullName.ItemClick
        Try
            ' The token goes in at SelectionStart as one unbroken string. A caret at 4 in "abcdef"
            ' gives "abcdPivot.RTF.FullNameef".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserts the Pivot.RTF.FileName token, which matches the button.
    ''' </summary>
    Private Sub BtnPivotRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFileName.ItemClick
        Try
            ' Pivot.Text.FileName is 19 characters, one more than three-letter formats such as
            ' Pivot.PDF.FileName, because its format segment has four letters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFilePath.ItemClick
        Try
            ' Starting from "Pivot.Text.FileName" with the caret at its end (19), this click gives
            ' "Pivot.Text.FileNamePivot.Text.FilePath", with the two tokens run together.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFileName.ItemClick
        Try
            ' Pivot.XLSX.FileName has "X" after "XLS", not ".". A text search for "Pivot.XLS."
            ' therefore finds only the XLS tokens and never this one.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFilePath.ItemClick
        Try
            ' With the caret at 11 inside "Pivot.XLSX.FileName", just after "Pivot.XLSX.", the
            ' click nests one token in another and gives "Pivot.XLSX.Pivot.XLSX.FilePathFileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnPivotXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Chart tokens follow the same Source.Format.Part pattern as the pivot ones. Only the first
    ''' segment differs, so any code that reads these tokens must treat "Chart" and "Pivot" as
    ''' distinct prefixes.
    ''' </summary>
    Private Sub BtnChartCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFileName.ItemClick
        ' Chart.CSV.FileName and Pivot.CSV.FileName are both 18 characters long and differ only in
        ' their first five characters.
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' FullName here is a separate literal from FileName and FilePath. The template receives
    ''' whichever of the three the button names, never a combination.
    ''' </summary>
    Private Sub BtnChartCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFileName.ItemClick
        Try
            ' Chart.DOCX.FileName is 19 characters. Inserted at 0 into "v1", it gives
            ' "Chart.DOCX.FileNamev1", 21 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartDOCXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFileName.ItemClick
        Try
            ' The format segment is copied exactly as written, in upper case here. A hand-typed
            ' "Chart.Html.FileName" is therefore a different string from what this click inserts.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartHTMLFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Image has five letters, the longest format segment among the Chart handlers here, so the
    ''' Chart Image tokens are 20 characters each.
    ''' </summary>
    Private Sub BtnChartImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartImageFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFileName.ItemClick
        Try
            ' All three Chart MHT literals start with "Chart.MHT.F", the first 11 characters. The
            ' twelfth character, "u" or "i", is the first that separates FullName from FileName
            ' and FilePath.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFileName.ItemClick
        Try
            ' Chart.PDF.FileName and Pivot.PDF.FileName differ only in the first segment. Changing
            ' "Chart" to "Pivot" here would make this button insert the same text as
            ' BtnPivotPDFFileName.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserts the Chart.PDF.FullName token.
    ''' </summary>
    Private Sub BtnChartPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFilePath.ItemClick
        Try
            ' With the 4-character "out\" and the caret at 4, the result is
            ' "out\Chart.RTF.FilePath". Any separator between the token and its neighbours comes
            ' from the user.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserts the Chart.RTF.FileName token, which matches the button.
    ''' </summary>
    Private Sub BtnChartRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFileName.ItemClick
        Try
            ' Chart.Text.FileName and Pivot.Text.FileName are both 19 characters and share the
            ' 14-character ending ".Text.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLS.FullName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFileName.ItemClick
        Try
            ' Chart.XLSX.FileName begins with the 9 characters "Chart.XLS". A search for
            ' "Chart.XLS" without the following dot therefore also matches every Chart XLSX token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FileName")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FilePath")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnChartXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.XLSX.FullName")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Gauge tokens use the same three-part pattern with "Gauge" as the first segment.
    ''' </summary>
    Private Sub BtnGaugeCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFileName.ItemClick
        ' This handler reads no state of its own. The first segment of the literal is the only
        ' thing that ties the inserted token to Gauge.
        Try
            ' Gauge.CSV.FileName has the same 18-character length as Chart.CSV.FileName and
            ' Pivot.CSV.FileName, and only its first five characters differ from theirs.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FileName")
        Catch ex As Exception

        End Try

    End Sub
End Class
