' Inserts fixed placeholder tokens that name a pivot or chart output file into the editor
' referenced by SelectedTXTEdit, with one bar-button ItemClick handler per token. All handlers
' share that single field, so whichever editor it points to at click time receives the token at
' its SelectionStart. If the field is Nothing, the resulting exception is swallowed and nothing
' changes. No handler reads sender or e, and none depends on another, so clicks can come in any
' order. Each token is a five-letter Kind, a dot, Format, a dot and an eight-letter Part, so its
' length is 15 plus the length of Format.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Every handler below follows the same pattern. It splices a fixed token into the current text
    ''' at the caret and assigns the whole result back to Text. Each token has the form
    ''' Kind.Format.Part. Kind is Pivot or Chart, and Format is the output type. Part is FileName
    ''' for the file's name, FilePath for its folder and FullName for its full path. The literal is
    ''' the only thing that sets one handler apart from another.
    ''' </summary>
    Private Sub BtnPivotCSVFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotCSVFilePath.ItemClick
        ' Any exception thrown by the insertion is caught and discarded. A failed click leaves the
        ' text as it was and shows no message.
        Try
            ' String.Insert does not replace the selection. It puts the token just before any
            ' selected text, which stays in place. For example, with Text "ab" and the caret at 1,
            ' the result is "aPivot.CSV.FilePathb". No separator is added on either side, so the
            ' token runs straight into the characters around it. If SelectionStart were beyond the
            ' text length, Insert would throw ArgumentOutOfRangeException, and the Catch would
            ' absorb it.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotCSVFullName.ItemClick
        Try
            ' With Text "Report_" and the caret at the end (7), the result is
            ' "Report_Pivot.CSV.FullName", 18 characters longer.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotDOCXFileName.ItemClick
        Try
            ' "Pivot.DOCX.FileName" is 19 characters long. On an empty editor the caret is 0, so
            ' the text becomes just the token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotDOCXFilePath.ItemClick
        Try
            ' A caret at 0 puts the token in front, so Text "x" becomes "Pivot.DOCX.FilePathx".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotDOCXFullName.ItemClick
        Try
            ' Nothing checks whether the token is already present, so each click adds another
            ' copy.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotHTMLFileName.ItemClick
        Try
            ' HTML has four letters, like DOCX, so this token is 19 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotHTMLFullName.ItemClick
        Try
            ' SelectionStart counts from 0. A caret after the third character of "abc_" inserts at
            ' index 3, giving "abcPivot.HTML.FullName_".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotImageFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotImageFileName.ItemClick
        Try
            ' "Image" is written in mixed case, unlike the upper-case formats, and the literal
            ' goes in exactly as spelled. At 20 characters, the Image tokens are the longest in
            ' this file.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotImageFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotImageFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotImageFullName.ItemClick
        Try
            ' The file, path and full-name variants differ only in their last segment, and each of
            ' those is eight letters, so all three Image tokens are 20 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotMHTFileName.ItemClick
        Try
            ' MHT tokens are 18 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotMHTFullName.ItemClick
        ' This handler runs only for its own button, through the Handles clause.
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotPDFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotPDFFileName.ItemClick
        Try
            ' PDF tokens are 18 characters long. For example, "out/" with the caret at 4 becomes
            ' "out/Pivot.PDF.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotPDFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Pivot.PDF.FullName. Renaming or removing the button makes the Handles clause fail
    ''' to compile.
    ''' </summary>
    Private Sub BtnPivotPDFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotRTFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotRTFFilePath.ItemClick
        Try
            ' The RTF handlers do not appear here in FileName, FilePath, FullName order. That
            ' order has no effect, since each handler is tied to its button by its own Handles
            ' clause.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotRTFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Pivot.RTF.FileName.
    ''' </summary>
    Private Sub BtnPivotRTFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotTextFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotTextFileName.ItemClick
        Try
            ' "Text" here is the format segment of the token, not the editor's Text property being
            ' rewritten. The token is 19 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotTextFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotTextFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSFileName.ItemClick
        Try
            ' "Pivot.XLS.FileName" never occurs inside "Pivot.XLSX.FileName", because a dot
            ' follows XLS in the first and an X follows it in the second, so a text search can
            ' tell the two apart.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSXFileName.ItemClick
        Try
            ' XLSX tokens are 19 characters long, one more than the XLS ones.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnPivotXLSXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Pivot.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' From here on the handlers insert Chart tokens instead of Pivot ones. The Format and Part
    ''' segments keep the same spelling and order as in the Pivot group, so the two sets differ only
    ''' in their first segment.
    ''' </summary>
    Private Sub BtnChartCSVFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartCSVFileName.ItemClick
        Try
            ' "Chart" has five letters like "Pivot", so each Chart token is as long as its Pivot
            ' counterpart. This one is 18 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartCSVFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartCSVFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartCSVFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartDOCXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartDOCXFileName.ItemClick
        Try
            ' 19 characters long. On an empty editor the text becomes just "Chart.DOCX.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartDOCXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartDOCXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartDOCXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartHTMLFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartHTMLFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartHTMLFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartHTMLFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartHTMLFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartImageFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartImageFileName.ItemClick
        Try
            ' Chart.Image tokens are 20 characters long, like the Pivot.Image ones.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartImageFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartImageFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartImageFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartMHTFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartMHTFileName.ItemClick
        Try
            ' MHT tokens are 18 characters long here too.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartMHTFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartMHTFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartPDFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartPDFFileName.ItemClick
        Try
            ' For example, Text ".bak" with the caret at 0 becomes "Chart.PDF.FileName.bak".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartPDFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Chart.PDF.FullName.
    ''' </summary>
    Private Sub BtnChartPDFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartRTFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartRTFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartRTFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Chart.RTF.FileName.
    ''' </summary>
    Private Sub BtnChartRTFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartTextFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartTextFileName.ItemClick
        Try
            ' Chart.Text tokens are 19 characters long.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartTextFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartTextFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnChartTextFullName.ItemClick
        Try
            ' With Text "Send " and the caret at 5, the result is "Send Chart.Text.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Chart.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

End Class
